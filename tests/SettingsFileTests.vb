Imports System.IO
Imports RFIDConfigure

''' <summary>
''' The settings and register files: clsINIFile reading and editing through clsTextFile.
''' </summary>
Public Class SettingsFileTests

    ''' <summary>
    ''' Each call gets a fresh temporary file, so tests never share file contents.
    ''' </summary>
    Private Shared Function NewFile(ByVal szText As String) As String
        Dim szPath As String = Path.GetTempFileName()
        File.WriteAllText(szPath, szText)
        Return szPath
    End Function

    ''' <summary>
    ''' The "(default)" fallback lets a test tell a missing key from any real value; GetKeyValue's
    ''' return value is ignored here.
    ''' </summary>
    Private Shared Function Value(ByVal oINIFile As clsINIFile, ByVal szKey As String, ByVal szSection As String) As String
        Dim szValue As String = Nothing
        oINIFile.GetKeyValue(szKey, szValue, "(default)", szSection)
        Return szValue
    End Function

    <Fact>
    Public Sub GetKeyValueReadsSectionsAgainAndAgain()
        ' The file mixes CRLF and LF line ends and has a commented-out key, a blank line, and the
        ' same key in two sections.
        Dim oINIFile As New clsINIFile(NewFile(
            "[General]" & vbCrLf & "LastCOMPort = COM3" & vbCrLf & ";Old = 1" & vbCrLf &
            vbCrLf & "[FL20]" & vbLf & "DeviceSkin = Skin2" & vbLf & "Path = C:\\new\tx" & vbLf & "[Other]" & vbLf & "LastCOMPort = COM9"))
        ' Key and section names match regardless of case. A Nothing section is expected to return
        ' COM3 from [General], not COM9 from [Other].
        Assert.Equal("COM3", Value(oINIFile, "lastcomport", "general"))
        Assert.Equal("COM3", Value(oINIFile, "LastCOMPort", Nothing))
        Assert.Equal("Skin2", Value(oINIFile, "DeviceSkin", "FL20"))
        ' Backslash escapes are decoded: \\ becomes one backslash and \t a tab.
        Assert.Equal("C:\new" & vbTab & "x", Value(oINIFile, "Path", "FL20"))
        ' Reading [General] again after [FL20] must give the same value as the first read.
        Assert.Equal("COM3", Value(oINIFile, "LastCOMPort", "General"))
        ' A line starting with ; is a comment, not the key Old.
        Assert.Equal("(default)", Value(oINIFile, "Old", "General"))
        Assert.Equal("(default)", Value(oINIFile, "DeviceSkin", "General"))
        Assert.Equal("(default)", Value(oINIFile, "DeviceSkin", "Missing"))
        Assert.Equal("(default)", Value(New clsINIFile(Path.GetTempPath() & "missing-" & Guid.NewGuid().ToString() & ".ini"), "A", "General"))
    End Sub

    <Fact>
    Public Sub SetKeyValueWrapsReplacesAndAdds()
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".cfg")
        Dim oINIFile As New clsINIFile(szPath)
        ' A wrap width of 3 splits the value over repeated Registers lines of three characters,
        ' and reading joins them back. A missing file and section are created.
        Assert.True(oINIFile.SetKeyValue("Registers", "ABCDEFG", "RFIDRegisters", 3))
        Assert.Equal({"[RFIDRegisters]", "Registers = ABC", "Registers = DEF", "Registers = G"}, File.ReadAllLines(szPath))
        Assert.Equal("ABCDEFG", Value(oINIFile, "Registers", "RFIDRegisters"))

        ' Setting the key again, in any case, replaces all three lines with one and keeps the
        ' stored name Registers. A new key goes to the end of its section, and a new section goes
        ' after a blank line.
        Assert.True(oINIFile.SetKeyValue("registers", "XY", "RFIDRegisters", 0))
        Assert.True(oINIFile.SetKeyValue("Module", "FL20", "RFIDRegisters", 0))
        Assert.True(oINIFile.SetKeyValue("Name", "a" & vbCrLf & "b", "Other", 0))
        Assert.True(oINIFile.SetKeyValue("Spaced", " a ", "Other", 0))
        ' A CRLF inside a value is written as \n, a value with edge spaces is quoted, and both
        ' read back unchanged.
        Assert.Equal({"[RFIDRegisters]", "Registers = XY", "Module = FL20", "", "[Other]", "Name = a\nb", "Spaced = "" a """}, File.ReadAllLines(szPath))
        Assert.Equal(" a ", Value(oINIFile, "Spaced", "Other"))
        Assert.Equal("FL20", Value(oINIFile, "Module", "RFIDRegisters"))
        Assert.Equal("a" & vbCrLf & "b", Value(oINIFile, "Name", "Other"))
        ' No .tmp file is left beside the target afterwards.
        Assert.False(File.Exists(szPath & ".tmp"))
    End Sub

    <Fact>
    Public Sub DeleteKeyRemovesEveryLineOfTheKey()
        Dim szPath As String = NewFile("[A]" & vbLf & "Registers = 12" & vbLf & "Keep = 1" & vbLf & "Registers = 34" & vbLf & vbLf & vbLf & "[B]" & vbLf & "Registers = 56")
        Dim oINIFile As New clsINIFile(szPath)
        ' Every Registers line of [A] is removed, matched without regard to case, while [B] keeps
        ' its own; the run of blank lines before [B] ends up as one.
        Assert.True(oINIFile.DeleteKey("REGISTERS", "A"))
        Assert.Equal({"[A]", "Keep = 1", "", "[B]", "Registers = 56"}, File.ReadAllLines(szPath))
        ' A missing file gives False.
        Assert.False(New clsINIFile(szPath & ".missing").DeleteKey("Keep", "A"))
    End Sub

    <Fact>
    Public Sub FindINIFileMatchesModule()
        Dim szDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(szDir)
        ' Module lists several names separated by commas, with spaces around some of them.
        File.WriteAllText(Path.Combine(szDir, "a.cfg"), "[RFIDRegisters]" & vbLf & "Module = A100, B200 ,C300" & vbLf)
        File.WriteAllText(Path.Combine(szDir, "b.cfg"), "[RFIDRegisters]" & vbLf & "Module = FL20X" & vbLf & "[General]" & vbLf & "Version = 1.5" & vbLf)
        File.WriteAllText(Path.Combine(szDir, "c.ini"), "[RFIDRegisters]" & vbLf & "Module = PCR330" & vbLf)
        Try
            ' SetFindVersion is shared state, so it is cleared first and restored in Finally for
            ' other tests.
            clsINIFile.SetFindVersion(0, Nothing, Nothing)
            ' Matching works on whole list items and ignores case and surrounding spaces, so FL20
            ' does not match FL20X. The .ini file is skipped because only cfg files are searched,
            ' and a trailing backslash on the folder makes no difference.
            Assert.EndsWith("a.cfg", clsINIFile.FindINIFile(szDir & "\", "Module", "B200", "RFIDRegisters", "cfg", ",").FullPath)
            Assert.EndsWith("b.cfg", clsINIFile.FindINIFile(szDir, "Module", "fl20x", "RFIDRegisters", "cfg", ",").FullPath)
            Assert.Null(clsINIFile.FindINIFile(szDir, "Module", "FL20", "RFIDRegisters", "cfg", ","))
            Assert.Null(clsINIFile.FindINIFile(szDir, "Module", "PCR330", "RFIDRegisters", "cfg", ","))
            ' With a minimum of 2.0 read from General/Version, b.cfg at 1.5 no longer qualifies.
            clsINIFile.SetFindVersion(2.0, "Version", "General")
            Assert.Null(clsINIFile.FindINIFile(szDir, "Module", "FL20X", "RFIDRegisters", "cfg", ","))
        Finally
            clsINIFile.SetFindVersion(0, Nothing, Nothing)
        End Try
    End Sub

End Class
