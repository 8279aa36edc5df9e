' Starts the SQL Server stand-in (stubs/SqlServer) on a free port with the warehouse schema and
' the test's own rows, in a data folder of its own; Dispose stops it.
Public Class StandIn
    Implements IDisposable

    Public Const User As String = "tester"
    Public Const Password As String = "secret"
    Public ReadOnly ConnectionString As String
    Private ReadOnly Server As System.Diagnostics.Process
    Private ReadOnly Folder As String

    Public Sub New(ParamArray scripts As String())
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not System.IO.File.Exists(System.IO.Path.Combine(Root, "Backend.slnx"))
            ' BaseDirectory ends with a separator, so trimming it first makes GetDirectoryName
            ' climb one level, for example "/repo/tests/bin/" becomes "/repo/tests/bin" and then
            ' "/repo/tests".
            Root = System.IO.Path.GetDirectoryName(Root.TrimEnd("/"c))
        End While
        ' A new GUID-named folder under the temp path keeps each instance's data apart, and
        ' Dispose deletes it.
        Folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(Folder)
        ' Port 0 lets the operating system choose the port, which is read back from the first
        ' output line below.
        Dim Arguments As String = String.Format("""{0}"" --port 0 --user {1} --password {2} --data ""{3}"" --database Warehouse ""{4}""",
            System.IO.Path.Combine(Root, "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll"), User, Password, Folder,
            System.IO.Path.Combine(Root, "CyvoFenDataExtensionFinancials/src/Warehouse.sql"))
        ' Scripts are saved as script0.sql, script1.sql and so on, and passed in that order after
        ' the schema file.
        For i As Integer = 0 To scripts.Length - 1
            Dim Script As String = System.IO.Path.Combine(Folder, "script" & i & ".sql")
            System.IO.File.WriteAllText(Script, scripts(i))
            Arguments &= " """ & Script & """"
        Next
        Dim Start As New System.Diagnostics.ProcessStartInfo("dotnet", Arguments)
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Server = System.Diagnostics.Process.Start(Start)
        Dim Line As String = Server.StandardOutput.ReadLine()
        If Line Is Nothing OrElse Not Line.StartsWith("listening 127.0.0.1:") Then
            Throw New InvalidOperationException("The SQL Server stand-in did not start: " & Line)
        End If
        ConnectionString = "Data Source=127.0.0.1," & Line.Substring(Line.LastIndexOf(":"c) + 1) & ";Initial Catalog=Warehouse"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The wait lets the process end before its data folder is deleted.
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit()
        System.IO.Directory.Delete(Folder, True)
    End Sub

End Class
