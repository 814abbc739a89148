''' <summary>
''' Builds an Abstract.MessageManager.CLastError from code, message, level and button code, setting
''' Source only when one is given.
''' </summary>
Module MELNOFEN_MError

	Public Function manualErrorAttrib( _
	ByVal codeErr As Long, _
	ByVal msgErr As String, _
	Optional ByVal source As String = Nothing, _
	Optional ByVal level As Integer = 0, _
	Optional ByVal buttons As Integer = 0) As Abstract.MessageManager.CLastError

		Dim attr As New Abstract.MessageManager.CLastError

		attr.Code = codeErr
		attr.Message = msgErr
		attr.Level = level
		If Not source Is Nothing Then
			attr.Source = source
		End If
		attr.CodeButtons = buttons

		Return attr
	End Function
End Module
