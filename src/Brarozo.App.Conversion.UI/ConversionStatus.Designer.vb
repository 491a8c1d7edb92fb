Partial Class ConversionStatus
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
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ConversionStatus))
        Me.ConversionStatusGrid = New ConversionDataGrid
        Me.Proceed = New System.Windows.Forms.Button
        CType(Me.ConversionStatusGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ConversionStatusGrid
        '
        Me.ConversionStatusGrid.CaptionVisible = False
        Me.ConversionStatusGrid.DataMember = ""
        Me.ConversionStatusGrid.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.ConversionStatusGrid.Location = New System.Drawing.Point(16, 16)
        Me.ConversionStatusGrid.Name = "ConversionStatusGrid"
        Me.ConversionStatusGrid.RowHeadersVisible = False
        Me.ConversionStatusGrid.Size = New System.Drawing.Size(710, 416)
        Me.ConversionStatusGrid.TabIndex = 0
        '
        'Proceed
        '
        Me.Proceed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Proceed.Location = New System.Drawing.Point(651, 448)
        Me.Proceed.Name = "Proceed"
        Me.Proceed.TabIndex = 2
        Me.Proceed.Text = "&OK"
        '
        'ConversionStatus
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(741, 488)
        Me.Controls.Add(Me.Proceed)
        Me.Controls.Add(Me.ConversionStatusGrid)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ConversionStatus"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Conversion Status"
        CType(Me.ConversionStatusGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ConversionStatusGrid As ConversionDataGrid
    Friend WithEvents Proceed As System.Windows.Forms.Button

End Class
