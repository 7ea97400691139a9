Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

' Drives Form1 as the program makes it (My.Application's OnCreateMainForm), shown under Xvfb.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Reaches the non-public instance members used here: MyApplication's OnCreateMainForm and
    ''' MainForm, Control.OnKeyDown and LinkLabel.OnLinkClicked.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private ReadOnly form As Form

    Public Sub New()
        ' MyApplication is not public, so it is looked up by name and created through Activator
        ' rather than with New.
        Dim appType = GetType(testconnection.Form1).Assembly.GetType("testconnection.My.MyApplication")
        Dim app = Activator.CreateInstance(appType)
        appType.GetMethod("OnCreateMainForm", Flags).Invoke(app, Nothing)
        form = CType(appType.GetProperty("MainForm", Flags).GetValue(app), Form)
        form.Show()
        ' Lets the form's Load and first-paint handling run before a test touches the controls.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        ' True also searches nested containers. Index 0 throws if no control has that name.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Function Box() As String
        ' Carriage returns are removed so the expected texts can use vbLf alone.
        Return Ctl(Of RichTextBox)("mybox").Text.Replace(vbCr, "")
    End Function

    ' Clicks Test connection; a message box that comes up is closed and its title returned.
    Private Function Click(computer As String) As String
        Dim shown As String = Nothing
        ' PerformClick runs synchronously, and a message box blocks in a modal loop that still
        ' dispatches this WinForms timer's Tick. Each tick closes every form other than the main
        ' one and keeps the last title. If no box came up, Nothing is returned.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot form).ToList()
                                       shown = f.Text
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        Ctl(Of TextBox)("Computer").Text = computer
        Ctl(Of Button)("btntest").PerformClick()
        ' Stopping the timer here keeps it from closing forms in later steps.
        timer.Dispose()
        Return shown
    End Function

    <Fact>
    Public Sub TestOfThisComputerShowsEverySectionOK()
        ' Substring(12) skips the twelve characters of PRETTY_NAME=, and Trim removes the quotes.
        ' For example, PRETTY_NAME="Example OS" gives Example OS.
        Dim os = File.ReadAllLines("/etc/os-release").First(Function(l) l.StartsWith("PRETTY_NAME=")).Substring(12).Trim(""""c)
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
            Dim names = {"ProductName", "CSDVersion"}
            Dim saved = names.Select(Function(n) key.GetValue(n)).ToArray()
            ' Known values make the second section's Found line exact. The saved values are
            ' restored in Finally, or deleted if they were absent before.
            key.SetValue("ProductName", "Test Product 7")
            key.SetValue("CSDVersion", "Service Pack 3")
            Try
                Assert.Null(Click("localhost"))
                Dim text = Box()
                Assert.Contains("Is this the correct remote IP: " & Dns.GetHostAddresses("localhost")(0).ToString() & vbLf, text)
                Assert.Contains("Is this the correct computer name: " & Environment.MachineName & vbLf, text)
                Assert.Contains("Found: " & os & " " & vbLf & "\\root\cimv2 Remote WMI access test OK", text)
                Assert.Contains("Found: Test Product 7 Service Pack 3" & vbLf & "\\root\default Remote WMI access test OK", text)
                Assert.DoesNotContain("FAILED", text)
                Assert.True(Ctl(Of Button)("btntest").Enabled AndAlso Ctl(Of TextBox)("Computer").Enabled)

                ' Enter in the Computer box runs the same test.
                Ctl(Of RichTextBox)("mybox").Clear()
                ' OnKeyDown is protected, so it is invoked by reflection to raise KeyDown with
                ' Enter, as a real key press would.
                GetType(Control).GetMethod("OnKeyDown", Flags).Invoke(Ctl(Of TextBox)("Computer"), {New KeyEventArgs(Keys.Enter)})
                Assert.Contains("\\root\default Remote WMI access test OK", Box())
            Finally
                For i = 0 To 1
                    ' DeleteValue with False does not throw when the value is already absent.
                    If saved(i) Is Nothing Then key.DeleteValue(names(i), False) Else key.SetValue(names(i), saved(i))
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TestOfAnotherComputerShowsEverySectionFailedWithTheReason()
        Assert.Null(Click("203.0.113.7"))
        Dim text = Box()
        Assert.Contains("Is this the correct remote IP: 203.0.113.7", text)
        For Each ns In {"\\root\cimv2", "\\root\default"}
            Assert.Contains(ns & " Remote WMI access test FAILED" & vbLf & "The RPC server is unavailable.", text)
        Next
        ' Splitting on FAILED gives one more piece than there are occurrences, so this requires
        ' exactly three FAILED in the box.
        Assert.Equal(3, text.Split({"FAILED"}, StringSplitOptions.None).Length - 1)
        Assert.DoesNotContain(" OK", text)
    End Sub

    <Fact>
    Public Sub AlternateCredentialsAreCheckedAndReachTheConnection()
        ' Checking alternate shows the credential fields and moves the box down to 211. Unchecking
        ' it puts the box back at 131.
        Ctl(Of CheckBox)("alternate").Checked = True
        Assert.True(Ctl(Of TextBox)("username").Visible AndAlso Ctl(Of TextBox)("password2").Visible)
        Assert.Equal(211, Ctl(Of RichTextBox)("mybox").Top)
        Ctl(Of TextBox)("username").Text = "admin"

        ' A mismatched pair and an empty pair each bring up a message box and leave the output box
        ' empty, so no test ran.
        For Each pair In {({"s3cret", "other"}), ({"", ""})}
            Ctl(Of TextBox)("password1").Text = pair(0)
            Ctl(Of TextBox)("password2").Text = pair(1)
            Assert.NotNull(Click("localhost"))
            Assert.Equal("", Box())
        Next

        Ctl(Of TextBox)("password2").Text = "s3cret"
        Ctl(Of TextBox)("password1").Text = "s3cret"
        ' With matching passwords the test runs. Each of the three sections fails with the same
        ' reason, because credentials are refused for a local connection.
        Assert.Null(Click("localhost"))
        Assert.Equal(3, Box().Split({"FAILED" & vbLf & "User credentials cannot be used for local connections"}, StringSplitOptions.None).Length - 1)

        Ctl(Of CheckBox)("alternate").Checked = False
        Assert.False(Ctl(Of TextBox)("username").Visible)
        Assert.Equal(131, Ctl(Of RichTextBox)("mybox").Top)
    End Sub

    <Fact>
    Public Sub StartFillsComputerFromTheFirstArgumentAndShowsTheUser()
        ' The test host's own command line is what the program sees here.
        Dim args = Environment.GetCommandLineArgs()
        ' The expected value is computed from the host's own arguments: the first argument if
        ' there is one and it is not empty, otherwise the machine name.
        Assert.Equal(If(args.Length > 1 AndAlso args(1) <> "", args(1), Environment.MachineName), Ctl(Of TextBox)("Computer").Text)
        Assert.Equal("Current User: " & Environment.UserDomainName & "\" & Environment.UserName, Ctl(Of Label)("txtuser").Text)
    End Sub

    <Fact>
    Public Sub KnowledgeBaseLinkOpensItsPage()
        Dim dir = Path.Combine(Path.GetTempPath(), "tc-opener-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim opened = Path.Combine(dir, "opened")
        ' The script writes its first argument to a .part file and then renames it. The file
        ' therefore appears only once it is complete, and the wait loop never reads half a URL.
        File.WriteAllText(Path.Combine(dir, "xdg-open"), "#!/bin/sh" & vbLf & "printf %s ""$1"" > '" & opened & ".part' && mv '" & opened & ".part' '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(dir, "xdg-open")).WaitForExit()
        Dim path0 = Environment.GetEnvironmentVariable("PATH")
        ' Putting dir first on PATH means the lookup finds this script before any system xdg-open.
        ' PATH is restored in Finally.
        Environment.SetEnvironmentVariable("PATH", dir & ":" & path0)
        Try
            Dim link = Ctl(Of LinkLabel)("LinkLabel1")
            ' Raises LinkClicked for the first link, as a mouse click on it would.
            GetType(LinkLabel).GetMethod("OnLinkClicked", Flags).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
            Dim until = DateTime.Now.AddSeconds(10)
            ' The page is opened by another process, so this polls for the file for up to ten
            ' seconds.
            While Not File.Exists(opened) AndAlso DateTime.Now < until
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal("http://www.support.example/kb/knowledgebase.aspx", File.ReadAllText(opened))
        Finally
            Environment.SetEnvironmentVariable("PATH", path0)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
