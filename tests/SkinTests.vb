Imports System.ComponentModel
Imports RFIDConfigure

''' <summary>
''' The settings pages: each skin family on a data source filled as a scan fills it, edited
''' through its property descriptors as the grid edits it, and the skin choice.
''' </summary>
Public Class SkinTests

    ''' <summary>
    ''' A data source as a scan leaves it: the device's identity and its 512 registers, all FF.
    ''' </summary>
    Private Shared Function Scanned() As clsDataSource
        ' Every register starts at FF, so any edit shows up as a byte that differs from FF.
        Dim oSource As New clsDataSource With {.DeviceName = "FL20", .FirmwareIdentity = "PGM-T1234", .FirmwareVersion = "V2.10R5", .ConnectTo = "COM3"}
        Dim bRegisters(511) As Byte
        For i As Integer = 0 To 511
            bRegisters(i) = &HFF
        Next
        oSource.RegisterBuffer = bRegisters
        Return oSource
    End Function

    ''' <summary>
    ''' Returns the text the grid shows for a property: its converter's ConvertToString, with a
    ''' context naming the instance and descriptor.
    ''' </summary>
    Private Shared Function Shown(ByVal oSkin As Object, ByVal szProperty As String) As String
        Dim oDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(oSkin)(szProperty)
        Return oDescriptor.Converter.ConvertToString(New GridContext(oSkin, szProperty), oDescriptor.GetValue(oSkin))
    End Function

    <Fact>
    Public Sub Skin1ShowsDeviceInformationOnly()
        Dim oSkin As New clsSkin1(Scanned())
        ' Only browsable properties count, and their display names are sorted so the comparison
        ' ignores declaration order.
        Dim szNames As List(Of String) = TypeDescriptor.GetProperties(oSkin).Cast(Of PropertyDescriptor)().Where(Function(p) p.IsBrowsable).Select(Function(p) p.DisplayName).ToList()
        szNames.Sort()
        Assert.Equal({"Connect To", "Device name", "Firmware Identity Number", "Firmware Version"}, szNames)
        Assert.Equal("PGM-T1234", Shown(oSkin, "FirmwareIdentity"))
    End Sub

    <Fact>
    Public Sub Skin2EditsLandInTheirRegisters()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin As New clsSkin2(oSource)
        ' These are the texts shown on all-FF registers.
        Assert.Equal("USA", Shown(oSkin, "Language"))
        Assert.Equal("002 - STX", Shown(oSkin, "FrameStart"))
        Assert.Equal("1, 10, 1, 8", Shown(oSkin, "Mifare1KFilter"))

        ' Each edit is typed text passed through the property's converter, as the grid does.
        GridContext.Edit(oSkin, "Buzzer", "Buzzer Off")
        GridContext.Edit(oSkin, "Language", "Germany")
        GridContext.Edit(oSkin, "Baudrate", "19200 bps")
        GridContext.Edit(oSkin, "FrameStart", "065 - A")
        GridContext.Edit(oSkin, "NumberInKeypad", "True")
        GridContext.Edit(oSkin, "OutputUARTFormat", "Dec")
        GridContext.Edit(oSkin, "Prefix", "AB")
        GridContext.Edit(oSkin, "Mifare1KFilter", "2, 8")
        ' Buzzer Off puts 0 in 128, Germany puts 2 in 210, 19200 bps puts 8 in 209, and "065 - A"
        ' puts decimal 65 (0x41) in 130. NumberInKeypad True puts 0 in 136, and Dec puts FE in
        ' 213.
        Assert.Equal({0, 2, 8, &H41, 0, &HFE}, {oSource(128), oSource(210), oSource(209), oSource(130), oSource(136), oSource(213)})
        ' Prefix AB fills 160 and 161 with ASCII codes, and the other two of its four registers
        ' stay FF.
        Assert.Equal(New Byte() {&H41, &H42, &HFF, &HFF}, oSource.RegisterBytes(160, 4))
        ' Entering two filter numbers sets 144 and 145, while 224 and 225 receive the 1 and 8
        ' shown before.
        Assert.Equal({2, 8, 1, 8}, {oSource(144), oSource(145), oSource(224), oSource(225)})
        Assert.True(oSkin.NumberInKeypad)
        Dim iBaudrate As Integer
        Assert.True(oSkin.GetBaudrateValue(iBaudrate))
        Assert.Equal(19200, iBaudrate)
        Dim bLanguage As Byte
        Assert.True(oSkin.GetLanguageValue(bLanguage))
        Assert.Equal(2, bLanguage)

        GridContext.Edit(oSkin, "NumberInKeypad", "False")
        ' NumberInKeypad is stored inverted: True writes 0 and False writes 255.
        Assert.Equal(255, oSource(136))
        Dim oFilter As Object = oSkin.Mifare1KFilter
        ' Setting HEXLength on the filter object through its own descriptor writes straight to
        ' register 225, and the parent's text follows.
        TypeDescriptor.GetProperties(oFilter)("HEXLength").SetValue(oFilter, 5)
        Assert.Equal(5, oSource(225))
        Assert.Equal("2, 8, 1, 5", Shown(oSkin, "Mifare1KFilter"))
    End Sub

    <Fact>
    Public Sub Skin2HotKeyThroughItsEditor()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin As New clsSkin2(oSource)
        Ui.Run(Sub()
                   ' The callback runs once the editor dialog is shown; it fills the dialog and
                   ' presses OK, so EditWithEditor gets a result with no user input.
                   Dim oText As New GridContext(oSkin, "HotKey", Sub(oDialog)
                                                                     Dim oEditor As frmHotKeyUIEditor = oDialog
                                                                     oEditor.RichTextBox1.Text = "AB1"
                                                                     oEditor.btnOK.PerformClick()
                                                                 End Sub)
                   oText.EditWithEditor()
                   ' Typed text is stored as one ASCII code per register from 112, and the fourth
                   ' register stays FF.
                   Assert.Equal(New Byte() {&H41, &H42, &H31, &HFF}, oSource.RegisterBytes(112, 4))

                   Dim oCombo As New GridContext(oSkin, "HotKey", Sub(oDialog)
                                                                      Dim oEditor As frmHotKeyUIEditor = oDialog
                                                                      ' In combo mode the keys come from the keyboard
                                                                      ' hook, so messages are fed to it directly: Ctrl
                                                                      ' down, A down, A up, Ctrl up.
                                                                      oEditor.RadioButton2.Checked = True
                                                                      Dim oHook As Object = Member(oEditor, "m_oKeyboardHook")
                                                                      KeyMessages.Send(oHook, Windows.Forms.Keys.ControlKey, &H1D, True)
                                                                      KeyMessages.Send(oHook, Windows.Forms.Keys.A, &H1E, True)
                                                                      KeyMessages.Send(oHook, Windows.Forms.Keys.A, &H1E, False)
                                                                      KeyMessages.Send(oHook, Windows.Forms.Keys.ControlKey, &H1D, False)
                                                                      oEditor.btnOK.PerformClick()
                                                                  End Sub)
                   oCombo.EditWithEditor()
               End Sub)
        ' The Left Ctrl press is stored as A2 and its release as AA (press plus 8); the release of
        ' A itself is not stored.
        Assert.Equal(New Byte() {&HA2, &H41, &HAA, &HFF}, oSource.RegisterBytes(112, 4))
        Assert.Equal("{Left Ctrl}+A+{Left Ctrl}", oSkin.HotKey)
    End Sub

    <Fact>
    Public Sub Skin2AAndManufacturerScanCards()
        For Each oSkin As clsSkin2 In {New clsSkin2A(Scanned()), New clsSkin2C_Manufacturer(Scanned())}
            Dim oSource As clsDataSource = Member(oSkin, "m_oDataSource")
            Assert.Equal("EM125K+Felica+Mifare", Shown(oSkin, "ScanCards"))
            GridContext.Edit(oSkin, "ScanCards", "Mifare+Felica")
            ' Register 132 keeps one bit per card type, with a set bit meaning on. FF shows all
            ' three, FE (bit 0 clear) drops EM125K, and Disable all clears the low three bits to
            ' F8; names are always shown in a fixed order.
            Assert.Equal(&HFE, oSource(132))
            Assert.Equal("Felica+Mifare", Shown(oSkin, "ScanCards"))
            GridContext.Edit(oSkin, "ScanCards", "Disable all")
            Assert.Equal(&HF8, oSource(132))
        Next
    End Sub

    <Fact>
    Public Sub Skin2BAndSkin2COutputOrderAndDelimiter()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin2B As New clsSkin2B(oSource)
        ' MSB first is what FF shows, and LSB First writes 0 to 137.
        Assert.Equal("MSB First (Default)", Shown(oSkin2B, "OutputIDOrder"))
        GridContext.Edit(oSkin2B, "OutputIDOrder", "LSB First")
        Assert.Equal(0, oSource(137))

        ' clsSkin2C on the same data source reads that 0 as LSB First, so both skins use the same
        ' register.
        Dim oSkin2C As New clsSkin2C(oSource)
        Assert.Equal("LSB First", Shown(oSkin2C, "OutputIDOrder"))
        GridContext.Edit(oSkin2C, "Delimiter", "None")
        Assert.Equal(3, oSource(208))
        Assert.Equal("None", Shown(oSkin2C, "Delimiter"))
    End Sub

    <Fact>
    Public Sub Skin3OutputInterface()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin As New clsSkin3(oSource)
        ' An FF in 211 counts as RS232 output, and Wiegand writes 0, which turns that off.
        ' Propertys returns a property's display text by name.
        Assert.True(oSkin.IsRS232OutputDevice())
        GridContext.Edit(oSkin, "OutputInterface", "Wiegand")
        Assert.Equal(0, oSource(211))
        Assert.False(oSkin.IsRS232OutputDevice())
        Assert.Equal("Wiegand", oSkin.Propertys("OutputInterface"))
    End Sub

    <Fact>
    Public Sub Skin4FamilyLedsAndCheckMethod()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin As New clsSkin4C(oSource)
        Assert.Equal("Default (Green)", Shown(oSkin, "StandbyLED"))
        GridContext.Edit(oSkin, "StandbyLED", "Red")
        GridContext.Edit(oSkin, "ReadEventLED", "Blue")
        ' Both LED choices land in register 140, which reads 0x53 after the two edits.
        Assert.Equal(&H53, oSource(140))
        Assert.Equal("None", oSkin.Propertys("CheckMethod"))
        GridContext.Edit(oSkin, "CheckMethod", "Sum")
        Assert.Equal(&H10, oSource(142))
        ' The call gives the same text through the clsSkinBase type. An unknown name gives
        ' Nothing, and so does CheckMethod on clsSkin4.
        Assert.Equal("Sum", CType(oSkin, clsSkinBase).Propertys("CheckMethod"))
        Assert.Null(oSkin.Propertys("Unknown"))
        Assert.Null(New clsSkin4(oSource).Propertys("CheckMethod"))
    End Sub

    <Fact>
    Public Sub SetSkinChoosesByRomNumberThenVersion()
        Ui.Run(Sub()
                   ' The sections set H61 by device name, and PGM-H61 by firmware identity with
                   ' three version-bounded skins. M2, and an Odd section naming a skin that does
                   ' not exist, are added too.
                   NewMachine(vbLf & "[H61]" & vbLf & "DeviceSkin = Skin3" & vbLf & "[PGM-H61]" & vbLf & "DeviceSkin = Skin2" & vbLf &
                              "DeviceSkinCount = 3" & vbLf & "DeviceVersion1 = V1.00R0" & vbLf & "DeviceSkin1 = Skin2A" & vbLf &
                              "DeviceVersion2 = V2.05R0" & vbLf & "DeviceSkin2 = Skin2B" & vbLf & "DeviceVersion3 = V3.00R0" & vbLf &
                              "DeviceSkin3 = Skin4" & vbLf & "[M2]" & vbLf & "DeviceSkin = Skin2C" & vbLf & "[Odd]" & vbLf & "DeviceSkin = Skin9" & vbLf)
                   WithMain(Sub(oForm)
                       Dim SkinFor = Function(szName As String, szRom As String, szVersion As String) As clsSkinBase
                                         Invoke(oForm, "SetSkin", szName, szRom, szVersion)
                                         Return Member(oForm, "m_oSkin")
                                     End Function
                       ' An identity with no section falls back to the device-name section, giving
                       ' Skin3.
                       Assert.IsType(Of clsSkin3)(SkinFor("H61", "PGM-X", "V2.10R5"))
                       ' Below the first listed version, V1.00R0, the identity's plain DeviceSkin
                       ' applies. V2.10R5 lies between V2.05R0 and V3.00R0 and takes Skin2B, and
                       ' reaching V3.00R0 exactly takes Skin4.
                       Assert.IsType(Of clsSkin2)(SkinFor("H61", "PGM-H61", "V0.50R0"))
                       Assert.IsType(Of clsSkin2B)(SkinFor("H61", "PGM-H61", "V2.10R5"))
                       Assert.IsType(Of clsSkin4)(SkinFor("H61", "PGM-H61", "V3.00R0"))
                       ' The Skin3 made here is kept: another identity that leads to the same skin
                       ' reuses the object, and a name with no section at all leaves it in place.
                       Dim oSkin As clsSkinBase = SkinFor("H61", "PGM-X", "V1.00R0")
                       Assert.Same(oSkin, SkinFor("H61", "PGM-Y", "V1.00R0"))
                       Assert.Same(oSkin, SkinFor("None", "PGM-None", "V1.00R0"))
                       ' Skin9 names no known skin, so clsSkin1 is used.
                       Assert.IsType(Of clsSkin1)(SkinFor("Odd", "PGM-X", "V1.00R0"))
                       Assert.IsType(Of clsSkin2C)(SkinFor("M2", "PGM-X", "V1.00R0"))
                       ' The manufacturer flag is private and is set by reflection; with it set,
                       ' M2's Skin2C becomes clsSkin2C_Manufacturer.
                       oForm.GetType().GetField("m_bIsManufacturer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(oForm, True)
                       Assert.IsType(Of clsSkin2C_Manufacturer)(SkinFor("M2", "PGM-X", "V1.00R0"))
                   End Sub)
               End Sub)
    End Sub

    <Fact>
    Public Sub StringToVersionReadsMajorMinorRevision()
        Ui.Run(Sub()
                   NewMachine()
                   WithMain(Sub(oForm)
                       ' The text becomes major + minor/1000 + revision/1000000, so V2.10R5 gives
                       ' 2 + 0.010 + 0.000005 = 2.010005, compared to nine decimals. The leading V
                       ' is optional, and text without a minor or an R part gives -1.
                       Assert.Equal(2.010005, CDbl(Invoke(oForm, "StringToVersion", "V2.10R5")), 9)
                       Assert.Equal(2.010005, CDbl(Invoke(oForm, "StringToVersion", "2.10R5")), 9)
                       Assert.Equal(-1.0, Invoke(oForm, "StringToVersion", "V2.10"))
                       Assert.Equal(-1.0, Invoke(oForm, "StringToVersion", "V2R5"))
                   End Sub)
               End Sub)
    End Sub

    <Fact>
    Public Sub DataSourceBitFieldsAndHex()
        Dim oSource As clsDataSource = Scanned()
        ' Addresses are register.bit and lengths are bytes.bits, so 2.4 with length 1.0 is eight
        ' bits from bit 4 of register 2. Writing A5 over FF puts 5 in the high half of register 2
        ' (5F) and A in the low half of register 3 (FA).
        oSource.RegisterBytes(2.4, 1.0) = New Byte() {&HA5}
        Assert.Equal(New Byte() {&H5F, &HFA}, oSource.RegisterBytes(2, 2))
        Assert.Equal(New Byte() {&HA5}, oSource.RegisterBytes(2.4, 1.0))
        ' Three bits from register 2 bit 4 take the low bits of 5, which read back as 5.
        Assert.Equal(5, oSource.RegisterByte(2.4, 0.3))
        ' Only the low bit of the value is stored, so 2 leaves bit 2 of FA clear and reads back 0.
        ' Bit 3 is set, and clearing it turns FA into F2.
        oSource.RegisterBit(3.2) = 2
        Assert.Equal(&HFA, oSource(3))
        Assert.Equal(0, oSource.RegisterBit(3.2))
        Assert.True(oSource.RegisterBoolean(3.3))
        oSource.RegisterBoolean(3.3) = False
        Assert.Equal(&HF2, oSource(3))

        Dim iChanges As Integer = 0
        ' OnValueChanged is expected to fire only when a byte actually changes, so the second
        ' identical write raises nothing.
        AddHandler oSource.OnValueChanged, Sub() iChanges += 1
        oSource.RegisterBytes(0.0, 2.0) = New Byte() {1, 2}
        oSource.RegisterBytes(0.0, 2.0) = New Byte() {1, 2}
        Assert.Equal(1, iChanges)

        ' An odd-length hex string sets registers pair by pair and its last single digit as a
        ' whole byte, so ABC gives AB then 0C. Registers past the string keep their values.
        oSource.RegisterBufferHex = "ABC"
        Assert.Equal(New Byte() {&HAB, &HC, &H5F}, oSource.RegisterBytes(0, 3))
        Assert.StartsWith("AB0C5FF2FF", oSource.RegisterBufferHex)
        ' The hex text covers all 512 registers at two digits each, and a longer buffer is cut to
        ' 512.
        Assert.Equal(1024, oSource.RegisterBufferHex.Length)
        oSource.RegisterBuffer = New Byte(599) {}
        Assert.Equal(512, oSource.RegisterBuffer.Length)
    End Sub

    <Fact>
    Public Sub ListValuesOutOfRangeAndUnknownTextGiveDefaults()
        Dim oSource As clsDataSource = Scanned()
        Dim oSkin As New clsSkin2(oSource)
        ' An out-of-range 255 shows the default. Unknown text such as Loud writes the default
        ' back, so 128 returns to FF after being 0.
        oSource(130) = 255
        Assert.Equal("002 - STX", oSkin.FrameStart)
        oSkin.Buzzer = "Buzzer Off"
        oSkin.Buzzer = "Loud"
        Assert.Equal(255, oSource(128))
        ' A DECLength of 11 reads as 10, and a baud code of 6 reads as 9600 bps.
        oSource(145) = 11
        Assert.Equal(10, oSkin.Mifare1KFilter.DECLength)
        oSource(209) = 6
        Assert.Equal("9600 bps", oSkin.Baudrate)

        Dim oStrings As New clsSkinBase.clsEnumStrings
        For i As Integer = 0 To 19
            oStrings.AddItem(i, "Item" & i)
        Next
        oStrings.AddItem(100, "High")
        Assert.Equal(21, oStrings.GetStandardValuesCollection().Count)
        ' Text lookup ignores case but needs the whole name; otherwise the fallback -1 comes back.
        Assert.Equal(100, oStrings.EnumStringToValue("high", -1))
        Assert.Equal(-1, oStrings.EnumStringToValue("Hig", -1))
        ' For an unknown value the text of the second argument is returned, and Nothing when that
        ' value is unknown as well.
        Assert.Equal("Item5", oStrings.ValueToEnumString(5, 100))
        Assert.Equal("High", oStrings.ValueToEnumString(55, 100))
        Assert.Null(oStrings.ValueToEnumString(55, 56))
    End Sub

    <Fact>
    Public Sub HotKeyTextAndBytes()
        ' Braced names map to key codes. The second mention of a modifier is its release, the
        ' press plus 8 (A2 and AA for Left Ctrl, A0 and A8 for Left Shift), and + separates the
        ' keys of such a combo.
        Assert.Equal(New Byte() {&HA2, &HA0, &H80, &HA8, &HAA}, modHotKey.StringToHotKey("{Left Ctrl}+{Left Shift}+{F1}+{Left Shift}+{Left Ctrl}"))
        ' Without a modifier, + is an ordinary character (43), and plain characters, space and
        ' lowercase included, keep their ASCII codes. A string of only spaces gives Nothing.
        Assert.Equal(New Byte() {13, 65, 43, 66}, modHotKey.StringToHotKey("{Enter}A+B"))
        Assert.Equal(New Byte() {32, 97, 98}, modHotKey.StringToHotKey(" ab"))
        Assert.Null(modHotKey.StringToHotKey("   "))
        Dim bIsComboKey As Boolean
        ' Decoding stops at FF or 0, and bIsComboKey is True for the modifier sequence and False
        ' for plain text.
        Assert.Equal("{Left Ctrl}+{Left Shift}+{F1}+{Left Shift}+{Left Ctrl}", modHotKey.HotKeyToString(New Byte() {&HA2, &HA0, &H80, &HA8, &HAA, &HFF, 1}, bIsComboKey))
        Assert.True(bIsComboKey)
        Assert.Equal("ab", modHotKey.HotKeyToString(New Byte() {97, 98, 0, 99}, bIsComboKey))
        Assert.False(bIsComboKey)
        Assert.Equal("", modHotKey.HotKeyToString(modHotKey.StringToHotKey(""), bIsComboKey))

        ' A lone code and a sequence of two combos both survive the round trip through text.
        For Each bKeys As Byte() In {New Byte() {&HB3}, New Byte() {&HA2, &H41, &HAA, &HA0, &H42, &HA8}}
            Assert.Equal(bKeys, modHotKey.StringToHotKey(modHotKey.HotKeyToString(bKeys, bIsComboKey)))
        Next
        ' A lowercase key inside a combo is stored as its uppercase code (b as 0x42), and the
        ' Shift left held gets no release code.
        Assert.Equal(New Byte() {&HA2, &H41, &HAA, &HA0, &H42}, modHotKey.StringToHotKey("{Left Ctrl}+A+{Left Ctrl}{Left Shift}b"))
        ' Conversion applies no length limit: eleven letters after Enter give 12 codes.
        Assert.Equal(12, modHotKey.StringToHotKey("{Enter}ABCDEFGHIJK").Length)
    End Sub

End Class

''' <summary>
''' Key messages as Mono's X11 driver delivers them to a message filter.
''' </summary>
Friend Module KeyMessages

    ''' <summary>
    ''' Builds a WM_KEYDOWN (0x100) or WM_KEYUP (0x101) message with the key as wParam. Its lParam
    ''' holds a repeat count of 1 in the low word and the scan code plus 8 from bit 16, and the
    ''' message goes to the hook's PreFilterMessage as it would arrive from a message filter.
    ''' </summary>
    Sub Send(ByVal oHook As CYTEREN.NF.Hook.KeyboardLowLevelHook, ByVal iKey As Windows.Forms.Keys, ByVal iScanCode As Integer, ByVal bIsDown As Boolean)
        Dim tMessage As Message = Message.Create(IntPtr.Zero, If(bIsDown, &H100, &H101), New IntPtr(iKey), New IntPtr(((iScanCode + 8) << 16) Or 1))
        oHook.PreFilterMessage(tMessage)
    End Sub

End Module
