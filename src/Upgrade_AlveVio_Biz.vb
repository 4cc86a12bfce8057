Imports System.Threading
''' <summary>
''' Adds the launch flow on top of Update_Tool: CheckUpgrade makes sure the updater runs from its
''' installed path, UpgradeAllFiles replaces the program, and StartAP launches it.
''' </summary>
Public Class Upgrade_AlveVio_Biz
    Inherits Update_Tool
    ''' <summary>
    ''' When set, CheckUpgrade closes and disposes this form before exiting.
    ''' </summary>
    Protected _Form As Form = Nothing
    '檢查更新版本 Upgrade.exe 更新時,執行檔案是不可旋轉檔名,再執行完成更新時執行新檔案是可旋轉檔名
    '如果測試環境版本執行正式環境的 Upgrade.exe, 執行檔名會轉變, 會重新下載版本,並執行測試環境的
    '正式環境或舊版執行測試環境或新版的  Upgrade.exe, 執行檔名會轉變, 會重新下載版本,並執行正式環境的

    ''' <summary>
    ''' 檢查更新版本 Upgrade.exe 更新時,執行檔案是不可旋轉檔名,再執行完成更新時執行新檔案是可旋轉檔名
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckUpgrade() As Boolean
        ' When launched from any other path, the updater refreshes the installed Upgrade exe from
        ' the TestVersion folder and backs up the old copy. It then starts the installed copy
        ' whether or not the download worked, and exits. It returns False because Application.Exit
        ' does not end the current method, so the caller must stop itself.
        If Application.ExecutablePath <> "C:\AlveVio\AlveVio.AP.Upgrade.exe" Then
            If DownloadFile(UpdatePOS + TestVersion + "/AlveVio.AP.Upgrade.exe", "C:\AlveVio\Patch\AlveVio.AP.Upgrade.exe") Then
                CopyFile("C:\AlveVio\AlveVio.AP.Upgrade.exe", "C:\AlveVio\Backup\AlveVio.AP.Upgrade.exe")
                CopyFile("C:\AlveVio\Patch\AlveVio.AP.Upgrade.exe", "C:\AlveVio\AlveVio.AP.Upgrade.exe")
            End If
            '消除雙重執行狀況,避免產生額外的執行緒
            System.Diagnostics.Process.Start("C:\AlveVio\AlveVio.AP.Upgrade.exe")
            If _Form IsNot Nothing Then
                _Form.Close()
                _Form.Dispose()
            End If
            Application.Exit()
            Return False
        Else
            ' When run from the installed path, it creates shortcuts on the desktop and in the
            ' install folder, both pointing back to the updater rather than to AlveVio.AP.exe.
            CreateShortCut(DesktopPath + "AlveVio AP.lnk", "C:\AlveVio\AlveVio.AP.Upgrade.exe", String.Empty, "AlveVio AP", AlveVioPath, 3, "C:\AlveVio\AlveVio.AP.Upgrade.exe")
            CreateShortCut(AlveVioPath + "AlveVio AP.lnk", "C:\AlveVio\AlveVio.AP.Upgrade.exe", String.Empty, "AlveVio AP", AlveVioPath, 3, "C:\AlveVio\AlveVio.AP.Upgrade.exe")
            Return True
        End If
    End Function
    ''' <summary>
    ''' 更新所有檔案,包含AP程式, 影像, 資料檔... 
    ''' </summary>
    ''' <param name="UpgradeVersion"></param>
    ''' <remarks></remarks>
    Public Sub UpgradeAllFiles(ByVal UpgradeVersion As String)
        ' Kills running AlveVio.AP processes one at a time until none remain, so their files are
        ' not locked when overwritten. A process that exits between lookup and kill is caught, and
        ' the loop checks again after 100 ms.
        While System.Diagnostics.Process.GetProcessesByName("AlveVio.AP").Length > 0
            Try
                With System.Diagnostics.Process.GetProcessesByName("AlveVio.AP")(0)
                    .Kill()
                    .WaitForExit()
                End With
            Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is InvalidOperationException
                '程式在查詢與結束之間已自行關閉, 由迴圈重新確認
            End Try
            Thread.Sleep(100)
        End While
        DownloadImages()
        ' The new Upgrade exe is only staged in PatchPath, not copied over the running executable.
        DownloadFile(Update_Tool.UpdatePOS + UpgradeVersion + "/AlveVio.AP.Upgrade.exe", Update_Tool.PatchPath + "AlveVio.AP.Upgrade.exe")

        UpgradeAlveVioAP(UpgradeVersion)
    End Sub
    ''' <summary>
    ''' 執行AP程式
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartAP()
        ' Launches the program only if its executable exists; otherwise the message tells the user
        ' the download or update did not finish.
        If My.Computer.FileSystem.FileExists(Update_Tool.AlveVioPath + "AlveVio.AP.exe") Then
            System.Diagnostics.Process.Start(Update_Tool.AlveVioPath + "AlveVio.AP.exe")
        Else
            MessageBox.Show("程式下載(更新)未完成." + vbNewLine + "請重新執行程式或由下列網址重新下載" + vbNewLine + "http://upgrade.example")
        End If
    End Sub
End Class
