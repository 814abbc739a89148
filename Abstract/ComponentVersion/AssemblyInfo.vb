Namespace ComponentVersion
''' <summary>
''' Code base URL and version string of the running program's entry assembly, as ComponentVer
''' reads them.
''' </summary>
Friend Class AssemblyInfo
    Private _entry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()

    Public ReadOnly Property CodeBase() As String
        Get
            Return _entry.CodeBase
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return _entry.GetName().Version.ToString()
        End Get
    End Property
End Class
End Namespace
