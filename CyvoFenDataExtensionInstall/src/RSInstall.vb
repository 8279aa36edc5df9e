' Runs a wizard form that installs, repairs/updates or removes the custom data extensions,
' choosing the starting branch from Startup.IsInstalled when the form loads. Every Back and Next
' handler sets InstallWizard.SelectedPage itself and cancels the wizard's own navigation, so the
' page order lives entirely in this class. The actual work runs synchronously on the UI thread
' inside the Next handler of a verify or remove page, which then lands on the Progress page.
' Progress's Next restarts the Reporting Services instance and moves to CompletedPage, and
' bClosing lets code-initiated closes skip the confirmation in the Closing handler.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Threading
Public Class RSInstall
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Load sets exactly one of bInstall or bRepair, and WelcomePage's Next reads them to pick the
    ''' branch; bRemove is set only when the Remove option is chosen.
    ''' </summary>
    Dim bInstall, bRepair, bRemove As Boolean
    ''' <summary>
    ''' Set just before Me.Close in the Cancel and Finish handlers so RSInstall_Closing does not ask
    ''' for confirmation a second time.
    ''' </summary>
    Dim bClosing As Boolean = False

    ''' <summary>
    ''' When nothing is installed, Remove is disabled and the default path goes into the install
    ''' box; otherwise it goes into the update box. Add is checked in both cases, so Next follows
    ''' the Add branch unless the user picks Remove.
    ''' </summary>
    Private Sub RSInstall_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Startup.IsInstalled Then
            txtInstallPath.Text = Startup.NSRSInstallPath
            bInstall = True
            optAdd.Text = "Install Custom Extensions"
            optRemove.Enabled = False
            optAdd.Checked = True
        Else
            txtUpdateRepairInstallDirectory.Text = Startup.NSRSInstallPath
            bRepair = True
            optAdd.Text = "Repair/Update Custom Extensions"
            optRemove.Enabled = True
            optAdd.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Add plus bInstall goes to InstallStepOne, Add plus bRepair goes to RepairUpdateStepOne, and
    ''' Add with neither flag goes straight to CompletedPage. Remove goes to RemoveStepOne.
    ''' </summary>
    Private Sub WelcomePage_NextButtonClick(ByVal sender As System.Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles WelcomePage.NextButtonClick
        If optAdd.Checked Then
            If bInstall Then
                InstallWizard.SelectedPage = InstallStepOne
                ' Cancelling the event stops the wizard from also moving to its next page in
                ' designer order after SelectedPage has been set here.
                e.Cancel = True
            Else

                If bRepair Then
                    InstallWizard.SelectedPage = RepairUpdateStepOne
                    e.Cancel = True
                Else
                    InstallWizard.SelectedPage = CompletedPage
                    e.Cancel = True
                End If

            End If
        Else
            bRemove = True
            InstallWizard.SelectedPage = RemoveStepOne
            e.Cancel = True
        End If
    End Sub

    Private Sub RemoveStepOne_BackButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles RemoveStepOne.BackButtonClick
        InstallWizard.SelectedPage = WelcomePage
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The three removal steps run in this order with no intermediate progress updates, so the bar
    ''' jumps straight from its initial value to 100 once they all return.
    ''' </summary>
    Private Sub RemoveStepOne_NextButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles RemoveStepOne.NextButtonClick
        InstallWizard.SelectedPage = Progress
        e.Cancel = True
        lblProgressAction.Text &= "Removing."
        pb.Maximum = 100
        pb.Minimum = 0

        Startup.UnInstallConfigs()
        Startup.DeleteAssemblies()
        Startup.DeleteRegistry()
        pb.Value = 100
        lblProgressAction.Text = "Completed..."
        ' Next on the Progress page is enabled only after the work finishes, and it is the only
        ' way forward from that page.
        Progress.NextButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.True
    End Sub

    Private Sub InstallStepOne_BackButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles InstallStepOne.BackButtonClick
        InstallWizard.SelectedPage = WelcomePage
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' With an empty path the user stays on this page after the message box. The summary below is
    ''' rebuilt on every click either way, so it always shows the latest path when InstallVerify
    ''' opens.
    ''' </summary>
    Private Sub InstallStepOne_NextButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles InstallStepOne.NextButtonClick
        If txtInstallPath.Text <> "" Then
            InstallWizard.SelectedPage = InstallVerify
        Else
            MsgBox("You must supply an installation path.", MsgBoxStyle.Information, "Missing Value")
        End If

        e.Cancel = True
        txtInstallSettings.Text = "Installation Settings:" & vbCrLf & vbCrLf
        txtInstallSettings.Text &= "Install Path:" & vbCrLf & txtInstallPath.Text & vbCrLf & vbCrLf
        txtInstallSettings.Text &= "Reporting Services Path" & vbCrLf & Startup.RSPath & vbCrLf & vbCrLf
        txtInstallSettings.Text &= "Reporting Services Instance Name" & vbCrLf & Startup.RSInstanceName & vbCrLf & vbCrLf
        txtInstallSettings.Text &= "Reporting Services Version" & vbCrLf & Startup.RSVersion

    End Sub

    Private Sub InstallVerify_BackButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles InstallVerify.BackButtonClick
        InstallWizard.SelectedPage = InstallStepOne
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The install steps run on the UI thread in this order: copy both assemblies, write the
    ''' configs, then write the registry. The Update() calls force the label to repaint, because the
    ''' form cannot redraw until this handler returns.
    ''' </summary>
    Private Sub InstallVerify_NextButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles InstallVerify.NextButtonClick
        InstallWizard.SelectedPage = Progress
        e.Cancel = True
        lblProgressAction.Text &= "Installing."
        pb.Maximum = 100
        pb.Minimum = 0
        System.Threading.Thread.Sleep(100)
        pb.Value = 10
        lblProgressAction.Text = "Copying Files..."
        lblProgressAction.Update()
        ' The bin folder is built by plain concatenation, so RSPath must already end with a
        ' separator; for example "C:\RS\" gives "C:\RS\bin".
        Startup.SaveAssembly("CyvoFen.DataExtension.Financials.dll", Startup.RSPath & "bin")
        pb.Value = 20
        Startup.SaveAssembly("CyvoFen.DataExtension.Reports.dll", Startup.RSPath & "bin")
        pb.Value = 40
        lblProgressAction.Text = "Installing Configurations..."
        lblProgressAction.Update()
        Startup.InstallConfigs(txtInstallPath.Text, False)
        pb.Value = 80
        lblProgressAction.Text = "Verifying Install"
        lblProgressAction.Update()
        System.Threading.Thread.Sleep(100)
        pb.Value = 90
        Startup.InstallRegistry(txtInstallPath.Text)

        System.Threading.Thread.Sleep(100)
        lblProgressAction.Text = "Completed..."
        pb.Value = 100
        Progress.NextButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.True

    End Sub

    ''' <summary>
    ''' Uses the same fbd dialog as btSelectUpdateDirectory. If the dialog is cancelled, the current
    ''' path is left unchanged.
    ''' </summary>
    Private Sub btBrowseInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBrowseInstall.Click
        With fbd
            If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtInstallPath.Text = .SelectedPath
        End With
    End Sub

    Private Sub RepairUpdateStepOne_BackButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles RepairUpdateStepOne.BackButtonClick
        InstallWizard.SelectedPage = WelcomePage
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' The summary lists both the originally detected install path and the update path the user
    ''' chose. An empty update path keeps the user on this page.
    ''' </summary>
    Private Sub RepairUpdateStepOne_NextButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles RepairUpdateStepOne.NextButtonClick
        If txtUpdateRepairInstallDirectory.Text <> "" Then
            InstallWizard.SelectedPage = UpdateVerify
        Else
            MsgBox("You must supply an installation path.", MsgBoxStyle.Information, "Missing Value")
        End If

        e.Cancel = True
        txtUpdateSettings.Text = "Installation Settings:" & vbCrLf & vbCrLf
        txtUpdateSettings.Text &= "Install Path:" & vbCrLf & Startup.NSRSInstallPath & vbCrLf & vbCrLf
        txtUpdateSettings.Text &= "Update Path:" & vbCrLf & txtUpdateRepairInstallDirectory.Text & vbCrLf & vbCrLf
        txtUpdateSettings.Text &= "Reporting Services Path" & vbCrLf & Startup.RSPath & vbCrLf & vbCrLf
        txtUpdateSettings.Text &= "Reporting Services Instance Name" & vbCrLf & Startup.RSInstanceName & vbCrLf & vbCrLf
        txtUpdateSettings.Text &= "Reporting Services Version" & vbCrLf & Startup.RSVersion
    End Sub

    Private Sub UpdateVerify_BackButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles UpdateVerify.BackButtonClick
        InstallWizard.SelectedPage = RepairUpdateStepOne
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Follows the same sequence as the install handler, but the configs and registry are updated
    ''' from the chosen update directory instead of being freshly installed.
    ''' </summary>
    Private Sub UpdateVerify_NextButtonClick(ByVal sender As Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles UpdateVerify.NextButtonClick
        InstallWizard.SelectedPage = Progress
        e.Cancel = True
        lblProgressAction.Text &= "Updating..."
        pb.Maximum = 100
        pb.Minimum = 0
        System.Threading.Thread.Sleep(100)
        pb.Value = 10
        lblProgressAction.Text = "Copying Files..."
        lblProgressAction.Update()
        Startup.SaveAssembly("CyvoFen.DataExtension.Financials.dll", Startup.RSPath & "bin")
        pb.Value = 20
        Startup.SaveAssembly("CyvoFen.DataExtension.Reports.dll", Startup.RSPath & "bin")
        pb.Value = 40
        lblProgressAction.Text = "Updating Configurations..."
        lblProgressAction.Update()
        Startup.UpdateConfigs(txtUpdateRepairInstallDirectory.Text)
        pb.Value = 80
        lblProgressAction.Text = "Verifying Update"
        lblProgressAction.Update()
        System.Threading.Thread.Sleep(100)
        pb.Value = 90
        Startup.UpdateRegistry(txtUpdateRepairInstallDirectory.Text)

        System.Threading.Thread.Sleep(100)
        lblProgressAction.Text = "Completed..."
        pb.Value = 100
        Progress.NextButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.True

    End Sub

    Private Sub btSelectUpdateDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectUpdateDirectory.Click
        With fbd
            If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtUpdateRepairInstallDirectory.Text = .SelectedPath
        End With
    End Sub

    ''' <summary>
    ''' If the user declines, nothing changes. If they confirm, bClosing suppresses the second
    ''' prompt in RSInstall_Closing, although that handler still blocks closing while the Progress
    ''' page is shown.
    ''' </summary>
    Private Sub InstallWizard_CancelButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles InstallWizard.CancelButtonClick
        If MsgBox("Are you sure you want to abort this operation?", MsgBoxStyle.YesNo, "Confirm Cancel") = MsgBoxResult.Yes Then
            bClosing = True
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' The instance restart runs synchronously with the name from Startup, before the Completed
    ''' page is shown.
    ''' </summary>
    Private Sub Progress_NextButtonClick(ByVal sender As System.Object, ByVal e As ActiproSoftware.Wizard.WizardPageCancelEventArgs) Handles Progress.NextButtonClick
        Call New RestartRS().RestartReportingServices(Startup.RSInstanceName)
        InstallWizard.SelectedPage = CompletedPage
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Closing is always allowed on CompletedPage and always refused on Progress, whatever bClosing
    ''' holds. On every other page, a close the user did not start through Cancel or Finish asks for
    ''' confirmation and is cancelled if they answer No.
    ''' </summary>
    Private Sub RSInstall_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If InstallWizard.SelectedPage Is CompletedPage Then

        ElseIf InstallWizard.SelectedPage Is Progress Then
            e.Cancel = True
        Else
            If Not bClosing Then
                If MsgBox("Are you sure you want to abort this operation?", MsgBoxStyle.YesNo, "Confirm Cancel") = MsgBoxResult.No Then
                    e.Cancel = True
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Finish sets bClosing before closing, so on any page other than Progress the form closes
    ''' without a prompt.
    ''' </summary>
    Private Sub InstallWizard_FinishButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles InstallWizard.FinishButtonClick
        bClosing = True
        Me.Close()
    End Sub
End Class
