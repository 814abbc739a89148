''' <summary>
''' Keeps one module-wide last-error record: SetAppError overwrites it and GetLastAppError copies
''' its fields back through ByRef arguments. A caller reads it right after a call that failed,
''' because each later SetAppError replaces the previous error. asciiFile2Str reads a whole file as
''' ASCII text into record. On any failure it stores code 999 with the exception message and returns
''' False instead of throwing.
''' </summary>
Module MELNOFEN_MShared

	Private Structure InfoError
		Friend CodeError As Integer
		Friend MessageError As String
		Friend Source As String
	End Structure

	Private strError As InfoError


	''' <summary>
	''' Unlike the MELNOFEN_CShared version, failure returns False and records code 999 with the message
	''' instead of throwing.
	''' </summary>
	Public Function asciiFile2Str( _
	ByVal filename As String, _
	ByRef record As String) As Boolean

		Dim _binaryArray As Byte()

		Try
			Using fsRead As System.IO.FileStream = New System.IO.FileStream( _
				filename, _
				System.IO.FileMode.Open, _
				System.IO.FileAccess.Read)

			Dim reader As System.IO.BinaryReader = New System.IO.BinaryReader(fsRead)

			_binaryArray = reader.ReadBytes(fsRead.Length)
			reader.Close()
			fsRead.Close()
			End Using

			Dim encString As New System.Text.ASCIIEncoding
			record = encString.GetString(_binaryArray, 0, _binaryArray.GetUpperBound(0) + 1)

			_binaryArray = Nothing

			GC.Collect()

			Return (True)
		Catch e1 As Exception

			GC.Collect()
			SetAppError(999, e1.Message)

			Return (False)


		End Try

	End Function

	Public Sub GetLastAppError( _
	ByRef Code As Long, _
	ByRef Descr As String, _
	Optional ByRef Source As String = "")

		Code = strError.CodeError
		Descr = strError.MessageError
		Source = strError.Source

	End Sub

	Public Sub SetAppError( _
	ByVal Code As Long, _
	ByVal Descr As String, _
	Optional ByVal Source As String = Nothing)
		strError.CodeError = Code
		strError.MessageError = Descr
		strError.Source = Source
	End Sub

End Module
