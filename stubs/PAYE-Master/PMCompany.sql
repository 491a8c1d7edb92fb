-- Stand-in for a PAYE-Master company file PMnnn.DTA: the company record that the conversion's checks read, and
-- the tables the conversion copies from (company details COM, year ends STAT, employees EMP / EMP3 with their
-- NI, pay history, RTI submissions, and the payroll's settings: pay codes, departments, pay calendar, pension
-- funds, attachments, absences...), these empty but for the company's own rows, PAYE-Master's fixed pay codes
-- 1-10, the pay calendar of each pay frequency in use and the new-employee defaults. add-employee.sh,
-- add-submission.sh and add-detail.sh add employees, submissions and the rest. Parameters as make-company.sh
-- takes them. Run by make-company.sh.
-- Yes/No columns are NOT NULL DEFAULT 0: in Jet a Yes/No field is never Null.
DROP TABLE IF EXISTS Company;
CREATE TABLE Company (
    Version TEXT(5),              -- data version, e.g. 01.14
    StatFinalised YESNO,          -- year end finalised for statutory payments, NI and tax (1 or 0)
    NIFinalised YESNO,
    TaxFinalised YESNO,
    CeasedTradingDate TEXT(8),    -- yyyymmdd, empty while trading
    PEndYearEndW LONG,            -- tax year end of each pay frequency: weekly, 2-weekly, 4-weekly,
    PEndYearEnd2 LONG,            -- monthly (0: frequency not used)
    PEndYearEnd4 LONG,
    PEndYearEndM LONG);
INSERT INTO Company VALUES (@version, @stat, @ni, @tax, @ceased, @w, @f2, @f4, @m);

-- The year ends again, where the conversion reads them: a PAYE-Master year is the year in which the tax year
-- ends (2025 = 2024/25); the highest is the company's current year, TaxYear.
DROP TABLE IF EXISTS STAT;
CREATE TABLE STAT (PEndYearEndW LONG, PEndYearEnd2 LONG, PEndYearEnd4 LONG, PEndYearEndM LONG, TaxYear LONG);
INSERT INTO STAT VALUES (@w, @f2, @f4, @m, max(CAST(@w AS INTEGER), CAST(@f2 AS INTEGER), CAST(@f4 AS INTEGER), CAST(@m AS INTEGER)));

-- Company details: name, tax office and reference given; RTI submissions on. The rest is set by add-detail.sh:
-- the pension contact (WPRContact*), auto-enrolment settings and wizard steps (WPR*, OEReminderThreshold,
-- AW_*), the employment allowance claimed (-1, 0 or 1) and the company's bank (CoBank*).
DROP TABLE IF EXISTS COM;
CREATE TABLE COM (CoName TEXT(50), CoAddr1 TEXT(30), CoAddr2 TEXT(30), CoAddr3 TEXT(30), CoAddr4 TEXT(30),
    CoPCode TEXT(10), CoDistName TEXT(50), CoECON TEXT(15), CoEmpCode TEXT(15), CoPermitNo TEXT(20),
    CoTaxDistrict TEXT(10), CoTaxRef TEXT(15), CoAccountsOfficeNo TEXT(20), CoUTRTaxRef TEXT(10),
    CoUTRSelfAssesment TEXT(10), FBIContactName TEXT(70), FBIContactEmail TEXT(129), FBIContactPhone TEXT(20),
    FBIContactRole TEXT(30), FBIPassword TEXT(35), FBISenderID TEXT(35), FBIInYearEnabled YESNO NOT NULL DEFAULT 0,
    CMSEmployerReference TEXT(12), RTISubmissions YESNO NOT NULL DEFAULT 0, CeasedTradingDate TEXT(8),
    AnnualPaySchemeIndicator YESNO NOT NULL DEFAULT 0, WPRLinkedToOpenEnrol YESNO NOT NULL DEFAULT 0,
    WPRContactName TEXT(80), WPRContactAddress1 TEXT(35), WPRContactAddress2 TEXT(35), WPRContactAddress3 TEXT(35),
    WPRContactAddress4 TEXT(35), WPRContactPostcode TEXT(8), WPRContactCountry LONG, WPRContactTel TEXT(35),
    WPRContactEmail TEXT(254), WPRContactSignatory TEXT(80), WPRContactUseCompanyDetails YESNO NOT NULL DEFAULT 0,
    CoSCONCOMP TEXT(20), CoSCONCOSR TEXT(20), CoSERStatus YESNO NOT NULL DEFAULT 0, CoBankCode TEXT(8),
    CoBankName TEXT(30), CoBankAddr TEXT(60), CoBankAcNo TEXT(8), CoBankRef1 TEXT(18), CoBankRef2 TEXT(18),
    CoBankUseInEPS YESNO NOT NULL DEFAULT 0, WPRPensionFundId LONG, WPRStagingDate DATETIME,
    WPRDeferralPeriodType SHORT, WPRDeferralPeriod SHORT, WPRDeferralPeriodEligibleType SHORT,
    WPRDeferralPeriodEligible SHORT, WPRReEnrolmentDate DATETIME, WPRPreviousReEnrolmentDate DATETIME,
    WPRNestEmployerRef TEXT(20), WPRNestPayFreq SHORT, OEReminderThreshold SHORT,
    WPRSendNESTFile YESNO NOT NULL DEFAULT 0, WPRWithholdContributions YESNO NOT NULL DEFAULT 0,
    AW_NominateContactComplete YESNO NOT NULL DEFAULT 0, AW_AssessWorkforceComplete YESNO NOT NULL DEFAULT 0,
    AW_EarningsComplete YESNO NOT NULL DEFAULT 0, AW_PostponementPeriodComplete YESNO NOT NULL DEFAULT 0,
    AW_DeclarationComplianceComplete YESNO NOT NULL DEFAULT 0, EmploymentAllowance SHORT);
