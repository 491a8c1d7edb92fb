-- XDATA_BLK.MDB (DataLocation): Earnie's blank company file, copied to <nnnn>DATA.MDB in the converted-company
-- folder for each company converted. Only the tables and columns that the conversion writes there and reads
-- back; the build makes the SQLite file from this script (see stubs/JetOleDb for the column types).
-- Autonumber columns are INTEGER PRIMARY KEY AUTOINCREMENT.

-- AddIPPCompany() (stage "Add Earnie Company Simple Types"): one row per PM COM row.
CREATE TABLE [Company] (
    [CompanyNo] LONG,
    [FileLocation] TEXT(255),
    [Address1] TEXT(30),
    [Address2] TEXT(30),
    [Address3] TEXT(30),
    [Address4] TEXT(30),
    [TaxDistrictName] TEXT(50),
    [DSSECONCode] TEXT(15),
    [DSSEmployerCode] TEXT(15),
    [Name] TEXT(50),
    [Address5] TEXT(30),
    [DSSPermit] TEXT(20),
    [TaxDistrictNo] TEXT(10),
    [TaxEmployerRef] TEXT(15),
    [IROSForename] TEXT(35),
    [IROSSurname] TEXT(255),
    [IROSEmail] TEXT(129),
    [IROSTelephone] TEXT(20),
    [IROSRole] TEXT(20),
    [IROSPassword] TEXT(35),
    [IROSID] TEXT(35),
    [IROSIYM] YESNO DEFAULT 0,
    [CMSRef] TEXT(12),
    [CeasedTrading] DATETIME,
    [TaxAccountNumber] TEXT(20),
    [RTIEnabled] YESNO DEFAULT 0,
    [CoTaxRef] TEXT(10),
    [SAUTR] TEXT(10),
    [RTIAllEmpsInTaxRef] SHORT,
    [AnnualScheme] YESNO DEFAULT 0,
    [OpenEnrol] YESNO DEFAULT 0,
    [PCName] TEXT(80),
    [PCAddress1] TEXT(35),
    [PCAddress2] TEXT(35),
    [PCAddress3] TEXT(35),
    [PCAddress4] TEXT(35),
    [PCPostcode] TEXT(8),
    [PCCountry] TEXT(50),
    [PCTelephone] TEXT(35),
    [PCEmail] TEXT(254),
    [PCSignatory] TEXT(80),
    [PCUseCompanyDetails] YESNO DEFAULT 0,
    -- WriteCompany() (stage "Write Company Complex Types"): the UPDATE of the one row.
    [CurrentTaxYear] SHORT,
    [CurrentTaxVersion] BYTE,
    [DSSFloppyDrive] TEXT(255),
    [PreferencesString] TEXT(255),
    [ReportOptionsString] TEXT(255),
    [DefaultHolidayPeriod] TEXT(255),
    [HolidayAccrualBasis] TEXT(255),
    [NoEmployees] LONG,
    [NoEmployeesCurrent] LONG,
    [UniqueTaxRef] TEXT(255),
    [StagingDate] DATETIME,
    [PostponeStagingType] LONG,
    [PostponeStagingLength] LONG,
    [PostponementType] LONG,
    [PostponementLength] LONG,
    [FundNo] LONG,
    [NestEmpRefNum] TEXT(255),
    [EmploymentAllowance] LONG,
    [MaxEmploymentAllowance] CURRENCY,
    [ReEnrolmentDate] DATETIME,
    [PreviousReEnrolmentDate] DATETIME,
    [OEWarningType] LONG,
    [OEWarningDays] LONG,
    [ApprenticeshipLevy] YESNO DEFAULT 0,
    [MaxApprenticeshipLevy] CURRENCY,
    [AEThresholdOption] LONG
);

