''' <summary>
''' On load, shows an Upgrade_Info window tied to this form, runs its Upgrade, then closes this form
''' and exits the application.
''' </summary>
Public Class FormUpgrade

    Private Sub FormUpgrade_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Me.Icon = My.Resources.AlveVio
        Dim oFormUpdate As New Upgrade_Info(Me)
        oFormUpdate.Show()
        oFormUpdate.Upgrade()
        Me.Close()
        System.Windows.Forms.Application.Exit()
    End Sub

End Class
