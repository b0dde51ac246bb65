' Converts between key names, Windows Forms key codes, scan codes and one-byte hot key codes using
' one shared lookup table, and encodes and decodes hot key text such as "{Left Ctrl}+A+{Left
' Ctrl}". StringToHotKey parses that text through StringToKey and StringToAscii into a byte
' sequence. HotKeyToString turns such a sequence back into text through AsciiToString. Modifier
' keys use codes &HA0 to &HA7 for a press, and the same code with bit &H8 set marks its release.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Windows.Forms

Module modHotKey

    ''' <summary>
    ''' One row of the lookup table: a Keys value, a scan code, the one-byte code used in hot key
    ''' sequences, and the display name that the string lookups match on.
    ''' </summary>
    Private Structure tagKeyTable

        Public iKeyCode As Keys
        ''' <summary>
        ''' Extended keys carry &amp;H100, which keeps them apart from keys with the same low byte,
        ''' e.g. &amp;H11C Keypad Enter versus &amp;H1C Enter.
        ''' </summary>
        Public iScanCode As Integer
        ''' <summary>
        ''' The byte written into hot key sequences. It equals the Keys value unless the
        ''' four-argument constructor overrides it.
        ''' </summary>
        Public iAsciiCode As Integer
        Public szName As String

        Sub New(ByVal iKeyCode As Keys, ByVal iScanCode As Integer, ByVal szName As String)
            Me.iKeyCode = iKeyCode
            ' Keys converts implicitly to Integer here, so Keys.A gives 65.
            iAsciiCode = iKeyCode
            Me.iScanCode = iScanCode
            Me.szName = szName
        End Sub

        ''' <summary>
        ''' Used for keys whose sequence byte differs from their Keys value, e.g. Left Ctrl &amp;HA2
        ''' or F1 &amp;H80.
        ''' </summary>
        Sub New(ByVal iKeyCode As Keys, ByVal iScanCode As Integer, ByVal szName As String, ByVal iAsciiCode As Integer)
            Me.iKeyCode = iKeyCode
            Me.iAsciiCode = iAsciiCode
            Me.iScanCode = iScanCode
            Me.szName = szName
        End Sub

    End Structure

    ''' <summary>
    ''' Every lookup scans this table from the start and stops at the first match, so order decides
    ''' duplicates. Keys.Return resolves to "Enter", not "Keypad Enter". &amp;HA6 is both Left
    ''' Window's sequence byte and BrowserBack's Keys value, so AsciiToString(&amp;HA6) gives "Left
    ''' Window".
    ''' </summary>
    Private m_tKeyTable() As tagKeyTable = _
       {New tagKeyTable(Keys.Back, &HE, "Back"), _
          New tagKeyTable(Keys.Tab, &HF, "Tab"), _
          New tagKeyTable(Keys.LineFeed, &HA, "LineFeed"), _
          New tagKeyTable(Keys.Clear, &HC, "Clear"), _
          New tagKeyTable(Keys.Return, &H1C, "Enter"), _
          New tagKeyTable(Keys.Pause, &H45, "Pause", &H91), _
          New tagKeyTable(Keys.KanaMode, &H15, "KanaMode"), _
          New tagKeyTable(Keys.JunjaMode, &H17, "JunjaMode"), _
          New tagKeyTable(Keys.FinalMode, &H18, "FinalMode"), _
          New tagKeyTable(Keys.HanjaMode, &H19, "HanjaMode"), _
          New tagKeyTable(Keys.Escape, &H1, "Escape"), _
          New tagKeyTable(Keys.Space, &H39, "Space"), _
          New tagKeyTable(Keys.Prior, &H149, "PageUp", &H99), _
          New tagKeyTable(Keys.Next, &H151, "PageDown", &H9A), _
          New tagKeyTable(Keys.End, &H14F, "End", &H98), _
          New tagKeyTable(Keys.Home, &H147, "Home", &H97), _
          New tagKeyTable(Keys.Left, &H14B, "Left", &H9D), _
          New tagKeyTable(Keys.Up, &H148, "Up", &H9B), _
          New tagKeyTable(Keys.Right, &H14D, "Right", &H9E), _
          New tagKeyTable(Keys.Down, &H150, "Down", &H9C), _
          New tagKeyTable(Keys.Snapshot, &H137, "PrintScreen", &H90), _
          New tagKeyTable(Keys.Insert, &H152, "Insert", &H95), _
          New tagKeyTable(Keys.Delete, &H153, "Delete", &H96), _
          New tagKeyTable(Keys.D0, &HB, "0"), _
          New tagKeyTable(Keys.D1, &H2, "1"), _
          New tagKeyTable(Keys.D2, &H3, "2"), _
          New tagKeyTable(Keys.D3, &H4, "3"), _
          New tagKeyTable(Keys.D4, &H5, "4"), _
          New tagKeyTable(Keys.D5, &H6, "5"), _
          New tagKeyTable(Keys.D6, &H7, "6"), _
          New tagKeyTable(Keys.D7, &H8, "7"), _
          New tagKeyTable(Keys.D8, &H9, "8"), _
          New tagKeyTable(Keys.D9, &HA, "9"), _
          New tagKeyTable(Keys.A, &H1E, "A"), _
          New tagKeyTable(Keys.B, &H30, "B"), _
          New tagKeyTable(Keys.C, &H2E, "C"), _
          New tagKeyTable(Keys.D, &H20, "D"), _
          New tagKeyTable(Keys.E, &H12, "E"), _
          New tagKeyTable(Keys.F, &H21, "F"), _
          New tagKeyTable(Keys.G, &H22, "G"), _
          New tagKeyTable(Keys.H, &H23, "H"), _
          New tagKeyTable(Keys.I, &H17, "I"), _
          New tagKeyTable(Keys.J, &H24, "J"), _
          New tagKeyTable(Keys.K, &H25, "K"), _
          New tagKeyTable(Keys.L, &H26, "L"), _
          New tagKeyTable(Keys.M, &H32, "M"), _
          New tagKeyTable(Keys.N, &H31, "N"), _
          New tagKeyTable(Keys.O, &H18, "O"), _
          New tagKeyTable(Keys.P, &H19, "P"), _
          New tagKeyTable(Keys.Q, &H10, "Q"), _
          New tagKeyTable(Keys.R, &H13, "R"), _
          New tagKeyTable(Keys.S, &H1F, "S"), _
          New tagKeyTable(Keys.T, &H14, "T"), _
          New tagKeyTable(Keys.U, &H16, "U"), _
          New tagKeyTable(Keys.V, &H2F, "V"), _
          New tagKeyTable(Keys.W, &H11, "W"), _
          New tagKeyTable(Keys.X, &H2D, "X"), _
          New tagKeyTable(Keys.Y, &H15, "Y"), _
          New tagKeyTable(Keys.Z, &H2C, "Z"), _
          New tagKeyTable(Keys.LWin, &H15B, "Left Window", &HA6), _
          New tagKeyTable(Keys.RWin, &H15C, "Right Window", &HA7), _
          New tagKeyTable(Keys.Apps, &H15D, "Apps"), _
          New tagKeyTable(Keys.Sleep, &H5F, "Sleep"), _
          New tagKeyTable(Keys.NumPad0, &H52, "Keypad 0", &HB6), _
          New tagKeyTable(Keys.NumPad1, &H4F, "Keypad 1", &HB7), _
          New tagKeyTable(Keys.NumPad2, &H50, "Keypad 2", &HB8), _
          New tagKeyTable(Keys.NumPad3, &H51, "Keypad 3", &HB9), _
          New tagKeyTable(Keys.NumPad4, &H4B, "Keypad 4", &HBA), _
          New tagKeyTable(Keys.NumPad5, &H4C, "Keypad 5", &HBB), _
          New tagKeyTable(Keys.NumPad6, &H4D, "Keypad 6", &HBC), _
          New tagKeyTable(Keys.NumPad7, &H47, "Keypad 7", &HBD), _
          New tagKeyTable(Keys.NumPad8, &H48, "Keypad 8", &HBE), _
          New tagKeyTable(Keys.NumPad9, &H49, "Keypad 9", &HBF), _
          New tagKeyTable(Keys.Multiply, &H37, "Keypad *", &HB1), _
          New tagKeyTable(Keys.Add, &H4E, "Keypad +", &HB3), _
          New tagKeyTable(Keys.Return, &H11C, "Keypad Enter", &HB4), _
          New tagKeyTable(Keys.Separator, &H6C, "Separator"), _
          New tagKeyTable(Keys.Subtract, &H4A, "Keypad -", &HB2), _
          New tagKeyTable(Keys.Decimal, &H53, "Keypad .", &HB5), _
          New tagKeyTable(Keys.Divide, &H135, "Keypad /", &HB0), _
          New tagKeyTable(Keys.F1, &H3B, "F1", &H80), _
          New tagKeyTable(Keys.F2, &H3C, "F2", &H81), _
          New tagKeyTable(Keys.F3, &H3D, "F3", &H82), _
          New tagKeyTable(Keys.F4, &H3E, "F4", &H83), _
          New tagKeyTable(Keys.F5, &H3F, "F5", &H84), _
          New tagKeyTable(Keys.F6, &H40, "F6", &H85), _
          New tagKeyTable(Keys.F7, &H41, "F7", &H86), _
          New tagKeyTable(Keys.F8, &H42, "F8", &H87), _
          New tagKeyTable(Keys.F9, &H43, "F9", &H88), _
          New tagKeyTable(Keys.F10, &H44, "F10", &H89), _
          New tagKeyTable(Keys.F11, &H57, "F11", &H8A), _
          New tagKeyTable(Keys.F12, &H58, "F12", &H8B), _
          New tagKeyTable(Keys.F13, &H7C, "F13"), _
          New tagKeyTable(Keys.F14, &H7D, "F14"), _
          New tagKeyTable(Keys.F15, &H7E, "F15"), _
          New tagKeyTable(Keys.F16, &H7F, "F16"), _
          New tagKeyTable(Keys.F17, &H80, "F17"), _
          New tagKeyTable(Keys.F18, &H81, "F18"), _
          New tagKeyTable(Keys.F19, &H82, "F19"), _
          New tagKeyTable(Keys.F20, &H83, "F20"), _
          New tagKeyTable(Keys.F21, &H84, "F21"), _
          New tagKeyTable(Keys.F22, &H85, "F22"), _
          New tagKeyTable(Keys.F23, &H86, "F23"), _
          New tagKeyTable(Keys.F24, &H87, "F24"), _
          New tagKeyTable(Keys.NumLock, &H145, "NumLock", &H93), _
          New tagKeyTable(Keys.Scroll, &H46, "Scroll", &H94), _
          New tagKeyTable(Keys.LShiftKey, &H2A, "Left Shift", &HA0), _
          New tagKeyTable(Keys.RShiftKey, &H136, "Right Shift", &HA1), _
          New tagKeyTable(Keys.LControlKey, &H1D, "Left Ctrl", &HA2), _
          New tagKeyTable(Keys.RControlKey, &H11D, "Right Ctrl", &HA3), _
          New tagKeyTable(Keys.LMenu, &H38, "Left Alt", &HA4), _
          New tagKeyTable(Keys.RMenu, &H138, "Right Alt", &HA5), _
          New tagKeyTable(Keys.BrowserBack, &HA6, "BrowserBack"), _
          New tagKeyTable(Keys.BrowserForward, &HA7, "BrowserForward"), _
          New tagKeyTable(Keys.BrowserRefresh, &HA8, "BrowserRefresh"), _
          New tagKeyTable(Keys.BrowserStop, &HA9, "BrowserStop"), _
          New tagKeyTable(Keys.BrowserSearch, &HAA, "BrowserSearch"), _
          New tagKeyTable(Keys.BrowserFavorites, &HAB, "BrowserFavorites"), _
          New tagKeyTable(Keys.BrowserHome, &HAC, "BrowserHome"), _
          New tagKeyTable(Keys.VolumeMute, &HAD, "VolumeMute"), _
          New tagKeyTable(Keys.VolumeDown, &HAE, "VolumeDown"), _
          New tagKeyTable(Keys.VolumeUp, &HAF, "VolumeUp"), _
          New tagKeyTable(Keys.MediaNextTrack, &HB0, "MediaNextTrack"), _
          New tagKeyTable(Keys.MediaPreviousTrack, &HB1, "MediaPreviousTrack"), _
          New tagKeyTable(Keys.MediaStop, &HB2, "MediaStop"), _
          New tagKeyTable(Keys.MediaPlayPause, &HB3, "MediaPlayPause"), _
          New tagKeyTable(Keys.LaunchMail, &HB4, "LaunchMail"), _
          New tagKeyTable(Keys.SelectMedia, &HB5, "SelectMedia"), _
          New tagKeyTable(Keys.LaunchApplication1, &HB6, "LaunchApplication1"), _
          New tagKeyTable(Keys.LaunchApplication2, &HB7, "LaunchApplication2"), _
          New tagKeyTable(Keys.OemSemicolon, &H27, ";"), _
          New tagKeyTable(Keys.Oemplus, &HD, "="), _
          New tagKeyTable(Keys.Oemcomma, &H33, ","), _
          New tagKeyTable(Keys.OemMinus, &HC, "-"), _
          New tagKeyTable(Keys.OemPeriod, &H34, "."), _
          New tagKeyTable(Keys.OemQuestion, &H35, "/"), _
          New tagKeyTable(Keys.Oemtilde, &H29, "`"), _
          New tagKeyTable(Keys.OemOpenBrackets, &H1A, "["), _
          New tagKeyTable(Keys.OemPipe, &H2B, "\"), _
          New tagKeyTable(Keys.OemCloseBrackets, &H1B, "]"), _
          New tagKeyTable(Keys.OemQuotes, &H28, "'"), _
          New tagKeyTable(Keys.Oem8, &HDF, "Oem8"), _
          New tagKeyTable(Keys.OemBackslash, &HE2, "OemBackslash"), _
          New tagKeyTable(Keys.ProcessKey, &HE5, "ProcessKey"), _
          New tagKeyTable(Keys.Packet, &HE7, "Packet"), _
          New tagKeyTable(Keys.Attn, &HF6, "Attn"), _
          New tagKeyTable(Keys.Crsel, &HF7, "Crsel"), _
          New tagKeyTable(Keys.Exsel, &HF8, "Exsel"), _
          New tagKeyTable(Keys.EraseEof, &HF9, "EraseEof"), _
          New tagKeyTable(Keys.Play, &HFA, "Play"), _
          New tagKeyTable(Keys.Zoom, &HFB, "Zoom"), _
          New tagKeyTable(Keys.NoName, &HFC, "NoName"), _
          New tagKeyTable(Keys.Pa1, &HFD, "Pa1"), _
          New tagKeyTable(Keys.OemClear, &HFE, "OemClear")}

    ''' <summary>
    ''' Linear search on the Keys value, returning the first matching name, or "Unknown" when no row
    ''' matches.
    ''' </summary>
    Public Function KeyCodeToString(ByVal iKeyCode As Keys) As String

        Dim lIndex As Integer
        KeyCodeToString = "Unknown"
        For lIndex = 0 To UBound(m_tKeyTable)
            If (m_tKeyTable(lIndex).iKeyCode = iKeyCode) Then
                KeyCodeToString = m_tKeyTable(lIndex).szName
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the first name whose scan code matches, so &amp;HA gives "LineFeed" rather than "9".
    ''' </summary>
    Public Function ScanCodeToString(ByVal iScanCode As Integer) As String

        Dim lIndex As Integer

        ScanCodeToString = "Unknown"
        For lIndex = 0 To UBound(m_tKeyTable)
            If (m_tKeyTable(lIndex).iScanCode = iScanCode) Then
                ScanCodeToString = m_tKeyTable(lIndex).szName
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Reverse of StringToAscii for names in the table; HotKeyToString uses it for every byte of a
    ''' sequence. Codes not in the table give "Unknown".
    ''' </summary>
    Public Function AsciiToString(ByVal iAscii As Integer) As String

        Dim lIndex As Integer

        AsciiToString = "Unknown"
        For lIndex = 0 To UBound(m_tKeyTable)
            If (m_tKeyTable(lIndex).iAsciiCode = iAscii) Then
                AsciiToString = m_tKeyTable(lIndex).szName
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Matches names with a case-insensitive text compare, so "keypad +" gives &amp;HB3 and "a"
    ''' gives 65 by matching "A". A name not in the table falls back to the code of its first
    ''' character, e.g. "!" gives 33.
    ''' </summary>
    Public Function StringToAscii(ByRef szName As String) As Integer

        Dim lIndex As Integer
        Dim lAscii As Integer

        ' The fallback is computed before the search, so an empty name makes Asc throw even though
        ' no row could match it.
        lAscii = Asc(szName)
        For lIndex = 0 To UBound(m_tKeyTable)
            If (StrComp(m_tKeyTable(lIndex).szName, szName, CompareMethod.Text) = 0) Then
                lAscii = m_tKeyTable(lIndex).iAsciiCode
                Exit For
            End If
        Next lIndex

        StringToAscii = lAscii
    End Function

    ''' <summary>
    ''' Same lookup as StringToAscii, but returns the scan code. For an unknown name the fallback is
    ''' still the character code, not a scan code.
    ''' </summary>
    Public Function StringToScanCode(ByRef szName As String) As Integer

        Dim lIndex As Integer
        Dim lScanCode As Integer

        lScanCode = Asc(szName)
        For lIndex = 0 To UBound(m_tKeyTable)
            If (StrComp(m_tKeyTable(lIndex).szName, szName, CompareMethod.Text) = 0) Then
                lScanCode = m_tKeyTable(lIndex).iScanCode
                Exit For
            End If
        Next lIndex

        StringToScanCode = lScanCode
    End Function

    ''' <summary>
    ''' Same lookup, returning the Keys value, e.g. "Enter" gives Keys.Return. An unknown name gets
    ''' its first character's code, cast to Keys.
    ''' </summary>
    Public Function StringToKeyCode(ByRef szName As String) As Keys

        Dim lIndex As Integer
        Dim iKeyCode As Keys

        iKeyCode = Asc(szName)
        For lIndex = 0 To UBound(m_tKeyTable)
            If (StrComp(m_tKeyTable(lIndex).szName, szName, CompareMethod.Text) = 0) Then
                iKeyCode = m_tKeyTable(lIndex).iKeyCode
                Exit For
            End If
        Next lIndex

        StringToKeyCode = iKeyCode
    End Function

    ''' <summary>
    ''' Decodes a hot key byte sequence into text. bIsComboKey is set to tell the caller whether the
    ''' bytes were key codes or plain text. The sequence {&amp;HA2, &amp;H41, &amp;HAA} becomes
    ''' "{Left Ctrl}+A+{Left Ctrl}".
    ''' </summary>
    Public Function HotKeyToString(ByRef bHotKeys() As Byte, ByRef bIsComboKey As Boolean) As String
        Dim sBuffer As StringBuilder = New StringBuilder()
        Dim nLen As Integer
        Dim nIndex As Integer
        Dim szKey As String

        nLen = 0
        ' A Nothing array is treated like an empty one and yields "".
        If bHotKeys IsNot Nothing Then
            nLen = bHotKeys.Length
        End If


        ' A byte of &HFF or 0 ends the sequence, so only the bytes before it are decoded. A
        ' leading 0 gives "".
        If nLen > 0 Then
            For nIndex = 0 To nLen - 1
                If bHotKeys(nIndex) = &HFF OrElse bHotKeys(nIndex) = 0 Then
                    nLen = nIndex
                    Exit For
                End If
            Next
        End If

        bIsComboKey = False


        ' A first byte outside 32 to 127 marks an encoded key sequence. Anything else is decoded
        ' as plain text below.
        If nLen > 0 Then
            If (bHotKeys(0) > 127 OrElse bHotKeys(0) < 32) Then bIsComboKey = True
        End If

        If bIsComboKey Then
            For nIndex = 0 To nLen - 1
                ' High nibble &HA marks a modifier press (&HA0 to &HA7) or release (&HA8 to &HAF).
                If (bHotKeys(nIndex) And &HF0) = &HA0 Then
                    ' Masking with &HA7 clears the release bit, so &HAA maps back to &HA2, "Left
                    ' Ctrl".
                    szKey = AsciiToString(bHotKeys(nIndex) And &HA7)
                    ' A release is written after a "+", e.g. "+{Left Ctrl}". A press is written
                    ' before one, e.g. "{Left Ctrl}+".
                    If bHotKeys(nIndex) > &HA7 Then
                        sBuffer.Append("+{")
                        sBuffer.Append(szKey)
                        sBuffer.Append("}")
                    Else
                        sBuffer.Append("{")
                        sBuffer.Append(szKey)
                        sBuffer.Append("}+")
                    End If
                Else
                    szKey = AsciiToString(bHotKeys(nIndex))
                    ' Multi-character names, including "Unknown", are braced, e.g. "{F1}".
                    ' Single-character names such as "A" or ";" are written bare.
                    If Len(szKey) > 1 Then
                        sBuffer.Append("{")
                        sBuffer.Append(szKey)
                        sBuffer.Append("}")
                    Else
                        sBuffer.Append(szKey)
                    End If
                End If
            Next
        Else
            ' Plain text is decoded with the system default code page, which matches the encoding
            ' StringToHotKey uses for unbraced text.
            If nLen > 0 Then sBuffer.Append(Encoding.Default.GetString(bHotKeys, 0, nLen))

        End If

        Return sBuffer.ToString()
    End Function

    ''' <summary>
    ''' Returns the sequence byte for one name. For modifiers it also encodes whether this is a
    ''' press or a release.
    ''' </summary>
    Public Function StringToKey(ByRef szKey As String, ByVal bIsKeyDown As Boolean) As Byte
        Dim bKey As Byte

        bKey = StringToAscii(szKey)
        If (bKey And &HF0) = &HA0 Then
            If bIsKeyDown = False Then
                ' A release sets bit &H8, e.g. "Left Alt" &HA4 becomes &HAC.
                bKey = bKey Or &H8
            End If
        End If

        StringToKey = bKey
    End Function

    ''' <summary>
    ''' True for both press and release codes, &amp;HA0 to &amp;HAF.
    ''' </summary>
    Public Function IsModifierKey(ByVal bKeyCode As Byte) As Boolean
        Return (bKeyCode And &HF0) = &HA0
    End Function

    '9.6.2 Defining a hot key

    Public Function StringToHotKey(ByRef szHotKey As String) As Byte()
        ' Parses hot key text one character at a time. Braced names, and characters outside
        ' braces, map through StringToKey. A modifier name's code is held back until the next
        ' character shows whether it is pressed or released. Returns Nothing for Nothing, empty or
        ' all-blank text, or when braced text yields no codes.
        Dim bHotKeys() As Byte = Nothing
        Dim i As Integer
        Dim nLen As Integer
        ' Sized below to the text's length, which no sequence yields more codes than.
        Dim bBuffer() As Byte
        ' Number of codes stored so far, and the next free index in bBuffer.
        Dim nComboKeyLen As Integer
        ' True while between "{" and the end of the name it opened.
        Dim bIsCombineKey As Boolean
        Dim bIsPlusHeld As Boolean
        ' True after "}" closed a modifier name that is still pending in sBuffer.
        Dim bIsSuffixKey As Boolean
        ' Set for the current character when the pending name in sBuffer, then possibly szKey,
        ' must be stored.
        Dim bIsEmitKey As Boolean
        Dim bIsKeyDown As Boolean
        Dim bKey As Byte
        Dim szKey As String
        Dim sHotKey As String
        Dim szName As String
        Dim sBuffer As StringBuilder

        nLen = 0
        ' Nothing is treated like an empty string, so the function returns Nothing.
        If szHotKey IsNot Nothing Then
            nLen = szHotKey.Length
        End If


        If nLen > 0 Then

            ' Trimming affects only the "{" test and the parsing. The unbraced branch encodes the
            ' untrimmed original.
            sHotKey = Trim(szHotKey)
            If sHotKey IsNot Nothing Then
                nLen = sHotKey.Length
            End If

            If nLen > 0 Then
                ' Only text beginning with "{" is parsed as key names. Any other text is stored as
                ' raw bytes.
                If (Left(sHotKey, 1) = "{") Then
                    nComboKeyLen = 0
                    ReDim bBuffer(nLen)
                    sBuffer = New StringBuilder()
                    bIsCombineKey = False
                    bIsSuffixKey = False
                    bIsPlusHeld = False
                    ' Passed to StringToKey, so True makes the next modifier a press.
                    bIsKeyDown = True

                    ' Runs one step past the end so that a name still pending in sBuffer, such as
                    ' a trailing "{Left Ctrl}", is stored as a press.
                    For i = 1 To nLen + 1
                        bIsEmitKey = False
                        If (i > nLen) Then
                            szKey = Nothing
                            If (sBuffer.Length > 0) Then
                                bIsEmitKey = True
                            End If
                        Else
                            ' Mid is one-based, matching i running from 1.
                            szKey = Mid(sHotKey, i, 1)
                            Select Case szKey
                                ' Opens a braced name and clears any earlier suffix state.
                                Case "{", ChrW(0)
                                    bIsSuffixKey = False
                                    bIsCombineKey = True
                                ' For a non-modifier such as "{F1}", the name is stored at once as
                                ' a press (&H80). A modifier is left pending unless a "+" came
                                ' before its "{".
                                Case "}"
                                    If (bIsCombineKey) Then
                                        bIsSuffixKey = True
                                        ' A "+" before the brace means a release. For "...A+{Left
                                        ' Ctrl}", this stores &HAA.
                                        If (bIsPlusHeld) Then
                                            bIsKeyDown = False
                                            bIsPlusHeld = False
                                            bIsEmitKey = True
                                            szKey = Nothing
                                        Else
                                            szName = sBuffer.ToString()
                                            bKey = StringToKey(szName, True)
                                            ' StringToKey is called only to test the range.
                                            ' Nothing is stored yet, and sBuffer still holds the
                                            ' name for the next character.
                                            If IsModifierKey(bKey) = False Then
                                                bIsKeyDown = True
                                                bIsEmitKey = True
                                                szKey = Nothing
                                            End If
                                        End If
                                    Else
                                        ' A "}" outside braces is stored as its own code, the
                                        ' character code 125, because no table name is "}".
                                        bKey = StringToKey(szKey, bIsKeyDown)
                                        bBuffer(nComboKeyLen) = bKey
                                        nComboKeyLen = nComboKeyLen + 1
                                    End If
                                Case "+"
                                    If (bIsCombineKey) Then
                                        ' For "{Left Ctrl}+A", this "+" stores the pending Left
                                        ' Ctrl as a press, &HA2, before "A" adds &H41.
                                        If (bIsSuffixKey) Then
                                            bIsKeyDown = True
                                            bIsEmitKey = True
                                            szKey = Nothing
                                        Else
                                            ' Inside a name, such as "Keypad +", the "+" is part
                                            ' of the name.
                                            sBuffer.Append(szKey)
                                        End If
                                    Else
                                        ' Elsewhere, a "+" is held in bIsPlusHeld until the
                                        ' next character decides its meaning.
                                        bIsPlusHeld = True
                                    End If
                                Case Else
                                    If (bIsCombineKey) Then
                                        ' A character right after a pending modifier stores the
                                        ' modifier as a press. The character itself is then stored
                                        ' below, because szKey is still set.
                                        If (bIsSuffixKey) Then
                                            bIsEmitKey = True
                                        Else
                                            sBuffer.Append(szKey)
                                        End If
                                    Else
                                        ' A held "+" followed by an ordinary character is stored
                                        ' as a literal key of its own, coded 43 by the Asc
                                        ' fallback, ahead of that character.
                                        If (bIsPlusHeld) Then
                                            szName = "+"
                                            bKey = StringToKey(szName, bIsKeyDown)
                                            bBuffer(nComboKeyLen) = bKey
                                            nComboKeyLen = nComboKeyLen + 1
                                            bIsPlusHeld = False

                                        End If
                                        ' Single characters match table names case-insensitively,
                                        ' so "a" and "A" both store 65.
                                        bKey = StringToKey(szKey, bIsKeyDown)
                                        bBuffer(nComboKeyLen) = bKey
                                        nComboKeyLen = nComboKeyLen + 1
                                    End If
                            End Select
                        End If

                        ' Stores the pending name first, then the character that triggered the
                        ' emission, so the codes keep their written order.
                        If bIsEmitKey Then
                            If sBuffer.Length > 0 Then
                                szName = sBuffer.ToString()
                                bKey = StringToKey(szName, bIsKeyDown)
                                bBuffer(nComboKeyLen) = bKey
                                nComboKeyLen = nComboKeyLen + 1
                                sBuffer = New StringBuilder()
                                ' A release counts for this name alone; the next modifier is a
                                ' press again.
                                bIsKeyDown = True
                            End If
                            ' Leaves brace mode either way, so the next character is read outside
                            ' any name.
                            bIsSuffixKey = False
                            bIsCombineKey = False
                            ' Len of Nothing is 0, so paths that cleared szKey store only the
                            ' pending name.
                            If (Len(szKey) > 0) Then
                                bBuffer(nComboKeyLen) = StringToKey(szKey, bIsKeyDown)
                                nComboKeyLen = nComboKeyLen + 1
                            End If
                        End If
                    Next
                    ' Copies only the filled part of the buffer.
                    If nComboKeyLen > 0 Then
                        ' ReDim sizes the result to exactly the stored count before the copy.
                        ReDim bHotKeys(0 To nComboKeyLen - 1)
                        Array.Copy(bBuffer, bHotKeys, nComboKeyLen)
                    End If
                Else
                    ' Unbraced text is stored as its default-code-page bytes. HotKeyToString
                    ' decodes these back as plain text when the first byte lies in 32 to 127.
                    bHotKeys = Encoding.Default.GetBytes(szHotKey)
                End If
            End If
        End If

        Return bHotKeys
    End Function
End Module