-- AddIPPEmployees() (stage "Add Earnie Employee Simple Types"); EmployeeNo/EmployeeCode read back by
-- GetEmployeeNo() ("SELECT TOP 1 [EmployeeNo],[EmployeeCode] FROM Employees WHERE [EmployeeCode] = ?").
CREATE TABLE [Employees] (
    [EmployeeNo] INTEGER PRIMARY KEY AUTOINCREMENT,
    [activestatus] SHORT,
    [Address1] TEXT(25),
    [Address2] TEXT(25),
    [Address3] TEXT(25),
    [Address4] TEXT(25),
    [CurrentDirector] YESNO DEFAULT 0,
    [EmployeeCode] TEXT(10),
    [Forename1] TEXT(15),
    [HolidayAllowance] DOUBLE,
    [HolidayLeft] DOUBLE,
    [AKA] TEXT(20),
    [NINo] TEXT(9),
    [CurrentPayFrequency] TEXT(1),
    [Address5] TEXT(25),
    [P45PrevTaxCode] TEXT(10),
    [InitialRoundingBF] CURRENCY,
    [InitialRoundingCF] CURRENCY,
    [InitialSMPYTD] CURRENCY,
    [InitialSSPYTD] CURRENCY,
    [Surname] TEXT(20),
    [Forename2] TEXT(15),
    [PreviousEmploymentTaxPaid] CURRENCY,
    [PreviousEmploymentGross] CURRENCY,
    [PhoneNo] TEXT(25),
    [Title] TEXT(4),
    [Week1] YESNO DEFAULT 0,
    [Week53Run] YESNO DEFAULT 0,
    [InitialSAPYTD] CURRENCY,
    [InitialSPPYTD] CURRENCY,
    [InitialNetPayYTD] CURRENCY,
    [InitialActualPayYTD] CURRENCY,
    [InitialASPPYTD] CURRENCY,
    [PassportNo] TEXT(20),
    [WeeklyContractedHours] DOUBLE,
    [IrregularPayments] YESNO DEFAULT 0,
    [RTINewEmployee] YESNO DEFAULT 0,
    [FPSNewStarterSent] YESNO DEFAULT 0,
    [OccupationalPension] YESNO DEFAULT 0,
    [ASPPPartnerSurname] TEXT(35),
    [ASPPPartnerForename] TEXT(35),
    [ASPPPartnerNINumber] TEXT(9),
    [RTILeaveDateSent] YESNO DEFAULT 0,
    [RTIPaymentAfterLeaving] YESNO DEFAULT 0,
    [PayAnnually] YESNO DEFAULT 0,
    [PAETransitionalPeriod] YESNO DEFAULT 0,
    -- WriteIPPEmployeeTable() ("Write Employee Table Complex Types"): the UPDATE by EmployeeCode.
    [BankSortCode] TEXT(255),
    [BankAccountNo] TEXT(255),
    [BankAccountName] TEXT(255),
    [CompanyBankFrom] SHORT,
    [CurrentSalary] CURRENCY,
    [LastPayRun] LONG,
    [PaidUpTo] LONG,
    [LastPaid] LONG,
    [CurrentNIRate] TEXT(255),
    [InitialEmployeeNIYTD] CURRENCY,
    [InitialEmployerNIYTD] CURRENCY,
    [InitialNIEarnings1AYTD] CURRENCY,
    [InitialNIEarnings1BYTD] CURRENCY,
    [InitialNIEarnings1CYTD] CURRENCY,
    [InitialNIEarnings1D] CURRENCY,
    [NewEmployee] YESNO DEFAULT 0,
    [Male] YESNO DEFAULT 0,
    [SCONNO] TEXT(255),
    [MaritalStatus] TEXT(255),
    [CurrentPayMethod] TEXT(255),
    [DOB] DATETIME,
    [StartDate] DATETIME,
    [FinishDate] DATETIME,
    [SSPQualifyingPattern] TEXT(255),
    [EmploymentStatus] BYTE,
    [InitialSSPCurrentWeek] SHORT,
    [InitialStudentLoan] CURRENCY,
    [StudentLoanEndDate] DATETIME,
    [StudentLoanEngaged] SHORT,
    [BankReference] TEXT(255),
    [DepartmentNo] SHORT,
    [InitialGrossTaxableYTD] CURRENCY,
    [InitialTaxPaidYTD] CURRENCY,
    [InitialGrossNIableYTD] CURRENCY,
    [DirectorAppropriatePension] TEXT(255),
    [HolidayPeriod] TEXT(255),
    [HolidayDiaryValue] CURRENCY,
    [P45Sent] TEXT(255),
    [DirectorSince] LONG,
    [CurrentTaxCode] TEXT(255),
    [BankSpare1] TEXT(255),
    [P45Type] TEXT(255),
    [P45PrevPAYEOffice] TEXT(255),
    [P45PrevPAYERef] TEXT(255),
    [P46PenPrevEmployer] TEXT(255),
    [P45PrevLeft] DATETIME,
    [P45PrevPeriod] TEXT(255),
    [P46PenPensionStartDate] DATETIME,
    [P46PenAnnualPension] CURRENCY,
    [P46PenRecentlyBereaved] YESNO DEFAULT 0,
    [P46Section] TEXT(255),
    [TrivComPmtType] LONG,
    [TrivComPmtValue] CURRENCY,
    [TrivComPmtSent] YESNO DEFAULT 0,
    [PAEWorkerStatus] LONG,
    [PAEMemberOfQs] YESNO DEFAULT 0,
    [PAEWorksOutsideUK] YESNO DEFAULT 0,
    [PAEFundNo] LONG,
    [PAEDate] DATETIME,
    [PAEPostponementDate] DATETIME,
    [PAEOptInDate] DATETIME,
    [PAEOptOutDate] DATETIME,
    [PAEOptOutRefNo] TEXT(255),
    [PAEPensionInfoProvided] DATETIME,
    [NESTGroup] LONG,
    [NESTDateGroupChanged] DATETIME,
    [NESTPaySource] LONG,
    [NESTNoNINum] YESNO DEFAULT 0,
    [NESTDatePaySourceChanged] DATETIME,
    [Country] TEXT(255),
    [RTIFPSLeaveDate] DATETIME,
    [P46ExpatSection] TEXT(255),
    [EEACitizen] YESNO DEFAULT 0,
    [EPM6ModScheme] YESNO DEFAULT 0,
    [DirNormalNI] YESNO DEFAULT 0,
    [EMailAddress] TEXT(255),
    -- WriteStatutoryPaymentsTables() ("Write Statutory Payments Complex Types"): the UPDATE by EmployeeNo.
    [StatutoryType] LONG,
    [LastSMPHighWeeks] LONG,
    [LastSMPTotalWeeks] LONG,
    [SPChildsDoB] DATETIME,
    [SMPCalculatedValue] CURRENCY,
    [SMPEWC] DATETIME,
    [SMPStartDate] DATETIME,
    [SMPAveragePay] CURRENCY,
    [SMPMaxPeriods] SHORT,
    [InitialSMPWeeksPaid] LONG,
    [SPMPPStartDate] DATETIME,
    [SPReturnDate] DATETIME,
    [SPWeeksTaken] SHORT,
    [SPDeceased] YESNO DEFAULT 0,
    [SPKITDays] SHORT
);

