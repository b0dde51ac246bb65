' Edits a hotkey setting either as free text or as a key combination captured live through a
' global keyboard hook. UIValue loads a value and picks the mode from its shape: text starting
' with a non-empty braced name counts as a combination. The text and combination drafts live in
' separate fields, so the radio buttons can switch modes without losing either one. In combination
' mode, the hook's KeyDown builds the combination string from the modifier flags and the pressed
' key, then redraws it through ShowComboKey. OK stores the active mode's draft into UIValue,
' Cancel keeps the loaded value, and both raise EditorClose before closing.
Imports System.Text
Imports CYTEREN.NF.Hook
Imports Keys = System.Windows.Forms.Keys

Public Class frmHotKeyUIEditor
    Implements clsSkinBase.ISkinUITypeEditor

    Public Sub New()
        InitializeComponent()

        ' EditStyle always returns Modal, so only the top-level branch is ever taken.
        If EditStyle = Design.UITypeEditorEditStyle.DropDown Then
            Me.TopLevel = False
        Else
            Me.TopLevel = True
        End If
    End Sub

    Const WM_CHILDACTIVATE As Integer = &H22
    ''' <summary>
    ''' Value handed in through UIValue; OK replaces it with the active mode's draft, while Cancel
    ''' leaves it as loaded.
    ''' </summary>
    Private m_oValue As Object
    ''' <summary>
    ''' Free-text draft, copied from the text box only while combination mode is off.
    ''' </summary>
    Private m_szStringValue As String
    ''' <summary>
    ''' Combination draft, rebuilt on every hooked key press and kept apart from the text draft so
    ''' toggling the radio buttons restores each.
    ''' </summary>
    Private m_szComboKeyValue As String
    ''' <summary>
    ''' Decides which draft OK commits, whether text box edits reach the text draft, and whether
    ''' activation reinstalls the hook.
    ''' </summary>
    Private m_bIsComboKeyMode As Boolean
    ''' <summary>
    ''' Set while UIValue changes the radio buttons so their CheckedChanged handlers do nothing; the
    ''' setter does their work itself.
    ''' </summary>
    Private m_bIsChangeValue As Boolean


    Public Event EditorClose(ByVal Sender As Object, _
                 ByVal e As EventArgs) Implements clsSkinBase.ISkinUITypeEditor.EditorClose
    Public Event OnChanged(ByVal Sender As Object, _
                            ByVal e As EventArgs) Implements clsSkinBase.ISkinUITypeEditor.OnChanged


    ''' <summary>
    ''' Global hook whose KeyDown and KeyUp feed this form; it is unhooked on every path that
    ''' deactivates, hides or closes the form.
    ''' </summary>
    Private WithEvents m_oKeyboardHook As New KeyboardLowLevelHook

    Public ReadOnly Property EditStyle() As System.Drawing.Design.UITypeEditorEditStyle Implements clsSkinBase.ISkinUITypeEditor.EditStyle
        Get
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Get
    End Property

    Public ReadOnly Property IsDropDownResizable() As Boolean Implements clsSkinBase.ISkinUITypeEditor.IsDropDownResizable
        Get
            Return False
        End Get
    End Property

    Public Property UIValue() As Object Implements clsSkinBase.ISkinUITypeEditor.UIValue
        Get
            Return m_oValue
        End Get
        Set(ByVal value As Object)
            ' The guard stays on until the end of the setter, so the Checked assignments below
            ' don't run the radio handlers.
            m_bIsChangeValue = True
            m_oValue = value

            Dim szValue As String

            ' Late-bound conversion to text; a Nothing value stays Nothing, fails IsComboKeyValue
            ' and lands in the text branch.
            szValue = m_oValue

            ' Passing True accepts a modifier-only capture such as "{Left Ctrl}++{Left Ctrl}" as
            ' well as "{Left Ctrl}+A+{Left Ctrl}".
            If IsComboKeyValue(szValue, True) Then
                m_szComboKeyValue = szValue
                m_szStringValue = Nothing
                ' The mode is set before ShowComboKey so the TextChanged it triggers doesn't copy
                ' the rendering into the text draft.
                m_bIsComboKeyMode = True
                RadioButton2.Checked = True
                ShowComboKey(m_szComboKeyValue)

                ' Capture starts at once because a combination value opens directly in combination
                ' mode.
                m_oKeyboardHook.HookKeyboard()
            Else
                m_szStringValue = szValue
                m_szComboKeyValue = Nothing
                ' The mode is set before the Text assignment so the resulting TextChanged keeps
                ' the text draft equal to the box.
                m_bIsComboKeyMode = False

                RadioButton1.Checked = True
                With RichTextBox1
                    .SelectionColor = Color.Black
                    .Text = m_szStringValue
                End With
            End If

            m_bIsChangeValue = False
        End Set
    End Property

    Private Sub frmHotKeyUIEditor_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        m_oKeyboardHook.UnHookKeyboard()
    End Sub

    Private Sub frmHotKeyUIEditor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        m_oKeyboardHook.UnHookKeyboard()
    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed text starts with "{" and has a "}" at position 3 or
    ''' later. Without bIsCanModifierKeyOnly, it also needs "+" right after that brace followed by
    ''' non-blank text, so "{Left Ctrl}+A" passes and "{Left Ctrl}" fails. Every other input,
    ''' Nothing included, returns the default False.
    ''' </summary>
    Private Function IsComboKeyValue(ByRef szValue As String, _
                                Optional ByVal bIsCanModifierKeyOnly As Boolean = False) As Boolean
        If szValue IsNot Nothing Then
            Dim iPos As Integer
            Dim szTemp As String

            szTemp = Trim(szValue)

            ' As in StringToHotKey, only text starting with "{" is a key sequence.
            If InStr(szTemp, "{") = 1 Then
                ' The search starts at position 2, so iPos > 2 rejects the empty name "{}".
                iPos = InStr(2, szTemp, "}")

                If iPos > 2 Then
                    If bIsCanModifierKeyOnly = True Then
                        Return True
                    Else
                        If Mid(szTemp, iPos + 1, 1) = "+" Then
                            If Len(Trim(Mid(szTemp, iPos + 2))) > 0 Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Paired with the unhook on Deactivate, so keys are captured only while this form is active in
    ''' combination mode.
    ''' </summary>
    Private Sub frmHotKeyUIEditor_HookEvents(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If m_bIsComboKeyMode Then
            m_oKeyboardHook.HookKeyboard()
        End If
    End Sub

    Private Sub frmHotKeyUIEditor_UnHookEvents(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        m_oKeyboardHook.UnHookKeyboard()
    End Sub

    Protected Overrides Sub WndProc(ByRef tMsg As System.Windows.Forms.Message)
        MyBase.WndProc(tMsg)

        Select Case tMsg.Msg
            ' After the base handler runs, this message drops the hook and hides the form.
            Case WM_CHILDACTIVATE
                m_oKeyboardHook.UnHookKeyboard()
                Me.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Draws braced names and "+" separators in blue and other parts in black, and returns whether
    ''' the value counted as a combination.
    ''' </summary>
    Private Function ShowComboKey(ByRef szKeyValue As String) As Boolean
        Dim bolIsComboKey As Boolean

        bolIsComboKey = IsComboKeyValue(szKeyValue, True)

        If bolIsComboKey Then
            Dim i As Integer
            Dim aszKey() As String
            Dim bIsInModifierKey As Boolean
            Dim szKey As String

            ' For example, "{Left Ctrl}++{Left Ctrl}" splits into "{Left Ctrl}", "" and "{Left
            ' Ctrl}". The first part is written, a "+" precedes the empty part, and the empty part
            ' ends the loop, so "{Left Ctrl}+" shows.
            aszKey = Split(szKeyValue, "+")
            With RichTextBox1
                .Text = Nothing
                .SelectionStart = 0

                bIsInModifierKey = False

                For i = 0 To UBound(aszKey)
                    ' A "+" is written only between parts, never before the first one.
                    If bIsInModifierKey Then
                        .SelectionColor = Color.Blue
                        .SelectedText = "+"
                        bIsInModifierKey = False
                    End If

                    szKey = Trim(aszKey(i))

                    'Handle blank space
                    If Len(aszKey(i)) = 0 Then
                        ' An empty part, which comes from "++", stops drawing, leaving the rest of
                        ' the value unshown. The test uses the untrimmed part, so a part made of
                        ' spaces does not count as empty.
                        bIsInModifierKey = True
                        Exit For
                    End If

                    ' Both branches write the untrimmed part; only the colour, chosen from the
                    ' trimmed text, differs.
                    If szKey Like "{*}" Then
                        .SelectionColor = Color.Blue
                        .SelectedText = aszKey(i)
                        bIsInModifierKey = True
                    Else
                        .SelectionColor = Color.Black
                        .SelectedText = aszKey(i)
                        bIsInModifierKey = True
                    End If
                Next

                ' Leaves the caret colour black for any text added afterwards.
                .SelectionColor = Color.Black
            End With
        Else
            ' A single key pressed alone has no braces and shows as it is.
            RichTextBox1.Text = szKeyValue
        End If

        Return bolIsComboKey
    End Function

    Private Sub RadioButton1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        ' Ignores the Checked changes made by the UIValue setter.
        If m_bIsChangeValue Then
            Exit Sub
        End If

        ' Only the checking of this button matters; unchecking is handled by RadioButton2's
        ' handler.
        If RadioButton1.Checked = False Then
            Exit Sub
        End If

        ' The text is restored while combination mode is still on, so TextChanged leaves the draft
        ' alone; switching the mode off afterwards resumes tracking edits.
        With RichTextBox1
            .SelectionColor = Color.Black
            .Text = m_szStringValue
        End With
        m_bIsComboKeyMode = False
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If m_bIsChangeValue Then
            Exit Sub
        End If

        ' The mode is set before ShowComboKey so its TextChanged can't overwrite the text draft.
        ' With no capture yet, the combination draft is Nothing and ShowComboKey clears the box.
        m_bIsComboKeyMode = RadioButton2.Checked

        If m_bIsComboKeyMode Then
            ShowComboKey(m_szComboKeyValue)
            m_oKeyboardHook.HookKeyboard()
        Else
            m_oKeyboardHook.UnHookKeyboard()
        End If


    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK

        ' Only the active mode's draft is committed; the other is discarded.
        If m_bIsComboKeyMode Then
            m_oValue = m_szComboKeyValue
        Else
            m_oValue = m_szStringValue
        End If

        m_oKeyboardHook.UnHookKeyboard()

        ' EditorClose fires before Close, with DialogResult already set.
        RaiseEvent EditorClose(Me, Nothing)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel

        m_oKeyboardHook.UnHookKeyboard()

        RaiseEvent EditorClose(Me, Nothing)
        Me.Close()
    End Sub

    Private Sub RichTextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RichTextBox1.TextChanged
        ' In combination mode the box only shows the rendering, so its text is not kept.
        If m_bIsComboKeyMode = False Then
            m_szStringValue = RichTextBox1.Text
        End If
    End Sub

    Private Sub m_oKeyboardHook_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_oKeyboardHook.KeyUp
        ' Every key except PrintScreen and the two Alt keys is marked handled.
        Select Case e.KeyCode
            Case Keys.PrintScreen, Keys.LMenu, Keys.RMenu
            Case Else
                e.Handled = True
        End Select
    End Sub

    Private Sub m_oKeyboardHook_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_oKeyboardHook.KeyDown
        Dim sbModifyKeys As StringBuilder
        Dim sbBackupKeys As StringBuilder
        Dim iFlags As KeyboardLowLevelHook.iModifierKeyConstants
        Dim szKey As String
        Dim tKeyInfo As KeyboardLowLevelHook.tagKeybdInfoStructure

        sbModifyKeys = New StringBuilder
        sbBackupKeys = New StringBuilder
        ' Modifier state comes from the hook, not from e. Held modifiers are added in a fixed
        ' order: Ctrl, then Shift, Alt and Windows, with left before right.
        iFlags = m_oKeyboardHook.CurrentModifierKeyFlags

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1LeftCtrlMask Then
            With sbModifyKeys
                .Append("{Left Ctrl}+")
            End With

            With sbBackupKeys
                ' Each modifier is also prepended to a second builder, so the tail repeats the
                ' modifiers in reverse. For example, Left Ctrl then Left Shift gives "+{Left
                ' Shift}+{Left Ctrl}".
                .Insert(0, "+{Left Ctrl}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1RightCtrlMask Then
            With sbModifyKeys
                .Append("{Right Ctrl}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Right Ctrl}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1LeftShiftMask Then
            With sbModifyKeys
                .Append("{Left Shift}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Left Shift}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1RightShiftMask Then
            With sbModifyKeys
                .Append("{Right Shift}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Right Shift}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1LeftAltMask Then
            With sbModifyKeys
                .Append("{Left Alt}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Left Alt}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1RightAltMask Then
            With sbModifyKeys
                .Append("{Right Alt}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Right Alt}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1LeftWindowMask Then
            With sbModifyKeys
                .Append("{Left Window}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Left Window}")
            End With
        End If

        If iFlags And KeyboardLowLevelHook.iModifierKeyConstants.vb1RightWindowMask Then
            With sbModifyKeys
                .Append("{Right Window}+")
            End With

            With sbBackupKeys
                .Insert(0, "+{Right Window}")
            End With
        End If

        ' A modifier key alone adds nothing, so sbModifyKeys keeps its trailing "+".
        Select Case e.KeyCode
            Case Keys.RControlKey, _
                Keys.LControlKey, _
                Keys.RShiftKey, _
                Keys.LShiftKey, _
                Keys.RMenu, _
                Keys.LMenu, _
                Keys.LWin, _
                Keys.RWin
                'Nothing
            Case Else
                tKeyInfo = m_oKeyboardHook.CurrentKeyInfo

                szKey = ScanCodeToString(tKeyInfo.iScanCode)
                With sbModifyKeys
                    ' Names longer than one character are braced so IsComboKeyValue and
                    ' ShowComboKey treat them as names, while a one-character name stays bare.
                    If Len(szKey) > 1 Then
                        .Append("{")
                        .Append(szKey)
                        .Append("}")
                    Else
                        .Append(szKey)
                    End If
                End With
        End Select

        ' With Left Ctrl, Left Shift and a key named A, this gives "{Left Ctrl}+{Left
        ' Shift}+A+{Left Shift}+{Left Ctrl}". Left Ctrl alone gives "{Left Ctrl}++{Left Ctrl}",
        ' and A alone gives "A", which ShowComboKey shows as plain text.
        m_szComboKeyValue = sbModifyKeys.ToString & sbBackupKeys.ToString

        ShowComboKey(m_szComboKeyValue)

        ' The same handled rule as KeyUp is applied after the combination is recorded.
        Select Case e.KeyCode
            Case Keys.PrintScreen, Keys.LMenu, Keys.RMenu
            Case Else
                e.Handled = True
        End Select
    End Sub
End Class
