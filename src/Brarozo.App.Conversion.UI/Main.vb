Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports Brarozo.Sme.Win32Processes
Imports Brarozo.Sme.Win32Processes.Processes
Imports System.Diagnostics
Imports Brarozo.App.Conversion.Common
Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.ExceptionHandler
''' <summary>
''' Runs the start-up sequence. It shows the splash, allows only one instance, refuses to run beside
''' linked programs, then drives the login, company selection, progress and summary forms in turn.
''' </summary>
Module Main

#Region "Windows API Declarations"

    ''' <summary>
    ''' Used only by setFocusExistingInstance to bring the running instance's main window forward.
    ''' </summary>
    <DllImport("user32", EntryPoint:="SetForegroundWindow", _
      ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function SetForegroundWindow(ByVal hwnd As IntPtr) As Boolean
    End Function

#End Region

#Region "Module Variables"

    ''' <summary>
    ''' A named mutex held by the first instance for its whole run. A second instance fails the
    ''' zero-wait check in Main and does not start.
    ''' </summary>
    Private s_Mutex As Mutex = Nothing
    ''' <summary>
    ''' These form fields are shared between ApplicationFlowControl and the Loaded handlers, which
    ''' show or dispose the same instances.
    ''' </summary>
    Private loginScreen As Login
    Private splashScreen As Splash
    Private companySelectionForm As CompanySelection
    Private conversionProgressForm As ConversionProgress

#End Region

#Region "Subs"

#Region "Form Initialization"

    ''' <summary>
    ''' Clears the errors log at start-up. A failure is logged but does not stop the application,
    ''' and the Processing object is always cleaned up afterwards.
    ''' </summary>
    Private Sub Initialise()

        ' Initialise the application.

        Dim objInit As Processing

        objInit = New Processing

        Try
            'Clear Errors Log file
            objInit.AppInitialiseErrorsLog()
        Catch ex As Exception
            'Catch general failure to clear Error log.
            ExceptionLogger.LogException(ex)
        End Try

        objInit.CleanUp()
        objInit = Nothing

    End Sub

#End Region

#Region "Flow Control"

    ''' <summary>
    ''' Every stage follows the same steps: create the form hidden, subscribe to Loaded, Show it,
    ''' then poll its State with DoEvents until it reaches a threshold. The state is then kept and
    ''' the form closed and disposed. Each stage runs only if the previous one ended on the expected
    ''' value.
    ''' </summary>
    Private Sub ApplicationFlowControl()

        'Control the flow of the application subs.

        'Init vars.
        Dim intResult As Integer
        Dim objConversionStatus As ConversionStatus

        'Display login screen
        loginScreen = New Login

        ' The handler is attached before Show because Load, and with it Loaded, fires during Show.
        AddHandler loginScreen.Loaded, AddressOf LoginForm_Loaded

        ' Kept hidden so the splash stays in front until the form reports it has loaded.
        loginScreen.Visible = False
        loginScreen.Show()

        'Loop awaiting end / change of state from login screen.
        Do While loginScreen.State < AppState.COMPANY_SELECTION
            ' The forms are modeless, so this busy loop must pump messages or the form could never
            ' change its State.
            Application.DoEvents()

        Loop

        'Persist state change & release login screen.
        intResult = loginScreen.State
        loginScreen.Close()
        loginScreen.Dispose()
        loginScreen = Nothing

        ' Any other login outcome skips all later stages and returns straight to cleanup in Main.
        If intResult = AppState.COMPANY_SELECTION Then

            'Check App State for PRE_CONVERT state,
            'if true display progress form & start conversion
            '..then post-conv id app state is POST_CONVERT disp conversion summary screen.
            splashScreen.Visible = True
            ' The splash was only hidden by LoginForm_Loaded, so it can be shown again while
            ' company selection loads.
            splashScreen.Refresh()

            companySelectionForm = New CompanySelection

            AddHandler companySelectionForm.Loaded, AddressOf companySelectionForm_Loaded

            companySelectionForm.Visible = False
            companySelectionForm.Show()

            'Loop awaiting end/change of state from conversion form
            Do While companySelectionForm.State < ConversionState.Started
                Application.DoEvents()

            Loop

            'Persist state change & release conversion form
            intResult = companySelectionForm.State
            companySelectionForm.Close()
            companySelectionForm.Dispose()
            companySelectionForm = Nothing

            ' The progress stage and the summary stage use the same threshold, Started, as
            ' company selection.
            If (intResult = ConversionState.Started) Then

                conversionProgressForm = New ConversionProgress            'Ok to convert or Exit

                AddHandler conversionProgressForm.Loaded, _
                                  AddressOf conversionProgressForm_Loaded

                conversionProgressForm.Visible = False

                ' Exceptions from the progress form or the summary dialog are logged and
                ' swallowed, so Main still runs ApplicationCleanup.
                Try
                    conversionProgressForm.Show()

                    'Loop awaiting end/change of state from conversion form
                    Do While conversionProgressForm.State < ConversionState.Started
                        Application.DoEvents()

                    Loop

                    'Persist state change & release conversion form
                    intResult = conversionProgressForm.State
                    conversionProgressForm.Close()
                    conversionProgressForm.Dispose()
                    conversionProgressForm = Nothing

                    If (intResult = ConversionState.Started) = True Then

                        'Display summary screen
                        objConversionStatus = New ConversionStatus

                        ' The summary is modal; its DialogResult is passed to DeriveAppState and
                        ' that call's return value is discarded.
                        Common.Utilities.DeriveAppState(objConversionStatus.ShowDialog)
                        objConversionStatus.Dispose()

                    End If

                Catch ex As Exception
                    ExceptionLogger.LogException(ex)
                End Try

            End If

        End If

    End Sub

#End Region

#Region "Load Event Handlers"

    Private Sub LoginForm_Loaded(ByVal sender As Object, ByVal e As EventArgs)

        ' The splash is hidden rather than disposed because ApplicationFlowControl shows it again
        ' before company selection.
        loginScreen.Visible = True
        loginScreen.Refresh()

        splashScreen.Visible = False
        splashScreen.Refresh()

    End Sub

    Private Sub companySelectionForm_Loaded(ByVal sender As Object, _
                                          ByVal e As EventArgs)

        ' After this the splash field is Nothing, so no later code may touch splashScreen.
        splashScreen.Visible = False
        splashScreen.Close()
        splashScreen.Dispose()
        splashScreen = Nothing

        companySelectionForm.Visible = True

    End Sub

    Private Sub conversionProgressForm_Loaded(ByVal sender As Object, _
                                                              ByVal e As EventArgs)

        conversionProgressForm.Visible = True
        conversionProgressForm.Refresh()

        ' The conversion starts as soon as the progress form reports it has loaded, once the form
        ' is visible and painted: through the message loop, so that Load returns and the window
        ' is shown first.
        conversionProgressForm.BeginInvoke(New MethodInvoker(AddressOf conversionProgressForm.Convert))

    End Sub

#End Region

#Region "Application Support"

    ''' <summary>
    ''' The ElseIf chain stops at the first match, so the message names at most one program, checked
    ''' in this order: a second copy, HR Manager, payroll, PMW. Any match ends the process with End,
    ''' skipping ApplicationCleanup.
    ''' </summary>
    Private Sub CheckRunningLinkedApps()
        'Check that other (possibly affected) running applications are shutdown.

        Dim sdrLinkAppsRunning As New StringBuilder
        Dim strApp As String
        Dim colLinkAppsRunning As New Microsoft.VisualBasic.Collection
        Dim strExeName As String
        Dim ex As Exception

        Try

            'Get name of running exe.
            strExeName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            ' The assembly's full name starts with its simple name followed by a comma. For
            ' example, "Conv, Version=..., Culture=..." becomes "conv".
            strExeName = strExeName.Substring(0, strExeName.IndexOf(",")).ToLower


            'Check if this exe is running twice.
            'more than one instance (=1 due to this running exe) is running...
            If Processes.GetProcessByName(strExeName).Count > 1 Then
                colLinkAppsRunning.Add("PAYE-Master to IPP conversion")

                'Check if the 32-bit version of HRMan is running...
            ElseIf Processes.GetProcessByName("HR Manager").Count > 0 Then
                colLinkAppsRunning.Add("HR Manager")

                'Check if the 32-bit version of Earnie is running...
            ElseIf Processes.GetProcessByName("payroll").Count > 0 Then
                colLinkAppsRunning.Add("Earnie")

                'Check if the 32-bit version of PM is running...
            ElseIf Processes.GetProcessByName("PMW").Count > 0 Then
                colLinkAppsRunning.Add("Brarozo PAYE-Master")
            End If

            'If any of the linked application(s) are running display a message.
            If colLinkAppsRunning.Count > 0 Then
                sdrLinkAppsRunning.Append("PAYE-Master to Earnie Conversion cannot be run at the same time")
                sdrLinkAppsRunning.Append(vbNewLine)
                sdrLinkAppsRunning.Append("as the following program(s);")
                sdrLinkAppsRunning.Append(vbNewLine)
                sdrLinkAppsRunning.Append(vbNewLine)

                For Each strApp In colLinkAppsRunning
                    sdrLinkAppsRunning.Append(strApp)
                    sdrLinkAppsRunning.Append(vbNewLine)
                Next

                MessageBox.Show(sdrLinkAppsRunning.ToString(), "PAYE-Master to Earnie Conversion", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

        Catch ex
            'Throw the error!
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Walks every process and stops at the first one named "PMToIPPConversion" other than this
    ''' one, passing its main window handle to SetForegroundWindow.
    ''' </summary>
    Private Sub setFocusExistingInstance()

        Dim i As Process
        For Each i In Process.GetProcesses
            If i.ProcessName = "PMToIPPConversion" And i.Id <> Process.GetCurrentProcess().Id Then
                SetForegroundWindow(i.MainWindowHandle)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Application.Exit closes any open forms before the shared business cleanup and a forced
    ''' garbage collection.
    ''' </summary>
    Private Sub ApplicationCleanup()

        'Application shutdown.
        Application.Exit()
        UISupport.ExitCleanUp()

        GC.Collect() 'Force a collection

    End Sub

#End Region

#End Region 'Subs

    ''' <summary>
    ''' The splash is shown before the mutex check, so a second instance also shows it briefly
    ''' before focusing the first and ending. The final End terminates the process on both paths.
    ''' </summary>
    Sub Main()

        ' The application runtime begins here.

        splashScreen = New Splash

        splashScreen.Show()
        splashScreen.Refresh()

        ' Requesting initial ownership means the first process holds the mutex from creation, and
        ' it keeps holding it until the process ends.
        s_Mutex = New Mutex(True, "PMToIPPConversion")

        ' A zero timeout makes the check return at once instead of blocking while another instance
        ' holds the mutex.
        If (s_Mutex.WaitOne(0, False) = True) Then
            'Boolean.True - There is no other running instance.

            'Initialise.
            Initialise()

            'Check PM and HRMan & Earnie not running.

            CheckRunningLinkedApps()

            'Control selection and conversion
            ApplicationFlowControl()

            'Clean-up the application upon closing.
            ApplicationCleanup()

        Else
            'Boolean.False - There is another running instance
            'of the application...set focus to other instance and bail.
            setFocusExistingInstance()

        End If

        End
    End Sub

End Module