INSERT INTO COM (CoName, CoTaxDistrict, CoTaxRef, CeasedTradingDate, RTISubmissions)
    VALUES (@coname, @taxoffice, @taxref, @ceased, 1);
DROP TABLE IF EXISTS WPRCountries;
CREATE TABLE WPRCountries (ID LONG, Country TEXT(50));

-- Employees: EMP (NI letter and year-to-date NI figures of the current letter and of up to three earlier
-- ones, P1-P3, then pay and tax to date, pay rate, bank, personal details, previous employment, the gross
-- pay of the last eight periods GrPay01-08 newest first; text dates are yyyymmdd), EMP3 (further details,
-- auto-enrolment WPR*: a fund, NEST group or output id of -1 or 0 is none), EmployeeNIEarnings (earnings
-- from UAP to UEL).
DROP TABLE IF EXISTS EMP;
CREATE TABLE EMP (EmpNo LONG, Title TEXT(10), FirstName TEXT(20), MiddleName TEXT(20), Surname TEXT(30),
    KnownAs TEXT(20), Addr1 TEXT(30), Addr2 TEXT(30), Addr3 TEXT(30), Addr4 TEXT(30), Pcode TEXT(10), Tel TEXT(20),
    EmailAddress TEXT(100), NiNo TEXT(9), Director YESNO NOT NULL DEFAULT 0, PayFreq TEXT(1), PrvTaxCode TEXT(10),
    HolsAll DOUBLE DEFAULT 0, HolsTD DOUBLE DEFAULT 0, RoundBF CURRENCY, RoundCF CURRENCY, SMPTD CURRENCY,
    SSPTD CURRENCY, TaxP45 CURRENCY, TaxPayP45 CURRENCY, NetPayTP CURRENCY, Week1Basis YESNO NOT NULL DEFAULT 0,
    Wk53Ind YESNO NOT NULL DEFAULT 0,
    NILett TEXT(1), NILettP1 TEXT(1), NILettP2 TEXT(1), NILettP3 TEXT(1),
    NI1ATD CURRENCY, NI1ATDP1 CURRENCY, NI1ATDP2 CURRENCY, NI1ATDP3 CURRENCY,       -- earnings at LEL
    NI1BTD CURRENCY, NI1BTDP1 CURRENCY, NI1BTDP2 CURRENCY, NI1BTDP3 CURRENCY,       -- LEL to PT
    NI1CTD CURRENCY, NI1CTDP1 CURRENCY, NI1CTDP2 CURRENCY, NI1CTDP3 CURRENCY,       -- PT to UAP
    NIEETD CURRENCY, NIEETDP1 CURRENCY, NIEETDP2 CURRENCY, NIEETDP3 CURRENCY,       -- employee's NI
    NIERTD CURRENCY, NIERTDP1 CURRENCY, NIERTDP2 CURRENCY, NIERTDP3 CURRENCY,       -- employer's NI
    NIPayTD CURRENCY, NIPayTDP1 CURRENCY, NIPayTDP2 CURRENCY, NIPayTDP3 CURRENCY,   -- NIable pay
    NI1FTD CURRENCY, NI1FTDP1 CURRENCY, NI1FTDP2 CURRENCY, NI1FTDP3 CURRENCY,       -- employee's and employer's
    NI1GTD CURRENCY, NI1GTDP1 CURRENCY, NI1GTDP2 CURRENCY, NI1GTDP3 CURRENCY,       -- NI rebates
    NI1DTDP1 CURRENCY, NI1DTDP2 CURRENCY,                                          -- UAP to UEL
    Lstatus TEXT(2), DeptNo SHORT, TaxCode TEXT(10), TaxPayTD CURRENCY, TaxTD CURRENCY, LastTax SHORT,
    HolPayTD CURRENCY, AlternativeDirector YESNO NOT NULL DEFAULT 0, DirPrd SHORT,
    RateInd TEXT(1), PayRate CURRENCY, StdHours CURRENCY,   -- A annual salary, W weekly salary, H hourly rate
    PayMeth TEXT(1), HoldPay TEXT(1), BankCode TEXT(8), BankAcNo TEXT(8), BSocAcNo TEXT(18), BankName TEXT(30),
    BankBran TEXT(30), PAYEE TEXT(30), NewBOBSAcno TEXT(18),
    Terminated YESNO NOT NULL DEFAULT 0, LastPayment TEXT(4), Ldate TEXT(8), RTIFPSLeavingDate DATETIME,
    Sex TEXT(1), MaritalStatus TEXT(1), Bdate TEXT(8), Jdate TEXT(8), SconNO TEXT(10),
    PrevTaxCode TEXT(10), PrevWeek1Basis YESNO NOT NULL DEFAULT 0, PrevPeriod TEXT(5), PrevPeriodNo SHORT,
    PrevOfficeNo TEXT(3), PrevOfficeRef TEXT(10), PrevLDate TEXT(8), P46Statement TEXT(1), LastIYMOption SHORT,
    P46PenPreviousEmployerName TEXT(35), P46PenDatePensionStarted TEXT(8), P46PenAnnualPension CURRENCY,
    P46PenRecentlyBereaved YESNO NOT NULL DEFAULT 0, P46ExpatEEA YESNO NOT NULL DEFAULT 0,
    P46ExpatEPM6 YESNO NOT NULL DEFAULT 0, RTIBenTaxedViaPayYTD CURRENCY, RTIPenContPAIDYTD CURRENCY,
    RTIPenContNOTPAIDYTD CURRENCY, TrvCommOption SHORT, TrvCommPayAmt CURRENCY, TrvCommSent YESNO NOT NULL DEFAULT 0,
    GrPay01 CURRENCY, GrPay02 CURRENCY, GrPay03 CURRENCY, GrPay04 CURRENCY, GrPay05 CURRENCY, GrPay06 CURRENCY,
    GrPay07 CURRENCY, GrPay08 CURRENCY);
