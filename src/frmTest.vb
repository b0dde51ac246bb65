' Shows data arriving from a serial-style port object and from a global low-level keyboard hook,
' and decodes bursts of port line-change events into card track and Wiegand bit strings.
' m_oGNet_OnComm and the hook's KeyPress only record what arrives: receive countdowns, a list of
' line events and a keyboard byte buffer. KeyDown and KeyUp drive a small state machine that finds
' modifier-plus-key combinations. TimerReceive_Tick owns all display work: it counts these
' countdowns down by its interval, prints finished combos, prints buffered bytes and can run a SUM
' or BCC check on them. Once a burst of line events stops growing, the tick runs AnalyzeEvent and
' then ShowTrack or ShowWiegand, and picStatus turns green, red or gray with the result.
Imports CYTEREN.NF.Hook

Partial Friend Class frmTest

    ''' <summary>
    ''' Source of OnComm events and of the Input bytes read in the tick. The constructor sets it and
    ''' Disposed clears it, which also detaches the WithEvents handler.
    ''' </summary>
    Private WithEvents m_oGNet As clsGNet
    ''' <summary>
    ''' Countdown in milliseconds, restarted on each received byte or key press. Data is shown only
    ''' after it runs out, so bytes arriving close together are printed as one batch.
    ''' </summary>
    Private m_iReceiveDataTickCount As Integer
    ''' <summary>
    ''' Set by ShowCharEx after a CR or LF, so the next ShowChar starts a new line before writing.
    ''' </summary>
    Private m_bIsBeforeShowCharAddCrLf As Boolean
    ''' <summary>
    ''' True only while the final byte of a batch is shown. With a break pending, ShowChar then
    ''' writes that byte before the break, so it stays on the current line.
    ''' </summary>
    Private m_bIsLastChar As Boolean
    ''' <summary>
    ''' Records that ShowChar inserted a line break during this batch. The tick then closes the
    ''' batch with one more CRLF and skips its check of the trailing text.
    ''' </summary>
    Private m_bIsShowCrLf As Boolean
    ''' <summary>
    ''' Line events other than receive and ring, kept in arrival order. Load sizes it and OnComm
    ''' grows it at most once.
    ''' </summary>
    Private m_iEvents() As clsIMSComm.CommEventConstants
    Private m_iEventCount As Integer
    ''' <summary>
    ''' Event count seen by the previous tick. If it equals m_iEventCount, no events arrived during
    ''' a whole tick and the burst is treated as finished.
    ''' </summary>
    Private m_iBeforeEventCount As Integer

    ''' <summary>
    ''' Bit strings accepted by AnalyzeEvent. ShowWiegand and ShowTrack read them and set them back
    ''' to Nothing.
    ''' </summary>
    Private m_szWGCode As String
    Private m_szTKCode As String

    ''' <summary>
    ''' Bit strings as rebuilt from the events, before any validation.
    ''' </summary>
    Private m_szWGRAWCode As String
    Private m_szTKRAWCode As String

    ''' <summary>
    ''' When True, ShowTrack puts an asterisk in front of its Standard or Reverse label.
    ''' AnalyzeEvent resets it to False on each run.
    ''' </summary>
    Private m_bCorrectTKCode As Boolean
    ''' <summary>
    ''' Expected Wiegand length. 0 accepts any bit count, and any other value turns the status red
    ''' on a mismatch.
    ''' </summary>
    Private m_iWiegandBits As Integer

    ''' <summary>
    ''' Extra start and end sentinel characters accepted by ShowTrack, besides its fixed pairs. The
    ''' constructor overwrites the defaults.
    ''' </summary>
    Private m_szEncodeType As String, m_szMagneticSS As String = ";", m_szMagneticES As String = "?"

    ''' <summary>
    ''' Upper-case checksum mode. Nothing turns the check off, and only "SUM" and "BCC" produce a
    ''' result.
    ''' </summary>
    Private m_szCheckMethod As String = Nothing

    ''' <summary>
    ''' Timeouts in milliseconds. Each tick subtracts the timer interval: with a 50 ms interval, 100
    ''' drops to 50 on the first tick and runs out on the second.
    ''' </summary>
    Private Const RS232_RECEIVE_TIMEOUT As Integer = 100
    Private Const KEYBOARD_RECEIVE_TIMEOUT As Integer = 250
    Private Const COMBOKEY_RESET_TIMEOUT As Integer = 250

    ''' <summary>
    ''' The keyboard hook is created with the form and installed in the constructor and on
    ''' Activated.
    ''' </summary>
    Private WithEvents m_oKeybdHook As New KeyboardLowLevelHook
    ''' <summary>
    ''' Number of valid bytes in m_bKeybdBuffer. KeyPress and the tick both use the buffer under a
    ''' SyncLock on it.
    ''' </summary>
    Private m_iKeybdBufferCount As Integer
    Private m_bKeybdBuffer() As Byte

    ''' <summary>
    ''' Parallel to m_szModifierKeys. Index i is the key, its display name and bit 1 &lt;&lt; i in
    ''' both modifier masks.
    ''' </summary>
    Private m_iModifierKeys() As System.Windows.Forms.Keys = { _
        Keys.LShiftKey, Keys.RShiftKey, Keys.LControlKey, Keys.RControlKey, _
        Keys.LMenu, Keys.RMenu, Keys.LWin, Keys.RWin}
    Private m_szModifierKeys() As String = { _
        "Left Shift", "Right Shift", "Left Ctrl", "Right Ctrl", _
        "Left Alt", "Right Alt", "Left Win", "Right Win"}
    ''' <summary>
    ''' Bit masks of the modifiers pressed and released during the current sequence. A combo is
    ''' complete once the two masks are equal.
    ''' </summary>
    Private m_iModifierKeyDownFlag As Integer
    Private m_iModifierKeyUpFlag As Integer
    ''' <summary>
    ''' Scan code of the first non-modifier key pressed after a modifier.
    ''' </summary>
    Private m_iHotKey As Integer

    Private m_iComboKeyState As iComboKeyStateConstants = iComboKeyStateConstants.None
    ''' <summary>
    ''' Countdown restarted on every key down or up. When it runs out, the tick prints any finished
    ''' combo and resets the state machine.
    ''' </summary>
    Private m_iComboKeyStateResetTickCount As Integer

    ''' <summary>
    ''' Combo states. A modifier down moves None to BeginComboKey, and the next other key moves it
    ''' to HotKey. A modifier up moves HotKey to WaitKeyUp, and releasing every pressed modifier
    ''' gives IsComboKey. Any other sequence ends in IsNotComboKey.
    ''' </summary>
    Private Enum iComboKeyStateConstants
        None = 0
        BeginComboKey = 1
        HotKey = 2
        WaitKeyUp = 3
        IsNotComboKey = 4
        IsComboKey = 5
    End Enum


    ''' <summary>
    ''' Keeps the check mode, sentinels, bit count and port object, and installs the keyboard hook
    ''' before the form is shown. The ByRef arguments are only read.
    ''' </summary>
    Public Sub New(ByRef oGNet As clsGNet, ByRef iWiegandBits As Integer, ByVal szMagneticSS As String, ByVal szMagneticES As String, ByVal szCheckMethod As String)
        MyBase.New()
        '這個呼叫是 Windows Form 設計工具所必須的。
        InitializeComponent()
        '在 InitializeComponent() 呼叫之後加入任何初始設定。
        m_szCheckMethod = Nothing
        ' Passing Nothing through UCase would give an empty string and switch the check on with no
        ' method, so Nothing is kept as Nothing.
        If szCheckMethod IsNot Nothing Then
            m_szCheckMethod = UCase(szCheckMethod)
        End If
        m_szMagneticSS = szMagneticSS
        m_szMagneticES = szMagneticES
        m_iWiegandBits = iWiegandBits

        m_oGNet = oGNet

        ' Indices 0 to 15, so the buffer starts with 16 bytes. KeyPress grows it as needed.
        ReDim m_bKeybdBuffer(15)
        m_iKeybdBufferCount = 0
        m_oKeybdHook.HookKeyboard()
    End Sub


    ''' <summary>
    ''' Typed keys never reach the box directly. Keyboard input arrives only through the hook and is
    ''' printed by the tick.
    ''' </summary>
    Private Sub RichTextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles RichTextBox1.KeyPress
        e.Handled = True
    End Sub

    Private Sub frmTest_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' The constructor has already hooked the keyboard, so the first activation must not hook
        ' it a second time. Deactivate removes the hook, which lets other windows get keys while
        ' this form is in the background.
        If Not (m_oKeybdHook.IsKeyboardHook) Then
            m_oKeybdHook.HookKeyboard()
        End If
    End Sub

    Private Sub frmTest_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        m_oKeybdHook.UnHookKeyboard()
    End Sub

    Private Sub frmTest_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        m_oKeybdHook.UnHookKeyboard()
    End Sub

    Private Sub frmTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.Title & " Test"
        ' 4097 slots, indices 0 to 4096. OnComm grows the array once if it fills up.
        ReDim m_iEvents(4096)
        ' The timer starts only after the arrays exist, because the tick reads m_iEvents.
        Me.TimerReceive.Enabled = True
    End Sub

    Private Sub frmTest_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Does its work only the first time, while m_oGNet is still set.
        If Not (m_oGNet Is Nothing) Then
            Me.m_oGNet = Nothing
            m_oKeybdHook.UnHookKeyboard()
        End If
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.Close()
    End Sub

    Private Sub RichTextBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RichTextBox1.DoubleClick
        Me.RichTextBox1.Clear()
    End Sub

    Private Sub ButtonClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClear.Click
        Me.RichTextBox1.Clear()
    End Sub

    ''' <summary>
    ''' Names a byte for display. 0 to 31 give control-code names, 32 gives "(SP)", 33 to 127 give
    ''' the character itself, and 128 to 254 give hex, so 200 becomes "0xC8". 255 matches none of
    ''' these and returns Nothing.
    ''' </summary>
    Public Function GetASCIIName(ByVal bChar As Byte) As String
        Dim szResult As String = Nothing
        Select Case (bChar)
            Case (0)
                szResult = "NUL"
            Case (1)
                szResult = "SOH"
            Case (2)
                szResult = "STX"
            Case (3)
                szResult = "ETX"
            Case (4)
                szResult = "EOT"
            Case (5)
                szResult = "ENQ"
            Case (6)
                szResult = "ACK"
            Case (7)
                szResult = "BEL"
            Case (8)
                szResult = "BS"
            Case (9)
                szResult = "TAB"
            Case (10)
                szResult = "LF"
            Case (11)
                szResult = "VT"
            Case (12)
                szResult = "FF"
            Case (13)
                szResult = "CR"
            Case (14)
                szResult = "SO"
            Case (15)
                szResult = "SI"
            Case (16)
                szResult = "DLE"
            Case (17)
                szResult = "DC1"
            Case (18)
                szResult = "DC2"
            Case (19)
                szResult = "DC3"
            Case (20)
                szResult = "DC4"
            Case (21)
                szResult = "NAK"
            Case (22)
                szResult = "SYN"
            Case (23)
                szResult = "ETB"
            Case (24)
                szResult = "CAN"
            Case (25)
                szResult = "EM"
            Case (26)
                szResult = "SUB"
            Case (27)
                szResult = "ESC"
            Case (28)
                szResult = "FS"
            Case (29)
                szResult = "GS"
            Case (30)
                szResult = "RS"
            Case (31)
                szResult = "US"
            Case (32)
                szResult = "(SP)"
            ' This range must come before Is < 128, because Select Case takes the first branch
            ' that matches.
            Case (128) To (254)
                szResult = "0x" & Hex(bChar)
            Case Is < 128
                szResult = Chr(bChar)
            Case Else
                szResult = Nothing
        End Select

        GetASCIIName = szResult
    End Function

    Private Sub ShowChar(ByVal szMsg As String)
        ShowChar(szMsg, Color.Black)
    End Sub

    ''' <summary>
    ''' Appends coloured text at the end of the box and handles a line break left pending by
    ''' ShowCharEx. Before appending, it trims the oldest text once the box passes 10240 characters.
    ''' </summary>
    Private Sub ShowChar(ByVal szMsg As String, ByVal tColor As Color)
        Dim bIsAlreadyAdd As Boolean = False
        With Me.RichTextBox1
            Dim iLFPos As Integer
            If .TextLength > 10240 Then
                ' The cut is made after the first CRLF found from position 5120 onward, so roughly
                ' the older half is dropped on a line boundary. If there is no CRLF, exactly 5120
                ' characters go.
                iLFPos = InStr(5120, .Text, vbCrLf) '寬型文字適用(CRLF)
                If (iLFPos = 0) Then
                    iLFPos = 5120
                Else
                    iLFPos = iLFPos + 2
                End If
                .SelectionStart = 0
                .SelectionLength = iLFPos
                .SelectedText = Nothing
            End If
            .SelectionStart = .TextLength
            ' Last byte with a break pending: the byte is written first and the break follows it,
            ' so the batch's final character is not pushed onto a new line.
            If m_bIsBeforeShowCharAddCrLf And m_bIsLastChar Then
                .SelectionColor = tColor
                .SelectedText = szMsg
                bIsAlreadyAdd = True
            End If
            If m_bIsBeforeShowCharAddCrLf Then
                m_bIsBeforeShowCharAddCrLf = False
                ' No leading break is added to an empty box.
                If .TextLength > 0 Then
                    .SelectedText = vbCrLf
                    m_bIsShowCrLf = True
                End If
            End If
            If Not (bIsAlreadyAdd) Then
                .SelectionColor = tColor
                .SelectedText = szMsg
            End If
            .ScrollToCaret()
        End With
    End Sub

    ''' <summary>
    ''' Turns one received byte into display text. For bytes A, CR, LF, B: CR sets the pending
    ''' break, LF clears it and prints &lt;LF&gt; on the same line, then sets it again, so B starts
    ''' a new line. If B is the last byte, it goes before the break instead.
    ''' </summary>
    Private Sub ShowCharEx(ByVal iChar As Integer)
        Select Case (iChar)
            Case 0
            Case 10
                m_bIsBeforeShowCharAddCrLf = False
                ShowChar("<LF>", Color.Blue)
                m_bIsBeforeShowCharAddCrLf = True
            Case 13
                ShowChar("<CR>", Color.Blue)
                m_bIsBeforeShowCharAddCrLf = True
            ' Covers 1 to 31 apart from 10 and 13. Everything from 32 up, space included, is shown
            ' as the plain character in black.
            Case 1 To 31
                ShowChar("<" & GetASCIIName(iChar) & ">", Color.Blue)
            Case Else
                ShowChar(Chr(iChar))
        End Select
    End Sub

    ''' <summary>
    ''' Both counts go to zero, so the next tick sees no pending burst.
    ''' </summary>
    Private Sub ClearEvents()
        m_iEventCount = 0
        m_iBeforeEventCount = m_iEventCount
    End Sub

    ''' <summary>
    ''' Receive events only restart the display countdown, and ring events are dropped. Every other
    ''' event is stored for AnalyzeEvent.
    ''' </summary>
    Private Sub m_oGNet_OnComm() Handles m_oGNet.OnComm
        On Error GoTo ErrHandler
        Static bIsRedim As Boolean
        Select Case (m_oGNet.CommEvent)
            Case clsIMSComm.CommEventConstants.comEvReceive
                m_iReceiveDataTickCount = RS232_RECEIVE_TIMEOUT
            Case clsIMSComm.CommEventConstants.comEvRing
            Case Else
                ' An index past the end raises error 9, which the handler below deals with.
                m_iEvents(m_iEventCount) = m_oGNet.CommEvent
                m_iEventCount = m_iEventCount + 1
        End Select
ErrExit: Exit Sub

' Error 9 is subscript out of range, meaning the event array is full. bIsRedim is Static, so the
' array grows at most once per form instance, to 4096 slots past the current count, and Resume
' retries the failed store. A later overflow goes to ErrExit and that event is not stored.
ErrHandler: If Err.Number = 9 And Not (bIsRedim) Then
            ReDim Preserve m_iEvents(m_iEventCount + 1 + 4095)
            bIsRedim = True
            Resume
        End If

        Resume ErrExit
    End Sub

    ''' <summary>
    ''' Runs in three steps in this order: expire a combo key, print a finished data batch, then
    ''' analyze a settled burst of line events.
    ''' </summary>
    Private Sub TimerReceive_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerReceive.Tick
        Dim bInputData() As Byte = Nothing
        Dim bIsShowData As Boolean = False
        Dim iIndex As Integer
        Dim iInterval As Integer
        Dim iStart As Integer
        Dim iCount As Integer
        Dim szMsg As String
        Dim szSource As String = Nothing

        Dim bIsHexOK, bIsDecOK As Boolean
        Dim szNumber As String, iHexCheck, iDecCheck As Integer

        bIsShowData = False
        ' The interval is read on every tick, so all countdowns stay in milliseconds whatever the
        ' timer setting.
        iInterval = Me.TimerReceive.Interval
        If (m_iComboKeyStateResetTickCount > 0) Then
            If m_iComboKeyStateResetTickCount > iInterval Then
                m_iComboKeyStateResetTickCount = m_iComboKeyStateResetTickCount - iInterval
            Else
                ' Only IsComboKey and HotKey are printed. The state is reset in every case when
                ' the countdown expires.
                If (m_iComboKeyState = iComboKeyStateConstants.IsComboKey) Or (m_iComboKeyState = iComboKeyStateConstants.HotKey) Then
                    'show combokey content.
                    m_bIsBeforeShowCharAddCrLf = False
                    With Me.RichTextBox1
                        ShowMsg("[Combo Key]", True, True)
                        iCount = .TextLength
                        .SelectionStart = iCount
                        .SelectionColor = Color.Blue
                        ' Modifiers are printed in array order, not in the order they were
                        ' pressed. Left Shift plus Left Ctrl prints as {Left Shift}+{Left Ctrl}+
                        ' followed by the hot key.
                        For iIndex = 0 To UBound(m_iModifierKeys)
                            If ((m_iModifierKeyDownFlag And (1 << iIndex)) <> 0) Then
                                .SelectedText = "{"
                                .SelectedText = m_szModifierKeys(iIndex)
                                .SelectedText = "}+"
                            End If
                        Next
                        szMsg = ScanCodeToString(m_iHotKey)
                        ' Names longer than one character are printed blue in braces, and single
                        ' characters are printed plain in black.
                        If Len(szMsg) > 1 Then
                            .SelectedText = "{"
                            .SelectedText = szMsg
                            .SelectedText = "}"
                        Else
                            .SelectionColor = Color.Black
                            .SelectedText = szMsg
                            .SelectionColor = Color.Blue
                        End If
                        .SelectionColor = Color.Black
                        .SelectedText = vbCrLf
                    End With
                End If
                m_iModifierKeyDownFlag = 0
                m_iModifierKeyUpFlag = 0
                m_iComboKeyState = iComboKeyStateConstants.None
                m_iComboKeyStateResetTickCount = 0
            End If
        End If
        If (m_iReceiveDataTickCount > 0) Then
            If (m_iReceiveDataTickCount > iInterval) Then
                m_iReceiveDataTickCount = m_iReceiveDataTickCount - iInterval
            Else
                m_iReceiveDataTickCount = 0
                bIsShowData = True
            End If
        End If
        If (bIsShowData) Then
            ' Port data comes first. The keyboard buffer is read only when the port's input buffer
            ' is empty.
            If (m_oGNet.InBufferCount > 0) Then
                With m_oGNet
                    bInputData = .Input
                    If Strings.Left(.CommPort, 3) = "COM" Then
                        szSource = "RS232"
                    Else
                        szSource = .CommPort
                    End If
                End With
            ElseIf (m_iKeybdBufferCount > 0) Then
                ' The buffer is copied and its count reset under the same lock KeyPress takes, so
                ' no key is lost or counted twice.
                ReDim bInputData(m_iKeybdBufferCount - 1)
                SyncLock (m_bKeybdBuffer)
                    Array.Copy(m_bKeybdBuffer, bInputData, m_iKeybdBufferCount)
                    m_iKeybdBufferCount = 0
                End SyncLock
                szSource = "Keyboard"
            End If

            If bInputData IsNot Nothing AndAlso bInputData.Length > 0 Then
                ' The line-break flags are reset for each batch, so state from the previous batch
                ' does not carry over.
                m_bIsLastChar = False
                iCount = bInputData.Length - 1
                m_bIsShowCrLf = False
                m_bIsBeforeShowCharAddCrLf = False
                ShowMsg("[" & szSource & " Data]", True, True)
                For iIndex = 0 To iCount
                    If iIndex = iCount Then
                        m_bIsLastChar = True
                    End If
                    ShowCharEx(bInputData(iIndex))
                Next
                ' The number checked is the first run of hex-digit characters (0-9, A-F, a-f). The
                ' scan stops at the first other byte after the run, so iIndex ends on that byte,
                ' or one past the last index when the run reaches the end.
                If (m_szCheckMethod IsNot Nothing) Then
                    iStart = -1

                    For iIndex = 0 To iCount
                        If (bInputData(iIndex) >= 48 And bInputData(iIndex) <= 57) _
                            Or (bInputData(iIndex) >= 65 And bInputData(iIndex) <= 70) _
                            Or (bInputData(iIndex) >= 97 And bInputData(iIndex) <= 102) Then
                            'is Ascii Hexdecimal string Or Decimal string
                            If (iStart = -1) Then
                                iStart = iIndex
                            End If
                        ElseIf (iStart <> -1) Then
                            'OK,get!
                            Exit For
                        End If
                    Next
                    ' With no hex digit in the data there is no number, and nothing to check.
                    If (iStart <> -1) Then
                        ' For the run "01020306", iCount is 8. The loop adds pairs 01, 02 and 03,
                        ' and the final pair 06 is the check value. Hex gives 6 = 0x06 and decimal
                        ' gives 6 = 6, so both checks pass.
                        iCount = iIndex - iStart
                        szNumber = System.Text.Encoding.Default.GetString(bInputData, iStart, iCount)
                        Select Case (m_szCheckMethod)
                            Case "SUM", "BCC"
                                iHexCheck = 0
                                iDecCheck = 0
                                bIsHexOK = False
                                bIsDecOK = False
                                ' Covers every two-character pair except the last. With an odd
                                ' length such as "12345", the pairs are "12" and "34", and the
                                ' one-character "5" is the check value.
                                For iIndex = 1 To iCount - 2 Step 2
                                    szMsg = Mid(szNumber, iIndex, 2)

                                    ' -1 marks a base whose conversion threw. From then on that
                                    ' base is skipped and cannot pass.
                                    If (iHexCheck <> -1) Then
                                        Try
                                            Select Case (m_szCheckMethod)
                                                Case "BCC"
                                                    ' And 255 keeps the running value within a byte for
                                                    ' both SUM and BCC.
                                                    iHexCheck = (iHexCheck Xor (Val("&H" & szMsg))) And 255
                                                Case Else
                                                    iHexCheck = (iHexCheck + Val("&H" & szMsg)) And 255
                                            End Select
                                        Catch ex As Exception
                                            iHexCheck = -1
                                        End Try

                                    End If

                                    If (iDecCheck <> -1) Then
                                        Try
                                            Select Case (m_szCheckMethod)
                                                Case "BCC"
                                                    ' In the decimal reading, Val uses only the leading
                                                    ' digits, so the pair "1A" counts as 1.
                                                    iDecCheck = (iDecCheck Xor Val(szMsg)) And 255
                                                Case Else
                                                    iDecCheck = (iDecCheck + Val(szMsg)) And 255
                                            End Select
                                        Catch ex As Exception
                                            iDecCheck = -1
                                        End Try
                                    End If
                                Next
                                ' After the loop, iIndex points just past the last pair added,
                                ' which is where the check value starts.
                                szMsg = Mid(szNumber, iIndex, 2)
                                Try
                                    If (iHexCheck <> -1) Then
                                        If Val("&H" & szMsg) = iHexCheck Then
                                            bIsHexOK = True
                                        Else
                                            bIsHexOK = False
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                                Try
                                    If (iDecCheck <> -1) Then
                                        If Val(szMsg) = iDecCheck Then
                                            bIsDecOK = True
                                        Else
                                            bIsDecOK = False
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try

                                ' A hex match takes priority. The "with DEC" message appears only
                                ' when the decimal reading alone matches.
                                If bIsHexOK Or bIsDecOK Then
                                    If bIsHexOK AndAlso bIsDecOK Then
                                        ShowMsg("=> Successful to check data!(" & m_szCheckMethod & " method)", Color.Blue, False, True)
                                    ElseIf bIsHexOK Then
                                        ShowMsg("=> Successful to check data!(" & m_szCheckMethod & " method)", Color.Blue, False, True)
                                    Else
                                        ShowMsg("=> Successful to check data!(" & m_szCheckMethod & " method with DEC)", Color.Blue, False, True)
                                    End If
                                    Me.picStatus.Image = My.Resources.Resources.Green
                                Else
                                    ShowMsg("=> Failed to check data!(" & m_szCheckMethod & " method)", Color.Red, False, True)
                                    Me.picStatus.Image = My.Resources.Resources.Red
                                End If
                        End Select
                    End If
                End If
                ' Ends the batch with a blank line. One CRLF is added after a break made by
                ' ShowChar, or when the text does not already end in CRLF, and nothing is added
                ' when it already ends in two.
                With Me.RichTextBox1
                    If .TextLength > 0 Then
                        .SelectionStart = .TextLength
                        If m_bIsShowCrLf Then
                            .SelectedText = vbCrLf
                        Else
                            szMsg = .Text

                            If Strings.Right(szMsg, 2) = vbCrLf Then
                                If Strings.Right(szMsg, 4) <> vbCrLf & vbCrLf Then
                                    .SelectedText = vbCrLf
                                End If
                            Else
                                .SelectedText = vbCrLf
                            End If

                        End If
                        .ScrollToCaret()
                    End If
                    m_bIsShowCrLf = False
                End With
            End If
        End If

        If (m_iEventCount <> 0) Then
            ' With more than 12 events, the burst is analyzed one tick after it stops growing.
            ' Smaller bursts are dropped once they settle, and the status shows gray while they
            ' are still arriving.
            If (m_iEventCount > 12) Then
                If m_iBeforeEventCount = m_iEventCount Then
                    If AnalyzeEvent() Then
                        ' Results are shown only when the track string is longer than 4 characters
                        ' or the Wiegand string longer than 3.
                        If Len(m_szTKCode) > 4 Then
                            ShowTrack()
                        End If
                        If Len(m_szWGCode) > 3 Then
                            ShowWiegand()
                        End If
                    End If
                    ClearEvents()
                Else
                    m_iBeforeEventCount = m_iEventCount
                End If
            Else
                If m_iBeforeEventCount = m_iEventCount Then
                    ClearEvents()
                Else
                    m_iBeforeEventCount = m_iEventCount
                    Me.picStatus.Image = My.Resources.Resources.Gray
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds bit strings by replaying the stored line events as toggling levels. Each rise of
    ''' bDTR (DSR events) adds "0" to the Wiegand bits. Each rise of bRTS (CTS events) adds "1" to
    ''' the Wiegand bits, the current bDTR to track one and bPrevRTS to track two. Pulses on DSR,
    ''' then CTS, then DSR give Wiegand "010". A CD rise or all three levels high selects the track
    ''' path; otherwise the Wiegand path is used.
    ''' </summary>
    Function AnalyzeEvent() As Boolean
        Dim iIndex As Integer
        Dim bLRC As Byte
        Dim bDTR As Boolean, bRTS As Boolean, bCD As Boolean, bPrevRTS As Boolean, bIsOK As Boolean
        Dim sbWG As New System.Text.StringBuilder, sbTK As New System.Text.StringBuilder, sbTK2 As New System.Text.StringBuilder
        Dim szData As String, szTK2 As String

        m_szWGCode = Nothing
        m_szTKCode = Nothing
        m_bCorrectTKCode = False

        For iIndex = 0 To m_iEventCount - 1
            Select Case m_iEvents(iIndex)
                Case clsIMSComm.CommEventConstants.comEvDSR
                    bDTR = Not (bDTR)
                    If bDTR Then
                        sbWG.Append("0")
                    End If

                Case clsIMSComm.CommEventConstants.comEvCTS
                    bRTS = Not (bRTS)
                    If bRTS Then
                        sbWG.Append("1")
                        If bDTR Then
                            sbTK.Append("1")
                        Else
                            sbTK.Append("0")
                        End If

                        If bPrevRTS Then
                            sbTK2.Append("1")
                        Else
                            sbTK2.Append("0")
                        End If
                    Else
                        ' When bRTS falls, bDTR is stored as bPrevRTS, so track two lags one clock
                        ' behind track one.
                        bPrevRTS = bDTR
                    End If

                Case clsIMSComm.CommEventConstants.comEvCD
                    bCD = Not (bCD)
                    If bCD Then
                        ' A CD rise discards every track bit collected so far and restarts the
                        ' levels. The Wiegand bits are kept.
                        sbTK = New System.Text.StringBuilder
                        sbTK2 = New System.Text.StringBuilder
                        bDTR = False
                        bRTS = False
                        bIsOK = True
                        bPrevRTS = False
                    End If

            End Select
            ' Once set, bIsOK stays True for the rest of the replay.
            If bDTR And bRTS And bPrevRTS Then
                bIsOK = True
            End If

        Next
        m_szTKRAWCode = sbTK.ToString
        m_szWGRAWCode = sbWG.ToString
        AnalyzeEvent = False

        If bIsOK Then
            m_szTKCode = sbTK.ToString
            ' Track bits must start with eight 0 bits, and GetTrackString must return text, which
            ' it does only when the LRC checks out.
            If (Strings.Left(m_szTKCode, 8) = New String("0"c, 8)) Then
                szData = GetTrackString(m_szTKCode, bLRC)
                If Len(szData) > 0 Then
                    AnalyzeEvent = True
                End If
            End If

            'Check TK2 Data for tracking code.
            If (Not (AnalyzeEvent)) Then
                szTK2 = sbTK2.ToString
                If (Strings.Left(szTK2, 8) = New String("0"c, 8)) Then
                    szData = GetTrackString(szTK2, bLRC)
                    If Len(szData) > 0 Then
                        m_szTKRAWCode = szTK2
                        m_szTKCode = szTK2
                        AnalyzeEvent = True
                    End If
                End If
            End If
            m_szWGCode = Nothing
        Else
            ' On the Wiegand path the result depends on CheckWiegand, and the code is cleared when
            ' that call returns False.
            m_szWGCode = m_szWGRAWCode

            If CheckWiegand(m_szWGCode, False) Then
                AnalyzeEvent = True
            Else
                m_szWGCode = Nothing
            End If
            m_szTKCode = Nothing
        End If
        ' The events are cleared here, so the tick's later ClearEvents finds nothing left.
        ClearEvents()
    End Function

    Public Sub ShowMsg(ByRef szMsg As String, Optional ByVal bIsBeforeNewLine As Boolean = False, Optional ByVal bIsWithoutTime As Boolean = False)
        ShowMsg(szMsg, Color.Black, bIsBeforeNewLine, bIsWithoutTime)
    End Sub

    ''' <summary>
    ''' Appends one line of text and skips any runtime error. An empty message writes only a CRLF.
    ''' Otherwise the message gets a "mm:ss " minutes-and-seconds prefix and a trailing CRLF, and
    ''' the box is trimmed once it passes 4096 characters.
    ''' </summary>
    Public Sub ShowMsg(ByRef szMsg As String, ByVal tColor As Color, Optional ByVal bIsBeforeNewLine As Boolean = False, Optional ByVal bIsWithoutTime As Boolean = False)
        On Error Resume Next
        Dim iStart As Integer, iLFPos As Integer, szText As String
        With Me.RichTextBox1
            iStart = .TextLength
            .SelectionColor = tColor
            If szMsg.Length = 0 Then
                .SelectionStart = iStart
                .SelectedText = vbCrLf
            Else
                szText = .Text
                ' Trimming keeps the text after the first CRLF found from position 2048 onward.
                ' Assigning .Text rewrites the box as plain text, so earlier colours are lost.
                If iStart > 4096 Then
                    iLFPos = InStr(2048, szText, vbCrLf, CompareMethod.Text) '寬型文字適用(CRLF)
                    If (iLFPos > 0) Then
                        szText = Mid(szText, iLFPos + 2)
                    Else
                        szText = Mid(szText, 2048)
                    End If
                    .Text = szText
                    iStart = .TextLength
                End If
                .SelectionStart = iStart
                If iStart > 0 Then
                    If bIsBeforeNewLine Then
                        ' Tests the text as it was before this call, so a message that must start
                        ' on a new line gets at most one break added.
                        If ((Strings.Right(szText, 2) = vbCrLf) = False) Then
                            .SelectedText = vbCrLf
                        End If
                    End If
                End If
                ' A message ending in a space gets no time prefix, just as if bIsWithoutTime were
                ' set.
                If bIsWithoutTime Or (Strings.Right(szMsg, 1) = " ") Then
                    .SelectedText = szMsg
                Else
                    .SelectedText = Format(Now, "mm:ss ")
                    .SelectedText = szMsg
                End If
                .SelectedText = vbCrLf
                .ScrollToCaret()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Prints the Wiegand bits with the outer parity bits split off and the middle bits grouped
    ''' from the right in eights. For 26 bits, that is bit 1, bits 2-9, 10-17, 18-25 and bit 26.
    ''' Each group becomes two hex digits, because 256 is added and only the last two digits are
    ''' kept.
    ''' </summary>
    Public Sub ShowWiegand()
        Dim bIsOK As Boolean
        Dim iIndex As Integer, iCount As Integer, iHalfLen As Integer
        Dim szStandardHex As String = ""
        Dim sbHex As System.Text.StringBuilder
        Dim szBits As String = ""
        Dim szTmp As String, szCode As String = m_szWGCode
        Dim szMsg As String
        Dim bIsPtyEvenOdd As Boolean

        ShowMsg("[Wiegand Data]", True, True)
        iCount = Len(szCode)
        If (iCount >= 4) Then
            ' Rounds half the length up: 26 bits give 13 and 27 bits give 14.
            iHalfLen = Int(iCount / 2 + 0.5)
            m_szWGCode = Nothing
            iIndex = iCount
            szMsg = Strings.Right(szCode, 1)
            sbHex = New System.Text.StringBuilder
            Do
                If iIndex > 8 Then
                    iIndex = iIndex - 8
                    szBits = Mid(szCode, iIndex, 8)
                    szMsg = szBits & "-" & szMsg
                Else
                    If iIndex > 2 Then
                        szBits = Mid(szCode, 2, iIndex - 2)
                        If iIndex > 2 Then
                            szMsg = szBits & "-" & szMsg
                        End If
                    End If
                    iIndex = 0
                End If
                If (szBits <> Nothing) Then
                    sbHex.Insert(0, Strings.Right(Hex(BitToValue(szBits, False) + 256), 2))
                    szBits = Nothing
                End If
            Loop While (iIndex > 0)

            szStandardHex = sbHex.ToString
            szMsg = Strings.Left(szCode, 1) & "-" & szMsg
            bIsOK = True
            bIsPtyEvenOdd = False
            ' bIsOK starts True and flips on each 1 up to the middle, so it stays True when that
            ' half has an even number of ones. bIsPtyEvenOdd starts False and flips on each 1
            ' after the middle, so it ends True when that half has an odd count. With an odd
            ' length, the middle bit counts in both halves.
            For iIndex = 1 To iCount
                szTmp = Mid(szCode, iIndex, 1)
                If szTmp = "1" Then
                    If iIndex = iHalfLen Then
                        If (iCount And 1) = 0 Then
                            bIsOK = Not bIsOK
                        Else
                            bIsPtyEvenOdd = Not bIsPtyEvenOdd
                            bIsOK = Not bIsOK
                        End If
                    ElseIf iIndex > iHalfLen Then
                        bIsPtyEvenOdd = Not bIsPtyEvenOdd
                    Else
                        bIsOK = Not bIsOK
                    End If
                ElseIf szTmp = "0" Then
                Else
                    ' Any character other than 0 or 1 stops the parity scan and reports an error.
                    Me.picStatus.Image = My.Resources.Resources.Red
                    ShowMsg("PtyCheck Data Error")
                    Exit For
                End If
            Next
            ShowMsg("Wiegand" & iCount & " ==> " & szMsg)
            If (bIsOK And bIsPtyEvenOdd) Then
                Me.ShowMsg(Space(6) & "Standard==> Hex:=" & szStandardHex & Space(5) & "Pty:=OK")
                ' The parity result is followed by the length check against m_iWiegandBits.
                If m_iWiegandBits = 0 Or m_iWiegandBits = iCount Then
                    Me.picStatus.Image = My.Resources.Resources.Green
                Else
                    Me.ShowMsg(Space(6) & "Wrong Wiegand Bits")
                    Me.picStatus.Image = My.Resources.Resources.Red
                End If
            Else
                Me.ShowMsg(Space(6) & "Standard==> Hex:=" & szStandardHex & Space(5) & "LPty:=" & IIf(bIsOK, "OK", "NG") & Space(5) & " RPty:=" & IIf(bIsPtyEvenOdd, "OK", "NG"))
                Me.picStatus.Image = My.Resources.Resources.Red
            End If
            ' Runs only when both parity halves fail. The middle bits are grouped in eights again,
            ' this time left to right from bit 2 and stopping before the last bit, and each group
            ' is read with BitToValue's True option. The status then depends only on the bit-count
            ' setting.
            If ((Not (bIsOK)) And (Not (bIsPtyEvenOdd))) Then
                'Reverse Check.
                szStandardHex = Nothing
                szBits = Nothing
                iIndex = 2
                Do
                    If iIndex + 8 < iCount Then
                        szBits = Mid(szCode, iIndex, 8)
                        iIndex = iIndex + 8
                    Else
                        If (iCount - iIndex) > 0 Then
                            szBits = Mid(szCode, iIndex, iCount - iIndex)
                        Else
                            szBits = Nothing
                        End If
                        iIndex = iCount
                    End If
                    If Len(szBits) > 0 Then
                        szStandardHex = szStandardHex & Strings.Right(Hex(BitToValue(szBits, True) + 256), 2)
                    End If
                Loop While (iIndex < iCount)
                Me.ShowMsg(Space(6) & "Reverse ==> Hex:=" & szStandardHex & Space(5) & "Pty:=OK")
                If (m_iWiegandBits = 0) Or (m_iWiegandBits = iCount) Then
                    Me.picStatus.Image = My.Resources.Resources.Green
                Else
                    Me.ShowMsg(Space(6) & "Wrong Wiegand Bits")
                    Me.picStatus.Image = My.Resources.Resources.Red
                End If
            End If
        End If
        Me.ShowMsg(Nothing)
    End Sub

    ''' <summary>
    ''' Takes the pending track string and clears it, then decodes the bits through GetTrackString.
    ''' The result is accepted if it is framed by DEL/DEL, %/?, ;/? or the configured sentinels. If
    ''' none match, the reversed bit string is decoded and the same frames are tried, and the label
    ''' changes to Reverse.
    ''' </summary>
    Public Sub ShowTrack()
        Dim bLRC As Byte
        Dim bIsOK As Boolean
        Dim szEncodeType As String
        Dim szMsg, szCode As String

        szCode = m_szTKCode
        m_szTKCode = Nothing
        ShowMsg("[TK2 Data]", True, True)
        If (szCode <> Nothing) Then

            If m_bCorrectTKCode Then
                szEncodeType = "*Standard"
            Else
                szEncodeType = "Standard"
            End If
            szMsg = GetTrackString(szCode, bLRC)
            bIsOK = False
            If Strings.Left(szMsg, 1) = Chr(127) And Strings.Right(szMsg, 1) = Chr(127) Then 'DEL
                bIsOK = True
            ElseIf Strings.Left(szMsg, 1) = Chr(37) And Strings.Right(szMsg, 1) = Chr(63) Then
                bIsOK = True
            ElseIf Strings.Left(szMsg, 1) = ";"c And Strings.Right(szMsg, 1) = "?"c Then 'Magnetic TK2
                bIsOK = True
            ElseIf Strings.Left(szMsg, 1) = m_szMagneticSS And Strings.Right(szMsg, 1) = m_szMagneticES Then 'Magnetic TK2
                bIsOK = True
            Else
                If m_bCorrectTKCode Then
                    szEncodeType = "*Reverse"
                Else
                    szEncodeType = "Reverse"
                End If
                szMsg = GetTrackString(StrReverse(szCode), bLRC)
                If Strings.Left(szMsg, 1) = Chr(127) And Strings.Right(szMsg, 1) = Chr(127) Then 'DEL
                    bIsOK = True
                ElseIf Strings.Left(szMsg, 1) = Chr(37) And Strings.Right(szMsg, 1) = Chr(63) Then
                    bIsOK = True
                ElseIf Strings.Left(szMsg, 1) = ";"c And Strings.Right(szMsg, 1) = "?"c Then 'Magnetic TK2
                    bIsOK = True
                ElseIf Strings.Left(szMsg, 1) = m_szMagneticSS And Strings.Right(szMsg, 1) = m_szMagneticES Then 'Magnetic TK2
                    bIsOK = True
                End If
            End If
            If bIsOK Then
                Me.picStatus.Image = My.Resources.Resources.Green
            Else
                Me.picStatus.Image = My.Resources.Resources.Red
            End If
            If bIsOK Then
                ' The length excludes the two sentinel characters.
                ShowMsg(szEncodeType & " LRC=" & bLRC & ", Len=" & (Len(szMsg) - 2) & ", Decode Type = " & LastDecodeType & vbCrLf & "   Data=" & szMsg)
                Me.picStatus.Image = My.Resources.Resources.Green
            Else
                If (LastError = Nothing) Then
                    ShowMsg("Error TK Format!(" & szMsg & ")")
                Else
                    ShowMsg(LastError)
                End If
                ShowMsg("TK RAW Data=" & szCode)
                Me.picStatus.Image = My.Resources.Resources.Red
            End If
        End If
        Me.ShowMsg(Nothing)
    End Sub

    ''' <summary>
    ''' Each key restarts the combo countdown. A modifier sets its down bit and starts a combo from
    ''' None, and pressing one while in IsComboKey cancels the combo. The first other key after
    ''' BeginComboKey becomes the hot key. Any other key ends the combo, and if it has no character
    ''' code its name is written at once, since KeyPress will not show it.
    ''' </summary>
    Private Sub m_oKeybdHook_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_oKeybdHook.KeyDown
        Dim iIndex As Integer
        Dim bIsFindModify As Boolean = False
        Dim szName As String
        Dim tKeybdInfo As KeyboardLowLevelHook.tagKeybdInfoStructure

        m_iComboKeyStateResetTickCount = COMBOKEY_RESET_TIMEOUT
        For iIndex = 0 To UBound(m_iModifierKeys)
            If (m_iModifierKeys(iIndex) = e.KeyCode) Then
                m_iModifierKeyDownFlag = m_iModifierKeyDownFlag Or (1 << iIndex)
                If (m_iComboKeyState = iComboKeyStateConstants.None) Then
                    m_iComboKeyState = iComboKeyStateConstants.BeginComboKey
                End If
                bIsFindModify = True
                Exit For
            End If
        Next
        If (bIsFindModify) Then
            If (m_iComboKeyState = iComboKeyStateConstants.IsComboKey) Then
                m_iComboKeyState = iComboKeyStateConstants.IsNotComboKey
            End If
        Else
            Select Case (m_iComboKeyState)
                Case iComboKeyStateConstants.BeginComboKey
                    m_iComboKeyState = iComboKeyStateConstants.HotKey
                    m_iHotKey = m_oKeybdHook.CurrentKeyInfo.iScanCode
                Case Else
                    m_iComboKeyState = iComboKeyStateConstants.IsNotComboKey
                    tKeybdInfo = m_oKeybdHook.CurrentKeyInfo
                    If (tKeybdInfo.iKeyAscii = 0) Then
                        With Me.RichTextBox1
                            .SelectionStart = .TextLength
                            szName = ScanCodeToString(tKeybdInfo.iScanCode)
                            If (Len(szName) > 1) Then
                                .SelectionColor = Color.Blue
                                .SelectedText = "{"
                                .SelectedText = szName
                                .SelectedText = "}"
                            Else
                                .SelectionColor = Color.Black
                                .SelectedText = szName
                            End If
                            .SelectionColor = Color.Black
                            .SelectedText = vbCrLf
                        End With
                    End If
            End Select
        End If

        ' Snapshot, both Alt keys and NumLock keep Handled False, and every other key is marked
        ' handled.
        Select Case (e.KeyCode)
            Case Keys.Snapshot, Keys.LMenu, Keys.RMenu, Keys.NumLock
            Case Else
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Buffers each character code from 0 to 255 and restarts the keyboard countdown, so the tick
    ''' prints the keys as one batch once typing pauses. Codes above 255 are dropped.
    ''' </summary>
    Private Sub m_oKeybdHook_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles m_oKeybdHook.KeyPress
        Dim iKeyAscii As Integer

        iKeyAscii = Asc(e.KeyChar)
        Select Case (iKeyAscii)
            Case 0 To 255
                m_iReceiveDataTickCount = KEYBOARD_RECEIVE_TIMEOUT
                SyncLock (m_bKeybdBuffer)
                    ' Grows the buffer by 16 when it is full. With 16 bytes stored (UBound 15),
                    ' count 16 leads to ReDim up to index 31.
                    If m_iKeybdBufferCount > UBound(m_bKeybdBuffer) Then
                        ReDim Preserve m_bKeybdBuffer(m_iKeybdBufferCount + 15)
                    End If
                    m_bKeybdBuffer(m_iKeybdBufferCount) = iKeyAscii
                    m_iKeybdBufferCount = m_iKeybdBufferCount + 1
                End SyncLock
        End Select
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A modifier release sets its up bit and moves HotKey to WaitKeyUp, and the combo is complete
    ''' when the up and down masks match. For Ctrl down, A down, Ctrl up: HotKey, then WaitKeyUp,
    ''' then IsComboKey, and 250 ms later the tick prints {Left Ctrl}+ and A's name.
    ''' </summary>
    Private Sub m_oKeybdHook_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_oKeybdHook.KeyUp
        Dim iIndex As Integer
        Dim bIsFindModify As Boolean = False

        m_iComboKeyStateResetTickCount = COMBOKEY_RESET_TIMEOUT
        For iIndex = 0 To UBound(m_iModifierKeys)
            If (m_iModifierKeys(iIndex) = e.KeyCode) Then
                m_iModifierKeyUpFlag = m_iModifierKeyUpFlag Or (1 << iIndex)
                If (m_iComboKeyState = iComboKeyStateConstants.HotKey) Then
                    m_iComboKeyState = iComboKeyStateConstants.WaitKeyUp
                End If
                bIsFindModify = True
                Exit For
            End If
        Next
        If (bIsFindModify) Then
            If (m_iComboKeyState = iComboKeyStateConstants.WaitKeyUp) Then
                If (m_iModifierKeyDownFlag = m_iModifierKeyUpFlag) Then
                    m_iComboKeyState = iComboKeyStateConstants.IsComboKey
                End If
            End If
        Else
            ' Releasing a non-modifier other than the hot key while waiting cancels the combo.
            If (m_iComboKeyState = iComboKeyStateConstants.WaitKeyUp) Then
                If m_iHotKey <> m_oKeybdHook.CurrentKeyInfo.iScanCode Then
                    m_iComboKeyState = iComboKeyStateConstants.None
                End If
            End If
        End If

        Select Case (e.KeyCode)
            Case Keys.Snapshot, Keys.LMenu, Keys.RMenu, Keys.NumLock
            Case Else
                e.Handled = True
        End Select
    End Sub

End Class
