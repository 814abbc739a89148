''' <summary>
''' Three exceptions based on ApplicationException, each with only a parameterless constructor that
''' passes a fixed Italian default message to the base class, so callers can tell failures apart by
''' type.
''' </summary>
Public Class MessageUnknownException
    Inherits ApplicationException

    Const MSG_DEFAULT As String = "Messaggio mancante."

    Public Sub New()
        MyBase.New(MSG_DEFAULT)
    End Sub
End Class

Public Class ConfigFileMissingException
    Inherits ApplicationException

    Const MSG_DEFAULT As String = "File di configurazione non trovato."

    Public Sub New()
        MyBase.New(MSG_DEFAULT)
    End Sub
End Class

Public Class OnceSettingValueException
    Inherits ApplicationException

    Const MSG_DEFAULT As String = "Valore della proprietà già assegnato."

    Public Sub New()
        MyBase.New(MSG_DEFAULT)
    End Sub
End Class
