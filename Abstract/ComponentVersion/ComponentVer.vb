Namespace ComponentVersion
Public Class ComponentVer
    Implements IVersion

    ''' <summary>
    ''' Every property reads this one instance: the numeric parts are cut from the dotted text in
    ''' ai.Version, and the file parts from ai.CodeBase.
    ''' </summary>
    Private ai As New AssemblyInfo()

    ' Set*/Get* Version Information
    Public ReadOnly Property Filename() As String _
        Implements IVersion.Filename
        Get
            Return ai.CodeBase
        End Get
    End Property


    Public ReadOnly Property Major() As String Implements IVersion.Major

        Get

            Dim PointPos As Short
            PointPos = InStr(ai.Version, ".")

            Return Left(ai.Version, PointPos - 1)

        End Get

    End Property


    Public ReadOnly Property Minor() As String Implements IVersion.Minor

        Get

            Dim PointPos1, PointPos2 As Short
            PointPos1 = InStr(ai.Version, ".")
            PointPos2 = InStr(PointPos1 + 1, ai.Version, ".")

            Return Mid(ai.Version, PointPos1 + 1, PointPos2 - PointPos1 - 1)

        End Get

    End Property


    Public ReadOnly Property Revision() As String Implements IVersion.Revision

        Get
            Dim PointPos1, PointPos2 As Short
            PointPos1 = InStr(ai.Version, ".")
            PointPos2 = InStr(PointPos1 + 1, ai.Version, ".")
            ' This moves forward one dot, so the third part sits between the second and third
            ' dots: positions 4 and 6 give Mid(v, 5, 1) = "3".
            PointPos1 = PointPos2
            PointPos2 = InStr(PointPos1 + 1, ai.Version, ".")

            Return Mid(ai.Version, PointPos1 + 1, PointPos2 - PointPos1 - 1)

        End Get

    End Property


    ''' <summary>
    ''' Text after the last dot, which is the fourth part of a four-part version.
    ''' </summary>
    Public ReadOnly Property Build() As String Implements IVersion.Build

        Get

            Dim PointPos1 As Short
            ' If the text has no dot, InStrRev returns 0 and Mid from 1 returns the whole string.
            PointPos1 = InStrRev(ai.Version, ".")

            Return Mid(ai.Version, PointPos1 + 1)

        End Get

    End Property

    Public ReadOnly Property EXEName() As String Implements IVersion.EXEName
        Get

            Dim PointPos1 As Short
            Dim sz As String = ""

            sz = ai.CodeBase


            ' CodeBase is a URL with forward slashes, so the last "/" separates the file name.
            PointPos1 = InStrRev(sz, "/")

            Return Mid(sz, PointPos1 + 1)
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return ai.Version

        End Get
    End Property


    ''' <summary>
    ''' This shares the last-"/" search with EXEName, so Path followed by EXEName rebuilds CodeBase.
    ''' </summary>
    Public ReadOnly Property Path() As String Implements IVersion.Path
        Get
            Dim PointPos1 As Short
            Dim sz As String = ""

            sz = ai.CodeBase


            PointPos1 = InStrRev(sz, "/")

            ' Left keeps the trailing "/".
            Return Left(sz, PointPos1)

        End Get
    End Property


End Class
End Namespace
