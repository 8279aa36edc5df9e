' Installs two report data extension assemblies into a Reporting Services server and registers
' them in the server's configuration files. Main calls LoadSettings to fill the module-level path,
' version and install-state fields from the registry. It then checks that SQL Server, Reporting
' Services and service pack one were found before showing the RSInstall dialog. The remaining
' public routines do the install steps: copying embedded assemblies to disk, recording or removing
' the install path in the current user's registry, and editing RSReportServer.config and
' rssrvpolicy.config through small XPath helpers. Each XML helper loads its file, changes one
' thing and saves it, so every call is a separate read-modify-write on disk.
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml

Module Startup

    ''' <summary>
    ''' SQL Server setup folder with a trailing backslash, or empty when the registry has no entry;
    ''' Main stops if it stays empty.
    ''' </summary>
    Public SQLPath As String = ""
    ''' <summary>
    ''' Report server folder with a trailing backslash; every config and bin path in this module is
    ''' built by appending a relative name to it.
    ''' </summary>
    Public RSPath As String = ""
    Public RSInstanceName As String = "ReportServer"
    ''' <summary>
    ''' Version string as read from the registry; only the part before the first dot is used, to
    ''' infer service pack one.
    ''' </summary>
    Public RSVersion As String = ""
    Public RSServicePackOne As Boolean = False
    ''' <summary>
    ''' Install path saved by a previous run, or RSPath when none was recorded.
    ''' </summary>
    Public NSRSInstallPath As String = ""
    ''' <summary>
    ''' The four config names are relative to RSPath, for example RSPath &amp; RSServerConfig.
    ''' </summary>
    Public RSServiceConfig As String = "bin\ReportingServicesService.exe.config"
    Public RSServerConfig As String = "RSReportServer.config"
    Public RSSecurityConfig As String = "rssrvpolicy.config"
    Public RSWebConfig As String = "Web.Config"
    ''' <summary>
    ''' True only when a previous install path is recorded and both extension DLLs exist under
    ''' RSPath\bin.
    ''' </summary>
    Public IsInstalled As Boolean = False

    ''' <summary>
    ''' Windows Forms dialogs and message boxes need a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()>
    Public Sub Main()

        ' The checks run in dependency order; each failure shows a message and returns before the
        ' install dialog opens.
        Try
            ' LoadSettings reads all entries from the registry.
            LoadSettings()

            ' Look for required SQL Info.
            If SQLPath = "" Then
                MsgBox("You don't seem to have SQL Server Installed, please verify your installation.", MsgBoxStyle.Critical, "Could not detect SQL Server")
                Exit Sub
            End If

            ' Look for required RS Info.
            If RSPath = "" Then
                ' The configs and assemblies are all found under RSPath, so a version alone is not
                ' enough.
                MsgBox("You do not have Reporting Services Installed.", MsgBoxStyle.Critical, "Error detecting Reporting Services")
                Exit Sub
            End If

            ' Look for service pack one on SQL Server.
            If RSServicePackOne = False Then
                MsgBox("You do not have Service Pack One Installed for Microsoft Reporting Services." & ControlChars.NewLine & "Setup will now quit.", MsgBoxStyle.Critical, "Error Detecting Service Pack One")
                Exit Sub
            End If

            ' Finally, if everything checks out, go ahead and start installing.
            Dim Frm As New RSInstall()
            ' ShowDialog blocks until the user closes the form, so Main, and the program, ends
            ' only after the dialog is dismissed.
            Frm.ShowDialog()
            Frm = Nothing
            Exit Sub
        Catch ex As Exception
            ' Any exception from LoadSettings or the dialog ends up here and is shown with its
            ' source and stack trace instead of crashing the process.
            MsgBox(ex.Message.ToString & ControlChars.NewLine & ex.Source.ToString & ControlChars.NewLine & ex.StackTrace.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the module fields in a fixed order, because later lookups depend on earlier results:
    ''' the instance path can override RSPath, and the SP1 fallback uses RSVersion. ErrorInfo is
    ''' shared by all lookups and only keeps the first error text.
    ''' </summary>
    Private Sub LoadSettings()

        Dim Buffer As String
        Dim ErrorInfo As String = ""
        Dim SQLPathInfo As String

        ' Determine SQL Path.
        SQLPathInfo = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\MSSQLServer\Setup", "SQLPath", ErrorInfo)
        If SQLPathInfo <> "" Then
            ' The registry value has no trailing backslash, so one is added to match the other
            ' path fields.
            SQLPath = SQLPathInfo & "\"
        Else
            SQLPath = ""
        End If

        ' Determine Report Server Path.
        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\80\Reporting Services", "RSConfigFilePath", ErrorInfo)
        If Buffer <> "" Then
            ' InStrRev is 1-based, so the substring keeps the final backslash. For example, with
            ' "C:\RS\ReportServer\RSReportServer.config" the last backslash is at position 19 and
            ' RSPath becomes "C:\RS\ReportServer\".
            RSPath = Buffer.Substring(0, InStrRev(Buffer, "\")) ' Get install Path From Config.
        Else
            RSPath = ""
        End If

        ' Look up the instance name for the report server.
        Dim ReportingServicesInstance As String = ""
        ' A named RS instance, when listed, gives a more specific install location than the config
        ' path read above.
        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\RS", "MSSQLSERVER", ErrorInfo)
        If Buffer <> "" Then
            ReportingServicesInstance = Buffer
            Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\" & ReportingServicesInstance & "\Setup", "SQLPath", ErrorInfo)
            ' Override Install Path if we found it.
            If Buffer <> "" Then
                ' This drops the last folder of the instance's SQLPath and appends ReportServer.
                ' For example, "D:\SQL\MSRS\Inst" becomes "D:\SQL\MSRS\ReportServer\".
                RSPath = Buffer.Substring(0, InStrRev(Buffer, "\")) & "ReportServer\" ' Get install Path From Config.
            End If
        End If

        ' Determine Report Server Version.
        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\Reporting Services\Version", "Version", ErrorInfo)
        If Buffer <> "" Then
            RSVersion = Buffer
        Else
            RSVersion = ""
        End If

        ' Additional place to look in SP1.
        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\Reporting Services", "Version", ErrorInfo)
        If Buffer <> "" Then
            RSVersion = Buffer
        End If

        ' Determine Service Pack One Level.
        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\80\Reporting Services", "SP1Installed", ErrorInfo)
        If Buffer <> "" Then
            ' An explicit SP1 flag in the registry wins over inferring SP1 from the version.
            RSServicePackOne = CBool(Buffer)
        Else
            If Not RSVersion = "" Then
                If CInt(RSVersion.Split("."c)(0)) > 8 Then
                    RSServicePackOne = True
                Else
                    RSServicePackOne = False
                End If
            Else
                RSServicePackOne = False
            End If
        End If

        Buffer = GetRegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer", "Name", ErrorInfo)
        If Buffer <> "" Then
            RSInstanceName = Buffer
        Else
            RSInstanceName = ""
        End If

        ' Read from the current user's hive, the same place InstallRegistry and UpdateRegistry
        ' write it.
        Buffer = GetRegValue(RegistryHive.CurrentUser, "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer", "CyvoFenExtension", ErrorInfo)
        If Buffer <> "" Then
            NSRSInstallPath = Buffer
        Else
            NSRSInstallPath = ""
        End If

        ' With no recorded install path, the default target is the report server folder itself.
        If NSRSInstallPath = "" Then
            IsInstalled = False
            NSRSInstallPath = RSPath
        Else
            ' A recorded path alone is not enough; both DLLs must also be present in RSPath\bin.
            IsInstalled = File.Exists(RSPath & "bin\CyvoFen.DataExtension.Financials.dll")
            IsInstalled = IsInstalled And File.Exists(RSPath & "bin\CyvoFen.DataExtension.Reports.dll")
        End If

    End Sub

    ''' <summary>
    ''' Removes both extension DLLs from RSPath\bin.
    ''' </summary>
    Public Function DeleteAssemblies() As Boolean
        File.Delete(RSPath & "bin\CyvoFen.DataExtension.Financials.dll")
        File.Delete(RSPath & "bin\CyvoFen.DataExtension.Reports.dll")
    End Function

    ''' <summary>
    ''' Copies the embedded resource "CyvoFen.DataExtension.Install." &amp; Name to Path\Name and
    ''' returns False on any exception, including a missing resource, whose Nothing stream fails at
    ''' Length.
    ''' </summary>
    Public Function SaveAssembly(ByVal Name As String, ByVal Path As String) As Boolean
        Try
            ' Make sure directory's are kosher.
            If Not Path.EndsWith("\") Then Path = Path & "\"
            ' CreateDirectory creates any missing parent folders and does nothing if the folder
            ' already exists.
            Directory.CreateDirectory(Path)

            ' Delete old version if necessary.
            If Directory.Exists(Path & Name) Then File.Delete(Path & Name)

            ' Open FileStreams and copy the Resource.
            Dim Stream As Stream = GetEmbededResource("CyvoFen.DataExtension.Install." & Name)
            ' The buffer is sized from the stream length so that the whole resource is read in a
            ' single Read call.
            Dim ByteArray(Stream.Length() - 1) As Byte
            Stream.Read(ByteArray, 0, Stream.Length())
            Dim Writer As New StreamWriter(Path & Name)
            ' Writing through BaseStream sends the raw bytes to the file, so no text encoding is
            ' applied to the binary assembly.
            Writer.BaseStream.Write(ByteArray, 0, ByteArray.Length)
            Writer.Flush()
            Writer.Close()
            Writer = Nothing
            Stream = Nothing
            ByteArray = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records InstallPath under the current user's key; LoadSettings reads this value back to
    ''' detect an existing install.
    ''' </summary>
    Public Function InstallRegistry(ByVal InstallPath As String)
        ' Write the path to the RS extension.
        WriteRegValue(RegistryHive.CurrentUser, "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer", "CyvoFenExtension", InstallPath)
    End Function

    Public Function UpdateRegistry(ByVal InstallPath As String)
        ' Write the path to the RS extension.
        WriteRegValue(RegistryHive.CurrentUser, "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer", "CyvoFenExtension", InstallPath)
    End Function

    ''' <summary>
    ''' Removing this value makes the next LoadSettings treat the product as not installed.
    ''' </summary>
    Public Function DeleteRegistry()
        DeleteRegValue(RegistryHive.CurrentUser, "SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer", "CyvoFenExtension")
    End Function

    ''' <summary>
    ''' Returns the value as a string, or an empty string when the key or value is missing or
    ''' reading fails. ErrInfo receives the exception message, or a "no value" message when the
    ''' result is empty and nothing else set it.
    ''' </summary>
    Private Function GetRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        ' Create base Key to work with.
        Dim BaseKey As RegistryKey
        ' The RegistryHive enum is mapped to the static root keys of the Registry class;
        ' WriteRegValue and DeleteRegValue repeat the same mapping.
        Select Case Hive
            Case RegistryHive.ClassesRoot
                BaseKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                BaseKey = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                BaseKey = Registry.CurrentUser
            Case RegistryHive.DynData
                BaseKey = Registry.DynData
            Case RegistryHive.LocalMachine
                BaseKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                BaseKey = Registry.PerformanceData
            Case RegistryHive.Users
                BaseKey = Registry.Users
        End Select

        Dim ResultKey As RegistryKey
        Dim RetVal As String = ""
        Try
            ' Open the requested Key with Read Only Access.
            ResultKey = BaseKey.OpenSubKey(Key)
            If Not ResultKey Is Nothing Then
                ' We have a value key.
                RetVal = CStr(ResultKey.GetValue(ValueName))
            End If
            ResultKey.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' Because Finally runs on every path, an empty result always leaves some text in
            ' ErrInfo.
            If ErrInfo = "" And RetVal = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Creates the key when it is missing and writes Value as a string value. It returns False on
    ''' any exception, for example when write access to the hive is denied.
    ''' </summary>
    Public Function WriteRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value As String) As Boolean
        ' Create base Key to work with.
        Dim BaseKey As RegistryKey
        Select Case Hive
            Case RegistryHive.ClassesRoot
                BaseKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                BaseKey = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                BaseKey = Registry.CurrentUser
            Case RegistryHive.DynData
                BaseKey = Registry.DynData
            Case RegistryHive.LocalMachine
                BaseKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                BaseKey = Registry.PerformanceData
            Case RegistryHive.Users
                BaseKey = Registry.Users
        End Select

        Dim WriteKey As RegistryKey
        Try
            ' Open the request key with write access or create it.
            WriteKey = BaseKey.OpenSubKey(Key, True)
            If WriteKey Is Nothing Then
                ' CreateSubKey also creates any missing intermediate keys along the path.
                WriteKey = BaseKey.CreateSubKey(Key)
            End If
            WriteKey.SetValue(ValueName, Value)
            WriteKey.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens or creates the key, then removes the value. A missing value is not an error, because
    ''' DeleteValue is told not to throw.
    ''' </summary>
    Public Function DeleteRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String) As Boolean
        ' Create base Key to work with.
        Dim BaseKey As RegistryKey
        Select Case Hive
            Case RegistryHive.ClassesRoot
                BaseKey = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                BaseKey = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                BaseKey = Registry.CurrentUser
            Case RegistryHive.DynData
                BaseKey = Registry.DynData
            Case RegistryHive.LocalMachine
                BaseKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                BaseKey = Registry.PerformanceData
            Case RegistryHive.Users
                BaseKey = Registry.Users
        End Select

        Try
            ' Open the request key with write access or create it.
            Dim WriteKey As RegistryKey = BaseKey.OpenSubKey(Key, True)
            If WriteKey Is Nothing Then
                WriteKey = BaseKey.CreateSubKey(Key)
            End If
            WriteKey.DeleteValue(ValueName, False)
            WriteKey.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetEmbededResource(ByVal aIdentifier As String) As System.IO.Stream
        Try
            ' Resource names are looked up in the assembly that started the process, not
            ' necessarily the one holding this module.
            Return System.Reflection.Assembly.GetEntryAssembly().GetManifestResourceStream(aIdentifier)
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Registers both extensions in RSReportServer.config and adds a full-trust code group for each
    ''' DLL in rssrvpolicy.config. Each helper call reloads and saves the file.
    ''' </summary>
    Public Function InstallConfigs(ByVal InstallPath As String, ByVal InstallDeveloper As Boolean) As Boolean

        ' Ensure InstallPath makes sense.
        If Not InstallPath.EndsWith("\") Then InstallPath = InstallPath & "\"

        ' Isert New Data Extension Nodes.
        CreateXPath(RSPath & RSServerConfig, "Extension", "//Configuration/Extensions/Data", "Name", "NSFDATASET")
        ' CreateAttribute finds the node by the Name attribute that CreateXPath just added, so
        ' each CreateXPath must run before the attribute calls that follow it. The Type value is
        ' "namespace.class,assembly".
        CreateAttribute(RSPath & RSServerConfig, "//Configuration/Extensions/Data/Extension[@Name='NSFDATASET']", "Type", "CyvoFen.DataExtension.Financials.DSXConnection,CyvoFen.DataExtension.Financials")

        ' Isert New Data Extension Nodes.
        CreateXPath(RSPath & RSServerConfig, "Extension", "//Configuration/Extensions/Data", "Name", "NSRDATASET")
        CreateAttribute(RSPath & RSServerConfig, "//Configuration/Extensions/Data/Extension[@Name='NSRDATASET']", "Type", "CyvoFen.DataExtension.Reports.DSXConnection,CyvoFen.DataExtension.Reports")

        ' Install Full Trust Code Group For New Data Extension Dll.
        ' Financials.
        CreateXPath(RSPath & RSSecurityConfig, "CodeGroup", "//configuration/mscorlib/security/policy/PolicyLevel/CodeGroup/CodeGroup[@class='FirstMatchCodeGroup']", "Name", "NSFDataSetExtensionGroup")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']", "PermissionSetName", "FullTrust")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']", "class", "UnionCodeGroup")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']", "version", "1")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']", "Description", "This code group grants data extensions full trust.")
        ' The membership condition ties the full-trust grant to the DLL's file URL, which is built
        ' from RSPath and not from InstallPath.
        CreateXPath(RSPath & RSSecurityConfig, "IMembershipCondition", "//CodeGroup[@Name='NSFDataSetExtensionGroup']", "class", "UrlMembershipCondition")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']/IMembershipCondition", "version", "1")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']/IMembershipCondition", "Url", "file://" & RSPath & "bin\CyvoFen.DataExtension.Financials.dll")

        ' Install Full Trust Code Group For New Data Extension Dll.
        ' Reports.
        CreateXPath(RSPath & RSSecurityConfig, "CodeGroup", "//configuration/mscorlib/security/policy/PolicyLevel/CodeGroup/CodeGroup[@class='FirstMatchCodeGroup']", "Name", "NSRDataSetExtensionGroup")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']", "PermissionSetName", "FullTrust")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']", "class", "UnionCodeGroup")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']", "version", "1")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']", "Description", "This code group grants data extensions full trust.")
        CreateXPath(RSPath & RSSecurityConfig, "IMembershipCondition", "//CodeGroup[@Name='NSRDataSetExtensionGroup']", "class", "UrlMembershipCondition")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']/IMembershipCondition", "version", "1")
        CreateAttribute(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']/IMembershipCondition", "Url", "file://" & RSPath & "bin\CyvoFen.DataExtension.Reports.dll")

    End Function

    ''' <summary>
    ''' Rewrites only the two membership Url attributes. SetConfigValue needs those nodes and
    ''' attributes to exist already, so InstallConfigs must have run on this server before.
    ''' </summary>
    Public Function UpdateConfigs(ByVal InstallPath As String) As Boolean

        ' Ensure InstallPath makes sense.
        If Not InstallPath.EndsWith("\") Then InstallPath = InstallPath & "\"

        SetConfigValue(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']/IMembershipCondition", "Url", "file://" & RSPath & "bin\CyvoFen.DataExtension.Financials.dll")
        SetConfigValue(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']/IMembershipCondition", "Url", "file://" & RSPath & "bin\CyvoFen.DataExtension.Reports.dll")

    End Function

    ''' <summary>
    ''' Each DeleteXPath removes only the first node that matches. Removing a CodeGroup also removes
    ''' its IMembershipCondition child.
    ''' </summary>
    Public Function UnInstallConfigs() As Boolean

        ' Remove DataExtension Export Types From RSReportServer.Config File.
        DeleteXPath(RSPath & RSServerConfig, "//Configuration/Extensions/Data/Extension[@Name='NSFDATASET']")
        DeleteXPath(RSPath & RSServerConfig, "//Configuration/Extensions/Data/Extension[@Name='NSRDATASET']")

        ' Remove security group definitions from the security policy config.
        DeleteXPath(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSFDataSetExtensionGroup']")
        DeleteXPath(RSPath & RSSecurityConfig, "//CodeGroup[@Name='NSRDataSetExtensionGroup']")
    End Function

    ' Returns a Given Value or String Not Found.
    Public Function GetConfigValue(ByVal FilePath As String, ByVal XPath As String, ByVal Key As String) As String
        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ' Load throws if the file is missing or is not well-formed XML; none of these helpers
        ' catch that.
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(XPath) Is Nothing Then
            ' The node-missing case returns this text instead of an empty string, so callers must
            ' compare against it.
            Return "Can't Find It"
        Else
            ' If the node exists but lacks the attribute, Attributes(Key) is Nothing and reading
            ' Value throws.
            GetConfigValue = ActiveXML.SelectSingleNode(XPath).Attributes(Key).Value
        End If

        ActiveXML = Nothing
    End Function

    ' Sets a Given Value or Returns False.
    Public Function SetConfigValue(ByVal FilePath As String, ByVal XPath As String, ByVal Key As String, ByVal Value As String) As Boolean
        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(XPath) Is Nothing Then
            Return False
        Else
            Dim RequestedNode As XmlNode
            RequestedNode = ActiveXML.SelectSingleNode(XPath)
            ' Only changes an attribute that already exists; a missing one makes Attributes(Key)
            ' Nothing and this line throws before the file is saved.
            RequestedNode.Attributes(Key).Value = Value
            RequestedNode = Nothing
        End If

        ' Save Config File After Modifying.
        ActiveXML.Save(FilePath)

        ActiveXML = Nothing
        Return True
    End Function

    ' Appends a node. (aka assemblies).
    Public Function AppendNode(ByVal FilePath As String, ByVal XPath As String, ByVal InnerXML As String) As Boolean
        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(XPath) Is Nothing Then
            Return False
        Else
            Dim RequestedNode As XmlNode
            RequestedNode = ActiveXML.SelectSingleNode(XPath)
            ' The new XML is added as text and the whole inner XML is parsed again. Malformed
            ' input throws before Save, so the file on disk stays unchanged.
            RequestedNode.InnerXml = RequestedNode.InnerXml & InnerXML
        End If
        ' Save Config File After Modifying.
        ActiveXML.Save(FilePath)

        ActiveXML = Nothing
        Return True
    End Function

    ' Creates a child node under the parent.
    Public Function CreateXPath(ByVal FilePath As String, ByVal Section As String, ByVal Parent As String, Optional ByVal DefaultAttribute As String = "", Optional ByVal DefaultAttributeValue As String = "") As Boolean
        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(Parent) Is Nothing Then
            Return False
        Else
            ' The element is created with an empty namespace, so it matches XPath queries that use
            ' no prefix. Each call appends a new element without looking for an existing one.
            ActiveXML.SelectSingleNode(Parent).AppendChild(ActiveXML.CreateNode(XmlNodeType.Element, Section, ""))

            If DefaultAttribute <> "" Then
                ' LastChild is the element appended just above, so the default attribute lands on
                ' the new node.
                ActiveXML.SelectSingleNode(Parent).LastChild.Attributes.Append(ActiveXML.CreateAttribute(DefaultAttribute))
                ActiveXML.SelectSingleNode(Parent).LastChild.Attributes(DefaultAttribute).Value = DefaultAttributeValue
            End If
        End If
        ActiveXML.Save(FilePath)
        ActiveXML = Nothing
        Return True
    End Function

    ' Creates Attribute If Missing.
    Public Function CreateAttribute(ByVal FilePath As String, ByVal XPath As String, ByVal Key As String, ByVal Value As String)

        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(XPath) Is Nothing Then
            Return False
        Else
            ' The attribute is appended first and then looked up by name to set its value.
            ActiveXML.SelectSingleNode(XPath).Attributes.Append(ActiveXML.CreateAttribute(Key))
            ActiveXML.SelectSingleNode(XPath).Attributes(Key).Value = Value
        End If
        ActiveXML.Save(FilePath)
        ActiveXML = Nothing
        Return True

    End Function

    ' Deletes a given Node If Found.
    ' Returns True For Deleted, False For Nothing To Delete.
    Public Function DeleteXPath(ByVal FilePath As String, ByVal XPath As String) As Boolean
        ' Open Config File As New XML Document.
        Dim ActiveXML As New XmlDocument
        ActiveXML.Load(FilePath)

        ' Determine Node Details.
        If ActiveXML.SelectSingleNode(XPath) Is Nothing Then
            Return False
        Else
            ' The first match is located twice, once to reach its parent and once as the child to
            ' remove.
            ActiveXML.SelectSingleNode(XPath).ParentNode.RemoveChild(ActiveXML.SelectSingleNode(XPath))
        End If
        ' Save Config File After Modifying.
        ActiveXML.Save(FilePath)

        ActiveXML = Nothing
        Return True
    End Function

End Module
