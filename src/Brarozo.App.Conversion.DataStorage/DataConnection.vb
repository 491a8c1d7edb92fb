Option Explicit On
Option Strict On

Imports System.Data.OleDb

Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Wraps one OleDbConnection together with the mapping details it was built from. The connection is
''' created and opened lazily on demand, and closing it also disposes it.
''' </summary>
Public Class DataConnection

    Private m_DSFile As String = Nothing
    Private m_DSFileType As String = Nothing
    Private m_DSAccessType As String = Nothing
    Private m_DSConnection As OleDbConnection = Nothing
    Private m_DSConnectionString As String = Nothing
    ''' <summary>
    ''' A Boolean assigned Nothing starts as False.
    ''' </summary>
    Private m_DSHasMany As Boolean = Nothing


    ''' <summary>
    ''' Reading DSConnection at the end of this constructor calls OpenConnection, so a new instance
    ''' tries to open its connection at once, and a failure throws ConversionException to the
    ''' caller.
    ''' </summary>
    Public Sub New(ByVal dsFile As String, ByVal dsAccess As String, ByVal dsConnectionString As String, ByVal dsHasMany As Boolean)
        m_DSFile = dsFile
        m_DSFileType = DSFileType
        m_DSAccessType = dsAccess
        m_DSConnectionString = dsConnectionString
        m_DSConnection = DSConnection
        m_DSHasMany = dsHasMany
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Closes and disposes the connection only when it is open, then resets every field in Finally,
    ''' so the instance holds no state afterwards even if closing failed.
    ''' </summary>
    Public Sub CleanUp()
        Try
            If m_DSConnection IsNot Nothing Then
                If m_DSConnection.State = ConnectionState.Open Then
                    m_DSConnection.Close()
                    m_DSConnection.Dispose()
                End If
            End If
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        Finally
            m_DSFile = Nothing
            m_DSFileType = Nothing
            m_DSAccessType = Nothing
            m_DSConnectionString = Nothing
            m_DSHasMany = Nothing
            m_DSConnection = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Creates the OleDbConnection if needed and opens it only when it is closed, so calling this
    ''' on an open connection does nothing. Provider errors are rethrown as ConversionException
    ''' carrying the connection string and state.
    ''' </summary>
    Friend Sub OpenConnection()

        If m_DSConnection Is Nothing Then
            m_DSConnection = New OleDbConnection
        End If

        If m_DSConnection.State = ConnectionState.Closed Then
            m_DSConnection.ConnectionString = m_DSConnectionString

            ' The open is skipped when "XXX" appears at position 1 or later in the upper-cased
            ' string; e.g. "Data Source=xxx.mdb" gives index 12 and stays closed. A missing marker
            ' gives -1, and the connection opens.
            If m_DSConnectionString.ToUpper.IndexOf("XXX") < 1 Then
                Try
                    m_DSConnection.Open()
                Catch ole As OleDbException
                    Throw New ConversionException(ole.ToString, ole, _
                    m_DSConnection.ConnectionString, m_DSConnection.State.ToString, _
                    "", "Brarozo.App.Conversion.DataStorage.DataConnection: OpenConnection()")
                Catch ex As Exception
                    Throw New ConversionException(ex.ToString, ex, _
                                        m_DSConnection.ConnectionString, m_DSConnection.State.ToString, _
                                        "", "Brarozo.App.Conversion.DataStorage.DataConnection: OpenConnection()")
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Closes an open connection, then always disposes and clears it, so the next OpenConnection
    ''' builds a new OleDbConnection from the current string.
    ''' </summary>
    Friend Sub CloseConnection()
        If m_DSConnection IsNot Nothing Then
            If m_DSConnection.State = ConnectionState.Open Then
                Try
                    m_DSConnection.Close()
                Catch ole As OleDbException
                    Throw New ConversionException(ole.ToString, ole, _
                    m_DSConnection.ConnectionString, m_DSConnection.State.ToString, _
                    "", "Brarozo.App.Conversion.DataStorage.DataConnection: CloseConnection()")
                Catch ex As Exception
                    Throw New ConversionException(ex.ToString, ex, _
                                        m_DSConnection.ConnectionString, m_DSConnection.State.ToString, _
                                        "", "Brarozo.App.Conversion.DataStorage.DataConnection: CloseConnection()")
                End Try
            End If

            m_DSConnection.Dispose()
            m_DSConnection = Nothing
        End If

    End Sub

    Public Property DSFile() As String

        Get
            Return m_DSFile
        End Get
        Set(ByVal Value As String)
            m_DSFile = Value
        End Set

    End Property

    Public Property DSFileType() As String

        Get
            Return m_DSFileType
        End Get
        Set(ByVal Value As String)
            m_DSFileType = Value
        End Set

    End Property

    Public Property DSAccessType() As String

        Get
            Return m_DSAccessType
        End Get
        Set(ByVal Value As String)
            m_DSAccessType = Value
        End Set

    End Property


    ''' <summary>
    ''' Every read opens the connection if it is closed, so simply getting this property has the
    ''' side effect of connecting.
    ''' </summary>
    Public ReadOnly Property DSConnection() As OleDbConnection

        Get
            OpenConnection()
            Return m_DSConnection
        End Get

    End Property

    Public Property DSConnectionString() As String

        Get
            Return m_DSConnectionString
        End Get
        Set(ByVal Value As String)
            ' Closing first lets the new string take effect on the next open, because
            ' OpenConnection applies the string only to a closed connection.
            CloseConnection()
            m_DSConnectionString = Value
        End Set

    End Property
    Public Property DSHasMany() As Boolean

        Get
            Return m_DSHasMany
        End Get
        Set(ByVal Value As Boolean)
            m_DSHasMany = Value
        End Set

    End Property
End Class
