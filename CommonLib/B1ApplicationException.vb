' Application-level exception whose message is the caller's text unchanged.
Imports Abstract.MELNOFEN_MError
Public Class B1ApplicationException
    Inherits System.ApplicationException
    Sub New(ByVal msg As String)
        MyBase.New(String.Format("{0}", msg))
    End Sub
End Class
