' Checks two start-up behaviours: the error log is emptied at start-up and then collects later
' exceptions as XML entries, and cancelling the login moves the state beyond company selection.
' FindControl is also used by the other test class to reach form buttons by name.
Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.ExceptionHandler
Imports Brarozo.App.Conversion.UI

' The forms and the error log are shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartUpTests

    <Fact>
    Public Sub AnExceptionLoggedAfterStartUpLandsInTheEmptiedErrorLog()
        Dim logPath As String = Path.Combine(Utilities.GetAppPath, "conversion_errors.xml")
        ' This entry is written before start-up, so the size check below shows the log was emptied
        ' rather than newly made.
        ExceptionLogger.LogException(New Exception("left from an earlier run"))

        Dim startUp As New Processing
        startUp.AppInitialiseErrorsLog()
        startUp.CleanUp()
        Assert.Equal(0L, Utilities.FileSize(logPath))

        ' This first entry carries statement details, which are read back below from its
        ' ErrorDetails/CommandText element.
        ExceptionLogger.LogException(New ConversionException("statement failed", New InvalidOperationException("inner"), _
                                                             "Data Source=x.mdb", "Open", "SELECT 1", "StartUpTests"))
        ExceptionLogger.LogException(New Exception("second failure"))

        Assert.True(Utilities.FileSize(logPath) > 0)
        Dim log As XElement = XElement.Load(logPath)
        ' There are exactly two entries because the entry from before start-up was cleared.
        Assert.Equal(2, log.Elements("Errors").Count())
        Assert.Equal("SELECT 1", log.Elements("Errors").First().Element("ErrorDetails").Element("CommandText").Value)
        Assert.Contains("second failure", log.Elements("Errors").Last().Element("ErrorDescription").Value)
    End Sub

    <Fact>
    Public Sub CancellingTheLoginEndsTheFlowWithoutCompanySelection()
        Dim loginScreen As New Login
        loginScreen.Show()
        FindControl(loginScreen, "CancelLogin").PerformClick()

        ' Main leaves its wait loop at COMPANY_SELECTION or above, and goes on only at it.
        Assert.True(loginScreen.State >= AppState.COMPANY_SELECTION)
        Assert.NotEqual(CInt(AppState.COMPANY_SELECTION), loginScreen.State)
    End Sub

    ''' <summary>
    ''' Single throws unless exactly one control beneath parent has this name, and the cast fails if
    ''' it is not a Button.
    ''' </summary>
    Friend Shared Function FindControl(ByVal parent As Control, ByVal name As String) As Button
        Return CType(parent.Controls.Find(name, True).Single(), Button)
    End Function

End Class
