' Runs a three-step connectivity check against a named computer and writes each result into the
' mybox text box: DNS lookup, a WMI query in root\cimv2, then a registry read through StdRegProv
' in root\default. A click or Enter in the computer box goes through btntest_Click into
' scancomputer. The usealternate field, kept in step with the alternate checkbox, decides whether
' the typed username and password go into the connection options. On load the target comes from
' the first command-line word, or else the local machine name.
Imports System.Management
Imports System.Net
Public Class Form1

    Public usealternate As Boolean = False


	Private Sub btntest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btntest.Click

        ' With alternate credentials, the username must be non-empty and both password boxes must
        ' match and be non-empty before any test runs. Without them, the connection uses the
        ' identity shown in txtuser.
        If alternate.Checked Then
            If password1.Text = password2.Text And password1.Text <> "" And username.Text <> "" Then
                scancomputer()
            Else
                MsgBox("Please check your username/password", MsgBoxStyle.Exclamation)
            End If
        Else
            scancomputer()
        End If
	End Sub

	''' <summary>
	''' Enter in the computer box runs the same path as the button, including the credential check.
	''' </summary>
	Private Sub Computer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Computer.KeyDown
		If e.KeyValue = Keys.Enter Then
			'if we hit enter inside the textbox
			btntest_Click(sender, e)
		End If
	End Sub

	Private Sub scancomputer()
		' Make a ManagementScope object.
		Dim scope As ManagementScope = Nothing
		Dim objCPU As ManagementObject = Nothing
		Dim objReg As ManagementObject = Nothing
		Dim objClass As ManagementClass = Nothing
		Dim objInParam As ManagementBaseObject = Nothing
		Dim objOutParam As ManagementBaseObject = Nothing
		' Make a ConnectionOptions object.
		Dim options As ConnectionOptions = New ConnectionOptions()
		Dim objSearcher As ManagementObjectSearcher = Nothing
		' An empty computer name does nothing at all: no message, no controls disabled.
		If Computer.Text <> "" Then
			' The input controls stay disabled until the end so a second run cannot start
			' mid-scan. Each test sits in its own Try, so a failure is written to mybox and the
			' next test still runs, and the re-enable at the end is reached.
			Me.Cursor = Cursors.WaitCursor
			Computer.Enabled = False
			btntest.Enabled = False
			mybox.Clear()
            ' All work runs on the UI thread, so DoEvents lets mybox repaint between the blocking
            ' network calls.
            Application.DoEvents()

			mybox.Text &= "DNS test" & vbNewLine
			mybox.Text &= "-----------------------------------------------" & vbNewLine
			Try
				Dim strHostname As String
				Dim dnsips As IPAddress()

                strHostname = ""
                ' Only the first resolved address is shown. An unresolvable name throws and lands
                ' in the Catch, which prints the exception text instead.
                dnsips = Dns.GetHostAddresses(Computer.Text)
                If dnsips.Length > 0 Then
                    strHostname = dnsips(0).ToString()
                End If
                If strHostname <> "" Then
                    mybox.Text &= "Is this the correct remote IP: " & strHostname & vbNewLine
                    mybox.Text &= "If not, please check for DNS problems" & vbNewLine
                Else
                    mybox.Text &= "ERROR: cannot resolve name" & vbNewLine

                End If

            Catch ex As Exception
                mybox.Text &= ex.Message & vbNewLine
            End Try

            mybox.Text &= vbCrLf

            Application.DoEvents()
            Try

                ' One options object serves all three scopes. Each connect or query waits up to
                ' five seconds before failing.
                options.Timeout = New System.TimeSpan(0, 0, 5)

                If usealternate Then
                    options.Password = password1.Text
                    options.Username = username.Text
                End If

			    ' Connect throws on an unreachable host or denied access, which the Catch reports
			    ' as FAILED.
			    scope = New ManagementScope("\\" & Computer.Text & "\root\cimv2", options)
                scope.Connect()


                ' Test the connection and scope by using a small
                '  WMI query.
                objSearcher = New _
                    ManagementObjectSearcher(
                    "select name from Win32_ComputerSystem")
                ' Try to speed up the enumeration.
                objSearcher.Options.ReturnImmediately = True
                ' These options make the results forward-only and streamed, so they are read in a
                ' single For Each pass.
                objSearcher.Options.Rewindable = False
                ' Assign the scope to the searcher and perform
                '  the search.
                objSearcher.Scope = scope
                Dim strComputer As String
                If Not IsNothing(objSearcher.Get) Then

                        For Each objCPU In objSearcher.Get
                            ' Reads the name property of each Win32_ComputerSystem row returned,
                            ' so the user can compare it with the name they typed.
                            strComputer = objCPU("name")
                            mybox.Text &= "Is this the correct computer name: " & strComputer & vbNewLine
                            mybox.Text &= "If not, please check for DNS problems" & vbNewLine
                        Next
                End If


            Catch ex As Exception
                mybox.Text &= "\\root\cimv2 Remote WMI access test FAILED" & vbNewLine
                mybox.Text &= ex.Message & vbNewLine
            End Try

            mybox.Text &= vbNewLine
            Application.DoEvents()
            mybox.Text &= "Remote WMI test" & vbNewLine
            mybox.Text &= "-----------------------------------------------" & vbNewLine
			Try

                options.Timeout = New System.TimeSpan(0, 0, 5)

                If usealternate Then
                    options.Password = password1.Text
                    options.Username = username.Text
                End If


				' This second connection is separate from the first, so the operating-system query
				' is tested on its own even if the name query failed.
				scope = New ManagementScope("\\" & Computer.Text & "\root\cimv2", options)
			scope.Connect()

				Dim strComputer As String

				objSearcher = New ManagementObjectSearcher("select * from Win32_OperatingSystem")
				' Try to speed up the enumeration.
				objSearcher.Options.ReturnImmediately = True
				objSearcher.Options.Rewindable = False
				' Assign the scope to the searcher and perform
				'  the search.
				objSearcher.Scope = scope
                If Not IsNothing(objSearcher.Get) Then

                    For Each objCPU In objSearcher.Get
                        ' If CSDversion is Nothing, the & operator treats it as an empty string,
                        ' leaving only a trailing space after the caption.
                        strComputer = objCPU("caption") & " " & objCPU("CSDversion")
                        mybox.Text &= "Found: " & strComputer & vbNewLine
                    Next
                End If
                mybox.Text &= "\\root\cimv2 Remote WMI access test OK" & vbNewLine
            Catch ex As Exception
                mybox.Text &= "\\root\cimv2 Remote WMI access test FAILED" & vbNewLine
                mybox.Text &= ex.Message & vbNewLine
            End Try
            'test registry access

            mybox.Text &= vbNewLine

			mybox.Text &= "Remote Registry test using WMI" & vbNewLine
            mybox.Text &= "-----------------------------------------------" & vbNewLine
            Application.DoEvents()
            Me.Cursor = Cursors.WaitCursor
            Try


                options.Timeout = New System.TimeSpan(0, 0, 5)

                If usealternate Then
                    options.Password = password1.Text
                    options.Username = username.Text
                End If

                ' Make a ManagementScope object.
                scope = New ManagementScope("\\" & Computer.Text & "\root\default", options)
                scope.Connect()


                ' Binding the class to the connected scope makes GetMethodParameters and
                ' InvokeMethod run on the remote machine.
                objClass = New ManagementClass(scope, New ManagementPath("StdRegProv"), Nothing)
                objInParam = objClass.GetMethodParameters("GetStringValue")
                ' Add the Input parameters.
                objInParam("hDefKey") = CLng("&H" & Hex(&H80000002))
                objInParam("sSubKeyName") = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"
                objInParam("sValueName") = "Productname"

                ' The returned object carries the string in sValue. An absent value leaves it
                ' Nothing, which concatenates as empty.
                objOutParam = objClass.InvokeMethod("GetStringValue", objInParam, Nothing)
                Dim strOSName As String

                strOSName = objOutParam("sValue")
                ' Only the value name changes; the root key and subkey set above are reused by the
                ' second call.
                objInParam("sValueName") = "CSDVersion"
                objOutParam = objClass.InvokeMethod("GetStringValue", objInParam, Nothing)
                strOSName = strOSName & " " & objOutParam("sValue")
                mybox.Text &= "Found: " & strOSName & vbNewLine

                mybox.Text &= "\\root\default Remote WMI access test OK" & vbNewLine
            Catch ex As Exception
                mybox.Text &= "\\root\default Remote WMI access test FAILED" & vbNewLine
                mybox.Text &= ex.Message & vbNewLine
            End Try


            Application.DoEvents()


            ' Restores the controls and cursor that were changed at the start of the scan.
            Computer.Enabled = True
            btntest.Enabled = True
            Me.Cursor = Cursors.Default

            Computer.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Starts with the credential fields hidden, matching an unchecked alternate box.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim mP As New System.Drawing.Point

        lblpassword.Visible = False
        lblusername.Visible = False
        username.Visible = False
        password1.Visible = False
        password2.Visible = False

        ' The box spans Y 131 plus height 297, so its bottom edge sits at 428, the same bottom
        ' edge the checked layout uses.
        mP.X = 7
        mP.Y = 131
        mybox.Location = mP
        mybox.Height = 297

        ' Shows the identity WMI uses when no alternate credentials are given.
        txtuser.Text = "Current User: " & Environment.UserDomainName & "\" & Environment.UserName

        Dim args() As String = GetCommandLineArgs()
        ' With no arguments, Split returns one empty string, so UBound is 0 and args(0) is "",
        ' which falls back to the local computer name.
        If UBound(args) >= 0 AndAlso args(0) <> "" Then
            Computer.Text = args(0).ToString
        Else
            Computer.Text = My.Computer.Name
        End If

    End Sub

    Private Sub alternate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles alternate.CheckedChanged

        Dim mP As New System.Drawing.Point

        ' When checked, the box moves down to Y 211 and shrinks to height 217 to make room for the
        ' credential fields, keeping its bottom at 428. usealternate is updated here so
        ' scancomputer reads the same choice.
        If alternate.Checked Then
            lblpassword.Visible = True
            lblusername.Visible = True
            username.Visible = True
            password1.Visible = True
            password2.Visible = True

            mP.X = 7
            mP.Y = 211
            mybox.Location = mP
            mybox.Height = 217

            usealternate = True
        Else
            lblpassword.Visible = False
            lblusername.Visible = False
            username.Visible = False
            password1.Visible = False
            password2.Visible = False

            mP.X = 7
            mP.Y = 131
            mybox.Location = mP
            mybox.Height = 297

            usealternate = False
        End If

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

        ' Mono 6.6 and later no longer hand an address to the desktop's opener ("Cannot find the
        ' specified file"), so on Unix the address goes to xdg-open itself.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", "http://www.support.example/kb/knowledgebase.aspx")
            Return
        End If
        ' On other platforms the address is handed to Process.Start directly to open with the
        ' default handler.
        Process.Start("http://www.support.example/kb/knowledgebase.aspx")

    End Sub

    ''' <summary>
    ''' Splits the raw command line on single spaces only, so scancomputer's caller uses just the
    ''' first token. Consecutive spaces produce empty entries.
    ''' </summary>
    Public Function GetCommandLineArgs() As String()

        Dim cArgs As String
        cArgs = " "
        Dim arrCommand() As String
        Dim strCmdLine As String

        'Gets the command line arguments.
        strCmdLine = Command()

        'Splits the commandline 
        arrCommand = strCmdLine.Split(cArgs.ToCharArray)

        'returns the command line arguments
        Return arrCommand

    End Function

End Class
