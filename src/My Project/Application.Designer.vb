Namespace My

    ''' <summary>
    ''' The start: the application framework opens frmMain as the main form.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RFIDConfigure.frmMain
        End Sub

    End Class

End Namespace
