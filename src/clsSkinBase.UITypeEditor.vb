' Lets a property choose its own grid editor. SkinUITypeEditorAttribute names an ISkinUITypeEditor
' control type and/or click and change delegates, and clsSkinUITypeEditor reads that attribute in
' GetEditStyle, where it creates and keeps the control. EditValue then shows the control through
' IWindowsFormsEditorService, as a drop-down or as a dialog, or calls the click delegate when
' there is no control. While the control is open, each OnChanged event writes its UIValue straight
' to the property through the stored descriptor and instance, and EditorClose copies the final
' value and closes a drop-down. GetEditStyle must run before EditValue, because only it picks up
' the control and delegates.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Partial Public Class clsSkinBase

#Region " clsSkinBase.SkinUITypeEditorAttribute"
    Public Class SkinUITypeEditorAttribute
        Inherits Attribute

#Region "Variables"
        Private m_oOnChangedDelegate As clsSkinUITypeEditor.OnChanged = Nothing
        Private m_oOnClickDelegate As clsSkinUITypeEditor.OnClick = Nothing
        Private m_oUITypeEditorType As Type = Nothing
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Delegate-only constructors leave the control type Nothing, so EditValue takes the
        ''' OnClick path.
        ''' </summary>
        Public Sub New(ByRef oOnClickDelegate As clsSkinUITypeEditor.OnClick)
            m_oOnClickDelegate = oOnClickDelegate
        End Sub

        Public Sub New(ByRef oOnClickDelegate As clsSkinUITypeEditor.OnClick, _
                       ByVal oOnChangedDelegate As clsSkinUITypeEditor.OnChanged)
            m_oOnClickDelegate = oOnClickDelegate
            m_oOnChangedDelegate = oOnChangedDelegate
        End Sub

        ''' <summary>
        ''' The type must implement ISkinUITypeEditor and have a parameterless constructor, because
        ''' GetEditStyle creates it with Activator.CreateInstance and casts it.
        ''' </summary>
        Public Sub New(ByVal oSkinUITypeEditorType As Type)
            m_oUITypeEditorType = oSkinUITypeEditorType
        End Sub

        Public Sub New(ByVal oSkinUITypeEditorType As Type, ByVal oOnChangedDelegate As clsSkinUITypeEditor.OnChanged)
            m_oUITypeEditorType = oSkinUITypeEditorType
            m_oOnChangedDelegate = oOnChangedDelegate
        End Sub

#End Region

#Region "Properties"

        Public Property OnChangedDelegate() As clsSkinUITypeEditor.OnChanged
            Get
                Return m_oOnChangedDelegate
            End Get
            Set(ByVal value As clsSkinUITypeEditor.OnChanged)
                m_oOnChangedDelegate = value
            End Set
        End Property

        Public Property OnClickDelegate() As clsSkinUITypeEditor.OnClick
            Get
                Return m_oOnClickDelegate
            End Get
            Set(ByVal value As clsSkinUITypeEditor.OnClick)
                m_oOnClickDelegate = value
            End Set
        End Property

        Public Property SkinUITypeEditorType() As Type
            Get
                Return m_oUITypeEditorType
            End Get
            Set(ByVal Value As Type)
                m_oUITypeEditorType = Value
            End Set
        End Property

#End Region

    End Class
#End Region

#Region "clsSkinBase.ISkinUITypeEditor"
    ''' <summary>
    ''' The control raises OnChanged for live updates and EditorClose to finish editing. UIValue
    ''' carries the value in and out.
    ''' </summary>
    Public Interface ISkinUITypeEditor

        Event OnChanged(ByVal oSender As Object, ByVal oEvent As System.EventArgs)

        Event EditorClose(ByVal oSender As Object, ByVal oEvent As System.EventArgs)

        ''' <summary>
        ''' DropDown selects the drop-down path in EditValue. Any other style shows the control as a
        ''' dialog.
        ''' </summary>
        ReadOnly Property EditStyle() As UITypeEditorEditStyle

        ReadOnly Property IsDropDownResizable() As Boolean

        Property UIValue() As Object

    End Interface