-- ConvertRTI_EPSdata / _FPSdata / _EYUdata (stage "Add RTI Audit Data"): audit headers of type
-- EPS, FPS and EYU.
CREATE TABLE [RTIAudit] (
    [CorrelationID] TEXT(50),
    [UserFullName] TEXT(50),
    [SubmissionDate] DATETIME,
    [SubmissionType] TEXT(10),
    [EntryType] TEXT(10),
    [SubmissionStatus] TEXT(20),
    [PayrollMonth] TEXT(10),
    [NoEmployeesPaidInPeriod] LONG,
    [Tax] CURRENCY,
    [TotalEmployersNI] CURRENCY,
    [TotalEmployeesNI] CURRENCY,
    [TotalStudentLoan] CURRENCY,
    [Period] LONG,
    [IsFinal] YESNO DEFAULT 0,
    [EmployeeCode] TEXT(20),
    [EmployeeName] TEXT(60),
    [EmpAllowValueSent] LONG
);

-- ConvertRTI_EPSdata: one row per submitted PM RTIEPS row.
CREATE TABLE [RTIEPS] (
    [TaxYear] LONG,
    [Period] LONG,
    [DateSentToGateway] DATETIME,
    [Advance] CURRENCY,
    [SSPRecovered] CURRENCY,
    [SMPRecovered] CURRENCY,
    [OSPPRecovered] CURRENCY,
    [SAPRecovered] CURRENCY,
    [ASPPRecovered] CURRENCY,
    [SMPCompensation] CURRENCY,
    [OSPPCompensation] CURRENCY,
    [SAPCompensation] CURRENCY,
    [ASPPCompensation] CURRENCY,
    [CISDeductions] CURRENCY,
    [NICHoliday] CURRENCY,
    [NoPay] YESNO DEFAULT 0,
    [IsFinal] YESNO DEFAULT 0,
    [NoFuturePay] YESNO DEFAULT 0,
    [NoFuturePayFrom] DATETIME,
    [NoFuturePayTo] DATETIME,
    [EmploymentAllowance] LONG
);

