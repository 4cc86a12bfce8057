''' <summary>
''' 顯示更新畫面, 並依序執行更新
''' </summary>
''' <remarks></remarks>
Public Class Upgrade_Info
    Inherits Upgrade_AlveVio_Biz

    ''' <summary>
    ''' 保存更新畫面的表單, 更新 Upgrade.exe 時由 CheckUpgrade 關閉
    ''' </summary>
    ''' <param name="oForm"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal oForm As Form)
        _Form = oForm
    End Sub
    ''' <summary>
    ''' 在表單上顯示更新中訊息
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Show()
        Dim oLabel As New Label
        oLabel.Text = "程式更新中, 請稍候..."
        oLabel.Dock = DockStyle.Fill
        oLabel.TextAlign = ContentAlignment.MiddleCenter
        _Form.Controls.Add(oLabel)
        _Form.Show()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' 建立資料夾, 取得最新版本, 更新 Upgrade.exe 與所有檔案後執行AP程式
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Upgrade()
        CheckDirectory()
        GetLastVersion()
        If Not CheckUpgrade() Then Return
        Dim UpgradeVersion As String = ReleaseVersion
        If UpgradeUser Then
            UpgradeVersion = UserVersion
        ElseIf UpgradeTest Then
            UpgradeVersion = TestVersion
        End If
        If UpgradeVersion <> CurrentVersion Then
            UpgradeAllFiles(UpgradeVersion)
            CurrentVersion = UpgradeVersion
        End If
        StartAP()
    End Sub
End Class
