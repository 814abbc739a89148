''' <summary>
''' Built from ERR_CONFIGURATION_MISSING_PARAM_MSG: parameter name, then file.
''' </summary>
Public Class ConfigParameterMissingException
    Inherits System.ApplicationException

    Sub New(ByVal parmname As String, ByVal config As String)
        MyBase.New(String.Format(ERR_CONFIGURATION_MISSING_PARAM_MSG, parmname, config))
    End Sub

End Class
