' Builds a CLastError from a code, message, level and buttons. The source is assigned only when
' one is given, so otherwise the object keeps its own default.
Imports Abstract.MessageManager
Imports Abstract.MessageManager.CLastError


Module MELNOFEN_MError
    Public Function manualErrorAttrib(codeErr As Long, msgErr As String, Optional source As String = Nothing, Optional level As Integer = 0, Optional buttons As Integer = 0) As Abstract.MessageManager.CLastError
        Dim rv As New Abstract.MessageManager.CLastError
        rv.Code = codeErr
        rv.Message = msgErr
        rv.Level = level
        If Not source Is Nothing Then rv.Source = source
        rv.CodeButtons = buttons
        Return rv
    End Function
End Module
