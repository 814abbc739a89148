' Exception for failed company connections; the message passes through unchanged.
Imports Abstract.MELNOFEN_MError
Public Class B1ConnectionException
    Inherits System.ApplicationException

    Sub New(ByVal message As String)
        MyBase.New(String.Format("{0}", String.Format("{0}", message)))
    End Sub
End Class
