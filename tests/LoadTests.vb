''' <summary>
''' Seeds the registry as a Windows machine's would be, runs Form1's own load once and keeps the
''' rows of its ListView.
''' </summary>
Public Class LoadedForm
    Implements IDisposable
    ''' <summary>
    ''' The GUID in "N" form makes the folder unique per run. Dispose deletes it with everything in
    ''' it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "wav-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Each row holds the item's subitem texts with ImageIndex appended. The tests read index 0 as
    ''' category, 1 name, 2 path or value, 3 type, 4 where found, 5 size, 6 MD5 and 7 icon index,
    ''' where -1 means no icon.
    ''' </summary>
    Public ReadOnly Rows As New List(Of String())
    ''' <summary>
    ''' This is the port of a loopback listener that stays open while the form loads, so the TCP
    ''' listing can be checked against it.
    ''' </summary>
    Public ReadOnly ListenerPort As Integer
    ''' <summary>
    ''' Report holds the HTML that saveReport wrote after the load.
    ''' </summary>
    Public ReadOnly Report As String

    Public Sub New()
        ' Dispose empties the registry: only one of the run's own, as tests/run.sh gives, may be used.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then Throw New InvalidOperationException("MONO_REGISTRY_PATH is not set")
        ' Creating the startup folder also creates Dir itself.
        Directory.CreateDirectory(Path.Combine(Dir, "startup"))
        ' Each file's content is its own relative name, so prog.exe is 8 bytes, which the file
        ' test expects as "8bytes".
        For Each f As String In {"prog.exe", "handler.dll", "addon.dll", "startup/tool.exe", "startup/desktop.ini"}
            File.WriteAllText(Path.Combine(Dir, f), f)
        Next
        Const svc As String = "SYSTEM\CurrentControlSet\Services\"
        ' The expected lists show Type 16 and 32 keys as services, and Type 1 and 2 keys as
        ' drivers. The quoted ImagePath is expected back with its quotes and "-k" intact.
        SetValues(Registry.LocalMachine, svc & "MyService", "Type", 16, "ImagePath", """" & Dir & "/prog.exe"" -k")
        ' audiosrv is in filter_default_svc, so it is expected to be hidden by name.
        SetValues(Registry.LocalMachine, svc & "audiosrv", "Type", 32)
        SetValues(Registry.LocalMachine, svc & "SharedSvc", "Type", 32)
        ' SharedSvc is expected to be hidden because of its ServiceDll. bfe2 is shown, with its
        ' handler.dll path as the value.
        SetValues(Registry.LocalMachine, svc & "SharedSvc\Parameters", "ServiceDll", "%SystemRoot%\System32\bfe.dll")
        SetValues(Registry.LocalMachine, svc & "bfe2", "Type", 32)
        SetValues(Registry.LocalMachine, svc & "bfe2\Parameters", "ServiceDll", Dir & "/handler.dll")
        SetValues(Registry.LocalMachine, svc & "MyDriver", "Type", 1, "ImagePath", "system32\drivers\mydriver.sys")
        ' tcpip is expected hidden by name while tcpipx shows. Adapter, Type 4, is expected in
        ' neither list.
        SetValues(Registry.LocalMachine, svc & "tcpip", "Type", 1)
        SetValues(Registry.LocalMachine, svc & "tcpipx", "Type", 2)
        SetValues(Registry.LocalMachine, svc & "Adapter", "Type", 4)
        ' The empty name sets the key's default value.
        SetValues(Registry.ClassesRoot, "*\shell\MyVerb\command", "", "notepad.exe %1")
        SetValues(Registry.ClassesRoot, "Directory\shell\MyVerb\command", "", "explorer.exe %1")
        ' The removeproperties verb and the open verb of {0bbca823-…} are missing from the
        ' expected Shell verb list, while Play appears.
        SetValues(Registry.ClassesRoot, "*\shell\removeproperties\command", "", "x")
        SetValues(Registry.ClassesRoot, "CLSID\{0bbca823-e77d-419e-9a44-5adec2c8eeb0}\shell\open\command", "", "x")
        SetValues(Registry.ClassesRoot, "CLSID\{22222222-0000-0000-0000-000000000000}\shell\Play\command", "", "player.exe")
        ' MyHandler names the CLSID in its default value, and the Drive handler names it as its
        ' key name. Both are expected to resolve through that CLSID's InprocServer32 to
        ' handler.dll.
        SetValues(Registry.ClassesRoot, "*\shellex\ContextMenuHandlers\MyHandler", "", "{11111111-0000-0000-0000-000000000000}")
        SetValues(Registry.ClassesRoot, "Drive\shellex\ContextMenuHandlers\{11111111-0000-0000-0000-000000000000}")
        SetValues(Registry.ClassesRoot, "CLSID\{2559a1f0-21d7-11d4-bdaf-00c04f60b9f0}\shellex\ContextMenuHandlers\{2559a1f0-21d7-11d4-bdaf-00c04f60b9f0}")
        SetValues(Registry.ClassesRoot, "CLSID\{11111111-0000-0000-0000-000000000000}\InprocServer32", "", Dir & "/handler.dll")
        SetValues(Registry.ClassesRoot, "CLSID\{33333333-0000-0000-0000-000000000000}\InprocServer32", "", Dir & "/addon.dll")
        ' The Browser Helper Object {4444…} is expected hidden by its dll. {3333…} shows with
        ' addon.dll.
        SetValues(Registry.ClassesRoot, "CLSID\{44444444-0000-0000-0000-000000000000}\InprocServer32", "", "C:\Windows\System32\ieframe.dll")
        Const ie As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Browser Helper Objects\"
        SetValues(Registry.LocalMachine, ie & "{33333333-0000-0000-0000-000000000000}")
        SetValues(Registry.LocalMachine, ie & "{44444444-0000-0000-0000-000000000000}")
        Const folders As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
        ' The per-user folder exists. The machine-wide one points at a folder never created, and
        ' that is expected to give exactly one Error row.
        SetValues(Registry.CurrentUser, folders, "Startup", Path.Combine(Dir, "startup"))
        SetValues(Registry.LocalMachine, folders, "Common Startup", Path.Combine(Dir, "nowhere"))
        Const run As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
        ' Together with the MyService ImagePath, this puts prog.exe in two rows. missing.exe does
        ' not exist.
        SetValues(Registry.LocalMachine, run, "Tool", Dir & "/prog.exe /quiet", "Missing", Dir & "/missing.exe -x")
        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(run)
            ' Four value kinds in one key, each expected with its own type name and format in the
            ' Run test.
            k.SetValue("Expand", "%HOME%\x", RegistryValueKind.ExpandString)
            k.SetValue("Multi", {"a", "b"}, RegistryValueKind.MultiString)
            k.SetValue("Dword", 255, RegistryValueKind.DWord)
            k.SetValue("Binary", New Byte() {1, 171}, RegistryValueKind.Binary)
        End Using
        ' Port 0 lets the system pick a free port. The listener is stopped only after the form has
        ' loaded.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ListenerPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        ' Show runs the form's load, which fills ListView1. Rows and the report are taken before
        ' the form is disposed.
        Using f As New Form1()
            f.Show()
            For Each item As ListViewItem In f.ListView1.Items
                ' The image index goes last, so the tests can tell rows with an icon from rows
                ' without one.
                Rows.Add(item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).Concat({item.ImageIndex.ToString()}).ToArray())
            Next
            f.saveReport(Path.Combine(Dir, "report.html"))
            Report = File.ReadAllText(Path.Combine(Dir, "report.html"))
            f.Close()
        End Using
        listener.Stop()
    End Sub

    ''' <summary>
    ''' nameValues must hold name, value pairs in order, so an even count is required. With no
    ''' pairs, the key is only created. SetValue picks the kind from the value, so Integer becomes
    ''' DWord and String becomes String.
    ''' </summary>
    Private Shared Sub SetValues(ByVal root As RegistryKey, ByVal key As String, ByVal ParamArray nameValues() As Object)
        Using k As RegistryKey = root.CreateSubKey(key)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                k.SetValue(nameValues(i), nameValues(i + 1))
            Next
        End Using
    End Sub

    ''' <summary>The rows of one category, each as "name|path or value|type|found in", in order.</summary>
    Public Function Listed(ByVal category As String) As List(Of String)
        ' The join takes indexes 1 to 4, dropping category, size, MD5 and icon. Sorting is
        ' ordinal, so "{" (0x7B) sorts after lowercase letters, putting "myhandler" ahead of
        ' "{11111111…".
        Return Rows.Where(Function(r) r(0) = category).Select(Function(r) String.Join("|", r, 1, 4)).OrderBy(Function(r) r, StringComparer.Ordinal).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every subkey of these roots is deleted, seeded or not, which is why the constructor
        ' insists on a run-specific registry.
        For Each root As RegistryKey In {Registry.LocalMachine, Registry.ClassesRoot, Registry.CurrentUser}
            For Each name As String In root.GetSubKeyNames()
                root.DeleteSubKeyTree(name)
            Next
        Next
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one LoadedForm for all tests in this class, passes it to each constructor and
''' disposes it after the last test.
''' </summary>
Public Class LoadTests
    Implements IClassFixture(Of LoadedForm)
    Private ReadOnly loaded As LoadedForm

    Public Sub New(ByVal loaded As LoadedForm)
        Me.loaded = loaded
    End Sub

    <Fact>
    Public Sub Services_show_unless_their_name_or_dll_is_listed()
        Const key As String = "HKLM\SYSTEM\CurrentControlSet\Services\"
        ' Names and key paths are expected lowercase, and services have an empty type column.
        Assert.Equal({"bfe2|" & loaded.Dir & "/handler.dll||" & key & "bfe2",
                      "myservice|""" & loaded.Dir & "/prog.exe"" -k||" & key & "myservice"}, loaded.Listed("Service"))
    End Sub

    <Fact>
    Public Sub Drivers_show_unless_their_name_is_listed()
        Assert.Equal({"mydriver|system32\drivers\mydriver.sys||HKLM\SYSTEM\CurrentControlSet\Services\mydriver",
                      "tcpipx|||HKLM\SYSTEM\CurrentControlSet\Services\tcpipx"}, loaded.Listed("Driver"))
    End Sub

    <Fact>
    Public Sub Shell_verbs_and_handlers_show_unless_their_key_is_listed()
        ' Both verbs are named "myverb", so their values decide the order: "explorer" sorts before
        ' "notepad".
        Assert.Equal({"myverb|explorer.exe %1||HKCR\directory\shell\myverb",
                      "myverb|notepad.exe %1||HKCR\*\shell\myverb",
                      "play|player.exe||HKCR\clsid\{22222222-0000-0000-0000-000000000000}\shell\play"}, loaded.Listed("Shell verb"))
        Assert.Equal({"myhandler|" & loaded.Dir & "/handler.dll||HKCR\*\shellex\contextmenuhandlers\myhandler",
                      "{11111111-0000-0000-0000-000000000000}|" & loaded.Dir & "/handler.dll||HKCR\drive\shellex\contextmenuhandlers\{11111111-0000-0000-0000-000000000000}"},
                     loaded.Listed("Context menu handler"))
    End Sub

    <Fact>
    Public Sub Internet_Explorer_addons_show_unless_their_dll_is_listed()
        Assert.Equal({"{33333333-0000-0000-0000-000000000000}|" & loaded.Dir & "/addon.dll||HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Browser Helper Objects\{33333333-0000-0000-0000-000000000000}"},
                     loaded.Listed("IE add-on"))
    End Sub

    <Fact>
    Public Sub Startup_folders_list_their_files_but_ini_files()
        Dim folder As String = Path.Combine(loaded.Dir, "startup")
        ' desktop.ini in the same folder is expected to be skipped.
        Assert.Equal({"tool.exe|" & Path.Combine(folder, "tool.exe") & "||" & folder}, loaded.Listed("Startup"))
    End Sub

    <Fact>
    Public Sub Run_keys_list_each_value_with_its_type()
        Dim run As List(Of String) = loaded.Listed("Run")
        ' Two values come from HKLM and four from HKCU. Run rows show full hive names, unlike the
        ' abbreviations in other categories.
        Assert.Equal(6, run.Count)
        Assert.Contains("Tool|" & loaded.Dir & "/prog.exe /quiet|REG_SZ|HKEY_LOCAL_MACHINE\software\microsoft\windows\currentversion\run", run)
        Assert.Contains("Dword|000000FF(255)|REG_DWORD|HKEY_CURRENT_USER\software\microsoft\windows\currentversion\run", run)
        Assert.Contains("Binary|01 AB |REG_BINARY|HKEY_CURRENT_USER\software\microsoft\windows\currentversion\run", run)
        Assert.Contains("Multi|ab|REG_MULTI_SZ|HKEY_CURRENT_USER\software\microsoft\windows\currentversion\run", run)
    End Sub

    <Fact>
    Public Sub Errors_close_the_list_a_missing_folder_is_one_and_a_missing_key_none()
        Dim errors As List(Of String) = loaded.Listed("Error")
        Assert.Single(errors.Where(Function(r) r.Contains(Path.Combine(loaded.Dir, "nowhere"))))
        ' No error mentions a registry key, so keys that were never seeded are skipped silently.
        Assert.DoesNotContain(errors, Function(r) r.Contains("HKLM\") OrElse r.Contains("HKCU\") OrElse r.Contains("HKCR\"))
        ' Error rows are added after every other row.
        Assert.Equal("Error", loaded.Rows.Last()(0))
    End Sub

    <Fact>
    Public Sub Processes_list_each_with_its_path()
        Dim own As Process = Process.GetCurrentProcess()
        Dim exe As String = New Form1().fullPath(own)
        Assert.Contains(Path.GetFileName(exe) & "|" & exe & "||PID " & own.Id, loaded.Listed("Process"))
    End Sub

    <Fact>
    Public Sub A_process_that_has_ended_is_logged_instead()
        ' The snapshot is taken while sleep runs. After the kill, addProcess receives an entry for
        ' a process that no longer exists.
        Dim sleeper As Process = Process.Start("sleep", "30")
        Dim entry As PROCESSENTRY32 = Form1.EnumProcesses().Find(Function(p) p.th32ProcessID = sleeper.Id)
        sleeper.Kill()
        sleeper.WaitForExit()
        Using f As New Form1()
            Form1.errcode_ar = New List(Of String)
            f.addProcess(entry)
            Assert.Empty(f.ListView1.Items)
            ' No row is added. The single logged error begins with "PID", the id and " : ".
            Assert.StartsWith("PID " & sleeper.Id & " : ", Assert.Single(Form1.errcode_ar))
        End Using
    End Sub

    <Fact>
    Public Sub TCP_connections_show_a_listener()
        Assert.Contains("127.0.0.1:" & loaded.ListenerPort & "|0.0.0.0:0|State 2|PID " & Process.GetCurrentProcess().Id, loaded.Listed("TCP"))
    End Sub

    <Fact>
    Public Sub Files_show_size_MD5_and_icon_and_a_missing_one_is_logged()
        ' prog.exe appears once as the MyService ImagePath and once as the Run value Tool.
        Dim prog = loaded.Rows.Where(Function(r) r(2).Contains("/prog.exe")).ToList()
        Assert.Equal(2, prog.Count)
        For Each row As String() In prog
            ' The size comes from the 8-byte content "prog.exe". The MD5 is compared against the
            ' same API function.
            Assert.Equal({"8bytes", API.MD5CalcFile(Path.Combine(loaded.Dir, "prog.exe"))}, row.Skip(5).Take(2))
            Assert.NotEqual("-1", row(7))
        Next
        Dim missing As String() = loaded.Rows.Single(Function(r) r(1) = "Missing")
        ' For a file that doesn't exist, size and MD5 are empty and the icon index is -1.
        Assert.Equal({"", "", "-1"}, missing.Skip(5))
        Assert.Single(loaded.Listed("Error").Where(Function(r) r.Contains(loaded.Dir & "/missing.exe : ")))
    End Sub

    <Fact>
    Public Sub The_report_has_a_row_for_each_row_with_its_icon()
        ' The extra match is the report's header row.
        Assert.Equal(loaded.Rows.Count + 1, Text.RegularExpressions.Regex.Matches(loaded.Report, "<tr>").Count)
        Dim icons = Text.RegularExpressions.Regex.Matches(loaded.Report, "data:image/png;base64,([^""]+)")
        Assert.Equal(loaded.Rows.Where(Function(r) r(7) <> "-1").Count, icons.Count)
        ' Bytes 1 to 3 of the PNG signature spell "PNG".
        Assert.Equal("PNG", Text.Encoding.ASCII.GetString(Convert.FromBase64String(icons(0).Groups(1).Value), 1, 3))
    End Sub
End Class
