' Provides shared helpers for a program that inspects the local machine: Win32 declarations for
' listing processes, TCP connections and long file paths, and managed functions for size
' formatting, registry walking and reading, MD5 hashing, icon extraction and image-to-Base64
' conversion. The structures at the end mirror native layouts passed to or read from those
' declarations. The registry walker adds key paths to a list supplied by the caller and sends
' failures to Form1.errcode_ar instead of throwing. GetFileSize stores its intermediate result in
' the module-level DoubleBytes field, so concurrent calls overwrite each other's scratch value.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32

Module API
    ''' <summary>
    ''' Scratch value shared by every GetFileSize call; it holds the size already divided into the
    ''' chosen unit, before rounding.
    ''' </summary>
    Dim DoubleBytes As Double

    <DllImport("kernel32")> _
Public Function IsWow64Process(ByVal hProcess As IntPtr, ByRef bWow64Process As Boolean) As Integer
    End Function

    <DllImport("kernel32")> _
Public Function OpenProcess(ByVal Access As Integer, ByVal InheritHandle As Boolean, ByVal ProcessId As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' lpdwSize goes in as the builder's capacity in characters and comes back as the number of
    ''' characters written.
    ''' </summary>
    <DllImport("kernel32")> _
    Public Function QueryFullProcessImageName(ByVal hProcess As IntPtr, ByVal dwFlags As Integer, ByVal lpExeName As System.Text.StringBuilder, ByRef lpdwSize As Integer) As Boolean
    End Function

    <DllImport("kernel32")> _
    Public Function CreateToolhelp32Snapshot(ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' lppe.dwSize must be set to PROCESSENTRY32.Size before the call or the API rejects the
    ''' structure.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Auto)> _
    Public Function Process32First(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
    End Function

    <DllImport("kernel32", CharSet:=CharSet.Auto)> _
    Public Function Process32Next(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
    End Function

    <DllImport("kernel32")> _
    Public Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Called first with a zero pointer to learn the needed size in dwOutBufLen, then again with a
    ''' buffer of that size.
    ''' </summary>
    <DllImport("iphlpapi")> _
    Public Function GetExtendedTcpTable(ByVal pTcpTable As IntPtr, ByRef dwOutBufLen As Integer, ByVal sort As Boolean, ByVal ipVersion As Integer, ByVal tblClass As Integer, ByVal reserved As Integer) As Integer
    End Function

    Public Enum ProcessAccessFlags As Integer
        ''' <summary>
        ''' Minimal rights for OpenProcess, enough to query an image name for a process where fuller
        ''' access would be refused.
        ''' </summary>
        QueryLimitedInformation = &H1000
    End Enum

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)> _
    Public Function GetLongPathName(ByVal lpszShortPath As String, ByVal lpszLongPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer
    End Function

    ''' <summary>
    ''' Picks the largest binary unit (powers of 1024) the size reaches, divides, and rounds to
    ''' whole numbers with culture grouping and no space before the unit. For example, 1800 becomes
    ''' 1.76 and then "2KB", and 1023 becomes "1,023bytes". Any exception yields an empty string.
    ''' </summary>
    Public Function GetFileSize(ByVal TheSize As ULong) As String
        Try
            Select Case TheSize
                Case Is >= 1125899906842624 '1 PB and above
                    DoubleBytes = TheSize / 1125899906842624
                    Return FormatNumber(DoubleBytes, 0) & "PB"
                Case 1099511627776 To 1125899906842623 '1-1024 TB
                    DoubleBytes = TheSize / 1099511627776
                    Return FormatNumber(DoubleBytes, 0) & "TB"
                Case 1073741824 To 1099511627775 '1-1024 GB
                    DoubleBytes = TheSize / 1073741824
                    Return FormatNumber(DoubleBytes, 0) & "GB"
                Case 1048576 To 1073741823 '1-1024 MB
                    DoubleBytes = TheSize / 1048576
                    Return FormatNumber(DoubleBytes, 0) & "MB"
                Case 1024 To 1048575 '1-1024 KB
                    DoubleBytes = TheSize / 1024
                    Return FormatNumber(DoubleBytes, 0) & "KB"
                Case 0 To 1023 ' bytes
                    DoubleBytes = TheSize
                    Return FormatNumber(DoubleBytes, 0) & "bytes"
                Case Else
                    GetFileSize = ""
            End Select
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The hive abbreviation selects the root, and any unrecognised text falls through to
    ''' HKEY_CURRENT_CONFIG. With regFullTree every visited key is added before its children;
    ''' otherwise only keys without subkeys are added. For example, Software\A with a leaf child B
    ''' and a child C holding D gives A, A\B, A\C, A\C\D in full mode, or A\B, A\C\D otherwise. The
    ''' function always returns 0.
    ''' </summary>
    Public Function listallsubkeys(ByVal lst As List(Of String), ByVal rootkeyShort As String, ByVal regpath As String, ByVal regFullTree As Boolean)
        Dim reg As Microsoft.Win32.RegistryKey
        Dim reg_rt As Microsoft.Win32.RegistryKey
        Dim subkeys As String()
        Dim subkeys_with_subkey = New List(Of String)

        If (rootkeyShort = "HKCR") Then
            reg_rt = Registry.ClassesRoot
        ElseIf (rootkeyShort = "HKCU") Then
            reg_rt = Registry.CurrentUser
        ElseIf (rootkeyShort = "HKLM") Then
            reg_rt = Registry.LocalMachine
        ElseIf (rootkeyShort = "HKU") Then
            reg_rt = Registry.Users
        Else 'HKCC - HKEY_CURRENT_CONFIG
            reg_rt = Registry.CurrentConfig
        End If

        Try
            If (regFullTree = True) Then
                ' The path is recorded before opening it, so in full mode it is listed even if it
                ' cannot be opened.
                lst.Add(regpath)
            End If
            reg = reg_rt.OpenSubKey(regpath, False)
            If (Not reg Is Nothing) Then
                subkeys = reg.GetSubKeyNames
                ' The parent is closed before any child is opened, so only one key handle is open
                ' at a time.
                reg.Close()
                For Each key In subkeys
                    reg = reg_rt.OpenSubKey(regpath & "\" & key, False)
                    ' An exception on any child ends this loop; children already queued in
                    ' subkeys_with_subkey are still walked below.
                    If (reg.SubKeyCount = 0) Then
                        lst.Add(regpath & "\" & key)
                    Else
                        subkeys_with_subkey.Add(regpath & "\" & key)
                    End If
                    reg.Close()
                Next
            End If
        Catch ex As System.Exception
            ' Entries take the form "HKLM\path : message".
            Form1.errcode_ar.Add(rootkeyShort & "\" & regpath & " : " & ex.Message)
        End Try

        'Do a recursive if there is subkey
        For Each key_with_subkey In subkeys_with_subkey
            ' Depth-first: all leaf children of a key are added before any deeper descendant,
            ' because recursion starts only after this level's loop ends.
            listallsubkeys(lst, rootkeyShort, key_with_subkey, regFullTree)
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Renders a value under HKEY_CURRENT_USER as text: multi-strings are joined with no separator,
    ''' binary data becomes two uppercase hex digits per byte, and a DWORD becomes eight hex digits.
    ''' Other kinds use ToString. For example, bytes {10, 255} give "0AFF" and DWORD 255 gives
    ''' "000000FF". A missing key or value gives "".
    ''' </summary>
    Public Function rvkvalue_hkcu(ByVal keyname As String, ByVal valuename As String) As String
        Dim workval As String = ""
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = My.Computer.Registry.CurrentUser.OpenSubKey(keyname, False)
            If Not key Is Nothing Then
                Select Case key.GetValueKind(valuename)
                    Case RegistryValueKind.MultiString
                        Dim arystrings() As String = CType(key.GetValue(valuename), String())
                        For i As Integer = 0 To arystrings.Length - 1
                            workval &= arystrings(i)
                        Next
                        Return workval
                    Case RegistryValueKind.Binary
                        Dim byte_ar() As Byte = CType(key.GetValue(valuename), Byte())
                        For i As Integer = 0 To byte_ar.Length - 1
                            workval &= Hex(byte_ar(i)).PadLeft(2, "0")
                        Next
                        Return workval
                    Case RegistryValueKind.DWord
                        ' GetValue returns a signed Integer, so a DWORD of -1 formats as
                        ' "FFFFFFFF".
                        Return Format(key.GetValue(valuename), "X8")
                End Select
                ' String, expand-string and QWORD values land here; expand-strings come back with
                ' environment variables already expanded, and QWORDs are in decimal.
                workval = key.GetValue(valuename).ToString
            End If

            '"number" variables convert error handling
            If (workval.Length = 0) Then
                Return ""
            Else
                Return workval
            End If
        Catch ex As Exception
            Return ""
        Finally
            ' Also runs on the early Returns inside the Select, so the key is closed on every
            ' path.
            If key IsNot Nothing Then key.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same conversion rules as rvkvalue_hkcu, but reading under HKEY_CLASSES_ROOT.
    ''' </summary>
    Public Function rvkvalue_hkcr(ByVal keyname As String, ByVal valuename As String) As String
        Dim workval As String = ""
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = My.Computer.Registry.ClassesRoot.OpenSubKey(keyname, False)
            If Not key Is Nothing Then
                Select Case key.GetValueKind(valuename)
                    Case RegistryValueKind.MultiString
                        Dim arystrings() As String = CType(key.GetValue(valuename), String())
                        For i As Integer = 0 To arystrings.Length - 1
                            workval &= arystrings(i)
                        Next
                        Return workval
                    Case RegistryValueKind.Binary
                        Dim byte_ar() As Byte = CType(key.GetValue(valuename), Byte())
                        For i As Integer = 0 To byte_ar.Length - 1
                            workval &= Hex(byte_ar(i)).PadLeft(2, "0")
                        Next
                        Return workval
                    Case RegistryValueKind.DWord
                        Return Format(key.GetValue(valuename), "X8")
                End Select
                workval = key.GetValue(valuename).ToString
            End If
            If (workval.Length = 0) Then
                Return ""
            Else
                Return workval
            End If
        Catch ex As Exception
            Return ""
        Finally
            If key IsNot Nothing Then key.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same conversion rules as rvkvalue_hkcu, but reading under HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Function rvkvalue_hklm(ByVal keyname As String, ByVal valuename As String) As String
        Dim workval As String = ""
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = My.Computer.Registry.LocalMachine.OpenSubKey(keyname, False)
            If Not key Is Nothing Then
                Select Case key.GetValueKind(valuename)
                    Case RegistryValueKind.MultiString
                        Dim arystrings() As String = CType(key.GetValue(valuename), String())
                        For i As Integer = 0 To arystrings.Length - 1
                            workval &= arystrings(i)
                        Next
                        Return workval
                    Case RegistryValueKind.Binary
                        Dim byte_ar() As Byte = CType(key.GetValue(valuename), Byte())
                        For i As Integer = 0 To byte_ar.Length - 1
                            workval &= Hex(byte_ar(i)).PadLeft(2, "0")
                        Next
                        Return workval
                    Case RegistryValueKind.DWord
                        Return Format(key.GetValue(valuename), "X8")
                End Select
                workval = key.GetValue(valuename).ToString
            End If
            If (workval.Length = 0) Then
                Return ""
            Else
                Return workval
            End If
        Catch ex As Exception
            Return ""
        Finally
            If key IsNot Nothing Then key.Close()
        End Try
    End Function

    ''' <summary>
    ''' Streams the file through MD5 without loading it whole and returns 32 lowercase hex
    ''' characters. There is no Try, so a missing or locked file throws to the caller.
    ''' </summary>
    Public Function MD5CalcFile(ByVal filepath As String) As String
        Using reader As New System.IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
            Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim hash() As Byte = md5.ComputeHash(reader)
                Return ByteArrayToString(hash)
            End Using
        End Using
    End Function

    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String
        ' For example, bytes {&HAB, &H01} give "ab01".
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower
    End Function

    ''' <summary>
    ''' The API's return count is not checked, so whatever the 255-character buffer holds is
    ''' returned; if nothing is written, the result is "".
    ''' </summary>
    Public Function GetLongPath(ByVal shortPath As String) As String
        ' Create A StringBuilder To Receive The String
        Dim longPath As New System.Text.StringBuilder(255)

        ' Get The Long Path Name Of The Given Short Path Name
        GetLongPathName(shortPath, longPath, longPath.Capacity)

        ' Return The String
        Return longPath.ToString()
    End Function

    '■●icon extract
    <DllImport("shell32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function ExtractAssociatedIcon(ByVal hInst As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef path As String, ByRef index As Int32) As IntPtr
    End Function

    <DllImport("user32", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The handle comes from the shell, and a zero handle raises a Win32Exception built from the
    ''' last error. The caller owns the returned Icon and is responsible for disposing it.
    ''' </summary>
    Public Function ExtractIcon(ByVal path As String, Optional ByVal index As Int32 = 0) As Icon
        Dim hIcon As IntPtr = ExtractAssociatedIcon(IntPtr.Zero, path, index)
        If hIcon = IntPtr.Zero Then
            Throw New Win32Exception(Marshal.GetLastWin32Error)
        End If
        Dim ico As Icon = Nothing
        Using ico_t As Icon = Icon.FromHandle(hIcon)
            ' Icon.FromHandle does not take ownership of the handle, so a clone is made to hold a
            ' managed copy. The native icon is then destroyed here, which the clone survives.
            ico = CType(ico_t.Clone, Icon)
            DestroyIcon(hIcon)
        End Using
        Return ico
    End Function


    '■●img to base64
    Public Function imgToBase64(imgPath As String) As String
        ' The image is re-encoded in its own format (RawFormat), so the Base64 text reflects that
        ' encoding rather than the file's bytes copied directly. Disposing the image releases the
        ' file lock that FromFile holds.
        Using img As Image = Image.FromFile(imgPath)
            Using ms As New System.IO.MemoryStream
                img.Save(ms, img.RawFormat)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Using
    End Function

End Module

''' <summary>
''' Matches the native process entry layout, with CharSet Auto so szExeFile has the same character
''' width as the Auto-declared Process32First and Process32Next.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
Public Structure PROCESSENTRY32
    Public dwSize As Integer
    Public cntUsage As Integer
    Public th32ProcessID As Integer
    Public th32DefaultHeapID As IntPtr
    Public th32ModuleID As Integer
    Public cntThreads As Integer
    Public th32ParentProcessID As Integer
    Public pcPriClassBase As Integer
    Public dwFlags As Integer
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szExeFile As String
    ''' <summary>
    ''' Computed once from the marshalled layout; it is the value to place in dwSize before
    ''' enumeration.
    ''' </summary>
    Public Shared ReadOnly Size As Integer = Marshal.SizeOf(GetType(PROCESSENTRY32))
End Structure

''' <summary>
''' Holds only the row count; rows of MIB_TCPROW_OWNER_PID follow directly after this count in the
''' same buffer.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure MIB_TCPTABLE_OWNER_PID
    Public NumberOfEntries As Integer
End Structure

''' <summary>
''' Addresses are IPv4 in network byte order, and ports use the low 16 bits in network byte order,
''' so both need conversion before display.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure MIB_TCPROW_OWNER_PID
    Public state As UInteger
    Public localAddress As UInteger
    Public LocalPort As UInteger
    Public RemoteAddress As UInteger
    Public remotePort As UInteger
    Public PID As UInteger
End Structure

''' <summary>
''' Managed form of one TCP row, with addresses as text, ports as Integer and a text field Proc for
''' the owning process.
''' </summary>
Public Class TcpConnection
    Public State As Integer
    Public localAddress As String
    Public LocalPort As Integer
    Public RemoteAddress As String
    Public remotePort As Integer
    Public Proc As String
End Class
