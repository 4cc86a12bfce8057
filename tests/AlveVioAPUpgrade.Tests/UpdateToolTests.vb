Imports System.Resources
Imports AlveVio.AP.Upgrade

Public Class UpdateToolTests
    Inherits TestFolder

    <Fact>
    Public Sub CheckDirectory_MakesFoldersAndWritesConfigs()
        ' Calls the method on a new instance without keeping a variable.
        Call New Update_Tool().CheckDirectory()

        For Each Folder As String In {"C:\AlveVio\", "C:\AlveVio\Log\", "C:\AlveVio\Patch\", "C:\AlveVio\Backup\", "C:\AlveVio\Images\"}
            Assert.True(Directory.Exists(Folder), Folder)
        Next
        ' The embedded "config" resource is the expected text; each of the three config files must
        ' equal it exactly.
        Dim Config As String = New ResourceManager("AlveVio.AP.Upgrade.Resources", GetType(Update_Tool).Assembly).GetString("config")
        Assert.Contains("<configuration>", Config)
        For Each FileName As String In {"AlveVio.AP.exe.config", "RaldeTro.AlveVio.AP.dll.config", "RaldeTro.AlveVio.AP.Data.dll.config"}
            Assert.Equal(Config, File.ReadAllText("C:\AlveVio\" + FileName))
        Next
    End Sub

    <Fact>
    Public Sub Alive_WithServer_AnswersTrueAndKeepsCallerAddress()
        StartServer()
        Dim Tool As New Update_Tool()

        Assert.True(Tool.Alive())
        ' LocalIP is the address that the server's /index.html echoes back, which is loopback
        ' here.
        Assert.Equal("127.0.0.1", Tool.LocalIP)
    End Sub

    <Fact>
    Public Sub NoServer_AliveFalseAndDownloadWritesNothing()
        Dim Tool As New Update_Tool()
        Tool.CheckDirectory()

        ' With no server listening, Alive fails, and DownloadFile returns False without leaving
        ' even a partial target file.
        Assert.False(Tool.Alive())
        Assert.False(Tool.DownloadFile(Update_Tool.UpdateRoot + "version.txt", "C:\AlveVio\Patch\version.release"))
        Assert.False(File.Exists("C:\AlveVio\Patch\version.release"))
    End Sub

    <Fact>
    Public Sub DownloadFileNotExists_KeepsFile_DownloadFile_ReplacesIt()
        Release("images/button.png", "served")
        StartServer()
        Dim Tool As New Update_Tool()
        Tool.CheckDirectory()
        File.WriteAllText("C:\AlveVio\Images\button.png", "old")

        ' DownloadFileNotExists reports success for a file that is already present but leaves it
        ' untouched, whereas DownloadFile overwrites the same file with the served copy.
        Assert.True(Tool.DownloadFileNotExists(Update_Tool.UpdateImage + "button.png", "C:\AlveVio\Images\button.png"))
        Assert.Equal("old", File.ReadAllText("C:\AlveVio\Images\button.png"))
        Assert.True(Tool.DownloadFile(Update_Tool.UpdateImage + "button.png", "C:\AlveVio\Images\button.png"))
        Assert.Equal("served", File.ReadAllText("C:\AlveVio\Images\button.png"))
    End Sub
End Class
