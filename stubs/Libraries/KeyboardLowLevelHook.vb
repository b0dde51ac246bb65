' Stand-in for CYTEREN.NF.Hook.KeyboardLowLevelHook, a Windows low-level keyboard hook from
' outside code; it holds only the members that frmTest and frmHotKeyUIEditor use. It sees the keys
' that reach this program's own windows: while hooked it is a message filter on key-down, key-up
' and character messages. Like a low-level hook it reports the left or right modifier key, the
' PC scan code (under Mono's X11 driver, bits 16-23 of lParam less 8) and the character the key
' gives, and swallows a key whose event was marked Handled.
Namespace CYTEREN.NF.Hook

    Public Class KeyboardLowLevelHook
        Implements IMessageFilter

        Public Structure tagKeybdInfoStructure
            Public iScanCode As Integer
            Public iKeyAscii As Integer
        End Structure

        <Flags()> _
        Public Enum iModifierKeyConstants
            vb1LeftShiftMask = 1
            vb1RightShiftMask = 2
            vb1LeftCtrlMask = 4
            vb1RightCtrlMask = 8
            vb1LeftAltMask = 16
            vb1RightAltMask = 32
            vb1LeftWindowMask = 64
            vb1RightWindowMask = 128
        End Enum

        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_KEYUP As Integer = &H101
        Private Const WM_CHAR As Integer = &H102
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_SYSKEYUP As Integer = &H105

        ''' <summary>
        ''' Modifier keys: the generic key, the left key's scan code, then the left and the right key
        ''' with their masks. The generic key is told left or right by its scan code.
        ''' </summary>
        Private Shared ReadOnly m_iModifiers(,) As Integer = { _
            {Keys.ShiftKey, &H2A, Keys.LShiftKey, iModifierKeyConstants.vb1LeftShiftMask, Keys.RShiftKey, iModifierKeyConstants.vb1RightShiftMask}, _
            {Keys.ControlKey, &H1D, Keys.LControlKey, iModifierKeyConstants.vb1LeftCtrlMask, Keys.RControlKey, iModifierKeyConstants.vb1RightCtrlMask}, _
            {Keys.Menu, &H38, Keys.LMenu, iModifierKeyConstants.vb1LeftAltMask, Keys.RMenu, iModifierKeyConstants.vb1RightAltMask}, _
            {Keys.None, 0, Keys.LWin, iModifierKeyConstants.vb1LeftWindowMask, Keys.RWin, iModifierKeyConstants.vb1RightWindowMask}}
        Private Const OEM_KEYS As String = "`-=[]\;',./"
        Private Const OEM_SHIFT_KEYS As String = "~_+{}|:""<>?"
        Private Shared ReadOnly m_iOemKeys() As Keys = {Keys.Oemtilde, Keys.OemMinus, Keys.Oemplus, _
            Keys.OemOpenBrackets, Keys.OemCloseBrackets, Keys.OemPipe, Keys.OemSemicolon, Keys.OemQuotes, _
            Keys.Oemcomma, Keys.OemPeriod, Keys.OemQuestion}

        Private m_bIsHook As Boolean
        Private m_bIsCharHandled As Boolean
        Private m_tKeyInfo As tagKeybdInfoStructure
        Private m_iModifierFlags As iModifierKeyConstants

        Public ReadOnly Property IsKeyboardHook As Boolean
            Get
                Return m_bIsHook
            End Get
        End Property

        Public ReadOnly Property CurrentKeyInfo As tagKeybdInfoStructure
            Get
                Return m_tKeyInfo
            End Get
        End Property

        Public ReadOnly Property CurrentModifierKeyFlags As iModifierKeyConstants
            Get
                Return m_iModifierFlags
            End Get
        End Property

        Public Sub HookKeyboard()
            If m_bIsHook Then Return
            Application.AddMessageFilter(Me)
            m_bIsHook = True
        End Sub

        Public Sub UnHookKeyboard()
            If Not m_bIsHook Then Return
            Application.RemoveMessageFilter(Me)
            m_bIsHook = False
            m_iModifierFlags = 0
        End Sub

        ''' <summary>
        ''' The character a key gives on a US layout, 0 for none or while Ctrl or Alt is held.
        ''' </summary>
        Private Function KeyAscii(ByVal iKeyCode As Keys) As Integer
            Dim bIsShift As Boolean = (m_iModifierFlags And (iModifierKeyConstants.vb1LeftShiftMask Or iModifierKeyConstants.vb1RightShiftMask)) <> 0
            If (m_iModifierFlags And Not (iModifierKeyConstants.vb1LeftShiftMask Or iModifierKeyConstants.vb1RightShiftMask)) <> 0 Then Return 0
            Select Case iKeyCode
                Case Keys.A To Keys.Z
                    Return If(bIsShift, iKeyCode, iKeyCode + 32)
                Case Keys.D0 To Keys.D9
                    Return If(bIsShift, AscW(")!@#$%^&*("(iKeyCode - Keys.D0)), iKeyCode)
                Case Keys.NumPad0 To Keys.NumPad9
                    Return iKeyCode - Keys.NumPad0 + 48
                Case Keys.Space, Keys.Return, Keys.Tab, Keys.Back, Keys.Escape
                    Return iKeyCode
                Case Keys.Multiply, Keys.Add, Keys.Subtract, Keys.Decimal, Keys.Divide
                    Return AscW("*+-./"(Array.IndexOf({Keys.Multiply, Keys.Add, Keys.Subtract, Keys.Decimal, Keys.Divide}, iKeyCode)))
            End Select
            Dim iIndex As Integer = Array.IndexOf(m_iOemKeys, iKeyCode)
            If iIndex < 0 Then Return 0
            Return AscW(If(bIsShift, OEM_SHIFT_KEYS, OEM_KEYS)(iIndex))
        End Function

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Dim bIsDown As Boolean
            Select Case m.Msg
                Case WM_KEYDOWN, WM_SYSKEYDOWN
                    bIsDown = True
                Case WM_KEYUP, WM_SYSKEYUP
                    bIsDown = False
                Case WM_CHAR
                    ' The hook raised KeyPress with the key-down already.
                    Return m_bIsCharHandled
                Case Else
                    Return False
            End Select

            Dim iKeyCode As Keys = CType(m.WParam.ToInt32() And &HFFFF, Keys)
            m_tKeyInfo.iScanCode = ((m.LParam.ToInt32() >> 16) And &HFF) - 8
            For i As Integer = 0 To m_iModifiers.GetUpperBound(0)
                Dim iSide As Integer = 0
                If iKeyCode = m_iModifiers(i, 0) Then
                    iSide = If(m_tKeyInfo.iScanCode = m_iModifiers(i, 1), 2, 4)
                ElseIf iKeyCode = m_iModifiers(i, 2) Then
                    iSide = 2
                ElseIf iKeyCode = m_iModifiers(i, 4) Then
                    iSide = 4
                End If
                If iSide > 0 Then
                    iKeyCode = CType(m_iModifiers(i, iSide), Keys)
                    If bIsDown Then
                        m_iModifierFlags = m_iModifierFlags Or CType(m_iModifiers(i, iSide + 1), iModifierKeyConstants)
                    Else
                        m_iModifierFlags = m_iModifierFlags And Not CType(m_iModifiers(i, iSide + 1), iModifierKeyConstants)
                    End If
                End If
            Next

            Dim oKeyEvent As New KeyEventArgs(iKeyCode)
            If Not bIsDown Then
                RaiseEvent KeyUp(Me, oKeyEvent)
                Return oKeyEvent.Handled
            End If
            m_tKeyInfo.iKeyAscii = KeyAscii(iKeyCode)
            RaiseEvent KeyDown(Me, oKeyEvent)
            m_bIsCharHandled = False
            If m_tKeyInfo.iKeyAscii <> 0 Then
                Dim oPressEvent As New KeyPressEventArgs(ChrW(m_tKeyInfo.iKeyAscii))
                RaiseEvent KeyPress(Me, oPressEvent)
                m_bIsCharHandled = oPressEvent.Handled
            End If
            Return oKeyEvent.Handled
        End Function

    End Class

End Namespace