-- ConvertRTI_EYUdata: one detail row per successful PM RTIAuditEYU row.
CREATE TABLE [RTIEYUAudit] (
    [CorrelationID] TEXT(50),
    [TaxCode] TEXT(10),
    [StudentLoan] CURRENCY,
    [SSP] CURRENCY,
    [OSPP] CURRENCY,
    [ASPP] CURRENCY,
    [TaxableGross] CURRENCY,
    [TaxPaid] CURRENCY,
    [SMP] CURRENCY,
    [SAP] CURRENCY,
    [Let1Letter] TEXT(1),
    [Let1NI1A] CURRENCY,
    [Let1NI1B] CURRENCY,
    [Let1NI1C] CURRENCY,
    [Let1NI1D] CURRENCY,
    [Let1EmployerNI] CURRENCY,
    [Let1EmployeeNI] CURRENCY,
    [Let2Letter] TEXT(1),
    [Let2NI1A] CURRENCY,
    [Let2NI1B] CURRENCY,
    [Let2NI1C] CURRENCY,
    [Let2NI1D] CURRENCY,
    [Let2EmployerNI] CURRENCY,
    [Let2EmployeeNI] CURRENCY,
    [Let3Letter] TEXT(1),
    [Let3NI1A] CURRENCY,
    [Let3NI1B] CURRENCY,
    [Let3NI1C] CURRENCY,
    [Let3NI1D] CURRENCY,
    [Let3EmployerNI] CURRENCY,
    [Let3EmployeeNI] CURRENCY,
    [Let4Letter] TEXT(1),
    [Let4NI1A] CURRENCY,
    [Let4NI1B] CURRENCY,
    [Let4NI1C] CURRENCY,
    [Let4NI1D] CURRENCY,
    [Let4EmployerNI] CURRENCY,
    [Let4EmployeeNI] CURRENCY,
    [GrossPension] CURRENCY,
    [NetPension] CURRENCY,
    [TrivComPayment] CURRENCY,
    [TrivComPaymentType] SHORT,
    [BenefitsTaxed] CURRENCY,
    [SCONNo] TEXT(9),
    [PmtNonInd] YESNO DEFAULT 0,
    [Let1NIableGr] CURRENCY,
    [Let2NIableGr] CURRENCY,
    [Let3NIableGr] CURRENCY,
    [Let4NIableGr] CURRENCY
);

-- ConvertRTI_FPSdata: per-employee NI letter records (inserted); UpdateNISplitYTDs and
-- SwitchNISplitNumbering (no caller at present) read and update them, Counter included.
CREATE TABLE [EmployeeFPSNIRecords] (
    [Counter] INTEGER PRIMARY KEY AUTOINCREMENT,
    [EmployeeNo] LONG,
    [PeriodNo] LONG,
    [NILetterNo] SHORT,
    [NILetter] TEXT(1),
    [GrossNiable] CURRENCY,
    [AtLEL] CURRENCY,
    [LELtoPT] CURRENCY,
    [PTtoUAC] CURRENCY,
    [UACtoUEL] CURRENCY,
    [EmployerTP] CURRENCY,
    [EmployerYTD] CURRENCY,
    [EmployeeYTD] CURRENCY,
    [EmployeeTP] CURRENCY,
    [GrossNIableYTD] CURRENCY
);

-- The stages of ComplexTypes (ComplexTypes.vb and its partial files ComplexTypes.*.vb): the tables each writes, named by its request.

-- WRITERATES (ComplexTypes.SalaryAndSettings.vb: rate 1 per kept employee; ComplexTypes.PayAndDeductions.vb: hour-based standing pay); read back by GetEmployeeRates.
CREATE TABLE [EmployeeRates] (
    [EmployeeNo] LONG,
    [RateNo] SHORT,
    [Hours] CURRENCY,
    [Rate] CURRENCY,
    [FactorNo] SHORT
);

-- WRITECOMPANYRATES (ComplexTypes.SalaryAndSettings.vb: RateNo 1; ComplexTypes.PayAndDeductions.vb: RateNo 2 up).
CREATE TABLE [CompanyRates] (
    [RateNo] SHORT,
    [NarrativeNo] LONG,
    [QualifyingEarnings] LONG,
    [PensionableEarnings] LONG
);

-- WRITECOMPANYFACTORS (ComplexTypes.SalaryAndSettings.vb, no FactorNo sent: autonumber 1) and WRITECOMPANYFACTORS2 (ComplexTypes.PayAndDeductions.vb, explicit 2..12).
CREATE TABLE [CompanyFactors] (
    [FactorNo] INTEGER PRIMARY KEY AUTOINCREMENT,
    [NarrativeNo] LONG,
    [FactorValue] CURRENCY
);

-- WRITECOMPANYRATEFACTORNARRATIVES / WRITEBLANKRATEFACTORNARRATIVE (ComplexTypes.SalaryAndSettings.vb, autonumber IDs 1 "Basic Pay",
-- 2 "Basic", 3 "") and WRITECOMPANYRATEFACTORNARRATIVES2 (ComplexTypes.PayAndDeductions.vb, explicit IDs from 4).
CREATE TABLE [CompanyRateFactorNarratives] (
    [ID] INTEGER PRIMARY KEY AUTOINCREMENT,
    [Narrative] TEXT(255)
);

-- WRITEAEWizardProgress (WriteAEWizardProgress, WriteCompanySettings).
CREATE TABLE [AEWizardProgress] (
    [Name] TEXT(255),
    [Value] TEXT(255)
);

