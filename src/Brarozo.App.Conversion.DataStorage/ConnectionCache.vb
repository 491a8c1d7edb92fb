Option Explicit On
Option Strict On

Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.IO

Imports Brarozo.App.Conversion
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common

''' <summary>
''' Keeps one process-wide table of DataConnection objects keyed by upper-cased name. Every member
''' is Shared, so an instance exists only to be disposed, and disposing any instance empties the
''' table for all callers.
''' </summary>
Public Class ConnectionCache
    Implements IDisposable

    Private Shared m_MappingConnection As DataConnection
    ''' <summary>
    ''' Maps a key to its DataConnection. Mapping-table rows use the upper-cased File value, and ad
    ''' hoc connections use "KEY[CONNECTIONSTRING]" in upper case.
    ''' </summary>
    Private Shared m_Connections As Hashtable
    ''' <summary>
    ''' Holds folder prefixes of error databases to delete later. Each path is stored as both key
    ''' and value, so adding the same path twice fails.
    ''' </summary>
    Private Shared m_IPPErrorFiles As Hashtable

    Private Shared m_App_Path As String = Utilities.GetAppPath
    ''' <summary>
    ''' DataLocation is joined directly to the file name, so it must end with a path separator; for
    ''' "C:\Data\" the source becomes "C:\Data\Meta.mdb".
    ''' </summary>
    Private Shared m_MapDataSourceConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                    "Data Source=" & Utilities.GetConfigInfo("DataLocation") & _
                    "Meta.mdb;" & _
                    "User ID=Admin;"

    Private Const MAPPING_TABLENAME As String = "DataSourceMappings"
    Private Const MAPPING_FILE As String = "Mapping"
    Private Const MAPPING_ACCESSTYPE As String = "Read"
    Private Const MAPPING_HASMANY As Boolean = False
    ''' <summary>
    ''' Every row must supply File, AccessType, Connection and a HasMany value convertible to
    ''' Boolean.
    ''' </summary>
    Private Const MAPPING_QUERY As String = "SELECT [File], [AccessType], [Connection],[HasMany] " & _
            "FROM [DataSourceMappings] "

    Private Shared m_Initialised As Boolean = False

    ''' <summary>
    ''' Builds both tables, then reads the mapping table through its own connection. Any failure is
    ''' logged, not thrown, and whatever was added so far stays in place; the mapping connection is
    ''' closed either way.
    ''' </summary>
    Private Shared Sub Initialise()
        Try
            m_Connections = New Hashtable
            m_IPPErrorFiles = New Hashtable
            ' Constructing a DataConnection reads its DSConnection property, which opens the
            ' connection, so the mapping database is already open after this line.
            m_MappingConnection = New DataConnection(MAPPING_FILE, MAPPING_ACCESSTYPE, m_MapDataSourceConn, MAPPING_HASMANY)
            m_Connections.Add(MAPPING_FILE, m_MappingConnection)

            ' Make sure we open the mapping connection, because
            ' we need it to populate the cache with client
            ' mappings
            m_MappingConnection.OpenConnection()

            PopulateCacheWithMapings()
        Catch caEx As ConversionException
            ExceptionLogger.LogException(caEx)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            ' Closing disposes the OleDbConnection; the mapping entry stays in the table and
            ' reopens when its DSConnection is next read.
            If m_MappingConnection IsNot Nothing Then m_MappingConnection.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set after Initialise returns even when it logged an error, so initialisation is
    ''' attempted only once per process.
    ''' </summary>
    Private Shared Sub CheckInitialised()
        If Not m_Initialised Then
            Initialise()
            m_Initialised = True
        End If
    End Sub

    ''' <summary>
    ''' Upper-cases the key before looking it up and returns Nothing when it is absent. Errors such
    ''' as a Nothing key are logged and also give Nothing.
    ''' </summary>
    Private Shared Function CheckConnectionCache(ByVal DataSourceKey As String) As DataConnection

        Dim conn As DataConnection = Nothing

        Try
            If m_Connections.ContainsKey(DataSourceKey.ToUpper) Then
                conn = CType(m_Connections.Item(DataSourceKey.ToUpper), DataConnection)
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

        Return conn

    End Function

    ''' <summary>
    ''' Removes by the exact key given, without upper-casing it or closing the connection.
    ''' </summary>
    Private Shared Sub RemoveConnection(ByVal DataSourceName As String)

        Try
            m_Connections.Remove(DataSourceName)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each row becomes one cached DataConnection. A row that fails (duplicate File, unconvertible
    ''' HasMany, or a connection that will not open) is logged and skipped while the remaining rows
    ''' continue.
    ''' </summary>
    Private Shared Sub PopulateCacheWithMapings()

        Dim objComm As New OleDbCommand(MAPPING_QUERY, m_MappingConnection.DSConnection)
        Dim readerObject As OleDbDataReader
        Dim mapString As String

        readerObject = objComm.ExecuteReader

        mapString = ""

        Do While readerObject.Read

            Try
                ' If the file is  central.dat,change the path to the folder
                ' path returned from the utilities
                If readerObject("File").ToString.ToUpper = "CENTRAL" Then
                    ' The trailing separator makes FullName end in "\", so "Central.Dat" is
                    ' appended as a file inside the common folder.
                    Dim CommFolderInfo As FileInfo = New FileInfo(Utilities.GetCommonFolder & "\")
                    mapString = _
                        "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" _
                        & CommFolderInfo.FullName & "Central.Dat;" _
                        & "Jet OLEDB:Database Password=PASSWORD_PLACEHOLDER;"
                ElseIf readerObject("File").ToString.ToUpper = "PM" Then
                    mapString = readerObject("Connection").ToString
                    ' Relative "..\" references are resolved against the application folder for PM
                    ' only; e.g. "Data Source=..\pm.mdb" with app path "C:\App" gives "Data
                    ' Source=C:\App\pm.mdb".
                    mapString = Replace(mapString, "..\", Utilities.GetAppPath & "\")
                Else
                    mapString = readerObject("Connection").ToString
                    ' Here "..\" is replaced by DataLocation, which already ends in a separator;
                    ' "Data Source=..\Client.mdb" becomes "Data Source=C:\Data\Client.mdb" for
                    ' "C:\Data\".
                    mapString = Replace(mapString, "..\", Utilities.GetConfigInfo("DataLocation"))
                End If

                ' Hashtable.Add throws on a repeated key, so if two rows share a File value the
                ' first one is kept.
                m_Connections.Add(readerObject("File").ToString.ToUpper, New DataConnection(readerObject("File").ToString.ToUpper, _
                                                            readerObject("AccessType").ToString, _
                                                            mapString, _
                                                            CType(readerObject("HasMany"), Boolean)))
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try

        Loop

        readerObject.Close()
        objComm.Dispose()

    End Sub

    ''' <summary>
    ''' Initialises on first use and returns the cached connection or Nothing. The key is matched
    ''' case-insensitively because it is upper-cased.
    ''' </summary>
    Public Shared Function GetConnection(ByVal DataSourceKey As String) As DataConnection

        CheckInitialised()

        Return CheckConnectionCache(DataSourceKey)

    End Function

    ''' <summary>
    ''' Registers an ad hoc read connection under a composite key and returns nothing. To fetch it,
    ''' call GetConnection with the same composite; e.g. "Client" and "Data Source=c:\a.mdb" give
    ''' "CLIENT[DATA SOURCE=C:\A.MDB]".
    ''' </summary>
    Public Shared Sub GetConnection(ByVal DataSourceKey As String, ByVal connectionString As String)

        Try
            CheckInitialised()
            Dim DataSourceName As String

            DataSourceName = DataSourceKey.ToUpper & "[" & connectionString.ToUpper & "]"

            ' An existing entry with the same composite key is kept as it is, so repeated calls
            ' add nothing.
            If CheckConnectionCache(DataSourceName) Is Nothing Then
                m_Connections.Add(DataSourceName, New DataConnection(DataSourceName, MAPPING_ACCESSTYPE, connectionString, True))
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the same composite key as the registering overload, closes that connection, then
    ''' drops it. An unknown key does nothing.
    ''' </summary>
    Public Shared Sub RemoveConnection(ByVal DataSourceKey As String, ByVal connectionString As String)

        Try
            CheckInitialised()
            Dim DataSourceName As String

            DataSourceName = DataSourceKey.ToUpper & "[" & connectionString.ToUpper & "]"

            If CheckConnectionCache(DataSourceName) IsNot Nothing Then
                DirectCast(m_Connections.Item(DataSourceName), DataConnection).CloseConnection()
                m_Connections.Remove(DataSourceName)
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Returns True when the path was added. A duplicate or any other error is logged, and the
    ''' function then falls through to its default result, False. The table exists only after the
    ''' cache has been initialised.
    ''' </summary>
    Public Shared Function AddIPPErrorFiles(ByVal pFilePath As String) As Boolean
        Try
            m_IPPErrorFiles.Add(pFilePath, pFilePath)
            Return True
        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Function

    ''' <summary>
    ''' Each stored path is used as a prefix: "C:\Temp\Err1\" deletes "C:\Temp\Err1\DATA.MDB" and
    ''' "C:\Temp\Err1\LOG.MDB".
    ''' </summary>
    Public Shared Sub RemoveIPPErrorFiles()

        Dim temppath As String

        Try
            If Not m_IPPErrorFiles Is Nothing Then
                Dim dEntry As DictionaryEntry
                If m_IPPErrorFiles.Count > 0 Then
                    For Each dEntry In m_IPPErrorFiles
                        temppath = CStr(dEntry.Value)
                        Utilities.DeleteIPPFile(temppath & "DATA.MDB")
                        Utilities.DeleteIPPFile(temppath & "LOG.MDB")
                        temppath = Nothing
                    Next
                    ' Reached only after every file has been attempted; a delete error jumps to
                    ' the Catch and leaves the whole list in place.
                    m_IPPErrorFiles.Clear()
                End If
                ' The connections are released and the cache set up again on the next request.
                RemoveAll()
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Releases every cached connection through CleanUp before clearing and dropping the table.
    ''' </summary>
    Public Shared Sub RemoveAll()

        Dim objDC As DataConnection

        Try
            If m_Connections IsNot Nothing Then
                If m_Connections.Count > 0 Then
                    For Each de As DictionaryEntry In m_Connections
                        objDC = CType(de.Value, DataConnection)
                        objDC.CleanUp()
                    Next

                    m_Connections.Clear()
                End If

                m_Connections = Nothing
                ' Emptied, so the next request sets the cache up again.
                m_Initialised = False
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Delegates to the shared RemoveAll, so it affects the whole cache rather than this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ConnectionCache.RemoveAll()
    End Sub
End Class
