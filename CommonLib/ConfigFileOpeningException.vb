Imports Abstract.MELNOFEN_MError

''' <summary>
''' Italian message: the file name comes first, then the detail on a new line.
''' </summary>
Public Class ConfigFileOpeningException
    Inherits System.ApplicationException

    Sub New(ByVal configFileName As String, ByVal msg As String)
        MyBase.New(String.Format("Errore nell'apertura del file di configurazione {0}." & vbCrLf & "{1}", configFileName, msg))
    End Sub

End Class