-- WRITEAEPensionSettings (ComplexTypes.SalaryAndSettings.vb WritePensionSettings, called from ComplexTypes.PayAndDeductions.vb).
CREATE TABLE [AEPensionSettings] (
    [Item] TEXT(255),
    [QualifyingEarnings] YESNO DEFAULT 0,
    [PensionableEarnings] YESNO DEFAULT 0
);

-- WRITEEMPLOYEEPAYMENTS (ComplexTypes.EmployeePayments.vb): up to 4 rows per employee (one per NI letter).
CREATE TABLE [EmployeePayments] (
    [PayrunPeriodNo] LONG,
    [EmployeeNo] LONG,
    [WeeklyPay] YESNO DEFAULT 0,
    [PayrollDate] DATETIME,
    [PaidUpTo] LONG,
    [LastPaid] LONG,
    [HolidayValueYTD] CURRENCY,
    [NICode] TEXT(255),
    [EmployeeNIYTD] CURRENCY,
    [EmployerNIYTD] CURRENCY,
    [NIEarnings1AYTD] CURRENCY,
    [NIEarnings1BYTD] CURRENCY,
    [NIEarnings1CYTD] CURRENCY,
    [NIEarnings1DYTD] CURRENCY,
    [NIPeriods] SHORT,
    [TaxPeriods] SHORT,
    [Director] YESNO DEFAULT 0,
    [TaxCode] TEXT(255),
    [DateStamp] DATETIME,
    [WeeklyPayFrequency] SHORT,
    [SCONNO] TEXT(255),
    [GrossTaxableYTD] CURRENCY,
    [GrossNIABLEYTD] CURRENCY,
    [TaxPaidYTD] CURRENCY,
    [SSPYTD] CURRENCY,
    [SMPYTD] CURRENCY,
    [SPPYTD] CURRENCY,
    [SAPYTD] CURRENCY,
    [ASPPYTD] CURRENCY,
    [NetPayYTD] CURRENCY,
    [ActualPayYTD] CURRENCY,
    [Week1] YESNO DEFAULT 0,
    [SSPPatternWeekNo] SHORT,
    [EmploymentStatus] BYTE,
    [HolidayPeriod] TEXT(255),
    [NIEarnings1ATP] CURRENCY,
    [NIEarnings1BTP] CURRENCY,
    [NIEarnings1CTP] CURRENCY,
    [NIEarnings1DTP] CURRENCY,
    [EmployeeNITP] CURRENCY,
    [EmployerNITP] CURRENCY,
    [GrossNIableTP] CURRENCY,
    [PreviousEmploymentGrossTaxable] CURRENCY,
    [PreviousEmploymentTaxPaid] CURRENCY,
    [DepartmentNo] SHORT,
    [TaxPaidTP] CURRENCY,
    [GrossTaxableTP] CURRENCY,
    [RTIField60YTD] CURRENCY,
    [RTIFIeld61YTD] CURRENCY,
    [RTIField65YTD] CURRENCY,
    [StudentLoanYTD] CURRENCY,
    [SLYearToDate] CURRENCY,
    [PGLYearToDate] CURRENCY
);

-- WriteNIAdjustTable (ComplexTypes.NIAdjustments.vb; Process marks its stage done without calling it).
CREATE TABLE [NIAdjustments] (
    [EmployeeNo] LONG,
    [PeriodNo] LONG,
    [PeriodPaidTo] LONG,
    [NewNICode] TEXT(255),
    [NewNIEarnings1A] CURRENCY,
    [NewNIEarnings1B] CURRENCY,
    [NewNIEarnings1C] CURRENCY,
    [NewNIEarnings1D] CURRENCY,
    [NewEmployeeNI] CURRENCY,
    [NewEmployerNI] CURRENCY,
    [UserAlteredData] YESNO DEFAULT 0,
    [NewDirectorStatus] YESNO DEFAULT 0,
    [OriginalLastPaid] LONG
);


-- WRITESSPGROSS (ComplexTypes.PreviousGrossAndCalendar.vb WritePreviousGross): 8 rows per employee.
CREATE TABLE [SSPGross] (
    [EmployeeNo] LONG,
    [PeriodNo] LONG,
    [PaidUpTo] LONG,
    [LastPaid] LONG,
    [SSPGross] CURRENCY,
    [WeeklyPay] YESNO DEFAULT 0
);

-- WritePayCalendar (ComplexTypes.PreviousGrossAndCalendar.vb).
CREATE TABLE [PayCalendar] (
    [PayFrequency] TEXT(255),
    [PayPeriod] LONG,
    [StartDate] DATETIME,
    [EndDate] DATETIME,
    [TaxYear] TEXT(255)
);


