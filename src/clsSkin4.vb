''' <summary>
''' Settings page of the H61 module family; clsSkin4B and clsSkin4C add its registers. Properties
''' of the derived pages are read and written by name through Propertys.
''' </summary>
Public Class clsSkin4
    Inherits clsSkinBase

    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property Propertys(ByVal szPropertyName As String) As Object
        Get
            Dim oReturn As Object = Nothing
            Try
                ' An unknown name or a failing getter returns Nothing instead of raising an error.
                oReturn = m_oMyProperties(szPropertyName).GetValue(Me)
            Catch ex As System.Exception
            End Try
            Return oReturn
        End Get
        Set(ByVal value As Object)
            Try
                m_oMyProperties(szPropertyName).SetValue(Me, value)
            Catch ex As System.Exception
            End Try
        End Set
    End Property

End Class
