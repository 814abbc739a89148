Imports B1LauncherJournalEntry

''' <summary>
''' Each test copies the built launcher into a fresh temporary folder, seeds the sample company with
''' an environment row, writes CSV files into data/work and runs the program as a separate mono
''' process. It then checks the event log text, the trace file, the rows in the company database,
''' and which of work, archive or failed holds each file.
''' </summary>
Public Class LauncherTests

    ''' <summary>
    ''' Every committed journal entry adds one OJDT header row, so a count of 0 proves that a failed
    ''' run left nothing behind. ExecuteScalar returns an Object, hence the CLng.
    ''' </summary>
    Private Shared Function posted(folder As String) As Long
        Return CLng(sql(Path.Combine(folder, "companies"), "SELECT COUNT(*) FROM OJDT"))
    End Function

    ''' <summary>
    ''' Only bare names are returned, so assertions need not know the temporary folder. Archived and
    ''' failed copies get a prefix, which is why tests match them with EndsWith.
    ''' </summary>
    Private Shared Function filesIn(folder As String, subFolder As String) As String()
        Return Directory.GetFiles(Path.Combine(folder, "data", subFolder)).Select(AddressOf Path.GetFileName).ToArray()
    End Function

    ''' <summary>
    ''' Each row names the one thing broken before the run, the InstanceID the event log must show
    ''' and the text it must carry. All five stop the launcher before any import, so nothing is
    ''' posted and PN001.csv stays in work.
    ''' </summary>
    <Theory>
    <InlineData("config", "6001", "Parameter 'config' missing in file 'B1LauncherJournalEntry.exe.config'.")>
    <InlineData("plugIns", "7001", "No plug-in declared in configuration repository 'Repository.xml'.")>
    <InlineData("assembly", "9999", "Error loading trace plugin 'Plug-Ins\Missing.dll' with configuration key 'trace'")>
    <InlineData("companyDB", "5004", "Parametro companyDB mancante nel file Repository.xml.")>
    <InlineData("dbServer", "5004", "Error -100 connecting to SBODEMOIT: Server folder 'nowhere' not found.")>
    Public Sub StartUpFailureIsReportedAndNothingIsImported(change As String, eventId As String, message As String)
        Dim folder As String = launcher()
        ' DEV is the environment the sample repository expects, so only the change under test can
        ' stop the run.
        company(Path.Combine(folder, "companies"), "DEV")
        ' A balanced pair, 10.00 debit on 1001 against 10.00 credit on 4001, so the file itself
        ' would import cleanly.
        importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;Cassa;;1001;10.00;D;1;P", "2026-12-01;R1;Cassa;;4001;10.00;A;1;P")
        Dim repo As String = Path.Combine(folder, "Repository.xml")
        Dim doc As New XmlDocument
        doc.Load(repo)
        ' Only the companyDB and dbServer cases use prm; in the other cases it can be Nothing
        ' without effect.
        Dim prm As XmlElement = CType(doc.SelectSingleNode("//param[@name='" & change & "']"), XmlElement)
        Select Case change
            Case "config"
                ' Replacing the .exe.config with an empty configuration removes the 'config'
                ' setting, which gives event 6001.
                File.WriteAllText(Path.Combine(folder, "B1LauncherJournalEntry.exe.config"), "<configuration />")
            Case "plugIns"
                ' Emptying plugIns leaves the repository with no plug-in, reported as 7001, the
                ' same code Manager gives in LogServiceTests.
                doc.SelectSingleNode("//plugIns").RemoveAll()
            Case "assembly"
                CType(doc.SelectSingleNode("//plugIn"), XmlElement).SetAttribute("assembly", "Missing.dll")
            Case "companyDB"
                ' Without the companyDB param, AppConfiguration's param lookup throws
                ' ConfigParameterMissingException, and the launcher shows that message as event
                ' 5004.
                prm.ParentNode.RemoveChild(prm)
            Case "dbServer"
                prm.SetAttribute("value", "nowhere")
        End Select
        ' The file is saved before the run because the launcher reads Repository.xml from its
        ' working folder at start.
        doc.Save(repo)

        Dim text As String = runLauncher(folder)

        ' The trailing line feed pins the whole id, so "5004" cannot match a longer number that
        ' only starts with it.
        Assert.Contains("InstanceID: " & eventId & vbLf, text)
        Assert.Contains(message, text)
        Assert.Equal(0L, posted(folder))
        Assert.Equal({"PN001.csv"}, filesIn(folder, "work"))
    End Sub

    <Fact>
    Public Sub StartLoadsTheTracePlugInAndStopsOnAnotherEnvironment()
        Dim folder As String = launcher()
        ' PRD differs from the 'develop' environment the repository requires. The run therefore
        ' stops after the trace plug-in is loaded but before any import.
        company(Path.Combine(folder, "companies"), "PRD")
        importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;Cassa;;1001;10.00;D;1;P", "2026-12-01;R1;Cassa;;4001;10.00;A;1;P")

        Dim text As String = runLauncher(folder)

        ' The plug-in notice goes to the event log, while the environment mismatch is written as a
        ' warning to the trace file.
        Assert.Contains("From now, follow journal entry import activity on 'log/B1LauncherJournalEntry.log'.", text)
        Assert.Contains("Required connection to company 'SBODEMOIT' for 'develop' environment.", text)
        Assert.Contains("<WARN> - /The kind of environment, 'Production', defined for the current Company is different", traceOf(folder))
        Assert.Equal(0L, posted(folder))
        Assert.Equal({"PN001.csv"}, filesIn(folder, "work"))
    End Sub

    <Fact>
    Public Sub SecondInstanceStops()
        Dim dir As String = newFolder()
        ' Main runs inside this process here, so the event log location is set on the test process
        ' itself.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & dir)

        ' Owning a mutex under the program's name makes Main see a running instance and close.
        Using held As New Threading.Mutex(True, "B1LauncherJournalEntry")
            ModuleB1.Main(New String() {})
        End Using

        Dim text As String = events(dir)
        Assert.Contains("InstanceID: 6130" & vbLf, text)
        Assert.Contains("'B1LauncherJournalEntry' already running. This instance will be closed.", text)
        ' Main must return after the 6130 event without also logging event 9002.
        Assert.DoesNotContain("InstanceID: 9002", text)
    End Sub

    <Fact>
    Public Sub JournalEntriesArePostedAndTheFileArchived()
        Dim folder As String = launcher()
        Dim companies As String = Path.Combine(folder, "companies")
        company(companies, "DEV")
        ' There are three registrations. R1 is a customer row (type C) balanced by two account
        ' rows. R2 is a supplier row (type F) against one account. R3 is a large transfer where
        ' 1000000.00 + 234567.89 = 1234567.89.
        importFile(folder, "PN001.csv", HEADER_JE,
                   "2026-12-01;R1;Vendita;Fattura 1;C0001;122.00;D;1;C",
                   "2026-12-01;R1;Vendita;Fattura 1;4001;100.00;A;1;P",
                   "2026-12-01;R1;Vendita;Fattura 1;2401;22.00;A;1;P",
                   "2026-12-02;R2;Acquisto;Fattura 9;F0001;61.00;A;2;F",
                   "2026-12-02;R2;Acquisto;Fattura 9;5001;61.00;D;2;P",
                   "2026-12-03;R3;Giroconto;;1001;1234567.89;D;1;P",
                   "2026-12-03;R3;Giroconto;;1002;1000000.00;A;1;P",
                   "2026-12-03;R3;Giroconto;;4001;234567.89;A;1;P")
        ' other.txt does not match PN*.csv, so the launcher never touches it and it is the only
        ' file left in work.
        importFile(folder, "other.txt", "not a journal entry file")

        runLauncher(folder)

        Assert.Equal(3L, posted(folder))
        ' The columns land as Memo = DESCRIZIONE1, Ref1 = NUMERO and Ref2 = DESCRIZIONE2, and
        ' SEZIONALE 1 is stored as Series 2.
        Assert.Equal("2026-12-01|Vendita|R1|Fattura 1|2", sql(companies, "SELECT RefDate || '|' || Memo || '|' || Ref1 || '|' || Ref2 || '|' || Series FROM OJDT WHERE TransId = 1"))
        ' C and F rows post to a control account (1301 for C0001, 2201 for F0001) and keep the
        ' partner code in ShortName, while P rows use the account for both. D fills Debit and A
        ' fills Credit; the casts drop the cents.
        Assert.Equal("1301 C0001 122 0|4001 4001 0 100|2401 2401 0 22",
                     sql(companies, "SELECT GROUP_CONCAT(Account || ' ' || ShortName || ' ' || CAST(Debit AS INTEGER) || ' ' || CAST(Credit AS INTEGER), '|') FROM JDT1 WHERE TransId = 1"))
        Assert.Equal("2201 F0001 0 61|5001 5001 61 0",
                     sql(companies, "SELECT GROUP_CONCAT(Account || ' ' || ShortName || ' ' || CAST(Debit AS INTEGER) || ' ' || CAST(Credit AS INTEGER), '|') FROM JDT1 WHERE TransId = 2"))
        ' printf keeps two decimals, so this proves the amount survives to the cent.
        Assert.Equal("1234567.89", sql(companies, "SELECT printf('%.2f', Debit) FROM JDT1 WHERE TransId = 3 AND Account = '1001'"))
        Assert.Equal({"other.txt"}, filesIn(folder, "work"))
        Assert.EndsWith("_PN001.csv", Assert.Single(filesIn(folder, "archive")))
        Dim trace As String = traceOf(folder)
        Assert.Contains("<INFO> - />>> Committed transaction/", trace)
        Assert.Contains("<INFO> - /Inserted '3' documents./", trace)
        Assert.Contains("<INFO> - /File archived in 'data/archive/", trace)

        ' A second run finds no PN*.csv, because the first run archived PN001.csv and other.txt
        ' does not match.
        runLauncher(folder)
        Assert.Contains("No file Journal Entry (PN*.csv) is present into work directory.", traceOf(folder))
    End Sub

    <Fact>
    Public Sub ImportGoesOnWhenTheEventLogCannotBeOpened()
        Dim folder As String = launcher()
        company(Path.Combine(folder, "companies"), "DEV")
        importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;V;;1001;10.00;D;1;P", "2026-12-01;R1;V;;4001;10.00;A;1;P")

        ' 'unknown' names no usable event log kind, yet the import must still post the entry and
        ' empty work.
        runLauncherWith("unknown", folder)

        Assert.Equal(1L, posted(folder))
        Assert.Empty(filesIn(folder, "work"))
    End Sub

    ''' <summary>
    ''' Each bad row sits as row 3, between two good lines, with the header as row 1; errors about a
    ''' whole registration point to its first row, row 2. In the balance case R1 has 10 + 1 = 11 of
    ''' debit against 10 of credit, giving '-1'. Series 7 has no B1 series, so the message shows an
    ''' empty one.
    ''' </summary>
    <Theory>
    <InlineData("2026-12-01;R1;V;;4001;10.00;X;1;P", "[Row 3] The value 'X' is not admitted for field 'D/A'.")>
    <InlineData("2026-12-01;R1;V;;4001;10.00;A;1;Z", "[Row 3] The value 'Z' is not admitted for field 'P/C/F'.")>
    <InlineData("2026-12-01;R1;V;;C9999;10.00;A;1;C", "[Row 3] Business Partner 'C9999' not found.")>
    <InlineData("2026-12-01;R1;V", "[Row 3] Data record 'JournalEntry' not compliant with structure.")>
    <InlineData("", "[Row 3] Empty record not admitted in the middle of the file.")>
    <InlineData("2026-12-01;R1;V;;5001;1.00;D;1;P", "[Row 2] Registration 'R1' does not balance for '-1'.")>
    <InlineData("2026-12-01;R1;V;;1001;5.00;A;1;P", "[Row 3] A double CoGe account '1001' is indicated for registration 'R1'.")>
    <InlineData("2026-12-01;R2;V;;5001;10.00;A;7;P", "[Row 3] For the registration 'R2' following error occurs for the B1 series '' corresponding to the SIV series '7'")>
    <InlineData("2026-12-01;R1;V;;8888;0.00;D;1;P", "[Row 2] The following error happened during the entering of the new '0' 'R1': [-10] 'Account '8888' not found.'")>
    Public Sub BadRecordPostsNothingAndFailsTheFile(badRow As String, reason As String)
        Dim folder As String = launcher()
        company(Path.Combine(folder, "companies"), "DEV")
        importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;V;;1001;10.00;D;1;P", badRow, "2026-12-01;R1;V;;4001;10.00;A;1;P")

        runLauncher(folder)

        ' The whole file runs in one transaction, so any bad row leaves zero entries posted and
        ' moves the file to failed.
        Assert.Contains("<CRIT> - /" & reason, traceOf(folder))
        Assert.Equal(0L, posted(folder))
        Assert.Empty(filesIn(folder, "work"))
        Assert.EndsWith("_PN001.csv", Assert.Single(filesIn(folder, "failed")))
    End Sub

    <Fact>
    Public Sub FailedFileStaysWhenTheFailedFolderIsDeactivated()
        Dim folder As String = launcher()
        ' This rewrites the copied Repository.xml with absolute folders and the failed folder
        ' switched off; AppConfiguration treats any value but "yes" as off.
        repository(folder, "importFailedPathActive=no")
        company(Path.Combine(folder, "companies"), "DEV")
        ' 10.00 of debit against 9.00 of credit does not balance, which forces a rollback.
        importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;V;;1001;10.00;D;1;P", "2026-12-01;R1;V;;4001;9.00;A;1;P")

        runLauncher(folder)

        Dim trace As String = traceOf(folder)
        Assert.Contains("<CRIT> - />>> Rollbacked transaction/", trace)
        Assert.Contains("<WARN> - /File failed not archived because deactivated./", trace)
        Assert.Equal({"PN001.csv"}, filesIn(folder, "work"))
        Assert.Empty(filesIn(folder, "failed"))
    End Sub

    <Fact>
    Public Sub BalanceStartPostsOneEntryPerTypeAndMonthOnTheCounterpartyAccount()
        Dim folder As String = launcher()
        Dim companies As String = Path.Combine(folder, "companies")
        company(companies, "DEV")
        Const HEADER As String = "ANNO;MESE;MESESIV;CCSIV;CONTOSIV;DESCSIV;CONTOSAP;DESCSAP;CG;TIPO;SALDO;DA"
        ' Rows are grouped by TIPO into one entry each on counterparty account 9999. For
        ' customers, 100 dare - 40 avere = 60 net debit, so 9999 gets 60 of credit. For the
        ' supplier, 70 avere gives 9999 70 of debit. For accounts, 50 + 20 = 70 dare gives 9999 70
        ' of credit. Over 5 rows the totals are dare 100 + 50 + 20 = 170 and avere 40 + 70 = 110.
        importFile(folder, "PN_SALDI.csv", HEADER,
                   "2026;11;11;01;C0001;Rossi;;Rossi SpA;X;C;100.00;dare",
                   "2026;11;11;01;C0002;Bianchi;;Bianchi Srl;X;C;40.00;avere",
                   "2026;11;11;02;F0001;Verdi;;Verdi Srl;X;F;70.00;Avere",
                   "2026;11;11;03;;;1001;Cassa;X;P;50.00;dare",
                   "2026;11;11;03;;;1002;Banca;X;P;20.00;dare")
        ' CONTOSAP is empty, so the row has no B1 account. The warning names the row by
        ' MESESIV/CCSIV/CONTOSIV, here "11/03/", and the file stays in work.
        importFile(folder, "PN_SALDI2.csv", HEADER, "2026;11;11;03;;;;Cassa;X;P;50.00;dare")

        ' "Saldi" is not an accepted argument, so the run stops with event 5004 naming it and
        ' posts nothing; "balance" starts the balance import.
        Dim text As String = runLauncher(folder, "Saldi")
        Assert.Contains("InstanceID: 5004" & vbLf, text)
        Assert.Contains("'Saldi'", text)
        Assert.Equal(0L, posted(folder))

        runLauncher(folder, "balance")

        ' Each entry takes series 3, numbers 1 to 3 in order, and the DESCSAP of its group's first
        ' row as memo.
        Assert.Equal("3 1 Rossi SpA|3 2 Verdi Srl|3 3 Cassa", sql(companies, "SELECT GROUP_CONCAT(Series || ' ' || Number || ' ' || Memo, '|') FROM OJDT"))
        Assert.Equal("1 0 60|2 70 0|3 0 70", sql(companies, "SELECT GROUP_CONCAT(TransId || ' ' || CAST(Debit AS INTEGER) || ' ' || CAST(Credit AS INTEGER), '|') FROM JDT1 WHERE Account = '9999'"))
        Assert.Equal("1301 C0001|1301 C0002|2201 F0001|1001 1001|1002 1002",
                     sql(companies, "SELECT GROUP_CONCAT(Account || ' ' || ShortName, '|') FROM JDT1 WHERE Account <> '9999'"))
        Dim trace As String = traceOf(folder)
        Assert.Contains("Successfully registered 'Customer' type balance operations with B1 protocol '1' for '2' entries for a total value balanced of '60' euro in 'Avere'.", trace)
        Assert.Contains("Successfully registered 'Supplier' type balance operations with B1 protocol '2' for '1' entries for a total value balanced of '70' euro in 'Dare'.", trace)
        Assert.Contains("Summary for registered document: '5' entries. Dare='170' euro / Avere='110' euro", trace)
        Assert.Contains("<WARN> - /[Row 2] For the SIV Account 11/03/ the corresponding B1 code is missing on importing record./", trace)
        Assert.Equal({"PN_SALDI2.csv"}, filesIn(folder, "work"))
        Assert.EndsWith("_PN_SALDI.csv", Assert.Single(filesIn(folder, "archive")))
    End Sub

    <Fact>
    Public Sub InProcessRunImportsJournalEntriesAndRollsBackAFailedBalance()
        Dim folder As String = launcher()
        company(Path.Combine(folder, "companies"), "DEV")
        Dim startFolder As String = Environment.CurrentDirectory
        ' Relative paths such as Repository.xml and data/work resolve against the current
        ' directory, which is process-wide, hence the restore in Finally.
        Environment.CurrentDirectory = folder
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(folder, "events"))
        Try
            ' The log manager must be up before the Application objects are built from the same
            ' repository.
            Assert.True(MAppPlugIns.initLogManager("Repository.xml"))
            Dim app As New CommonLib.Application(CommonLib.Application.InterfaceType.Contabilita, "Repository.xml")
            B1LauncherJournalEntry.Application._config = CType(app.factoryInstance(CommonLib.Application.Instance.AppConfiguration), CommonLib.AppConfiguration)
            Dim cmp As SAPbobsCOM.Company = CType(app.factoryInstance(CommonLib.Application.Instance.B1Connection), SAPbobsCOM.Company)
            Dim lnc As New LauncherPrimaNota(B1LauncherJournalEntry.Application._config, cmp)
            importFile(folder, "PN001.csv", HEADER_JE, "2026-12-01;R1;V;;1001;10.00;D;1;P", "2026-12-01;R1;V;;4001;10.00;A;1;P")
            Assert.True(lnc.run("data/work/PN001.csv"))
            Assert.Equal(1L, posted(folder))

            ' The header line is not checked here. The single row names account 8888, which the
            ' company lacks, so the balance import throws.
            importFile(folder, "PN_SALDI.csv", "header", "2026;11;11;03;;;8888;Ignoto;X;P;50.00;dare")
            Assert.Throws(Of CommonLib.B1ApplicationException)(Function() lnc.run("data/work/PN_SALDI.csv", CommonLib.com.garnolio.b1.IImport.DocToImport.Balance))
            ' After the throw, no transaction may remain open on the company.
            Assert.False(cmp.InTransaction)
        Finally
            Environment.CurrentDirectory = startFolder
        End Try
    End Sub

    <Fact>
    Public Sub SharedHelpers()
        ' The brothers {"Doc_3.txt"} hold no bare "Doc.txt", and with stopHole False the search
        ' goes on. The one numbered suffix is 3, so 3 + 1 gives Doc_4.txt.
        Assert.Equal("Doc_4.txt", MELNOFEN_CShared.getNextUniqueName({"Doc_3.txt"}, "Doc", "txt", "_", False))

        Dim drive As String = "", folder As String = "", name As String = "", ext As String = ""
        ' With '/' as separator, the last segment of the reversed name is "ni", which has no dot.
        ' The dot inside "data.v2" is therefore not taken as an extension, and the path keeps both
        ' slashes.
        MELNOFEN_CShared.splitFileName("/data.v2/in", drive, folder, name, ext)
        Assert.Equal({"", "/data.v2/", "in", ""}, {drive, folder, name, ext})
    End Sub

End Class
