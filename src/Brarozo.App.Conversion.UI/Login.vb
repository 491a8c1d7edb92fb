Option Strict Off
Option Explicit On 

Imports Brarozo.App.Conversion.Business
Imports Brarozo.App.Conversion.ExceptionHandler

Public Class Login
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Created in Login_Load and released in CleanUp, so ProceedLogin_Click works only between
    ''' those two calls.
    ''' </summary>
    Private m_ConversionBusiness As UISupport
    ''' <summary>
    ''' Counts Failure results only. It is reset in Login_Load and never on success, so the third
    ''' failure while the form is open ends the login.
    ''' </summary>
    Private Attempts As Integer
    ''' <summary>
    ''' Main polls this value through State after showing the form hidden, so each outcome must be
    ''' stored here before the form closes itself.
    ''' </summary>
    Private m_State As Integer = AppState.NULL


    ''' <summary>
    ''' Raised at the end of Login_Load, after the business object exists; Main's handler uses it to
    ''' show this form and hide the splash.
    ''' </summary>
    Public Event Loaded(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Try
            InitializeComponent()

        Catch ex As Exception
            ' A designer failure is reported but the constructor still returns, so the form may
            ' lack controls.
            MessageBox.Show(ex.ToString(), "Conversion Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Properties"
    Public Property State() As Integer
        Get
            Return m_State
        End Get
        Set(ByVal Value As Integer)
            m_State = Value
        End Set
    End Property

#End Region

#Region "Form Event Handlers"

    ''' <summary>
    ''' Releases the business object first, then closes and disposes the form. The State field is
    ''' still readable afterwards, which Main relies on.
    ''' </summary>
    Private Sub CleanUp()
        'CA1001 - No need to dispose CB - let garbage collection handle this.

        If m_ConversionBusiness IsNot Nothing Then
            'Conversion Business clean up code.
            m_ConversionBusiness.CleanUp()
            m_ConversionBusiness = Nothing
        End If

        'Form clean up code
        Me.Close()
        Me.Dispose(True)

    End Sub

    Private Sub CancelLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelLogin.Click
        ' The state is set before CleanUp so Main reads the cancel outcome once the form is gone.
        m_State = AppState.LOCKDOWN

        CleanUp()

    End Sub

    Private Sub ProceedLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProceedLogin.Click

        Dim objCompanySelection As New CompanySelection
        Dim bClose As Boolean = False
        Dim lgiLogin As LoginResult

        'Validate login password.
        lgiLogin = m_ConversionBusiness.VerifyLogin(TextBox1.Text)

        'Clear ReturnValue to ensure subsequent ShowDialog statements return the correct value.
        Me.DialogResult = System.Windows.Forms.DialogResult.None

        ' Only Error, TooManyAttempts, NotEnoughLicences and the third Failure close the form
        ' here; Success leaves closing to Main.
        Select Case lgiLogin

            ' The form stays open; Main sees COMPANY_SELECTION, then closes and disposes it
            ' itself.
            Case LoginResult.Success
                'Pass the Correct Password
                m_State = AppState.COMPANY_SELECTION
                bClose = False

            Case LoginResult.Failure
                'Fail the Password
                MessageBox.Show("Invalid Password.", _
                                "Conversion Log In", MessageBoxButtons.OK, _
                                MessageBoxIcon.Exclamation)

                ' The field is emptied and refocused so the operator can retype without touching
                ' the mouse.
                TextBox1.Clear()
                TextBox1.Focus()

                ' For example, failures one and two leave Attempts at 1 and 2 and the form open;
                ' the third makes it 3, which is greater than 2, so the application shuts down.
                Attempts = Attempts + 1

                'Is this the third attempt? 
                If Attempts > 2 Then
                    'Yes
                    'Close down Password Dialog form. 
                    lgiLogin = LoginResult.TooManyAttempts

                    'Close down application. 
                    MessageBox.Show("Too many incorrect log in attempts, Conversion is now closing.", _
                                    "Conversion Log In", MessageBoxButtons.OK, _
                                    MessageBoxIcon.Error)

                    m_State = AppState.APPLICATION_SHUTDOWN
                    bClose = True

                End If

            Case LoginResult.Error
                ' The text shown comes from the business object, which fills ErrorDescription when
                ' VerifyLogin reports Error.
                MessageBox.Show(m_ConversionBusiness.ErrorDescription, _
                                "Conversion Log In", MessageBoxButtons.OK, _
                                MessageBoxIcon.Error)

                m_State = AppState.APPLICATION_SHUTDOWN
                bClose = True

            Case LoginResult.TooManyAttempts
                MessageBox.Show("Too many incorrect log in attempts, Conversion is now closing.", _
                                "Conversion Log In", MessageBoxButtons.OK, _
                                MessageBoxIcon.Error)

                Me.DialogResult = System.Windows.Forms.DialogResult.Abort

                m_State = AppState.APPLICATION_SHUTDOWN
                bClose = True

            ' Unlike the other closing cases, this one sets LOCKDOWN rather than
            ' APPLICATION_SHUTDOWN.
            Case LoginResult.NotEnoughLicences
                m_State = AppState.LOCKDOWN
                MessageBox.Show("You do not have enough Earnie licences to continue with the conversion process", _
                                "Conversion Log In", MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning)

                Me.DialogResult = System.Windows.Forms.DialogResult.Abort

                bClose = True

            ' Any other result changes the state but keeps the form open.
            Case Else
                'Fail the Password
                m_State = AppState.LOCKDOWN

        End Select

        If bClose = True Then CleanUp()

    End Sub

#End Region 'Form Event Handlers


    Private Sub Login_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The state runs PRE_CONTROL_LOAD then POST_CONTROL_LOAD while the business object is
        ' built and the counter reset.
        m_State = AppState.PRE_CONTROL_LOAD

        'Initialise
        m_ConversionBusiness = New UISupport

        Attempts = 0

        'Enable main form
        m_State = AppState.POST_CONTROL_LOAD

        ' The form is painted and pending messages are pumped before Loaded is raised, so it is
        ' drawn before Main makes it visible and hides the splash.
        Me.Refresh()
        Application.DoEvents()

        RaiseEvent Loaded(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' The form is also TopMost; on each activation it takes focus and comes in front of the
    ''' splash.
    ''' </summary>
    Private Sub Login_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.Focus()
        Me.BringToFront()
    End Sub
End Class
