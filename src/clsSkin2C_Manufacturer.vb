' Extends the clsSkin2C settings with a ScanCards property that groups three card-type enable
' flags into one value. The getter creates a clsScanCardOptions that copies the three registers
' into fields in its constructor. The setter gives the edited object the data source and calls
' Update to write those fields back. The nested class converts between the object and text such as
' "EM125K+Mifare". ConvertFrom reuses the instance last seen by ConvertTo, so an edit comes back
' to the setter as that same object.
Imports System.ComponentModel

Public Class clsSkin2C_Manufacturer : Inherits clsSkin2C
    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    <Description("Scan card options"), Category("General"), DisplayName("Scan Cards")> _
    Public Property ScanCards() As clsScanCardOptions
        Get
            ' Built anew on each read so the values come straight from the registers via the
            ' constructor.
            Return New clsScanCardOptions(MyBase.m_oDataSource)
        End Get
        Set(ByVal oValue As clsScanCardOptions)
            ' SetDataSource must precede Update; an object from ConvertFrom may have no data
            ' source, and Update would then change only its fields.
            oValue.SetDataSource(MyBase.m_oDataSource)
            oValue.Update()
        End Set
    End Property

    <Description("Scan Card Options")> _
    <TypeConverter(GetType(clsMultiplePropertyConverter))> _
    <RegisterAttribute(SourceType:=GetType(clsScanCardOptions))> _
    Public Class clsScanCardOptions : Inherits clsSkinBase.clsMultipleProperty
        ''' <summary>
        ''' Last value read or set for each flag; the only storage while no data source is attached.
        ''' </summary>
        Dim m_iEM125K As clsSkin2.iEnableDisableConstants
        Dim m_iMifare As clsSkin2.iEnableDisableConstants
        Dim m_iFelica As clsSkin2.iEnableDisableConstants

        ''' <summary>
        ''' Parameterless form for ConvertFrom; flags begin at the enum's zero value and nothing is
        ''' written to registers.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByRef oDataSource As clsDataSource)
            ' Runs the base constructor first so the getters below see the data source and load
            ' the current register values.
            MyBase.New(oDataSource)

            Me.m_iEM125K = Me.EM125K
            Me.m_iMifare = Me.Mifare
            Me.m_iFelica = Me.Felica
        End Sub
        ''' <summary>
        ''' Each setter assignment writes to its register only when a data source is present.
        ''' </summary>
        Public Sub Update()
            Me.EM125K = m_iEM125K
            Me.Mifare = m_iMifare
            Me.Felica = m_iFelica
        End Sub

        <Category("General"), _
        RegisterAttribute(Register:=&H84, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True), _
        Description("Scan Card EM125K")> _
        Public Property EM125K() As clsSkin2.iEnableDisableConstants
            Get
                ' When a data source exists the register value replaces the cached field before it
                ' is returned.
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
                    ' The right-hand = compares, so only Enable writes True; Disable or any other
                    ' value writes False.
                    MyBase.RegisterBoolean("EM125K") = oValue = clsSkin2.iEnableDisableConstants.Enable
                End If
            End Set
        End Property

        <RegisterAttribute(Register:=132.1, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True), _
        Category("General"), _
        Description("Scan Card ISO 1443A Mifare")> _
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
                Me.m_iMifare = oValue
                If MyBase.IsHasDataSource Then
                    MyBase.RegisterBoolean("Mifare") = oValue = clsSkin2.iEnableDisableConstants.Enable
                End If
            End Set
        End Property

        <Category("General"), _
        Description("Scan Card Felica"), _
        RegisterAttribute(Register:=132.2, RegisterCount:=0.1, DefaultValue:=True, TrueValue:=True)> _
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
        ''' Shared between ConvertTo and ConvertFrom on this converter instance, so parsing edits
        ''' the object that was last displayed.
        ''' </summary>
        Dim m_oScanCards As clsScanCardOptions

        ''' <summary>
        ''' Always accepts; ConvertTo returns Nothing unless it gets a clsScanCardOptions and String
        ''' as the target.
        ''' </summary>
        Public Overrides Function CanConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oDestinationType As System.Type) As Boolean
            Return True
        End Function
        Public Overrides Function ConvertTo(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object, ByRef oDestinationType As System.Type) As Object
            If oDestinationType Is GetType(String) AndAlso TypeOf (oValue) Is clsScanCardOptions Then
                m_oScanCards = oValue

                Dim sValue As String = ""
                With m_oScanCards
                    ' The enum values are tested as Booleans through the getters; names are
                    ' appended in the order EM125K, Felica, Mifare, so EM125K and Mifare alone
                    ' give "EM125K+Mifare".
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
                ' An empty result becomes "Disable all", which contains none of the names and
                ' parses back to all three disabled.
                If sValue.Length = 0 Then sValue = "Disable all"

                Return sValue
            End If
            Return Nothing
        End Function
        Public Overrides Function CanConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oSourceType As System.Type) As Boolean
            Return True
        End Function
        Public Overrides Function ConvertFrom(ByRef oContext As System.ComponentModel.ITypeDescriptorContext, ByRef oCulture As System.Globalization.CultureInfo, ByRef oValue As Object) As Object
            ' Parses only for a property named ScanCards; other contexts or non-string values fall
            ' through to Nothing.
            If TypeOf (oValue) Is String AndAlso oContext.PropertyDescriptor.Name = "ScanCards" Then
                Dim sValue As String = CStr(oValue)

                ' Without an earlier ConvertTo there is no object to edit, so a detached one is
                ' made.
                If m_oScanCards Is Nothing Then
                    m_oScanCards = New clsScanCardOptions
                End If
                With m_oScanCards
                    ' InStr with CompareMethod.Text finds the name anywhere, ignoring case; a
                    ' missing name disables that flag.
                    .EM125K = If(InStr(sValue, "EM125K", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                    .Felica = If(InStr(sValue, "Felica", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                    .Mifare = If(InStr(sValue, "Mifare", CompareMethod.Text) > 0, clsSkin2.iEnableDisableConstants.Enable, clsSkin2.iEnableDisableConstants.Disable)
                End With

                Return m_oScanCards
            End If
            ' Returned for any value or property this converter does not handle.
            Return Nothing
        End Function
    End Class

End Class
