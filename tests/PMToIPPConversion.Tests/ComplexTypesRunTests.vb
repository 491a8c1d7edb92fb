Imports System.Globalization
Imports System.Threading
Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.Common
Imports T = Brarozo.App.Conversion.Tests.LogInAndCompanyListTests
Imports Brarozo.App.Conversion.Tests.ConversionRunTests

' The second half of the conversion run: the ComplexTypes stages after SimpleTypes, on PAYE-Master company 101 made by
' the stand-ins' scripts (make-company.sh, add-employee.sh, add-detail.sh) from the values each test gives, converted
' from behind the licence check into Earnie company 0005 as in ConversionRunTests. PAYE-Master year 2025 is 2024/25.
' PAYE-Master and Earnie run on UK Windows: the stages build dates as dd/MM/yyyy text, so the run is made under en-GB.
Public Class ComplexTypesRunTests

    Private Shared ReadOnly Stages() As String = {"Populate Employee Tables", "Get NI Details", "Add Other Details Complex Types",
        "Write Payroll Calendar", "Add Earnie Banks Complex Types", "Add Salary And Rates Complex Types",
        "Add Compensation Figures Complex Types", "Add Qualifying Patterns Complex Types", "Write Attachments",
        "Write Employee Table Complex Types", "Write Company Complex Types", "Write Nest Complex Types",
        "Write Employee Payments Table Complex Types", "Write NIAdjustments Table Complex Types", "Write Previous Gross Complex Types",
        "Create Payment / Deductions Complex Types", "Write Statutory Payments Complex Types", "Write Employee Defaults",
        "Write Pension Funds Complex Types", "Write Employee Auto Enrolment Audit Complex Types", "Write Employees 2 Complex Types",
        "Write AE Wizard Progress", "Write Company Settings", "Write Company Returns"}
    Private Shared ReadOnly LogPath As String = Path.Combine(T.AppPath, "conversion_errors.xml")

    ' Each ComplexTypes stage as raised to the progress window ("stage|result").
    Private ReadOnly m_Stages As New List(Of String)

    Public Sub New()
        MakeRegisterAndCompany()
    End Sub

    <Fact>
    Public Sub EveryStageConvertsItsPartOfThePayrollFromThePAYEMasterValues()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "W", "430", "26.00", "3")
        Detail("PAY", "11", "Overtime", "A", "1", "1", "1", "0", "1.5")
        Detail("DEPT", "1", "Office") : Detail("DEPT", "2", "Workshop")
        Detail("BANK", "20-00-00", "Barclays", "1 High Street", "12345678", "BRAVO WAGES", "", "1")
        Detail("CONTACT", "Tom Hill", "2 Mill Lane", "Leeds", "LS1 2AB", "United Kingdom", "0113 000 0000", "tom@bravo.example", "Tom Hill")
        Detail("PENSION", "1", "2016-03-01", "3", "2025-03-01", "2022-03-01", "EMP000123", "1", "0", "1", "0", "1")
        Detail("FUND", "1", "NEST", "1", "EMP000123", "bravo", "QnJhdm8jMjAyNQ==", "1", "2", "", "", "")
        Detail("NEST", "group", "1", "Everyone") : Detail("NEST", "source", "1", "Payroll")
        Detail("ALLOWANCE", "1", "448.37", "4551.63")
        Detail("LEVY", "0", "15000", "3290", "0", "2000", "0")
        Detail("DETAILS", "1", "F", "M", "19900314", "20200120", "1", "120.00")
        Detail("EMPBANK", "1", "40-11-22", "87654321", "A JONES", "HSBC", "Leeds")
        Detail("ATTACH", "1", "1", "0", "", "20240406", "0", "0", "0", "0", "0", "0", "2")
        Detail("AUTOPEN", "1", "1", "N", "5", "3", "148.00", "88.80")
        Detail("AE", "1", "1", "1", "2020-04-20", "", "1", "1", "0", "0", "0")
        Detail("QUALPAT", "1", "0111100")
        Detail("DETAILS", "2", "M", "S", "19950101", "20240408", "2", "0")
        Detail("RATE", "2", "H", "10", "40")
        Detail("VAR", "2", "11", "1", "0", "2")
        Detail("ABSENCE", "2", "1", "3", "2024-04-15", "2024-04-14", "430.00", "184.03", "2", "1")

        Dim errorsBefore As Integer = LoggedErrors()
        ConvertCompany()

        ' Every stage succeeds, each under its own key, the company stays in Earnie's register, and nothing is logged.
        Assert.Equal(Stages.Select(Function(s) s & "|True"), m_Stages)
        Assert.Equal(Stages.OrderBy(Function(s) s, StringComparer.Ordinal).Select(Function(s) s & "|True"),
                     T.Run("sqlite3", T.MetaFile, "SELECT Status, Details FROM ConversionStatus WHERE Status IN ('" &
                           String.Join("','", Stages) & "') ORDER BY Status").Split(ChrW(10)))
        Assert.Equal("4|5", T.Run("sqlite3", CentralFile, "SELECT group_concat(ID, '|') FROM Companies"))
        Assert.Equal(errorsBefore, LoggedErrors())

        ' Employees: bank, salary from the pay rate (2000 x 12 / 12; 40 h x 52 / 52 x 10 is no salary for an hourly
        ' weekly employee), birth date 14 March, department, qualifying days, last pay run, NEST fund and group.
        Assert.Equal("1|40-11-22|87654321|2000|1990-03-14|1|1 YYYY  |2024102|1|1|1" & vbLf &
                     "2|||0|1995-01-01|2|1 YYYYY |2024003|0|0|0",
                     Data("SELECT trim(EmployeeCode), BankSortCode, BankAccountNo, CurrentSalary, date(DOB), DepartmentNo, " &
                          "SSPQualifyingPattern, LastPayRun, PAEFundNo, NESTGroup, StudentLoanEngaged FROM Employees ORDER BY EmployeeNo"))
        Assert.Equal("1|Office" & vbLf & "2|Workshop", Data("SELECT * FROM Departments"))
        Assert.Equal("12|52|2024-04-06", Data("SELECT sum(PayFrequency = 'M'), sum(PayFrequency = 'W'), date(min(StartDate)) FROM PayCalendar"))
        Assert.Equal("1 High Street|20-00-00|Barclays" & vbLf & "Leeds|40-11-22|HSBC", Data("SELECT * FROM Banks ORDER BY SortCode"))
        Assert.Equal("20-00-00|12345678|Bravo Services Ltd|BRAVO WAGES|1", Data("SELECT BankSortCode, AccountNo, AccountName, BankSpare1, IncludeInEPS FROM CompanyBanks"))
        ' Rates: Ben's basic rate, and his standing 2 h at the code's factor 1.5 as rate 2 with factor 2.
        Assert.Equal("2|1|40|10|1" & vbLf & "2|2|2|10|2", Data("SELECT * FROM EmployeeRates ORDER BY RateNo"))
        Assert.Equal("1|1|1|1" & vbLf & "2|4|1|0", Data("SELECT * FROM CompanyRates ORDER BY RateNo"))
        Assert.Equal("1|2|1" & vbLf & "2|5|1.5", Data("SELECT * FROM CompanyFactors WHERE FactorValue > 0 ORDER BY FactorNo"))
        ' Pay codes: the company's own code, then the NEST contributions with their defaults; Ann's standing YTDs negative.
        Assert.Equal("1|Overtime|0|0|0" & vbLf & "2|NEST Auto Normal Ees|1|1|5" & vbLf & "3|NEST Auto Normal Ers|4|1|3",
                     Data("SELECT AdjustmentNo, Description, Category, Type, DefaultValue FROM CompanyPayDeds ORDER BY AdjustmentNo"))
        Assert.Equal("1|2|5|-148" & vbLf & "1|3|3|-88.8", Data("SELECT EmployeeNo, AdjustmentNo, Standard, ValueTodate FROM EmployeeStandardPayDeds"))
        ' The pension fund with its password decrypted, and the company's auto-enrolment settings and allowances.
        Assert.Equal("1|NEST|3|bravo|Bravo#2025|EMP000123", Data("SELECT FundNo, Name, ProviderID, OnlineUserName, OnlinePassword, NestEmpRefNum FROM PensionFunds"))
        Assert.Equal("2024|1|EMP000123|2016-03-01|1|5000|15000", Data("SELECT CurrentTaxYear, FundNo, NestEmpRefNum, date(StagingDate), " &
                                                                       "EmploymentAllowance, MaxEmploymentAllowance, MaxApprenticeshipLevy FROM Company"))
        Assert.Equal("NESTContPayFreq|Monthly", Data("SELECT * FROM Settings"))
        Assert.Equal("1|Everyone|0", Data("SELECT * FROM NESTGroups"))
        ' Ann is paid on with her year to date (her holiday pay keeps her in), Ben starts anew with his YTDs as initial values.
        Assert.Equal("2024101|1|A|120|4000|380.8|152.32|342.8|2024-04-06",
                     Data("SELECT PayrunPeriodNo, EmployeeNo, NICode, HolidayValueYTD, GrossTaxableYTD, TaxPaidYTD, EmployeeNIYTD, " &
                          "EmployerNIYTD, date(PayrollDate) FROM EmployeePayments"))
        Assert.Equal("0|0" & vbLf & "1|1290", Data("SELECT NewEmployee, InitialGrossTaxableYTD FROM Employees ORDER BY EmployeeNo"))
        ' Previous gross pay: the periods paid back from the last, then the previous year's.
        Assert.Equal("2024102:2000,2024101:2000,2023112:0", Data("SELECT group_concat(PeriodNo || ':' || SSPGross) FROM (SELECT * FROM SSPGross WHERE EmployeeNo = 1 LIMIT 3)"))
        ' Ben's paternity leave, one of two weeks paid; the paid week is in the company's figures (92% recovered).
        Assert.Equal("2|4|1|1|184.03|2024-04-14|1", Data("SELECT EmployeeNo, StatutoryType, LastSMPHighWeeks, LastSMPTotalWeeks, SMPCalculatedValue, " &
                                                            "date(SMPEWC), InitialSMPWeeksPaid FROM Employees WHERE StatutoryType IS NOT NULL"))
        Assert.Equal("184.03|169.31", Data("SELECT SPPTotal1, SPPReclaimed1 FROM CompanyFigures"))
        Assert.Equal("1|2020-04-20|2" & vbLf & "2||0", Data("SELECT EmployeeNo, date(PAEJoinDate), StudentLoanPlanType FROM Employees2 ORDER BY EmployeeNo"))
        Assert.Equal("AEWAdminComplete,AEWOutputComplete,AEWContactComplete,AEWAssessComplete,AEWEarningsComplete,AEWPostponeComplete," &
                     "AEWDeclareComplete,Send-NEST,WithholdContribs", Data("SELECT group_concat(Name) FROM AEWizardProgress"))
        Assert.Equal("2024|448.37|5290|2500|342.8", Data("SELECT TaxYear, EmploymentAllowance, PayBill, ApprenticeshipLevyAllowance, EmployerNI FROM CompanyReturns"))
    End Sub

    ' The category of a company pay code adds 2 when it is not taxable and 1 when it is not NIable; a deduction is
    ' type 1. Codes 1-10 and UNUSED ones are not converted, the rest numbered in order. A company with nothing else
    ' set up passes every stage.
    <Fact>
    Public Sub APayCodesCategoryComesFromItsTaxAndNIFlags()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("PAY", "11", "Taxed and NIable", "A", "1", "1", "0", "0", "1")
        Detail("PAY", "12", "Taxed only", "A", "1", "0", "0", "0", "1")
        Detail("PAY", "13", "UNUSED", "A", "1", "1", "0", "0", "1")
        Detail("PAY", "14", "NIable only", "D", "0", "1", "0", "0", "1")
        Detail("PAY", "15", "Neither", "D", "0", "0", "0", "0", "1")

        ConvertCompany()

        Assert.Equal("1|Taxed and NIable|0|0" & vbLf & "2|Taxed only|1|0" & vbLf & "3|NIable only|2|1" & vbLf & "4|Neither|3|1",
                     Data("SELECT AdjustmentNo, Description, Category, Type FROM CompanyPayDeds ORDER BY AdjustmentNo"))
        Assert.Equal(Stages.Select(Function(s) s & "|True"), m_Stages)
    End Sub

    ' PAYE-Master's fixed pay codes 1, 2, 3, 4, 6, 7 and 8 give Earnie's auto-enrolment items 1, 6, 2, 7, 4, 3 and 5 with
    ' their qualifying and pensionable flags; 5, 9 and 10 give none.
    <Fact>
    Public Sub TheFixedPayCodesGiveThePensionSettingsByPayNumber()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        For Each code As String() In {({"1", "1", "0"}), ({"2", "0", "1"}), ({"3", "1", "1"}), ({"4", "0", "0"}), ({"5", "1", "1"}),
                                       ({"6", "1", "0"}), ({"7", "0", "1"}), ({"8", "1", "1"}), ({"9", "1", "1"})}
            Detail("PAY", code(0), "Code " & code(0), "A", "1", "1", code(1), code(2), "1")
        Next

        ConvertCompany()

        Assert.Equal("1|1|0,6|0|1,2|1|1,7|0|0,4|1|0,3|0|1,5|1|1",
                     Data("SELECT group_concat(Item || '|' || QualifyingEarnings || '|' || PensionableEarnings) FROM AEPensionSettings"))
    End Sub

    ' A stored password marked encrypted is decrypted (Base64 of its UTF-8 text); one not marked is copied as it is.
    <Fact>
    Public Sub APensionFundPasswordIsDecryptedOnlyWhenMarkedEncrypted()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("FUND", "1", "NEST", "1", "EMP1", "u1", "QnJhdm8jMjAyNQ==", "1", "2", "", "", "")
        Detail("FUND", "2", "Group plan", "0", "GPP1", "u2", "Plain-2025", "0", "2", "", "", "")
        Detail("FUND", "3", "Stakeholder", "0", "SH1", "u3", "QnJhdm8=", "0", "2", "", "", "")
        Detail("FUND", "4", "Other", "0", "OT1", "u4", "", "1", "2", "", "", "")

        ConvertCompany()

        Assert.Contains("Write Pension Funds Complex Types|True", m_Stages)
        Assert.Equal("1|Bravo#2025" & vbLf & "2|Plain-2025" & vbLf & "3|QnJhdm8=" & vbLf & "4|",
                     Data("SELECT FundNo, OnlinePassword FROM PensionFunds ORDER BY FundNo"))
    End Sub

    ' The salary and basic rate by rate indicator and pay frequency: an annual salary over the periods of a year, a
    ' weekly salary as it is, an hourly rate over the standard hours of a month (52/12 weeks) with a rate and no hours,
    ' or as a weekly employee's rate for his hours and no salary.
    <Fact>
    Public Sub ASalaryAndBasicRateFollowTheRateIndicatorAndPayFrequency()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "W", "450", "41.60", "2")
        AddEmployee("3", "Cara", "Lewis", "QQ333333C", "A", "M", "1560", "102.40", "2")
        AddEmployee("4", "Dan", "Hart", "QQ444444D", "A", "W", "450", "41.60", "2")
        Detail("RATE", "2", "W", "450", "0")
        Detail("RATE", "3", "H", "12", "30")
        Detail("RATE", "4", "H", "11.25", "40")

        ConvertCompany()

        Assert.Equal("1|2000" & vbLf & "2|450" & vbLf & "3|1560" & vbLf & "4|0", Data("SELECT EmployeeNo, CurrentSalary FROM Employees ORDER BY EmployeeNo"))
        Assert.Equal("3|0|12" & vbLf & "4|40|11.25", Data("SELECT EmployeeNo, Hours, Rate FROM EmployeeRates ORDER BY EmployeeNo"))
    End Sub

    ' An employee with one NI letter and no holiday pay or RTI figures to date is left out of the payments, his year to
    ' date going to the employee's initial values instead.
    <Theory>
    <InlineData("120.00", "2024101|A|4000|120", "0|0|0")>
    <InlineData("0", "", "1|4000|380.8")>
    Public Sub HolidayPayToDateKeepsAnEmployeeInThePayments(ByVal holidayPay As String, ByVal payment As String, ByVal initial As String)
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("DETAILS", "1", "F", "S", "19900314", "20200120", "0", holidayPay)

        ConvertCompany()

        Assert.Equal(payment, Data("SELECT PayrunPeriodNo, NICode, GrossTaxableYTD, HolidayValueYTD FROM EmployeePayments"))
        Assert.Equal(initial, Data("SELECT NewEmployee, InitialGrossTaxableYTD, InitialTaxPaidYTD FROM Employees"))
    End Sub

    ' A direct earnings attachment is a fixed amount (category 19, basis 6) or a percentage at the normal (18) or the
    ' higher rate (26, basis 1); a student loan is an engaged loan with its plan, not a company code.
    <Fact>
    Public Sub AnAttachmentBecomesTheCodeOfItsKind()
        For Each no As String In {"1", "2", "3", "4"}
            AddEmployee(no, "Emp" & no, "Smith", "QQ00000" & no & "A", "A", "M", "2000", "190.40", "2")
        Next
        Detail("ATTACH", "1", "11", "0", "DEA1", "20240406", "900", "50", "800", "100", "0", "1", "0")
        Detail("ATTACH", "2", "11", "0", "DEA2", "20240406", "600", "0", "600", "0", "1", "1", "0")
        Detail("ATTACH", "3", "11", "0", "DEA3", "20240406", "700", "0", "700", "0", "1", "2", "0")
        Detail("ATTACH", "4", "1", "0", "", "20240406", "0", "0", "0", "0", "0", "0", "4")

        ConvertCompany()

        Assert.Equal("19|6|1|50|800" & vbLf & "18|1|2|0|600" & vbLf & "26|1|3|0|700",
                     Data("SELECT Category, CalculationBasis, EmployeeNo, Standard, ValueTodate FROM CompanyPayDeds JOIN EmployeeStandardPayDeds " &
                          "USING (AdjustmentNo) ORDER BY EmployeeNo"))
        Assert.Equal("4|1|4", Data("SELECT EmployeeNo, StudentLoanEngaged, StudentLoanPlanType FROM Employees JOIN Employees2 USING (EmployeeNo) " &
                                   "WHERE StudentLoanEngaged = 1"))
    End Sub

    ' The employment allowance claimed (-1, 0, 1) is Earnie's 0, 2 or 1; the NEST contributions frequency 1-4 becomes a
    ' setting, any other none.
    <Theory>
    <InlineData("-1", "2", "0|Weekly")>
    <InlineData("0", "4", "2|Four Weekly")>
    <InlineData("1", "5", "1|")>
    Public Sub TheEmploymentAllowanceAndNESTFrequencyAreEarniesCodes(ByVal claimed As String, ByVal nestFrequency As String, ByVal expected As String)
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("ALLOWANCE", claimed, "0", "0")
        Detail("PENSION", "0", "2016-03-01", "0", "", "", "", nestFrequency, "0", "0", "0", "0")

        ConvertCompany()

        Assert.Equal(expected, Data("SELECT EmploymentAllowance || '|' || ifnull((SELECT Value FROM Settings WHERE Name = 'NESTContPayFreq'), '') FROM Company"))
        Assert.Contains("Write Company Complex Types|True", m_Stages)
    End Sub

    ' Two student loan attachments of one employee are one loan with both deductions to date.
    <Fact>
    Public Sub TwoStudentLoanAttachmentsOfAnEmployeeAreSummed()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("DETAILS", "1", "F", "S", "19900314", "20200120", "0", "120.00")
        Detail("ATTACH", "1", "1", "0", "", "20240406", "0", "0", "0", "100", "0", "0", "2")
        Detail("ATTACH", "1", "1", "0", "", "20240406", "0", "0", "0", "40", "0", "0", "2")

        ConvertCompany()

        Assert.Contains("Write Attachments|True", m_Stages)
        Assert.Equal("140|140|0", Data("SELECT StudentLoanYTD, SLYearToDate, PGLYearToDate FROM EmployeePayments"))
    End Sub

    ' Each employee's standing pay codes give his hours rates once each, whichever codes another employee has, up to
    ' code 999; a description keeps its apostrophe.
    <Fact>
    Public Sub EachEmployeesStandingPayCodesGiveHisRatesOnce()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "W", "430", "26.00", "3")
        Detail("PAY", "11", "Overtime", "A", "1", "1", "1", "0", "1.5")
        Detail("PAY", "12", "Saturday's", "A", "1", "1", "1", "0", "2")
        Detail("PAY", "120", "Call out", "A", "1", "1", "1", "0", "3")
        Detail("VAR", "1", "11", "1", "0", "2", "12", "1", "0", "3", "12", "1", "0", "3")
        Detail("VAR", "2", "11", "1", "0", "4", "120", "1", "0", "5")

        ConvertCompany()

        Assert.Contains("Create Payment / Deductions Complex Types|True", m_Stages)
        Assert.Equal("1|2|2" & vbLf & "1|3|3" & vbLf & "2|2|4" & vbLf & "2|4|5",
                     Data("SELECT EmployeeNo, RateNo, Hours FROM EmployeeRates WHERE RateNo > 1 ORDER BY EmployeeNo, RateNo"))
        Assert.Equal("Overtime|Saturday's|Call out", Data("SELECT group_concat(Description, '|') FROM CompanyPayDeds"))
        Assert.Contains("Saturday's", Data("SELECT Narrative FROM CompanyRateFactorNarratives"))
    End Sub

    ' Auto-enrolment codes: their percentage flags from the scheme's own contributions, the basis of a fund of any
    ' pension type, and an employee's NI saving on a code of its own next to his scheme's.
    <Fact>
    Public Sub AutoEnrolmentCodesFollowTheSchemeAndItsNISaving()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "M", "2000", "190.40", "2")
        Detail("FUND", "1", "Group plan", "0", "GPP1", "u1", "", "0", "4", "", "", "")
        Detail("AUTOPEN", "1", "1", "N", "5", "3", "148.00", "88.80")
        Detail("AUTOPEN", "2", "1", "N", "5", "3", "148.00", "88.80")
        T.Run("sqlite3", T.PMFile("101"), "UPDATE PEN SET ContERPercent = 0 WHERE EmpID = 1; UPDATE PEN SET ContEEPercent = 0, " &
              "EmpNISavings = 1, EmpNISavingPercent = 1.5, AutoNISavingYTD = 12 WHERE EmpID = 2")

        ConvertCompany()

        Assert.Contains("Create Payment / Deductions Complex Types|True", m_Stages)
        Assert.Equal("1|Group plan Auto Normal Ees|10|1|1" & vbLf & "2|Group plan Auto Normal Ers|10|0|0" & vbLf &
                     "3|Group plan Auto Normal Ees|10|0|0" & vbLf & "4|Group plan Auto Normal Ers|10|1|1" & vbLf &
                     "5|Group plan Auto Normal Ers Saving|2|1|1",
                     Data("SELECT AdjustmentNo, Description, CalculationBasis, PercentOfBasicHours, PercentOfHoliday FROM CompanyPayDeds ORDER BY AdjustmentNo"))
        Assert.Equal("1|1|5|-148" & vbLf & "1|2|3|-88.8" & vbLf & "2|3|5|-148" & vbLf & "2|4|3|-88.8" & vbLf & "2|5|1.5|12",
                     Data("SELECT EmployeeNo, AdjustmentNo, Standard, ValueTodate FROM EmployeeStandardPayDeds ORDER BY EmployeeNo, AdjustmentNo"))
    End Sub

    ' An attachment that cannot be converted, here one left for an employee who is no longer on file, fails the pay
    ' and deductions stage, whatever is read after it.
    <Fact>
    Public Sub AnAttachmentThatCannotBeConvertedFailsThePayAndDeductionsStage()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        Detail("ATTACH", "9", "5", "0", "EA1", "20240406", "900", "50", "800", "100", "0", "0", "0")

        ConvertCompany()

        Assert.Contains("Create Payment / Deductions Complex Types|False", m_Stages)
    End Sub

    ' A company of a run is judged on its own stages: after one converted in full, a company whose PAYE-Master file has no
    ' EPS table (its simple stage stops there) gets no complex stage and is taken out of Earnie's register again.
    <Fact>
    Public Sub ACompanyIsJudgedOnItsOwnStagesNotThePreviousCompanys()
        Dim secondFiles() As String = {Path.Combine(T.AppPath, "0006DATA.MDB"), Path.Combine(T.AppPath, "0006LOG.MDB")}
        Array.ForEach(secondFiles, AddressOf File.Delete)
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        T.MakeCompany("102", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025", "Charlie Ltd", "789", "EF67890")
        T.Run("sqlite3", T.PMFile("102"), "DROP TABLE RTIAuditEPS")
        T.ListCompanies("101", "Bravo", "102", "Charlie")
        Dim business As New UISupport
        Dim companies As DataTable = business.GetCompanyLocations()
        companies.Rows(0)("Convert") = True
        companies.Rows(1)("Convert") = True
        business.UpdateSelectedCompanies(companies)

        RunUnderEnGB()
        Array.ForEach(secondFiles, AddressOf File.Delete)

        Assert.Equal("4|5", T.Run("sqlite3", CentralFile, "SELECT group_concat(ID, '|') FROM Companies"))
        Assert.Equal("0005|True", T.Run("sqlite3", T.MetaFile, "SELECT CompanyName, Details FROM ConversionStatus WHERE Status = 'Populate Employee Tables'"))
    End Sub

    ' A director's NIable pay for the period counts the periods from his own previous NI row, not another employee's.
    <Fact>
    Public Sub ADirectorsNIablePayCountsOnlyHisOwnPeriods()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "M", "1500", "90.40", "2")
        Detail("DETAILS", "1", "F", "S", "19900314", "20200120", "0", "120.00")
        Detail("DETAILS", "2", "M", "S", "19950101", "20200120", "0", "120.00")
        T.Run("sqlite3", T.PMFile("101"), "UPDATE EMP SET Director = 1")

        ConvertCompany()

        Assert.Equal("1|4000" & vbLf & "2|3000", Data("SELECT EmployeeNo, GrossNIableTP FROM EmployeePayments ORDER BY EmployeeNo"))
    End Sub

    ' Previous gross pay steps back from the last period paid into the previous tax year: before monthly period 1 comes
    ' month 12, and four weeks before four-weekly period 2 is week 50.
    <Theory>
    <InlineData("M", "2024102:2024101,2024101:2023112,2023112:2023111")>
    <InlineData("4", "2024002:2023050,2023050:2023046,2023046:2023042")>
    Public Sub PreviousGrossPayStepsBackIntoThePreviousTaxYear(ByVal frequency As String, ByVal expected As String)
        T.MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "2025", "2025", "Bravo Services Ltd", "456", "CD12345")
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", frequency, "1000", "50.00", "2")

        ConvertCompany()

        Assert.Equal(expected, Data("SELECT group_concat(PeriodNo || ':' || LastPaid) FROM (SELECT * FROM SSPGross LIMIT 3)"))
    End Sub

    ' Each employee's row is his own: one paid by a method not listed gets none, and one whose details cannot all be read
    ' (a blank marital status) keeps what the first half wrote; neither takes the previous employee's.
    <Fact>
    Public Sub AnEmployeeTakesNoDetailsFromThePreviousEmployee()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "M", "1500", "90.40", "2")
        AddEmployee("3", "Cara", "Lewis", "QQ333333C", "A", "M", "1800", "150.40", "2")
        Detail("DETAILS", "1", "F", "", "19900314", "20200120", "0", "0")
        Detail("DETAILS", "2", "M", "S", "19950101", "20240408", "0", "0")
        Detail("EMPBANK", "3", "40-11-22", "87654321", "C LEWIS", "HSBC", "Leeds")
        T.Run("sqlite3", T.PMFile("101"), "UPDATE EMP SET PayMeth = '' WHERE EmpNo = 2")

        ConvertCompany()

        Assert.Equal("1|||" & vbLf & "2||S|1995-01-01" & vbLf & "3|2|S|",
                     Data("SELECT EmployeeNo, CurrentPayMethod, MaritalStatus, date(DOB) FROM Employees ORDER BY EmployeeNo"))
        Assert.Contains("Write Employee Table Complex Types|False", m_Stages)
    End Sub

    Private Shared Sub Detail(ByVal ParamArray values() As String)
        PM("add-detail.sh", values)
    End Sub

    Private Shared Function LoggedErrors() As Integer
        Return If(Utilities.FileSize(LogPath) = 0, 0, XElement.Load(LogPath).Elements("Errors").Count())
    End Function

    ''' <summary>Company 101 listed, ticked and converted as in ConversionRunTests, under en-GB.</summary>
    Private Sub ConvertCompany()
        SelectCompany()
        RunUnderEnGB()
    End Sub

    ''' <summary>The selected companies converted as the progress window starts it, under en-GB.</summary>
    Private Sub RunUnderEnGB()
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Dim conversion As New Processing
            AddHandler conversion.TypeStageComplete, Sub(sender, e)
                                                         If TypeOf sender Is ComplexTypes Then m_Stages.Add(e.StageDescription & "|" & e.ConversionResult.ToString())
                                                     End Sub
            conversion.ConversionInitialise()
            conversion.Convert()
            conversion.CleanUp()
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
