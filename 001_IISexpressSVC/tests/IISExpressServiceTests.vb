Imports System.IO
Imports System.Net
Imports Xunit

' Runs the built service under mono-service, as the README's start command does, with ProgramFiles
' pointing at the stand-in iisexpress.exe (stubs/IISExpress) and IIS_SITES_HOME at a folder of the test's.
' OnStart is never called in this process: Monitor ends its process with Environment.Exit.
Public Class IISExpressServiceTests
    Implements IDisposable

    Private ReadOnly sites As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private service As Process

    Private Sub StartService(programFiles As String)
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        ' mono-service with --no-daemon stays in the foreground, so service.Id is the service host
        ' itself and its exit can be awaited. Putting the -l: lock file inside the sites folder
        ' means Dispose removes it along with the folder.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(sites, "svc.lock") & " IISexpressSVC.exe")
        info.WorkingDirectory = here
        info.UseShellExecute = False
        info.EnvironmentVariables("ProgramFiles") = programFiles
        ' ProgramFiles(x86) also points at the sites folder, which holds no server. A server can
        ' therefore start only through the ProgramFiles argument or the expresspath setting, as
        ' WithoutIISExpressNothingRunsAndStopStillWorks relies on.
        info.EnvironmentVariables("ProgramFiles(x86)") = sites
        info.EnvironmentVariables("IIS_SITES_HOME") = sites
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths with backslashes or a different
        ' letter case.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(info)
    End Sub

    Private Shared Function StubFolder() As String
        ' Goes five levels up from the test output folder to the repository's
        ' stubs/IISExpress/bin, so it depends on how deep the build output sits.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/IISExpress/bin"))
    End Function

    Private Shared Function SettingsFile() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IISexpressSVC.exe.config")
    End Function

    ' The server that the service started: the one child process of mono-service, or 0.
    Private Function ServerId() As Integer
        ' pgrep -P lists the children of mono-service, one per line. An empty result maps to 0,
        ' while "12345" maps to 12345. Two children would give two lines and make CInt throw.
        Dim pgrep = Process.Start(New ProcessStartInfo("pgrep", "-P " & service.Id) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim found = pgrep.StandardOutput.ReadToEnd().Trim()
        pgrep.WaitForExit()
        Return If(found = "", 0, CInt(found))
    End Function

    Private Shared Function Fetch(url As String) As String
        ' Makes up to 40 tries 250 ms apart, about ten seconds, for the server to start listening.
        ' Only WebException is retried, and the final Nothing makes the caller's Assert.Equal fail
        ' instead of throwing.
        For i = 1 To 40
            Try
                Using client As New WebClient()
                    Return client.DownloadString(url)
                End Using
            Catch ex As WebException
                Threading.Thread.Sleep(250)
            End Try
        Next
        Return Nothing
    End Function

    Private Sub Terminate(id As Integer)
        ' Waits only for kill itself; callers wait on the service process separately with a
        ' timeout.
        Process.Start("kill", "-TERM " & id).WaitForExit()
    End Sub

    <Fact>
    Public Sub StartServesTheSiteAndStopKillsTheServer()
        Directory.CreateDirectory(Path.Combine(sites, "WebSite1"))
        ' The page holds this test's random folder path, so a matching response shows it came from
        ' this site folder and not from another server on port 8080.
        File.WriteAllText(Path.Combine(sites, "WebSite1", "page.txt"), sites)
        StartService(StubFolder())
        Assert.Equal(sites, Fetch("http://localhost:8080/page.txt"))
        Dim server = ServerId()
        Assert.NotEqual(0, server)

        Terminate(service.Id)
        Assert.True(service.WaitForExit(10000))
        ' Gives the server a moment to go after the service has exited. GetProcessById throws
        ' ArgumentException once no process has that id.
        Threading.Thread.Sleep(500)
        Assert.Throws(Of ArgumentException)(Sub() Process.GetProcessById(server))
    End Sub

    <Fact>
    Public Sub TheExpresspathSettingNamesTheServer()
        Directory.CreateDirectory(Path.Combine(sites, "WebSite1"))
        File.WriteAllText(Path.Combine(sites, "WebSite1", "page.txt"), sites)
        ' The config is written next to the service executable. ProgramFiles then gets the empty
        ' sites folder, so the setting is the only route to the server. Dispose deletes this file
        ' so later tests start without it.
        File.WriteAllText(SettingsFile(), "<configuration><appSettings><add key=""expresspath"" value=""" &
                          Path.Combine(StubFolder(), "IIS Express", "iisexpress.exe") & """ /></appSettings></configuration>")
        StartService(sites)
        Assert.Equal(sites, Fetch("http://localhost:8080/page.txt"))
        Terminate(service.Id)
        Assert.True(service.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub ServiceEndsWhenTheServerExits()
        Directory.CreateDirectory(Path.Combine(sites, "WebSite1"))
        StartService(StubFolder())
        ' The server appears some time after mono-service starts, so this polls up to 40 times,
        ' 250 ms apart.
        Dim server = 0
        For i = 1 To 40
            server = ServerId()
            If server <> 0 Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Assert.NotEqual(0, server)

        Process.GetProcessById(server).Kill()
        Assert.True(service.WaitForExit(8000))
    End Sub

    <Fact>
    Public Sub WithoutIISExpressNothingRunsAndStopStillWorks()
        Directory.CreateDirectory(sites)
        StartService(sites)
        ' Four seconds give the service time to look for a server. It must still be running
        ' afterwards, with no child process.
        Threading.Thread.Sleep(4000)
        Assert.False(service.HasExited)
        Assert.Equal(0, ServerId())

        Terminate(service.Id)
        Assert.True(service.WaitForExit(10000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills a service that a failed assertion left running before the folder it uses is
        ' deleted.
        If service IsNot Nothing AndAlso Not service.HasExited Then service.Kill()
        File.Delete(SettingsFile())
        Directory.Delete(sites, True)
    End Sub
End Class
