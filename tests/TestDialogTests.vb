Imports System.Drawing
Imports System.IO
Imports RFIDConfigure

''' <summary>
''' The Test dialog: what the reader outputs, as frmMain's Test button opens the dialog.
''' </summary>
Public Class TestDialogTests

    ''' <summary>
    ''' Presses Test on a scanned frmMain. While the dialog is open, a timer closes any notice
    ''' (keeping its caption), runs oAction on the dialog and presses its Cancel. Returns the
    ''' dialog's text.
    ''' </summary>
    Private Shared Function RunTest(ByVal oForm As frmMain, ByVal oAction As Action(Of frmTest), ByRef szNotice As String) As String
        ' szText stays Nothing if no frmTest opens modally during the click, and that Nothing is
        ' what the caller gets back.
        Dim szText As String = Nothing
        ' A Visual Basic lambda cannot use a ByRef parameter, so the Tick handler records the
        ' caption here and szNotice is assigned only after the click returns.
        Dim szNoticeSeen As String = Nothing
        ' Tick runs only while messages are pumped, so it acts inside the Test button's click,
        ' looking at the open forms every 300 ms.
        Dim oTimer As New Timer With {.Interval = 300}
        AddHandler oTimer.Tick, Sub()
                                    ' ToArray copies the list before any form is closed, since
                                    ' closing a form changes Application.OpenForms while it is
                                    ' still being enumerated.
                                    For Each oOpen As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToArray()
                                        If TypeOf oOpen Is frmTest Then
                                            ' The timer stops before oAction runs because oAction
                                            ' pumps messages through WaitFor and Pump, and a tick
                                            ' meanwhile would find the same dialog and run oAction
                                            ' again inside itself.
                                            oTimer.Stop()
                                            Try
                                                oAction(oOpen)
                                                ' The text is read before Cancel, because Cancel
                                                ' disposes the dialog, as ClearDoubleClickAndCancel
                                                ' asserts.
                                                szText = CType(oOpen, frmTest).RichTextBox1.Text
                                            Finally
                                                ' Cancel is pressed in Finally so the dialog closes
                                                ' even when oAction throws; otherwise the click
                                                ' below would never return.
                                                CType(oOpen, frmTest).ButtonCancel.PerformClick()
                                            End Try
                                        ElseIf oOpen IsNot oForm Then
                                            ' Any other modal form counts as a notice; if several
                                            ' open, the last caption is the one kept.
                                            szNoticeSeen = oOpen.Text
                                            oOpen.Close()
                                        End If
                                    Next
                                End Sub
        ' The timer must start before the click, because the click does not return until the
        ' dialog is gone.
        oTimer.Start()
        oForm.ButtonTest.PerformClick()
        oTimer.Dispose()
        szNotice = szNoticeSeen
        Return szText
    End Function

    ''' <summary>
    ''' Reads the status picture's top-left pixel, which the tests compare with green (0, 192, 0)
    ''' and red (224, 0, 0); the cast needs the picture to hold a Bitmap.
    ''' </summary>
    Private Shared Function Light(ByVal oDialog As frmTest) As Color
        Return CType(oDialog.picStatus.Image, Bitmap).GetPixel(0, 0)
    End Function

    <Fact>
    Public Sub Rs232DataFromTheReaderShows()
        Ui.Run(Sub()
                   NewMachine()
                   Using oReader As New Reader("COM3", "PGM-T1234", "FL20", "V2.10R5")
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Dim szNotice As String = Nothing
                           Dim szText As String = RunTest(oForm, Sub(oDialog)
                                                                     oReader.Card("12AB")
                                                                     ' The dialog shows line ends as <CR><LF>, so "<LF>"
                                                                     ' marks the whole card line as shown; WaitFor
                                                                     ' returns False on timeout instead of throwing, so a
                                                                     ' missed line fails at the assertions below.
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("<LF>"))
                                                                 End Sub, szNotice)
                           Assert.Null(szNotice)
                           Assert.Contains("[RS232 Data]", szText)
                           Assert.Contains("12AB<CR><LF>", szText)
                       End Sub)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub CheckMethodOfSkin4CDevice()
        Ui.Run(Sub()
                   NewMachine(vbLf & "[H61]" & vbLf & "DeviceSkin = Skin4C" & vbLf)
                   ' With the [H61] section appended above, this entry makes the scanned H61 come
                   ' up as a clsSkin4C, which the assertion after the scan checks.
                   Call New clsINIFile(SettingsFile).SetKeyValue("AutoScan.DeviceNames", "H61", "General", 0)
                   Dim szRegisters As String = Path.GetTempFileName()
                   File.WriteAllText(szRegisters, "Registers = " & New String("F"c, 284) & "10" & vbLf)
                   Using oReader As New Reader("COM3", "PGM-T61", "H61", "V1.00R0", szRegisters)
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Assert.IsType(Of clsSkin4C)(oForm.PropertyGrid1.SelectedObject)
                           Dim oLights As New List(Of Color)
                           Dim szNotice As String = Nothing
                           Dim szText As String = RunTest(oForm, Sub(oDialog)
                                                                     ' 0A + 05 is 0F in hex, the card's last byte, and
                                                                     ' this card is expected to pass the SUM check with a
                                                                     ' green light.
                                                                     oReader.Card("0A050F")
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("=> "))
                                                                     oLights.Add(Light(oDialog))
                                                                     ' Differs from the previous card only in its last
                                                                     ' byte, 10 instead of 0F, and is expected to fail
                                                                     ' with a red light.
                                                                     oReader.Card("0A0510")
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("Failed"))
                                                                     oLights.Add(Light(oDialog))
                                                                     oReader.Card("xyz")
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("xyz"))
                                                                     ' No check result is expected after "xyz"; the pause
                                                                     ' lets any late result appear before the next card,
                                                                     ' so the DoesNotContain assertion below would see
                                                                     ' it.
                                                                     Pump(300)
                                                                     ' In decimal 15 + 15 is 30, the last byte, and the
                                                                     ' expected message names the DEC variant.
                                                                     oReader.Card("151530")
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("with DEC"))
                                                                     oLights.Add(Light(oDialog))
                                                                     oReader.Card("102040")
                                                                     ' "Failed" is already present from 0A0510, so the
                                                                     ' wait is for a Failed after the DEC result; 10 + 20
                                                                     ' is 30, not the last byte 40.
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.LastIndexOf("Failed") > oDialog.RichTextBox1.Text.IndexOf("with DEC"))
                                                                     oLights.Add(Light(oDialog))
                                                                 End Sub, szNotice)
                           ' A notice is expected to open during this test, carrying frmMain's own
                           ' caption.
                           Assert.Equal(oForm.Text, szNotice)
                           Assert.Contains("=> Successful to check data!(SUM method)", szText)
                           Assert.Contains("=> Failed to check data!(SUM method)", szText)
                           Assert.Contains("xyz<CR><LF>", szText)
                           Assert.DoesNotContain("xyz<CR><LF>=>", szText)
                           Assert.Contains("151530<CR><LF>=> Successful to check data!(SUM method with DEC)", szText)
                           Assert.Contains("102040<CR><LF>=> Failed to check data!(SUM method)", szText)
                           ' One light per checked card, in order success, failure, success,
                           ' failure; none is read for "xyz".
                           Assert.Equal({Color.FromArgb(0, 192, 0), Color.FromArgb(224, 0, 0), Color.FromArgb(0, 192, 0), Color.FromArgb(224, 0, 0)}, oLights)
                       End Sub)
                   End Using
               End Sub)
    End Sub

    ''' <summary>
    ''' Wiegand and track output reach the program as modem-line events, which the TCP transport
    ''' cannot carry, so a test back-end raises them.
    ''' </summary>
    Private Shared Function LineOutput(ByVal oEvents As IEnumerable(Of clsIMSComm.CommEventConstants)) As String
        Dim szText As String = Nothing
        Ui.Run(Sub()
                   Dim oGNet As New clsGNet
                   Dim oFake As FakeComm = FakeComm.Attach(oGNet)
                   ' The dialog is shown modelessly, so no RunTest is needed; the 26, ";" and "?"
                   ' passed here reappear in the expected "Wiegand26" and "Data=;12?" output.
                   Using oDialog As New frmTest(oGNet, 26, ";", "?", Nothing)
                       oDialog.Show()
                       For Each iEvent As clsIMSComm.CommEventConstants In oEvents
                           oFake.RaiseLineEvent(iEvent)
                       Next
                       ' Waits for a bracketed header and text ending in a line feed, then pumps a
                       ' little longer so trailing output arrives.
                       WaitFor(Function() oDialog.RichTextBox1.Text.Contains("[") AndAlso oDialog.RichTextBox1.Text.EndsWith(vbLf))
                       Pump(200)
                       ' Color.ToString, such as "Color [A=255, R=0, G=192, B=0]", is appended so
                       ' callers can check the light by text, as with "G=192".
                       szText = oDialog.RichTextBox1.Text & Light(oDialog).ToString()
                   End Using
               End Sub)
        Return szText
    End Function

    <Fact>
    Public Sub WiegandCodeShowsHexAndParity()
        Dim oEvents As New List(Of clsIMSComm.CommEventConstants)
        ' 26 bits: a leading 0, twice 101010101010 and a trailing 1; a 1 raises CTS and a 0 raises
        ' DSR, each twice per bit.
        For Each szBit As Char In "0" & "101010101010" & "101010101010" & "1"
            Dim iEvent As clsIMSComm.CommEventConstants = If(szBit = "1"c, clsIMSComm.CommEventConstants.comEvCTS, clsIMSComm.CommEventConstants.comEvDSR)
            oEvents.Add(iEvent)
            oEvents.Add(iEvent)
        Next
        Dim szText As String = LineOutput(oEvents)
        Assert.Contains("Wiegand26 ==> 0-10101010-10101010-10101010-1", szText)
        ' Each 12-bit half holds six ones, so the leading 0 keeps the first half even and the
        ' trailing 1 makes the second odd, giving Pty OK; the 24 middle bits read as hex are
        ' AAAAAA.
        Assert.Contains("Standard==> Hex:=AAAAAA     Pty:=OK", szText)
        Assert.Contains("G=192", szText)
    End Sub

    <Fact>
    Public Sub AbaTrackShowsData()
        Dim oEvents As New List(Of clsIMSComm.CommEventConstants) From {clsIMSComm.CommEventConstants.comEvCD}
        Dim bLevel As Boolean = False
        For Each szBit As Char In modAutoID.GetABAData("12")
            ' DSR is raised only when the bit differs from bLevel, so it toggles a data level,
            ' which the two CTS events then clock as one bit.
            If (szBit = "1"c) <> bLevel Then
                oEvents.Add(clsIMSComm.CommEventConstants.comEvDSR)
                bLevel = Not bLevel
            End If
            oEvents.Add(clsIMSComm.CommEventConstants.comEvCTS)
            oEvents.Add(clsIMSComm.CommEventConstants.comEvCTS)
        Next
        Dim szText As String = LineOutput(oEvents)
        Assert.Contains("[TK2 Data]", szText)
        Assert.Contains("Len=2, Decode Type = ABA", szText)
        Assert.Contains("Data=;12?", szText)

        ' Data that holds only between the clock's falling and rising edges decodes from the
        ' second buffer.
        oEvents = New List(Of clsIMSComm.CommEventConstants) From {clsIMSComm.CommEventConstants.comEvCD}
        For Each szBit As Char In modAutoID.GetABAData("12")
            oEvents.Add(clsIMSComm.CommEventConstants.comEvCTS)
            ' A 1 raises DSR after each CTS, twice in all, so the level is back where it started
            ' by the end of the bit.
            If szBit = "1"c Then oEvents.Add(clsIMSComm.CommEventConstants.comEvDSR)
            oEvents.Add(clsIMSComm.CommEventConstants.comEvCTS)
            If szBit = "1"c Then oEvents.Add(clsIMSComm.CommEventConstants.comEvDSR)
        Next
        Assert.Contains("Data=;12?", LineOutput(oEvents))
    End Sub

    <Fact>
    Public Sub KeyboardDataAndComboKeys()
        Ui.Run(Sub()
                   NewMachine()
                   Using oReader As New Reader("COM3", "PGM-T1234", "FL20", "V2.10R5")
                       WithMain(Sub(oForm)
                           oForm.ButtonScan.PerformClick()
                           Dim szNotice As String = Nothing
                           Dim szText As String = RunTest(oForm, Sub(oDialog)
                                                                     ' The keyboard hook is read by reflection from the
                                                                     ' open dialog, and key messages go straight to it.
                                                                     Dim oHook As Object = Member(oDialog, "m_oKeybdHook")
                                                                     ' The second item is each key's scan code: &HB for
                                                                     ' 0, &H1E for A, &H1C for Enter; A is sent without
                                                                     ' Shift and is expected as lowercase a.
                                                                     For Each tKey In {Tuple.Create(Windows.Forms.Keys.D0, &HB), Tuple.Create(Windows.Forms.Keys.A, &H1E), Tuple.Create(Windows.Forms.Keys.Return, &H1C)}
                                                                         KeyMessages.Send(oHook, tKey.Item1, tKey.Item2, True)
                                                                         KeyMessages.Send(oHook, tKey.Item1, tKey.Item2, False)
                                                                     Next
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("<CR>"))
                                                                     ' The pause keeps the plain keys apart from the
                                                                     ' combination that follows.
                                                                     Pump(400)
                                                                     ' Shift, Ctrl and Z go down in that order and up in
                                                                     ' reverse; the left-hand scan codes &H2A and &H1D
                                                                     ' match the expected "{Left Shift}+{Left Ctrl}+Z".
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.ShiftKey, &H2A, True)
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.ControlKey, &H1D, True)
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.Z, &H2C, True)
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.Z, &H2C, False)
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.ControlKey, &H1D, False)
                                                                     KeyMessages.Send(oHook, Windows.Forms.Keys.ShiftKey, &H2A, False)
                                                                     WaitFor(Function() oDialog.RichTextBox1.Text.Contains("[Combo Key]"))
                                                                     Pump(100)
                                                                 End Sub, szNotice)
                           Assert.Contains("[Keyboard Data]", szText)
                           Assert.Contains("0a<CR>", szText)
                           Assert.Contains("{Left Shift}+{Left Ctrl}+Z", szText)
                       End Sub)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub ClearDoubleClickAndCancel()
        Ui.Run(Sub()
                   Dim oGNet As New clsGNet
                   FakeComm.Attach(oGNet)
                   ' No Using here: Cancel is expected to dispose the dialog, which the last
                   ' assertion checks.
                   Dim oDialog As New frmTest(oGNet, 26, ";", "?", Nothing)
                   oDialog.Show()
                   Assert.Equal("Tests Test", oDialog.Text)
                   oDialog.ShowMsg("one")
                   oDialog.ButtonClear.PerformClick()
                   Assert.Equal("", oDialog.RichTextBox1.Text)
                   oDialog.ShowMsg("two")
                   ' The double-click handler, called by reflection, is expected to clear the text
                   ' just as the Clear button does.
                   Invoke(oDialog, "RichTextBox1_DoubleClick", oDialog.RichTextBox1, EventArgs.Empty)
                   Assert.Equal("", oDialog.RichTextBox1.Text)
                   oDialog.ButtonCancel.PerformClick()
                   Assert.True(oDialog.IsDisposed)
               End Sub)
    End Sub

    <Fact>
    Public Sub TrackStringsOfEachEncoding()
        Dim bLRC As Byte
        Assert.Equal(Chr(127) & "AB" & Chr(127), modAutoID.GetTrackString(modAutoID.GetJIS2Data("AB"), bLRC))
        Assert.Equal("JIS2", modAutoID.LastDecodeType)
        Assert.Equal("%AB?", modAutoID.GetTrackString(modAutoID.Get7BitData("AB"), bLRC))
        Assert.Equal("7Bit", modAutoID.LastDecodeType)
        Assert.Equal(";12?", modAutoID.GetTrackString(modAutoID.GetABAData("12"), bLRC))
        ' 7 is the Xor of the four-bit codes of ";" (B), 1, 2 and "?" (F): 1011 Xor 0001 Xor 0010
        ' Xor 1111 = 0111.
        Assert.Equal(7, bLRC)

        Dim szBits As String = modAutoID.GetABAData("12")
        ' Inverting one bit changes one character's count of ones, and the expected result is
        ' Nothing with a parity error, not an LRC error.
        Dim szBadParity As String = szBits.Substring(0, 15) & If(szBits(15) = "1"c, "0", "1") & szBits.Substring(16)
        Assert.Null(modAutoID.GetTrackString(szBadParity, bLRC))
        Assert.Equal("Data Parity Error!", modAutoID.LastError)
        ' The five bits 10000 replace one character with a single one, an odd count, so parity
        ' holds and only the LRC fails; the error still quotes the decoded ";12?".
        Dim szBadLRC As String = szBits.Substring(0, 30) & "10000" & szBits.Substring(35)
        Assert.Null(modAutoID.GetTrackString(szBadLRC, bLRC))
        Assert.StartsWith("Data LRC Error!(;12?)", modAutoID.LastError)

        Try
            ' The sentinels are shared module state, so Finally restores the ABA values for tests
            ' that run later.
            modAutoID.szMagneticSS = "1100001"
            modAutoID.szMagneticES = "1000000"
            ' Adding &H40 makes ToBitStrRev give seven digits, so Left keeps six bits with their
            ' high zeros, which ToBitStrRev alone drops ("011" for 6); the 19 after the end
            ' sentinel equals 3 Xor 17 Xor 1, the six-bit values of the start sentinel (110000,
            ' low bit first), of 17 and of the end sentinel (100000).
            Dim szUser As String = "0000" & "1100001" & Left(modAutoID.ToBitStrRev(&H40 + 17), 6) & modAutoID.GetPty(17) & "1000000" & Left(modAutoID.ToBitStrRev(&H40 + 19), 6) & modAutoID.GetPty(19) & "0000"
            Assert.Equal("#1!", modAutoID.GetTrackString(szUser, bLRC))
            Assert.Equal("UserDefine", modAutoID.LastDecodeType)
        Finally
            modAutoID.szMagneticSS = "11010"
            ' "11010" is the ABA start sentinel, which the last assertion below builds from 11 and
            ' its parity bit.
            modAutoID.szMagneticES = "11111"
        End Try
    End Sub

    <Fact>
    Public Sub WiegandParityAndBitRules()
        Assert.True(modAutoID.CheckWiegand("0" & "101010101010" & "101010101010" & "1"))
        Assert.False(modAutoID.CheckWiegand("1" & "101010101010" & "101010101010" & "1"))
        Assert.False(modAutoID.CheckWiegand("011"))
        Assert.True(modAutoID.CheckWiegand("1", True))
        Assert.Equal(11, modAutoID.BitToValue("1011"))
        ' With True the bits are read low bit first: 1 + 0 + 4 + 8 = 13.
        Assert.Equal(13, modAutoID.BitToValue("1011", True))
        ' 5 is 101, two ones, so its parity bit is 1 to make the count odd; with a second argument
        ' of 0 the result is 0.
        Assert.Equal(1, modAutoID.GetPty(5))
        Assert.Equal(0, modAutoID.GetPty(5, 0))
        ' Low bit first, without padding: 6 is 110, reversed 011.
        Assert.Equal("011", modAutoID.ToBitStrRev(6))
        Assert.Equal("0", modAutoID.ToBitStrRev(0))
        ' 11 is 1011 with three ones, so GetPty(11) is 0 and the value stays 11; reversed that is
        ' 1101, and padded and cut to five digits, 11010.
        Assert.Equal("11010", Left(modAutoID.ToBitStrRev(11 Or 2 ^ 4 * modAutoID.GetPty(11)) & "00000000", 5))
    End Sub

End Class
