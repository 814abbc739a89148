''' <summary>
''' Raised when the trace plug-in can't be started. The message is used as given.
''' </summary>
Public Class TracePluginInitException
    Inherits System.ApplicationException

    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class
