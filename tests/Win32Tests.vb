Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets

Public Class Win32Tests
    <Fact>
    Public Sub EnumProcesses_lists_this_process_with_its_name()
        ' Matching by PID picks the test process out of the snapshot.
        Dim own = Form1.EnumProcesses().Find(Function(p) p.th32ProcessID = Process.GetCurrentProcess().Id)
        Assert.Equal(Path.GetFileName(New Form1().fullPath(Process.GetCurrentProcess())), own.szExeFile)
        ' A running process has at least one thread.
        Assert.True(own.cntThreads > 0)
    End Sub

    <Fact>
    Public Sub fullPath_gives_the_executable_or_nothing_for_an_ended_process()
        Dim sleeper As Process = Process.Start("sleep", "30")
        ' The expected path assumes sleep is installed at /usr/bin/sleep.
        Assert.Equal("/usr/bin/sleep", New Form1().fullPath(sleeper))
        sleeper.Kill()
        sleeper.WaitForExit()
        ' Once the process has ended, fullPath returns "" instead of throwing.
        Assert.Equal("", New Form1().fullPath(sleeper))
    End Sub

    <Fact>
    Public Sub GetAllTCPConnections_shows_a_listener_and_both_ends_of_a_connection()
        Dim f As New Form1()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim client As New TcpClient()
        client.Connect(IPAddress.Loopback, port)
        ' After the connect and the accept, both ends exist, so the table holds three rows
        ' involving this port.
        Dim accepted As TcpClient = listener.AcceptTcpClient()
        Dim clientPort As Integer = CType(client.Client.LocalEndPoint, IPEndPoint).Port
        Dim conns = f.GetAllTCPConnections().Select(Function(r) f.MIB_ROW_To_TCP(r)).ToList()
        Dim own As String = Process.GetCurrentProcess().Id.ToString()
        ' State 2 is listening and 5 established. Proc holds the owning PID as a string.
        Assert.Contains(conns, Function(c) c.localAddress = "127.0.0.1" AndAlso c.LocalPort = port AndAlso c.State = 2 AndAlso c.Proc = own)
        ' Client end: its local port is clientPort and its remote port is the listener's.
        Assert.Contains(conns, Function(c) c.LocalPort = clientPort AndAlso c.remotePort = port AndAlso c.RemoteAddress = "127.0.0.1" AndAlso c.State = 5 AndAlso c.Proc = own)
        ' Accepted end: the same two ports, swapped.
        Assert.Contains(conns, Function(c) c.LocalPort = port AndAlso c.remotePort = clientPort AndAlso c.State = 5 AndAlso c.Proc = own)
        accepted.Close()
        client.Close()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub GetLongPath_gives_an_existing_path_back()
        Dim f As String = Path.GetTempFileName()
        Assert.Equal(f, API.GetLongPath(f))
        File.Delete(f)
        ' A path that no longer exists gives "".
        Assert.Equal("", API.GetLongPath(f))
    End Sub

    <Fact>
    Public Sub ExtractIcon_gives_an_icon_or_throws_for_a_missing_file()
        Dim f As String = Path.GetTempFileName()
        Using ico As Icon = API.ExtractIcon(f)
            ' Even a plain empty temp file is expected to yield a 32-pixel icon.
            Assert.Equal(32, ico.ToBitmap().Width)
        End Using
        File.Delete(f)
        ' Native error 2 is the Win32 file-not-found code.
        Assert.Equal(2, Assert.Throws(Of Win32Exception)(Function() API.ExtractIcon(f)).NativeErrorCode)
    End Sub
End Class
