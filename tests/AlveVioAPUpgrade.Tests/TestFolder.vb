Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 每個測試在自己的空白工作資料夾執行 (C:\ 路徑在此為工作資料夾中的檔名),
''' 並可啟動更新伺服器替身, 提供測試建立的發行資料夾
''' </summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    ''' <summary>
    ''' Captured before the constructor changes the working folder, so that Dispose can restore it.
    ''' </summary>
    Private ReadOnly OldDirectory As String = Environment.CurrentDirectory
    Private ReadOnly ReleasePath As String
    Private Server As HttpListener

    Protected Sub New()
        ' Set for the whole process before any test builds an Update_Tool; Dispose does not reset
        ' it.
        Environment.SetEnvironmentVariable("ALVEVIO_CLOUD_IP", "127.0.0.1")
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' The release folder is created only by the first Release call; until then the server
        ' answers every file request with 404.
        ReleasePath = Path.Combine(Environment.CurrentDirectory, "release")
    End Sub

    ''' <summary>
    ''' 在發行資料夾放一個檔案, 例如 Data/1.0.1/AlveVio.AP.exe
    ''' </summary>
    Protected Sub Release(ByVal Name As String, ByVal Text As String)
        Dim FileName As String = Path.Combine(ReleasePath, Name)
        ' Creates nested folders such as Data/1.0.1 that come from the name.
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        File.WriteAllText(FileName, Text)
    End Sub

    Protected Sub StartServer()
        Server = UpdateServer.Start(ReleasePath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Server is Nothing when a test never started it; Close makes the server's blocking
        ' GetContext fail, which ends its worker loop.
        If Server IsNot Nothing Then Server.Close()
        Environment.CurrentDirectory = OldDirectory
    End Sub
End Class
