Imports System.Xml

Public Class Reporting

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only when the whole document has been written, flushed and closed; any
    ''' exception inside the Try is logged and the result stays False.
    ''' </summary>
    Public Function GenerateXML(ByVal sFilePath As String) As Boolean

        Dim oXmlWriter As XmlTextWriter = Nothing
        Dim iCount As Integer

        GenerateXML = False

        'If the file path already exists, remove the file and 
        'Create a new one
        If (System.IO.File.Exists(sFilePath)) Then
            ' The delete runs before the Try, so an error here reaches the caller instead of being
            ' logged.
            System.IO.File.Delete(sFilePath)
        End If

        'Initialize xml object
        Try

            ' A Nothing encoding makes the writer emit UTF-8.
            oXmlWriter = New XmlTextWriter(sFilePath, Nothing)
            oXmlWriter.Formatting = Formatting.None

            'Write the starting of an element
            oXmlWriter.WriteStartDocument()
            oXmlWriter.WriteStartElement("ConversionErrors")
            oXmlWriter.WriteStartElement("ConversionDetails")
            ' ConversionInfo is written empty, so the details section carries no data.
            oXmlWriter.WriteStartElement("ConversionInfo")
            oXmlWriter.WriteEndElement()
            oXmlWriter.WriteEndElement()

            ' Each pass writes one entry; for example, iCount 3 gives Errors holding ErrorDetails
            ' with ErrorCode 3, then a sibling ErrorDescription of 3.
            For iCount = 1 To 10
                oXmlWriter.WriteStartElement("Errors")
                oXmlWriter.WriteStartElement("ErrorDetails")
                oXmlWriter.WriteElementString("ErrorCode", iCount.ToString())
                oXmlWriter.WriteEndElement()
                oXmlWriter.WriteElementString("ErrorDescription", iCount.ToString())
                oXmlWriter.WriteEndElement()
            Next

            'Write the ending tag of the element
            oXmlWriter.WriteEndElement()

            'Write the XML to file and close.
            oXmlWriter.Flush()
            oXmlWriter.Close()
            GenerateXML = True

        Catch oException As Exception
            GenerateXML = False
            ' The writer is still Nothing if its constructor threw, so it is closed only when it
            ' was created.
            If Not oXmlWriter Is Nothing Then
                oXmlWriter.Close()
            End If
            Brarozo.App.Conversion.ExceptionHandler.ExceptionLogger.LogException(oException)
        End Try

    End Function

End Class
