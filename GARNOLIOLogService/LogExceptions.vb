''' <summary>
''' Raised by a trace plug-in built without the name of its log container or of its program.
''' </summary>
Public Class ContainerNameUndefException
    Inherits ApplicationException

    Const MSG_DEFAULT As String = "Log container name undefined."

    Public Sub New()
        MyBase.New(MSG_DEFAULT)
    End Sub
End Class

Public Class ProgramNameUndefException
    Inherits ApplicationException

    Const MSG_DEFAULT As String = "Program name undefined."

    Public Sub New()
        MyBase.New(MSG_DEFAULT)
    End Sub
End Class
