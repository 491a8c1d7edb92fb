Partial Class Login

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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ProceedLogin As System.Windows.Forms.Button
    Friend WithEvents CancelLogin As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Login))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ProceedLogin = New System.Windows.Forms.Button()
        Me.CancelLogin = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(176, 56)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(240, 40)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Please enter the Earnie Admin Password to continue :-"
        '
        'ProceedLogin
        '
        Me.ProceedLogin.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ProceedLogin.Location = New System.Drawing.Point(240, 144)
        Me.ProceedLogin.Name = "ProceedLogin"
        Me.ProceedLogin.Size = New System.Drawing.Size(75, 23)
        Me.ProceedLogin.TabIndex = 1
        Me.ProceedLogin.Text = "&Login"
        Me.ProceedLogin.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'CancelLogin
        '
        Me.CancelLogin.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelLogin.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CancelLogin.Location = New System.Drawing.Point(328, 144)
        Me.CancelLogin.Name = "CancelLogin"
        Me.CancelLogin.Size = New System.Drawing.Size(75, 23)
        Me.CancelLogin.TabIndex = 2
        Me.CancelLogin.Text = "&Cancel"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(176, 104)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.TextBox1.Size = New System.Drawing.Size(224, 20)
        Me.TextBox1.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(176, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(232, 40)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Welcome to the PAYE-Master to Earnie conversion program."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(160, 152)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'Login
        '
        Me.AcceptButton = Me.ProceedLogin
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.CancelLogin
        Me.ClientSize = New System.Drawing.Size(418, 175)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.CancelLogin)
        Me.Controls.Add(Me.ProceedLogin)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Login"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Conversion Log In"
        Me.TopMost = True
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
