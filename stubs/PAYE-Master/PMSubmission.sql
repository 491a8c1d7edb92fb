-- Stand-in for a PAYE-Master company file PMnnn.DTA: adds one accepted RTI submission of the company's current
-- year (STAT): an EPS for a tax month with its employment allowance indicator (RTIAuditEPS and RTIEPS), or an
-- EYU for an employee with taxable pay and tax (RTIAuditEYU). Parameters as add-submission.sh takes them.
CREATE TEMP TABLE s AS SELECT @kind AS kind, @a AS a, @b AS b, @c AS c,
    (SELECT max(PEndYearEndW, PEndYearEnd2, PEndYearEnd4, PEndYearEndM) FROM STAT) AS yr;

INSERT INTO RTIAuditEPS (SubmissionDate, DestinationType, SubmissionStatus, CorrelationID, TaxYear, PayMonth)
    SELECT date((yr - 1) || '-04-19', '+' || a || ' months') || ' 09:30:00', 1, 1, printf('EPS-%d-%02d', yr, a), yr, a
    FROM s WHERE kind = 'EPS';
INSERT INTO RTIEPS (TaxYear, TaxMonth, EPSMonth, Submitted, DateSent, EmploymentAllowance)
    SELECT yr, a, a, 1, date((yr - 1) || '-04-19', '+' || a || ' months') || ' 09:30:00', b FROM s WHERE kind = 'EPS';

INSERT INTO RTIAuditEYU (SubmissionDate, DestinationType, SubmissionStatus, CorrelationID, TaxYear, EmpId, Surname,
                         Forename, GrTaxablePay, Tax, NiLetter1)
    SELECT date(yr || '-05-20') || ' 11:00:00', 1, 1, printf('EYU-%d-%s', yr, a), yr, a, Surname, FirstName, b, c, NILett
    FROM s JOIN EMP ON EMP.EmpNo = CAST(s.a AS INTEGER) WHERE kind = 'EYU';
DROP TABLE s;
