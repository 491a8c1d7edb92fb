' Keeps an XML error log in the application folder. Each LogException call reads the whole file,
' adds one Errors entry under the root element, and writes the file back. ConversionException
' carries the connection string, connection state, command text and code area, so a logged entry
' can record them as extra ErrorDetails children. Calls within the process are serialized on one
' shared lock, and any failure while building or saving the log is discarded.
Imports System.IO
Imports System.Xml
Imports Brarozo.App.Conversion.Common

Namespace ExceptionHandler

    ''' <summary>
    ''' Appends each exception to conversion_errors.xml in the application folder, the log that
    ''' IOServices.InitialiseErrorsLog empties at start-up. Entries follow Reporting.GenerateXML's
    ''' layout: ConversionErrors holding one Errors element an exception.
    ''' </summary>
    Public NotInheritable Class ExceptionLogger

        ''' <summary>
        ''' Guards the load-append-save cycle so two threads cannot each load the same file and then
        ''' overwrite each other's entry.
        ''' </summary>
        Private Shared ReadOnly s_Lock As New Object

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Logging must never throw into the caller's Catch block, so a failure to write is
        ''' swallowed.
        ''' </summary>
        Public Shared Sub LogException(ByVal ex As Exception)
            If ex Is Nothing Then Return
            SyncLock s_Lock
                Try
                    Dim logPath As String = Path.Combine(Utilities.GetAppPath, "conversion_errors.xml")
                    Dim doc As New XmlDocument
                    ' FileSize gives 0 for a missing file, so a missing file and an empty file
                    ' both start a fresh document. An existing file that fails to parse throws
                    ' into the empty Catch, so that exception goes unlogged.
                    If Utilities.FileSize(logPath) > 0 Then
                        doc.Load(logPath)
                    Else
                        doc.AppendChild(doc.CreateXmlDeclaration("1.0", Nothing, Nothing))
                        Dim details As XmlElement = doc.CreateElement("ConversionDetails")
                        details.AppendChild(doc.CreateElement("ConversionInfo"))
                        ' AppendChild returns the node it appended, so details is placed under the
                        ' new ConversionErrors root, which becomes DocumentElement.
                        doc.AppendChild(doc.CreateElement("ConversionErrors")).AppendChild(details)
                    End If

                    Dim errors As XmlElement = doc.CreateElement("Errors")
                    Dim errorDetails As XmlElement = doc.CreateElement("ErrorDetails")
                    AddElement(errorDetails, "ErrorCode", ex.HResult.ToString())
                    ' The "s" format is the sortable yyyy-MM-ddTHH:mm:ss form in local time, so
                    ' entries sort by text.
                    AddElement(errorDetails, "ErrorDate", Now.ToString("s"))
                    ' TryCast yields Nothing for any other exception type, so only a
                    ' ConversionException adds the four extra elements.
                    Dim conversionEx As ConversionException = TryCast(ex, ConversionException)
                    If conversionEx IsNot Nothing Then
                        AddElement(errorDetails, "CodeArea", conversionEx.CodeArea)
                        AddElement(errorDetails, "Connection", conversionEx.ConnectionString)
                        AddElement(errorDetails, "ConnectionState", conversionEx.ConnectionState)
                        AddElement(errorDetails, "CommandText", conversionEx.CommandText)
                    End If
                    errors.AppendChild(errorDetails)
                    ' ex.ToString() includes the type, the message, any inner exceptions and the
                    ' stack trace.
                    AddElement(errors, "ErrorDescription", ex.ToString())
                    doc.DocumentElement.AppendChild(errors)
                    doc.Save(logPath)
                Catch
                End Try
            End SyncLock
        End Sub

        Private Shared Sub AddElement(ByVal parent As XmlElement, ByVal name As String, ByVal value As String)
            ' AppendChild returns the new element, so InnerText is set on it, and XML escaping of
            ' the value is handled there.
            parent.AppendChild(parent.OwnerDocument.CreateElement(name)).InnerText = value
        End Sub

    End Class

    ''' <summary>
    ''' A data or conversion failure, carrying the connection and command it happened on so that
    ''' the error log can name them.
    ''' </summary>
    Public Class ConversionException
        Inherits Exception

        ''' <summary>
        ''' These start empty, so the message-only constructor logs empty elements rather than
        ''' omitting them.
        ''' </summary>
        Private ReadOnly m_ConnectionString As String = ""
        Private ReadOnly m_ConnectionState As String = ""
        Private ReadOnly m_CommandText As String = ""
        Private ReadOnly m_CodeArea As String = ""

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal connectionString As String, _
                       ByVal connectionState As String, ByVal commandText As String, ByVal codeArea As String)
            MyBase.New(message, innerException)
            m_ConnectionString = connectionString
            m_ConnectionState = connectionState
            m_CommandText = commandText
            m_CodeArea = codeArea
        End Sub

        Public ReadOnly Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
        End Property

        Public ReadOnly Property ConnectionState() As String
            Get
                Return m_ConnectionState
            End Get
        End Property

        Public ReadOnly Property CommandText() As String
            Get
                Return m_CommandText
            End Get
        End Property

        Public ReadOnly Property CodeArea() As String
            Get
                Return m_CodeArea
            End Get
        End Property

    End Class

End Namespace
