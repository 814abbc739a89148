''' <summary>
''' A document to post in Business One. Its operazioni are keyed by CoGe account and kept in the
''' order they were added.
''' </summary>
Public Class Documento

	Public Enum TipiDocumento
		JournalEntry
	End Enum

	Public Enum TipiConto
		Account
		Customer
		Supplier
		Unknown
	End Enum

	Public Enum TipoRegistrazione
		Dare
		Avere
	End Enum

	Public Property tipoDoc As TipiDocumento
	Public Property company As SAPbobsCOM.Company
	Public Property numRegistrazione As String
	Public ReadOnly Property operazioni As New Dictionary(Of String, Operazione)
	Public Property row As Integer
	Public Property sezionaleSIV As String
	Public Property sezionaleB1 As String
	Public Property protocolloSIV As String
	Public Property protocolloB1 As String
	Public Property dataReg As Date
	Public Property dataScad As Date
	Public Property dataDoc As Date
	Public Property descrizione1 As String
	Public Property descrizione2 As String

	''' <summary>
	''' Posts the document as a journal entry in the series of sezionaleB1, one line per operazione:
	''' a customer or supplier by its partner code and reconciliation account, any other on its CoGe
	''' account; Dare as debit, Avere as credit. Returns the DI API code, 0 on success, when
	''' protocolloB1 becomes the key of the new entry.
	''' </summary>
	Public Function add() As Integer
		Dim je As SAPbobsCOM.JournalEntries = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oJournalEntries)

		je.ReferenceDate = dataReg
		je.DueDate = dataScad
		je.TaxDate = dataDoc
		je.Memo = descrizione1
		je.Reference2 = descrizione2
		je.Reference = protocolloSIV
		je.Series = CommonLib.B1Utils.getIdSeries(company, sezionaleB1)

		Dim firstLine As Boolean = True
		For Each opr As Operazione In operazioni.Values
			If Not firstLine Then je.Lines.Add()
			firstLine = False
			If opr.tipoConto = TipiConto.Customer Or opr.tipoConto = TipiConto.Supplier Then
				je.Lines.ShortName = opr.contoCoGe
				je.Lines.ControlAccount = opr.contoRiconcilazione
			Else
				je.Lines.AccountCode = opr.contoCoGe
			End If
			If opr.dareAvere = TipoRegistrazione.Dare Then
				je.Lines.Debit = opr.importo
			Else
				je.Lines.Credit = opr.importo
			End If
		Next

		Dim retCode As Integer = je.Add()
		If retCode = 0 Then protocolloB1 = company.GetNewObjectKey()
		Return retCode
	End Function

End Class