DROP TABLE IF EXISTS EMP3;
CREATE TABLE EMP3 (EmpNo LONG, SAPTD CURRENCY, SPPTD CURRENCY, ASPPTD CURRENCY, PassportNo TEXT(20),
    HoursWorkedPerWeek DOUBLE, IrregularPaymentIndicator YESNO NOT NULL DEFAULT 0,
    P46PenOccPenInd YESNO NOT NULL DEFAULT 0, PartnerSurname TEXT(35), PartnerForename TEXT(35),
    PartnerNINumber TEXT(9), AnnualPayIndicator YESNO NOT NULL DEFAULT 0, RTILeaveDateSent YESNO NOT NULL DEFAULT 0,
    RTIPaymentAfterLeaving YESNO NOT NULL DEFAULT 0, WPRTransitionalPeriod YESNO NOT NULL DEFAULT 0,
    ApprenticeshipEndDate DATETIME, RTIFlexiblyAccessingPensionIsTaxable YESNO NOT NULL DEFAULT 0,
    RTIPensionDeathBenefitIsTaxable YESNO NOT NULL DEFAULT 0, RTIFlexiblyAccessingPensionAmount CURRENCY,
    RTIPensionDeathBenefitAmount CURRENCY, SeriousIllHealthLumpSumTaxable YESNO NOT NULL DEFAULT 0,
    SeriousIllHealthLumpSum CURRENCY, WPRPensionWorkerStatus SHORT,
    WPRPensionMemberofQualifying YESNO NOT NULL DEFAULT 0, WPRPensionWorksOutsideUK YESNO NOT NULL DEFAULT 0,
    WPRPensionFund LONG, WPRPensionAEDate DATETIME, WPRPensionPostponementDate DATETIME, WPRPensionOptInDate DATETIME,
    WPRPensionOptOutDate DATETIME, WPRPensionOptOutRef TEXT(20), WPRPensionInfoProvided DATETIME,
    WPRPensionJoinDate DATETIME, WPRContributionsCeased DATETIME, WPRNestGroup LONG, WPRNestGroupChanged DATETIME,
    WPRNestPaymentSource LONG, WPRNestPaymentSourceChanged DATETIME, WPRNestOverseasNational YESNO NOT NULL DEFAULT 0,
    WPRPenOutputCategory LONG, WPRPenOutputWorkerGroup LONG, WPRPenOutputPayGroup LONG, Country TEXT(50));
