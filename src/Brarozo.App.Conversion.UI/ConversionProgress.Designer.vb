Partial Class ConversionProgress
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ConversionProgress))
        Me.ProgressIndicator = New System.Windows.Forms.ProgressBar
        Me.CompanyInfo = New System.Windows.Forms.Label
        Me.CancelConversion = New System.Windows.Forms.Button
        Me.StageStatus = New System.Windows.Forms.Label
        Me.ConversionStage = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ProgressIndicator
        '
        Me.ProgressIndicator.Location = New System.Drawing.Point(16, 80)
        Me.ProgressIndicator.Name = "ProgressIndicator"
        Me.ProgressIndicator.Size = New System.Drawing.Size(600, 32)
        Me.ProgressIndicator.TabIndex = 0
        '
        'CompanyInfo
        '
        Me.CompanyInfo.Location = New System.Drawing.Point(16, 8)
        Me.CompanyInfo.Name = "CompanyInfo"
        Me.CompanyInfo.Size = New System.Drawing.Size(512, 16)
        Me.CompanyInfo.TabIndex = 1
        Me.CompanyInfo.Text = "PAYE-Master Company: "
        '
        'CancelConversion
        '
        Me.CancelConversion.Location = New System.Drawing.Point(544, 8)
        Me.CancelConversion.Name = "CancelConversion"
        Me.CancelConversion.TabIndex = 4
        Me.CancelConversion.Text = "&Cancel"
        Me.CancelConversion.Visible = False
        '
        'StageStatus
        '
        Me.StageStatus.Location = New System.Drawing.Point(16, 32)
        Me.StageStatus.Name = "StageStatus"
        Me.StageStatus.Size = New System.Drawing.Size(248, 16)
        Me.StageStatus.TabIndex = 5
        Me.StageStatus.Text = "Stage Completion Status: "
        '
        'ConversionStage
        '
        Me.ConversionStage.Location = New System.Drawing.Point(16, 56)
        Me.ConversionStage.Name = "ConversionStage"
        Me.ConversionStage.Size = New System.Drawing.Size(600, 16)
        Me.ConversionStage.TabIndex = 6
        Me.ConversionStage.Text = "Conversion Stage: "
        '
        'ConversionProgress
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(632, 119)
        Me.ControlBox = False
        Me.Controls.Add(Me.ConversionStage)
        Me.Controls.Add(Me.StageStatus)
        Me.Controls.Add(Me.CancelConversion)
        Me.Controls.Add(Me.CompanyInfo)
        Me.Controls.Add(Me.ProgressIndicator)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConversionProgress"
        Me.Text = "Conversion Progress"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ProgressIndicator As System.Windows.Forms.ProgressBar
    Friend WithEvents CompanyInfo As System.Windows.Forms.Label
    Friend WithEvents CancelConversion As System.Windows.Forms.Button
    Friend WithEvents StageStatus As System.Windows.Forms.Label
    Friend WithEvents ConversionStage As System.Windows.Forms.Label

End Class
