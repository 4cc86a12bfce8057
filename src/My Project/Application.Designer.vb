Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' 以 FormUpgrade 作為主表單
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.AlveVio.AP.Upgrade.FormUpgrade
        End Sub
    End Class
End Namespace
