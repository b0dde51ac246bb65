''' <summary>
''' Settings page with the device information alone, shown before a scan and for devices that
''' RFIDConfigure.ini gives no known skin.
''' </summary>
Public Class clsSkin1
    Inherits clsSkinBase

    Public Sub New(ByRef oDataSource As clsDataSource)
        MyBase.New(oDataSource)
    End Sub

End Class
