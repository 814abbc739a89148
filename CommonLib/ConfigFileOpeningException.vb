' Exception whose message fills ERR_CONFIG_FILE_OPENING with the file name, then the detail text.
Imports Abstract.MELNOFEN_MError

Public Class ConfigFileOpeningException
    Inherits System.ApplicationException

    Sub New(ByVal configFileName As String, ByVal msg As String)
        MyBase.New(String.Format(ERR_CONFIG_FILE_OPENING, configFileName, msg))
    End Sub

End Class
