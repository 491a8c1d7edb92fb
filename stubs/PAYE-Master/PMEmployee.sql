-- Stand-in for a PAYE-Master company file PMnnn.DTA: adds one employee paid the same each period from period 1
-- of the company's current year (STAT) on, with EMP / EMP3 / EmployeeNIEarnings rows, a pay history row and a
-- P11 pay record for each period paid (those periods of the pay calendar marked calculated), and each period's
-- FPS (made with the first employee paid in it, the totals added to). The employee is single, on tax code 1257L,
-- paid by cheque an annual salary of the pay times the periods of a year, the last eight periods' gross as far
-- as paid; add-detail.sh sets other details.
-- NI is worked at 2024/25 thresholds (monthly LEL 533, PT 1,048, ST 758, UEL 4,189; weekly 123, 242, 175,
-- 967), employee 8% from PT to UEL, employer 13.8% above ST. Parameters as add-employee.sh takes them.
CREATE TEMP TABLE e AS SELECT no, freq, letter, pay, tax, periods, yr, lel, pt, st, uel,
    round(max(min(pay, uel) - pt, 0) * 0.08, 2) AS ee, round(max(pay - st, 0) * 0.138, 2) AS er
    FROM (SELECT CAST(@empno AS INTEGER) AS no, @freq AS freq, @letter AS letter, CAST(@pay AS REAL) AS pay,
                 CAST(@tax AS REAL) AS tax, CAST(@periods AS INTEGER) AS periods,
                 (SELECT max(PEndYearEndW, PEndYearEnd2, PEndYearEnd4, PEndYearEndM) FROM STAT) AS yr),
         (SELECT 533 AS lel, 1048 AS pt, 758 AS st, 4189 AS uel WHERE @freq = 'M'
          UNION ALL SELECT 123, 242, 175, 967 WHERE @freq <> 'M');

INSERT INTO EMP (EmpNo, FirstName, Surname, NiNo, PayFreq, NILett, NetPayTP,
                 NI1ATD, NI1BTD, NI1CTD, NIEETD, NIERTD, NIPayTD, TaxCode, TaxPayTD, TaxTD, LastTax,
                 RateInd, PayRate, StdHours, PayMeth, HoldPay, MaritalStatus,
                 GrPay01, GrPay02, GrPay03, GrPay04, GrPay05, GrPay06, GrPay07, GrPay08)
    SELECT no, @forename, @surname, @nino, freq, letter, periods * (pay - tax - ee),
           periods * min(pay, lel), periods * max(min(pay, pt) - lel, 0), periods * max(min(pay, uel) - pt, 0),
           periods * ee, periods * er, periods * pay, '1257L', periods * pay, periods * tax, periods,
           'A', pay * CASE freq WHEN 'M' THEN 12 ELSE 52 END, 0, 'C', 'N', 'S',
           iif(periods > 0, pay, 0), iif(periods > 1, pay, 0), iif(periods > 2, pay, 0), iif(periods > 3, pay, 0),
           iif(periods > 4, pay, 0), iif(periods > 5, pay, 0), iif(periods > 6, pay, 0), iif(periods > 7, pay, 0)
    FROM e;
INSERT INTO EMP3 (EmpNo) SELECT no FROM e WHERE @emp3 = '1';
INSERT INTO EmployeeNIEarnings VALUES (@empno, 0, 0, 0, 0);

WITH RECURSIVE p(n) AS (SELECT 1 FROM e WHERE periods > 0 UNION ALL SELECT n + 1 FROM p, e WHERE n < periods)
INSERT INTO HistoricPayPeriod (EmployeeNumber, PayDate, PayFrequency, PayYear, PayTaxPeriod)
    SELECT no, CASE freq WHEN 'M' THEN date((yr - 1) || '-04-28', '+' || (n - 1) || ' months')
                         ELSE date((yr - 1) || '-04-12', '+' || (7 * (n - 1)) || ' days') END || ' 00:00:00',
           freq, yr, n FROM p, e;

INSERT INTO P11 (EmpID, Freq, Prd, NILett, NIPayTP, SMPTP, SMPRecTP, SPPTP, SPPRecTP, SAPTP, SAPRecTP, ASPPTP, ASPPRecTP)
    SELECT EmployeeNumber, PayFrequency, PayTaxPeriod, letter, pay, 0, 0, 0, 0, 0, 0, 0, 0
    FROM HistoricPayPeriod, e WHERE EmployeeNumber = no;
UPDATE PayCalendar SET Calculated = 1 WHERE (PayFrequency, TaxYear) = (SELECT freq, yr FROM e)
    AND PayPeriod <= (SELECT periods FROM e);

INSERT INTO RTIAuditFPS (SubmissionDate, DestinationType, SubmissionStatus, CorrelationID, TaxYear, PayFrequency,
                         PayPeriod, NoOfEmployeesPaid, TotalTax, TotalErsNI, TotalEesNI, TotalStudentLoan)
    SELECT date(PayDate, '-2 days') || ' 10:00:00', 1, 1, printf('FPS-%d-%s-%02d', PayYear, PayFrequency, PayTaxPeriod),
           PayYear, PayFrequency, PayTaxPeriod, 0, 0, 0, 0, 0
    FROM HistoricPayPeriod h WHERE EmployeeNumber = CAST(@empno AS INTEGER) AND NOT EXISTS (SELECT 1 FROM RTIAuditFPS f
        WHERE f.TaxYear = h.PayYear AND f.PayFrequency = h.PayFrequency AND f.PayPeriod = h.PayTaxPeriod);
UPDATE RTIAuditFPS SET NoOfEmployeesPaid = NoOfEmployeesPaid + 1, TotalTax = TotalTax + (SELECT tax FROM e),
    TotalEesNI = TotalEesNI + (SELECT ee FROM e), TotalErsNI = TotalErsNI + (SELECT er FROM e)
    WHERE (TaxYear, PayFrequency, PayPeriod) IN
        (SELECT PayYear, PayFrequency, PayTaxPeriod FROM HistoricPayPeriod WHERE EmployeeNumber = CAST(@empno AS INTEGER));
DROP TABLE e;
