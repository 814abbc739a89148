' Holds a user name, trimmed and upper-cased, and optionally the name and folder of a config file
' split out of a full path. The two-argument constructor rejects a blank path and has
' CShared.splitFileName fill the volume, directory, name and extension parts.
' configIsDotNETStandard then checks whether the stored name ends in ".exe.config".
Namespace Environment
Public Class SharedEnvironment
    Implements ISharedEnvironment

    Private _username As String
    Private _configFileName As String
    Private _configPath As String

    ''' <summary>
    ''' Leaves both config fields Nothing, so configFileName and configPath return Nothing after
    ''' this constructor.
    ''' </summary>
    Public Sub New(ByVal user As String)
        _username = user.Trim.ToUpper
    End Sub

    Public Sub New(ByVal user As String, _
            ByVal configFullname As String)

        _username = user.Trim.ToUpper
        ' A path of only spaces counts as missing and stops construction before any splitting.
        If configFullname.Trim.Length = 0 Then
            Throw New ConfigFileMissingException
        End If
        Dim vol As String = ""
        Dim dirPath As String
        Dim fname As String
        Dim ext As String

        vol = ""
        dirPath = ""
        fname = ""
        ext = ""
        CShared.splitFileName(configFullname, vol, _
                dirPath, fname, ext)
        ' A one-letter volume is taken as a drive letter and gets its colon back, e.g. "C" becomes
        ' "C:" before the directory part is appended.
        If vol.Length = 1 Then
            vol = vol & ":"
        End If
        ' The dot is always inserted, so an empty ext gives a name such as "settings." and a full
        ' name "app.exe" with ext "config" gives "app.exe.config".
        _configFileName = fname & "." & ext
        _configPath = vol & dirPath
    End Sub

    Public ReadOnly Property username() As String _
            Implements ISharedEnvironment.username
        Get
            Return _username
        End Get
    End Property

    Public ReadOnly Property configFileName() As String _
            Implements ISharedEnvironment.configFileName
        Get
            Return _configFileName
        End Get
    End Property

    Public ReadOnly Property configIsDotNETStandard() As Boolean _
            Implements ISharedEnvironment.configIsDotNETStandard
        Get
            ' After the one-argument constructor this field is Nothing, which Len reads as 0.
            If Len(_configFileName) = 0 Then
                Return False
            End If
            Dim arrName() As String
            Dim i As Integer
            arrName = _configFileName.Split("."c)
            ' The name needs at least three parts: program, "exe" and "config".
            If arrName.GetUpperBound(0) < 2 Then
                Return False
            End If
            i = arrName.GetUpperBound(0)
            If _
                arrName(i).ToLower = "config" And _
                arrName(i - 1).ToLower = "exe" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property configPath() As String _
            Implements ISharedEnvironment.configPath
        Get
            Return _configPath
        End Get
    End Property

End Class
End Namespace
