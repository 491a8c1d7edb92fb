' Base for the data-layer actions that turn the lists held in a DataSQL object into one OLE DB SQL
' command and run it. A subclass's ProcessData calls CreateSQL, and may then call CreateSQLWhere
' or CreateSQLOrderBy; all of these append to the shared SQL builder. It then calls SetupOLEDB,
' which takes a connection from ConnectionCache and wraps the finished text in sqlCommand. Next
' ExecuteSQL stores the row count in m_RecordsAffected, and last CompleteOLEDB hands the
' connection back to the cache. For PM and DATA sources with a company set, SetupOLEDB and
' CompleteOLEDB rebuild the same Jet connection string from the database locations, company and
' configuration values, so both pass the cache the same type key and string. CleanUp releases the
' DataSQL, command and adapter once the action is finished.
Imports System.Text
Imports System.Data.OleDb

Imports Brarozo.App.Conversion.Common.Utilities
Imports Brarozo.App.Conversion.ExceptionHandler



Public MustInherit Class ActionBase
    Implements IActionBase

    ''' <summary>
    ''' Holds the table, column, value, criteria and sort lists that every SQL builder here reads;
    ''' it can be replaced through the DataSQL property and is released by CleanUp.
    ''' </summary>
    Dim m_DataSQL As DataSQL
    ''' <summary>
    ''' Company code: when non-empty, it picks the per-company DATA database and is appended to the
    ''' DATA cache key. It starts as an empty string so the Length checks in SetupOLEDB and
    ''' CompleteOLEDB work before Company is set.
    ''' </summary>
    Dim m_Company As String = ""
    Dim m_ActionType As String = ""

    ''' <summary>
    ''' Friend so each subclass's ExecuteSQL can store the ExecuteNonQuery count that
    ''' RecordsAffected reports.
    ''' </summary>
    Friend m_RecordsAffected As Integer
    ''' <summary>
    ''' Substituted as the whole Data Source of the PM connection string.
    ''' </summary>
    Dim m_PMDBLocation As String
    ''' <summary>
    ''' Folder that holds the company DATA databases; the file inside it is named company &amp;
    ''' DATA.MDB.
    ''' </summary>
    Dim m_IPPDBLocation As String

    ''' <summary>
    ''' Set by SetupOLEDB from the connection cache; its DSConnection becomes the command's
    ''' connection.
    ''' </summary>
    Friend sqlDSConnection As DataConnection
    Friend sqlCommand As OleDbCommand = Nothing
    Friend sqlAdapter As New OleDbDataAdapter
    ''' <summary>
    ''' Shared text buffer that CreateSQL, CreateSQLWhere and CreateSQLOrderBy append to in that
    ''' order and SetupOLEDB reads, so the statement must be complete before SetupOLEDB runs.
    ''' </summary>
    Friend SQL As New StringBuilder("")

    ''' <summary>
    ''' Error flag and text exposed through InError and ErrorDesc; AmendData.ExecuteSQL resets the
    ''' flag before each execution.
    ''' </summary>
    Friend m_InError As Boolean = False
    Friend m_ErrorDesc As String = ""


    ''' <summary>
    ''' Every action starts with its own empty DataSQL, which callers fill or replace through the
    ''' DataSQL property before ProcessData.
    ''' </summary>
    Sub New()

        m_DataSQL = New DataSQL

    End Sub

    ''' <summary>
    ''' Failures in the release steps are logged, not raised. SQL is set to Nothing afterwards, so
    ''' no builder or SetupOLEDB call may follow CleanUp on the same instance.
    ''' </summary>
    Public Sub CleanUp()

        Try

            If m_DataSQL IsNot Nothing Then
                ' The DataSQL is cleaned before the reference is dropped, so an object handed in
                ' through the DataSQL setter is cleaned as well.
                m_DataSQL.CleanUp()
                m_DataSQL = Nothing
            End If

            If sqlCommand IsNot Nothing Then
                sqlCommand = Nothing
            End If

            If sqlAdapter IsNot Nothing Then
                sqlAdapter.Dispose()
                sqlAdapter = Nothing
            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        SQL = Nothing

    End Sub

    Public Property DataSQL() As DataSQL Implements IActionBase.DataSQL
        Get
            Return m_DataSQL
        End Get
        Set(ByVal Value As DataSQL)
            m_DataSQL = Value
        End Set
    End Property

    Public Property Company() As String Implements IActionBase.Company
        Get
            Return m_Company
        End Get
        Set(ByVal Value As String)
            m_Company = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here assigns m_ActionType, so the base value stays an empty string; AddData,
    ''' AmendData and AlterSchemaData override this with their own SQL verb.
    ''' </summary>
    Public Overridable ReadOnly Property ActionType() As String Implements IActionBase.ActionType
        Get
            Return m_ActionType
        End Get
    End Property

    Public ReadOnly Property RecordsAffected() As Integer Implements IActionBase.RecordsAffected
        Get
            Return m_RecordsAffected
        End Get
    End Property

    Public Property IPPDBLocation() As String Implements IActionBase.IPPDBLocation
        Get
            Return m_IPPDBLocation
        End Get
        Set(ByVal Value As String)
            m_IPPDBLocation = Value
        End Set
    End Property

    Public Property PMDBLocation() As String Implements IActionBase.PMDBLocation
        Get
            Return m_PMDBLocation
        End Get
        Set(ByVal Value As String)
            m_PMDBLocation = Value
        End Set
    End Property

    Public Property InError() As Boolean Implements IActionBase.InError
        Get
            Return m_InError
        End Get
        Set(ByVal value As Boolean)
            m_InError = value
        End Set
    End Property

    Public Property ErrorDesc() As String Implements IActionBase.ErrorDesc
        Get
            Return m_ErrorDesc
        End Get
        Set(ByVal Value As String)
            m_ErrorDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty hooks: subclasses override CreateSQL to append their statement to SQL, ExecuteSQL to
    ''' run sqlCommand, and ProcessData to call the steps in order.
    ''' </summary>
    Friend Overridable Sub CreateSQL() Implements IActionBase.CreateSQL
    End Sub

    Friend Overridable Sub ExecuteSQL() Implements IActionBase.ExecuteSQL
    End Sub

    Public Overridable Sub ProcessData() Implements IActionBase.ProcessData
    End Sub

    ''' <summary>
    ''' Returns the connection that SetupOLEDB used to the cache. It must rebuild exactly the same
    ''' type key and connection string as SetupOLEDB, so any change to the string-building steps has
    ''' to be made in both methods. Failures inside the Try are logged rather than raised.
    ''' </summary>
    Friend Sub CompleteOLEDB()

        ' Read before the Try, so a missing DataSQL, for example after CleanUp, throws a
        ' NullReferenceException to the caller instead of being logged.
        Dim DataSourceType As String = m_DataSQL.DataSourceType
        ' VB And and Or evaluate both sides, so a Nothing DataSourceType throws in the test below
        ' and is only logged.
        Try

            'mmm very nasty I know....
            If (m_PMDBLocation IsNot Nothing Or _
                m_IPPDBLocation IsNot Nothing) And _
                (DataSourceType.ToUpper = "PM" Or _
                DataSourceType.ToUpper = "DATA") Then

                'ALTER to amend the company label correctly on function calls
                If m_Company.Length > 0 Then

                    Dim ConnectionString As String = ""

                    Dim ReMapOK As Boolean = True
                    Try
                        ' PM uses the configured PM location as the whole data source. DATA points
                        ' at company & DATA.MDB under the IPP location and at System.mdw under the
                        ' configured DataLocation; for example, company ABC with IPP location
                        ' C:\IPP gives Data Source=C:\IPP\ABCDATA.MDB.
                        Select Case m_DataSQL.DataSourceType.ToUpper
                            Case "PM"
                                ConnectionString = _
                                    "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\PMxxx.DTA;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;"

                                'Added this to protect and amend applying source location.
                                ConnectionString = Replace(ConnectionString, "..\PMxxx.DTA", m_PMDBLocation)

                            Case "DATA"
                                ConnectionString = _
                                    "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\xxxxDATA.MDB;Jet OLEDB:System Database=" & _
                                    GetConfigInfo("DataLocation") & "System.mdw;User ID=jetuser;Password=YOUR_DATA_DB_PASSWORD;"
                                'Added the following code to amend the company connection string with the configuration file data
                                ConnectionString = Replace(ConnectionString, "..\xxxxDATA.MDB", m_IPPDBLocation & "\" & m_Company & "DATA.MDB")
                                ' This changes the string only when the configured DataLocation
                                ' begins with ..\, and then that prefix is swapped for the
                                ' ConfigLocation value.
                                ConnectionString = Replace(ConnectionString, "System Database=..\", "System Database=" & GetConfigInfo("ConfigLocation"))

                                ' Only DATA keys carry the company, so DATA with company ABC
                                ' becomes DATAABC and each company keeps a separate cache entry,
                                ' while PM keeps the plain key.
                                DataSourceType &= m_Company

                            Case Else
                                ' Keeps the cache untouched for any type other than PM and DATA.
                                ReMapOK = False
                        End Select
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                    End Try

                    Try
                        If ReMapOK Then
                            ' Only a PM string whose substituted location was empty matches this
                            ' literal; it is then set back to the template with the relative ..\
                            ' path, the same fallback SetupOLEDB applies.
                            If ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;" Then
                                Select Case m_DataSQL.DataSourceType.ToUpper
                                    Case "PM"
                                        ConnectionString = _
                                            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\PMxxx.DTA;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;"
                                    Case "DATA"
                                        ConnectionString = _
                                            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\xxxxDATA.MDB;Jet OLEDB:System Database=" & _
                                            GetConfigInfo("DataLocation") & "System.mdw;User ID=jetuser;Password=YOUR_DATA_DB_PASSWORD;"
                                End Select
                            End If

                            ' Passes the same type key and string that SetupOLEDB used for this
                            ' action.
                            ConnectionCache.RemoveConnection(DataSourceType, ConnectionString)
                        End If
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                    End Try

                End If

            End If

        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the connection for the built SQL and creates sqlCommand from it. With a PM or DATA
    ''' source, at least one location set and a company given, it builds the Jet connection string
    ''' and looks it up under a composite key; otherwise it asks the cache by the plain type alone.
    ''' Failures while building the string are only logged and leave sqlDSConnection as it was,
    ''' while a failure at the final step is raised as a ConversionException that carries the SQL
    ''' text.
    ''' </summary>
    Friend Sub SetupOLEDB()

        Dim DataSourceType As String = m_DataSQL.DataSourceType
        Dim ConnectionString As String

        ' VB And and Or evaluate both sides, so a Nothing DataSourceType throws in the test below
        ' and is reported as a ConversionException.
        Try

            'mmm very nasty I know....
            If (m_PMDBLocation IsNot Nothing Or _
                m_IPPDBLocation IsNot Nothing) And _
                (DataSourceType.ToUpper = "PM" Or _
                DataSourceType.ToUpper = "DATA") Then

                'Alter to amend the company label correctly on function calls
                If m_Company.Length > 0 Then
                    ConnectionString = ""

                    Dim ReMapOK As Boolean = True
                    Try
                        Select Case m_DataSQL.DataSourceType.ToUpper
                            Case "PM"
                                ConnectionString = _
                                    "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\PMxxx.DTA;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;"

                                'Added this to protect and amend applying source location.
                                ConnectionString = Replace(ConnectionString, "..\PMxxx.DTA", m_PMDBLocation)

                            Case "DATA"
                                ConnectionString = _
                                    "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\xxxxDATA.MDB;Jet OLEDB:System Database=" & _
                                    GetConfigInfo("DataLocation") & "System.mdw;User ID=jetuser;Password=YOUR_DATA_DB_PASSWORD;"
                                'Added the following code to amend the company connection string with the configuration file data
                                ConnectionString = Replace(ConnectionString, "..\xxxxDATA.MDB", m_IPPDBLocation & "\" & m_Company & "DATA.MDB")
                                ConnectionString = Replace(ConnectionString, "System Database=..\", "System Database=" & GetConfigInfo("ConfigLocation"))

                                ' Matches CompleteOLEDB: DATA keys get the company appended, PM
                                ' keys do not.
                                DataSourceType &= m_Company
                            Case Else
                                ReMapOK = False
                        End Select
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                    End Try

                    Try
                        If ReMapOK Then
                            ' Restores the template when the substituted PM location was empty, as
                            ' CompleteOLEDB does.
                            If ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;" Then
                                Select Case m_DataSQL.DataSourceType.ToUpper
                                    Case "PM"
                                        ConnectionString = _
                                            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\PMxxx.DTA;Jet OLEDB:Database Password=YOUR_PM_DB_PASSWORD;"
                                    Case "DATA"
                                        ConnectionString = _
                                            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=..\xxxxDATA.MDB;Jet OLEDB:System Database=" & _
                                            GetConfigInfo("DataLocation") & "System.mdw;User ID=jetuser;Password=YOUR_DATA_DB_PASSWORD;"
                                End Select
                            End If

                            ' The cache is first called with the type and the connection string.
                            ' The connection is then read under the key formed as the upper-cased
                            ' type followed by the upper-cased connection string in square
                            ' brackets; for example, PM with Data Source=c:\pm.dta is read as
                            ' PM[PROVIDER=...;DATA SOURCE=C:\PM.DTA;...].
                            ConnectionCache.GetConnection(DataSourceType, ConnectionString)
                            sqlDSConnection = ConnectionCache.GetConnection(DataSourceType.ToUpper & "[" & ConnectionString.ToUpper & "]")
                        End If
                    Catch ex As Exception
                        ExceptionLogger.LogException(ex)
                    End Try

                Else
                    ' With no company, the connection is looked up by the plain type alone.
                    sqlDSConnection = ConnectionCache.GetConnection(DataSourceType)
                End If
            Else
                sqlDSConnection = ConnectionCache.GetConnection(DataSourceType)
            End If

            ' Captures SQL as it stands at this point. If sqlDSConnection is still Nothing,
            ' reading DSConnection throws and the exception is wrapped below.
            sqlCommand = New OleDbCommand(SQL.ToString, sqlDSConnection.DSConnection)

        Catch ex As Exception
            Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.ActionBase: SetupOLEDB()")
        End Try

    End Sub

    ''' <summary>
    ''' Method to take the supplied SQL list and return a string containing
    ''' the relevant SQL where criteria
    ''' </summary>
    Friend Sub CreateSQLWhere()

        Try

            With m_DataSQL

                ' A WHERE clause is added only when there is at least one criterion and the
                ' entity, condition and value lists have equal length; otherwise nothing is
                ' appended and no error is raised.
                If .DataCriteriaEntites.Count > 0 And _
                    .DataCriteriaConditions.Count = .DataCriteriaEntites.Count And _
                    .DataCriteriaValues.Count = .DataCriteriaEntites.Count Then

                    SQL.Append(" WHERE ")

                    ' Each criterion becomes [entity] condition value AND, with the value passed
                    ' through SqlQuotes and inlined into the text rather than bound as a
                    ' parameter. For example, entities Code and Qty with conditions = and > give
                    ' WHERE [Code] = SqlQuotes(A1) AND [Qty] > SqlQuotes(5).
                    For i As Integer = 0 To .DataCriteriaEntites.Count - 1
                        Try
                            SQL.Append( _
                                        "[" & _
                                         .DataCriteriaEntites.Item(i).ToString & _
                                         "] " & _
                                         .DataCriteriaConditions.Item(i).ToString & _
                                         " " & _
                                         SqlQuotes(.DataCriteriaValues.Item(i).ToString) & _
                                         " AND " _
                                         )
                        Catch ex As Exception
                            Throw
                        End Try
                    Next

                    ' Drops the trailing " AND ", which is five characters.
                    SQL.Remove(SQL.Length - 5, 5)
                End If

            End With

        Catch ex As Exception
            ' Any failure, including one rethrown from the loop, becomes a ConversionException
            ' that holds the partial SQL.
            Throw New ConversionException(ex.ToString, ex, "", "", SQL.ToString, "Brarozo.App.Conversion.DataStorage.ActionBase: CreateSQLWhere()")
        End Try

    End Sub

    ''' <summary>
    ''' Method to take the supplied SQL list and return a string containing
    ''' the relevant SQL order by
    ''' </summary>
    Friend Sub CreateSQLOrderBy()

        Try

            With m_DataSQL

                'Build the SQL to perform the specific data layer function
                If .DataSortedBy.Count > 0 Then

                    ' Unlike the WHERE criteria, sort terms are appended verbatim without
                    ' brackets, so each item can carry its own ASC or DESC; for example, Name and
                    ' Date DESC give ORDER BY Name, Date DESC.
                    SQL.Append(" ORDER BY ")
                    For i As Integer = 0 To .DataSortedBy.Count - 1
                        Try
                            Dim strArg As String = .DataSortedBy.Item(i).ToString

                            If strArg.IndexOf(" ASC") > 0 Or strArg.IndexOf(" DESC") > 0 Then
                                SQL.Append(.DataSortedBy.Item(i).ToString & ", ")
                            Else
                                SQL.Append(.DataSortedBy.Item(i).ToString & ", ")
                            End If

                        Catch ex As Exception
                            ' A failing item is logged and skipped, so the clause is still
                            ' completed from the other items.
                            ExceptionLogger.LogException(ex)
                        End Try
                    Next
                    ' Removes the final ", " separator.
                    SQL.Remove(SQL.Length - 2, 2)

                End If

            End With

        Catch ex As Exception
            ' Errors here are only logged, so a bad sort list never stops the action.
            ExceptionLogger.LogException(ex)
        End Try

    End Sub

    'Method used in conversion for OLEDB connections to Pegasus.
    Private Function ReMapConnectionString(ByRef connectionString As String, ByVal dataSourceType As String) As String

        ReMapConnectionString = connectionString

        Try

            Dim ApplicationLocation As String = GetAppPath()

            Select Case dataSourceType.ToUpper
                Case "PM"
                    ReMapConnectionString = _
                        Replace(connectionString, "PMxxx.DTA", "PM" & m_Company & ".DTA")

                Case "DATA"
                    ReMapConnectionString = _
                        Replace(connectionString, "xxxxDATA.MDB", m_Company & "DATA.MDB")
                    ReMapConnectionString = _
                        Replace(ReMapConnectionString, "System Database=..\", "System Database=" & ApplicationLocation & "\")
            End Select
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

    End Function


End Class
