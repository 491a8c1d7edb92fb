''' <summary>
''' Follows a running conversion: on load it creates the business process, subscribes to its
''' events and sizes the progress bar, then raises Loaded so the caller can start Convert. Each
''' stage event moves the bar one step and updates the company, result and stage labels,
''' CompaniesSelected rescales the bar, and ProcessComplete fills it. State records progress: 1
''' while initialising, 2 once the window is shown, 3 after Convert returns.
''' </summary>
Public Class ConversionProgress

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Private Members "
    Private m_ConversionBusinessProcess As Business.Processing
    Private m_Stages As Hashtable
    Private m_Completed As Boolean = False
    Private m_State As Integer = ConversionState.Null

    Public Event Loaded(ByVal sender As Object, ByVal e As EventArgs)

    Public Property State() As Integer
        Get
            Return m_State
        End Get
        Set(ByVal Value As Integer)
            m_State = Value
        End Set
    End Property

#End Region

#Region " Private procedures "
    ''' <summary>
    ''' Releases the business process only once; the Nothing check means a repeat call just
    ''' closes and disposes again.
    ''' </summary>
    Private Overloads Sub CleanUp()
        If Not m_ConversionBusinessProcess Is Nothing Then
            m_ConversionBusinessProcess.Dispose()
            m_ConversionBusinessProcess.CleanUp()
            m_ConversionBusinessProcess = Nothing
        End If
        Me.Close()
        Dispose(True)
    End Sub

    Private Sub Initialise()
        m_ConversionBusinessProcess = New Business.Processing()
        ' CompletedStage and TypeStageComplete both go to CompletedStageUI, so each of them
        ' advances the bar by one step.
        AddHandler m_ConversionBusinessProcess.ProcessStarted, AddressOf ProcessStartedUI
        AddHandler m_ConversionBusinessProcess.CompletedStage, AddressOf CompletedStageUI
        AddHandler m_ConversionBusinessProcess.ProcessComplete, AddressOf ProcessCompleteUI
        AddHandler m_ConversionBusinessProcess.CompaniesSelected, AddressOf CompaniesSelectedUI
        AddHandler m_ConversionBusinessProcess.TypeStageComplete, AddressOf CompletedStageUI
        m_Stages = m_ConversionBusinessProcess.ConversionInitialise()
        ' This is a provisional maximum of one step per stage, set before the company count is
        ' known.
        ProgressIndicator.Maximum = m_Stages.Count()
    End Sub
#End Region

#Region " Public procedures "

    ''' <summary>
    ''' Load must have run first, since this uses the process created in Initialise; the
    ''' returned table replaces m_Stages.
    ''' </summary>
    Public Sub Convert()
        m_Stages = m_ConversionBusinessProcess.Convert()
        m_State = ConversionState.Started
    End Sub

#End Region

#Region " Window event "

    Private Sub ConversionProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_State = ConversionState.Initialised
        Initialise()
        Me.Focus()
        Me.BringToFront()
        Me.CenterToScreen()
        m_State = ConversionState.Loaded
        Me.Refresh()
        ' DoEvents lets the centred, refreshed window paint before any Loaded handler runs.
        Application.DoEvents()

        RaiseEvent Loaded(Me, New EventArgs)
    End Sub

#End Region

#Region " UI Handlers "

    Private Sub ProcessStartedUI(ByVal sender As Object, ByVal e As Business.ConversionEventArgs)
        Me.ProgressIndicator.Visible = True
        ' The bar starts at 1, not 0.
        Me.ProgressIndicator.Minimum = 1
        Me.ProgressIndicator.Value = 1
        Me.ProgressIndicator.Refresh()
    End Sub

    Private Sub CompletedStageUI(ByVal sender As Object, ByVal e As Business.ConversionEventArgs)
        ProgressIndicator.PerformStep()
        CompanyInfo.Text = "PAYE-Master Company: " + e.CompanyName
        If e.ConversionResult Then
            StageStatus.Text = "Stage Completion Status: Success"
        Else
            StageStatus.Text = "Stage Completion Status: Failed"
        End If
        ConversionStage.Text = "Conversion Stage: " + e.StageDescription
        ' DoEvents pumps pending messages so the new label text and bar position are painted
        ' before the handler returns.
        Application.DoEvents()
        ProgressIndicator.Refresh()
        Application.DoEvents()
    End Sub

    Private Sub CompaniesSelectedUI(ByVal sender As Object, ByVal e As Business.ConversionEventArgs)
        ' sender carries the company count; for example, 5 stages and 3 companies give a
        ' maximum of 15 steps.
        ProgressIndicator.Maximum = m_Stages.Count() * CInt(sender)
        ProgressIndicator.Step = 1
    End Sub

    Private Sub ProcessCompleteUI(ByVal sender As Object, ByVal e As Business.ConversionEventArgs)
        ' Steps the bar up to its Maximum; PerformStep does not pass Maximum, so extra
        ' iterations leave the bar full.
        For i As Integer = ProgressIndicator.Step To ProgressIndicator.Maximum
            ProgressIndicator.Refresh()
            Application.DoEvents()
            ProgressIndicator.PerformStep()
        Next
        CancelConversion.Text = "&OK"
        m_Completed = True
    End Sub

#End Region

End Class
