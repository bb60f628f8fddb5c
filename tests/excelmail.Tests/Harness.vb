Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a built program as the spreadsheet macro does: mono with MONO_IOMAP=all, then the status
''' value name, the folder, the order file and the encoding flag.
''' </summary>
Public Module Harness
    ''' <summary>
    ''' Encoding of the order files that WriteOrder writes when the caller names none.
    ''' </summary>
    Public ReadOnly ShiftJis As Encoding = Encoding.GetEncoding(932)

    ''' <summary>The program's exe, built in the same configuration as these tests.</summary>
    Public Function ExePath(folder As String, name As String) As String
        ' Tests run from bin/<configuration>/<framework>, so the parent folder's name, e.g. Debug,
        ' is the configuration the program is looked for in too.
        Dim testBin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c))
        Dim configuration As String = testBin.Parent.Name
        Dim root As DirectoryInfo = testBin
        ' Walks up from the test folder to the one holding the solution file, where each program's
        ' folder lies.
        Do Until File.Exists(Path.Combine(root.FullName, "excelmail.slnx"))
            root = root.Parent
        Loop
        Return Path.Combine(root.FullName, folder, "src", "bin", configuration, "net48", name)
    End Function

    Public Function NewFolder() As String
        ' A GUID name gives each run its own folder, so order, attachment and error files never
        ' mix between tests.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "excelmail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function WriteOrder(folder As String, lines As String(), Optional encoding As Encoding = Nothing) As String
        ' Every line ends in CRLF, the last one too, and the text is in ShiftJis unless the caller
        ' names an encoding.
        File.WriteAllText(Path.Combine(folder, "order.txt"), String.Join(vbCrLf, lines) & vbCrLf, If(encoding, ShiftJis))
        Return "order.txt"
    End Function

    Public Function Start(exe As String, ParamArray args As String()) As Process
        ' Each argument is wrapped in double quotes, so paths and names with spaces stay one
        ' argument.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        ' MONO_IOMAP=all lets mono resolve Windows-style paths and differences in the case of file
        ' names.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Public Sub Run(exe As String, ParamArray args As String())
        Using p As Process = Start(exe, args)
            ' Waits at most two minutes (120000 ms), then kills the program so that a hung run
            ' cannot block the suite.
            If Not p.WaitForExit(120000) Then p.Kill()
        End Using
    End Sub

    Public Function Status(key As String, name As String) As Object
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(key)
            ' Nothing when either the key or the value is absent.
            Return k?.GetValue(name)
        End Using
    End Function

    Public Sub ClearStatus(key As String, name As String)
        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(key)
            ' False: no exception when the value is already missing.
            k.DeleteValue(name, False)
        End Using
    End Sub

    Public Function ErrorFile(folder As String, name As String) As String
        Return File.ReadAllText(Path.Combine(folder, "err_msg_" & name & ".txt"))
    End Function

    ''' <summary>A port on this machine where nothing listens.</summary>
    Public Function ClosedPort() As Integer
        ' Port 0 lets the system choose a free port, which is read back before the listener stops,
        ' so nothing listens there afterwards.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Module