DROP TABLE IF EXISTS EmployeeNIEarnings;
CREATE TABLE EmployeeNIEarnings (EmployeeID LONG, Earnings1dTD CURRENCY, P1Earnings1dTD CURRENCY,
    P2Earnings1dTD CURRENCY, P3Earnings1dTD CURRENCY);

-- Pay history: one row for each period an employee was paid (PayYear as in STAT).
DROP TABLE IF EXISTS HistoricPayPeriod;
CREATE TABLE HistoricPayPeriod (ID INTEGER PRIMARY KEY AUTOINCREMENT, EmployeeNumber LONG, PayDate DATETIME,
    PayFrequency TEXT(1), PayYear SINGLE, PayTaxPeriod SINGLE);

-- RTI submissions (status 1 and destination 1: accepted live submissions): FPS, EPS with its figures in
-- RTIEPS, and earlier year updates (EYU).
DROP TABLE IF EXISTS RTIAuditFPS;
CREATE TABLE RTIAuditFPS (SubmissionDate DATETIME, DestinationType SHORT, SubmissionStatus SHORT,
    CorrelationID TEXT(50), TaxYear LONG, PayFrequency TEXT(1), PayPeriod SHORT, NoOfEmployeesPaid LONG,
    TotalTax CURRENCY, TotalErsNI CURRENCY, TotalEesNI CURRENCY, TotalStudentLoan CURRENCY,
    FinalForYear YESNO NOT NULL DEFAULT 0);
DROP TABLE IF EXISTS RTIAuditEPS;
CREATE TABLE RTIAuditEPS (SubmissionDate DATETIME, DestinationType SHORT, SubmissionStatus SHORT,
    CorrelationID TEXT(50), TaxYear LONG, PayMonth SHORT, FinalForYear YESNO NOT NULL DEFAULT 0);
DROP TABLE IF EXISTS RTIEPS;
CREATE TABLE RTIEPS (TaxYear LONG, TaxMonth SHORT, EPSMonth SHORT, Submitted YESNO NOT NULL DEFAULT 0,
    DateSent DATETIME, SMPRecovered CURRENCY, SMPCompensation CURRENCY, OSPPRecovered CURRENCY,
    OSPPCompensation CURRENCY, ASPPRecovered CURRENCY, ASPPCompensation CURRENCY, SAPRecovered CURRENCY,
    SAPCompensation CURRENCY, SSPRecovered CURRENCY, NICHolidays CURRENCY, CISDeductions CURRENCY,
    AdvanceFromHMRC CURRENCY, FinalForYear YESNO NOT NULL DEFAULT 0, NoPayment YESNO NOT NULL DEFAULT 0,
    CeasedTrading YESNO NOT NULL DEFAULT 0, NoFuturePayment YESNO NOT NULL DEFAULT 0, NoFuturePaymentStart DATETIME,
    NoFuturePaymentEnd DATETIME, EmploymentAllowance SHORT);  -- employment allowance: -1, 0 or 1
DROP TABLE IF EXISTS RTIAuditEYU;
CREATE TABLE RTIAuditEYU (SubmissionDate DATETIME, DestinationType SHORT, SubmissionStatus SHORT,
    CorrelationID TEXT(50), TaxYear LONG, EmpId LONG, Surname TEXT(30), Forename TEXT(20), TaxCode TEXT(10),
    GrTaxablePay CURRENCY, Tax CURRENCY, NiLetter1 TEXT(1), NILetter2 TEXT(1), NILetter3 TEXT(1), NiLetter4 TEXT(1),
    EmpeeNIC1 CURRENCY, EmpeeNIC2 CURRENCY, EmpeeNIC3 CURRENCY, EmpeeNIC4 CURRENCY,
    EmperNIC1 CURRENCY, EmperNIC2 CURRENCY, EmperNIC3 CURRENCY, EmperNIC4 CURRENCY,
    EarningsToLEL1 CURRENCY, EarningsToLEL2 CURRENCY, EarningsToLEL3 CURRENCY, EarningsToLEL4 CURRENCY,
    LELToThr1 CURRENCY, LELToThr2 CURRENCY, LELToThr3 CURRENCY, LELToThr4 CURRENCY,
    ThrToUAP1 CURRENCY, ThrToUAP2 CURRENCY, ThrToUAP3 CURRENCY, ThrToUAP4 CURRENCY,
    UAPToUEL1 CURRENCY, UAPToUEL2 CURRENCY, UAPToUEL3 CURRENCY, UAPToUEL4 CURRENCY,
    SSP CURRENCY, SMP CURRENCY, OSPP CURRENCY, ASPP CURRENCY, SAP CURRENCY, SLoanRec CURRENCY,
    NIPay1 CURRENCY, NIPay2 CURRENCY, NIPay3 CURRENCY, NIPay4 CURRENCY,
    GrossPension CURRENCY, NetPension CURRENCY, TrivComAmount CURRENCY);