#End Region

#Region "clsSkinBase.clsSkinUITypeEditor"
    Public Class clsSkinUITypeEditor
        Inherits UITypeEditor

#Region "Delegate function need to implement by new skin type editor control"
        ''' <summary>
        ''' Its return value becomes the edited value when EditValue has no control to show. The
        ''' sender passed in is the property descriptor.
        ''' </summary>
        Public Delegate Function OnClick(ByVal oSender As Object, _
                                         ByVal oEvent As System.EventArgs) As Object

        Public Delegate Sub OnChanged(ByVal oSender As Object, ByRef oEvent As System.EventArgs)
#End Region

#Region "Variables"
        ''' <summary>
        ''' Returned by the dialog path. It starts as the incoming value and is overwritten by
        ''' EditorClose.
        ''' </summary>
        Private m_oUIValue As Object
        ''' <summary>
        ''' The property being edited, kept so the OnChanged handler can write live values back.
        ''' </summary>
        Private m_oSender As PropertyDescriptor
        Private m_oInstance As Object
        ''' <summary>
        ''' Kept after EditValue so EditorClose can close the drop-down.
        ''' </summary>
        Private m_oEditorService As IWindowsFormsEditorService
        Private m_oOnClickDelegate As OnClick
        Private m_oOnChangedDelegate As OnChanged
#End Region

#Region "Properties"
        ''' <summary>
        ''' Declared WithEvents so the Handles clauses below receive this control's events.
        ''' Assigning a new control moves the handlers to it.
        ''' </summary>
        Private WithEvents m_oSkinUITypeEditor As ISkinUITypeEditor = Nothing

        Public Overrides ReadOnly Property IsDropDownResizable() As Boolean
            Get
                ' Reads the control that GetEditStyle created.
                Return m_oSkinUITypeEditor.IsDropDownResizable
            End Get
        End Property
#End Region

#Region "Methods"

