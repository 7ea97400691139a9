<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Computer = New System.Windows.Forms.TextBox
        Me.btntest = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.mybox = New System.Windows.Forms.RichTextBox
        Me.txtuser = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblusername = New System.Windows.Forms.Label
        Me.lblpassword = New System.Windows.Forms.Label
        Me.alternate = New System.Windows.Forms.CheckBox
        Me.password1 = New System.Windows.Forms.TextBox
        Me.username = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.password2 = New System.Windows.Forms.TextBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Computer
        '
        Me.Computer.AcceptsReturn = True
        Me.Computer.Location = New System.Drawing.Point(65, 78)
        Me.Computer.Name = "Computer"
        Me.Computer.Size = New System.Drawing.Size(327, 21)
        Me.Computer.TabIndex = 0
        Me.Computer.Text = "Localhost"
        '
        'btntest
        '
        Me.btntest.Location = New System.Drawing.Point(296, 103)
        Me.btntest.Name = "btntest"
        Me.btntest.Size = New System.Drawing.Size(96, 22)
        Me.btntest.TabIndex = 1
        Me.btntest.Text = "Test connection"
        Me.btntest.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(65, 62)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(219, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Use the FQDN name: computer.domain.local"
        '
        'mybox
        '
        Me.mybox.Location = New System.Drawing.Point(7, 211)
        Me.mybox.Name = "mybox"
        Me.mybox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.mybox.Size = New System.Drawing.Size(385, 217)
        Me.mybox.TabIndex = 3
        Me.mybox.TabStop = False
        Me.mybox.Text = ""
        '
        'txtuser
        '
        Me.txtuser.AutoSize = True
        Me.txtuser.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtuser.Location = New System.Drawing.Point(4, 448)
        Me.txtuser.Name = "txtuser"
        Me.txtuser.Size = New System.Drawing.Size(75, 13)
        Me.txtuser.TabIndex = 5
        Me.txtuser.Text = "Current user: "
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(400, 59)
        Me.Panel1.TabIndex = 6
        '
        'lblusername
        '
        Me.lblusername.AutoSize = True
        Me.lblusername.Location = New System.Drawing.Point(4, 134)
        Me.lblusername.Name = "lblusername"
        Me.lblusername.Size = New System.Drawing.Size(59, 13)
        Me.lblusername.TabIndex = 7
        Me.lblusername.Text = "Username:"
        '
        'lblpassword
        '
        Me.lblpassword.AutoSize = True
        Me.lblpassword.Location = New System.Drawing.Point(4, 160)
        Me.lblpassword.Name = "lblpassword"
        Me.lblpassword.Size = New System.Drawing.Size(57, 13)
        Me.lblpassword.TabIndex = 8
        Me.lblpassword.Text = "Password:"
        '
        'alternate
        '
        Me.alternate.AutoSize = True
        Me.alternate.Location = New System.Drawing.Point(68, 106)
        Me.alternate.Name = "alternate"
        Me.alternate.Size = New System.Drawing.Size(126, 17)
        Me.alternate.TabIndex = 9
        Me.alternate.TabStop = False
        Me.alternate.Text = "Alternate credentials"
        Me.alternate.UseVisualStyleBackColor = True
        '
        'password1
        '
        Me.password1.AcceptsReturn = True
        Me.password1.Location = New System.Drawing.Point(65, 157)
        Me.password1.Name = "password1"
        Me.password1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password1.Size = New System.Drawing.Size(327, 21)
        Me.password1.TabIndex = 11
        '
        'username
        '
        Me.username.AcceptsReturn = True
        Me.username.Location = New System.Drawing.Point(65, 131)
        Me.username.Name = "username"
        Me.username.Size = New System.Drawing.Size(327, 21)
        Me.username.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(4, 81)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Computer:"
        '
        'password2
        '
        Me.password2.AcceptsReturn = True
        Me.password2.Location = New System.Drawing.Point(65, 184)
        Me.password2.Name = "password2"
        Me.password2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password2.Size = New System.Drawing.Size(327, 21)
        Me.password2.TabIndex = 12
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = Global.testconnection.My.Resources.Resources.bannerachter
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox1.Image = Global.testconnection.My.Resources.Resources.banner
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(405, 59)
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel1.Location = New System.Drawing.Point(4, 431)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(339, 13)
        Me.LinkLabel1.TabIndex = 13
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Please visit our knowledgebase to solve WMI based errors."
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 470)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Computer)
        Me.Controls.Add(Me.password2)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.username)
        Me.Controls.Add(Me.password1)
        Me.Controls.Add(Me.alternate)
        Me.Controls.Add(Me.lblpassword)
        Me.Controls.Add(Me.lblusername)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtuser)
        Me.Controls.Add(Me.mybox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btntest)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ralvorix connection test"
        Me.Panel1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Computer As System.Windows.Forms.TextBox
    Friend WithEvents btntest As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mybox As System.Windows.Forms.RichTextBox
    Friend WithEvents txtuser As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblusername As System.Windows.Forms.Label
    Friend WithEvents lblpassword As System.Windows.Forms.Label
    Friend WithEvents alternate As System.Windows.Forms.CheckBox
    Friend WithEvents password1 As System.Windows.Forms.TextBox
    Friend WithEvents username As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents password2 As System.Windows.Forms.TextBox
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel

End Class
