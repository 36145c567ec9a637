<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ApiTests
    <Fact>
    Public Sub GetFileSize_names_each_unit()
        ' The expected strings put the number straight before the unit with no space and no
        ' decimals. 512 is below 1024, so it stays in bytes.
        Assert.Equal("512bytes", API.GetFileSize(512))
        Assert.Equal("1KB", API.GetFileSize(1024))
        ' 1300000 / 1048576 is about 1.24, yet the expected result is "1MB": the fraction is not
        ' shown.
        Assert.Equal("1MB", API.GetFileSize(1300000))
        Assert.Equal("1GB", API.GetFileSize(1073741824UL))
        Assert.Equal("1TB", API.GetFileSize(1099511627776UL))
        ' 2251799813685248 is 2 × 1024^5, so it lands in the petabyte unit as exactly 2.
        Assert.Equal("2PB", API.GetFileSize(2251799813685248UL))
    End Sub

    <Fact>
    Public Sub MD5CalcFile_hashes_the_file()
        Dim f As String = Path.GetTempFileName()
        ' WriteAllText writes UTF-8 with no byte order mark, so the file holds exactly the three
        ' bytes of "abc" that the expected digest is for.
        File.WriteAllText(f, "abc")
        ' The digest is expected as 32 lowercase hex digits.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", API.MD5CalcFile(f))
        File.Delete(f)
        ' Once the file is gone, FileNotFoundException comes out of MD5CalcFile instead of a
        ' result.
        Assert.Throws(Of FileNotFoundException)(Function() API.MD5CalcFile(f))
    End Sub

    <Fact>
    Public Sub HexToString_reads_digit_pairs_and_drops_an_odd_one()
        ' "41" and "42" are read as one byte each, giving 'A' and 'B'. The unpaired trailing "4"
        ' adds nothing.
        Assert.Equal("AB", New Form1().HexToString("41424"))
    End Sub

    <Fact>
    Public Sub rvkvalue_reads_each_kind_in_each_hive()
        ' Each reader is paired with the hive it reads, so the same writes and checks run once per
        ' hive.
        Dim readers As New Dictionary(Of RegistryKey, Func(Of String, String, String)) From {
            {Registry.LocalMachine, AddressOf API.rvkvalue_hklm},
            {Registry.CurrentUser, AddressOf API.rvkvalue_hkcu},
            {Registry.ClassesRoot, AddressOf API.rvkvalue_hkcr}}
        For Each pair In readers
            ' The Using block closes the written key before the reader opens it again.
            Using k As RegistryKey = pair.Key.CreateSubKey("rvktest")
                k.SetValue("s", "text")
                k.SetValue("m", New String() {"a", "b"}, RegistryValueKind.MultiString)
                k.SetValue("b", New Byte() {&HA, &HFF}, RegistryValueKind.Binary)
                k.SetValue("d", 255, RegistryValueKind.DWord)
                k.SetValue("q", 7L, RegistryValueKind.QWord)
            End Using
            Dim read = pair.Value
            Assert.Equal("text", read("rvktest", "s"))
            ' Expected formats: a multi-string is joined with no separator, binary is two
            ' uppercase hex digits per byte, a DWord is padded to eight hex digits, and a QWord is
            ' decimal.
            Assert.Equal("ab", read("rvktest", "m"))
            Assert.Equal("0AFF", read("rvktest", "b"))
            Assert.Equal("000000FF", read("rvktest", "d"))
            Assert.Equal("7", read("rvktest", "q"))
            ' A missing value and a missing key both give "" rather than an exception.
            Assert.Equal("", read("rvktest", "missing"))
            Assert.Equal("", read("nokey", "s"))
            ' Removing the key per hive leaves each loop pass and later tests without leftovers.
            pair.Key.DeleteSubKeyTree("rvktest")
        Next
    End Sub

    <Fact>
    Public Sub listallsubkeys_lists_leaves_or_the_full_tree_and_logs_errors()
        ' CreateSubKey also creates the intermediate "lt\a". Close releases each handle right
        ' away.
        Registry.CurrentUser.CreateSubKey("lt\a\a1").Close()
        Registry.CurrentUser.CreateSubKey("lt\b").Close()
        ' errcode_ar is a shared field, so it is reset here to count only this test's errors.
        Form1.errcode_ar = New List(Of String)
        Dim leaves As New List(Of String)
        API.listallsubkeys(leaves, "HKCU", "lt", False)
        ' With False, only keys that have no subkeys are collected, and b is expected before a1.
        Assert.Equal({"lt\b", "lt\a\a1"}, leaves)
        Dim tree As New List(Of String)
        API.listallsubkeys(tree, "HKCU", "lt", True)
        ' With True, the root and every key are collected, each parent ahead of its own children.
        Assert.Equal({"lt", "lt\b", "lt\a", "lt\a\a1"}, tree)
        Registry.CurrentUser.DeleteSubKeyTree("lt")
        Assert.Empty(Form1.errcode_ar)
        ' A 300-character name is longer than the registry's 255-character key name limit. Exactly
        ' one error is expected, and it starts with the hive abbreviation and the key.
        API.listallsubkeys(New List(Of String), "HKCU", New String("x"c, 300), False)
        Assert.Single(Form1.errcode_ar)
        Assert.StartsWith("HKCU\xxx", Form1.errcode_ar(0))
    End Sub

    <Fact>
    Public Sub filterAdd_fills_the_seven_lists()
        Dim f As New Form1()
        ' Entries are expected lowercase and wrapped in square brackets, whether names, key paths
        ' or full file paths.
        f.filterAdd()
        Assert.Contains("[6to4svc.dll]", f.filter_svc_dll)
        Assert.Contains("[audiosrv]", f.filter_default_svc)
        Assert.Contains("[*\shell\removeproperties]", f.filter_shellarray)
        Assert.Contains("[1394ohci]", f.filter_drivers)
        Assert.Contains("[hkcr\*\shell\removeproperties\droptarget]", f.filter_shell_op)
        Assert.Contains("[hkcr\*\shellex\contextmenuhandlers\open with]", f.filter_shell_ex)
        Assert.Contains("[c:\windows\system32\mshtml.dll]", f.filter_ieExt)
    End Sub
End Class