-- WRITESETTINGS (ComplexTypes.Company.vb): Name "NESTContPayFreq".
CREATE TABLE [Settings] (
    [Name] TEXT(255),
    [Value] TEXT(255)
);

-- WRITECOMPANYRETURNS (ComplexTypes.Company.vb WriteCompanyReturns).
CREATE TABLE [CompanyReturns] (
    [TaxYear] LONG,
    [MonthNo] LONG,
    [NetTax] CURRENCY,
    [NetNIComb] CURRENCY,
    [Revenue] CURRENCY,
    [EmploymentAllowance] CURRENCY,
    [PayBill] CURRENCY,
    [ApprenticeshipLevyAllowance] CURRENCY,
    [ApprenticeshipLevyPaid] CURRENCY,
    [EmployerNI] CURRENCY
);

-- WRITENESTGROUPS / WRITENESTSOURCES (ComplexTypes.PensionsAndAEAudit.vb).
CREATE TABLE [NESTGroups] (
    [ID] LONG,
    [Description] TEXT(255),
    [Archived] YESNO DEFAULT 0
);

CREATE TABLE [NESTSources] (
    [ID] LONG,
    [Description] TEXT(255),
    [Archived] YESNO DEFAULT 0
);

-- WRITEPENSIONFUNDS (ComplexTypes.PensionsAndAEAudit.vb): OnlinePassword holds the decrypted password.
CREATE TABLE [PensionFunds] (
    [FundNo] LONG,
    [Name] TEXT(255),
    [Address1] TEXT(255),
    [Address2] TEXT(255),
    [Address3] TEXT(255),
    [Address4] TEXT(255),
    [Postcode] TEXT(255),
    [ProviderID] LONG,
    [Telephone] TEXT(255),
    [Contact] TEXT(255),
    [SchemeRef] TEXT(255),
    [BankName] TEXT(255),
    [BankAddress1] TEXT(255),
    [BankAddress2] TEXT(255),
    [BankAddress3] TEXT(255),
    [BankAddress4] TEXT(255),
    [BankPostcode] TEXT(255),
    [BankSortCode] TEXT(255),
    [BankAccountNo] TEXT(255),
    [BankAccountName] TEXT(255),
    [BankRef1] TEXT(255),
    [BankRef2] TEXT(255),
    [FundIncludeType] LONG,
    [FundUniqueID] TEXT(255),
    [PFEmail] TEXT(255),
    [PFWebsite] TEXT(255),
    [PFEmployeePortal] TEXT(255),
    [PFQualifyingScheme] YESNO DEFAULT 0,
    [PFSchemeType] LONG,
    [PFCombineContributions] YESNO DEFAULT 0,
    [PFIgnoreReduced] YESNO DEFAULT 0,
    [OnlineUserName] TEXT(255),
    [OnlinePassword] TEXT(255),
    [NestEmpRefNum] TEXT(255),
    [DefaultCategory] TEXT(255),
    [DefaultPayGroup] TEXT(255),
    [DefaultWorkerGroupID] TEXT(255)
);

-- WriteEmployeeAEInfo (ComplexTypes.PensionsAndAEAudit.vb WriteAEAuditDetails).
CREATE TABLE [EmployeeAEInfo] (
    [EmployeeNo] LONG,
    [PayrunPeriodNo] LONG,
    [AutoEnrolPeriod] LONG,
    [Category] TEXT(255),
    [WorkergroupId] TEXT(255),
    [PayGroup] TEXT(255),
    [ContribCeasedDate] DATETIME
);

-- WRITEEMPLOYEES2 (ComplexTypes.Employees2.vb).
CREATE TABLE [Employees2] (
    [EmployeeNo] LONG,
    [PAEJoinDate] DATETIME,
    [StudentLoanPlanType] LONG,
    [ApprenticeshipEnd] DATETIME,
    [PGLEndDate] DATETIME,
    [PGLEngaged] LONG,
    [InitialPGL] CURRENCY
);

