Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Needs `bash services.sh start` beforehand: snmpd (community public) and sshd on 127.0.0.1, with
' the user below. Opens its own FTP, SMTP, HTTP and NetBIOS listeners on 127.0.0.1.
Public Class DevicetesterTests
    Const SshUser As String = "devtester"
    Const SshPassword As String = "devtester-pw"

    ' Runs the steps on a thread of their own with Form1 as the program creates it (its default
    ' instance there, which mdldevice writes to), shown.
    Private Shared Sub OnForm(steps As Action(Of Devicetester.Form1))
        ' Exceptions on the UI thread would otherwise be lost. They are captured here and rethrown
        ' on the test thread, with the original as the inner exception.
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    Dim f As Devicetester.Form1 = Global.Devicetester.My.MyProject.Forms.Form1
                    f.Show()
                    steps(f)
                    f.Close()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ' WinForms controls need a single-threaded apartment. Join blocks the test until the steps
        ' and Close have finished.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception("On Form1: " & failure.Message, failure)
    End Sub

    ' Fills in the fields, presses Scan and gives back the box's lines once the controls are back.
    Private Shared Function Scan(f As Devicetester.Form1, ip As String, community As String, login As String, password As String) As String()
        f.txtip.Text = ip
        f.txtcommunity.Text = community
        f.txtlogin.Text = login
        f.txtpassword.Text = password
        ' PerformClick runs btnscan_Click synchronously on this thread. By the time it returns,
        ' the scan is done and the handler has re-enabled the controls, which the next line
        ' checks.
        f.btnscan.PerformClick()
        Assert.True(f.btnscan.Enabled And f.txtip.Enabled)
        ' Lines splits at line breaks. Because UpdateBox ends every line with vbNewLine, the last
        ' element is an empty string.
        Return f.mybox.Lines
    End Function

    ' Each expected text starts a line, after the line of the one before it.
    Private Shared Sub AssertInOrder(lines As IList(Of String), ParamArray expected() As String)
        ' at holds the index of the previous match, so each text is looked for only after it. With
        ' lines {"a","b","a"} and expected ("b","a"), b is found at 1 and a at 2.
        Dim at As Integer = -1
        For Each e In expected
            Dim found As Integer = -1
            For i = at + 1 To lines.Count - 1
                If lines(i).StartsWith(e) Then found = i : Exit For
            Next
            ' The message carries the whole box, so a missing or misordered line can be seen in
            ' the failure.
            Assert.True(found >= 0, "Missing after line " & at & ": " & e & vbLf & String.Join(vbLf, lines))
            at = found
        Next
    End Sub

    <Fact>
    Public Sub ScanOfThisMachineFillsTheBoxInOrder()
        Dim statuses As New List(Of String)
        Dim lines() As String = Nothing
        Using New Listeners()
            OnForm(Sub(f)
                       ' Records the status texts in the order the scan sets them, including the
                       ' final Ready from btnscan_Click.
                       AddHandler f.lblstatus.TextChanged, Sub() statuses.Add(f.lblstatus.Text)
                       lines = Scan(f, "127.0.0.1", "public", SshUser, SshPassword)
                       ' Each scan gives its web response back, so the same host's page comes again at once.
                       For again = 2 To 3
                           Assert.Contains("HTTP title: Device page", Scan(f, "127.0.0.1", "public", SshUser, SshPassword))
                       Next
                   End Sub)
        End Using
        ' The box must start with "Scan of", because btnscan_Click clears it and writes that line
        ' before probing.
        AssertInOrder(lines, "Scan of 127.0.0.1",
            "Snmp OID: 1.3.6.1.4.1.8072.3.2.10", "Snmp Hostname: devicetester-snmpd", "Snmp Description: Linux",
            "Snmp Contact: tester@example.invalid", "Snmp Location: Test rack 7", "SNMP Active",
            "Port 135 is closed", "Port 139 is closed", "Port 445 is closed",
            "Domain: TESTGROUP", "Computer: TESTBOX", "VersionMajor: 0", "VersionMinor: 0",
            "FTP port is open", "FTP enabled", "220 Test FTP ready",
            "SMTP port is open", "SMTP enabled", "220 test.invalid ESMTP ready",
            "HTTP port is open", "HTTP server: TestHTTP/1.0", "HTTP title: Device page", "HTTPS port is closed",
            "SIP port 5060 is closed", "HP jetdirect port 9100 is closed",
            "SSH port 22 is open", "uname - a : Linux " & Environment.MachineName, "uname - n : " & Environment.MachineName,
            "uname - s : Linux", "uname - r : ", "uname - v : ", "lshw -short : ", "product-name : ", "vendor-name : ",
            "df -h : ", "Filesystem", "Scanning done!")
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("MAC address") Or l.Contains("error"))
        ' Each "Checking" or "Scanning" status only has to appear after the one before it; other
        ' statuses may come in between.
        AssertInOrder(statuses, "SNMP scanning...", "Checking port 135...", "Checking port 139...", "Checking port 445...",
            "Getting MAC address...", "Scanning netbios...", "Scanning FTP...", "Scanning Telnet...",
            "Scanning HTTP...", "Scanning HTTPS...", "Scanning SSH...", "Ready")
    End Sub

    <Fact>
    Public Sub MistakesAreReportedInTheBox()
        ' The expected message is taken from IPAddress.Parse itself, so it matches whatever text
        ' the runtime produces. btnscan_Click writes that text when it catches the exception.
        Dim parseError = Assert.Throws(Of FormatException)(Function() IPAddress.Parse("not-an-ip")).Message
        OnForm(Sub(f)
                   ' No Listeners run in this test. Only the services started beforehand answer,
                   ' and both the community and the SSH password are wrong.
                   Dim lines = Scan(f, "127.0.0.1", "wrong-community", SshUser, "wrong-password")
                   AssertInOrder(lines, "Scan of 127.0.0.1", "SNMP Not active or community name wrong", "SSH port 22 is open", "Permission denied", "Scanning done!")
                   Assert.DoesNotContain(lines, Function(l) l.StartsWith("Snmp ") Or l.StartsWith("uname"))

                   ' Each scan starts on a cleared box.
                   lines = Scan(f, "127.0.0.1", "public", "", "")
                   AssertInOrder(lines, "Scan of 127.0.0.1", "SNMP Active", "HP jetdirect port 9100 is closed", "Scanning done!")
                   Assert.DoesNotContain(lines, Function(l) l.Contains("SSH") Or l.Contains("community name wrong"))

                   lines = Scan(f, "not-an-ip", "public", SshUser, SshPassword)
                   ' Exactly three elements mean nothing was probed: the header, the parse message
                   ' and the empty string after the last newline.
                   Assert.Equal({"Scan of not-an-ip", parseError, ""}, lines)
               End Sub)
    End Sub

    <Fact>
    Public Sub MacAddressComesFromTheArpTable()
        ' The entry sits on a veth pair of the test's own, left down: nothing is sent anywhere.
        RunIp("link add dtarp0 type veth peer name dtarp1")
        Try
            ' nud permanent keeps the entry from ageing out, so the lookup finds it for the whole
            ' test.
            RunIp("neigh add 198.51.100.77 lladdr 02:00:5e:10:20:30 dev dtarp0 nud permanent")
            Assert.Equal("02-00-5E-10-20-30", mdldevice.getMACAddress(IPAddress.Parse("198.51.100.77")))
            ' An address with no entry gives six zero bytes rather than an error.
            Assert.Equal("00-00-00-00-00-00", mdldevice.getMACAddress(IPAddress.Parse("198.51.100.78")))
        Finally
            ' Runs in Finally so that a failed assertion still removes the interface. Deleting one
            ' end of a veth pair removes its peer and its neighbour entries too.
            RunIp("link del dtarp0")
        End Try
    End Sub

    <Fact>
    Public Sub PingOfThisMachineAnswers()
        Assert.True(mdldevice.PingOK("127.0.0.1", 1))
    End Sub

    Private Shared Sub RunIp(args As String)
        ' Changing links and neighbours needs privileges. A failure names the ip arguments in the
        ' assertion message.
        Using p = Process.Start(New ProcessStartInfo("ip", args) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, "ip " & args)
        End Using
    End Sub

    ' FTP and SMTP banners, a web page with a Server header, and a NetBIOS node status answer,
    ' all on 127.0.0.1; one connection at a time, as the scan makes them.
    Private Class Listeners
        Implements IDisposable
        Private ReadOnly tcp As New List(Of TcpListener)
        ''' <summary>
        ''' Port 137 is bound at construction, as are the TCP ports in New. Creating Listeners fails
        ''' if any of them is already taken.
        ''' </summary>
        Private ReadOnly udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 137))

        Public Sub New()
            ' False sends the banner as soon as a client connects, without reading anything first.
            Serve(21, "220 Test FTP ready" & vbCrLf, False)
            Serve(25, "220 test.invalid ESMTP ready" & vbCrLf, False)
            Dim page = "<html><head><title>Device page</title></head><body>ok</body></html>"
            ' Content-Length uses page.Length, which equals its byte count only because the page
            ' is ASCII; the answer is encoded as ASCII too.
            Serve(80, "HTTP/1.0 200 OK" & vbCrLf & "Server: TestHTTP/1.0" & vbCrLf & "Content-Type: text/html" & vbCrLf &
                  "Content-Length: " & page.Length & vbCrLf & vbCrLf & page, True)
            Start(AddressOf AnswerNodeStatus)
        End Sub

        Private Sub Serve(port As Integer, answer As String, afterRequest As Boolean)
            Dim l As New TcpListener(IPAddress.Loopback, port)
            l.Start()
            tcp.Add(l)
            Start(Sub()
                      Do
                          ' Each client is answered and then closed by Using, and the loop goes
                          ' back to accepting. Stop in Dispose makes AcceptTcpClient throw, which
                          ' ends the thread through Start's catch.
                          Using c = l.AcceptTcpClient(), s = c.GetStream()
                              Try
                                  ' n starts at 1 so that banner ports, which skip the read loop,
                                  ' still pass the n > 0 check and write their answer.
                                  Dim head = "", buf(4095) As Byte, n = 1
                                  ' A request head comes first for HTTP; the port probes send none.
                                  Do While afterRequest And n > 0 And Not head.Contains(vbCrLf & vbCrLf)
                                      n = s.Read(buf, 0, buf.Length)
                                      head &= Text.Encoding.ASCII.GetString(buf, 0, n)
                                  Loop
                                  ' n = 0 means the client closed before sending a full request
                                  ' head, so nothing is written. Writing answer.Length bytes is
                                  ' correct only for ASCII text.
                                  If n > 0 Then s.Write(Text.Encoding.ASCII.GetBytes(answer), 0, answer.Length)
                              Catch ex As IOException
                              End Try
                          End Using
                      Loop
                  End Sub)
        End Sub

        ' Node status answer (RFC 1002 4.2.18): TESTBOX unique, TESTGROUP group, both suffix 00.
        Private Sub AnswerNodeStatus()
            Do
                Dim from As IPEndPoint = Nothing
                ' Receive blocks until a query arrives and fills from with the sender's endpoint,
                ' so the reply goes back to that sender.
                Dim q = udp.Receive(from)
                ' The reply's first two bytes are copied from the query, so the answer pairs with
                ' the query that asked for it.
                Dim a As New List(Of Byte) From {q(0), q(1), &H84, 0, 0, 0, 0, 1, 0, 0, 0, 0}
                a.AddRange(q.Skip(12).Take(34))
                a.AddRange({0, &H21, 0, 1, 0, 0, 0, 0, 0, 37, 2})
                ' PadRight(15) fills each fixed name field. The scan test later reads these names
                ' back as Computer: TESTBOX and Domain: TESTGROUP.
                a.AddRange(Text.Encoding.ASCII.GetBytes("TESTBOX".PadRight(15)))
                a.AddRange({0, &H4, 0})
                a.AddRange(Text.Encoding.ASCII.GetBytes("TESTGROUP".PadRight(15)))
                a.AddRange({0, &H84, 0})
                udp.Send(a.ToArray(), a.Count, from)
            Loop
        End Sub

        Private Shared Sub Start(work As ThreadStart)
            Dim t As New Thread(Sub()
                                    Try
                                        work()
                                    Catch ex As Exception ' the listener was closed
                                    End Try
                                End Sub)
            ' Background threads don't keep the test process alive, since none of these loops ends
            ' on its own.
            t.IsBackground = True
            t.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listeners and closing the UDP client frees the ports for the next test.
            ' It also breaks the blocked Accept and Receive calls so their threads end.
            tcp.ForEach(Sub(l) l.Stop())
            udp.Close()
        End Sub
    End Class
End Class
