''' <summary>
''' Exception type whose message is exactly the text passed in.
''' </summary>
Public Class B1UpdateItemException
    Inherits System.ApplicationException

    Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

End Class
