' Each DataStorage action class is handed a DataSQL request and run with ProcessData against the
' company file 0001DATA.MDB in a test folder. Results are read back either from the request's
' ResultSet or, for writes, through sqlite3 via the shared T.Run helper. Most facts go through
' Run, which fixes the company and folder so every action hits the same file. The remaining facts
' check that failures in statements, schema changes, template copies and settings loading reach
' the caller, and that the company list can still be read after ConnectionCache removes its error
' files.
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DataStorage
Imports Brarozo.App.Conversion.ExceptionHandler
Imports T = Brarozo.App.Conversion.Tests.LogInAndCompanyListTests

' Each service type of DataStorage, run through the Jet provider against a company file the test
' makes, the way ServiceBusiness hands a request from ConversionDAL.xml on to it.
Public Class DataStorageTests

    ''' <summary>
    ''' Every fact uses this one folder, so each fact depends on the constructor resetting the file
    ''' inside it.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Utilities.GetAppPath, "DataStorageTests")

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so every fact starts from a freshly emptied
    ''' 0001DATA.MDB and sees no tables left by another fact.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_Folder)
        ' An empty file is an empty database to the provider.
        File.WriteAllBytes(Path.Combine(m_Folder, "0001DATA.MDB"), New Byte() {})
    End Sub

    ''' <summary>
    ''' Builds one request and runs it on the given action; it returns the request so a GetData
    ''' caller can read ResultSet from it.
    ''' </summary>
    Private Function Run(ByVal action As ActionBase, ByVal description As String, ByVal table As String, _
                         ByVal entities As Object(), Optional ByVal values As Object() = Nothing, _
                         Optional ByVal criteria As String = Nothing, Optional ByVal sortedBy As String = Nothing) As DataSQL
        Dim request As New DataSQL
        request.ServiceTypeDescription = description
        request.DataSourceType = "DATA"
        request.DataHolder.Add(table)
        request.DataEntities.AddRange(entities)
        If values IsNot Nothing Then request.DataEntityValues.AddRange(values)
        If criteria IsNot Nothing Then
            ' Criteria must be exactly "entity condition value" split on single spaces, so "ID =
            ' 1" gives entity ID, condition = and the string value "1"; fewer than three parts
            ' throws here, and a value containing a space would be cut.
            Dim parts As String() = criteria.Split(" "c)
            request.DataCriteriaEntites.Add(parts(0))
            request.DataCriteriaConditions.Add(parts(1))
            request.DataCriteriaValues.Add(parts(2))
        End If
        ' Sort columns are separated by "|", so "[Dept]|[Name]" gives two keys in that order.
        If sortedBy IsNot Nothing Then request.DataSortedBy.AddRange(sortedBy.Split("|"c))
        action.DataSQL = request
        ' Company "0001" with IPPDBLocation is what points the DATA source at 0001DATA.MDB in
        ' m_Folder.
        action.Company = "0001"
        action.IPPDBLocation = m_Folder
        action.ProcessData()
        Return request
    End Function

    <Fact>
    Public Sub EachServiceTypeRunsAgainstAJetFileAndReadsBackTyped()
        Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG", "[Name] TEXT(50)", "[Started] DATETIME"})
        Run(New AlterSchemaData, "ALTER TABLE", "Staff", New Object() {"[Rate] CURRENCY"})
        Dim started As New Date(2026, 4, 6, 9, 30, 0)
        ' The apostrophe in O'Neill and a DBNull Rate check that text is quoted and nulls are
        ' written.
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {1, "O'Neill", started, DBNull.Value})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {2, "Brown", started, 9.5D})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {3, "Gone", started, 1D})
        Run(New AmendData, "UPDATE", "Staff", New Object() {"Rate"}, New Object() {12.25D}, "ID = 1")
        ' A delete needs no entities, only criteria; row 3 goes, leaving two rows.
        Run(New RemoveData, "DELETE", "Staff", New Object() {}, criteria:="ID = 3")

        ' Sorting on Name puts Brown at row 0 and O'Neill at row 1, whose Rate was amended from
        ' null to 12.25.
        Dim result As DataTable = Run(New GetData, "SELECT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, _
                                      criteria:="ID < 10", sortedBy:="[Name]").ResultSet.Tables(0)

        Assert.Equal(2, result.Rows.Count)
        Assert.Equal("Brown", result.Rows(0)("Name"))
        Dim first As DataRow = result.Rows(1)
        Assert.Equal(1, DirectCast(first("ID"), Integer))
        Assert.Equal("O'Neill", first("Name"))
        Assert.Equal(started, DirectCast(first("Started"), Date))
        Assert.Equal(12.25D, DirectCast(first("Rate"), Decimal))
    End Sub

    <Fact>
    Public Sub AFailingStatementArrivesAsConversionExceptionWithItsCommandText()
        Dim failure As ConversionException = Assert.Throws(Of ConversionException)( _
            Sub() Run(New GetData, "SELECT", "NoSuchTable", New Object() {"ID"}))
        ' The failing statement's text travels on the exception, with each column and table name
        ' in brackets.
        Assert.Equal("SELECT [ID] FROM [NoSuchTable]", failure.CommandText)
        Assert.Equal("OleDbException", failure.InnerException.GetType.Name)
    End Sub

    <Fact>
    Public Sub ASelectSortsByEverySortColumnAndDefaultsItsNullCells()
        Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG", "[Name] TEXT(50)", "[Dept] TEXT(5)", "[Hours] LONG", "[Started] DATETIME"})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Dept"}, New Object() {1, "Cole", "B"})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Dept"}, New Object() {2, "Able", "B"})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Dept"}, New Object() {3, "A"})

        ' Dept sorts first and Name second: A gives ID 3, then B with Able gives 2 and Cole gives
        ' 1.
        Dim result As DataTable = Run(New GetData, "SELECT", "Staff", New Object() {"ID", "Name", "Hours", "Started"}, _
                                      sortedBy:="[Dept]|[Name]").ResultSet.Tables(0)

        Assert.Equal({3, 2, 1}, result.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        ' Row 3 never had Name, Hours or Started written, and the read hands them back as "", 0
        ' and Date.MinValue rather than DBNull.
        Assert.Equal({"", 0, Date.MinValue}, {result.Rows(0)("Name"), result.Rows(0)("Hours"), result.Rows(0)("Started")})
    End Sub

    <Fact>
    Public Sub WritesUnderACommaDecimalCultureKeepTheirNumbersAndWriteAnEmptyDateAsNull()
        ' The culture is restored in Finally so later facts on this thread don't inherit de-DE.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG", "[Rate] CURRENCY", "[Started] DATETIME"})
            Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Rate", "Started"}, New Object() {1, 9.5D, Date.MinValue})
            Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Rate", "Started"}, New Object() {2, 7.25D, New Date(2026, 4, 6)})
            Run(New AmendData, "UPDATE", "Staff", New Object() {"Rate"}, New Object() {12.75D}, "ID = 2")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        ' Under de-DE, 9.5 could print as "9,5"; the expected "9.5" and "12.75" show the numbers
        ' survive, and the 1 shows that Date.MinValue was stored as null.
        Assert.Equal("1|9.5|1" & vbLf & "2|12.75|0", T.Run("sqlite3", Path.Combine(m_Folder, "0001DATA.MDB"), "SELECT ID, Rate, Started IS NULL FROM Staff ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub ADeleteGivenAColumnListRemovesTheRowsItsCriteriaName()
        Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG"})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID"}, New Object() {1})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID"}, New Object() {2})

        ' The column list is given, yet only the criteria decide which rows go, so ID 1 stays.
        Run(New RemoveData, "DELETE", "Staff", New Object() {"ID"}, criteria:="ID = 2")

        Assert.Equal("1", T.Run("sqlite3", Path.Combine(m_Folder, "0001DATA.MDB"), "SELECT group_concat(ID) FROM Staff"))
    End Sub

    <Fact>
    Public Sub AFailingSchemaChangeOrCriterionArrivesAsConversionException()
        Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG", "[Name] TEXT(50)"})
        ' Creating a table that exists and adding a column that exists both fail as
        ' ConversionException.
        Assert.Throws(Of ConversionException)(Sub() Run(New CreateSchemaData, "CREATE TABLE", "Staff", New Object() {"[ID] LONG"}))
        Assert.Throws(Of ConversionException)(Sub() Run(New AlterSchemaData, "ALTER TABLE", "Staff", New Object() {"[Name] TEXT(50)"}))

        ' Built by hand, not through Run, to give two criteria, the second with a Nothing value.
        Dim filtered As New GetData With {.Company = "0001", .IPPDBLocation = m_Folder}
        With filtered.DataSQL
            .DataSourceType = "DATA"
            .DataHolder.Add("Staff")
            .DataEntities.Add("ID")
            .DataCriteriaEntites.AddRange({"ID", "Name"})
            .DataCriteriaConditions.AddRange({"<", "="})
            .DataCriteriaValues.AddRange(New Object() {10, Nothing})
        End With
        Assert.Throws(Of ConversionException)(Sub() filtered.ProcessData())
    End Sub

    <Fact>
    Public Sub AFailedTemplateCopyOrAMissingSettingsFileReachesTheCaller()
        ' Copying the template into a folder that doesn't exist reports False rather than
        ' throwing.
        Assert.False(New IOServices().CreateDatabase(Path.Combine(m_Folder, "NoSuchFolder", "0002")))

        Dim settings As String = Path.Combine(Utilities.GetAppPath, "Config", "ConversionDAL.xml")
        ' The settings file is moved back in Finally so later facts can still load
        ' ConversionDAL.xml.
        File.Move(settings, settings & ".away")
        Try
            Assert.Throws(Of ConversionException)(Sub() DataSQLXMLCache.GetDataSQL("Logon"))
        Finally
            File.Move(settings & ".away", settings)
        End Try
    End Sub

    <Fact>
    Public Sub AfterTheErrorFilesGoTheCompanyListIsReadWithAFolderSetAndNoCompany()
        T.ListCompanies("101", "Alpha")
        ' A PM connection is opened before the error files are removed, so the read below follows
        ' that removal.
        ConnectionCache.GetConnection("PM")
        ConnectionCache.RemoveIPPErrorFiles()

        ' Only PMDBLocation is set, with no Company, which is how the company list is read.
        Dim companies As New GetData With {.PMDBLocation = T.PMFile("101")}
        With companies.DataSQL
            .DataSourceType = "PM"
            .DataHolder.Add("Companies")
            .DataEntities.Add("CompanyName")
        End With
        companies.ProcessData()

        Assert.Equal("Alpha", companies.DataSQL.ResultSet.Tables(0).Rows(0)("CompanyName"))
    End Sub

End Class
