Public Class Form1

    Public Delegate Sub UpdateBoxDelegate(ByVal line As String, ByVal clearfirst As Boolean)
    Public Delegate Sub UpdateStatusDelegate(ByVal status As String)

    ' mdldevice reports each finding through these, on the default instance of this form.
    Public _DelUpdateBox As UpdateBoxDelegate = AddressOf UpdateBox
    Public _DelUpdateStatus As UpdateStatusDelegate = AddressOf UpdateStatus

    ''' <summary>
    ''' Adds a line to the output box; clearfirst empties the box before.
    ''' </summary>
    Private Sub UpdateBox(ByVal line As String, ByVal clearfirst As Boolean)
        If clearfirst Then
            mybox.Clear()
        End If
        mybox.AppendText(line & vbNewLine)
    End Sub

    Private Sub UpdateStatus(ByVal status As String)
        lblstatus.Text = status
        lblstatus.Refresh()
    End Sub

    Private Sub btnscan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnscan.Click
        Me.Cursor = Cursors.WaitCursor
        txtip.Enabled = False
        txtcommunity.Enabled = False
        txtlogin.Enabled = False
        txtpassword.Enabled = False
        btnscan.Enabled = False
        _DelUpdateBox.Invoke("Scan of " & txtip.Text, True)
        Application.DoEvents()

        Try
            ScanOnIP(txtip.Text, txtcommunity.Text, txtlogin.Text, txtpassword.Text)
        Catch ex As FormatException
            ' ScanOnIP parses the address before any probe and lets this through.
            _DelUpdateBox.Invoke(ex.Message, False)
        End Try

        _DelUpdateStatus.Invoke("Ready")
        txtip.Enabled = True
        txtcommunity.Enabled = True
        txtlogin.Enabled = True
        txtpassword.Enabled = True
        btnscan.Enabled = True
        Me.Cursor = Cursors.Default

        txtip.Focus()
    End Sub

End Class