-- The payroll's settings (add-detail.sh adds to them). Pay codes PAY: PAYE-Master's fixed codes 1-10 and the
-- company's own from 11, numbered without gaps; type A addition, D deduction; taxable, NIable, qualifying and
-- pensionable earnings; PayPrm the rate factor of hours (1.5 time and a half).
DROP TABLE IF EXISTS PAY;
CREATE TABLE PAY (PayNo SHORT PRIMARY KEY, PayDesc TEXT(20), PayType TEXT(1), PayTax YESNO NOT NULL DEFAULT 0,
    PayNI YESNO NOT NULL DEFAULT 0, PayQE YESNO NOT NULL DEFAULT 0, PayPF YESNO NOT NULL DEFAULT 0, PayPrm CURRENCY);
INSERT INTO PAY VALUES (1, 'Basic Hours', 'A', 1, 1, 1, 1, 1), (2, 'Salary', 'A', 1, 1, 1, 1, 1),
    (3, 'Overtime', 'A', 1, 1, 1, 0, 1.5), (4, 'Bonus', 'A', 1, 1, 1, 0, 1), (5, 'Commission', 'A', 1, 1, 1, 0, 1),
    (6, 'Saving SMP', 'A', 1, 1, 1, 1, 1), (7, 'Normal SMP', 'A', 1, 1, 1, 0, 1), (8, 'SSP', 'A', 1, 1, 0, 0, 1),
    (9, 'Holiday Pay', 'A', 1, 1, 1, 1, 1), (10, 'Expenses', 'A', 0, 0, 0, 0, 1);
DROP TABLE IF EXISTS DEPT;
CREATE TABLE DEPT (DeptNo SHORT PRIMARY KEY, DeptName TEXT(30));
-- The defaults of a new employee.
DROP TABLE IF EXISTS EMPDEF;
CREATE TABLE EMPDEF (Title TEXT(10), Sex TEXT(1), Deptno SHORT, TaxCode TEXT(10), Week1Basis YESNO NOT NULL DEFAULT 0,
    NILett TEXT(1), PayFreq TEXT(1), PayMeth TEXT(1), HolsAll DOUBLE, WorkingDays SHORT);
INSERT INTO EMPDEF VALUES ('', '', 0, '1257L', 0, 'A', CASE WHEN CAST(@m AS INTEGER) > 0 THEN 'M' ELSE 'W' END, 'C', 28, 5);

