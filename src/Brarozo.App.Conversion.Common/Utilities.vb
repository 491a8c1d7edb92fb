Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

Namespace Common

    ''' <summary>
    ''' File, folder and settings helpers shared by every part. The settings are read from
    ''' ConversionSettings.config in the application folder.
    ''' </summary>
    Public NotInheritable Class Utilities

        Private Const SETTINGS_FILE As String = "ConversionSettings.config"
        ' Read once: every data request asks for a folder setting.
        Private Shared s_Settings As XmlDocument

        Private Sub New()
        End Sub

        ''' <summary>The folder the program runs from, without a trailing separator.</summary>
        Public Shared Function GetAppPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        End Function

        ''' <summary>
        ''' Returns a folder setting (DataLocation, ConfigLocation, CommonFolder) ending with a
        ''' separator, as callers join file names straight onto it. A relative value is taken from
        ''' the application folder.
        ''' </summary>
        Public Shared Function GetConfigInfo(ByVal key As String) As String
            If s_Settings Is Nothing Then
                Dim settings As New XmlDocument
                settings.Load(Path.Combine(GetAppPath, SETTINGS_FILE))
                s_Settings = settings
            End If
            Dim value As String = s_Settings.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']").Attributes("value").Value
            If Not Path.IsPathRooted(value) Then value = Path.Combine(GetAppPath, value)
            If Not value.EndsWith("\") AndAlso Not value.EndsWith("/") Then value &= "\"
            Return value
        End Function

        ''' <summary>The folder holding Earnie's Central.Dat, without a trailing separator.</summary>
        Public Shared Function GetCommonFolder() As String
            Return GetConfigInfo("CommonFolder").TrimEnd("\"c, "/"c)
        End Function

        ''' <summary>Doubles single quotes so a value can stand inside an SQL string literal.</summary>
        Public Shared Function SqlQuotes(ByVal value As String) As String
            Return value.Replace("'", "''")
        End Function

        Public Shared Function CheckFileExists(ByVal filePath As String) As Boolean
            Return File.Exists(filePath)
        End Function

        Public Shared Function CheckFolderExists(ByVal folderPath As String) As Boolean
            Return Directory.Exists(folderPath)
        End Function

        ''' <summary>The file's length in bytes; 0 when there is no such file.</summary>
        Public Shared Function FileSize(ByVal filePath As String) As Long
            If Not File.Exists(filePath) Then Return 0
            Return New FileInfo(filePath).Length
        End Function

        Public Shared Sub DeleteIPPFile(ByVal filePath As String)
            If File.Exists(filePath) Then File.Delete(filePath)
        End Sub

        ''' <summary>
        ''' The company number in a PAYE-Master company file's name: "C:\PM\PM007.DTA" gives "007".
        ''' </summary>
        Public Shared Function GetPMCompanyNumber(ByVal pmFilePath As String) As String
            Dim fileName As String = pmFilePath.Substring(pmFilePath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            If fileName.Contains(".") Then fileName = fileName.Substring(0, fileName.LastIndexOf("."))
            If fileName.ToUpper.StartsWith("PM") Then fileName = fileName.Substring(2)
            Return fileName
        End Function

        ''' <summary>The application state that a closing dialog's result leads to.</summary>
        Public Shared Function DeriveAppState(ByVal result As DialogResult) As AppState
            Select Case result
                Case DialogResult.OK, DialogResult.Yes
                    Return AppState.COMPANY_SELECTION
                Case DialogResult.None
                    Return AppState.NULL
                Case Else
                    Return AppState.APPLICATION_SHUTDOWN
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Reads a data value as a given type: DBNull, Nothing or a value that does not convert gives
    ''' the type's default, or the default passed.
    ''' </summary>
    Public NotInheritable Class DataUtilities

        Private Sub New()
        End Sub

        Private Shared Function GetSafe(Of T)(ByVal value As Object, ByVal defaultValue As T) As T
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Try
                Return CType(Convert.ChangeType(value, GetType(T)), T)
            Catch
                Return defaultValue
            End Try
        End Function

        Public Shared Function GetSafeBoolean(ByVal value As Object, Optional ByVal defaultValue As Boolean = False) As Boolean
            Return GetSafe(value, defaultValue)
        End Function

        Public Shared Function GetSafeString(ByVal value As Object, Optional ByVal defaultValue As String = "") As String
            Return GetSafe(value, defaultValue)
        End Function

        Public Shared Function GetSafeInt(ByVal value As Object, Optional ByVal defaultValue As Integer = 0) As Integer
            Return GetSafe(value, defaultValue)
        End Function

        Public Shared Function GetSafeLong(ByVal value As Object, Optional ByVal defaultValue As Long = 0) As Long
            Return GetSafe(value, defaultValue)
        End Function

        Public Shared Function GetSafeDecimal(ByVal value As Object, Optional ByVal defaultValue As Decimal = 0) As Decimal
            Return GetSafe(value, defaultValue)
        End Function

        Public Shared Function GetSafeDateTime(ByVal value As Object, Optional ByVal defaultValue As Date = Nothing) As Date
            Return GetSafe(value, defaultValue)
        End Function

    End Class

    ''' <summary>
    ''' PAYE-Master's stored pension fund passwords. The cipher PAYE-Master uses is not part of
    ''' this program, so the plainest reversible scheme stands in: the text's UTF-8 bytes in
    ''' Base64. The PAYE-Master stand-in data stores its passwords the same way.
    ''' </summary>
    Public NotInheritable Class Encryption

        Private Sub New()
        End Sub

        Public Shared Function Decrypt(ByVal encryptedText As String) As String
            Return Encoding.UTF8.GetString(Convert.FromBase64String(encryptedText))
        End Function

    End Class

    ''' <summary>The auto-enrolment pension items that PAYE-Master's fixed pay codes map to.</summary>
    Public Enum eDSPensionSetting
        BHRN1 = 1
        OTR001 = 2
        NormSMP = 3
        SavingSMP = 4
        SSP = 5
        Salary = 6
        BonusPay = 7
    End Enum

End Namespace

''' <summary>
''' The stages of the application's flow. Main waits while the login form's state is below
''' COMPANY_SELECTION, so the closing outcomes lie above it.
''' </summary>
Public Enum AppState
    NULL = 0
    PRE_CONTROL_LOAD = 1
    POST_CONTROL_LOAD = 2
    COMPANY_SELECTION = 3
    LOCKDOWN = 4
    APPLICATION_SHUTDOWN = 5
End Enum
