Partial Class CompanySelection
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
    Friend WithEvents CompanySelectionGrid As ConversionDataGrid
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ProceedConvert As System.Windows.Forms.Button
    Friend WithEvents CancelConversion As System.Windows.Forms.Button
    Friend WithEvents btnSelectAll As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CompanySelection))
        Me.ProceedConvert = New System.Windows.Forms.Button()
        Me.CancelConversion = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnSelectAll = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CompanySelectionGrid = New Brarozo.App.Conversion.UI.ConversionDataGrid()
        CType(Me.CompanySelectionGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ProceedConvert
        '
        Me.ProceedConvert.Enabled = False
        Me.ProceedConvert.Location = New System.Drawing.Point(940, 344)
        Me.ProceedConvert.Name = "ProceedConvert"
        Me.ProceedConvert.Size = New System.Drawing.Size(75, 23)
        Me.ProceedConvert.TabIndex = 1
        Me.ProceedConvert.Text = "&Convert"
        '
        'CancelConversion
        '
        Me.CancelConversion.Location = New System.Drawing.Point(1028, 344)
        Me.CancelConversion.Name = "CancelConversion"
        Me.CancelConversion.Size = New System.Drawing.Size(75, 23)
        Me.CancelConversion.TabIndex = 2
        Me.CancelConversion.Text = "&Cancel"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(536, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Select the companies you wish to convert from the list below. Only finalised comp" &
"anies can be converted."
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 349)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(168, 16)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Available Licensed Companies  :"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(176, 349)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 24)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "0000"
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Location = New System.Drawing.Point(852, 344)
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectAll.TabIndex = 6
        Me.btnSelectAll.Text = "Select &All"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(808, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(168, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Version"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CompanySelectionGrid
        '
        Me.CompanySelectionGrid.CaptionVisible = False
        Me.CompanySelectionGrid.DataMember = ""
        Me.CompanySelectionGrid.HeaderFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CompanySelectionGrid.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.CompanySelectionGrid.Location = New System.Drawing.Point(8, 48)
        Me.CompanySelectionGrid.Name = "CompanySelectionGrid"
        Me.CompanySelectionGrid.RowHeadersVisible = False
        Me.CompanySelectionGrid.Size = New System.Drawing.Size(1095, 279)
        Me.CompanySelectionGrid.TabIndex = 0
        '
        'CompanySelection
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1112, 383)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnSelectAll)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.CancelConversion)
        Me.Controls.Add(Me.ProceedConvert)
        Me.Controls.Add(Me.CompanySelectionGrid)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "CompanySelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PAYE-Master to Earnie Conversion"
        CType(Me.CompanySelectionGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
