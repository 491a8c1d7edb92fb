-- Stand-in for a PAYE-Master company file PMnnn.DTA made by make-company.sh: adds one detail of the payroll, of
-- the kind @kind, from the values @v1, @v2... (0 where left out; dates yyyy-mm-dd, text dates yyyymmdd, '' for
-- none). Each statement acts for its own kind only; add-detail.sh lists the kinds. Year: STAT's TaxYear.
CREATE TEMP TABLE k AS SELECT @kind AS kind, (SELECT TaxYear FROM STAT) AS yr;

-- The company's.
INSERT OR REPLACE INTO PAY SELECT @v1, @v2, @v3, @v4, @v5, @v6, @v7, @v8 WHERE @kind = 'PAY';
INSERT OR REPLACE INTO DEPT SELECT @v1, @v2 WHERE @kind = 'DEPT';
INSERT OR REPLACE INTO AUTH SELECT @v1, @v2 WHERE @kind = 'AUTH';
UPDATE COM SET CoBankCode = @v1, CoBankName = @v2, CoBankAddr = @v3, CoBankAcNo = @v4, CoBankRef1 = @v5,
    CoBankRef2 = @v6, CoBankUseInEPS = @v7 WHERE @kind = 'BANK';
INSERT INTO WPRCountries SELECT (SELECT ifnull(max(ID), 0) + 1 FROM WPRCountries), @v5
    WHERE @kind = 'CONTACT' AND NOT EXISTS (SELECT 1 FROM WPRCountries WHERE Country = @v5);
UPDATE COM SET WPRContactName = @v1, WPRContactAddress1 = @v2, WPRContactAddress2 = @v3, WPRContactPostcode = @v4,
    WPRContactCountry = (SELECT ID FROM WPRCountries WHERE Country = @v5), WPRContactTel = @v6,
    WPRContactEmail = @v7, WPRContactSignatory = @v8 WHERE @kind = 'CONTACT';
UPDATE COM SET WPRPensionFundId = @v1, WPRStagingDate = nullif(@v2, '') || ' 00:00:00', WPRDeferralPeriodType = 1,
    WPRDeferralPeriod = @v3, WPRDeferralPeriodEligibleType = 1, WPRDeferralPeriodEligible = @v3,
    WPRReEnrolmentDate = nullif(@v4, '') || ' 00:00:00', WPRPreviousReEnrolmentDate = nullif(@v5, '') || ' 00:00:00',
    WPRNestEmployerRef = @v6, WPRNestPayFreq = @v7, OEReminderThreshold = @v8, WPRSendNESTFile = @v9,
    WPRWithholdContributions = @v10, AW_NominateContactComplete = @v11, AW_AssessWorkforceComplete = @v11,
    AW_EarningsComplete = @v11, AW_PostponementPeriodComplete = @v11, AW_DeclarationComplianceComplete = @v11
    WHERE @kind = 'PENSION';
INSERT OR REPLACE INTO PFCO (FundNo, FundName, OutputFile, SchemeRef, UniqueId, WPRNestEmpRef, QualifyingScheme,
    PensionFundUsername, PensionFundPassword, PasswordEncrypted, ContPensionType, OutputCategory, PayGroup,
    WorkerGroup)
    SELECT @v1, @v2, @v3, @v4, @v4, iif(@v3 = '1', @v4, ''), CAST(@v3 AS INTEGER) > 0, @v5, @v6, @v7, @v8, @v9, @v10, @v11
    WHERE @kind = 'FUND';
