' Builds, on form load, a single ListView listing of what runs on the machine: services and
' drivers, shell verbs and context menu handlers, IE add-ons, startup folder files, Run and
' RunOnce values, processes and IPv4 TCP connections. It then fills in size, MD5 and icon for rows
' whose value names a rooted file. Each stage adds rows through addRow into seven columns, and
' stage publishes the current step in the shared frm3labelstring for the splash. Failures caught
' by the file, registry and process helpers collect in the shared errcode_ar, which Form1_Load
' creates first, and become Error rows at the end. Button1 saves the listing as HTML through
' saveReport.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO

Partial Public Class Form1
    Inherits Form

#Region "Win32API関連"
    Public Const PROCESS_QUERY_INFORMATION = &H400

    ''' <summary>
    ''' Reads the text two hex digits at a time, each pair becoming the character with that code; a
    ''' trailing odd digit is ignored, so "4142" gives "AB" and "414" gives "A".
    ''' </summary>
    Public Function HexToString(ByVal hex As String) As String
        Dim ret As New System.Text.StringBuilder(hex.Length \ 2)
        For i As Integer = 0 To hex.Length - 2 Step 2
            ret.Append(Chr(Convert.ToByte(hex.Substring(i, 2), 16)))
        Next
        Return ret.ToString
    End Function

    ''' <summary>
    ''' プロセス実体取得
    ''' </summary>
    Public Shared Function EnumProcesses() As List(Of PROCESSENTRY32)
        ' Returns Nothing when the snapshot handle is zero or the first entry can't be read; in
        ' the second case the handle is closed first.
        Dim _hShot As System.IntPtr = CreateToolhelp32Snapshot(2, 0)
        If _hShot = System.IntPtr.Zero Then
            Return Nothing
        End If

        Dim _processEntry As New PROCESSENTRY32()
        ' Process32First reads dwSize to know the structure's size, so it must be set before the
        ' first call.
        _processEntry.dwSize = PROCESSENTRY32.Size
        If Process32First(_hShot, _processEntry) = 0 Then
            CloseHandle(_hShot)
            Return Nothing
        End If

        Dim _processes As New List(Of PROCESSENTRY32)()
        ' The Do...Loop While form adds the entry from Process32First before asking for the next,
        ' so the list holds each entry the walk returned.
        Do
            _processes.Add(_processEntry)
        Loop While Process32Next(_hShot, _processEntry) <> 0

        CloseHandle(_hShot)
        Return _processes
    End Function


    ''' <summary>
    ''' On Windows with major version 6 or above, opens the process with limited query rights and
    ''' asks for its full image name; if opening or the query fails the result stays "". Earlier
    ''' versions read MainModule instead.
    ''' </summary>
    Public Function fullPath(ByVal _process As System.Diagnostics.Process) As String
        Dim exePath As String = ""
        If (Environment.OSVersion.Version.Major >= 6) Then
            Dim hProcess As System.IntPtr = OpenProcess(ProcessAccessFlags.QueryLimitedInformation, False, _process.Id)
            Try
                If hProcess <> IntPtr.Zero Then
                    Dim exeName As New Text.StringBuilder(PROCESS_QUERY_INFORMATION)
                    If QueryFullProcessImageName(hProcess, 0, exeName, exeName.Capacity) Then
                        exePath = exeName.ToString
                    End If
                End If
            Finally
                CloseHandle(hProcess)
            End Try
        Else
            exePath = _process.MainModule.FileName
        End If
        Return exePath
    End Function

    ''' <summary>
    ''' Returns Nothing when the second table call fails, and an empty array when the table has no
    ''' rows, since ReDim to -1 makes a zero-length array.
    ''' </summary>
    Public Function GetAllTCPConnections() As MIB_TCPROW_OWNER_PID()

        Dim AllConnections() As MIB_TCPROW_OWNER_PID = Nothing
        Dim TCPTable As MIB_TCPTABLE_OWNER_PID
        Dim pTCPTable As IntPtr
        Dim pTCPRow As IntPtr
        Dim s As Integer
        Dim BytesNeeded As Integer = 0

        'First call is only to get how much space is needed for pTCPTable (BytesNeeded).
        'OutLen is set by the function
        'IpVersion 2 = IPv4
        'Class 5 = TCP_TABLE_OWNER_PID_ALL, we ask for the PID and all other values
        GetExtendedTcpTable(Nothing, BytesNeeded, False, 2, 5, 0)

        ' Sized by the first call; freed below whichever way the second call goes.
        pTCPTable = Marshal.AllocHGlobal(BytesNeeded)

        'Second call actually fills the pTCPTable structure with the information we need
        If GetExtendedTcpTable(pTCPTable, BytesNeeded, False, 2, 5, 0) = 0 Then
            'Return the structure for marshalling
            TCPTable = CType(Marshal.PtrToStructure(pTCPTable, GetType(MIB_TCPTABLE_OWNER_PID)), MIB_TCPTABLE_OWNER_PID)

            ReDim AllConnections(TCPTable.NumberOfEntries - 1)

            For s = 0 To TCPTable.NumberOfEntries - 1

                ' Rows follow the entry count in the buffer, so row s starts after the count field
                ' plus s row sizes; with a row size R, row 2 starts at the count's size plus 2R.
                pTCPRow = New System.IntPtr(pTCPTable.ToInt64() + Marshal.SizeOf(TCPTable.NumberOfEntries) + Marshal.SizeOf(GetType(MIB_TCPROW_OWNER_PID)) * s)
                AllConnections(s) = CType(Marshal.PtrToStructure(pTCPRow, GetType(MIB_TCPROW_OWNER_PID)), MIB_TCPROW_OWNER_PID)

            Next

        End If

        Marshal.FreeHGlobal(pTCPTable)
        Return AllConnections

    End Function

    ''' <summary>
    ''' Turns one raw table row into a TcpConnection with printable addresses, ports in host order,
    ''' and the PID as text.
    ''' </summary>
    Function MIB_ROW_To_TCP(ByVal row As MIB_TCPROW_OWNER_PID) As TcpConnection
        Dim tcp As New TcpConnection()
        Dim addr As System.Net.IPAddress

        tcp.State = row.state

        ' The raw address value goes straight to IPAddress's numeric constructor, which takes the
        ' address as stored in network order, so no swap is done here.
        addr = New System.Net.IPAddress(row.localAddress)
        tcp.localAddress = addr.ToString()
        ' The port sits in network order in the low two bytes, so they are swapped: a stored 20480
        ' (0x5000) gives 20480 \ 256 = 80 plus (20480 mod 256) * 256 = 0, port 80.
        tcp.LocalPort = row.LocalPort \ &H100 + (row.LocalPort Mod &H100) * &H100

        addr = New System.Net.IPAddress(row.RemoteAddress)
        tcp.RemoteAddress = addr.ToString()
        tcp.remotePort = row.remotePort \ &H100 + (row.remotePort Mod &H100) * &H100

        tcp.Proc = row.PID.ToString()

        Return tcp
    End Function

