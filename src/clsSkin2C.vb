' Adds two one-byte register settings, a delimiter and the output ID order, each picked from a
' fixed named list. Both properties pass strings through RegisterByteByString and rely on a nested
' source class that builds its value table on first use and caches it in a shared field.
Imports System.ComponentModel

Public Class clsSkin2C : Inherits clsSkin2
    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    ''' <summary>
    ''' DefaultValue 255 equals &amp;HFF, which the table below names CR+LF.
    ''' </summary>
    <RegisterAttribute(Register:=&HD0, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsDelimiterSource))> _
     <Category("HIDIO")> _
     <TypeConverter(GetType(clsValuesConverter))> _
     <Description("Delimiter")> _
     Public Property Delimiter() As String
        Get
            Return MyBase.RegisterByteByString("Delimiter")
        End Get
        Set(ByVal Value As String)
            ' Any exception from storing the string is swallowed, so callers see no error from
            ' this setter.
            Try
                MyBase.RegisterByteByString("Delimiter") = Value
            Catch ex As Exception
                ' do nothing
            End Try
        End Set
    End Property
    Private Class clsDelimiterSource : Inherits clsEnumStringsSource
        Shared m_oEnumStrings As clsEnumStrings
        Protected Overrides Function GetEnumStrings(ByRef oContext As ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            Dim bSuccess As Boolean

            ' Entries are added in this order, which is not their byte order: None is 3, CR, LF
            ' and TAB are 0 to 2, and CR+LF is &HFF.
            If m_oEnumStrings Is Nothing Then
                Dim oNewEnumStrings As New clsEnumStrings
                With oNewEnumStrings
                    .AddItem(3, "None")
                    .AddItem(0, "CR")
                    .AddItem(1, "LF")
                    .AddItem(2, "TAB")
                    .AddItem(&HFF, "CR+LF")
                End With
                m_oEnumStrings = oNewEnumStrings
            End If

            If Not (m_oEnumStrings Is Nothing) Then
                oEnumStrings = m_oEnumStrings
                bSuccess = True
            End If

            Return bSuccess
        End Function
    End Class
    ''' <summary>
    ''' &amp;H89 equals 137, the same register and value list as Output ID Order in clsSkin2B; the
    ''' nested source here is a separate class with its own shared cache.
    ''' </summary>
    <Category("HIDIO")> _
    <DisplayName("Output ID Order")> _
    <RegisterAttribute(Register:=&H89, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsOutputIDOrderSource))> _
    <TypeConverter(GetType(clsValuesConverter))> _
    <Description("Output ID Order (LSB First or MSB First)")> _
    Public Property OutputIDOrder() As String
        Get
            Return MyBase.RegisterByteByString("OutputIDOrder")
        End Get
        Set(ByVal Value As String)
            Try
                MyBase.RegisterByteByString("OutputIDOrder") = Value
            Catch ex As Exception
                ' do nothing
            End Try
        End Set
    End Property

    Public Class clsOutputIDOrderSource : Inherits clsEnumStringsSource
        Shared m_oEnumStrings As clsEnumStrings
        Protected Overrides Function GetEnumStrings(ByRef oContext As ITypeDescriptorContext, ByRef oEnumStrings As clsEnumStrings) As Boolean
            Dim bSuccess As Boolean

            ' The 255 default in the attribute matches the &HFF entry labelled as the default.
            If m_oEnumStrings Is Nothing Then
                Dim oNewEnumStrings As New clsEnumStrings
                With oNewEnumStrings
                    .AddItem(&HFF, "MSB First (Default)")
                    .AddItem(0, "LSB First")
                End With
                m_oEnumStrings = oNewEnumStrings
            End If

            If Not (m_oEnumStrings Is Nothing) Then
                oEnumStrings = m_oEnumStrings
                bSuccess = True
            End If

            Return bSuccess
        End Function
    End Class
End Class
