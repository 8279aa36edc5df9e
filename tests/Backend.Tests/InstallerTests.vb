' The installer's jobs as a user runs them: the installer's Main runs through ExecuteAssembly (so it
' is the entry assembly and carries the extensions it copies out), and a timer clicks through the
' wizard, answers its message boxes and presses Done on the restart dialog. Each test has its own
' report server folder; mono's registry lives in a temp folder of the test run.

Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Used twice: on LocalMachine it gives the service name, and on CurrentUser it holds the
    ''' installer's recorded path that Recorded reads.
    ''' </summary>
    Private Const Services As String = "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer"
    ''' <summary>
    ''' Holds the config file path and the optional SP1Installed flag.
    ''' </summary>
    Private Const RS80 As String = "SOFTWARE\Microsoft\Microsoft SQL Server\80\Reporting Services"
    ''' <summary>
    ''' One root for the whole run, shared by every instance; the static constructor puts mono's
    ''' registry stores under it, and each test adds its own random folder beneath.
    ''' </summary>
    Private Shared ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "InstallerTests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The tests expect its lines to be exactly a stop and then a start of ReportServer; it is
    ''' deleted before each test so that only that test's lines are read.
    ''' </summary>
    Private Shared ReadOnly NetLog As String = Path.Combine(Temp, "registry", "net.log")
    ''' <summary>
    ''' Order matters: index 0 pairs with the Financials assembly and 1 with Reports in
    ''' AssertInstalled.
    ''' </summary>
    Private Shared ReadOnly Dlls As String() = {"CyvoFen.DataExtension.Financials.dll", "CyvoFen.DataExtension.Reports.dll"}

    ''' <summary>
    ''' A new ReportServer folder for each instance, and xUnit builds one instance per test.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Temp, Guid.NewGuid().ToString("N"), "ReportServer")
    ''' <summary>
    ''' Backslash form with a trailing backslash, as Startup.RSPath is compared against it; for
    ''' example /tmp/a/b/ReportServer becomes \tmp\a\b\ReportServer\.
    ''' </summary>
    Private ReadOnly RSPath As String = Folder.Replace("/", "\") & "\"
    ''' <summary>
    ''' Wizard actions run in order; a step that returns False stays at the head and is tried again
    ''' on a later tick.
    ''' </summary>
    Private ReadOnly Steps As New Queue(Of Func(Of Form, Boolean))
    Private ReadOnly Messages As New List(Of String)
    Private ReadOnly Notes As New List(Of String)
    ''' <summary>
    ''' Given to every message box; Yes unless a Reply step changes it.
    ''' </summary>
    Private Answer As MsgBoxResult = MsgBoxResult.Yes
    ''' <summary>
    ''' WizardShown is set once the installer form is visible; Stepping stops a second step being
    ''' posted while one is still pending.
    ''' </summary>
    Private WizardShown, Stepping As Boolean
    ''' <summary>
    ''' Counts ticks spent on a restart dialog whose Done is disabled; 600 ticks of 100 ms make the
    ''' minute.
    ''' </summary>
    Private Waited As Integer
    Private WithEvents Clock As New Timer With {.Interval = 100}

    ' Mono reads MONO_REGISTRY_PATH (LocalMachine) once, and HOME (CurrentUser) at start-up, so the
    ' user store is pointed at the temp folder through its field. net.exe comes from stubs/ReportServer.
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Temp, "registry"))
        Dim Store As Type = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        Store.GetField("machine_store", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Path.Combine(Temp, "registry"))
        Store.GetField("user_store", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Path.Combine(Temp, "user"))
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test's base directory until the stub is found; TrimEnd drops a
        ' trailing slash so GetDirectoryName moves up one level rather than only stripping it.
        Do Until File.Exists(Path.Combine(Root, "stubs", "ReportServer", "net.exe"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        ' Prepended with the Unix separator ':' so this net.exe is found before any other on PATH.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "ReportServer") & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' A control written from another thread than its own throws.
        Control.CheckForIllegalCrossThreadCalls = True
    End Sub

    Public Sub New()
        ' The installer copies the assemblies into bin, and the tests list its files.
        Directory.CreateDirectory(Path.Combine(Folder, "bin"))
        ' A minimal config whose empty Data element receives the Extension entries.
        File.WriteAllText(Path.Combine(Folder, "RSReportServer.config"), "<Configuration><Extensions><Data /></Extensions></Configuration>")
        ' An outer FirstMatchCodeGroup holding an inner one, the shape AssertInstalled searches
        ' for named groups under.
        File.WriteAllText(Path.Combine(Folder, "rssrvpolicy.config"), "<configuration><mscorlib><security><policy><PolicyLevel><CodeGroup class=""FirstMatchCodeGroup"">" &
                          "<CodeGroup class=""FirstMatchCodeGroup"" /></CodeGroup></PolicyLevel></policy></security></mscorlib></configuration>")
        ' The registry folder is shared by the whole run, so keys left by an earlier test are
        ' cleared; False means no error when a key is absent.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft", False)
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM", False)
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Microsoft", False)
        File.Delete(NetLog)
        ' From here every tick watches the installer's forms during Run.
        Clock.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the timer so it cannot tick into the next test.
        Clock.Dispose()
    End Sub

    ' ---- Jobs ----

    <Theory>
    <InlineData(False, True, "9.00.1399.00", "You don't seem to have SQL Server Installed, please verify your installation.")>
    <InlineData(True, False, "", "You do not have Reporting Services Installed.")>
    <InlineData(True, True, "8.00.743", "You do not have Service Pack One Installed for Microsoft Reporting Services." & vbCrLf & "Setup will now quit.")>
    Public Sub StartUpChecksShowTheirMessageAndNoWizard(ByVal Sql As Boolean, ByVal RS As Boolean, ByVal Version As String, ByVal Message As String)
        Machine(Sql, RS, Version)
        Run()
        ' Exactly one message box, and the wizard never became visible.
        Assert.Equal({Message}, Messages)
        Assert.False(WizardShown)
    End Sub

    <Fact>
    Public Sub FreshInstallCopiesRegistersRecordsAndRestarts()
        Machine()
        ' Four Next clicks walk the pages and Finish starts the work; the restart dialog's Done is
        ' pressed by the tick.
        Run(Click("Next"), Click("Next"), Click("Next"), Click("Next"), Click("Finish"))
        Assert.Empty(Messages)
        ' A fresh install records the report server folder itself as its path.
        AssertInstalled(RSPath)
    End Sub

    <Fact>
    Public Sub RepairUpdateRecopiesRewritesTheUrlsAndRecordsTheNewPath()
        Machine()
        Installed()
        ' Typing before the second Next sets the repair directory, which is recorded, while the
        ' policy Urls must still point at RSPath's bin.
        Run(Click("Next"), Type("txtUpdateRepairInstallDirectory", "\opt\extensions"), Click("Next"), Click("Next"), Click("Next"), Click("Finish"))
        AssertInstalled("\opt\extensions")
    End Sub

    <Fact>
    Public Sub UnInstallRemovesEntriesGroupsAssembliesAndTheRecordedPath()
        Machine()
        Installed()
        ' Removal is chosen on the first page before the Next clicks.
        Run(Check("optRemove"), Click("Next"), Click("Next"), Click("Next"), Click("Finish"))
        ' The two counts are summed: zero means no Extension entry and no named CodeGroup remain.
        Assert.Equal(0, Count(Config, "//Extension") + Count(Policy, "//CodeGroup[@Name]"))
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "bin")))
        Assert.Null(Recorded())
        Assert.Equal({"stop ReportServer", "start ReportServer"}, File.ReadAllLines(NetLog))
    End Sub

    <Fact>
    Public Sub EmptyInstallPathKeepsTheUserOnThePage()
        Machine()
        ' Note records the page after the failed Next, showing the wizard stayed put; Cancel then
        ' asks to abort and is answered Yes.
        Run(Click("Next"), Type("txtInstallPath", ""), Click("Next"), Note(), Click("Cancel"))
        Assert.Equal({"You must supply an installation path.", "Are you sure you want to abort this operation?"}, Messages)
        Assert.Equal({"InstallStepOne"}, Notes)
        Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "bin")))
    End Sub

    <Fact>
    Public Sub CancelAsksForConfirmation()
        Machine()
        ' The first Cancel, answered No, leaves the wizard on its welcome page; Reply switches the
        ' answer to Yes before the second Cancel ends the run.
        Run(Reply(MsgBoxResult.No), Click("Cancel"), Note(), Reply(MsgBoxResult.Yes), Click("Cancel"))
        Assert.Equal({"Are you sure you want to abort this operation?", "Are you sure you want to abort this operation?"}, Messages)
        Assert.Equal({"WelcomePage"}, Notes)
    End Sub

    ' ---- Rules beneath ----

    <Fact>
    Public Sub LoadSettingsDerivesThePathsFromTheRegistry()
        Machine()
        ' Cancelling at once suffices, as Startup's fields are already filled when the wizard
        ' shows.
        Run(Click("Cancel"))
        ' SQLPath gains MSSQL and a trailing backslash, RSPath is the folder of RSConfigFilePath,
        ' the install path defaults to RSPath when nothing is recorded, and the instance name
        ' comes from the service key.
        Assert.Equal({RSPath & "MSSQL\", RSPath, RSPath, "ReportServer"}, {Startup.SQLPath, Startup.RSPath, Startup.NSRSInstallPath, Startup.RSInstanceName})
        Assert.False(Startup.IsInstalled)
        ' The instance key's SQLPath overrides the config path: its last segment gives way to ReportServer\.
        Reg("SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\RS", "MSSQLSERVER", "MSRS.1")
        Reg("SOFTWARE\Microsoft\Microsoft SQL Server\MSRS.1\Setup", "SQLPath", "\srv\MSRS\Reporting Services")
        ' A second run re-reads the registry, and Machine's keys are still there.
        Run(Click("Cancel"))
        Assert.Equal("\srv\MSRS\ReportServer\", Startup.RSPath)
    End Sub

    <Theory>
    <InlineData("9.00.1399.00", Nothing, True)>
    <InlineData("8.00.743", Nothing, False)>
    <InlineData("8.00.743", "True", True)>
    <InlineData("9.00.1399.00", "False", False)>
    Public Sub ServicePackOneComesFromItsFlagElseAVersionAboveEight(ByVal Version As String, ByVal SP1 As String, ByVal Passes As Boolean)
        ' With SP1 Nothing no flag is written, so the version decides; a flag overrides the
        ' version in either direction.
        Machine(Version:=Version, SP1:=SP1)
        Run(Click("Cancel"))
        Assert.Equal(Passes, Startup.RSServicePackOne)
        ' The wizard shows only when the Service Pack One check passes.
        Assert.Equal(Passes, WizardShown)
    End Sub

    <Theory>
    <InlineData(True, "Repair/Update Custom Extensions")>
    <InlineData(False, "Install Custom Extensions")>
    Public Sub StartingAgainRepairsWhileTheAssembliesAreThere(ByVal Present As Boolean, ByVal Offer As String)
        Machine()
        Installed()
        ' Removing only the Reports assembly is enough for a fresh install to be offered.
        If Not Present Then File.Delete(Path.Combine(Folder, "bin", Dlls(1)))
        ' The optAdd option's text names the action on offer.
        Run(Note("optAdd"), Click("Cancel"))
        Assert.Equal({Offer}, Notes)
        ' The path recorded by Installed is loaded in both cases.
        Assert.Equal("\old\path\", Startup.NSRSInstallPath)
    End Sub

    <Fact>
    Public Sub RemovalWithNothingInstalledChangesNothing()
        Machine()
        ' Set by hand, since no Run loads the settings in this test.
        Startup.RSPath = RSPath
        ' Both files joined as text, compared byte for byte after the removals.
        Dim Before As String = File.ReadAllText(Config) & File.ReadAllText(Policy)
        Startup.UnInstallConfigs()
        Startup.DeleteAssemblies()
        Startup.DeleteRegistry()
        Assert.Equal(Before, File.ReadAllText(Config) & File.ReadAllText(Policy))
        Assert.Null(Recorded())
    End Sub

    ' ---- The report server and its registry ----

    Private ReadOnly Property Config As String
        Get
            Return Path.Combine(Folder, "RSReportServer.config")
        End Get
    End Property

    Private ReadOnly Property Policy As String
        Get
            Return Path.Combine(Folder, "rssrvpolicy.config")
        End Get
    End Property

    Private Shared Sub Reg(ByVal Key As String, ByVal Name As String, ByVal Value As String)
        Using Opened As RegistryKey = Registry.LocalMachine.CreateSubKey(Key)
            Opened.SetValue(Name, Value)
        End Using
    End Sub

    ''' <summary>
    ''' The defaults describe a machine that passes every check: SQL Server, Reporting Services
    ''' 9.00.1399.00 and no SP1 flag.
    ''' </summary>
    Private Sub Machine(Optional ByVal Sql As Boolean = True, Optional ByVal RS As Boolean = True, Optional ByVal Version As String = "9.00.1399.00", Optional ByVal SP1 As String = Nothing)
        ' Stored without a trailing backslash; LoadSettings is expected to give it back with one.
        If Sql Then Reg("SOFTWARE\Microsoft\MSSQLServer\Setup", "SQLPath", RSPath & "MSSQL")
        ' Without Reporting Services none of the keys below exist, not even the service.
        If Not RS Then Return
        Reg(RS80, "RSConfigFilePath", RSPath & "RSReportServer.config")
        Reg("SOFTWARE\Microsoft\Microsoft SQL Server\Reporting Services", "Version", Version)
        If SP1 IsNot Nothing Then Reg(RS80, "SP1Installed", SP1)
        ' ReportServer is the name that reaches net stop and start in the log.
        Reg(Services, "Name", "ReportServer")
        Reg("SYSTEM\CurrentControlSet\Services\ReportServer", "DisplayName", "Report Server")
    End Sub

    ' An earlier install: its entries and groups (with stale Urls), old assemblies and a recorded path.
    Private Sub Installed()
        ' The installer's helpers are called directly here, so the path they use is set first.
        Startup.RSPath = RSPath
        Startup.InstallConfigs(RSPath, False)
        For Each Group As String In {"NSFDataSetExtensionGroup", "NSRDataSetExtensionGroup"}
            Startup.SetConfigValue(RSPath & "rssrvpolicy.config", "//CodeGroup[@Name='" & Group & "']/IMembershipCondition", "Url", "file://old")
        Next
        For Each Dll As String In Dlls
            ' The text "old" differs from the built assemblies, so the byte comparison proves a
            ' recopy.
            File.WriteAllText(Path.Combine(Folder, "bin", Dll), "old")
        Next
        Startup.InstallRegistry("\old\path\")
    End Sub

    Private Sub AssertInstalled(ByVal Recorded As String)
        Dim Built As String() = {GetType(CyvoFen.DataExtension.Financials.DSXConnection).Assembly.Location, GetType(CyvoFen.DataExtension.Reports.DSXConnection).Assembly.Location}
        For i As Integer = 0 To 1
            Assert.Equal(File.ReadAllBytes(Built(i)), File.ReadAllBytes(Path.Combine(Folder, "bin", Dlls(i))))
            ' For example CyvoFen.DataExtension.Financials.dll splits to Financials, and its first
            ' letter gives the entry NSFDATASET and the group NSFDataSetExtensionGroup.
            Dim Name As String = Dlls(i).Split("."c)(2)
            Dim Entry As XmlNodeList = Load(Config).SelectNodes("//Configuration/Extensions/Data/Extension[@Name='NS" & Name(0) & "DATASET']")
            Assert.Equal("CyvoFen.DataExtension." & Name & ".DSXConnection,CyvoFen.DataExtension." & Name, Assert.Single(Entry.Cast(Of XmlElement)).GetAttribute("Type"))
            Dim Group As XmlNodeList = Load(Policy).SelectNodes("//CodeGroup[@class='FirstMatchCodeGroup']/CodeGroup[@Name='NS" & Name(0) & "DataSetExtensionGroup' and @PermissionSetName='FullTrust']/IMembershipCondition")
            ' The Url comes from RSPath, not from the recorded path, so a repair into another
            ' directory still points at the server's bin.
            Assert.Equal("file://" & RSPath & "bin\" & Dlls(i), Assert.Single(Group.Cast(Of XmlElement)).GetAttribute("Url"))
        Next
        ' Me is needed because the parameter named Recorded hides the function.
        Assert.Equal(Recorded, Me.Recorded())
        Assert.Equal({"stop ReportServer", "start ReportServer"}, File.ReadAllLines(NetLog))
    End Sub

    Private Shared Function Load(ByVal File As String) As XmlDocument
        Dim Document As New XmlDocument
        Document.Load(File)
        Return Document
    End Function

    Private Shared Function Count(ByVal File As String, ByVal XPath As String) As Integer
        Return Load(File).SelectNodes(XPath).Count
    End Function

    Private Shared Function Recorded() As Object
        Using Opened As RegistryKey = Registry.CurrentUser.OpenSubKey(Services)
            ' The null-conditional call gives Nothing when the key is absent, so a missing key and
            ' a missing value both read as Nothing.
            Return Opened?.GetValue("CyvoFenExtension")
        End Using
    End Function

    ' ---- The user: runs the installer and works the wizard step by step ----

    Private Sub Run(ByVal ParamArray Actions As Func(Of Form, Boolean)())
        ' Queued before the installer starts, since ExecuteAssembly blocks until its Main returns.
        Array.ForEach(Actions, AddressOf Steps.Enqueue)
        AppDomain.CurrentDomain.ExecuteAssembly(GetType(RSInstall).Assembly.Location)
    End Sub

    ' Message boxes are answered and the restart dialog's Done pressed at once, even while a step
    ' waits on them (a step runs outside the tick, for mono's timer does not tick inside its own
    ' handler); the wizard's next step runs once the one before it has returned. A restart dialog
    ' whose Done stays disabled for a minute is closed, so its test fails instead of hanging.
    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        ' A snapshot, since answering or clicking can close forms while the loop runs.
        For Each Open As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Open.GetType().Name = "MessageBoxForm" Then
                ' The text is read from the private msgbox_text field of mono's message box form.
                Messages.Add(CStr(Open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Open)))
                ' Setting DialogResult closes the modal box with that answer; the MsgBoxResult and
                ' DialogResult values match, so Yes maps to Yes.
                Open.DialogResult = CType(Answer, DialogResult)
            ElseIf TypeOf Open Is RestartRS AndAlso Open.Controls("btOK").Enabled Then
                CType(Open.Controls("btOK"), Button).PerformClick()
            ElseIf TypeOf Open Is RestartRS Then
                Waited += 1
                If Waited = 600 Then Open.Close()
            ElseIf TypeOf Open Is RSInstall AndAlso Not Stepping AndAlso Open.Visible Then
                WizardShown = True
                If Steps.Count = 0 Then Continue For
                Stepping = True
                Dim Wizard As Form = Open
                ' BeginInvoke runs the step after this tick returns, since a step may open a modal
                ' box and the timer would not tick inside its own handler.
                Wizard.BeginInvoke(New Action(Sub()
                                                  ' Peek, then Dequeue only on True: a step that is
                                                  ' not ready stays first in the queue.
                                                  If Steps.Peek()(Wizard) Then Steps.Dequeue()
                                                  Stepping = False
                                              End Sub))
            End If
        Next
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal Wizard As Form, ByVal Name As String) As T
        ' Searches all nested controls; a name that matches nothing throws, failing the test.
        Return CType(Wizard.Controls.Find(Name, True)(0), T)
    End Function

    Private Shared Function Click(ByVal Name As String) As Func(Of Form, Boolean)
        Return Function(Wizard)
                   Dim Pressed As Button = Find(Of Button)(Wizard, Name)
                   ' A disabled button means the page is not ready yet; False retries on a later
                   ' tick.
                   If Not Pressed.Enabled Then Return False
                   Pressed.PerformClick()
                   Return True
               End Function
    End Function

    Private Shared Function Type(ByVal Name As String, ByVal Text As String) As Func(Of Form, Boolean)
        Return Function(Wizard)
                   Find(Of TextBox)(Wizard, Name).Text = Text
                   Return True
               End Function
    End Function

    Private Shared Function Check(ByVal Name As String) As Func(Of Form, Boolean)
        Return Function(Wizard)
                   Find(Of RadioButton)(Wizard, Name).Checked = True
                   Return True
               End Function
    End Function

    Private Function Reply(ByVal Result As MsgBoxResult) As Func(Of Form, Boolean)
        Return Function(Wizard)
                   ' Affects only message boxes shown after this step.
                   Answer = Result
                   Return True
               End Function
    End Function

    ''' <summary>Notes a control's text, or without a name the page showing.</summary>
    Private Function Note(Optional ByVal Name As String = Nothing) As Func(Of Form, Boolean)
        Return Function(Wizard)
                   ' Without a name, the selected page's Name comes from the wizard control
                   ' InstallWizard; otherwise the named control's Text is taken.
                   Notes.Add(If(Name Is Nothing, Find(Of ActiproSoftware.Wizard.Wizard)(Wizard, "InstallWizard").SelectedPage.Name, Find(Of Control)(Wizard, Name).Text))
                   Return True
               End Function
    End Function

End Class
