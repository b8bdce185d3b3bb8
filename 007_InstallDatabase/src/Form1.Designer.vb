Partial Class Form1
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
    Friend WithEvents btInstall As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtPass As System.Windows.Forms.TextBox
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents rbSqlAuth As System.Windows.Forms.RadioButton
    Friend WithEvents rbWinAuth As System.Windows.Forms.RadioButton
    Friend WithEvents cbSqlServer As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LbMsg As System.Windows.Forms.Label
    Friend WithEvents btDone As System.Windows.Forms.Button
    Friend WithEvents PB1 As System.Windows.Forms.ProgressBar
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.btInstall = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TxtPass = New System.Windows.Forms.TextBox
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.rbSqlAuth = New System.Windows.Forms.RadioButton
        Me.rbWinAuth = New System.Windows.Forms.RadioButton
        Me.cbSqlServer = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.LbMsg = New System.Windows.Forms.Label
        Me.btDone = New System.Windows.Forms.Button
        Me.PB1 = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'btInstall
        '
        Me.btInstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btInstall.Location = New System.Drawing.Point(232, 320)
        Me.btInstall.Name = "btInstall"
        Me.btInstall.Size = New System.Drawing.Size(64, 24)
        Me.btInstall.TabIndex = 22
        Me.btInstall.Text = "install"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(40, 88)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(136, 23)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "connecting use"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(32, 24)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox1.TabIndex = 20
        Me.PictureBox1.TabStop = False
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(72, 216)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 23)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "password"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(72, 184)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 23)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "login name"
        '
        'TxtPass
        '
        Me.TxtPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtPass.Location = New System.Drawing.Point(152, 216)
        Me.TxtPass.Name = "TxtPass"
        Me.TxtPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPass.Size = New System.Drawing.Size(184, 23)
        Me.TxtPass.TabIndex = 17
        Me.TxtPass.Text = ""
        '
        'txtUser
        '
        Me.txtUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUser.Location = New System.Drawing.Point(152, 184)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(184, 23)
        Me.txtUser.TabIndex = 16
        Me.txtUser.Text = "sa"
        '
        'rbSqlAuth
        '
        Me.rbSqlAuth.Checked = True
        Me.rbSqlAuth.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbSqlAuth.Location = New System.Drawing.Point(72, 152)
        Me.rbSqlAuth.Name = "rbSqlAuth"
        Me.rbSqlAuth.Size = New System.Drawing.Size(208, 24)
        Me.rbSqlAuth.TabIndex = 15
        Me.rbSqlAuth.TabStop = True
        Me.rbSqlAuth.Text = "Sql Server authentication"
        '
        'rbWinAuth
        '
        Me.rbWinAuth.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbWinAuth.Location = New System.Drawing.Point(72, 120)
        Me.rbWinAuth.Name = "rbWinAuth"
        Me.rbWinAuth.Size = New System.Drawing.Size(176, 24)
        Me.rbWinAuth.TabIndex = 14
        Me.rbWinAuth.Text = "Windows authentication"
        '
        'cbSqlServer
        '
        Me.cbSqlServer.AllowDrop = True
        Me.cbSqlServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSqlServer.Location = New System.Drawing.Point(192, 32)
        Me.cbSqlServer.Name = "cbSqlServer"
        Me.cbSqlServer.Size = New System.Drawing.Size(152, 24)
        Me.cbSqlServer.TabIndex = 13
        Me.cbSqlServer.Text = "sql server"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(80, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Sql Server"
        '
        'LbMsg
        '
        Me.LbMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LbMsg.ForeColor = System.Drawing.Color.Black
        Me.LbMsg.Location = New System.Drawing.Point(16, 256)
        Me.LbMsg.Name = "LbMsg"
        Me.LbMsg.Size = New System.Drawing.Size(400, 24)
        Me.LbMsg.TabIndex = 23
        '
        'btDone
        '
        Me.btDone.Location = New System.Drawing.Point(320, 320)
        Me.btDone.Name = "btDone"
        Me.btDone.Size = New System.Drawing.Size(56, 24)
        Me.btDone.TabIndex = 24
        Me.btDone.Text = "done"
        '
        'PB1
        '
        Me.PB1.Location = New System.Drawing.Point(24, 288)
        Me.PB1.Maximum = 80
        Me.PB1.Name = "PB1"
        Me.PB1.Size = New System.Drawing.Size(376, 16)
        Me.PB1.Step = 1
        Me.PB1.TabIndex = 25
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(432, 358)
        Me.Controls.Add(Me.PB1)
        Me.Controls.Add(Me.btDone)
        Me.Controls.Add(Me.LbMsg)
        Me.Controls.Add(Me.btInstall)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxtPass)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.rbSqlAuth)
        Me.Controls.Add(Me.rbWinAuth)
        Me.Controls.Add(Me.cbSqlServer)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "install SQL database"
        Me.ResumeLayout(False)

    End Sub

End Class
