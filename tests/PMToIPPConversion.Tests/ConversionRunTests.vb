Imports Brarozo.App.Conversion.Business
Imports T = Brarozo.App.Conversion.Tests.LogInAndCompanyListTests

' The conversion run from behind the licence check: PAYE-Master company 101, made by the stand-ins' scripts from
' the values each test gives, is listed and ticked through UISupport as the company selection saves it, then
' converted by Processing.Convert as the progress window starts it. Earnie's register already holds company 4,
' so the new company is 0005, its files 0005DATA.MDB and 0005LOG.MDB in the program's folder.
Public Class ConversionRunTests

    Private Shared ReadOnly SimpleStages() As String = {"Create New Earnie Company", "Add New Earnie Company",
        "Get PAYE-Master Company Simple Types", "PAYE-Master Table Check", "Get PAYE-Master Employee Simple Types",
        "Add Earnie Company Simple Types", "Add Earnie Employee Simple Types", "Add RTI Audit Data"}
    Friend Shared ReadOnly CentralFile As String = Path.Combine(T.AppPath, "Earnie", "Central.Dat")
    Friend Shared ReadOnly DataFile As String = Path.Combine(T.AppPath, "0005DATA.MDB")
    Private Shared ReadOnly LogFile As String = Path.Combine(T.AppPath, "0005LOG.MDB")

    ' Each SimpleTypes stage as raised to the progress window ("stage|result"), and Earnie's register as the stage
    ' "Add New Earnie Company" left it.
    Private ReadOnly m_Stages As New List(Of String)
    Private m_Register As String
    ' The second half of the run (ComplexTypesRunTests) then writes the employees again, their EmployeeCode padded
    ' to "    1     ", so the employee number is read trimmed.

    Public Sub New()
        MakeRegisterAndCompany()
    End Sub

    ''' <summary>Earnie's register holding company 4, no company 0005 files, and PAYE-Master company 101.</summary>
    Friend Shared Sub MakeRegisterAndCompany()
        T.Run("bash", Path.Combine(T.Stubs, "Earnie/make-central.sh"), CentralFile, "secret")
        T.Run("sqlite3", CentralFile, "INSERT INTO Companies VALUES (4, 'Existing Ltd', 'C:\Earnie')")
        File.Delete(DataFile)
        File.Delete(LogFile)
        T.MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025", "Bravo Services Ltd", "456", "CD12345")
    End Sub

    <Fact>
    Public Sub ASelectedCompanyBecomesTheNextEarnieCompanyWithItsEmployeesAndRTIHistory()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "M", "M", "1500", "90.40", "2")
        PM("add-submission.sh", "EPS", "1", "1")
        PM("add-submission.sh", "EYU", "1", "100", "20")

        ConvertCompany()

        Assert.Equal(SimpleStages.Select(Function(s) s & "|True"), m_Stages)
        Assert.Equal("4|Existing Ltd" & vbLf & "5|Bravo", m_Register)
        Assert.Equal(SimpleStages.OrderBy(Function(s) s, StringComparer.Ordinal).Select(Function(s) "0005|" & s & "|True"),
                     T.Run("sqlite3", T.MetaFile, "SELECT DISTINCT CompanyName, Status, Details FROM ConversionStatus WHERE Status IN ('" &
                           String.Join("','", SimpleStages) & "') ORDER BY Status").Split(ChrW(10)))
        Assert.Equal("5|Bravo Services Ltd|456|CD12345|1", Data("SELECT CompanyNo, Name, TaxDistrictNo, TaxEmployerRef, RTIEnabled FROM Company"))
        Assert.Equal("1|Ann|Jones|QQ111111A|M" & vbLf & "2|Ben|Price|QQ222222B|M",
                     Data("SELECT trim(EmployeeCode), Forename1, Surname, NINo, CurrentPayFrequency FROM Employees ORDER BY EmployeeCode"))
        ' The NI of each employee's latest period, year to date: 2025 is the year 2024/25, month 2 is period 2024102.
        Assert.Equal("1|2024102|A|4000.00|342.80" & vbLf & "2|2024102|M|3000.00|204.80",
                     Data("SELECT trim(EmployeeCode), PeriodNo, NILetter, printf('%.2f', GrossNiable), printf('%.2f', EmployerYTD) " &
                          "FROM EmployeeFPSNIRecords JOIN Employees USING (EmployeeNo) ORDER BY EmployeeCode"))
        Assert.Equal("EPS|2024101|EPS-2025-01|0.00" & vbLf & "EYU|2024000|EYU-2025-1|0.00" & vbLf &
                     "FPS|2024101|FPS-2025-M-01|280.80" & vbLf & "FPS|2024102|FPS-2025-M-02|280.80",
                     Data("SELECT SubmissionType, Period, CorrelationID, printf('%.2f', Tax) FROM RTIAudit ORDER BY SubmissionType, Period"))
        Assert.Equal("2024|1|1", Data("SELECT TaxYear, Period, EmploymentAllowance FROM RTIEPS"))
        Assert.Equal("EYU-2025-1|100.00|20.00|A", Data("SELECT CorrelationID, printf('%.2f', TaxableGross), printf('%.2f', TaxPaid), Let1Letter FROM RTIEYUAudit"))
    End Sub

    <Fact>
    Public Sub ACompanyWhoseConversionFailsLeavesEarniesRegisterAndItsFilesGoAtExit()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        SelectCompany()
        File.Delete(T.PMFile("101"))

        RunConversion()

        Assert.Contains("Get PAYE-Master Company Simple Types|False", m_Stages)
        Assert.Equal("4|Existing Ltd" & vbLf & "5|Bravo", m_Register)
        Assert.Equal("4|Existing Ltd", T.Run("sqlite3", CentralFile, "SELECT ID, FullName FROM Companies"))
        Assert.Equal("False", T.Run("sqlite3", T.MetaFile, "SELECT DISTINCT Details FROM ConversionStatus WHERE CompanyName = '0005' AND Status = 'Get PAYE-Master Company Simple Types'"))
        Assert.True(File.Exists(DataFile) AndAlso File.Exists(LogFile))

        UISupport.ExitCleanUp()

        Assert.False(File.Exists(DataFile) OrElse File.Exists(LogFile))
    End Sub

    ' The employee read joins EMP3, so the table check first gives an employee without an EMP3 row one, in the
    ' PAYE-Master file itself.
    <Fact>
    Public Sub AnEmployeeWithoutAnEMP3RowIsGivenOneAndConverted()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Ben", "Price", "QQ222222B", "A", "M", "1500", "90.40", "2", "0")

        ConvertCompany()

        Assert.Contains("PAYE-Master Table Check|True", m_Stages)
        Assert.Equal("1" & vbLf & "2", T.Run("sqlite3", T.PMFile("101"), "SELECT EmpNo FROM EMP3 ORDER BY EmpNo"))
        Assert.Equal("1|Ann" & vbLf & "2|Ben", Data("SELECT trim(EmployeeCode), Forename1 FROM Employees ORDER BY EmployeeCode"))
    End Sub

    ' An employee not yet paid has no pay history, so no NI record: not an error.
    <Fact>
    Public Sub AnEmployeeNotYetPaidIsConvertedWithoutNIRecords()
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")
        AddEmployee("2", "Cara", "Lewis", "QQ333333C", "A", "M", "1800", "150.40", "0")

        ConvertCompany()

        Assert.Equal(SimpleStages.Select(Function(s) s & "|True"), m_Stages)
        Assert.Equal("1|Ann" & vbLf & "2|Cara", Data("SELECT trim(EmployeeCode), Forename1 FROM Employees ORDER BY EmployeeCode"))
        Assert.Equal("1", Data("SELECT DISTINCT trim(EmployeeCode) FROM EmployeeFPSNIRecords JOIN Employees USING (EmployeeNo)"))
    End Sub

    ' PAYE-Master's yyyymmdd becomes dd/mm/yyyy (the stand-in keeps the text the code hands it).
    <Fact>
    Public Sub ACeasedTradingDateKeepsItsMonth()
        T.MakeCompany("101", "01.14", "1", "1", "1", "20250331", "2025", "0", "0", "2025", "Bravo Services Ltd", "456", "CD12345")
        AddEmployee("1", "Ann", "Jones", "QQ111111A", "A", "M", "2000", "190.40", "2")

        ConvertCompany()

        Assert.Equal("31/03/2025", Data("SELECT CeasedTrading FROM Company"))
    End Sub

    Friend Shared Sub PM(ByVal script As String, ByVal ParamArray values() As String)
        T.Run("bash", {Path.Combine(T.Stubs, "PAYE-Master", script), T.PMFile("101")}.Concat(values).ToArray())
    End Sub

    Friend Shared Sub AddEmployee(ByVal ParamArray values() As String)
        PM("add-employee.sh", values)
    End Sub

    Friend Shared Function Data(ByVal sql As String) As String
        Return T.Run("sqlite3", DataFile, sql)
    End Function

    Private Sub ConvertCompany()
        SelectCompany()
        RunConversion()
    End Sub

    ''' <summary>Company 101 listed and ticked, as the company selection saves it.</summary>
    Friend Shared Sub SelectCompany()
        T.ListCompanies("101", "Bravo")
        Dim business As New UISupport
        Dim companies As DataTable = business.GetCompanyLocations()
        companies.Rows(0)("Convert") = True
        business.UpdateSelectedCompanies(companies)
    End Sub

    Private Sub RunConversion()
        Dim conversion As New Processing
        AddHandler conversion.TypeStageComplete, AddressOf StageCompleted
        conversion.ConversionInitialise()
        conversion.Convert()
        conversion.CleanUp()
    End Sub

    Private Sub StageCompleted(ByVal sender As Object, ByVal e As ConversionEventArgs)
        If Not TypeOf sender Is SimpleTypes Then Return
        m_Stages.Add(e.StageDescription & "|" & e.ConversionResult.ToString())
        If e.StageDescription = "Add New Earnie Company" Then m_Register = T.Run("sqlite3", CentralFile, "SELECT ID, FullName FROM Companies ORDER BY ID")
    End Sub

End Class
