' Groups three on/off card-type flags, each stored in a device register, into one editable
' ScanCards value. Reading ScanCards builds a fresh clsScanCardOptions from the data source, and
' its constructor copies the three register values into fields. Writing ScanCards attaches the
' data source to the incoming object and calls Update, which pushes those fields back through the
' flag setters into the registers. The nested class is also its own converter. ConvertTo joins the
' enabled flags into text such as "EM125K+Felica", and ConvertFrom parses such text back into an
' options object by substring search.
Imports System.ComponentModel

Public Class clsSkin2A : Inherits clsSkin2
    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    <Description("Scan card options"), DisplayName("Scan Cards"), Category("General")> _
    Public Property ScanCards() As clsScanCardOptions
        Get
            ' A new object is made on each read, so each read takes a fresh snapshot of the
            ' registers through the constructor instead of returning an earlier copy.
            Return New clsScanCardOptions(MyBase.m_oDataSource)
        End Get
        Set(ByVal oValue As clsScanCardOptions)
            ' The incoming object may come from ConvertFrom without a data source, so it must be
            ' attached first; otherwise Update would only rewrite the fields and reach no
            ' register.
            oValue.SetDataSource(MyBase.m_oDataSource)
            oValue.Update()
        End Set
    End Property

    <TypeConverter(GetType(clsMultiplePropertyConverter))> _
    <RegisterAttribute(SourceType:=GetType(clsScanCardOptions))> _
    <Description("Scan Card Options")> _
    Public Class clsScanCardOptions : Inherits clsSkinBase.clsMultipleProperty
        ''' <summary>
        ''' Cached flag values holding the last value read or set; with no data source they are the
        ''' only storage the flag properties use.
        ''' </summary>
        Dim m_iEM125K As clsSkin2.iEnableDisableConstants
        Dim m_iMifare As clsSkin2.iEnableDisableConstants
        Dim m_iFelica As clsSkin2.iEnableDisableConstants

        ''' <summary>
        ''' Used by ConvertFrom; with no data source the flags start at the enum's zero value and
        ''' their setters touch only the fields.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByRef oDataSource As clsDataSource)
            ' The base constructor must run first so IsHasDataSource is true when the getters
            ' below copy the register values into the fields.
            MyBase.New(oDataSource)

            Me.m_iEM125K = Me.EM125K
            Me.m_iMifare = Me.Mifare
            Me.m_iFelica = Me.Felica
        End Sub
        ''' <summary>
        ''' Writes the cached fields back through the setters, which reach the registers only once
        ''' SetDataSource has given this object a data source.
        ''' </summary>
        Public Sub Update()
            Me.EM125K = m_iEM125K
            Me.Mifare = m_iMifare
            Me.Felica = m_iFelica
        End Sub

        ''' <summary>
        ''' &amp;H84 equals 132, so the three flags share register number 132 and differ only in the
        ''' fractional part of Register.
        ''' </summary>
        <Category("General"), _
        RegisterAttribute(Register:=&H84, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True), _
        Description("Scan Card EM125K")> _
        Public Property EM125K() As clsSkin2.iEnableDisableConstants
            Get
                ' With a data source the register wins and the field is refreshed from it; without
                ' one the cached field is returned unchanged.
                If MyBase.IsHasDataSource Then
                    If MyBase.RegisterBoolean("EM125K") Then
                        Me.m_iEM125K = clsSkin2.iEnableDisableConstants.Enable
                    Else
                        Me.m_iEM125K = clsSkin2.iEnableDisableConstants.Disable
                    End If
                End If
                Return m_iEM125K
            End Get
            Set(ByVal oValue As clsSkin2.iEnableDisableConstants)
                Me.m_iEM125K = oValue
                If MyBase.IsHasDataSource Then
                    ' The second = is a comparison, so the register receives True only for Enable
                    ' and False for any other value.
                    MyBase.RegisterBoolean("EM125K") = oValue = clsSkin2.iEnableDisableConstants.Enable
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=132.1, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True), _
        Description("Scan Card ISO 1443A Mifare"), _
        Category("General")> _
        Public Property Mifare() As clsSkin2.iEnableDisableConstants
            Get
                If MyBase.IsHasDataSource Then
                    If MyBase.RegisterBoolean("Mifare") Then
                        Me.m_iMifare = clsSkin2.iEnableDisableConstants.Enable
                    Else
                        Me.m_iMifare = clsSkin2.iEnableDisableConstants.Disable
                    End If
                End If
                Return m_iMifare
            End Get
            Set(ByVal oValue As clsSkin2.iEnableDisableConstants)
                ' The field is set even when a data source exists, keeping it equal to what was
                ' written.
                Me.m_iMifare = oValue
                If MyBase.IsHasDataSource Then
                    MyBase.RegisterBoolean("Mifare") = oValue = clsSkin2.iEnableDisableConstants.Enable
                End If
            End Set
        End Property

        <Category("General"), _
        RegisterAttribute(Register:=132.2, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True), _
        Description("Scan Card Felica")> _
        Public Property Felica() As clsSkin2.iEnableDisableConstants
            Get
                If MyBase.IsHasDataSource Then
                    If MyBase.RegisterBoolean("Felica") Then
                        Me.m_iFelica = clsSkin2.iEnableDisableConstants.Enable
                    Else
                        Me.m_iFelica = clsSkin2.iEnableDisableConstants.Disable
                    End If
                End If
                Return m_iFelica
            End Get
            Set(ByVal oValue As clsSkin2.iEnableDisableConstants)
                Me.m_iFelica = oValue
                If MyBase.IsHasDataSource Then
                    MyBase.RegisterBoolean("Felica") = oValue = clsSkin2.iEnableDisableConstants.Enable
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the object last passed to ConvertTo or created by ConvertFrom, so ConvertFrom
        ''' edits and returns that same instance instead of a new one.
        ''' </summary>
        Dim m_oScanCards As clsScanCardOptions

        ''' <summary>
        ''' Every context and type is accepted here; ConvertTo itself returns Nothing for anything
        ''' other than a clsScanCardOptions going to String.
        ''' </summary>
        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) AndAlso TypeOf (oValue) Is clsScanCardOptions Then
                m_oScanCards = oValue

                Dim sValue As String = ""
                With m_oScanCards
                    ' Each flag is read through its getter, so with a data source the text follows
                    ' the registers; names whose value converts to True are joined with + in the
                    ' fixed order EM125K, Felica, Mifare, for example only Felica and Mifare give
                    ' "Felica+Mifare".
                    If .EM125K Then sValue = "EM125K"
                    If .Felica Then
                        If sValue.Length = 0 Then sValue = "Felica" _
                        Else sValue &= "+Felica"
                    End If
                    If .Mifare Then
                        If sValue.Length = 0 Then sValue = "Mifare" _
                        Else sValue &= "+Mifare"
                    End If
                End With
                ' With no flag on, this label is used; ConvertFrom finds none of the three names
                ' in it and so disables all three.
                If sValue.Length = 0 Then sValue = "Disable all"

                Return sValue
            End If
            Return Nothing
        End Function
        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            ' Only text for a property named ScanCards is parsed; any other input returns Nothing.
            If TypeOf (oValue) Is String AndAlso oContext.PropertyDescriptor.Name = "ScanCards" Then
                Dim sValue As String = CStr(oValue)

                ' Before any ConvertTo call there is no cached object, so a detached one is made
                ' whose setters fill fields only, until the ScanCards setter attaches the data
                ' source.
                If m_oScanCards Is Nothing Then
                    m_oScanCards = New clsScanCardOptions
                End If
                With m_oScanCards
                    ' Matching is a case-insensitive substring search, so order and separators are
                    ' ignored: "mifare+EM125K" enables EM125K and Mifare and disables Felica.
                    .EM125K = If(InStr(sValue, "EM125K", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                    .Felica = If(InStr(sValue, "Felica", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                    .Mifare = If(InStr(sValue, "Mifare", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                End With

                Return m_oScanCards
            End If
            Return Nothing
        End Function
    End Class
End Class
