Imports System.IO
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.Common

''' <summary>Provides IO (Input Output) operations for database Directory information.</summary>
Public Class IOServices
    ''' <summary>
    ''' The application folder is read once at construction, and InitialiseErrorsLog builds the
    ''' error log path from it, so CleanUp should only be called after that.
    ''' </summary>
    Private m_appPath As String

    Sub New()
        m_appPath = Utilities.GetAppPath
    End Sub

    Public Sub CleanUp()
        ' Only the stored path is released; no files are touched.
        m_appPath = Nothing
    End Sub

    ''' <summary>Copies the template databases for Data and Log and they are then 
    ''' filled appropriately.  They are placed in another folder as a temporary place
    ''' which can be cleaned up later.</summary>
    ''' <param name="databaseFilePath"></param>
    Public Function CreateDatabase(ByVal databaseFilePath As String) As Boolean
        ' The result is True when both templates exist and the copy was done or skipped, and False
        ' when it failed. If a template is missing, the method throws instead of returning False.
        CreateDatabase = False
        Dim strMdbDataBlankFile As String = "XDATA_BLK.MDB"
        Dim strMdbLogBlankFile As String = "XLOG_BLK.MDB"
        ' Paths are joined by plain concatenation, so the DataLocation setting must end in a
        ' separator, and databaseFilePath is the start of the file names, e.g. "C:\Conv\0012" gives
        ' "C:\Conv\0012DATA.MDB".
        Dim strMdbDataBlankFileFullPath As String = Utilities.GetConfigInfo("DataLocation") & strMdbDataBlankFile
        Dim strMdbLogBlankFileFullPath As String = Utilities.GetConfigInfo("DataLocation") & strMdbLogBlankFile
        Dim strDataFilePath As String = databaseFilePath & "DATA.MDB"
        Dim strLogFilePath As String = databaseFilePath & "LOG.MDB"

        'Check to ensure that both files exist which are templates for IPP and PM
        ' Blank Data and Log files which are located in the ConfigInfo area.
        'if exist then
        If Utilities.CheckFileExists(strMdbDataBlankFileFullPath) And _
            Utilities.CheckFileExists(strMdbLogBlankFileFullPath) Then
            ' The copy happens only when neither target exists. If just one is present, nothing is
            ' copied, so existing files are never overwritten.
            Try
                'Next check that the destination folder does not exist already
                If Not Utilities.CheckFileExists(strDataFilePath) And _
                    Not Utilities.CheckFileExists(strLogFilePath) Then
                    'If not then copy in the files
                    File.Copy(strMdbDataBlankFileFullPath, strDataFilePath)
                    ' If the first copy succeeds and this one fails, DATA.MDB is left without a
                    ' LOG.MDB, the error is logged and the result is False.
                    File.Copy(strMdbLogBlankFileFullPath, strLogFilePath)
                End If
                CreateDatabase = True
            Catch ioEx As IOException
                'Exception provides information ..nothing more I can do really.
                'Unauthorised, not found, already exists, disk full etc.
                ExceptionLogger.LogException(ioEx)
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        Else
            Throw New ConversionException("Files cannot be found, so not created")
        End If
    End Function

    ''' <summary>Deletes each of the extracted empty database files.</summary>
    ''' <param name="databaseFilePath"></param>
    Public Function DeleteDatabase(ByVal databaseFilePath As String) As Boolean
        Dim strDataFilePath, strLogFilePath As String

        ' As in CreateDatabase, the files are deleted only when both exist. The result is True
        ' whenever no exception occurs, even if nothing was deleted.
        DeleteDatabase = False
        strDataFilePath = databaseFilePath & "DATA.MDB"
        strLogFilePath = databaseFilePath & "LOG.MDB"
        'Check that the files exist
        Try
            If Utilities.CheckFileExists(strDataFilePath) And _
                Utilities.CheckFileExists(strLogFilePath) Then
                'If it does then delete it.
                File.Delete(strDataFilePath)
                ' If deleting DATA.MDB throws, this line is skipped and LOG.MDB stays.
                File.Delete(strLogFilePath)
            End If
            DeleteDatabase = True

        Catch ioEx As IOException
            'Exception provides information ..nothing more I can do really.
            'Unauthorised, not found, already exists, disk full etc.
            ExceptionLogger.LogException(ioEx)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Resets the error log to an empty conversion_errors.xml in the application folder.
    ''' </summary>
    Public Function InitialiseErrorsLog() As Boolean
        Dim strFullFilePath As String

        ' The result becomes True only when the empty log has been created below.
        InitialiseErrorsLog = False

        strFullFilePath = m_appPath & "\" & "conversion_errors.xml"
        'Delete the conversion_errors.xml file if it exists.
        If Utilities.CheckFileExists(strFullFilePath) Then
            'remove the error log file.
            Try
                File.Delete(strFullFilePath)
            Catch fileNotFound As FileNotFoundException
                'Just in case thecheck file fails ..but the file does not exist.
                'No need to do anything here as the Create File method will deal with this
                ExceptionLogger.LogException(fileNotFound)
            Catch dirNotFound As DirectoryNotFoundException
                'Just in case thecheck file fails ..but the path does not exist.
                'No need to do anything here as the Create File method will deal with this
                ExceptionLogger.LogException(dirNotFound)
            Catch ioEx As IOException
                'Exception provides information ..nothing more I can do really.
                'Unauthorised, not found, already exists, disk full etc.
                ExceptionLogger.LogException(ioEx)
            Catch ex As Exception
                ExceptionLogger.LogException(ex)
            End Try
        End If
        Try
            ' File.Create makes an empty file, or truncates one left behind by a failed delete.
            ' Close releases the handle so that the log can be opened again later.
            File.Create(strFullFilePath).Close()
            InitialiseErrorsLog = True
        Catch fileNotFound As FileNotFoundException
            'Exception provides information ..nothing more I can do really.
            'Unauthorised, not found, already exists, disk full etc.
            ExceptionLogger.LogException(fileNotFound)
        Catch dirNotFound As DirectoryNotFoundException
            'Since the path is created in Utilities.CreateApp then reaching 
            'this exception should not be possible.  
            'That's what I thought before with the File Not Found Exception above.
            'Unauthorised, not found, already exists, disk full etc.
            ExceptionLogger.LogException(dirNotFound)
        Catch ioEx As IOException
            'Exception provides information ..nothing more I can do really.
            'Unauthorised, not found, already exists, disk full etc.
            ExceptionLogger.LogException(ioEx)
        Catch ex As Exception
            ExceptionLogger.LogException(ex)
        End Try
    End Function

End Class
