Imports System.ComponentModel
Imports System.Windows.Forms.Design

''' <summary>
''' What the PropertyGrid hands a property's converter and editor: the context of one row and the
''' editor service that shows an editor's dialog, here driven by a timer while it is open.
''' </summary>
Friend Class GridContext
    Implements ITypeDescriptorContext, IWindowsFormsEditorService

    Private ReadOnly m_oInstance As Object
    Private ReadOnly m_oDescriptor As PropertyDescriptor
    Private ReadOnly m_oOnDialog As Action(Of Form)

    Sub New(ByVal oInstance As Object, ByVal szProperty As String, Optional ByVal oOnDialog As Action(Of Form) = Nothing)
        m_oInstance = oInstance
        m_oDescriptor = TypeDescriptor.GetProperties(oInstance)(szProperty)
        m_oOnDialog = oOnDialog
    End Sub

    ''' <summary>
    ''' Enters szText into the row as the grid does: through the converter when it takes text,
    ''' else as the text itself.
    ''' </summary>
    Shared Sub Edit(ByVal oInstance As Object, ByVal szProperty As String, ByVal szText As String)
        Dim oContext As New GridContext(oInstance, szProperty)
        With oContext.m_oDescriptor
            If .Converter.CanConvertFrom(oContext, GetType(String)) Then
                .SetValue(oInstance, .Converter.ConvertFrom(oContext, Globalization.CultureInfo.CurrentCulture, szText))
            Else
                .SetValue(oInstance, szText)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Opens the row's editor as its button does, and sets what it returns.
    ''' </summary>
    Sub EditWithEditor()
        Dim oEditor As Drawing.Design.UITypeEditor = CType(m_oDescriptor.GetEditor(GetType(Drawing.Design.UITypeEditor)), Drawing.Design.UITypeEditor)
        oEditor.GetEditStyle(Me)
        Dim oValue As Object = oEditor.EditValue(Me, Me, m_oDescriptor.GetValue(m_oInstance))
        If oValue IsNot Nothing Then m_oDescriptor.SetValue(m_oInstance, oValue)
    End Sub

    Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
        Get
            Return m_oInstance
        End Get
    End Property

    Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Get
            Return m_oDescriptor
        End Get
    End Property

    Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
    End Sub

    Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
        Return True
    End Function

    Public Function GetService(ByVal oServiceType As Type) As Object Implements IServiceProvider.GetService
        If oServiceType Is GetType(IWindowsFormsEditorService) Then Return Me
        Return Nothing
    End Function

    Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
    End Sub

    Public Sub DropDownControl(ByVal oControl As Control) Implements IWindowsFormsEditorService.DropDownControl
    End Sub

    Public Function ShowDialog(ByVal oDialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
        Dim oTimer As New Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    oTimer.Stop()
                                    m_oOnDialog(oDialog)
                                End Sub
        oTimer.Start()
        Try
            Return oDialog.ShowDialog()
        Finally
            oTimer.Dispose()
        End Try
    End Function

End Class
