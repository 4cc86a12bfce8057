Imports System.ComponentModel
Imports AlveVio.AP.Upgrade

Public Class UpgradeInfoTests
    Inherits TestFolder

    <Fact>
    Public Sub Upgrade_FetchesVersionsAndInstallsServedUpgrader()
        ' Only the upgrader is released under 1.0.1, so the run stops once the new upgrader has
        ' been put in place.
        Release("version.txt", "1.0.1")
        Release("Data/1.0.1/AlveVio.AP.Upgrade.exe", "new upgrader")
        StartServer()
        Directory.CreateDirectory("C:\AlveVio\")
        File.WriteAllText("C:\AlveVio\AlveVio.AP.Upgrade.exe", "old upgrader")
        ' The form stays hidden until Show adds the waiting label and displays it.
        Dim oFormUpdate As New Upgrade_Info(New Form)
        oFormUpdate.Show()

        '重新啟動 C:\AlveVio\AlveVio.AP.Upgrade.exe 在 Mono 找不到檔案
        Assert.Throws(Of Win32Exception)(Sub() oFormUpdate.Upgrade())
        ' Both version files are expected to hold the served version.txt value.
        Assert.Equal("1.0.1", File.ReadAllText("C:\AlveVio\Patch\version.release"))
        Assert.Equal("1.0.1", File.ReadAllText("C:\AlveVio\Patch\version.test"))
        ' The served upgrader replaces the local one, and the replaced copy is kept in Backup.
        Assert.Equal("new upgrader", File.ReadAllText("C:\AlveVio\AlveVio.AP.Upgrade.exe"))
        Assert.Equal("old upgrader", File.ReadAllText("C:\AlveVio\Backup\AlveVio.AP.Upgrade.exe"))
    End Sub

    <Fact>
    Public Sub UpgradeAllFiles_ReplacesWithBackupAndFetchesWhatIsMissing()
        Release("Data/1.0.2/AlveVio.AP.exe", "new ap")
        Release("Data/1.0.2/AlveVio.AP.Upgrade.exe", "new upgrader")
        Release("Data/1.0.2/QRCode.dll", "new qrcode")
        Release("Data/1.0.2/EZio32.dll", "new ezio")
        Release("images/button.png", "new button")
        Release("images/CloudRed.png", "new cloud")
        Release("Layout/Layout1.png", "new layout")
        StartServer()
        Dim oFormUpdate As New Upgrade_Info(New Form)
        ' Creates the folders first, because the seeded files below are written into C:\AlveVio
        ' and its Images folder.
        oFormUpdate.CheckDirectory()
        For Each FileName As String In {"AlveVio.AP.exe", "Fennolin.dll", "QRCode.dll", "Images\button.png", "Images\Layout1.png"}
            File.WriteAllText("C:\AlveVio\" + FileName, "old")
        Next

        oFormUpdate.UpgradeAllFiles("1.0.2")

        Assert.Equal("new ap", File.ReadAllText("C:\AlveVio\AlveVio.AP.exe"))
        Assert.Equal("old", File.ReadAllText("C:\AlveVio\Backup\AlveVio.AP.exe"))
        ' Fennolin.dll is not in the release, so the local copy is left alone.
        Assert.Equal("old", File.ReadAllText("C:\AlveVio\Fennolin.dll"))
        ' An image from images/ that already exists is kept, while the missing CloudRed.png is
        ' fetched.
        Assert.Equal("old", File.ReadAllText("C:\AlveVio\Images\button.png"))
        Assert.Equal("new cloud", File.ReadAllText("C:\AlveVio\Images\CloudRed.png"))
        ' Layout images are served from Layout/ but land in Images, and they replace an existing
        ' copy.
        Assert.Equal("new layout", File.ReadAllText("C:\AlveVio\Images\Layout1.png"))
        ' An existing QRCode.dll is kept even though the release has a newer one; EZio32.dll is
        ' missing, so it is fetched.
        Assert.Equal("old", File.ReadAllText("C:\AlveVio\QRCode.dll"))
        Assert.Equal("new ezio", File.ReadAllText("C:\AlveVio\EZio32.dll"))
        ' The new upgrader is stored in Patch rather than over the running one in C:\AlveVio.
        Assert.Equal("new upgrader", File.ReadAllText("C:\AlveVio\Patch\AlveVio.AP.Upgrade.exe"))
    End Sub
End Class
