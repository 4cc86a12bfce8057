' Stand-in for Windows' COM type library "Microsoft Shell Controls And Automation" (Shell32),
' which no package serves and this machine has no COM for. It declares only the members that
' Update_Tool.CreateShortCut calls, so that the program builds; on Windows the shell hands in
' the objects. Under Mono, CreateShortCut's Activator.CreateInstance aborts the process, so
' nothing run here calls it.
Namespace Shell32

    Public Interface Shell
        Function [NameSpace](ByVal vDir As Object) As Folder
    End Interface

    Public Interface Folder
        Function ParseName(ByVal bName As String) As FolderItem
    End Interface

    Public Interface FolderItem
        ReadOnly Property GetLink() As Object
    End Interface

    Public Interface ShellLinkObject
        Property Arguments() As String
        Property Description() As String
        Property Path() As String
        Property WorkingDirectory() As String
        Property ShowCommand() As Integer
        Sub SetIconLocation(ByVal bs As String, ByVal iIcon As Integer)
        Sub Save(Optional ByVal vWhere As Object = Nothing)
    End Interface
End Namespace