#Region "UITypeEditor"
        ''' <summary>
        ''' Creates the editor control named by the property's attribute once. Without one,
        ''' writable properties on a real instance get Modal and everything else gets None.
        ''' </summary>
        Public Overrides Function GetEditStyle(ByVal oContext As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle

            GetEditStyle = UITypeEditorEditStyle.None
            If (oContext Is Nothing = False) Then
                Try
                    Dim oUITypeEditorAttribute As SkinUITypeEditorAttribute = _
                        CType(oContext.PropertyDescriptor.Attributes(GetType(SkinUITypeEditorAttribute)), SkinUITypeEditorAttribute)
                    If (oUITypeEditorAttribute Is Nothing = False) Then
                        m_oOnClickDelegate = oUITypeEditorAttribute.OnClickDelegate
                        m_oOnChangedDelegate = oUITypeEditorAttribute.OnChangedDelegate
                        ' An attribute with delegates alone names no control. The WithEvents field
                        ' wires the control's events through the Handles clauses below, and a
                        ' control of the named type is kept for the next call.
                        If (m_oSkinUITypeEditor Is Nothing) OrElse (m_oSkinUITypeEditor.GetType() IsNot oUITypeEditorAttribute.SkinUITypeEditorType) Then
                            ' With a delegate-only attribute the type is Nothing, so
                            ' CreateInstance throws. The catch leaves any earlier control in place
                            ' and keeps the style decision below intact.
                            m_oSkinUITypeEditor = _
                                CType(System.Activator.CreateInstance(oUITypeEditorAttribute.SkinUITypeEditorType), ISkinUITypeEditor)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            If (m_oSkinUITypeEditor Is Nothing = False) Then
                ' A control's own style takes precedence over the Modal or None fallback.
                GetEditStyle = m_oSkinUITypeEditor.EditStyle
            ElseIf (oContext Is Nothing = False AndAlso oContext.Instance Is Nothing = False AndAlso oContext.PropertyDescriptor.IsReadOnly = False) Then
                GetEditStyle = UITypeEditorEditStyle.Modal
            End If

        End Function
        Public Overrides Function EditValue(ByVal oContext As System.ComponentModel.ITypeDescriptorContext, ByVal oProvider As System.IServiceProvider, ByVal oValue As Object) As Object

            ' The incoming value is the result unless an editor path below replaces it.
            EditValue = oValue
            If (oContext Is Nothing = False _
                AndAlso oProvider Is Nothing = False _
                AndAlso oContext.Instance Is Nothing = False) Then

                m_oEditorService = _
                    CType(oProvider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

                If (m_oEditorService Is Nothing) Then
                    ' Without an editor service the base UITypeEditor handles the edit, which
                    ' leaves the value as it was.
                    EditValue = MyBase.EditValue(oContext, oProvider, oValue)
                Else

                    m_oSender = oContext.PropertyDescriptor
                    ' Saved with the descriptor so OnChanged can call SetValue on the right
                    ' object.
                    m_oInstance = oContext.Instance
                    If (m_oSkinUITypeEditor Is Nothing = False) Then

                        m_oSkinUITypeEditor.UIValue = oValue
                        ' Both start with the incoming value, so a drop-down that changes nothing
                        ' returns it unchanged.
                        m_oUIValue = oValue

                        If (m_oSkinUITypeEditor.EditStyle = UITypeEditorEditStyle.DropDown) Then
                            ' DropDownControl blocks until CloseDropDown is called, for example
                            ' from EditorClose, and only then is the control's UIValue read.
                            m_oEditorService.DropDownControl(m_oSkinUITypeEditor)
                            EditValue = m_oSkinUITypeEditor.UIValue
                            m_oEditorService.CloseDropDown()
                        Else
                            ' The dialog result comes from m_oUIValue, which EditorClose fills in.
                            ' Only OK or Yes return it. Any other result returns the value as it
                            ' was.
                            Select Case m_oEditorService.ShowDialog(m_oSkinUITypeEditor)
                                Case DialogResult.OK, DialogResult.Yes
                                    EditValue = m_oUIValue
                            End Select
                        End If

                    ElseIf (m_oOnClickDelegate Is Nothing = False) Then

                        ' With no control, GetEditStyle returns Modal or None unless this very
                        ' call creates a drop-down control, so normally the OnClick delegate runs.
                        If (GetEditStyle(oContext) = UITypeEditorEditStyle.DropDown) Then
                            EditValue = MyBase.EditValue(oContext, oProvider, oValue)
                        Else
                            EditValue = m_oOnClickDelegate(m_oSender, Nothing)
                        End If
                    End If

                End If

            Else
                EditValue = MyBase.EditValue(oContext, oProvider, oValue)
            End If

        End Function
#End Region

        Private Sub m_oSkinUITypeEditor_EditorClose(ByVal oSender As Object, ByVal oEvent As System.EventArgs) Handles m_oSkinUITypeEditor.EditorClose

            If (oSender Is Nothing = False) Then

                With CType(oSender, ISkinUITypeEditor)
                    ' Copies the control's final value for the dialog path in EditValue.
                    m_oUIValue = .UIValue
                End With
            End If

            If (m_oEditorService Is Nothing = False) Then
                ' Ends a blocking DropDownControl call in EditValue.
                m_oEditorService.CloseDropDown()
            End If

        End Sub

        Private Sub m_oSkinUITypeEditor_OnChanged(ByVal oSender As Object, ByVal oEvent As System.EventArgs) Handles m_oSkinUITypeEditor.OnChanged

            With CType(oSender, ISkinUITypeEditor)
                If (m_oSender Is Nothing = False) Then
                    ' Each change is written to the instance at once, before any dialog result is
                    ' known, so choosing Cancel does not undo values already written here.
                    m_oSender.SetValue(m_oInstance, .UIValue)
                End If
            End With

        End Sub
#End Region

    End Class
#End Region

End Class
