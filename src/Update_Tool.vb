Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
''' <summary>
''' Shared base for the updater. Constants fix the install folders and the update server paths, and
''' small marker files under PatchPath hold version and mode state. Each download helper first calls
''' Alive, so nothing is fetched while the server is unreachable. CheckDirectory should run before
''' the other members, because they write into PatchPath, LogPath and ImagesPath without creating
''' them.
''' </summary>
Public Class Update_Tool
    '檔案路徑在執行路徑, 放在此工具裡, 當所有工具檔案遺失的時候, 執行Upgrade會重新下載工具
    ''' <summary>
    ''' 檢查IP正規表示式
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IP As String = "\b(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b"
    ''' <summary>
    ''' AlveVio 預設安裝路徑
    ''' </summary>
    ''' <remarks></remarks>
    Public Const AlveVioPath As String = "C:\AlveVio\"
    ''' <summary>
    ''' AlveVio Log 預設安裝路徑
    ''' </summary>
    ''' <remarks></remarks>
    Public Const LogPath As String = "C:\AlveVio\Log\"
    ''' <summary>
    ''' 更新的檔案資料夾
    ''' </summary>
    ''' <remarks></remarks>
    Public Const PatchPath As String = "C:\AlveVio\Patch\"
    ''' <summary>
    ''' 更新備份
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BackupPath As String = "C:\AlveVio\Backup\"
    ''' <summary>
    ''' AlveVio 圖片檔案儲存資料夾
    ''' </summary>
    ''' <remarks></remarks>
    Public Const ImagesPath As String = "C:\AlveVio\Images\"
    ''' <summary>
    ''' 更新下載時放在桌面
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DesktopPath As String = "%UserProfile%\Desktop\"
    ''' <summary>
    ''' Upgrade.exe 建檔案名
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpgradeName As String = "AlveVio.AP.Upgrade.exe"
    ''' <summary>
    ''' 取得更新檔案 根目錄
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdateRoot As String = "http://upgrade.example/"
    ''' <summary>
    ''' 取得資料檔案更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdatePOS As String = "http://upgrade.example/Data/"
    ''' <summary>
    ''' 取得API檔案更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdateAPI As String = "http://upgrade.example/API/"
    ''' <summary>
    ''' 取得Image更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdateImage As String = "http://upgrade.example/images/"
    ''' <summary>
    ''' 取得Layout圖檔更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdateLayout As String = "http://upgrade.example/Layout/"
    ''' <summary>
    ''' 取得下載檔案資訊
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdateDownload As String = "http://upgrade.example/download/"
    ''' <summary>
    ''' 取得印表機資訊檔案
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UpdatePrinter As String = "http://upgrade.example/printer/"

    Public POSList As String() = {}
    Public APIList As String() = {}
    Public ImageList As String() = {}
    Public PrinterList As String() = {}
    '檢查離線 Cloud Server檔案庫
    Public Shared ReadOnly CloudIP As String = If(Environment.GetEnvironmentVariable("ALVEVIO_CLOUD_IP"), "203.0.113.254")
    ''' <summary>
    ''' Fetched by Alive after a successful ping; the response body goes to the LocalIP setter,
    ''' which keeps the first IPv4 address in it.
    ''' </summary>
    Public Const _CheckURL As String = "http://upgrade.example/index.html"
    ''' <summary>
    ''' Serves as both the ping timeout and the HTTP request timeout, in milliseconds for both
    ''' calls.
    ''' </summary>
    Public Const _CheckTimeout As Integer = 2048
    Public _CheckTime As Date = Now
    ''' <summary>
    ''' Caches the result of the HTTP check. Once it is True, Alive skips the request and repeats
    ''' only the availability and ping checks; any failed check resets it to False.
    ''' </summary>
    Public _Alive As Boolean = False
    ''' <summary>
    ''' Starts empty, so the first LocalIP read fails the IP pattern and triggers Alive.
    ''' </summary>
    Public _LocalIP As String = String.Empty
    '取目前系統版本
    Public Property CurrentVersion() As String
        Get
            ' The version text lives in PatchPath\version and is returned raw. A missing file
            ' reads as an empty string, and the setter overwrites the whole file, which needs
            ' PatchPath to exist.
            If My.Computer.FileSystem.FileExists(PatchPath + "version") Then
                Return My.Computer.FileSystem.ReadAllText(PatchPath + "version")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(PatchPath + "version", value, False)
        End Set
    End Property

    Public Property ReleaseVersion() As String
        Get
            ' Uses the same file-backed scheme as CurrentVersion with version.release, which
            ' GetLastVersion refreshes from the server.
            If My.Computer.FileSystem.FileExists(PatchPath + "version.release") Then
                Return My.Computer.FileSystem.ReadAllText(PatchPath + "version.release")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(PatchPath + "version.release", value, False)
        End Set
    End Property

    Public Property TestVersion() As String
        Get
            ' Uses the same scheme with version.test. CheckUpgrade builds its download path from
            ' this value, so an empty or missing file puts nothing between UpdatePOS and the file
            ' name.
            If My.Computer.FileSystem.FileExists(PatchPath + "version.test") Then
                Return My.Computer.FileSystem.ReadAllText(PatchPath + "version.test")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            My.Computer.FileSystem.WriteAllText(PatchPath + "version.test", value, False)
        End Set
    End Property

    Public Property UpgradeTest() As Boolean
        Get
            ' Test mode is just the presence of PatchPath\test; the file's content is never read.
            Return My.Computer.FileSystem.FileExists(PatchPath + "test")
        End Get
        Set(ByVal value As Boolean)
            ' True writes an empty marker file, and False deletes it only if it is present, so
            ' clearing twice does not throw.
            If value Then
                My.Computer.FileSystem.WriteAllText(PatchPath + "test", String.Empty, False)
            Else
                If My.Computer.FileSystem.FileExists(PatchPath + "test") Then
                    My.Computer.FileSystem.DeleteFile(PatchPath + "test")
                End If
            End If
        End Set
    End Property

    Public Property UpgradeUser() As Boolean
        Get
            ' True when the UserVer file exists; UserVersion returns the text of that same file.
            Return My.Computer.FileSystem.FileExists(PatchPath + "UserVer")
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property


    Public Property UserVersion() As String
        Get
            If My.Computer.FileSystem.FileExists(PatchPath + "UserVer") Then
                Return My.Computer.FileSystem.ReadAllText(PatchPath + "UserVer")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    '這行是為提高效率與配合網路狀況不佳的時候,確認執行Upgrade檔案
    '檔案路徑在執行路徑, 放在此工具裡, 當所有工具檔案遺失的時候, 執行Upgrade會重新下載工具
    ''' <summary>
    ''' 由離線取雲端的IP,(離線時顯示LAN的IP)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LocalIP() As String
        Get
            ' A value that is not a valid address, including the initial empty string, makes the
            ' getter call Alive, which can refill _LocalIP through the setter when it performs the
            ' HTTP check. Alive assigns through the setter and never reads this getter, so there
            ' is no recursion. If Alive does not refill it, the old value, possibly empty, is
            ' returned.
            If Not Regex.IsMatch(_LocalIP, IP) Then
                Alive()
            End If
            Return _LocalIP
        End Get
        Set(ByVal value As String)
            If Regex.IsMatch(value, IP) Then
                _LocalIP = Regex.Match(value, IP).Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' 建立AlveVio預設Directory與設定Config檔案
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CheckDirectory()
        ' Creates each folder the other members write into and leaves existing folders alone, so
        ' this can run on every start.
        If Not My.Computer.FileSystem.DirectoryExists(AlveVioPath) Then
            My.Computer.FileSystem.CreateDirectory(AlveVioPath)
        End If
        If Not My.Computer.FileSystem.DirectoryExists(LogPath) Then
            My.Computer.FileSystem.CreateDirectory(LogPath)
        End If
        If Not My.Computer.FileSystem.DirectoryExists(PatchPath) Then
            My.Computer.FileSystem.CreateDirectory(PatchPath)
        End If
        If Not My.Computer.FileSystem.DirectoryExists(BackupPath) Then
            My.Computer.FileSystem.CreateDirectory(BackupPath)
        End If
        If Not My.Computer.FileSystem.DirectoryExists(ImagesPath) Then
            My.Computer.FileSystem.CreateDirectory(ImagesPath)
        End If
        ' Overwrites the three config files with the same embedded config resource on every call.
        ' A write failure, such as a locked file, is swallowed so the remaining writes still run.
        Try
            My.Computer.FileSystem.WriteAllText("C:\AlveVio\AlveVio.AP.exe.config", My.Resources.config, False)
        Catch
        End Try
        Try
            My.Computer.FileSystem.WriteAllText("C:\AlveVio\RaldeTro.AlveVio.AP.dll.config", My.Resources.config, False)
        Catch
        End Try
        Try
            My.Computer.FileSystem.WriteAllText("C:\AlveVio\RaldeTro.AlveVio.AP.Data.dll.config", My.Resources.config, False)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' 更新時,下載必要的非POS資料檔案,如影像,版面檔, 檔案存在不再下載,建立部署使用
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DownloadImages()
        '下載 收銀機 使用的Icon, 程式大小約為  16 x 16
        DownloadFileNotExists(UpdateImage + "RaldeTro.AlveVio.bmp", ImagesPath + "RaldeTro.AlveVio.bmp")
        DownloadFileNotExists(UpdateImage + "onscreen-kb-icon.png", ImagesPath + "onscreen-kb-icon.png")
        '下載 版面管理 使用的 Icon, 程式大小約為  48 x 48
        DownloadFileNotExists(UpdateImage + "button.png", ImagesPath + "button.png")
        DownloadFileNotExists(UpdateImage + "button00.png", ImagesPath + "button00.png")
        DownloadFileNotExists(UpdateImage + "button01.png", ImagesPath + "button01.png")
        DownloadFileNotExists(UpdateImage + "button02.png", ImagesPath + "button02.png")
        DownloadFileNotExists(UpdateImage + "button03.png", ImagesPath + "button03.png")
        DownloadFileNotExists(UpdateImage + "button04.png", ImagesPath + "button04.png")
        DownloadFileNotExists(UpdateImage + "button05.png", ImagesPath + "button05.png")
        DownloadFileNotExists(UpdateImage + "button06.png", ImagesPath + "button06.png")
        '下載 版面管理 使用的 Icon, 程式大小約為   今日營業報表   32 x 32   歷史銷售紀錄    32 x 16
        DownloadFileNotExists(UpdateImage + "CloudGreen.png", ImagesPath + "CloudGreen.png")
        DownloadFileNotExists(UpdateImage + "CloudOrange.png", ImagesPath + "CloudOrange.png")
        DownloadFileNotExists(UpdateImage + "CloudRed.png", ImagesPath + "CloudRed.png")
        DownloadFileNotExists(UpdateImage + "ReceiptGreen.png", ImagesPath + "ReceiptGreen.png")
        DownloadFileNotExists(UpdateImage + "ReceiptOrange.png", ImagesPath + "ReceiptOrange.png")
        DownloadFileNotExists(UpdateImage + "ReceiptRed.png", ImagesPath + "ReceiptRed.png")
        DownloadFileNotExists(UpdateImage + "LabelGreen.png", ImagesPath + "LabelGreen.png")
        DownloadFileNotExists(UpdateImage + "LabelOrange.png", ImagesPath + "LabelOrange.png")
        DownloadFileNotExists(UpdateImage + "LabelRed.png", ImagesPath + "LabelRed.png")
        '下載 版面檔案 Layout
        For i As Integer = 1 To 26
            ' Unlike the icons above, which are fetched only when missing, the layout images go
            ' through DownloadFile and are replaced on every run. For example, i = 7 fetches
            ' Layout7.png from UpdateLayout into ImagesPath\Layout7.png. Each download call
            ' repeats the availability check and a ping.
            DownloadFile(UpdateLayout + "Layout" + i.ToString + ".png", ImagesPath + "Layout" + i.ToString + ".png")
        Next
    End Sub
    ''' <summary>
    ''' 更新程式檔案
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpgradeAlveVioAP(ByVal UpgradeVersion As String)
        ' Each program assembly is downloaded into PatchPath, the installed copy is backed up,
        ' then the installed copy is overwritten. A failed download leaves that installed file
        ' untouched. The return values are ignored, so every file is tried regardless of earlier
        ' failures.
        UpgradeFile(UpgradeVersion, "Fennolin.dll")
        UpgradeFile(UpgradeVersion, "Fennolin.AP.dll")
        UpgradeFile(UpgradeVersion, "Fennolin.Driver.dll")
        UpgradeFile(UpgradeVersion, "Fennolin.Driver.POS.dll")
        UpgradeFile(UpgradeVersion, "Fennolin.Driver.Print.dll")
        UpgradeFile(UpgradeVersion, "Fennolin.Tool.dll")
        UpgradeFile(UpgradeVersion, "RaldeTro.dll")
        UpgradeFile(UpgradeVersion, "RaldeTro.AlveVio.AP.dll")
        UpgradeFile(UpgradeVersion, "RaldeTro.AlveVio.AP.Data.dll")
        UpgradeFile(UpgradeVersion, "AlveVio.AP.exe")
        ' These native libraries come from the same version folder but are fetched only when
        ' missing, straight into AlveVioPath with no backup, so an upgrade never replaces an
        ' existing copy.
        DownloadFileNotExists(UpdatePOS + UpgradeVersion + "/QRCode.dll", "C:\AlveVio\QRCode.dll")
        DownloadFileNotExists(UpdatePOS + UpgradeVersion + "/QREncrypter.dll", "C:\AlveVio\QREncrypter.dll")
        DownloadFileNotExists(UpdatePOS + UpgradeVersion + "/inpout32.dll", "C:\AlveVio\inpout32.dll")
        DownloadFileNotExists(UpdatePOS + UpgradeVersion + "/EZio32.dll", "C:\AlveVio\EZio32.dll")
        DownloadFileNotExists(UpdatePOS + UpgradeVersion + "/GoDEXATL32.dll", "C:\AlveVio\GoDEXATL32.dll")
    End Sub
    ''' <summary>
    ''' 檔案複製
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <param name="Destination"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyFile(ByVal Source As String, ByVal Destination As String) As Boolean
        ' Returns True only after a successful overwrite; a missing source or any copy error
        ' returns False without raising.
        Try
            If My.Computer.FileSystem.FileExists(Source) Then
                My.Computer.FileSystem.CopyFile(Source, Destination, True)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 檔案下載
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <param name="Destination"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadFile(ByVal Source As String, ByVal Destination As String) As Boolean
        Try
            ' Nothing is touched while Alive is False, so an offline run keeps the existing file.
            If Alive() Then
                ' The file is downloaded under a .download name and moved over Destination only
                ' after the transfer completes, so the old file stays in place if the download
                ' throws. A temp file left by an earlier failed try is deleted first.
                If My.Computer.FileSystem.FileExists(Destination + ".download") Then My.Computer.FileSystem.DeleteFile(Destination + ".download")
                My.Computer.Network.DownloadFile(Source, Destination + ".download")
                My.Computer.FileSystem.MoveFile(Destination + ".download", Destination, True)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 檔案下載
    ''' </summary>
    ''' <param name="Source"></param>
    ''' <param name="Destination"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadFileNotExists(ByVal Source As String, ByVal Destination As String) As Boolean
        Try
            ' An existing file counts as success without any network check, so this never
            ' refreshes content; only a missing file triggers Alive and a direct download to
            ' Destination.
            If My.Computer.FileSystem.FileExists(Destination) Then Return True
            If Alive() Then
                My.Computer.Network.DownloadFile(Source, Destination)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' 更新檔案
    ''' </summary>
    ''' <param name="UpgradeVersion"></param>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpgradeFile(ByVal UpgradeVersion As String, ByVal FileName As String) As Boolean
        ' Example: version 1.4 and Fennolin.dll fetch UpdatePOS + "1.4/Fennolin.dll" into
        ' PatchPath, copy the current C:\AlveVio\Fennolin.dll to BackupPath, then copy the patch
        ' file over the install. The backup result is ignored, so a first install with no existing
        ' file still proceeds, and the return value reflects only the final copy.
        If DownloadFile(UpdatePOS + UpgradeVersion + "/" + FileName, PatchPath + FileName) Then
            CopyFile(AlveVioPath + FileName, BackupPath + FileName)
            Return CopyFile(PatchPath + FileName, AlveVioPath + FileName)
        End If
        Return False
    End Function
    ''' <summary>
    ''' 檢查更新資料, 存放在C:\AlveVio\Patch\version.release, version.test   
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetLastVersion()
        ' Both marker files receive the same server version.txt, so after a successful call the
        ' release and test versions are equal. A failed download keeps each file's old content.
        DownloadFile(Update_Tool.UpdateRoot + "version.txt", PatchPath + "version.release")
        DownloadFile(Update_Tool.UpdateRoot + "version.txt", PatchPath + "version.test")
    End Sub
    ''' <summary>
    ''' 檢查資料更新伺服器庫存狀況, 
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Alive() As Boolean
        ' Writes an empty NetworkNotAvailable marker into LogPath, which must already exist
        ' because this write sits outside any Try.
        If Not My.Computer.Network.IsAvailable Then
            _Alive = False
            My.Computer.FileSystem.WriteAllText(LogPath + "NetworkNotAvailable", String.Empty, False)
            Return False
        End If
        Try
            ' Every call pings CloudIP, even when _Alive is already True, so each download helper
            ' costs one ping, lasting up to _CheckTimeout when the host does not answer.
            If Not My.Computer.Network.Ping(CloudIP, _CheckTimeout) Then
                _Alive = False
                My.Computer.FileSystem.WriteAllText(LogPath + "PingTimeout", String.Format("PING {0} Timeout {1}", CloudIP, _CheckTimeout), False)
                Return False
            End If
        Catch ex As Exception
            _Alive = False
            ' Ping throws when, for example, CloudIP cannot be resolved. The message is logged
            ' with the host and timeout, overwriting any earlier log of the same name.
            My.Computer.FileSystem.WriteAllText(LogPath + "PingException", String.Format("PING {0} Timeout {1}", CloudIP, _CheckTimeout) + vbNewLine + ex.Message, False)
            Return False
        End Try
        ' The HTTP check runs only until it first succeeds on this instance; after that, a passing
        ' ping alone returns True.
        If Not _Alive Then
            Dim request As HttpWebRequest = Nothing
            Try
                request = DirectCast(WebRequest.Create(_CheckURL), HttpWebRequest)
                request.Timeout = _CheckTimeout
                Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                    Using reader As New StreamReader(response.GetResponseStream())
                        ' Assigning through the setter stores the first IPv4 address in the body,
                        ' and _Alive becomes True even if the body holds no address.
                        LocalIP = reader.ReadToEnd()
                        _Alive = True
                        reader.Close()
                    End Using
                    response.Close()
                End Using
            Catch
            Finally
                request = Nothing
            End Try
        End If
        Return _Alive
    End Function
    ''' <summary>
    ''' 建立捷徑
    ''' </summary>
    ''' <param name="ShortCut"></param>
    ''' <param name="Target"></param>
    ''' <param name="Arguments"></param>
    ''' <param name="Description"></param>
    ''' <param name="WorkingDirectory"></param>
    ''' <param name="ShowCommand"></param>
    ''' <param name="IconLocation"></param>
    ''' <remarks></remarks>
    Public Sub CreateShortCut(ByVal ShortCut As String, ByVal Target As String, ByVal Arguments As String, ByVal Description As String, ByVal WorkingDirectory As String, ByVal ShowCommand As Integer, ByVal IconLocation As String)
        Dim linkObj As Shell32.ShellLinkObject
        Try
            ' Expands variables such as %UserProfile%, so DesktopPath resolves to the current
            ' user's desktop.
            ShortCut = Environment.ExpandEnvironmentVariables(ShortCut)
            ' An empty file is created first because ParseName only finds existing items. GetLink
            ' then treats that file as the shortcut to fill in, and Save writes it.
            If Not My.Computer.FileSystem.FileExists(ShortCut) Then IO.File.Create(ShortCut).Close()
            ' Creates the shell object from its class identifier and casts it to Shell32.Shell,
            ' which gives access to folder namespaces.
            Dim objShell As Shell32.Shell = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("13709620-C279-11CE-A49E-444553540000"))), Shell32.Shell)
            linkObj = CType(objShell.NameSpace(My.Computer.FileSystem.GetParentPath(ShortCut)).ParseName(My.Computer.FileSystem.GetName(ShortCut)).GetLink, Shell32.ShellLinkObject)

            With linkObj
                .Arguments = Arguments
                .Description = Description
                .Path = Target
                .WorkingDirectory = WorkingDirectory
                .ShowCommand = ShowCommand
                ' Icon index 0 takes the first icon in IconLocation. Any failure in these steps is
                ' swallowed, leaving at most the empty placeholder file.
                .SetIconLocation(IconLocation, 0)
                .Save()
            End With
            linkObj = Nothing
        Catch
        End Try
    End Sub
End Class