#End Region

    ''' <summary>
    ''' Sorts the caller's list in place and removes neighbours that compare equal, returning that
    ''' same list. Walking from the end means RemoveAt only shifts entries already checked. Example:
    ''' {"b","a","b"} sorts to {"a","b","b"}; at i = 2 the two "b" match, so index 2 goes, leaving
    ''' {"a","b"}.
    ''' </summary>
    Private Shared Function remove_dup_ar(ByVal inputar As List(Of String))
        inputar.Sort()
        For i As Integer = inputar.Count - 1 To 0 Step -1
            ' /*** since all identical strings will currently
            '  * be next to each other, all we have to do is
            '  * to check them two at a time and only put one
            '  * of them in if they are different ***/
            If i = 0 Then Exit For
            If inputar(i).ToString() = inputar(i - 1).ToString() Then
                inputar.RemoveAt(i)
            End If
        Next
        remove_dup_ar = inputar
    End Function

    ''' <summary>
    ''' Shared failure log; ListFiles, the registry readers and addProcess append to it without
    ''' checks, so Form1_Load must create it before any scan, and each entry ends as an Error row.
    ''' </summary>
    Public Shared errcode_ar As List(Of String)

    ''' <summary>
    ''' What the load is reading now; the splash shows it on each tick.
    ''' </summary>
    Public Shared frm3labelstring As String = ""

    ' The skip lists that filterAdd fills.
    Friend filter_svc_dll, filter_default_svc, filter_shellarray, filter_drivers As String
    Friend filter_shell_op, filter_shell_ex, filter_ieExt As String

    ''' <summary>
    ''' Adds full paths of files matching pattern here and in each subdirectory, recursively,
    ''' skipping .ini files in any case of the extension. A failure in one directory is logged and
    ''' ends that directory's walk: files already added stay, its remaining subdirectories are not
    ''' visited, and the caller's loop goes on with the next sibling.
    ''' </summary>
    Private Sub ListFiles(ByVal lst As List(Of String), ByVal pattern As String, ByVal dir_info As DirectoryInfo)
        Dim fi_list() As FileInfo
        Dim di_list() As DirectoryInfo
        Try
            'get the files in this directory
            fi_list = dir_info.GetFiles(pattern)
            ' add the files to the list
            Dim ff As FileInfo
            For Each ff In fi_list
                If LCase(Path.GetExtension(ff.FullName)) <> ".ini" Then
                    lst.Add(ff.FullName())
                End If
            Next ff
            fi_list = Nothing
            ' get the directories
            di_list = dir_info.GetDirectories()
            Dim di As DirectoryInfo
            ' for each child directory, recurse
            For Each di In di_list
                ListFiles(lst, pattern, di)
            Next di
        Catch err As Exception
            errcode_ar.Add(dir_info.ToString + " : " + err.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line per value of each HKLM key in inlist, as name -/- data -/- type -/- key
    ''' path, the four fields Form1_Load splits back apart. Missing keys add nothing; a failure in
    ''' one key is logged and the next key is tried, with lines already added from it kept.
    ''' </summary>
    Private Sub listallgetvalue_hklm(ByVal outlist As List(Of String), ByVal inlist As List(Of String))
        Dim regvaluekind As RegistryValueKind
        Dim regkey As RegistryKey = Nothing
        Dim regstring As String = ""
        Dim regval As String
        Dim regvalarr() As String
        Dim regsubvalarr() As String
        Dim regsubkey As String
        Dim regsubval As Byte()
        For Each regsubkey In inlist
            Try
                regkey = My.Computer.Registry.LocalMachine.OpenSubKey(regsubkey, False)
                If regkey IsNot Nothing Then
                    regvalarr = regkey.GetValueNames
                    For Each regval In regvalarr
                        regvaluekind = regkey.GetValueKind(regval)
                        regstring = ""
                        Select Case regvaluekind
                            Case RegistryValueKind.MultiString
                                regsubvalarr = regkey.GetValue(regval)
                                ' The strings are joined with no separator: {"a","b"} gives "ab".
                                For ii As Integer = 0 To regsubvalarr.Length - 1
                                    regstring += regsubvalarr(ii)
                                Next
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_MULTI_SZ" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.Binary
                                regsubval = regkey.GetValue(regval)
                                ' Each byte as two hex digits and a space: {10, 255} gives "0A FF
                                ' ".
                                For ii As Integer = 0 To regsubval.Length - 1
                                    regstring = regstring + (Hex(regsubval(ii))).PadLeft(2, "0") + " "
                                Next
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_BINARY" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.DWord
                                ' Eight hex digits, then the decimal in parentheses: 255 gives
                                ' "000000FF(255)".
                                regstring = Format(regkey.GetValue(regval), "X8") + "(" & regkey.GetValue(regval) & ")"
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_DWORD" + " -/- " + regkey.ToString)
                                Continue For
                            ' QWORD values are passed over and produce no line.
                            Case RegistryValueKind.QWord
                                Continue For
                            Case RegistryValueKind.ExpandString
                                outlist.Add(regval + " -/- " + regkey.GetValue(regval).ToString + " -/- " + "REG_EXPAND_SZ" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.Unknown
                                outlist.Add(regval + " -/- " + " -/- " + "REG_Unknown" + " -/- " + regkey.ToString)
                                Continue For
                        End Select
                        ' Plain strings, and any kind not matched above, are labelled REG_SZ.
                        outlist.Add(regval + " -/- " + regkey.GetValue(regval).ToString + " -/- " + "REG_SZ" + " -/- " + regkey.ToString)
                    Next
                End If
            Catch err As Exception
                errcode_ar.Add("GetValueKind Error : " + "HKLM\" + regsubkey + " " + err.Message)
            Finally
                If regkey IsNot Nothing Then regkey.Close()
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same as listallgetvalue_hklm, but reads keys under HKEY_CURRENT_USER and logs failures with
    ''' HKCU.
    ''' </summary>
    Private Sub listallgetvalue_hkcu(ByVal outlist As List(Of String), ByVal inlist As List(Of String))
        Dim regvaluekind As RegistryValueKind
        Dim regkey As RegistryKey = Nothing
        Dim regstring As String = ""
        Dim regval As String
        Dim regvalarr() As String
        Dim regsubvalarr() As String
        Dim regsubkey As String
        Dim regsubval As Byte()
        For Each regsubkey In inlist
            Try
                regkey = My.Computer.Registry.CurrentUser.OpenSubKey(regsubkey, False)
                If regkey IsNot Nothing Then
                    regvalarr = regkey.GetValueNames
                    For Each regval In regvalarr
                        regvaluekind = regkey.GetValueKind(regval)
                        regstring = ""
                        Select Case regvaluekind
                            Case RegistryValueKind.MultiString
                                regsubvalarr = regkey.GetValue(regval)
                                For ii As Integer = 0 To regsubvalarr.Length - 1
                                    regstring += regsubvalarr(ii)
                                Next
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_MULTI_SZ" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.Binary
                                regsubval = regkey.GetValue(regval)
                                For ii As Integer = 0 To regsubval.Length - 1
                                    regstring = regstring + (Hex(regsubval(ii))).PadLeft(2, "0") + " "
                                Next
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_BINARY" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.DWord
                                regstring = Format(regkey.GetValue(regval), "X8") + "(" & regkey.GetValue(regval) & ")"
                                outlist.Add(regval + " -/- " + regstring + " -/- " + "REG_DWORD" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.QWord
                                Continue For
                            Case RegistryValueKind.ExpandString
                                outlist.Add(regval + " -/- " + regkey.GetValue(regval).ToString + " -/- " + "REG_EXPAND_SZ" + " -/- " + regkey.ToString)
                                Continue For
                            Case RegistryValueKind.Unknown
                                outlist.Add(regval + " -/- " + " -/- " + "REG_Unknown" + " -/- " + regkey.ToString)
                                Continue For
                        End Select
                        outlist.Add(regval + " -/- " + regkey.GetValue(regval).ToString + " -/- " + "REG_SZ" + " -/- " + regkey.ToString)
                    Next
                End If
            Catch err As Exception
                errcode_ar.Add("GetValueKind Error : " + "HKCU\" + regsubkey + " " + err.Message)
            Finally
                If regkey IsNot Nothing Then regkey.Close()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Scans each stage into ListView1 and shows on the splash what it is reading. An item whose
    ''' text, lowered and in brackets, stands in one of filterAdd's lists is left out.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Comes before any scan, since the scans below append to errcode_ar.
        errcode_ar = New List(Of String)
        filterAdd()
        ' Repainting is held until EndUpdate at the very end, while stage's DoEvents keeps the
        ' splash updating.
        ListView1.BeginUpdate()

        Const svcRoot As String = "SYSTEM\CurrentControlSet\Services"
        stage("HKLM\" & svcRoot)
        For Each svc As String In subkeyNames(Registry.LocalMachine, svcRoot)
            Dim key As String = svcRoot & "\" & svc
            ' Val reads the leading hex digits and gives 0 for empty text, so a service with no
            ' Type falls into neither branch; a Type text of 10 gives 16 and a Service row.
            Dim svcType As Integer = Val("&H" & rvkvalue_hklm(key, "Type"))
            Dim dll As String = rvkvalue_hklm(key & "\Parameters", "ServiceDll")
            If svcType >= 16 Then
                ' Both the service name and the DLL's file name (the text after the last
                ' backslash, or all of it when there is none) must be outside their skip lists;
                ' the row shows ServiceDll when set, else ImagePath.
                If Not inList(filter_default_svc, svc) AndAlso Not inList(filter_svc_dll, Mid(dll, InStrRev(dll, "\") + 1)) Then
                    addRow("Service", svc, If(dll <> "", dll, rvkvalue_hklm(key, "ImagePath")), "", "HKLM\" & key)
                End If
            ElseIf (svcType = 1 OrElse svcType = 2) AndAlso Not inList(filter_drivers, svc) Then
                addRow("Driver", svc, rvkvalue_hklm(key, "ImagePath"), "", "HKLM\" & key)
            End If
        Next

        stage("HKCR shell extensions")
        ' These fixed parents, plus each CLSID under both the native and Wow6432Node roots, are
        ' searched for verbs and context menu handlers.
        Dim parents As New List(Of String)(New String() {"*", "AllFilesystemObjects", "DesktopBackground", "Directory", "Directory\Background", "Drive", "Folder"})
        For Each clsidRoot As String In New String() {"CLSID", "Wow6432Node\CLSID"}
            For Each clsid As String In subkeyNames(Registry.ClassesRoot, clsidRoot)
                parents.Add(clsidRoot & "\" & clsid)
            Next
        Next
        Dim shellKeys As New List(Of String)
        For Each parent As String In parents
            listallsubkeys(shellKeys, "HKCR", parent & "\shell", False)
            listallsubkeys(shellKeys, "HKCR", parent & "\shellex\ContextMenuHandlers", False)
        Next
        ' Lowercased, and a trailing \command (8 characters) cut off, so a verb and its command
        ' key become one entry before duplicates are removed: "folder\shell\open\command" becomes
        ' "folder\shell\open".
        For i As Integer = 0 To shellKeys.Count - 1
            shellKeys(i) = LCase(shellKeys(i))
            If shellKeys(i).EndsWith("\command") Then shellKeys(i) = shellKeys(i).Substring(0, shellKeys(i).Length - 8)
        Next
        For Each key As String In remove_dup_ar(shellKeys)
            Dim handler As Boolean = key.Contains("\shellex\")
            ' filter_shellarray is matched against the bare key, the handler or verb list against
            ' it with hkcr\ in front.
            If inList(filter_shellarray, key) OrElse inList(If(handler, filter_shell_ex, filter_shell_op), "hkcr\" & key) Then Continue For
            Dim name As String = Mid(key, InStrRev(key, "\") + 1)
            If handler Then
                ' A handler key's default value names its CLSID; when it is empty, the key's own
                ' name is used instead, and the row shows that CLSID's InprocServer32 default.
                Dim clsid As String = rvkvalue_hkcr(key, "")
                addRow("Context menu handler", name, rvkvalue_hkcr("CLSID\" & If(clsid <> "", clsid, name) & "\InprocServer32", ""), "", "HKCR\" & key)
            Else
                addRow("Shell verb", name, rvkvalue_hkcr(key & "\command", ""), "", "HKCR\" & key)
            End If
        Next

        stage("Internet Explorer add-ons")
        For Each addonRoot As String In New String() {"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Browser Helper Objects", "SOFTWARE\Microsoft\Windows\CurrentVersion\Ext\PreApproved"}
            For Each clsid As String In subkeyNames(Registry.LocalMachine, addonRoot)
                ' Each add-on is listed under its CLSID with the DLL from its HKCR registration,
                ' and the filter is matched on that DLL path.
                Dim dll As String = rvkvalue_hkcr("CLSID\" & clsid & "\InprocServer32", "")
                If Not inList(filter_ieExt, dll) Then addRow("IE add-on", clsid, dll, "", "HKLM\" & addonRoot & "\" & clsid)
            Next
        Next

        stage("Startup folders")
        Const shellFolders As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
        ' The per-user Startup and all-users Common Startup paths; an empty path is skipped.
        For Each folder As String In New String() {rvkvalue_hkcu(shellFolders, "Startup"), rvkvalue_hklm(shellFolders, "Common Startup")}
            If folder = "" Then Continue For
            Dim files As New List(Of String)
            ListFiles(files, "*", New DirectoryInfo(folder))
            For Each file As String In files
                addRow("Startup", Path.GetFileName(file), file, "", folder)
            Next
        Next

        stage("Run keys")
        Dim runKeys As New List(Of String)(New String() {"SOFTWARE\Microsoft\Windows\CurrentVersion\Run", "SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce"})
        Dim runValues As New List(Of String)
        listallgetvalue_hklm(runValues, runKeys)
        listallgetvalue_hkcu(runValues, runKeys)
        For Each line As String In runValues
            ' Each line from the readers holds four fields: value name, data, type, key path.
            Dim parts() As String = Split(line, " -/- ")
            addRow("Run", parts(0), parts(1), parts(2), parts(3))
        Next

        stage("Processes")
        Dim processes As List(Of PROCESSENTRY32) = EnumProcesses()
        If processes IsNot Nothing Then
            For Each entry As PROCESSENTRY32 In processes
                addProcess(entry)
            Next
        End If

        stage("TCP connections")
        Dim connections() As MIB_TCPROW_OWNER_PID = GetAllTCPConnections()
        ' Nothing comes back when the table call failed, and the stage then adds no rows.
        If connections IsNot Nothing Then
            For Each row As MIB_TCPROW_OWNER_PID In connections
                Dim tcp As TcpConnection = MIB_ROW_To_TCP(row)
                addRow("TCP", tcp.localAddress & ":" & tcp.LocalPort, tcp.RemoteAddress & ":" & tcp.remotePort, "State " & tcp.State, "PID " & tcp.Proc)
            Next
        End If

        stage("File details")
        ' Covers each row added so far: the value column is reduced to a file path, and only
        ' rooted paths get size, MD5 and icon.
        For Each item As ListViewItem In ListView1.Items
            Dim target As String = fileOf(item.SubItems(2).Text)
            If Not Path.IsPathRooted(target) Then Continue For
            Try
                Dim longPath As String = GetLongPath(target)
                If longPath <> "" Then target = longPath
                Dim size As String = GetFileSize(New FileInfo(target).Length)
                Dim md5 As String = MD5CalcFile(target)
                ' The icon goes at the end of ImageList1, so its index is the count less one; any
                ' failure before here leaves the row without icon, size or MD5 and logs the path.
                ImageList1.Images.Add(ExtractIcon(target))
                item.ImageIndex = ImageList1.Images.Count - 1
                item.SubItems(5).Text = size
                item.SubItems(6).Text = md5
            Catch ex As Exception
                errcode_ar.Add(target & " : " & ex.Message)
            End Try
        Next

        ' Added after the file-detail pass, so Error rows get no file details and errors logged by
        ' that pass still appear.
        For Each err As String In errcode_ar
            addRow("Error", "", err, "", "")
        Next
        ListView1.EndUpdate()
    End Sub

    ''' <summary>
    ''' A row for one process, with its executable's path. One that has ended is logged instead.
    ''' </summary>
    Friend Sub addProcess(ByVal entry As PROCESSENTRY32)
        ' Only ArgumentException is caught, which GetProcessById throws when no process with that
        ' id is running any more; other errors from fullPath propagate out of Form1_Load.
        Try
            addRow("Process", entry.szExeFile, fullPath(Process.GetProcessById(entry.th32ProcessID)), "", "PID " & entry.th32ProcessID)
        Catch ex As ArgumentException
            errcode_ar.Add("PID " & entry.th32ProcessID & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The file that a command names: environment variables expanded, then the text in quotes, or
    ''' else the text with words after the file's name dropped.
    ''' </summary>
    Private Shared Function fileOf(ByVal command As String) As String
        command = Environment.ExpandEnvironmentVariables(command).Trim
        ' Quoted text gives what lies between the first pair of quotes: "C:\a b\x.exe" /s gives
        ' C:\a b\x.exe.
        If command.StartsWith("""") Then Return command.Split(""""c)(1)
        ' Otherwise the last word is dropped until the text names an existing file or has no
        ' spaces: C:\a\x.exe -k net tries C:\a\x.exe -k, then C:\a\x.exe; if no file matches, only
        ' the text before the first space is left.
        Do While command.Contains(" ") AndAlso Not File.Exists(command)
            command = command.Substring(0, command.LastIndexOf(" "c))
        Loop
        Return command
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then saveReport(SaveFileDialog1.FileName)
    End Sub

    ''' <summary>
    ''' Writes the listing as an HTML table, each row's icon inline as a base64 PNG.
    ''' </summary>
    Friend Sub saveReport(ByVal fileName As String)
        ' The empty first header cell lines up with each row's icon cell.
        Dim html As New System.Text.StringBuilder("<html><head><meta charset=""utf-8""><title>WindowexeAllViewer</title></head><body><table border=""1""><tr><th></th>")
        For Each column As ColumnHeader In ListView1.Columns
            html.Append("<th>" & System.Net.WebUtility.HtmlEncode(column.Text) & "</th>")
        Next
        ' A single temp file is reused for every icon and deleted once the report is written.
        Dim png As String = Path.GetTempFileName()
        For Each item As ListViewItem In ListView1.Items
            ' Each item closes the previous row and opens its own; the header row is closed by the
            ' first item, and the last row by the closing text.
            html.Append("</tr><tr><td>")
            ' Rows without an icon (ImageIndex -1) get an empty first cell.
            If item.ImageIndex >= 0 Then
                ImageList1.Images(item.ImageIndex).Save(png, Imaging.ImageFormat.Png)
                html.Append("<img src=""data:image/png;base64," & imgToBase64(png) & """>")
            End If
            html.Append("</td>")
            For Each cell As ListViewItem.ListViewSubItem In item.SubItems
                html.Append("<td>" & System.Net.WebUtility.HtmlEncode(cell.Text) & "</td>")
            Next
        Next
        html.Append("</tr></table></body></html>")
        File.WriteAllText(fileName, html.ToString)
        File.Delete(png)
    End Sub

    ''' <summary>
    ''' DoEvents lets queued window messages run, so the splash can show the new text during the
    ''' long load; any queued event, Button1's click included, can also run here before loading
    ''' ends.
    ''' </summary>
    Private Sub stage(ByVal text As String)
        frm3labelstring = text
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only the text is lowercased, not the filter: "Foo.DLL" is looked for as "[foo.dll]".
    ''' </summary>
    Private Shared Function inList(ByVal filter As String, ByVal text As String) As Boolean
        Return filter.Contains("[" & LCase(text) & "]")
    End Function

    ''' <summary>
    ''' A missing key gives an empty array, so callers' loops just don't run; an opened key is
    ''' disposed by Using.
    ''' </summary>
    Private Shared Function subkeyNames(ByVal root As RegistryKey, ByVal keyname As String) As String()
        Dim key As RegistryKey = root.OpenSubKey(keyname, False)
        If key Is Nothing Then Return New String() {}
        Using key
            Return key.GetSubKeyNames
        End Using
    End Function

    ''' <summary>
    ''' Seven columns: category, name, value, kind, location, then size and MD5 left empty for the
    ''' file-detail pass, which reads column 2 and writes columns 5 and 6.
    ''' </summary>
    Private Sub addRow(ByVal category As String, ByVal name As String, ByVal value As String, ByVal kind As String, ByVal location As String)
        ListView1.Items.Add(New ListViewItem(New String() {category, name, value, kind, location, "", ""}))
    End Sub

End Class
