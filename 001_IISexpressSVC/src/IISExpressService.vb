Imports System.ServiceProcess
Imports System.IO
Imports System.Configuration
Imports System.Threading


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class IISExpressService
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New IISExpressService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

#End Region

    Public processid As Integer
    Public monitorthread As System.Threading.Thread
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim config As String
        processid = 0
        ' BaseDirectory may or may not end with a separator (under mono-service it does not), so the
        ' file name is joined with Path.Combine.
        config = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IISExpress.config")
        ' start the service code
        Dim expresspath As String
        Dim cmd As String
        expresspath = ConfigurationManager.AppSettings("expresspath")
        ' The expresspath application setting names the server; without it the default locations are used.
        If String.IsNullOrEmpty(expresspath) Then expresspath = System.Environment.ExpandEnvironmentVariables("%ProgramFiles%\IIS Express\iisexpress.exe")
        If (Not File.Exists(expresspath)) Then
            expresspath = System.Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%\IIS Express\iisexpress.exe")
            If (Not File.Exists(expresspath)) Then
                ' With no server found, OnStart returns with processid still 0 and no monitor, so
                ' OnStop has nothing to kill.
                Return
            End If
        End If
        ' Both paths are quoted because they may contain spaces, as Program Files does.
        cmd = """" & expresspath & """ /systray:false /config:""" & config & """"
        processid = Shell(cmd, AppWinStyle.NormalFocus)
        If (processid <> 0) Then
            monitorthread = New System.Threading.Thread(AddressOf Monitor)
            ' A background thread does not keep the process alive once the service stops.
            monitorthread.IsBackground = True
            monitorthread.Start()
            monitorthread.Priority = ThreadPriority.BelowNormal
        End If
    End Sub

    Protected Overrides Sub OnStop()
        ' stop the service code
        If (processid <> 0) Then
            Try
                ' The server may already have exited, so any failure here is ignored.
                System.Diagnostics.Process.GetProcessById(processid).Kill()
            Catch
            End Try
        End If
    End Sub

    Sub Monitor()
        Do While True
            ' Polls every 3 seconds, so the service may outlive the server by up to that long.
            Thread.Sleep(3000)
            If processid = 0 Then
                Environment.Exit(0)
            Else
                Try
                    If System.Diagnostics.Process.GetProcessById(processid).HasExited Then
                        ' Environment.Exit ends the whole service process, not just this thread.
                        Environment.Exit(0)
                    End If
                Catch
                    ' GetProcessById throws when no process has this ID, so a server that is
                    ' already gone also ends the service.
                    Environment.Exit(0)
                End Try
            End If
        Loop
    End Sub
End Class
