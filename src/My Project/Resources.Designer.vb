Namespace My.Resources

    ''' <summary>
    ''' 強型別資源類別, 用於查詢當地語系化字串等
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' 傳回這個類別使用的 ResourceManager 執行個體
        ''' </summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("AlveVio.AP.Upgrade.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' AlveVio 程式圖示
        ''' </summary>
        Friend ReadOnly Property AlveVio() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("AlveVio"), Global.System.Drawing.Icon)
            End Get
        End Property

        ''' <summary>
        ''' AlveVio.AP 的 .config 設定檔內容
        ''' </summary>
        Friend ReadOnly Property config() As String
            Get
                Return ResourceManager.GetString("config")
            End Get
        End Property
    End Module
End Namespace
