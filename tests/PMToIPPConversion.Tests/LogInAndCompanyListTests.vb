Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.Common

' Log-in, the company list with its checks, the saved selection and the stage statuses, through UISupport as the
' forms use it. The test output folder is the program's folder here, with the sample data the build puts there:
' the stand-ins' scripts (stubs/) remake Earnie's Central.Dat and PAYE-Master's files in it, in place (the data
' sources stay open once opened), from the values each test gives.
Public Class LogInAndCompanyListTests

    Friend Shared ReadOnly AppPath As String = Utilities.GetAppPath
    Friend Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppPath, "../../../../stubs"))

    Public Sub New()
        ' Earnie as shipped (no licence, no company) with the admin password "secret", and no PAYE-Master company.
        Run("bash", Path.Combine(Stubs, "Earnie/make-central.sh"), Path.Combine(AppPath, "Earnie", "Central.Dat"), "secret")
        ListCompanies()
    End Sub

    <Fact>
    Public Sub TheEarnieAdminPasswordLogsInAndAnyOtherIsRefused()
        Dim business As New UISupport
        ' No licence and no converted company leave 0 licences, which is no shortfall.
        Assert.Equal(0, business.GetTotalLicencesLeft)
        Assert.Equal(LoginResult.Success, business.VerifyLogin("secret"))
        Assert.Equal(LoginResult.Failure, business.VerifyLogin("Secret"))
    End Sub

    <Fact>
    Public Sub EachCompanyIsListedWithItsFileFoundOrNotItsVersionAndCeasedTradingDate()
        MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025")
        MakeCompany("102", "01.12", "1", "1", "1", "20240930", "0", "0", "0", "2025")
        File.Delete(PMFile("103"))
        ListCompanies("101", "Alpha", "102", "Bravo", "103", "Charlie")

        Dim companies As DataTable = New UISupport().GetCompanyLocations()

        Assert.Equal({"101|101 - Alpha|True|01.14|True|", "102|102 - Bravo|True|01.12|True|30/09/2024", "103|103 - Charlie|False||False|"},
                     companies.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("ID"), r("CompanyName"), r("CompanyExists"), r("Version"), r("Finalised"), r("CeasedTradingDate"))))
        Assert.Equal(PMFile("101"), companies.Rows(0)("PMDataLocation"))
        Assert.Equal(AppPath, companies.Rows(0)("IPPDataLocation"))
        Assert.False(CBool(companies.Rows(0)("Convert")))
    End Sub

    <Theory>
    <InlineData("1", "1", "1", True)>
    <InlineData("0", "1", "1", False)>
    <InlineData("1", "0", "1", False)>
    <InlineData("1", "1", "0", False)>
    Public Sub ACompanyIsFinalisedOnlyWithItsStatNIAndTaxDataFinalised(ByVal stat As String, ByVal ni As String, ByVal tax As String, ByVal finalised As Boolean)
        MakeCompany("101", "01.14", stat, ni, tax, "", "2025", "0", "0", "2025")
        ListCompanies("101", "Alpha")
        Assert.Equal(finalised, New UISupport().GetCompanyLocations().Rows(0)("Finalised"))
    End Sub

    <Theory>
    <InlineData("2025", "0", "0", "2025", True)>
    <InlineData("0", "2025", "2025", "0", True)>
    <InlineData("2024", "0", "0", "2025", False)>
    Public Sub PayFrequenciesInUseMustEndTheSameTaxYear(ByVal weekly As String, ByVal twoWeekly As String, ByVal fourWeekly As String, ByVal monthly As String, ByVal sameYear As Boolean)
        MakeCompany("101", "01.14", "1", "1", "1", "", weekly, twoWeekly, fourWeekly, monthly)
        ListCompanies("101", "Alpha")
        Assert.Equal(sameYear, New UISupport().GetCompanyLocations().Rows(0)("AllInSameTaxYear"))
    End Sub

    <Fact>
    Public Sub TheTickedCompaniesAreSavedAsTheSelection()
        MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025")
        MakeCompany("102", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025")
        ListCompanies("101", "Alpha", "102", "Bravo")
        Dim business As New UISupport
        Dim companies As DataTable = business.GetCompanyLocations()

        ' As the company selection hands them over: a copy of the list holding the ticked rows only.
        Dim ticked As DataTable = companies.Clone()
        companies.Rows(1)("Convert") = True
        ticked.ImportRow(companies.Rows(1))
        business.UpdateSelectedCompanies(ticked)

        Assert.Equal("102|102 - Bravo", Run("sqlite3", MetaFile, "SELECT ID, CompanyName FROM CompanyLocations WHERE Convert"))
    End Sub

    ' As the user selects them: the company selection with its Select All and Convert buttons used from behind the licence
    ' check (which warns on loading that none can be converted). 102 is not finalised; 103's pay frequencies end in two tax
    ' years, which Select All does not ask about.
    <Fact>
    Public Sub SelectAllThenConvertSavesEveryValidCompanyAndNoOther()
        MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025")
        MakeCompany("102", "01.14", "1", "0", "1", "", "2025", "0", "0", "2025")
        MakeCompany("103", "01.14", "1", "1", "1", "", "2024", "0", "0", "2025")
        ListCompanies("101", "Alpha", "102", "Bravo", "103", "Charlie")
        Dim logPath As String = Path.Combine(AppPath, "conversion_errors.xml")
        File.WriteAllText(logPath, "")
        Dim selection As New UI.CompanySelection
        Using warning As New Timer With {.Interval = 100}
            AddHandler warning.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
            warning.Start()
            selection.Show()
        End Using
        Dim selectAll As Button = StartUpTests.FindControl(selection, "btnSelectAll")
        Dim convert As Button = StartUpTests.FindControl(selection, "ProceedConvert")
        selectAll.Enabled = True
        convert.Enabled = True
        ' The blank rows that pad the list show no company name.
        Assert.Equal("", CType(selection.Controls.Find("CompanySelectionGrid", True).Single(), DataGrid).Item(3, 0))

        ' Each button takes the focus as a click gives it.
        selectAll.Focus()
        selectAll.PerformClick()
        convert.Focus()
        convert.PerformClick()

        Assert.Equal("101|103", Run("sqlite3", MetaFile, "SELECT group_concat(ID, '|') FROM CompanyLocations WHERE Convert"))
        Assert.Equal(0L, Utilities.FileSize(logPath))
    End Sub

    ' As the user unticks a company ticked by Select All, with Space on its Convert? cell: 103's pay frequencies end in two
    ' tax years. The tick goes and its licence comes back, with no warning that none is left.
    <Fact>
    Public Sub UntickingACompanyInTwoTaxYearsLeavesItUntickedAndGivesBackItsLicence()
        MakeCompany("101", "01.14", "1", "1", "1", "", "2025", "0", "0", "2025")
        MakeCompany("103", "01.14", "1", "1", "1", "", "2024", "0", "0", "2025")
        ListCompanies("101", "Alpha", "103", "Charlie")
        Dim shown As New List(Of String)
        Dim selection As New UI.CompanySelection
        Using warning As New Timer With {.Interval = 100}
            AddHandler warning.Tick, Sub()
                                         For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                                             shown.Add(dialog.Text)
                                             dialog.Close()
                                         Next
                                     End Sub
            warning.Start()
            selection.Show()
            Dim selectAll As Button = StartUpTests.FindControl(selection, "btnSelectAll")
            selectAll.Enabled = True
            selectAll.Focus()
            selectAll.PerformClick()
            Dim grid As DataGrid = CType(selection.Controls.Find("CompanySelectionGrid", True).Single(), DataGrid)
            grid.Focus()
            grid.CurrentCell = New DataGridCell(1, 6)
            shown.Clear()
            grid.PreProcessMessage(Message.Create(grid.Handle, &H100, New IntPtr(Keys.Space), IntPtr.Zero))

            Assert.False(CBool(grid.Item(1, 6)))
            Assert.Equal("0001", selection.Controls.Find("Label3", True).Single().Text)
            Assert.DoesNotContain("PAYE-Master Companies Conversion", shown)
            StartUpTests.FindControl(selection, "CancelConversion").PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub TheSavedStageStatusesAreReadForTheSummary()
        Run("sqlite3", MetaFile, "DELETE FROM ConversionStatus; INSERT INTO ConversionStatus (CompanyName, Status, Details) " &
            "VALUES ('101 - Alpha', 'Initialise', 'True'), ('101 - Alpha', 'Add Earnie Banks Complex Types', 'False')")

        Dim statuses As DataTable = New UISupport().GetConversionStatus()

        Assert.Equal({"101 - Alpha|Initialise|True", "101 - Alpha|Add Earnie Banks Complex Types|False"},
                     statuses.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("CompanyName"), r("Status"), r("Details"))))
    End Sub

    Friend Shared ReadOnly Property MetaFile As String
        Get
            Return Path.Combine(AppPath, "Data", "Meta.mdb")
        End Get
    End Property

    Friend Shared Function PMFile(ByVal number As String) As String
        Return Path.Combine(AppPath, "PAYE-Master", "PM" & number & ".DTA")
    End Function

    ''' <summary>A PAYE-Master company file from make-company.sh's values after the file name.</summary>
    Friend Shared Sub MakeCompany(ByVal number As String, ByVal ParamArray values() As String)
        Run("bash", {Path.Combine(Stubs, "PAYE-Master/make-company.sh"), PMFile(number)}.Concat(values).ToArray())
    End Sub

    ''' <summary>PAYE-Master's company list from pairs of company number and name, each with its PMnnn.DTA.</summary>
    Friend Shared Sub ListCompanies(ByVal ParamArray numbersAndNames() As String)
        Dim args As New List(Of String) From {Path.Combine(Stubs, "PAYE-Master/make-company-list.sh"), Path.Combine(AppPath, "PAYE-Master", "PMSystem.DTA")}
        For i As Integer = 0 To numbersAndNames.Length - 1 Step 2
            args.AddRange({numbersAndNames(i), numbersAndNames(i + 1), PMFile(numbersAndNames(i))})
        Next
        Run("bash", args.ToArray())
    End Sub

    Friend Shared Function Run(ByVal program As String, ByVal ParamArray args() As String) As String
        Dim start As New ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """"))) With
            {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using running As Process = Process.Start(start)
            Dim output As String = running.StandardOutput.ReadToEnd()
            running.WaitForExit()
            Assert.Equal(0, running.ExitCode)
            Return output.Trim()
        End Using
    End Function

End Class
