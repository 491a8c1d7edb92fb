Imports Brarozo.App.Conversion.DataStorage
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common
''' <summary>
''' Runs one data request at a time. ProcessData looks up a cached SQL definition by
''' InputData.DataRequirement, picks the action object that matches the definition's service type,
''' and copies column names, current-row values and criteria values into that definition.
''' PerformProcessing then formats the company number, passes on the database locations, runs the
''' action, and moves its results into OutputData and its errors into InError and ErrorDesc. Callers
''' therefore set InputData, CurrentRow and the locations before calling ProcessData, and read
''' OutputData afterwards. The remaining methods create and remove company databases, remove a
''' company entry through the same pipeline, start the error log and release instance or shared
''' caches.
''' </summary>
Public Class ServiceBusiness
    Private m_DataSQL As New DataSQL
    Private m_InputData As New InputData
    Private m_OutputData As New OutputData
    ''' <summary>
    ''' Source of the values for INSERT and UPDATE. Each entity name in the definition is looked up
    ''' as a column of this row, so the row must be set before ProcessData.
    ''' </summary>
    Private m_CurrentRow As DataRow
    Private m_PMDBLocation As String
    Private m_IPPDBLocation As String
    ''' <summary>
    ''' Copied from the action only when the action reports an error, and nothing in this class sets
    ''' it back to False.
    ''' </summary>
    Private m_InError As Boolean = False
    Private m_ErrorDesc As String = ""

    Public Property InputData() As InputData
        Get
            Return m_InputData
        End Get
        Set(ByVal Value As InputData)
            m_InputData = Value
        End Set
    End Property

    Public Property OutputData() As OutputData
        Get
            Return m_OutputData
        End Get
        Set(ByVal Value As OutputData)
            m_OutputData = Value
        End Set
    End Property

    Public Property CurrentRow() As DataRow
        Get
            Return m_CurrentRow
        End Get
        Set(ByVal Value As DataRow)
            m_CurrentRow = Value
        End Set
    End Property

    Public Property IPPDBLocation() As String
        Get
            Return m_IPPDBLocation
        End Get
        Set(ByVal Value As String)
            m_IPPDBLocation = Value
        End Set
    End Property

    Public Property PMDBLocation() As String
        Get
            Return m_PMDBLocation
        End Get
        Set(ByVal Value As String)
            m_PMDBLocation = Value
        End Set
    End Property

    Public Property InError() As Boolean
        Get
            Return m_InError
        End Get
        Set(ByVal Value As Boolean)
            m_InError = Value
        End Set
    End Property

    Public Property ErrorDesc() As String
        Get
            Return m_ErrorDesc
        End Get
        Set(ByVal Value As String)
            m_ErrorDesc = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------------------
    ' PROCEDURE:        PerformProcessing
    ' DESCRIPTION:      Delegates the data processing functions
    '                   Output results to the OutputData object.
    '-------------------------------------------------------------------------------------------
    Private Sub PerformProcessing(ByVal processAction As IActionBase)

        With processAction
            Try
                .DataSQL = m_DataSQL

                ' A numeric company is zero-padded according to the data source: "7" becomes "007"
                ' for PM and "0007" for DATA, while other source types keep the text as given. A
                ' non-numeric value makes CInt throw, and the handler below rethrows that as a
                ' plain Exception.
                If m_InputData.Company.Length > 0 Then
                    .Company = m_InputData.Company
                    Select Case .DataSQL.DataSourceType
                        Case "PM"
                            .Company = CInt(m_InputData.Company).ToString("000")
                        Case "DATA"
                            .Company = CInt(m_InputData.Company).ToString("0000")
                    End Select
                Else
                    .Company = ""
                End If

                .PMDBLocation = m_PMDBLocation
                .IPPDBLocation = m_IPPDBLocation
                .ProcessData()

                ' On error the previous output table is emptied, but the action-type handling
                ' below still runs afterwards.
                If .InError = True Then
                    m_InError = .InError
                    m_ErrorDesc = .ErrorDesc
                    If Not m_OutputData.DataTable Is Nothing Then m_OutputData.DataTable.Clear()
                End If

                Select Case processAction.ActionType
                    ' Write actions leave only the affected-row count, because both the table and
                    ' the first-row map are emptied and no earlier SELECT result remains.
                    Case "UPDATE", "INSERT", "DELETE"
                        If Not m_OutputData.DataTable Is Nothing Then m_OutputData.DataTable.Clear()
                        m_OutputData.RecordsAffected = (.RecordsAffected)
                        If Not m_OutputData.DataCollection Is Nothing Then m_OutputData.DataCollection.Clear()

                    ' Schema actions change nothing in OutputData.
                    Case "CREATE TABLE", "ALTER TABLE"

                    Case "SELECT"
                        ' The first table of the result set becomes the output table. For columns
                        ' Code and Name with a first row of 12 and Smith, DataCollection holds
                        ' Code to "12" and Name to "Smith". A new Hashtable is built each time, so
                        ' earlier entries never mix in.
                        If .DataSQL.ResultSet.Tables(0).Rows.Count > 0 Then
                            m_OutputData.DataTable = .DataSQL.ResultSet.Tables(0)
                            With m_OutputData.DataTable
                                m_OutputData.DataCollection = New Hashtable
                                Dim i As Integer
                                For i = 0 To .Columns.Count - 1
                                    m_OutputData.DataCollection.Add(.Columns(i).ToString, .Rows(0).Item(i).ToString)
                                Next
                            End With
                        Else
                            ' With no rows, the previous output table is emptied in place rather
                            ' than replaced, and DataCollection keeps whatever it already held.
                            If Not m_OutputData.DataTable Is Nothing Then m_OutputData.DataTable.Clear()
                        End If
                End Select
            Catch ex As ConversionException
                ' Both handlers throw a new exception that carries only the message, so the
                ' original stack trace and inner exception are not passed on.
                Throw New ConversionException(ex.Message)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End With

    End Sub

    Private Sub AddDataEntities()
        ' Or evaluates both sides. The method does nothing unless there is both an input table and
        ' an entity list on the definition.
        If m_InputData.DataTable Is Nothing Or m_DataSQL.DataEntities Is Nothing Then
            Exit Sub
        End If

        ' Column names are added only when the definition's list is empty, so a definition that
        ' has its own entity list keeps it and the input table's columns are ignored.
        If m_DataSQL.DataEntities.Count = 0 Then
            With m_InputData.DataTable
                Dim Column As DataColumn
                For Each Column In .Columns
                    m_DataSQL.DataEntities.Add(Column.ColumnName)
                Next
            End With
        End If

    End Sub

    Private Sub AddDataEntityValues()
        If CurrentRow Is Nothing Or m_DataSQL.DataEntityValues Is Nothing Then
            Exit Sub
        End If

        If m_DataSQL.DataEntities.Count > 0 Then
            ' Values are added in the same order as DataEntities, so position i in each list
            ' refers to the same column. The list is cleared first so that values from an earlier
            ' row do not pile up.
            m_DataSQL.DataEntityValues.Clear()
            Dim i As Integer
            Dim columnName As String
            For i = 0 To m_DataSQL.DataEntities.Count - 1
                Try
                    columnName = m_DataSQL.DataEntities(i).ToString()
                    ' A column that is missing from CurrentRow makes the row indexer throw, and
                    ' the error is rethrown as a ConversionException with the same message.
                    m_DataSQL.DataEntityValues.Add(CurrentRow(columnName))
                Catch e As Exception
                    Throw New ConversionException(e.Message)
                End Try
            Next
        End If

    End Sub

    Private Sub AddDataCriteriaValues()
        With Me.InputData
            If .CriteriaValues Is Nothing Or m_DataSQL.DataCriteriaValues Is Nothing Then
                Exit Sub
            End If

            ' An empty CriteriaValues list leaves the definition's existing criteria values as
            ' they are instead of clearing them.
            If .CriteriaValues.Count > 0 Then
                m_DataSQL.DataCriteriaValues.Clear()
                Dim i As Integer
                For i = 0 To .CriteriaValues.Count - 1
                    m_DataSQL.DataCriteriaValues.Add(.CriteriaValues(i))
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Chooses which lists feed each action. INSERT takes entities and row values, and UPDATE takes
    ''' criteria as well. DELETE takes only criteria, CREATE TABLE and ALTER TABLE take only entity
    ''' names, and SELECT takes entity names and criteria. An unknown type fills nothing.
    ''' </summary>
    Private Sub AddInputData(ByVal actionType As String)
        Try
            Select Case actionType
                Case "INSERT"
                    AddDataEntities()
                    AddDataEntityValues()
                Case "UPDATE"
                    AddDataEntities()
                    AddDataEntityValues()
                    AddDataCriteriaValues()
                Case "DELETE"
                    AddDataCriteriaValues()
                Case "CREATE TABLE"
                    AddDataEntities()
                Case "ALTER TABLE"
                    AddDataEntities()
                Case "SELECT"
                    AddDataEntities()
                    AddDataCriteriaValues()
            End Select
        Catch e As Exception
            Throw New ConversionException(e.Message)
        End Try
    End Sub

    '-------------------------------------------------------------------------------------------
    ' PROCEDURE:        ProcessData 
    ' DESCRIPTION:      Main DAL routine.
    '                   Retrieves the specified DataSQL object and passes it and the InputData entites
    '                   to the appropriate action object which performs the processing and sets
    '                   the OutputData object in turn.
    '-------------------------------------------------------------------------------------------
    Public Sub ProcessData()
        ' The definition must be fetched before AddInputData, which writes into it. When no
        ' definition exists for the key, nothing runs and OutputData keeps its previous contents.
        m_DataSQL = DataSQLXMLCache.GetDataSQL(m_InputData.DataRequirement)

        If Not m_DataSQL Is Nothing Then
            Dim currAction As IActionBase = Nothing

            With m_DataSQL
                Select Case .ServiceTypeDescription
                    Case "INSERT"
                        currAction = New AddData
                    Case "SELECT"
                        currAction = New GetData
                    Case "UPDATE"
                        currAction = New AmendData
                    Case "DELETE"
                        currAction = New RemoveData
                    Case "CREATE TABLE"
                        currAction = New CreateSchemaData
                    Case "ALTER TABLE"
                        currAction = New AlterSchemaData
                End Select
                ' Inputs are copied into the definition before the action runs because the action
                ' reads them through DataSQL.
                AddInputData(.ServiceTypeDescription)
                PerformProcessing(currAction)
            End With
        End If
    End Sub

    Public Function CheckPMCompanyExist(ByVal PMCompany As String) As Boolean
        Return Utilities.CheckFileExists(PMCompany)
    End Function

    Public Function CreateIPPDatabases(ByVal NextCompanyNo As Integer, ByRef Location As String) As Boolean
        CreateIPPDatabases = False
        Dim locIOServices As New IOServices
        Try
            ' The company files' name prefix is Location plus the number padded to four digits, so Location
            ' "D" and company 12 give "D\0012". Any exception is logged and the function returns
            ' False.
            Dim locFilePrefix As String = Location & "\" & NextCompanyNo.ToString("0000")
            CreateIPPDatabases = locIOServices.CreateDatabase(locFilePrefix)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            ' IOServices is cleaned up in Finally so that it is released whether creation succeeds
            ' or throws.
            locIOServices.CleanUp()
            locIOServices = Nothing
        End Try
    End Function

    Public Function DeleteIPPDatabase(ByVal NextCompanyNo As Integer, ByRef Location As String) As Boolean
        DeleteIPPDatabase = False
        Try
            ' Uses the same four-digit file naming as CreateIPPDatabases. Exceptions are logged
            ' and the result stays False.
            Dim locFilePrefix As String = Location & "\" & NextCompanyNo.ToString("0000")
            DeleteIPPDatabase = ConnectionCache.AddIPPErrorFiles(locFilePrefix)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
    End Function

    Public Function RemoveIPPCompanyEntry(ByVal nextCompany As Integer) As Boolean
        RemoveIPPCompanyEntry = False
        Try
            'delete entry from IPPCompanies table
            With Me.InputData
                ' Overwrites the DataRequirement and CriteriaValues already set on InputData, so
                ' any earlier request settings are lost. The company number is the only criteria
                ' value.
                .DataRequirement = "REMOVEIPPCOMPANY"
                .CriteriaValues = New ArrayList
                .CriteriaValues.Add(nextCompany)
            End With
            Me.ProcessData()

            ' True means that ProcessData returned without throwing. An error reported through
            ' InError does not change the result.
            RemoveIPPCompanyEntry = True
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
    End Function

    Public Function InitialiseErrorsLog() As Boolean
        InitialiseErrorsLog = False
        Dim locIOServices As New IOServices
        Try
            ' Returns whatever IOServices reports. An exception is logged and gives False.
            InitialiseErrorsLog = locIOServices.InitialiseErrorsLog()
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            locIOServices.CleanUp()
            locIOServices = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls CleanUp on the current definition and on the input and output objects. The members of
    ''' InputData and OutputData are Nothing afterwards, so they must be set again before another
    ''' request.
    ''' </summary>
    Public Sub CleanUp()
        If Not m_DataSQL Is Nothing Then
            m_DataSQL.CleanUp()
        End If
        If Not m_InputData Is Nothing Then
            m_InputData.CleanUp()
        End If
        If Not m_OutputData Is Nothing Then
            m_OutputData.CleanUp()
        End If
    End Sub

    ''' <summary>
    ''' This method is Shared, so it empties the connection and definition caches for every
    ''' instance, not just the current one.
    ''' </summary>
    Public Shared Sub ExitCleanUp()
        ConnectionCache.RemoveAll()
        DataSQLXMLCache.RemoveAll()
        ConnectionCache.RemoveIPPErrorFiles()
    End Sub
End Class