-- WRITECOMPFIGS (ComplexTypes.CompensationFigures.vb): one row of monthly statutory payment totals.
CREATE TABLE [CompanyFigures] (
    [SSPTotal1] CURRENCY,
    [SSPReclaimed1] CURRENCY,
    [SMPTotal1] CURRENCY,
    [SMPReclaimed1] CURRENCY,
    [SSPTotal2] CURRENCY,
    [SSPReclaimed2] CURRENCY,
    [SMPTotal2] CURRENCY,
    [SMPReclaimed2] CURRENCY,
    [SSPTotal3] CURRENCY,
    [SSPReclaimed3] CURRENCY,
    [SMPTotal3] CURRENCY,
    [SMPReclaimed3] CURRENCY,
    [SSPTotal4] CURRENCY,
    [SSPReclaimed4] CURRENCY,
    [SMPTotal4] CURRENCY,
    [SMPReclaimed4] CURRENCY,
    [SSPTotal5] CURRENCY,
    [SSPReclaimed5] CURRENCY,
    [SMPTotal5] CURRENCY,
    [SMPReclaimed5] CURRENCY,
    [SSPTotal6] CURRENCY,
    [SSPReclaimed6] CURRENCY,
    [SMPTotal6] CURRENCY,
    [SMPReclaimed6] CURRENCY,
    [SSPTotal7] CURRENCY,
    [SSPReclaimed7] CURRENCY,
    [SMPTotal7] CURRENCY,
    [SMPReclaimed7] CURRENCY,
    [SSPTotal8] CURRENCY,
    [SSPReclaimed8] CURRENCY,
    [SMPTotal8] CURRENCY,
    [SMPReclaimed8] CURRENCY,
    [SSPTotal9] CURRENCY,
    [SSPReclaimed9] CURRENCY,
    [SMPTotal9] CURRENCY,
    [SMPReclaimed9] CURRENCY,
    [SSPTotal10] CURRENCY,
    [SSPReclaimed10] CURRENCY,
    [SMPTotal10] CURRENCY,
    [SMPReclaimed10] CURRENCY,
    [SSPTotal11] CURRENCY,
    [SSPReclaimed11] CURRENCY,
    [SMPTotal11] CURRENCY,
    [SMPReclaimed11] CURRENCY,
    [SSPTotal12] CURRENCY,
    [SSPReclaimed12] CURRENCY,
    [SMPTotal12] CURRENCY,
    [SMPReclaimed12] CURRENCY,
    [SAPTotal1] CURRENCY,
    [SAPTotal2] CURRENCY,
    [SAPTotal3] CURRENCY,
    [SAPTotal4] CURRENCY,
    [SAPTotal5] CURRENCY,
    [SAPTotal6] CURRENCY,
    [SAPTotal7] CURRENCY,
    [SAPTotal8] CURRENCY,
    [SAPTotal9] CURRENCY,
    [SAPTotal10] CURRENCY,
    [SAPTotal11] CURRENCY,
    [SAPTotal12] CURRENCY,
    [SAPReclaimed1] CURRENCY,
    [SAPReclaimed2] CURRENCY,
    [SAPReclaimed3] CURRENCY,
    [SAPReclaimed4] CURRENCY,
    [SAPReclaimed5] CURRENCY,
    [SAPReclaimed6] CURRENCY,
    [SAPReclaimed7] CURRENCY,
    [SAPReclaimed8] CURRENCY,
    [SAPReclaimed9] CURRENCY,
    [SAPReclaimed10] CURRENCY,
    [SAPReclaimed11] CURRENCY,
    [SAPReclaimed12] CURRENCY,
    [SPPTotal1] CURRENCY,
    [SPPTotal2] CURRENCY,
    [SPPTotal3] CURRENCY,
    [SPPTotal4] CURRENCY,
    [SPPTotal5] CURRENCY,
    [SPPTotal6] CURRENCY,
    [SPPTotal7] CURRENCY,
    [SPPTotal8] CURRENCY,
    [SPPTotal9] CURRENCY,
    [SPPTotal10] CURRENCY,
    [SPPTotal11] CURRENCY,
    [SPPTotal12] CURRENCY,
    [SPPReclaimed1] CURRENCY,
    [SPPReclaimed2] CURRENCY,
    [SPPReclaimed3] CURRENCY,
    [SPPReclaimed4] CURRENCY,
    [SPPReclaimed5] CURRENCY,
    [SPPReclaimed6] CURRENCY,
    [SPPReclaimed7] CURRENCY,
    [SPPReclaimed8] CURRENCY,
    [SPPReclaimed9] CURRENCY,
    [SPPReclaimed10] CURRENCY,
    [SPPReclaimed11] CURRENCY,
    [SPPReclaimed12] CURRENCY,
    [ASPPTotal1] CURRENCY,
    [ASPPTotal2] CURRENCY,
    [ASPPTotal3] CURRENCY,
    [ASPPTotal4] CURRENCY,
    [ASPPTotal5] CURRENCY,
    [ASPPTotal6] CURRENCY,
    [ASPPTotal7] CURRENCY,
    [ASPPTotal8] CURRENCY,
    [ASPPTotal9] CURRENCY,
    [ASPPTotal10] CURRENCY,
    [ASPPTotal11] CURRENCY,
    [ASPPTotal12] CURRENCY,
    [ASPPReclaimed1] CURRENCY,
    [ASPPReclaimed2] CURRENCY,
    [ASPPReclaimed3] CURRENCY,
    [ASPPReclaimed4] CURRENCY,
    [ASPPReclaimed5] CURRENCY,
    [ASPPReclaimed6] CURRENCY,
    [ASPPReclaimed7] CURRENCY,
    [ASPPReclaimed8] CURRENCY,
    [ASPPReclaimed9] CURRENCY,
    [ASPPReclaimed10] CURRENCY,
    [ASPPReclaimed11] CURRENCY,
    [ASPPReclaimed12] CURRENCY
);

