' Exposes the output ID order as a one-byte register setting picked from a fixed list of named
' values. The property passes strings through RegisterByteByString, and the nested source supplies
' the value-to-name table the converter works from.
Imports System.ComponentModel

Public Class clsSkin2B : Inherits clsSkin2
    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    <Description("Output ID Order (LSB First or MSB First)")> _
    <RegisterAttribute(Register:=137, RegisterCount:=1, DefaultValue:=255, SourceType:=GetType(clsOutputIDOrderSource))> _
    <TypeConverter(GetType(clsValuesConverter))> _
    <Category("HIDIO")> _
    <DisplayName("Output ID Order")> _
    Public Property OutputIDOrder() As String
        Get
            Return MyBase.RegisterByteByString("OutputIDOrder")
        End Get
        Set(ByVal Value As String)
            ' Any exception from storing the string is discarded, so the setter returns without
            ' reporting it.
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

            ' The table is built on the first call only and kept in a shared field, so every
            ' instance of this source hands out the same object.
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
