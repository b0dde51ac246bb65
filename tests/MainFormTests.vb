Imports System.ComponentModel
Imports System.IO
Imports RFIDConfigure

''' <summary>
''' The main window's jobs, through frmMain as the program opens it, against the reader stand-in.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' Gives tests the raw register bytes of the form's private data source, so an edit or a device
    ''' read can be checked at its register index, and a byte can be poked before a read.
    ''' </summary>
    Private Shared Function Registers(ByVal oForm As frmMain) As Byte()
        Return CType(Member(oForm, "m_oDataSource"), clsDataSource).RegisterBuffer
    End Function

    ''' <summary>
    ''' Matching on the port name plus " - " keeps COM1 from picking a COM10 entry. With no match
    ''' the selection is left as it was, and if several entries match, the last one wins.
    ''' </summary>
    Private Shared Sub SelectPort(ByVal oForm As frmMain, ByVal szPort As String)
        With oForm.cboPorts
            For i As Integer = 0 To .Items.Count - 1
                If CStr(.Items(i)).StartsWith(szPort & " - ") Then .SelectedIndex = i
            Next
        End With
    End Sub

    <Fact>
    Public Sub StartListsPortsAndDisablesDeviceButtons()
        ' The two ports from the ports file are expected after "Auto", each shown as the name, " -
        ' " and the text after "=". "Auto" is selected, and only Scan is usable until a device has
        ' been read.
        Ui.Run(Sub()
                   NewMachine()
                   File.WriteAllText(PortsFile, "COM5=127.0.0.1:1" & vbLf & "COM9=127.0.0.1:2" & vbLf)
                   WithMain(Sub(oForm)
                       Assert.Equal("RFID Configure V1.0R0", oForm.Text)
                       Assert.Equal({"Auto", "COM5 - 127.0.0.1:1", "COM9 - 127.0.0.1:2"}, oForm.cboPorts.Items.Cast(Of String)().ToArray())
                       Assert.Equal("Auto", oForm.cboPorts.Text)
                       ' Or on Booleans evaluates all four, so this fails if any one of these
                       ' buttons is enabled.
                       Assert.False(oForm.ButtonRead.Enabled Or oForm.ButtonWrite.Enabled Or oForm.ButtonTest.Enabled Or oForm.ButtonOpen.Enabled)
                       Assert.True(oForm.ButtonScan.Enabled)
                   End Sub)
               End Sub)
    End Sub

    <Fact>
    Public Sub ScanFindsReaderAndShowsItsSkin()
        Ui.Run(Sub()
                   NewMachine()
                   ' COM1 is saved as the last port, but choosing "Auto" makes the scan search. It
                   ' is expected to land on COM10, where the reader answers, and to move the port
                   ' list to that entry.
                   Call New clsINIFile(SettingsFile).SetKeyValue("LastCOMPort", "COM1", "General", 0)
                   Using oReader As New Reader("COM10", "PGM-T1234", "FL20", "V2.10R5")
                       WithMain(Sub(oForm)
                           oForm.cboPorts.SelectedIndex = 0
                           oForm.ButtonScan.PerformClick()
                           Assert.Equal("Read Registers OK!", Status(oForm))
                           ' Assert.IsType matches the exact type, so a skin type derived from
                           ' clsSkin2 would fail here too.
                           Dim oSkin As clsSkin2 = Assert.IsType(Of clsSkin2)(oForm.PropertyGrid1.SelectedObject)
                           Assert.Equal("COM10", oSkin.ConnectTo)
                           Assert.Equal("PGM-T1234", oSkin.FirmwareIdentity)
                           Assert.Equal("V2.10R5", oSkin.FirmwareVersion)
                           Assert.Equal("Buzzer On", oSkin.Buzzer)
                           Assert.StartsWith("COM10 - ", oForm.cboPorts.Text)
                           Assert.True(oForm.ButtonWrite.Enabled)
                       End Sub)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub ScanOnChosenPortAndWithNoReader()
        Ui.Run(Sub()
                   NewMachine()
                   Call New clsINIFile(SettingsFile).SetKeyValue("LastCOMPort", "COM3", "General", 0)
                   WithMain(Sub(oForm)
                       ' With COM3 saved as the last port and no reader anywhere, the scan should
                       ' fail and leave the form idle: Scan enabled and Cancel hidden.
                       oForm.ButtonScan.PerformClick()
                       Assert.Equal("Device is not found!", Status(oForm))
                       Assert.True(oForm.ButtonScan.Enabled And Not oForm.ButtonCancel.Visible)

                       Using oReader As New Reader("COM4", "PGM-T1234", "FL20", "V2.10R5")
                           ' Appending to the ports file while the form is open is expected to
                           ' reach the list without a restart. WaitFor allows for the change not
                           ' arriving at once, and a count of 3 means the COM6 entry is there.
                           File.AppendAllText(PortsFile, "COM6=127.0.0.1:1" & vbLf)
                           Assert.True(WaitFor(Function() oForm.cboPorts.Items.Count = 3))
                           ' Scanning a chosen port with nothing behind it must not fall back to
                           ' other ports, so the COM4 reader never logs the V command.
                           SelectPort(oForm, "COM6")
                           oForm.ButtonScan.PerformClick()
                           Assert.Equal("Device is not found!", Status(oForm))
                           Assert.Null(oForm.PropertyGrid1.SelectedObject)
                           Assert.DoesNotContain("Command: V", oReader.Output)

                           ' Choosing the port where the reader answers then yields its skin,
                           ' bound to that port.
                           SelectPort(oForm, "COM4")
                           oForm.ButtonScan.PerformClick()
                           Assert.IsType(Of clsSkin2)(oForm.PropertyGrid1.SelectedObject)
                           Assert.Equal("COM4", CType(oForm.PropertyGrid1.SelectedObject, clsSkinBase).ConnectTo)
                       End Using
                   End Sub)
               End Sub)
    End Sub

    <Fact>
    Public Sub CancelStopsScan()
        Ui.Run(Sub()
                   NewMachine()
                   File.WriteAllText(PortsFile, "COM1=127.0.0.1:1" & vbLf)
                   Using oReader As New Reader("COM2", "PGM-T1234", "FL20", "V2.10R5")
                       Dim oForm As frmMain = OpenMain()
                       ' The tick has to fire while ButtonScan.PerformClick below is still
                       ' running, so the scan must keep processing window messages. The lambda
                       ' reads oButton when it fires, so reassigning oButton later retargets the
                       ' same timer.
                       Dim oTimer As New Timer With {.Interval = 300}
                       Dim oButton As Button = oForm.ButtonCancel
                       AddHandler oTimer.Tick, Sub()
                                                   oTimer.Stop()
                                                   Assert.True(oForm.ButtonCancel.Visible)
                                                   oButton.PerformClick()
                                               End Sub
                       Try
                           oTimer.Start()
                           ' Cancel pressed mid-scan is expected to end the scan as not found and
                           ' hide Cancel again. The COM2 reader is never queried.
                           oForm.ButtonScan.PerformClick()
                           Assert.Equal("Device is not found!", Status(oForm))
                           Assert.False(oForm.ButtonCancel.Visible)
                           Assert.DoesNotContain("Command: V", oReader.Output)

                           ' Exit during the scan cancels it; the window stays until the scan ends.
                           oButton = oForm.ButtonExit
                           ' Stop in the tick left the timer reusable, so it is simply started
                           ' again for the second scan.
                           oTimer.Start()
                           oForm.ButtonScan.PerformClick()
                           ' Exit during a scan cancels it instead of closing at once, so the form
                           ' is still alive when PerformClick returns.
                           Assert.False(oForm.IsDisposed)
                           Assert.Equal("Device is not found!", Status(oForm))
                       Finally
                           oTimer.Dispose()
                           CloseMain(oForm)
                       End Try
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub ReadAndWriteOnlyChangedRegisters()
        Ui.Run(Sub()
                   NewMachine()
                   Using oReader As New Reader("COM3", "PGM-T1234", "FL20", "V2.10R5")
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Dim oSkin As Object = oForm.PropertyGrid1.SelectedObject
                           ' Setting the value through the property descriptor, as the grid would,
                           ' is expected to change register 128 at once, before anything is
                           ' written.
                           TypeDescriptor.GetProperties(oSkin)("Buzzer").SetValue(oSkin, "Buzzer Off")
                           Assert.Equal(0, Registers(oForm)(128))
                           ' Write is expected to send exactly one C command, for the one register
                           ' that changed, and the reader logs register 128 going from FF to 00.
                           oForm.ButtonWrite.PerformClick()
                           Assert.Equal("Write Registers OK", Status(oForm))
                           Assert.Equal(1, oReader.Output.Where(Function(s) s.StartsWith("Command: C")).Count())
                           Assert.Contains("Register 128: FF -> 00", oReader.Output)

                           ' Poking 7 into the local buffer and then reading shows that Read
                           ' replaces local bytes with the device's, which still holds 00 from the
                           ' write.
                           Registers(oForm)(128) = 7
                           oForm.ButtonRead.PerformClick()
                           Assert.Equal("Read Registers OK!", Status(oForm))
                           Assert.Equal(0, Registers(oForm)(128))
                       End Sub)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub DefaultWritesTheMatchingDefaultFile()
        Ui.Run(Sub()
                   NewMachine()
                   ' The reader is given this register file. Each pair of hex digits is one
                   ' register, so registers 0 and 1 are FF and register 2 is 00.
                   Dim szRegisters As String = Path.GetTempFileName()
                   File.WriteAllText(szRegisters, "[RFIDRegisters]" & vbLf & "Registers = FFFF00" & vbLf)
                   Using oReader As New Reader("COM3", "PGM-T1234", "FL20", "V2.10R5", szRegisters)
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Assert.Equal(0, Registers(oForm)(2))
                           ' Default is expected to find the default file that matches this
                           ' device, write register 2 back to FF, and update the local buffer to
                           ' match.
                           oForm.ButtonDefault.PerformClick()
                           Assert.Equal("Write Registers OK", Status(oForm))
                           Assert.Contains("Register 2: 00 -> FF", oReader.Output)
                           Assert.Equal(255, Registers(oForm)(2))
                       End Sub)
                   End Using
                   ' For a device with no matching default file the button stays enabled, and the
                   ' failure shows only in the status text.
                   Using oReader As New Reader("COM4", "PGM-X9", "PCR330", "V1.00R1")
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Assert.True(oForm.ButtonDefault.Enabled)
                           oForm.ButtonDefault.PerformClick()
                           Assert.Equal("Can't load default file!", Status(oForm))
                       End Sub)
                   End Using
               End Sub)
    End Sub

    ''' <summary>
    ''' Save and Open ask for a file in a modal dialog, so this makes the calls their handlers make
    ''' once a file is chosen.
    ''' </summary>
    <Fact>
    Public Sub SaveAndOpenRegisterFiles()
        Dim oSource As New clsDataSource With {.FirmwareIdentity = "PGM-T1234"}
        oSource.Register(5) = &HA5
        Dim szFile As String = Path.GetTempFileName()
        With New clsINIFile(szFile)
            .SetKeyValue("Module", oSource.FirmwareIdentity, "RFIDRegisters", 0)
            ' 512 / 16 is a Double division giving 32, the wrap width. The 1024 hex digits of 512
            ' registers therefore become 32 Registers lines after the section and Module lines.
            .SetKeyValue("Registers", oSource.RegisterBufferHex, "RFIDRegisters", 512 / 16)
        End With
        Dim szLines() As String = File.ReadAllLines(szFile)
        Assert.Equal("[RFIDRegisters]", szLines(0))
        Assert.Equal("Module = PGM-T1234", szLines(1))
        Assert.Equal(2 + 32, szLines.Length)
        ' The first line carries registers 0 to 15: five 00 pairs give ten zeros, then A5 for
        ' register 5, then ten more 00 pairs give twenty zeros, 32 digits in all.
        Assert.Equal("Registers = 0000000000A5" & New String("0"c, 20), szLines(2))

        Dim oOpened As New clsDataSource
        Dim szValue As String = Nothing
        ' Reading the key back joins its 32 lines, so the opened buffer must equal the saved one
        ' byte for byte.
        Assert.True(New clsINIFile(szFile).GetKeyValue("Registers", szValue, Nothing, "RFIDRegisters"))
        oOpened.RegisterBufferHex = szValue
        Assert.Equal(oSource.RegisterBuffer, oOpened.RegisterBuffer)

        ' With Module present but no Registers key, GetKeyValue returns False.
        File.WriteAllText(szFile, "[RFIDRegisters]" & vbLf & "Module = FL20" & vbLf)
        Assert.False(New clsINIFile(szFile).GetKeyValue("Registers", szValue, Nothing, "RFIDRegisters"))
    End Sub

    <Fact>
    Public Sub ExitKeepsLastPortForNextStart()
        Ui.Run(Sub()
                   NewMachine()
                   Using oReader As New Reader("COM3", "PGM-T1234", "FL20", "V2.10R5")
                       File.AppendAllText(PortsFile, "COM7=127.0.0.1:1" & vbLf)
                       ' Exit without a scan is expected to leave the settings file byte for byte
                       ' unchanged.
                       Dim szBefore As String = File.ReadAllText(SettingsFile)
                       Dim oForm As frmMain = OpenMain()
                       oForm.ButtonExit.PerformClick()
                       CloseMain(oForm)
                       Assert.Equal(szBefore, File.ReadAllText(SettingsFile))

                       oForm = OpenMain()
                       ' After a scan that connects on COM3, Exit is expected to save that port
                       ' and its serial settings in [General].
                       oForm.ButtonScan.PerformClick()
                       oForm.ButtonExit.PerformClick()
                       CloseMain(oForm)
                       Dim szValue As String = Nothing
                       Dim oINIFile As New clsINIFile(SettingsFile)
                       Assert.True(oINIFile.GetKeyValue("LastCOMPort", szValue, Nothing, "General"))
                       Assert.Equal("COM3", szValue)
                       Assert.True(oINIFile.GetKeyValue("LastSettings", szValue, Nothing, "General"))
                       Assert.Equal("9600,N,8,1", szValue)

                       oForm = OpenMain()
                       Try
                           ' The next start preselects the saved port, even with COM7 also in the
                           ' list.
                           Assert.StartsWith("COM3 - ", oForm.cboPorts.Text)
                       Finally
                           CloseMain(oForm)
                       End Try
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub PortsPlugInAndRemove()
        Ui.Run(Sub()
                   NewMachine()
                   WithMain(Sub(oForm)
                       ' Creating the reader plugs in COM8 while the form runs. The status names
                       ' the port and, in parentheses, the entry's text after "COM8 - ";
                       ' Substring(7) cuts off that seven-character prefix.
                       Dim oReader As New Reader("COM8", "PGM-T1234", "FL20", "V2.10R5")
                       Assert.True(WaitFor(Function() oForm.cboPorts.Items.Count = 2))
                       Assert.Equal("COM8(" & oForm.cboPorts.Items(1).Substring(7) & ") is plug-in", Status(oForm))
                       ' Disposing the reader unplugs it, so the list drops back to Auto alone and
                       ' the status ends with "is remove".
                       oReader.Dispose()
                       Assert.True(WaitFor(Function() oForm.cboPorts.Items.Count = 1))
                       Assert.EndsWith(") is remove", Status(oForm))

                       oReader = New Reader("COM8", "PGM-T1234", "FL20", "V2.10R5")
                       Assert.True(WaitFor(Function() oForm.cboPorts.Items.Count = 2))
                       ' Losing the port the form is connected to is expected to close it, clear
                       ' the grid, disable Write and fall back to Auto.
                       oForm.ButtonScan.PerformClick()
                       Assert.NotNull(oForm.PropertyGrid1.SelectedObject)
                       oReader.Dispose()
                       Assert.True(WaitFor(Function() Status(oForm).EndsWith("is closed && remove")))
                       Assert.Null(oForm.PropertyGrid1.SelectedObject)
                       Assert.False(oForm.ButtonWrite.Enabled)
                       Assert.Equal("Auto", oForm.cboPorts.Text)
                   End Sub)
               End Sub)
    End Sub

End Class
