' Restarts a Reporting Services instance by running net.exe stop and then net.exe start while a
' modal status dialog is shown. RestartReportingServices stores the stop arguments and opens the
' dialog, and its Load handler starts a worker thread that runs the stop. restartProcess_Exited
' then runs the start and reports the result. Status text and the OK button are changed through
' Invoke because this work runs off the UI thread.
Imports System.Threading

Public Class RestartRS
    Inherits System.Windows.Forms.Form

    Dim restartProcess As Process
    Dim curProcess As String = ""
    Dim bStopped As Boolean = False
    Dim bStarted As Boolean = False

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Public Sub RestartReportingServices(Optional ByVal InstanceName As String = "ReportServer")
        ' Quotes are removed from the name so it stays one quoted argument, so My"Server gives
        ' stop "MyServer".
        curProcess = "stop """ & Replace(InstanceName, """", "") & """"

        Me.ShowDialog()
    End Sub

    Private Sub restartProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The first call follows the stop and switches the arguments to start. The second follows
        ' a successful start and clears them, which ends the chain.
        If Not bStopped Then
            bStopped = True
            curProcess = curProcess.Replace("stop", "start")
            WriteInfo("Restarting Reporting Services...")
        Else
            bStarted = True
            curProcess = ""
            WriteInfo("Reporting Services Started...")
        End If

        Dim psi As New ProcessStartInfo
        psi.FileName = "net.exe"
        psi.WindowStyle = ProcessWindowStyle.Hidden
        psi.Arguments = curProcess
        If curProcess <> "" Then
            restartProcess = Process.Start(psi)
            Thread.Sleep(10000)
            restartProcess.WaitForExit()
            ' A zero exit code re-enters this method, which then takes the Else branch and enables
            ' OK.
            If restartProcess.ExitCode = 0 Then
                restartProcess.Dispose()
                restartProcess_Exited(Me, Nothing)
            Else
                restartProcess.Dispose()
                WriteInfo("Unable to start reporting services")
                If Me.IsHandleCreated Then Me.Invoke(New Action(Sub() btOK.Enabled = True))
            End If
        Else
            If Me.IsHandleCreated Then Me.Invoke(New Action(Sub() btOK.Enabled = True))
        End If
    End Sub

    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Called from the worker thread, so the label is written on the dialog's own thread. A dialog
    ''' closed before the restart ends has no window left, and the status is dropped.
    ''' </summary>
    Private Sub WriteInfo(ByVal txt As String)
        If Me.IsHandleCreated Then Me.Invoke(New Action(Sub() lblStatus.Text = txt))
    End Sub

    Private Sub RunRestart()
        Thread.Sleep(1000)

        WriteInfo("Stopping Reporting Services...")
        Dim psi As New ProcessStartInfo
        psi.FileName = "net.exe"
        psi.WindowStyle = ProcessWindowStyle.Hidden
        psi.Arguments = curProcess
        restartProcess = Process.Start(psi)
        Thread.Sleep(10000)
        restartProcess.WaitForExit()
        ' The stop's exit code is not checked, so the start runs whatever the stop returned.
        restartProcess.Dispose()
        restartProcess_Exited(Me, Nothing)
    End Sub

    Private Sub RestartRS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim t As New Thread(New ThreadStart(AddressOf RunRestart))
        t.Start()
    End Sub
End Class
