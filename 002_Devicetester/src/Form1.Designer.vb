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
        Me.lblip = New System.Windows.Forms.Label
        Me.txtip = New System.Windows.Forms.TextBox
        Me.lblcommunity = New System.Windows.Forms.Label
        Me.txtcommunity = New System.Windows.Forms.TextBox
        Me.lbllogin = New System.Windows.Forms.Label
        Me.txtlogin = New System.Windows.Forms.TextBox
        Me.lblpassword = New System.Windows.Forms.Label
        Me.txtpassword = New System.Windows.Forms.TextBox
        Me.btnscan = New System.Windows.Forms.Button
        Me.mybox = New System.Windows.Forms.RichTextBox
        Me.lblstatus = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblip
        '
        Me.lblip.AutoSize = True
        Me.lblip.Location = New System.Drawing.Point(4, 12)
        Me.lblip.Name = "lblip"
        Me.lblip.Size = New System.Drawing.Size(61, 13)
        Me.lblip.TabIndex = 10
        Me.lblip.Text = "IP address:"
        '
        'txtip
        '
        Me.txtip.Location = New System.Drawing.Point(100, 9)
        Me.txtip.Name = "txtip"
        Me.txtip.Size = New System.Drawing.Size(392, 21)
        Me.txtip.TabIndex = 0
        '
        'lblcommunity
        '
        Me.lblcommunity.AutoSize = True
        Me.lblcommunity.Location = New System.Drawing.Point(4, 39)
        Me.lblcommunity.Name = "lblcommunity"
        Me.lblcommunity.Size = New System.Drawing.Size(89, 13)
        Me.lblcommunity.TabIndex = 11
        Me.lblcommunity.Text = "SNMP community:"
        '
        'txtcommunity
        '
        Me.txtcommunity.Location = New System.Drawing.Point(100, 36)
        Me.txtcommunity.Name = "txtcommunity"
        Me.txtcommunity.Size = New System.Drawing.Size(392, 21)
        Me.txtcommunity.TabIndex = 1
        Me.txtcommunity.Text = "public"
        '
        'lbllogin
        '
        Me.lbllogin.AutoSize = True
        Me.lbllogin.Location = New System.Drawing.Point(4, 66)
        Me.lbllogin.Name = "lbllogin"
        Me.lbllogin.Size = New System.Drawing.Size(57, 13)
        Me.lbllogin.TabIndex = 12
        Me.lbllogin.Text = "SSH login:"
        '
        'txtlogin
        '
        Me.txtlogin.Location = New System.Drawing.Point(100, 63)
        Me.txtlogin.Name = "txtlogin"
        Me.txtlogin.Size = New System.Drawing.Size(392, 21)
        Me.txtlogin.TabIndex = 2
        '
        'lblpassword
        '
        Me.lblpassword.AutoSize = True
        Me.lblpassword.Location = New System.Drawing.Point(4, 93)
        Me.lblpassword.Name = "lblpassword"
        Me.lblpassword.Size = New System.Drawing.Size(77, 13)
        Me.lblpassword.TabIndex = 13
        Me.lblpassword.Text = "SSH password:"
        '
        'txtpassword
        '
        Me.txtpassword.Location = New System.Drawing.Point(100, 90)
        Me.txtpassword.Name = "txtpassword"
        Me.txtpassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtpassword.Size = New System.Drawing.Size(392, 21)
        Me.txtpassword.TabIndex = 3
        '
        'btnscan
        '
        Me.btnscan.Location = New System.Drawing.Point(396, 117)
        Me.btnscan.Name = "btnscan"
        Me.btnscan.Size = New System.Drawing.Size(96, 22)
        Me.btnscan.TabIndex = 4
        Me.btnscan.Text = "Scan"
        Me.btnscan.UseVisualStyleBackColor = True
        '
        'mybox
        '
        Me.mybox.Location = New System.Drawing.Point(7, 145)
        Me.mybox.Name = "mybox"
        Me.mybox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.mybox.Size = New System.Drawing.Size(485, 300)
        Me.mybox.TabIndex = 5
        Me.mybox.TabStop = False
        Me.mybox.Text = ""
        '
        'lblstatus
        '
        Me.lblstatus.AutoSize = True
        Me.lblstatus.Location = New System.Drawing.Point(4, 450)
        Me.lblstatus.Name = "lblstatus"
        Me.lblstatus.Size = New System.Drawing.Size(38, 13)
        Me.lblstatus.TabIndex = 14
        Me.lblstatus.Text = "Ready"
        '
        'Form1
        '
        Me.AcceptButton = Me.btnscan
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 470)
        Me.Controls.Add(Me.lblstatus)
        Me.Controls.Add(Me.mybox)
        Me.Controls.Add(Me.btnscan)
        Me.Controls.Add(Me.txtpassword)
        Me.Controls.Add(Me.lblpassword)
        Me.Controls.Add(Me.txtlogin)
        Me.Controls.Add(Me.lbllogin)
        Me.Controls.Add(Me.txtcommunity)
        Me.Controls.Add(Me.lblcommunity)
        Me.Controls.Add(Me.txtip)
        Me.Controls.Add(Me.lblip)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Device tester"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblip As System.Windows.Forms.Label
    Friend WithEvents txtip As System.Windows.Forms.TextBox
    Friend WithEvents lblcommunity As System.Windows.Forms.Label
    Friend WithEvents txtcommunity As System.Windows.Forms.TextBox
    Friend WithEvents lbllogin As System.Windows.Forms.Label
    Friend WithEvents txtlogin As System.Windows.Forms.TextBox
    Friend WithEvents lblpassword As System.Windows.Forms.Label
    Friend WithEvents txtpassword As System.Windows.Forms.TextBox
    Friend WithEvents btnscan As System.Windows.Forms.Button
    Friend WithEvents mybox As System.Windows.Forms.RichTextBox
    Friend WithEvents lblstatus As System.Windows.Forms.Label

End Class
