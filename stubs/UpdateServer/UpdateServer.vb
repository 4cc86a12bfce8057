' Stand-in for the update server http://upgrade.example/ that the upgrader downloads from.
' It serves the files of a release folder given on its command line (version.txt,
' Data/<version>/..., images/, Layout/) on port 80, answers /index.html with the caller's
' address, and answers 404 for a file the folder lacks. Run as root: mono UpdateServer.exe <folder>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Module UpdateServer

    Sub Main(ByVal args As String())
        Start(args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving the release folder; Close the listener to end.</summary>
    Public Function Start(ByVal releaseFolder As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:80/")
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener, releaseFolder))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As HttpListener, ByVal releaseFolder As String)
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Return
            End Try
            Dim urlPath As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
            Dim filePath As String = Path.Combine(releaseFolder, urlPath.TrimStart("/"c))
            Dim body As Byte() = Nothing
            If urlPath = "/index.html" Then
                body = Encoding.ASCII.GetBytes(context.Request.RemoteEndPoint.Address.ToString())
            ElseIf File.Exists(filePath) Then
                body = File.ReadAllBytes(filePath)
            Else
                context.Response.StatusCode = 404
            End If
            Try
                If body IsNot Nothing Then context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Catch
            End Try
        End While
    End Sub
End Module
