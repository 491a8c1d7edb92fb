Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.DataStorage
Imports Brarozo.App.Conversion.ExceptionHandler

' Each service type of DataStorage, run through the Jet provider against a company file the test
' makes, the way ServiceBusiness hands a request from ConversionDAL.xml on to it.
Public Class DataStorageTests

    Private ReadOnly m_Folder As String = Path.Combine(Utilities.GetAppPath, "DataStorageTests")

    Public Sub New()
        Directory.CreateDirectory(m_Folder)
        ' An empty file is an empty database to the provider.
        File.WriteAllBytes(Path.Combine(m_Folder, "0001DATA.MDB"), New Byte() {})
    End Sub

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
            Dim parts As String() = criteria.Split(" "c)
            request.DataCriteriaEntites.Add(parts(0))
            request.DataCriteriaConditions.Add(parts(1))
            request.DataCriteriaValues.Add(parts(2))
        End If
        If sortedBy IsNot Nothing Then request.DataSortedBy.Add(sortedBy)
        action.DataSQL = request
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
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {1, "O'Neill", started, DBNull.Value})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {2, "Brown", started, 9.5D})
        Run(New AddData, "INSERT", "Staff", New Object() {"ID", "Name", "Started", "Rate"}, New Object() {3, "Gone", started, 1D})
        Run(New AmendData, "UPDATE", "Staff", New Object() {"Rate"}, New Object() {12.25D}, "ID = 1")
        Run(New RemoveData, "DELETE", "Staff", New Object() {}, criteria:="ID = 3")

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
        Assert.Equal("SELECT [ID] FROM [NoSuchTable]", failure.CommandText)
        Assert.Equal("OleDbException", failure.InnerException.GetType.Name)
    End Sub

End Class
