' Exposes the current user name and the config file's name, folder and format flag.
Namespace Environment
Public Interface ISharedEnvironment
    ReadOnly Property username() As String
    ReadOnly Property configFileName() As String
    ReadOnly Property configPath() As String
    ReadOnly Property configIsDotNETStandard() As Boolean
End Interface
End Namespace
