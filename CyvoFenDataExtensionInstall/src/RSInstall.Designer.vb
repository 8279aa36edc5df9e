Partial Class RSInstall
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(RSInstall))
        Dim WindowsClassicWizardRenderer1 As ActiproSoftware.Wizard.WindowsClassicWizardRenderer = New ActiproSoftware.Wizard.WindowsClassicWizardRenderer()
        Me.InstallWizard = New ActiproSoftware.Wizard.Wizard()
        Me.WelcomePage = New ActiproSoftware.Wizard.WizardWelcomePage()
        Me.optRemove = New System.Windows.Forms.RadioButton()
        Me.optAdd = New System.Windows.Forms.RadioButton()
        Me.lblClickNext1 = New System.Windows.Forms.Label()
        Me.lblWelcomeText = New System.Windows.Forms.Label()
        Me.lblWizardHeader = New System.Windows.Forms.Label()
        Me.InstallStepOne = New ActiproSoftware.Wizard.WizardPage()
        Me.ckConfigureInstallPermissions = New System.Windows.Forms.CheckBox()
        Me.lblInstallDirectory = New System.Windows.Forms.Label()
        Me.btBrowseInstall = New System.Windows.Forms.Button()
        Me.txtInstallPath = New System.Windows.Forms.TextBox()
        Me.RepairUpdateStepOne = New ActiproSoftware.Wizard.WizardPage()
        Me.ckConfigureRepairPermissions = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btSelectUpdateDirectory = New System.Windows.Forms.Button()
        Me.txtUpdateRepairInstallDirectory = New System.Windows.Forms.TextBox()
        Me.RemoveStepOne = New ActiproSoftware.Wizard.WizardPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.InstallVerify = New ActiproSoftware.Wizard.WizardPage()
        Me.txtInstallSettings = New System.Windows.Forms.TextBox()
        Me.UpdateVerify = New ActiproSoftware.Wizard.WizardPage()
        Me.txtUpdateSettings = New System.Windows.Forms.TextBox()
        Me.Progress = New ActiproSoftware.Wizard.WizardPage()
        Me.lblProgressAction = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.pb = New System.Windows.Forms.ProgressBar()
        Me.CompletedPage = New ActiproSoftware.Wizard.WizardWelcomePage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog()
        CType(Me.InstallWizard, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WelcomePage.SuspendLayout()
        Me.InstallStepOne.SuspendLayout()
        Me.RepairUpdateStepOne.SuspendLayout()
        Me.RemoveStepOne.SuspendLayout()
        Me.InstallVerify.SuspendLayout()
        Me.UpdateVerify.SuspendLayout()
        Me.Progress.SuspendLayout()
        Me.CompletedPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'InstallWizard
        '
        Me.InstallWizard.BackButtonBackColor = System.Drawing.SystemColors.Control
        Me.InstallWizard.CancelButtonBackColor = System.Drawing.SystemColors.Control
        Me.InstallWizard.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InstallWizard.FinishButtonBackColor = System.Drawing.SystemColors.Control
        Me.InstallWizard.HelpButtonBackColor = System.Drawing.SystemColors.Control
        Me.InstallWizard.Location = New System.Drawing.Point(0, 0)
        Me.InstallWizard.Name = "InstallWizard"
        Me.InstallWizard.NextButtonBackColor = System.Drawing.SystemColors.Control
        Me.InstallWizard.Pages.AddRange(New ActiproSoftware.Wizard.WizardPage() {Me.WelcomePage, Me.InstallStepOne, Me.RepairUpdateStepOne, Me.RemoveStepOne, Me.InstallVerify, Me.UpdateVerify, Me.Progress, Me.CompletedPage})
        Me.InstallWizard.Renderer = WindowsClassicWizardRenderer1
        Me.InstallWizard.Size = New System.Drawing.Size(528, 318)
        Me.InstallWizard.TabIndex = 0
        Me.InstallWizard.Text = "Wizard1"
        '
        'WelcomePage
        '
        Me.WelcomePage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WelcomePage.BackColor = System.Drawing.SystemColors.Window
        Me.WelcomePage.Controls.Add(Me.optRemove)
        Me.WelcomePage.Controls.Add(Me.optAdd)
        Me.WelcomePage.Controls.Add(Me.lblClickNext1)
        Me.WelcomePage.Controls.Add(Me.lblWelcomeText)
        Me.WelcomePage.Controls.Add(Me.lblWizardHeader)
        Me.WelcomePage.IsInteriorPage = False
        Me.WelcomePage.Location = New System.Drawing.Point(0, 0)
        Me.WelcomePage.Name = "WelcomePage"
        Me.WelcomePage.PageCaption = ""
        Me.WelcomePage.PageDescription = ""
        Me.WelcomePage.Size = New System.Drawing.Size(528, 279)
        Me.WelcomePage.TabIndex = 0
        Me.WelcomePage.WatermarkImage = CType(resources.GetObject("WelcomePage.WatermarkImage"), System.Drawing.Image)
        Me.WelcomePage.WatermarkImageLocation = New System.Drawing.Point(18, 18)
        '
        'optRemove
        '
        Me.optRemove.Location = New System.Drawing.Point(176, 152)
        Me.optRemove.Name = "optRemove"
        Me.optRemove.Size = New System.Drawing.Size(328, 16)
        Me.optRemove.TabIndex = 4
        Me.optRemove.Text = "Un-Install"
        '
        'optAdd
        '
        Me.optAdd.Location = New System.Drawing.Point(176, 128)
        Me.optAdd.Name = "optAdd"
        Me.optAdd.Size = New System.Drawing.Size(328, 16)
        Me.optAdd.TabIndex = 3
        Me.optAdd.Text = "Update/Repair Current Installation"
        '
        'lblClickNext1
        '
        Me.lblClickNext1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblClickNext1.AutoSize = True
        Me.lblClickNext1.Location = New System.Drawing.Point(178, 248)
        Me.lblClickNext1.Name = "lblClickNext1"
        Me.lblClickNext1.Size = New System.Drawing.Size(121, 16)
        Me.lblClickNext1.TabIndex = 2
        Me.lblClickNext1.Text = "To continue, click Next."
        '
        'lblWelcomeText
        '
        Me.lblWelcomeText.Location = New System.Drawing.Point(176, 64)
        Me.lblWelcomeText.Name = "lblWelcomeText"
        Me.lblWelcomeText.Size = New System.Drawing.Size(316, 48)
        Me.lblWelcomeText.TabIndex = 1
        Me.lblWelcomeText.Text = "Please select an option below to perform."
        '
        'lblWizardHeader
        '
        Me.lblWizardHeader.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblWizardHeader.Location = New System.Drawing.Point(176, 13)
        Me.lblWizardHeader.Name = "lblWizardHeader"
        Me.lblWizardHeader.Size = New System.Drawing.Size(344, 55)
        Me.lblWizardHeader.TabIndex = 0
        Me.lblWizardHeader.Text = "Welcome to the CyvoFen Reporting Services Extension Wizard"
        '
        'InstallStepOne
        '
        Me.InstallStepOne.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InstallStepOne.Controls.Add(Me.ckConfigureInstallPermissions)
        Me.InstallStepOne.Controls.Add(Me.lblInstallDirectory)
        Me.InstallStepOne.Controls.Add(Me.btBrowseInstall)
        Me.InstallStepOne.Controls.Add(Me.txtInstallPath)
        Me.InstallStepOne.Location = New System.Drawing.Point(16, 76)
        Me.InstallStepOne.Name = "InstallStepOne"
        Me.InstallStepOne.PageCaption = "Installing CyvoFen Extensions"
        Me.InstallStepOne.PageDescription = "Please choose your settings below."
        Me.InstallStepOne.PageTitleBarText = "Installation"
        Me.InstallStepOne.Size = New System.Drawing.Size(496, 187)
        Me.InstallStepOne.TabIndex = 1
        '
        'ckConfigureInstallPermissions
        '
        Me.ckConfigureInstallPermissions.Location = New System.Drawing.Point(32, 48)
        Me.ckConfigureInstallPermissions.Name = "ckConfigureInstallPermissions"
        Me.ckConfigureInstallPermissions.Size = New System.Drawing.Size(280, 16)
        Me.ckConfigureInstallPermissions.TabIndex = 3
        Me.ckConfigureInstallPermissions.Text = "Automatically Configure Permissions"
        Me.ckConfigureInstallPermissions.Visible = False
        '
        'lblInstallDirectory
        '
        Me.lblInstallDirectory.Location = New System.Drawing.Point(32, 0)
        Me.lblInstallDirectory.Name = "lblInstallDirectory"
        Me.lblInstallDirectory.Size = New System.Drawing.Size(248, 16)
        Me.lblInstallDirectory.TabIndex = 2
        Me.lblInstallDirectory.Text = "Installation Directory"
        '
        'btBrowseInstall
        '
        Me.btBrowseInstall.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btBrowseInstall.Location = New System.Drawing.Point(368, 16)
        Me.btBrowseInstall.Name = "btBrowseInstall"
        Me.btBrowseInstall.Size = New System.Drawing.Size(80, 20)
        Me.btBrowseInstall.TabIndex = 1
        Me.btBrowseInstall.Text = "Browse"
        '
        'txtInstallPath
        '
        Me.txtInstallPath.Location = New System.Drawing.Point(32, 16)
        Me.txtInstallPath.Name = "txtInstallPath"
        Me.txtInstallPath.Size = New System.Drawing.Size(328, 20)
        Me.txtInstallPath.TabIndex = 0
        Me.txtInstallPath.Text = ""
        '
        'RepairUpdateStepOne
        '
        Me.RepairUpdateStepOne.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RepairUpdateStepOne.Controls.Add(Me.ckConfigureRepairPermissions)
        Me.RepairUpdateStepOne.Controls.Add(Me.Label3)
        Me.RepairUpdateStepOne.Controls.Add(Me.btSelectUpdateDirectory)
        Me.RepairUpdateStepOne.Controls.Add(Me.txtUpdateRepairInstallDirectory)
        Me.RepairUpdateStepOne.Location = New System.Drawing.Point(16, 76)
        Me.RepairUpdateStepOne.Name = "RepairUpdateStepOne"
        Me.RepairUpdateStepOne.PageCaption = "Repair/Update Your Installation"
        Me.RepairUpdateStepOne.PageDescription = "Please choose the options below to repair/update."
        Me.RepairUpdateStepOne.PageTitleBarText = "Repair/Update Installation"
        Me.RepairUpdateStepOne.Size = New System.Drawing.Size(496, 187)
        Me.RepairUpdateStepOne.TabIndex = 2
        '
        'ckConfigureRepairPermissions
        '
        Me.ckConfigureRepairPermissions.Location = New System.Drawing.Point(32, 48)
        Me.ckConfigureRepairPermissions.Name = "ckConfigureRepairPermissions"
        Me.ckConfigureRepairPermissions.Size = New System.Drawing.Size(280, 16)
        Me.ckConfigureRepairPermissions.TabIndex = 7
        Me.ckConfigureRepairPermissions.Text = "Automatically Re-Configure Permissions"
        Me.ckConfigureRepairPermissions.Visible = False
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(32, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(248, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Installation Directory"
        '
        'btSelectUpdateDirectory
        '
        Me.btSelectUpdateDirectory.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSelectUpdateDirectory.Location = New System.Drawing.Point(368, 16)
        Me.btSelectUpdateDirectory.Name = "btSelectUpdateDirectory"
        Me.btSelectUpdateDirectory.Size = New System.Drawing.Size(80, 20)
        Me.btSelectUpdateDirectory.TabIndex = 5
        Me.btSelectUpdateDirectory.Text = "Browse"
        '
        'txtUpdateRepairInstallDirectory
        '
        Me.txtUpdateRepairInstallDirectory.Location = New System.Drawing.Point(32, 16)
        Me.txtUpdateRepairInstallDirectory.Name = "txtUpdateRepairInstallDirectory"
        Me.txtUpdateRepairInstallDirectory.Size = New System.Drawing.Size(328, 20)
        Me.txtUpdateRepairInstallDirectory.TabIndex = 4
        Me.txtUpdateRepairInstallDirectory.Text = ""
        '
        'RemoveStepOne
        '
        Me.RemoveStepOne.Controls.Add(Me.Label4)
        Me.RemoveStepOne.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RemoveStepOne.HelpButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.RemoveStepOne.Location = New System.Drawing.Point(16, 76)
        Me.RemoveStepOne.Name = "RemoveStepOne"
        Me.RemoveStepOne.PageCaption = "Uninstall CyvoFen Extensions"
        Me.RemoveStepOne.PageDescription = "Please verify the below settings."
        Me.RemoveStepOne.PageTitleBarText = "Uninstall."
        Me.RemoveStepOne.Size = New System.Drawing.Size(496, 187)
        Me.RemoveStepOne.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(32, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(416, 176)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "By Clicking Next you will be removing the CyvoFen Extension Support from your R" & _
            "eporting Services."
        '
        'InstallVerify
        '
        Me.InstallVerify.Controls.Add(Me.txtInstallSettings)
        Me.InstallVerify.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InstallVerify.HelpButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.InstallVerify.Location = New System.Drawing.Point(16, 76)
        Me.InstallVerify.Name = "InstallVerify"
        Me.InstallVerify.PageCaption = "Verify Installation"
        Me.InstallVerify.PageDescription = "Please review the following settings."
        Me.InstallVerify.PageTitleBarText = "Verify Installation"
        Me.InstallVerify.Size = New System.Drawing.Size(496, 187)
        Me.InstallVerify.TabIndex = 5
        '
        'txtInstallSettings
        '
        Me.txtInstallSettings.AcceptsReturn = True
        Me.txtInstallSettings.AcceptsTab = True
        Me.txtInstallSettings.Location = New System.Drawing.Point(32, 0)
        Me.txtInstallSettings.Multiline = True
        Me.txtInstallSettings.Name = "txtInstallSettings"
        Me.txtInstallSettings.ReadOnly = True
        Me.txtInstallSettings.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtInstallSettings.Size = New System.Drawing.Size(432, 184)
        Me.txtInstallSettings.TabIndex = 0
        Me.txtInstallSettings.Text = ""
        Me.txtInstallSettings.WordWrap = False
        '
        'UpdateVerify
        '
        Me.UpdateVerify.Controls.Add(Me.txtUpdateSettings)
        Me.UpdateVerify.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UpdateVerify.HelpButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.UpdateVerify.Location = New System.Drawing.Point(16, 76)
        Me.UpdateVerify.Name = "UpdateVerify"
        Me.UpdateVerify.PageCaption = "Verify Update/Repair"
        Me.UpdateVerify.PageDescription = "Please review the following settings."
        Me.UpdateVerify.PageTitleBarText = "Verify Update/Repair"
        Me.UpdateVerify.Size = New System.Drawing.Size(496, 187)
        Me.UpdateVerify.TabIndex = 6
        '
        'txtUpdateSettings
        '
        Me.txtUpdateSettings.AcceptsReturn = True
        Me.txtUpdateSettings.AcceptsTab = True
        Me.txtUpdateSettings.Location = New System.Drawing.Point(32, 0)
        Me.txtUpdateSettings.Multiline = True
        Me.txtUpdateSettings.Name = "txtUpdateSettings"
        Me.txtUpdateSettings.ReadOnly = True
        Me.txtUpdateSettings.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtUpdateSettings.Size = New System.Drawing.Size(432, 184)
        Me.txtUpdateSettings.TabIndex = 1
        Me.txtUpdateSettings.Text = ""
        Me.txtUpdateSettings.WordWrap = False
        '
        'Progress
        '
        Me.Progress.BackButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.Progress.CancelButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.Progress.Controls.Add(Me.lblProgressAction)
        Me.Progress.Controls.Add(Me.Label5)
        Me.Progress.Controls.Add(Me.pb)
        Me.Progress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Progress.HelpButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.Progress.Location = New System.Drawing.Point(16, 76)
        Me.Progress.Name = "Progress"
        Me.Progress.NextButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.Progress.PageCaption = "Progress"
        Me.Progress.PageDescription = "Once completed, click next."
        Me.Progress.PageTitleBarText = "Progress"
        Me.Progress.Size = New System.Drawing.Size(496, 187)
        Me.Progress.TabIndex = 7
        Me.Progress.Text = "Progress"
        '
        'lblProgressAction
        '
        Me.lblProgressAction.Location = New System.Drawing.Point(112, 8)
        Me.lblProgressAction.Name = "lblProgressAction"
        Me.lblProgressAction.Size = New System.Drawing.Size(336, 16)
        Me.lblProgressAction.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(40, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 16)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Current Action:"
        '
        'pb
        '
        Me.pb.Location = New System.Drawing.Point(40, 24)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(416, 16)
        Me.pb.TabIndex = 0
        '
        'CompletedPage
        '
        Me.CompletedPage.BackColor = System.Drawing.SystemColors.Window
        Me.CompletedPage.CancelButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.CompletedPage.Controls.Add(Me.Label2)
        Me.CompletedPage.Controls.Add(Me.Label1)
        Me.CompletedPage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CompletedPage.HelpButtonEnabled = ActiproSoftware.Wizard.WizardButtonEnabledDefault.False
        Me.CompletedPage.IsInteriorPage = False
        Me.CompletedPage.Location = New System.Drawing.Point(0, 0)
        Me.CompletedPage.Name = "CompletedPage"
        Me.CompletedPage.PageCaption = ""
        Me.CompletedPage.PageDescription = ""
        Me.CompletedPage.PageTitleBarText = "Finished"
        Me.CompletedPage.Size = New System.Drawing.Size(528, 279)
        Me.CompletedPage.TabIndex = 4
        Me.CompletedPage.WatermarkImage = CType(resources.GetObject("CompletedPage.WatermarkImage"), System.Drawing.Image)
        Me.CompletedPage.WatermarkImageLocation = New System.Drawing.Point(18, 18)
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(176, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(328, 184)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "You have now completed the CyvoFen Extension for Reporting Services.  Please cl" & _
            "ick on the Finish button to exit this setup application."
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(176, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(304, 55)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Completed"
        '
        'fbd
        '
        Me.fbd.Description = "Select Install Directory"
        Me.fbd.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'RSInstall
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(528, 318)
        Me.Controls.Add(Me.InstallWizard)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "RSInstall"
        Me.Text = "Install CyvoFen Reporting Service Extension"
        CType(Me.InstallWizard, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WelcomePage.ResumeLayout(False)
        Me.InstallStepOne.ResumeLayout(False)
        Me.RepairUpdateStepOne.ResumeLayout(False)
        Me.RemoveStepOne.ResumeLayout(False)
        Me.InstallVerify.ResumeLayout(False)
        Me.UpdateVerify.ResumeLayout(False)
        Me.Progress.ResumeLayout(False)
        Me.CompletedPage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents optAdd As System.Windows.Forms.RadioButton
    Friend WithEvents optRemove As System.Windows.Forms.RadioButton
    Friend WithEvents WelcomePage As ActiproSoftware.Wizard.WizardWelcomePage
    Friend WithEvents lblClickNext1 As System.Windows.Forms.Label
    Friend WithEvents lblWelcomeText As System.Windows.Forms.Label
    Friend WithEvents lblWizardHeader As System.Windows.Forms.Label
    Friend WithEvents InstallWizard As ActiproSoftware.Wizard.Wizard
    Friend WithEvents InstallStepOne As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents txtUpdateRepairInstallDirectory As System.Windows.Forms.TextBox
    Friend WithEvents RepairUpdateStepOne As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents RemoveStepOne As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtUpdateSettings As System.Windows.Forms.TextBox
    Friend WithEvents CompletedPage As ActiproSoftware.Wizard.WizardWelcomePage
    Friend WithEvents btBrowseInstall As System.Windows.Forms.Button
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btSelectUpdateDirectory As System.Windows.Forms.Button
    Friend WithEvents lblInstallDirectory As System.Windows.Forms.Label
    Friend WithEvents txtInstallPath As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ckConfigureRepairPermissions As System.Windows.Forms.CheckBox
    Friend WithEvents ckConfigureInstallPermissions As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents InstallVerify As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents UpdateVerify As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents Progress As ActiproSoftware.Wizard.WizardPage
    Friend WithEvents txtInstallSettings As System.Windows.Forms.TextBox
    Friend WithEvents pb As System.Windows.Forms.ProgressBar
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblProgressAction As System.Windows.Forms.Label
End Class