-- WRITEDEPARTMENTS (ComplexTypes.PatternsAttachmentsAndBanks.vb): DepartmentNo autonumber (1..n in PM DEPT order).
CREATE TABLE [Departments] (
    [DepartmentNo] INTEGER PRIMARY KEY AUTOINCREMENT,
    [DepartmentName] TEXT(255)
);

-- WriteEmpDefaults (ComplexTypes.PatternsAttachmentsAndBanks.vb).
CREATE TABLE [EmployeeDefaults] (
    [TemplateNo] LONG,
    [TemplateName] TEXT(255),
    [Title] TEXT(255),
    [Male] YESNO DEFAULT 0,
    [DepartmentNo] SHORT,
    [TaxCode] TEXT(255),
    [Week1] YESNO DEFAULT 0,
    [NICode] TEXT(255),
    [Director] YESNO DEFAULT 0,
    [PayPeriod] TEXT(255),
    [PayMethod] TEXT(255),
    [HolidayEntitlement] CURRENCY,
    [Status] LONG,
    [FieldsUsed] TEXT(255)
);

-- WRITEBANKS / WRITECOMPANYBANKS (ComplexTypes.PatternsAttachmentsAndBanks.vb WriteBanks).
CREATE TABLE [Banks] (
    [Branch] TEXT(255),
    [SortCode] TEXT(255),
    [Name] TEXT(255)
);

CREATE TABLE [CompanyBanks] (
    [BankSortCode] TEXT(255),
    [AccountNo] TEXT(255),
    [AccountName] TEXT(255),
    [BankSpare1] TEXT(255),
    [BankSpare2] TEXT(255),
    [IncludeInEPS] YESNO DEFAULT 0
);

-- WRITECOMPANYPAYDEDS (ComplexTypes.PayAndDeductions.vb): company pay codes, attachments and pension adjustments.
CREATE TABLE [CompanyPayDeds] (
    [AdjustmentNo] LONG,
    [Description] TEXT(255),
    [Category] LONG,
    [Type] LONG,
    [DisplayOrder] LONG,
    [RangeSetting] LONG,
    [ClearDown] LONG,
    [LoLimit] TEXT(255),
    [HiLimit] TEXT(255),
    [CalculationBasis] SHORT,
    [PercentOfBasicHours] YESNO DEFAULT 0,
    [PercentOfOTHours] YESNO DEFAULT 0,
    [PercentOfSalary] YESNO DEFAULT 0,
    [PercentOfSMP] YESNO DEFAULT 0,
    [PercentOfSSP] YESNO DEFAULT 0,
    [PercentOfHoliday] YESNO DEFAULT 0,
    [ReportGroup] SHORT,
    [SubtractBasicRateTax] YESNO DEFAULT 0,
    [Pension] YESNO DEFAULT 0,
    [FundNo] LONG,
    [DefaultValue] CURRENCY,
    [QualifyingEarnings] YESNO DEFAULT 0,
    [PensionableEarnings] YESNO DEFAULT 0,
    [CSA] YESNO DEFAULT 0,
    [CSA60PEP] YESNO DEFAULT 0,
    [ErsNISaving] YESNO DEFAULT 0
);

-- WRITEEMPLOYEESTANDARDPAYDEDS (ComplexTypes.PayAndDeductions.vb).
CREATE TABLE [EmployeeStandardPayDeds] (
    [EmployeeNo] LONG,
    [AdjustmentNo] SHORT,
    [Standard] CURRENCY,
    [ValueTodate] CURRENCY,
    [CarryOverValue] CURRENCY,
    [LoLimit] TEXT(255),
    [HiLimit] TEXT(255),
    [CSARef] TEXT(255),
    [AEOIssueDate] TEXT(255),
    [AEOOriginalValue] CURRENCY
);

-- GETTAXVERSION (ComplexTypes.Company.vb, SELECT): no rows in the blank file, so version 1 is written to Company.
CREATE TABLE [TaxVersion] (
    [TaxVersionNo] BYTE,
    [Expires] DATETIME
);