INSERT INTO WPRNestGroups SELECT @v2, @v3 WHERE @kind = 'NEST' AND @v1 = 'group';
INSERT INTO WPRNestSources SELECT @v2, @v3 WHERE @kind = 'NEST' AND @v1 = 'source';
INSERT OR REPLACE INTO WPROutputCategories SELECT @v2, @v3 WHERE @kind = 'OUTPUT' AND @v1 = 'category';
INSERT OR REPLACE INTO WPROutputWorkerGroups SELECT @v2, @v3 WHERE @kind = 'OUTPUT' AND @v1 = 'workergroup';
INSERT OR REPLACE INTO WPROutputPayGroups SELECT @v2, @v3 WHERE @kind = 'OUTPUT' AND @v1 = 'paygroup';
UPDATE COM SET EmploymentAllowance = @v1 WHERE @kind = 'ALLOWANCE';
INSERT INTO EmploymentAllowance SELECT yr, @v2, @v3 FROM k WHERE kind = 'ALLOWANCE';
INSERT INTO ApprenticeshipLevy SELECT yr, @v1, @v2 FROM k WHERE kind = 'LEVY';
INSERT INTO ApprenticeshipLevyMonths SELECT yr, bill, round(@v2 / 12.0, 2), levy
    FROM k, (SELECT column1 AS bill, column2 AS levy FROM (VALUES (@v3, @v4), (@v5, @v6), (@v7, @v8), (@v9, @v10),
        (@v11, @v12), (@v13, @v14), (@v15, @v16), (@v17, @v18), (@v19, @v20), (@v21, @v22), (@v23, @v24), (@v25, @v26)))
    WHERE kind = 'LEVY' AND CAST(bill AS REAL) <> 0;

-- An employee's (@v1 the employee number).
UPDATE EMP SET Sex = @v2, MaritalStatus = @v3, Bdate = @v4, Jdate = @v5, DeptNo = @v6, HolPayTD = @v7
    WHERE @kind = 'DETAILS' AND EmpNo = @v1;
UPDATE EMP SET RateInd = @v2, PayRate = @v3, StdHours = @v4 WHERE @kind = 'RATE' AND EmpNo = @v1;
UPDATE EMP SET PayMeth = 'B', BankCode = @v2, BankAcNo = @v3, PAYEE = @v4, BankName = @v5, BankBran = @v6
    WHERE @kind = 'EMPBANK' AND EmpNo = @v1;
INSERT OR REPLACE INTO VAR (
    EmpID, PayCod01, PayAmH01, PayPrm01, PayAmt01, PayCod02, PayAmH02, PayPrm02, PayAmt02, PayCod03, PayAmH03,
    PayPrm03, PayAmt03, PayCod04, PayAmH04, PayPrm04, PayAmt04, PayCod05, PayAmH05, PayPrm05, PayAmt05,
    PayCod06, PayAmH06, PayPrm06, PayAmt06, PayCod07, PayAmH07, PayPrm07, PayAmt07, PayCod08, PayAmH08,
    PayPrm08, PayAmt08, PayCod09, PayAmH09, PayPrm09, PayAmt09, PayCod10, PayAmH10, PayPrm10, PayAmt10,
    PayCod11, PayAmH11, PayPrm11, PayAmt11, PayCod12, PayAmH12, PayPrm12, PayAmt12, PayCod13, PayAmH13,
    PayPrm13, PayAmt13, PayCod14, PayAmH14, PayPrm14, PayAmt14, PayCod15, PayAmH15, PayPrm15, PayAmt15)
SELECT
    @v1, @v2, @v3, @v4, @v5, @v6, @v7, @v8, @v9, @v10, @v11, @v12, @v13, @v14, @v15, @v16, @v17, @v18, @v19,
    @v20, @v21, @v22, @v23, @v24, @v25, @v26, @v27, @v28, @v29, @v30, @v31, @v32, @v33, @v34, @v35, @v36, @v37,
    @v38, @v39, @v40, @v41, @v42, @v43, @v44, @v45, @v46, @v47, @v48, @v49, @v50, @v51, @v52, @v53, @v54, @v55,
    @v56, @v57, @v58, @v59, @v60, @v61 WHERE @kind = 'VAR';
INSERT INTO ATTACH (EmpID, Type, Status, Priority, Authority, Ref, CSAReference, StartDate, EndDate, AmtOriginal,
                    AmtToDeduct, AmtRemaining, AmtDedYTD, AmtPct, DEARate, StudentLoanPlanType)
    SELECT @v1, @v2, 'A', '1', @v3, @v4, @v4, @v5, '', @v6, @v7, @v8, @v9, @v10, @v11, @v12 WHERE @kind = 'ATTACH';