-- Pay calendar: each tax period of the current year of each pay frequency in use, with its pay date (PeriodEnd,
-- as the pay history's); add-employee.sh marks the periods paid as Calculated. MonthlyType as PAYE-Master keeps it.
DROP TABLE IF EXISTS PayCalendarInfo;
CREATE TABLE PayCalendarInfo (TaxYear LONG, MonthlyType SHORT);
INSERT INTO PayCalendarInfo SELECT TaxYear, 3 FROM STAT;
DROP TABLE IF EXISTS PayCalendar;
CREATE TABLE PayCalendar (PayFrequency TEXT(1), TaxYear LONG, PayPeriod SHORT, TaxPeriodStart DATETIME,
    TaxPeriodEnd DATETIME, PeriodEnd DATETIME, Calculated YESNO NOT NULL DEFAULT 0);
WITH RECURSIVE f(freq, yr, days, n) AS (
        SELECT 'W', PEndYearEndW, 7, 52 FROM STAT UNION ALL SELECT '2', PEndYearEnd2, 14, 26 FROM STAT
        UNION ALL SELECT '4', PEndYearEnd4, 28, 13 FROM STAT UNION ALL SELECT 'M', PEndYearEndM, 0, 12 FROM STAT),
    p(freq, yr, days, n, k) AS (SELECT freq, yr, days, n, 1 FROM f WHERE yr > 0
        UNION ALL SELECT freq, yr, days, n, k + 1 FROM p WHERE k < n),
    d(freq, yr, k, s, e, pay) AS (SELECT freq, yr, k,
        CASE days WHEN 0 THEN date((yr - 1) || '-04-06', '+' || (k - 1) || ' months')
                  ELSE date((yr - 1) || '-04-06', '+' || (days * (k - 1)) || ' days') END,
        CASE days WHEN 0 THEN date((yr - 1) || '-04-05', '+' || k || ' months')
                  ELSE date((yr - 1) || '-04-05', '+' || (days * k) || ' days') END,
        CASE days WHEN 0 THEN date((yr - 1) || '-04-28', '+' || (k - 1) || ' months')
                  ELSE date((yr - 1) || '-04-12', '+' || (days * (k - 1)) || ' days') END FROM p)
INSERT INTO PayCalendar (PayFrequency, TaxYear, PayPeriod, TaxPeriodStart, TaxPeriodEnd, PeriodEnd)
    SELECT freq, yr, k, s || ' 00:00:00', e || ' 00:00:00', pay || ' 00:00:00' FROM d;

-- Auto-enrolment: pension funds PFCO (FundNo as EMP3.WPRPensionFund, COM.WPRPensionFundId and PEN's fund numbers
-- name it; OutputFile 1 NEST ... 8; a password with PasswordEncrypted held as Base64 of its UTF-8 text;
-- ContPensionType 1-3, 6 or 7-9), NEST groups and payment sources, and the pension file's output categories,
-- worker groups and pay groups.
DROP TABLE IF EXISTS PFCO;
CREATE TABLE PFCO (FundNo LONG PRIMARY KEY, FundName TEXT(40), Addr1 TEXT(35), Addr2 TEXT(35), Addr3 TEXT(35),
    Pcode TEXT(10), Tel TEXT(20), Contact TEXT(35), EmailAddress TEXT(100), Website TEXT(100),
    EmployeePortal TEXT(100), SchemeRef TEXT(20), UniqueId TEXT(50), WPRNestEmpRef TEXT(20),
    BkName TEXT(30), BkAddr1 TEXT(35), BkAddr2 TEXT(35), BkAddr3 TEXT(35), BkPCode TEXT(10), BkSortCode TEXT(8),
    BkAcNo TEXT(8), BkAcName TEXT(30), BKRef1 TEXT(18), BKRef2 TEXT(18), OutputFile SHORT, includedEmployees SHORT,
    QualifyingScheme YESNO NOT NULL DEFAULT 0, SchemeType SHORT, AddEEsToERs YESNO NOT NULL DEFAULT 0,
    IgnoreUnderpayment YESNO NOT NULL DEFAULT 0, PensionFundUsername TEXT(50), PensionFundPassword TEXT(100),
    PasswordEncrypted YESNO NOT NULL DEFAULT 0, OutputCategory TEXT(50), PayGroup TEXT(50), WorkerGroup TEXT(50),
    ContPensionType SHORT, SpecialTax YESNO NOT NULL DEFAULT 0);
DROP TABLE IF EXISTS WPRNestGroups;
CREATE TABLE WPRNestGroups (Number LONG, Description TEXT(40));
DROP TABLE IF EXISTS WPRNestSources;
CREATE TABLE WPRNestSources (Number LONG, Description TEXT(40));
DROP TABLE IF EXISTS WPROutputCategories;
CREATE TABLE WPROutputCategories (Id LONG PRIMARY KEY, OutputCategory TEXT(50));
DROP TABLE IF EXISTS WPROutputWorkerGroups;
CREATE TABLE WPROutputWorkerGroups (Id LONG PRIMARY KEY, WorkerGroup TEXT(50));
DROP TABLE IF EXISTS WPROutputPayGroups;
CREATE TABLE WPROutputPayGroups (Id LONG PRIMARY KEY, PayGroup TEXT(50));

-- The employment allowance of a year (set against employer's NI so far, and left), and the apprenticeship levy:
-- whether the company pays it with its allowance for the year, and each month's pay bill, allowance and levy.
DROP TABLE IF EXISTS EmploymentAllowance;
CREATE TABLE EmploymentAllowance (TaxYear LONG, AllowancePaid CURRENCY, Remaining CURRENCY);
DROP TABLE IF EXISTS ApprenticeshipLevy;
CREATE TABLE ApprenticeshipLevy (TaxYear LONG, ApprenticeshipLevyIndicator YESNO NOT NULL DEFAULT 0,
    ActualAllowance CURRENCY);
DROP TABLE IF EXISTS ApprenticeshipLevyMonths;
CREATE TABLE ApprenticeshipLevyMonths (TaxYear LONG, PayBill CURRENCY, Allowance CURRENCY, LevyPaid CURRENCY);

-- Each employee's pay records P11, one a period paid: NI letter, NIable pay and statutory pay with what of it
-- is recovered. Standing pay VAR: up to 15 pay codes an employee is paid each period, each an amount or hours
-- (PayAmH) at a rate factor (PayPrm, 0 for the code's own). SSP qualifying days QUALPAT (ID = EmpNo).
DROP TABLE IF EXISTS P11;
CREATE TABLE P11 (EmpID LONG, Freq TEXT(1), Prd SHORT, NILett TEXT(1), NIPayTP CURRENCY, SMPTP CURRENCY,
    SMPRecTP CURRENCY, SPPTP CURRENCY, SPPRecTP CURRENCY, SAPTP CURRENCY, SAPRecTP CURRENCY, ASPPTP CURRENCY,
    ASPPRecTP CURRENCY);
DROP TABLE IF EXISTS VAR;
CREATE TABLE VAR (EmpID LONG PRIMARY KEY,
    PayCod01 SHORT DEFAULT 0, PayCod02 SHORT DEFAULT 0, PayCod03 SHORT DEFAULT 0, PayCod04 SHORT DEFAULT 0,
    PayCod05 SHORT DEFAULT 0, PayCod06 SHORT DEFAULT 0, PayCod07 SHORT DEFAULT 0, PayCod08 SHORT DEFAULT 0,
    PayCod09 SHORT DEFAULT 0, PayCod10 SHORT DEFAULT 0, PayCod11 SHORT DEFAULT 0, PayCod12 SHORT DEFAULT 0,
    PayCod13 SHORT DEFAULT 0, PayCod14 SHORT DEFAULT 0, PayCod15 SHORT DEFAULT 0,
    PayAmH01 YESNO NOT NULL DEFAULT 0, PayAmH02 YESNO NOT NULL DEFAULT 0, PayAmH03 YESNO NOT NULL DEFAULT 0,
    PayAmH04 YESNO NOT NULL DEFAULT 0, PayAmH05 YESNO NOT NULL DEFAULT 0, PayAmH06 YESNO NOT NULL DEFAULT 0,
    PayAmH07 YESNO NOT NULL DEFAULT 0, PayAmH08 YESNO NOT NULL DEFAULT 0, PayAmH09 YESNO NOT NULL DEFAULT 0,
    PayAmH10 YESNO NOT NULL DEFAULT 0, PayAmH11 YESNO NOT NULL DEFAULT 0, PayAmH12 YESNO NOT NULL DEFAULT 0,
    PayAmH13 YESNO NOT NULL DEFAULT 0, PayAmH14 YESNO NOT NULL DEFAULT 0, PayAmH15 YESNO NOT NULL DEFAULT 0,
    PayPrm01 CURRENCY, PayPrm02 CURRENCY, PayPrm03 CURRENCY, PayPrm04 CURRENCY, PayPrm05 CURRENCY,
    PayPrm06 CURRENCY, PayPrm07 CURRENCY, PayPrm08 CURRENCY, PayPrm09 CURRENCY, PayPrm10 CURRENCY,
    PayPrm11 CURRENCY, PayPrm12 CURRENCY, PayPrm13 CURRENCY, PayPrm14 CURRENCY, PayPrm15 CURRENCY,
    PayAmt01 CURRENCY, PayAmt02 CURRENCY, PayAmt03 CURRENCY, PayAmt04 CURRENCY, PayAmt05 CURRENCY,
    PayAmt06 CURRENCY, PayAmt07 CURRENCY, PayAmt08 CURRENCY, PayAmt09 CURRENCY, PayAmt10 CURRENCY,
    PayAmt11 CURRENCY, PayAmt12 CURRENCY, PayAmt13 CURRENCY, PayAmt14 CURRENCY, PayAmt15 CURRENCY);
DROP TABLE IF EXISTS QUALPAT;
CREATE TABLE QUALPAT (ID LONG PRIMARY KEY, Sunday YESNO NOT NULL DEFAULT 0, Monday YESNO NOT NULL DEFAULT 0,
    Tuesday YESNO NOT NULL DEFAULT 0, Wednesday YESNO NOT NULL DEFAULT 0, Thursday YESNO NOT NULL DEFAULT 0,
    Friday YESNO NOT NULL DEFAULT 0, Saturday YESNO NOT NULL DEFAULT 0);

-- Attachments of earnings ATTACH (type 1 student loan, 12 postgraduate loan, 2-7 and 10 court orders and
-- council tax, 11 direct earnings attachment; status A active, T; dates yyyymmdd) with their authorities AUTH.
DROP TABLE IF EXISTS ATTACH;
CREATE TABLE ATTACH (EmpID LONG, Type SHORT, Status TEXT(1), Priority TEXT(2), Authority LONG, Ref TEXT(30),
    CSAReference TEXT(30), StartDate TEXT(8), EndDate TEXT(8), AmtOriginal CURRENCY, AmtToDeduct CURRENCY,
    AmtRemaining CURRENCY, AmtDedYTD CURRENCY, RefundAmountTD CURRENCY, DEDBFwd CURRENCY, PENormal CURRENCY,
    AmtPct YESNO NOT NULL DEFAULT 0, DEARate SHORT, StudentLoanPlanType SHORT);
DROP TABLE IF EXISTS AUTH;
CREATE TABLE AUTH (AuthNo LONG PRIMARY KEY, AuthName TEXT(40));

-- Pensions PEN, one row an employee: a main scheme, AVC, FSAVC, stakeholder and auto-enrolment (AUTO*) each with
-- its status (A or T active), fund, employee's and employer's contribution (a percentage when *Percent) and
-- year to date; SchemeType N, P, CN, CR, CA or SS, AutoSchemeType N, SH or SS.
DROP TABLE IF EXISTS PEN;
CREATE TABLE PEN (EmpID LONG PRIMARY KEY,
    Status TEXT(1), FundNo LONG, SchemeType TEXT(2), SchemeRef TEXT(20), EEContrib CURRENCY, EEYTD CURRENCY,
    ERContrib CURRENCY, ERYTD CURRENCY, EEPercent YESNO NOT NULL DEFAULT 0, ERPercent YESNO NOT NULL DEFAULT 0,
    AVCStatus TEXT(1), AVCFundNo LONG, AVCSchemeRef TEXT(20), AVCEEContrib CURRENCY, AVCEEYTD CURRENCY,
    AVCERContrib CURRENCY, AVCERYTD CURRENCY, AVCEEPercent YESNO NOT NULL DEFAULT 0,
    AVCERPercent YESNO NOT NULL DEFAULT 0, AVCSubtractTax YESNO NOT NULL DEFAULT 0,
    FAVCStatus TEXT(1), FAVCFundNo LONG, FAVCSchemeRef TEXT(20), FAVCEEContrib CURRENCY, FAVCEEYTD CURRENCY,
    FAVCERContrib CURRENCY, FAVCERYTD CURRENCY, FAVCEEPercent YESNO NOT NULL DEFAULT 0,
    FAVCERPercent YESNO NOT NULL DEFAULT 0, FAVCSubtractTax YESNO NOT NULL DEFAULT 0,
    STKHStatus TEXT(1), STKHFundNo LONG, STKHSchemeRef TEXT(20), STKHEEContrib CURRENCY, STKHEEYTD CURRENCY,
    STKHERContrib CURRENCY, STKHERYTD CURRENCY, STKHEEPercent YESNO NOT NULL DEFAULT 0,
    STKHERPercent YESNO NOT NULL DEFAULT 0, STKHSubtractTax YESNO NOT NULL DEFAULT 0,
    AUTOStatus TEXT(1), AutoFundNo LONG, AutoSchemeType TEXT(2), AUTOEEContrib CURRENCY, AUTOEEYTD CURRENCY,
    AUTOERContrib CURRENCY, AUTOERYTD CURRENCY, AutoEEPercent YESNO NOT NULL DEFAULT 0,
    AUTOERPercent YESNO NOT NULL DEFAULT 0, ContEEContrib CURRENCY, ContERContrib CURRENCY,
    ContEEPercent YESNO NOT NULL DEFAULT 0, ContERPercent YESNO NOT NULL DEFAULT 0,
    EmpNISavings YESNO NOT NULL DEFAULT 0, EmpNISavingPercent CURRENCY, AutoNISavingYTD CURRENCY);

-- Family absences (type 1 adoption, 2 maternity, 3 paternity, 4 shared parental, 6 and 7 neonatal) with the
-- weekly statutory payments of each, PeriodPaid once paid.
DROP TABLE IF EXISTS Absences;
CREATE TABLE Absences (ID LONG PRIMARY KEY, EmployeeID LONG, Type SHORT, DateFrom DATETIME, ArrivalDate DATETIME,
    ActualArrivalDate DATETIME, MPPDateFrom DATETIME, MPPDateTo DATETIME, AverageWeeklyGrossPay CURRENCY,
    ASPPWeeks SHORT, MPPWeeks SHORT, MPPStillBorn YESNO NOT NULL DEFAULT 0, KITDays SHORT);
DROP TABLE IF EXISTS AbsencePayments;
CREATE TABLE AbsencePayments (ID INTEGER PRIMARY KEY AUTOINCREMENT, AbsenceID LONG, ToPay CURRENCY,
    PeriodPaid YESNO NOT NULL DEFAULT 0);
