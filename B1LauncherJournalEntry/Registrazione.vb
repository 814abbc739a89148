''' <summary>
''' Registrazione is a journal entry (a Documento of type JournalEntry) identified by its
''' registration number, holding Operazione lines in operazioni keyed by account code. Any exception
''' from adding a line, such as a repeated account, is rethrown as B1UpdateItemException naming row,
''' account and number. balance subtracts Dare amounts and adds all others, so a balanced entry
''' gives 0, while Dare 100 against Avere 60 gives -40. Registrazioni holds entries by key together
''' with single-precision totals and a counter, all plain settable properties. The exception classes
''' build their messages from format constants: a file-reading failure with file name and cause, an
''' unbalance with row, number and difference, and plain messages otherwise.
''' </summary>
Public Class Registrazione
	Inherits Documento

	Public Sub New(cmp As SAPbobsCOM.Company, numReg As String)


		tipoDoc = Documento.TipiDocumento.JournalEntry
		company = cmp
		numRegistrazione = numReg

	End Sub


	Public Sub addOperazione(itm As Operazione)

		Try

			Call operazioni.Add(itm.contoCoGe, itm)

		Catch ex As Exception
			Throw New CommonLib.B1UpdateItemException( _
			 String.Format(ERR_IMPORT_COGE_CODE_DOUBLE_KEY_MSG, itm.row, itm.contoCoGe, numRegistrazione))

		End Try
	End Sub

	Function balance() As Decimal
		Dim importoBal As Decimal = 0

		For Each opr As Operazione In operazioni.Values
			If opr.dareAvere = Documento.TipoRegistrazione.Dare Then
				importoBal -= opr.importo
			Else
				importoBal += opr.importo
			End If

		Next
		Return importoBal
	End Function

End Class

Public Class Registrazioni
	Private _entries As Dictionary(Of String, Registrazione)
	Private _totImportoD As Single
	Private _totImportoA As Single
	Private _counter As Integer

	Public Sub New()
		_entries = New Dictionary(Of String, Registrazione)
	End Sub

	Public Property entries() As Dictionary(Of String, Registrazione)
		Set(ByVal Value As Dictionary(Of String, Registrazione))
			_entries = Value
		End Set
		Get
			Return _entries
		End Get
	End Property

	Public Property totImportoD() As Single
		Set(ByVal Value As Single)
			_totImportoD = Value
		End Set
		Get
			Return _totImportoD
		End Get
	End Property

	Public Property totImportoA() As Single
		Set(ByVal Value As Single)
			_totImportoA = Value
		End Set
		Get
			Return _totImportoA
		End Get
	End Property

	Public Property counter() As Integer
		Set(ByVal Value As Integer)
			_counter = Value
		End Set
		Get
			Return _counter
		End Get
	End Property
End Class

Public Class B1CodeMissingException : Inherits ApplicationException
	Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub
End Class

Public Class ImportJournalEntryReadingFileException : Inherits ApplicationException
	Sub New(ByVal filename As String, ByVal message As String)
		MyBase.New( _
		 String.Format(ERR_IMPORT_PNOTA_FILE_READING_MSG, _
			filename,
			message))
	End Sub
End Class

Public Class JournalEntryRegistrationUnbalanceException : Inherits ApplicationException
	Sub New(ByVal row As Integer, ByVal numReg As String, ByVal diff As Single)
		MyBase.New( _
		 String.Format(ERR_JE_REGISTRATION_UNBALANCE_ERR_MSG, _
			row, _
			numReg, _
			diff))
	End Sub
End Class

Public Class DataValidationException : Inherits ApplicationException
	Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub
End Class