INSERT OR REPLACE INTO PEN (EmpID, AUTOStatus, AutoFundNo, AutoSchemeType, AUTOEEContrib, AUTOERContrib, AUTOEEYTD,
                            AUTOERYTD, AutoEEPercent, AUTOERPercent, ContEEContrib, ContERContrib, ContEEPercent,
                            ContERPercent)
    SELECT @v1, 'A', @v2, @v3, @v4, @v5, @v6, @v7, 1, 1, @v4, @v5, 1, 1 WHERE @kind = 'AUTOPEN';
UPDATE EMP3 SET WPRPensionWorkerStatus = @v2, WPRPensionMemberofQualifying = 1, WPRPensionFund = @v3,
    WPRPensionAEDate = nullif(@v4, '') || ' 00:00:00', WPRPensionOptInDate = nullif(@v5, '') || ' 00:00:00',
    WPRPensionJoinDate = coalesce(nullif(@v4, ''), nullif(@v5, '')) || ' 00:00:00', WPRNestGroup = @v6,
    WPRNestPaymentSource = @v7, WPRPenOutputCategory = @v8, WPRPenOutputWorkerGroup = @v9,
    WPRPenOutputPayGroup = @v10 WHERE @kind = 'AE' AND EmpNo = @v1;
INSERT OR REPLACE INTO QUALPAT SELECT @v1, substr(@v2, 1, 1), substr(@v2, 2, 1), substr(@v2, 3, 1), substr(@v2, 4, 1),
    substr(@v2, 5, 1), substr(@v2, 6, 1), substr(@v2, 7, 1) WHERE @kind = 'QUALPAT';

-- A family absence: its weekly payments, the first ones paid in the employee's last period (in P11 with 92%
-- recovered, and in the statutory pay to date).
CREATE TEMP TABLE a AS SELECT CAST(@v1 AS INTEGER) AS emp, CAST(@v3 AS INTEGER) AS type,
    CAST(@v7 AS REAL) AS weekly, CAST(@v8 AS INTEGER) AS weeks, CAST(@v9 AS INTEGER) AS paid,
    round(@v7 * @v9, 2) AS amount, round(@v7 * @v9 * 0.92, 2) AS recovered WHERE @kind = 'ABSENCE';
INSERT INTO Absences (ID, EmployeeID, Type, DateFrom, ArrivalDate, MPPDateFrom, MPPDateTo, AverageWeeklyGrossPay,
                      ASPPWeeks, MPPWeeks, KITDays)
    SELECT @v2, emp, type, @v4 || ' 00:00:00', @v5 || ' 00:00:00', @v4 || ' 00:00:00',
           date(@v4, '+' || (7 * weeks - 1) || ' days') || ' 00:00:00', @v6, 0, 0, 0 FROM a;
WITH RECURSIVE w(n) AS (SELECT 1 FROM a WHERE weeks > 0 UNION ALL SELECT n + 1 FROM w, a WHERE n < weeks)
INSERT INTO AbsencePayments (AbsenceID, ToPay, PeriodPaid) SELECT @v2, weekly, n <= paid FROM w, a;
UPDATE P11 SET SAPTP = SAPTP + iif(type = 1, amount, 0), SAPRecTP = SAPRecTP + iif(type = 1, recovered, 0),
    SMPTP = SMPTP + iif(type = 2, amount, 0), SMPRecTP = SMPRecTP + iif(type = 2, recovered, 0),
    SPPTP = SPPTP + iif(type = 3, amount, 0), SPPRecTP = SPPRecTP + iif(type = 3, recovered, 0),
    ASPPTP = ASPPTP + iif(type = 4, amount, 0), ASPPRecTP = ASPPRecTP + iif(type = 4, recovered, 0)
    FROM a WHERE EmpID = emp AND Prd = (SELECT LastTax FROM EMP WHERE EmpNo = emp);
UPDATE EMP SET SMPTD = ifnull(SMPTD, 0) + iif(type = 2, amount, 0) FROM a WHERE EmpNo = emp;
UPDATE EMP3 SET SAPTD = ifnull(SAPTD, 0) + iif(type = 1, amount, 0), SPPTD = ifnull(SPPTD, 0) + iif(type = 3, amount, 0),
    ASPPTD = ifnull(ASPPTD, 0) + iif(type = 4, amount, 0) FROM a WHERE EmpNo = emp;
DROP TABLE a;
DROP TABLE k;
