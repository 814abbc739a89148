''' <summary>
''' Raised by B1Admin.checkEnvironment. Each passes the message to ApplicationException exactly as
''' given.
''' </summary>
Public Class B1ConfigurationTableCreationException
    Inherits System.ApplicationException

    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class

Public Class B1ConfigurationTableEnvironmentUndefException
    Inherits System.ApplicationException

    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class

Public Class B1ConfigurationTableDifferentEnvironmentException
    Inherits System.ApplicationException

    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class
