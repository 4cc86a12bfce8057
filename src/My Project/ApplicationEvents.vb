Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' 未處理的例外寫入 Log, 程式安靜結束
        ''' </summary>
        Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' The log file's name is LogPath with the exception type's name appended, so a
            ' NullReferenceException goes to LogPath + "NullReferenceException"; passing False
            ' overwrites it, so each type keeps only its latest trace.
            My.Computer.FileSystem.WriteAllText(Update_Tool.LogPath + e.Exception.GetType.Name, e.Exception.ToString, False)
        End Sub
    End Class
End Namespace
