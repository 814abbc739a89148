' Imports a semicolon-separated text file into the company database as journal entries, in one of
' two layouts: journal-entry rows grouped by registration number, or period balances grouped by
' account type and month. run reads the whole file, splits it into records and hands them to runJE
' or runSaldi. Each path parses the records into Registrazione objects holding Operazione lines,
' then posts them in key order through b1AddItem. The journal path wraps all postings in one
' transaction in b1ManageItems. The balance path opens its transaction in runSaldi and posts
' customers, suppliers and accounts in turn, first adding a counterparty line that nets each entry
' to zero. A failed posting in either path rolls the whole import back.
Imports CommonLib


Public Class LauncherPrimaNota
	Implements com.garnolio.b1.IImport
	
	''' <summary>
	''' Supplies the map from SIV series to journal series and the counterparty account used by the
	''' balance path.
	''' </summary>
	Private _config As AppConfiguration
	Private _cmp As SAPbobsCOM.Company
	Private _docType As Documento.TipiDocumento
	
	''' <summary>
	''' Series number used for every balance entry, both as the stored SIV series and as the key
	''' into the configured journal series map.
	''' </summary>
	Const SEZIONALE_SIV_PER_IMPORT_SALDI As Integer = 0
	''' <summary>
	''' Column positions in a journal-entry record after splitting on semicolons; the first record
	''' of the file is a header and is never parsed.
	''' </summary>
	Const ID1_DTREG As Integer = 0
	Const ID1_NMREG As Integer = 1
	Const ID1_DESC1 As Integer = 2
	Const ID1_DESC2 As Integer = 3
	Const ID1_CONTO As Integer = 4
	Const ID1_IMPOR As Integer = 5
	Const ID1_DARAV As Integer = 6
	Const ID1_SEZIO As Integer = 7
	Const ID1_TPCNT As Integer = 8
	
	''' <summary>
	''' Column positions in a balance record. Customer and supplier codes come from ID2_CTSIV,
	''' ledger codes from ID2_CTSAP, and the year and month columns form the grouping key.
	''' </summary>
	Const ID2_ANREG As Integer = 0
	Const ID2_MSREG As Integer = 1
	Const ID2_MSSIV As Integer = 2
	Const ID2_CCSIV As Integer = 3
	Const ID2_CTSIV As Integer = 4
	Const ID2_DNSIV As Integer = 5
	Const ID2_CTSAP As Integer = 6
	Const ID2_DNSAP As Integer = 7
	Const ID2_CGCNT As Integer = 8
	Const ID2_TPCNT As Integer = 9
	Const ID2_SALDO As Integer = 10
	Const ID2_DAAVE As Integer = 11
	
       ''' <summary>
       ''' Keeps the configuration and the company object; every transaction and business-partner
       ''' lookup goes through this company.
       ''' </summary>
       Sub New(config As AppConfiguration, b1Company As SAPbobsCOM.Company)
		Me._config = config
		Me._cmp = b1Company
       End Sub
	
	''' <summary>
	''' Single-argument form of the interface: treats the file as journal entries.
	''' </summary>
	Public Function run(filenameToImport As String) As Boolean Implements com.garnolio.b1.IImport.run
		
		Return run(filenameToImport, com.garnolio.b1.IImport.DocToImport.JournalEntry)
		
       End Function
	
       ''' <summary>
       ''' Reads the whole file before parsing. A read failure takes the shared library's last error
       ''' text and throws instead of returning False. A source other than JournalEntry or Balance
       ''' leaves the result False with nothing posted.
       ''' </summary>
       Public Function run(filenameToImport As String, source As com.garnolio.b1.IImport.DocToImport) As Boolean Implements com.garnolio.b1.IImport.run
           Dim retval As Boolean = False
           Dim recs() As String
           Dim recsTxt As String = ""
		
		'Legge tutto il file in memoria
           If (Not MELNOFEN_MShared.asciiFile2Str(filenameToImport, recsTxt)) Then
               Dim eReadError As Long = 0
               Dim strReadError As String = ""
               Dim strReadError2 As String = ""
               MELNOFEN_MShared.GetLastAppError(eReadError, strReadError, strReadError2)
               Throw New ImportJournalEntryReadingFileException(filenameToImport, strReadError)
           End If
		
		' Records are cut at line ends. Both parsers strip any leftover line feed from each record
		' before splitting fields, and they skip the first record as a header.
		recs = recsTxt.Split(vbCrLf)
           Select Case source
               Case com.garnolio.b1.IImport.DocToImport.JournalEntry
                   retval = runJE(recs)
               Case com.garnolio.b1.IImport.DocToImport.Balance
                   retval = runSaldi(recs)
           End Select
		
           Return retval
       End Function
	
	''' <summary>
	''' Returns False without touching the company when parsing returns Nothing, which happens when
	''' a row has an empty account code. The three groups are posted in a fixed order, customers,
	''' suppliers, then accounts, inside one transaction, so a failure in any group undoes the
	''' earlier ones.
	''' </summary>
	Public Function runSaldi(ByVal recs As String()) As Boolean
			
		Dim gruppiRegistrazioni As Dictionary(Of String, Registrazioni) = parseItemsToSaldi(recs)

		If gruppiRegistrazioni Is Nothing Then
			Return False
		End If
		
		'Aggiunta dei clienti
		Me._cmp.StartTransaction()
		Try
		If Me.addCounterparty(gruppiRegistrazioni("C"), Documento.TipiConto.Customer) = False Then
			Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
			Return False
		End If
		' The summary logs the net of the file rows on the side opposite the larger total, which
		' is the side of the counterparty line. For example, rows of Dare 100 and Avere 30 log 70
		' on Avere.
		For Each k As Registrazione In gruppiRegistrazioni("C").entries.Values
			Dim importoD As Single = 0F
			Dim importoA As Single = 0F
			' Only the file rows count: the counterparty line that addCounterparty appends,
			' when the rows don't already net to zero, comes last and has no row.
			Dim nRighe As Integer = k.operazioni.Values.Where(Function(o) o.row <> 0).Count
			For i As Integer = 0 To nRighe - 1
		 		If k.operazioni.Values(i).dareAvere = Documento.TipoRegistrazione.Dare Then
					importoD += k.operazioni.Values(i).importo
				Else
					importoA += k.operazioni.Values(i).importo
				End If
			Next
			writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_SUMMARY_BALANCE_REGISTRATION_MSG, Documento.TipiConto.Customer, k.protocolloB1, nRighe, Math.Abs(importoD - importoA), IIf(importoD > importoA, Documento.TipoRegistrazione.Avere, Documento.TipoRegistrazione.Dare)))
		Next k
			
		'Aggiunta dei fornitori
		If Me.addCounterparty(gruppiRegistrazioni("F"), Documento.TipiConto.Supplier) = False Then
			Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
			Return False
		End If
		For Each k As Registrazione In gruppiRegistrazioni("F").entries.Values
			Dim importoD As Single = 0F
			Dim importoA As Single = 0F
			Dim nRighe As Integer = k.operazioni.Values.Where(Function(o) o.row <> 0).Count
			For i As Integer = 0 To nRighe - 1
		 		If k.operazioni.Values(i).dareAvere = Documento.TipoRegistrazione.Dare Then
					importoD += k.operazioni.Values(i).importo
				Else
					importoA += k.operazioni.Values(i).importo
				End If
			Next
			writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_SUMMARY_BALANCE_REGISTRATION_MSG, Documento.TipiConto.Supplier, k.protocolloB1, nRighe, Math.Abs(importoD - importoA), IIf(importoD > importoA, Documento.TipoRegistrazione.Avere, Documento.TipoRegistrazione.Dare)))
		Next k
					
		'Aggiunta dei partitari
		If Me.addCounterparty(gruppiRegistrazioni("P"), Documento.TipiConto.Account) = False Then
			Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
			Return False
		End If
		For Each k As Registrazione In gruppiRegistrazioni("P").entries.Values
			Dim importoD As Single = 0F
			Dim importoA As Single = 0F
			Dim nRighe As Integer = k.operazioni.Values.Where(Function(o) o.row <> 0).Count
			For i As Integer = 0 To nRighe - 1
		 		If k.operazioni.Values(i).dareAvere = Documento.TipoRegistrazione.Dare Then
					importoD += k.operazioni.Values(i).importo
				Else
					importoA += k.operazioni.Values(i).importo
				End If
			Next
			writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_SUMMARY_BALANCE_REGISTRATION_MSG, Documento.TipiConto.Account, k.protocolloB1, nRighe, Math.Abs(importoD - importoA), IIf(importoD > importoA, Documento.TipoRegistrazione.Avere, Documento.TipoRegistrazione.Dare)))
		Next k
		
		' Commits only after all three groups have posted.
		Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
		Catch Ex As Exception
			' A posting that throws ends the transaction too, before the error goes on to the caller.
			If Me._cmp.InTransaction Then Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
			Throw
		End Try
		
		'Analisi delle registrazioni appena lavorate
		Dim counter As Integer = 0
		Dim sumImportoD As Single = 0F
		Dim sumImportoA As Single = 0F
		
		For Each k As Registrazioni In gruppiRegistrazioni.Values
			counter += k.counter
			sumImportoD += k.totImportoD
			sumImportoA += k.totImportoA
		Next
		writeTrace(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_FINAL_BALANCE_REGISTRATION_MSG, counter, sumImportoD, sumImportoA))
		
		Return True
		
	End Function
	
	''' <summary>
	''' For each registration, sums Dare and Avere over its lines. When they differ, it appends one
	''' line on the configured counterparty account for the difference, on the side opposite the
	''' larger total, so the entry nets to zero before b1ManageItemsSaldi checks the balance and
	''' posts it. For example, Dare 250 and Avere 100 give a 150 Avere line. An empty group only
	''' logs and returns True. It opens no transaction and relies on the caller's.
	''' </summary>
	Public Function addCounterparty(regs As Registrazioni, tipoConto As Documento.TipiConto) As Boolean
		Dim retval As Boolean = True
	
		If regs.entries.Keys.Count > 0 Then
			For Each k As Registrazione In regs.entries.Values
				Dim add_importoD As Decimal = 0D
				Dim add_importoA As Decimal = 0D
				For Each e As Operazione In k.operazioni.Values
					If e.dareAvere = Documento.TipoRegistrazione.Dare Then
						add_importoD += e.importo
					Else
						add_importoA += e.importo
					End If
				Next
				
				If add_importoD - add_importoA <> 0F Then
					Dim op As New Operazione With {
						.contoCoGe = Me._config.generalLedgerCounterparty,
						.importo = Math.Abs(add_importoD - add_importoA),
						.dareAvere = IIf(add_importoD > add_importoA, Documento.TipoRegistrazione.Avere, Documento.TipoRegistrazione.Dare)
					}
					' The added line keeps row 0, since only file rows get a row number.
					k.addOperazione(op)
				End If
			Next
			
			retval = b1ManageItemsSaldi(regs.entries)
			If Not retval Then
				Return retval
			End If
		Else
			writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_NO_REGISTRATION_FOUND_MSG, tipoConto))
		End If

		Return retval
		
	End Function
	
	''' <summary>
	''' Parses every record before posting any, so a format error stops the import with nothing sent
	''' to the company.
	''' </summary>
	Private Function runJE(ByVal recs As String()) As Boolean
			
		'Analisi del file e creazione della collections di registrazioni
		Dim itemsToPNota As Dictionary(Of String, Registrazione) = parseItemsToPNota(recs)

		Return b1ManageItems(itemsToPNota)

	End Function
	
	''' <summary>
	''' Posts registrations in sorted key order (date, then starting row) inside one transaction. An
	''' entry whose balance is not exactly zero aborts the loop. The catch then rolls back every
	''' earlier posting and rethrows the error as B1ApplicationException, carrying only its message.
	''' With no items the empty transaction is committed and False is returned; otherwise the result
	''' is True, because b1AddItem either returns True or throws.
	''' </summary>
	Private Function b1ManageItems(items As Dictionary(Of String, Registrazione)) As Boolean
		Dim retval As Boolean = False
		Dim indexItems As List(Of String)
			
		indexItems = items.Keys.ToList
		indexItems.Sort()
		
		'Aggiunge registrazioni a B1
		Me._cmp.StartTransaction()
		writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_TRANSACTION_STARTED_MSG))
		Try
			Dim counter As Integer = 0
			For Each key As String In indexItems
				Dim docToAdd As Registrazione = items(key)
				If docToAdd.balance <> 0F Then
					Throw New JournalEntryRegistrationUnbalanceException(docToAdd.row, docToAdd.numRegistrazione, docToAdd.balance)
				End If
				retval = b1AddItem(docToAdd)
				counter += 1
			Next key
			If Me._cmp.InTransaction Then
				Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
				writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_TRANSACTION_COMMITTED_MSG))
			End If
			writeTrace(Abstract.LogManager.ILogTrace.TraceLevels.info, String.Format(MSG_IMPORT_ITEM_SUCCESSFULLY_COUNTER_MSG, counter))

		Catch Ex As Exception
			If Me._cmp.InTransaction Then
				Me._cmp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
				writeTraceActivity(Abstract.LogManager.ILogTrace.TraceLevels.critical, String.Format(MSG_IMPORT_TRANSACTION_ROLLBACKED_MSG))
			End If
			Throw New B1ApplicationException(Ex.Message)
			
		End Try

		Return retval

       End Function

	''' <summary>
	''' Balance-path counterpart of b1ManageItems, with the same sorted posting and unbalance check.
	''' It opens no transaction and leaves the rollback to runSaldi, whose catch receives the
	''' wrapped exception. It returns False only for an empty dictionary, which addCounterparty
	''' never passes.
	''' </summary>
	Private Function b1ManageItemsSaldi(items As Dictionary(Of String, Registrazione)) As Boolean
		Dim retval As Boolean = False
		Dim indexItems As List(Of String)

		indexItems = items.Keys.ToList
		indexItems.Sort()

		Try
			Dim counter As Integer = 0
			For Each key As String In indexItems
				Dim docToAdd As Registrazione = items(key)
				' The balance is rounded to two decimals before the zero test. The
				' journal-entry path compares the raw value.
				If round2dec(docToAdd.balance) <> 0F Then
					Throw New JournalEntryRegistrationUnbalanceException(docToAdd.row, docToAdd.numRegistrazione, docToAdd.balance)
				End If
				retval = b1AddItem(docToAdd)
				counter += 1
			Next key

		Catch Ex As Exception
			Throw New B1ApplicationException(Ex.Message)
		End Try

		Return retval

	End Function

	''' <summary>
	''' Formats with at most two decimals and parses the text back, so a residue below 0.005
	''' disappears. For example, 0.004 formats as empty and returns 0, while 0.006 formats to a
	''' value of 0.01 and stays nonzero.
	''' </summary>
	Private Function round2dec(sng As Single) As Single
		'Round 2 decimal
		Dim s$ = sng.ToString("#.##")

		'Zero is formatted as an empty string
		If s$ = "" Then s$ = "0.0"
		round2dec = Convert.ToSingle(s$)
	End Function

	''' <summary>
	''' A nonzero result from the registration's add counts as failure. The message then carries the
	''' file row and the company's last error code and description.
	''' </summary>
	Private Function b1AddItem(itm As Registrazione) As Boolean

		If itm.add <> 0 Then
			'Throws error
			Throw New B1UpdateItemException("[Row " & itm.row & "] The following error happened during the entering of the new '" & itm.tipoDoc & "' '" & itm.numRegistrazione & "': [" & Me._cmp.GetLastErrorCode & "] '" & Me._cmp.GetLastErrorDescription & "'")
		End If
		Return True

	End Function
	
	''' <summary>
	''' Extracts items from file and elaborates standardized records into recordset.
	''' </summary>
	''' <param name="recs">Pass array containing record from file.</param>
	''' <returns>Returns dictionary containing all valid journal entry to be inserted.</returns>
	Private Function parseItemsToPNota(ByVal recs As String()) As Dictionary(Of String, Registrazione)
		Dim regsDoc As Registrazione = Nothing
		Dim items As New Dictionary(Of String, Registrazione)
		' Only the first record sees this flag as false, so the header is skipped.
		Dim isHeaderDoc As Boolean = False
		' 1-based position of the current record in the file. It is used in every error message
		' and as each line's row.
		Dim indexAct As Integer = 1
		Dim codeDoc As String = ""
		Dim regsRow As Operazione = Nothing
		For Each itm As String In recs
			If isHeaderDoc Then
				If itm.Trim.Length = 0 Then
					' A blank record is allowed only as the very last one, such as the empty piece
					' after a final line end.
					If indexAct = recs.Length Then
						Exit For
					End If
					Throw New B1UpdateItemException("[Row " & indexAct & "] Empty record not admitted in the middle of the file.")
				End If
				Dim fields As String() = itm.Replace(vbLf, "").Split(";")
				Try
					regsRow = New Operazione
					With regsRow
						' codeDoc is the registration number; consecutive rows that share it
						' become one registration.
						codeDoc = fields(ID1_NMREG)
						.row = indexAct
						.contoCoGe = fields(ID1_CONTO)
						.importo = Convert.ToDecimal(fields(ID1_IMPOR))
						Select Case fields(ID1_DARAV)
							Case "D"
								.dareAvere = Documento.TipoRegistrazione.Dare
							Case "A"
								.dareAvere = Documento.TipoRegistrazione.Avere
							Case Else
								Throw New DataValidationException("[Row " & regsRow.row & "] The value '" & fields(ID1_DARAV) & "' is not admitted for field '" & "D/A" & "'.")
						End Select
						Select Case fields(ID1_TPCNT)
							Case "P"
								.tipoConto = Documento.TipiConto.Account
							Case "C"
								.tipoConto = Documento.TipiConto.Customer
							Case "F"
								.tipoConto = Documento.TipiConto.Supplier
							Case Else
								Throw New DataValidationException("[Row " & regsRow.row & "] The value '" & fields(ID1_TPCNT) & "' is not admitted for field '" & "P/C/F" & "'.")
						End Select
						
						' Customer and supplier rows need the partner's reconciliation account; an
						' unknown partner code stops the import.
						If regsRow.tipoConto = Documento.TipiConto.Customer Or regsRow.tipoConto = Documento.TipiConto.Supplier Then
							.contoRiconcilazione = getCtoRiconciliazione(.contoCoGe)
							If .contoRiconcilazione.Equals("") Then
								Throw New DataValidationException("[Row " & indexAct & "] Business Partner '" & .contoCoGe & "' not found.")
							End If
						End If
					End With
				Catch Ex As System.IndexOutOfRangeException
					' A record with too few fields surfaces here as a structure error.
					Throw New B1UpdateItemException("[Row " & indexAct & "] Data record '" & Me._docType.ToString & "' not compliant with structure.")
				End Try
				
				Try
					Dim addDocument As Boolean = False
					' Grouping works by runs. A registration closes when the number changes, so
					' the same number appearing again later opens a separate registration with its
					' own key.
					If regsDoc Is Nothing Then
						addDocument = True
						regsDoc = New Registrazione(Me._cmp, codeDoc)
					Else
						If Not codeDoc = regsDoc.numRegistrazione Then
							addDocument = True
							' The key is the registration date plus the row where the entry starts,
							' zero padded, so sorting the keys as text keeps date and file order.
							Dim key As String = regsDoc.dataReg.Year & regsDoc.dataReg.Month.ToString("00") & regsDoc.dataReg.Day.ToString("00") & "_" & regsDoc.row.ToString("D10")
							items.Add(key, regsDoc)
							
							regsDoc = New Registrazione(Me._cmp, codeDoc)
						End If
					End If
					
					' Header data comes only from the first row of each registration; later rows
					' add just their line. All three dates are set to the registration date.
					If addDocument Then
						regsDoc.row = indexAct
						regsDoc.sezionaleSIV = fields(ID1_SEZIO)
						' An SIV series missing from the configured map throws
						' KeyNotFoundException, which is reported below as a configuration error.
						regsDoc.sezionaleB1 = Me._config.seriePrimaNota(Convert.ToInt32(regsDoc.sezionaleSIV))
						regsDoc.protocolloSIV = fields(ID1_NMREG)
						regsDoc.dataReg = CDate(fields(ID1_DTREG))
						regsDoc.dataScad = CDate(fields(ID1_DTREG))
						regsDoc.dataDoc = CDate(fields(ID1_DTREG))
						
						regsDoc.descrizione1 = fields(ID1_DESC1)
						regsDoc.descrizione2 = fields(ID1_DESC2)
					End If
						
					regsDoc.addOperazione(regsRow)
				Catch Ex As System.ArgumentException
					Throw New B1UpdateItemException("[Row " & indexAct & "] A '" & Me._docType.ToString & "' with code '" & codeDoc & "' is already present in importing file.")
				Catch Ex As System.Collections.Generic.KeyNotFoundException
					Throw New B1ApplicationException("[Row " & regsRow.row & "] For the registration '" & regsDoc.numRegistrazione & "' following error occurs for the B1 series '" & regsDoc.sezionaleB1 & "' corresponding to the SIV series '" & regsDoc.sezionaleSIV & "': '" & Ex.Message & "'. Please, verify configuration repository for section <CoGe>.")
				End Try
				regsRow = Nothing
			Else
				isHeaderDoc = True
			End If
			indexAct += 1
		Next
		
		' The last open registration is stored here because no later number change closes it. A
		' file with only a header yields an empty dictionary.
		If Not regsDoc Is Nothing Then
			Dim key As String = regsDoc.dataReg.Year & regsDoc.dataReg.Month.ToString("00") & regsDoc.dataReg.Day.ToString("00") & "_" & regsDoc.row.ToString("D10")
			items.Add(key, regsDoc)
		End If
		
		Return items
		
	End Function
	
	''' <summary>
	''' Groups balance rows into one registration per account type and period, held in three
	''' Registrazioni collections. Each collection's row count and Dare/Avere totals are tallied as
	''' rows are read. All three collections are returned under keys P, C and F, even when empty,
	''' because runSaldi indexes them directly. The method returns Nothing as soon as a row has an
	''' empty account code, dropping everything parsed so far.
	''' </summary>
	Private Function parseItemsToSaldi(ByVal recs() As String) As Dictionary(Of String, Registrazioni)
		Dim regsDoc As Registrazione = Nothing
		Dim regsAccounts As New Registrazioni
		Dim regsCustomer As New Registrazioni
		Dim regsSuppliers As New Registrazioni
		
		Dim isHeaderDoc As Boolean = False
		Dim indexAct As Integer = 1
		Dim codeDoc As String = ""
		Dim regsRow As Operazione = Nothing
	
		For Each itm As String In recs
			If isHeaderDoc Then
				If itm.Trim.Length = 0 Then
					If indexAct = recs.Length Then
						Exit For
					End If
					Throw New B1UpdateItemException("[Row " & indexAct & "] Empty record not admitted in the middle of the file.")
				End If
				Dim fields As String() = itm.Replace(vbLf, "").Split(";")
				Try
					regsRow = New Operazione
					codeDoc = "X" 'Imposto questa property solo per inserire un quaslosia dato (nn c'è il protocollo)
					regsRow.row = indexAct
					' The type column is trimmed here and must then be exactly C, F or P.
					regsRow.tipoConto = retTipoContoFromField(fields(ID2_TPCNT).Trim)
					If regsRow.tipoConto = Documento.TipiConto.Unknown Then
						Throw New DataValidationException("[Row " & regsRow.row & "] The value '" & fields(ID2_TPCNT) & "' is not admitted for field '" & "number " & System.Convert.ToString(ID2_SALDO) & "'.")
					End If
					If regsRow.tipoConto = Documento.TipiConto.Customer Or regsRow.tipoConto = Documento.TipiConto.Supplier Then
						regsRow.contoCoGe = fields(ID2_CTSIV).Trim
					Else
						regsRow.contoCoGe = fields(ID2_CTSAP).Trim
					End If
					regsRow.importo = Convert.ToDecimal(fields(ID2_SALDO).Trim)
					' The side is matched case-insensitively after trimming, so " DARE " counts as
					' Dare.
					Select Case fields(ID2_DAAVE).ToLower.Trim
						Case "dare"
							regsRow.dareAvere = Documento.TipoRegistrazione.Dare
						Case "avere"
							regsRow.dareAvere = Documento.TipoRegistrazione.Avere
						Case Else
							Throw New DataValidationException("[Row " & regsRow.row & "] The value '" & fields(ID2_DAAVE) & "' is not admitted for field '" & "number " & System.Convert.ToString(ID2_DAAVE + 1) & "'.")
					End Select
					
					' These per-type totals feed only the final log line in runSaldi.
					Select Case regsRow.tipoConto
						Case Documento.TipiConto.Account
							If regsRow.dareAvere = Documento.TipoRegistrazione.Dare Then
								regsAccounts.totImportoD += regsRow.importo
							Else
								regsAccounts.totImportoA += regsRow.importo
							End If
							regsAccounts.counter += 1
						Case Documento.TipiConto.Customer
							If regsRow.dareAvere = Documento.TipoRegistrazione.Dare Then
								regsCustomer.totImportoD += regsRow.importo
							Else
								regsCustomer.totImportoA += regsRow.importo
							End If
							regsCustomer.counter += 1
						Case Documento.TipiConto.Supplier
							If regsRow.dareAvere = Documento.TipoRegistrazione.Dare Then
								regsSuppliers.totImportoD += regsRow.importo
							Else
								regsSuppliers.totImportoA += regsRow.importo
							End If
							regsSuppliers.counter += 1
					End Select
					
					If regsRow.tipoConto = Documento.TipiConto.Customer Or regsRow.tipoConto = Documento.TipiConto.Supplier Then
						regsRow.contoRiconcilazione = getCtoRiconciliazione(regsRow.contoCoGe)
						If regsRow.contoRiconcilazione.Equals("") Then
							Throw New DataValidationException("[Row " & indexAct & "] Business Partner '" & regsRow.contoCoGe & "' not found.")
						End If
					Else
						' Ledger rows use their own account as the reconciliation account.
						regsRow.contoRiconcilazione = regsRow.contoCoGe
					End If
					
				Catch Ex As System.IndexOutOfRangeException
					Throw New B1UpdateItemException("[Row " & indexAct & "] Data record '" & Me._docType.ToString & "' not compliant with structure.")
				End Try
				
				Try
					'Alla chiave viene aggiunto il protocollo di fine mese (anno e mese)
					Dim keyDoc As String = fields(ID2_TPCNT) & fields(ID2_ANREG) & fields(ID2_MSREG).PadLeft(2, "0"c)
					' Rows of one type in the same year and month share one registration, built
					' from the first such row. The type column goes into the key untrimmed, so it
					' must match exactly across rows. For example, a month value of 3 is padded to
					' 03 after the year.
					Select Case regsRow.tipoConto
						Case Documento.TipiConto.Account
							If regsAccounts.entries.ContainsKey(keyDoc) Then
								regsDoc = regsAccounts.entries(keyDoc)
							Else
								regsDoc = factoryRegistrazione(indexAct, codeDoc, fields)
								regsAccounts.entries.Add(keyDoc, regsDoc)
							End If
						Case Documento.TipiConto.Customer
							If regsCustomer.entries.ContainsKey(keyDoc) Then
								regsDoc = regsCustomer.entries(keyDoc)
							Else
								regsDoc = factoryRegistrazione(indexAct, codeDoc, fields)
								regsCustomer.entries.Add(keyDoc, regsDoc)
							End If
						Case Documento.TipiConto.Supplier
							If regsSuppliers.entries.ContainsKey(keyDoc) Then
								regsDoc = regsSuppliers.entries(keyDoc)
							Else
								regsDoc = factoryRegistrazione(indexAct, codeDoc, fields)
								regsSuppliers.entries.Add(keyDoc, regsDoc)
							End If
					End Select
					
					' An empty account code abandons the whole parse with a warning, so runSaldi
					' returns False before any transaction opens.
					If regsRow.contoCoGe = "" Then
						'Gestione errore poichè il B1 code non ancora importato da FXB
						writeTrace(Abstract.LogManager.ILogTrace.TraceLevels.warning, String.Format(ERR_IMPORT_B1_CODE_MISSING_MSG, indexAct, regsRow.tipoConto, fields(ID2_MSSIV) & "/" & fields(ID2_CCSIV) & "/" & fields(ID2_CTSIV)))
						Return Nothing
					End If
					regsDoc.addOperazione(regsRow)
				Catch Ex As System.ArgumentException
					Throw New B1UpdateItemException("[Row " & indexAct & "] A '" & Me._docType.ToString & "' with code '" & codeDoc & "' is already present in importing file.")
				Catch Ex As System.Collections.Generic.KeyNotFoundException
					' regsDoc may be Nothing, or still hold the previous group's entry, when the
					' series lookup fails while creating a new group; hence the null-conditional
					' access.
					Throw New B1ApplicationException("[Row " & regsRow.row & "] For the registration '" & codeDoc & "' following error occurs for the B1 series '" & regsDoc?.sezionaleB1 & "' corresponding to the SIV series '" & SEZIONALE_SIV_PER_IMPORT_SALDI & "': '" & Ex.Message & "'. Please, verify configuration repository for section <CoGe>.")
				End Try
				regsRow = Nothing
			Else
				isHeaderDoc = True
			End If
			indexAct += 1
		Next itm
		
		Dim retReg As New Dictionary(Of String, Registrazioni)
		retReg.Add("P", regsAccounts)
		retReg.Add("C", regsCustomer)
		retReg.Add("F", regsSuppliers)
		
		Return retReg
	End Function
	
	
	''' <summary>
	''' Function used for generates the document due to a SIV record about balance
	''' </summary>
	''' <returns>Returns a registration due to a formal SIV record</returns>
	''' <remarks>This class has been introduced due to SIV not allows the export of formal metadata... datas are inserted by this function contextually </remarks>
	Private Function factoryRegistrazione(ByVal row As Integer, ByVal numReg As String, ByVal fields() As String) As Registrazione
		Dim retReg As New Registrazione(Me._cmp, numReg) With {.row = row, .sezionaleSIV = SEZIONALE_SIV_PER_IMPORT_SALDI, .sezionaleB1 = Me._config.seriePrimaNota(SEZIONALE_SIV_PER_IMPORT_SALDI)}
		Dim curDate As DateTime = DateTime.Now()
		retReg.dataReg = curDate
		retReg.dataScad = curDate
		retReg.dataDoc = curDate
		retReg.descrizione1 = fields(ID2_DNSAP)
		Return retReg
	End Function
	
	''' <summary>
	''' Matching is case-sensitive: anything else, including lowercase codes, maps to Unknown, which
	''' the caller rejects.
	''' </summary>
	Private Function retTipoContoFromField(fldTypeAccount As String) As Documento.TipiConto
		Select Case fldTypeAccount
			Case "C"
				Return Documento.TipiConto.Customer
			Case "F"
				Return Documento.TipiConto.Supplier
			Case "P"
				Return Documento.TipiConto.Account
			Case Else
				Return Documento.TipiConto.Unknown
		End Select
	End Function
	
	''' <summary>
	''' Returns the partner's DebitorAccount, or an empty string when the code is not found; callers
	''' treat an empty result as an unknown partner. The COM object is released on every call, so
	''' repeated lookups do not keep DI objects alive until garbage collection.
	''' </summary>
	Private Function getCtoRiconciliazione(bpCode As String) As String
		Dim retVal As String
		Dim bp As SAPbobsCOM.BusinessPartners = (Me._cmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners))
		If Not bp.GetByKey(bpCode) Then
			retVal = ""
		Else
			retVal = bp.DebitorAccount
		End If
		If System.Runtime.InteropServices.Marshal.IsComObject(bp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(bp)
		Return retVal
       End Function
		
End Class

''' <summary>
''' Holds one journal line: account, amount, side, account type and reconciliation account.
''' </summary>
Public Class Operazione

	''' <summary>
	''' 1-based file row. Lines created in code keep 0, which runSaldi uses to tell file rows from
	''' the counterparty line.
	''' </summary>
	Private _row As Integer
	Private _coge As String
	Private _imp As Decimal
	Private _da As Documento.TipoRegistrazione
	''' <summary>
	''' Starts empty, so a line whose reconciliation account is never set (ledger rows in the
	''' journal path, counterparty lines) holds an empty string.
	''' </summary>
	Private _riconc As String = ""
	Private _tpCnt As Documento.TipiConto
	
	Public Property row As Integer
		Get
			Return Me._row
		End Get
		Set(value As Integer)
			Me._row = value
		End Set
	End Property
	
	Public Property contoCoGe As String
		Get
			Return Me._coge
		End Get
		Set(value As String)
			Me._coge = value
		End Set
	End Property

	
	Public Property importo As Decimal
		Get
			Return Me._imp
		End Get
		Set(value As Decimal)
			Me._imp = value
		End Set
	End Property
	
	Public Property dareAvere As Documento.TipoRegistrazione
		Get
			Return Me._da
		End Get
		Set(value As Documento.TipoRegistrazione)
			Me._da = value
		End Set
	End Property
	
	Public Property contoRiconcilazione As String
		Get
			Return Me._riconc
		End Get
		Set(value As String)
			Me._riconc = value
		End Set
	End Property
	
	Public Property tipoConto As Documento.TipiConto
		Get
			Return Me._tpCnt
		End Get
		Set(value As Documento.TipiConto)
			Me._tpCnt = value
		End Set
	End Property

End Class
	
