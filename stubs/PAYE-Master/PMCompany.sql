-- Stand-in for a PAYE-Master company file PMnnn.DTA: the company record that the conversion's checks read, and
-- the tables the conversion copies from (company details COM, year ends STAT, employees EMP / EMP3 with their
-- NI, pay history, RTI submissions), these empty but for the company's own rows. add-employee.sh and
-- add-submission.sh add employees and submissions. Parameters as make-company.sh takes them. Run by make-company.sh.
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
-- ends (2025 = 2024/25); the highest is the company's current year.
DROP TABLE IF EXISTS STAT;
CREATE TABLE STAT (PEndYearEndW LONG, PEndYearEnd2 LONG, PEndYearEnd4 LONG, PEndYearEndM LONG);
INSERT INTO STAT VALUES (@w, @f2, @f4, @m);

-- Company details: name, tax office and reference given; RTI submissions on.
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
    WPRContactEmail TEXT(254), WPRContactSignatory TEXT(80), WPRContactUseCompanyDetails YESNO NOT NULL DEFAULT 0);
INSERT INTO COM (CoName, CoTaxDistrict, CoTaxRef, CeasedTradingDate, RTISubmissions)
    VALUES (@coname, @taxoffice, @taxref, @ceased, 1);
DROP TABLE IF EXISTS WPRCountries;
CREATE TABLE WPRCountries (ID LONG, Country TEXT(50));

-- Employees: EMP (NI letter and year-to-date NI figures of the current letter and of up to three earlier
-- ones, P1-P3), EMP3 (further details), EmployeeNIEarnings (earnings from UAP to UEL).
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
    NIPayTD CURRENCY, NIPayTDP1 CURRENCY, NIPayTDP2 CURRENCY, NIPayTDP3 CURRENCY);  -- NIable pay
DROP TABLE IF EXISTS EMP3;
CREATE TABLE EMP3 (EmpNo LONG, SAPTD CURRENCY, SPPTD CURRENCY, ASPPTD CURRENCY, PassportNo TEXT(20),
    HoursWorkedPerWeek DOUBLE, IrregularPaymentIndicator YESNO NOT NULL DEFAULT 0,
    P46PenOccPenInd YESNO NOT NULL DEFAULT 0, PartnerSurname TEXT(35), PartnerForename TEXT(35),
    PartnerNINumber TEXT(9), AnnualPayIndicator YESNO NOT NULL DEFAULT 0, RTILeaveDateSent YESNO NOT NULL DEFAULT 0,
    RTIPaymentAfterLeaving YESNO NOT NULL DEFAULT 0, WPRTransitionalPeriod YESNO NOT NULL DEFAULT 0,
    ApprenticeshipEndDate DATETIME, RTIFlexiblyAccessingPensionIsTaxable YESNO NOT NULL DEFAULT 0,
    RTIPensionDeathBenefitIsTaxable YESNO NOT NULL DEFAULT 0, RTIFlexiblyAccessingPensionAmount CURRENCY,
    RTIPensionDeathBenefitAmount CURRENCY, SeriousIllHealthLumpSumTaxable YESNO NOT NULL DEFAULT 0,
    SeriousIllHealthLumpSum CURRENCY);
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
