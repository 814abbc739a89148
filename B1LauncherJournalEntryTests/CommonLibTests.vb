Imports CommonLib
Imports Instance = CommonLib.Application.Instance
Imports InterfaceType = CommonLib.Application.InterfaceType

''' <summary>
''' Each test builds an Application for the Contabilita interface over a repository file in a new
''' folder. It then checks configuration parsing, the company connection, archive and failed moves,
''' the environment check, company lookups, event logging and shared string and file helpers.
''' </summary>
Public Class CommonLibTests

    ''' <summary>
    ''' A new Application is built on each call, so every read goes through the factory again. CType
    ''' throws if the factory returns an object that is not an AppConfiguration.
    ''' </summary>
    Private Shared Function configOf(repo As String) As AppConfiguration
        Return CType(New CommonLib.Application(InterfaceType.Contabilita, repo).factoryInstance(Instance.AppConfiguration), AppConfiguration)
    End Function

    <Fact>
    Public Sub AppConfigurationReadsTheRepository()
        Dim folder As String = newFolder()
        ' The extra "importFailedPathActive=no" argument shows up as a False flag, while the other
        ' parameters keep their default values.
        Dim cfg As AppConfiguration = configOf(repository(folder, "importFailedPathActive=no"))

        ' Both import paths end with a slash, and the work path is relative, which suits the plain
        ' concatenation the launcher uses to build the import folder.
        Assert.Equal(folder & "/data/", cfg.importAbsolutePath)
        Assert.Equal("work/", cfg.importWorkPath)
        Assert.False(cfg.importFailedPathActive)
        Assert.True(cfg.dbTrust)
        Assert.Equal(SAPbobsCOM.BoSuppLangs.ln_Italian, cfg.cmpLang)
        Assert.Equal(CommonLib.Application.CompanyEnvironment.develop, cfg.cmpEnvironment)
        Assert.Equal("PN*.csv", cfg.maskFileCoGe)
        Assert.Equal("9999", cfg.generalLedgerCounterparty)
        ' seriePrimaNota is keyed by integer. An absent key such as 7 raises KeyNotFoundException
        ' rather than returning Nothing.
        Assert.Equal("SALDI", cfg.seriePrimaNota(0))
        Assert.Equal("PN_SIV1", cfg.seriePrimaNota(1))
        Assert.Throws(Of KeyNotFoundException)(Function() cfg.seriePrimaNota(7))
    End Sub

    <Fact>
    Public Sub AppConfigurationErrors()
        Dim folder As String = newFolder()
        Assert.Throws(Of ConfigFileOpeningException)(Function() configOf(Path.Combine(folder, "missing.xml")))

        Dim repo As String = repository(folder)
        Dim doc As New XmlDocument
        doc.Load(repo)
        ' One required param node is removed and the file is saved back. The
        ' ConfigParameterMissingException that follows names the missing parameter in its message.
        doc.SelectSingleNode("//param[@name='generalLedgerCounterparty']").ParentNode.RemoveChild(doc.SelectSingleNode("//param[@name='generalLedgerCounterparty']"))
        doc.Save(repo)
        Assert.Contains("generalLedgerCounterparty", Assert.Throws(Of ConfigParameterMissingException)(Function() configOf(repo)).Message)

        ' Once the root version attribute is changed, loading fails with a B1ApplicationException
        ' whose message gives both the found version and the supported one.
        doc.DocumentElement.SetAttribute("version", "1.2")
        doc.Save(repo)
        Assert.Contains("version 1.2 unsupported. Supported version is 1.3.", Assert.Throws(Of B1ApplicationException)(Function() configOf(repo)).Message)
    End Sub

    <Fact>
    Public Sub B1ConnectionConnectsOrExplainsTheFailure()
        Dim folder As String = newFolder()
        Dim app As New CommonLib.Application(InterfaceType.Contabilita, repository(folder))
        Assert.IsType(Of SAPbobsCOM.Company)(app.factoryInstance(Instance.B1Connection))
        Assert.True(File.Exists(Path.Combine(folder, "companies", "SBODEMOIT.db")))

        ' With trusted mode off and no credentials the connection fails with code -111. The
        ' message ends with a hint to set trusted mode or supply a user and password.
        app = New CommonLib.Application(InterfaceType.Contabilita, repository(folder, "dbTrust=no"))
        Dim ex As Exception = Assert.Throws(Of B1ConnectionException)(Function() app.factoryInstance(Instance.B1Connection))
        Assert.StartsWith("Error -111 connecting to SBODEMOIT [", ex.Message)
        Assert.EndsWith("Set Trusted mode or insert user and password.", ex.Message)

        ' A server path that leads nowhere gives code -100 instead.
        app = New CommonLib.Application(InterfaceType.Contabilita, repository(folder, "dbServer=" & folder & "/nowhere"))
        ex = Assert.Throws(Of B1ConnectionException)(Function() app.factoryInstance(Instance.B1Connection))
        Assert.StartsWith("Error -100 connecting to SBODEMOIT: ", ex.Message)
    End Sub

    <Fact>
    Public Sub FilesMoveToArchiveAndFailedFolders()
        Dim folder As String = newFolder()
        Dim app As New CommonLib.Application(InterfaceType.Contabilita, repository(folder))
        Dim work As String = Path.Combine(folder, "data", "work", "je.csv")

        File.WriteAllText(work, "x")
        ' The archived file keeps the original name after an added prefix and underscore, and the
        ' source file is gone from the work folder.
        Dim archived As String = app.moveFileInArchive(work)
        Assert.StartsWith(folder & "/data/archive/", archived)
        Assert.EndsWith("_je.csv", archived)
        Assert.True(File.Exists(archived))
        Assert.False(File.Exists(work))

        File.WriteAllText(work, "x")
        Dim failed As String = app.moveFileInFailed(work)
        Assert.StartsWith(folder & "/data/failed/", failed)
        Assert.True(File.Exists(failed))

        File.WriteAllText(work, "x")
        ' With failed-path moves turned off, moveFileInFailed returns "" and leaves the file in
        ' place. This is the empty result the launcher logs as archiving deactivated.
        app = New CommonLib.Application(InterfaceType.Contabilita, repository(folder, "importFailedPathActive=no"))
        Assert.Equal("", app.moveFileInFailed(work))
        Assert.True(File.Exists(work))

        ' With a plain file standing where the archive folder should be, the move throws and the
        ' work file survives.
        Directory.Delete(Path.Combine(folder, "data", "archive"), True)
        File.WriteAllText(Path.Combine(folder, "data", "archive"), "not a folder")
        Assert.ThrowsAny(Of Exception)(Function() app.moveFileInArchive(work))
        Assert.True(File.Exists(work))
    End Sub

    <Fact>
    Public Sub CheckEnvironmentAcceptsOnlyTheConfiguredOne()
        Dim server As String = newFolder()
        Dim cmp As New SAPbobsCOM.Company With {.Server = server, .CompanyDB = "SBODEMOIT", .UseTrusted = True}
        cmp.Connect()
        Dim admin As New B1Admin(cmp)

        ' With no row in the environment table the check throws and adds no row, so a second call
        ' fails the same way.
        Dim ex As Exception = Assert.Throws(Of B1ConfigurationTableEnvironmentUndefException)(Function() admin.checkEnvironment(B1Admin.TipiEnvironment.Quality))
        Assert.Equal("Kind of environment for current company not specified in table SYS_MELNOFEN_OADM.", ex.Message)
        Assert.Equal(0L, sql(server, "SELECT COUNT(*) FROM [@SYS_MELNOFEN_OADM]"))
        Assert.Throws(Of B1ConfigurationTableEnvironmentUndefException)(Function() admin.checkEnvironment(B1Admin.TipiEnvironment.Quality))

        ' The stored code 'PRD' maps to Production, which differs from the requested Quality.
        ' After the update, the lower-case 'qlt' is matched as Quality.
        sql(server, "INSERT INTO [@SYS_MELNOFEN_OADM] VALUES ('1', '1', 'PRD')")
        ex = Assert.Throws(Of B1ConfigurationTableDifferentEnvironmentException)(Function() admin.checkEnvironment(B1Admin.TipiEnvironment.Quality))
        Assert.StartsWith("The kind of environment, 'Production', defined for the current Company is different from that required in configuration repository 'Quality'.", ex.Message)

        sql(server, "UPDATE [@SYS_MELNOFEN_OADM] SET U_ENVIRONMENT = 'qlt'")
        Assert.Equal(B1Admin.TipiEnvironment.Quality, admin.checkEnvironment(B1Admin.TipiEnvironment.Quality))
    End Sub

    <Fact>
    Public Sub B1UtilsLooksUpTheCompany()
        Dim cmp As New SAPbobsCOM.Company With {.Server = newFolder(), .CompanyDB = "SBODEMOIT", .UseTrusted = True}
        cmp.Connect()

        Assert.Equal("1301", B1Utils.getB1Partner(cmp, "C0001").DebitorAccount)
        ' Unknown keys give Nothing for a partner or a VAT account, but 0 for a series id.
        Assert.Null(B1Utils.getB1Partner(cmp, "C9999"))
        Assert.Equal("2401", B1Utils.getB1AccountForVATGroup(cmp, "V22"))
        Assert.Null(B1Utils.getB1AccountForVATGroup(cmp, "ZZ"))
        Assert.Equal(3, B1Utils.getIdSeries(cmp, "SALDI"))
        Assert.Equal(0, B1Utils.getIdSeries(cmp, "none"))
        Assert.Equal(1, B1Utils.getNextSeriesNumber(cmp, "PN_SIV1"))
        Dim serie As SAPbobsCOM.Series = B1Utils.getSeries(cmp, "PN_SIV1")
        ' getNextSeriesNumber agrees with the NextNumber of the Series object found by the same
        ' name.
        Assert.Equal({"2", "PN_SIV1", "1"}, {serie.Series.ToString(), serie.Name, serie.NextNumber.ToString()})
    End Sub

    <Fact>
    Public Sub NotifyEventLogWritesToTheSystemEventLog()
        Dim dir As String = newFolder()
        ' Mono reads MONO_EVENTLOG_TYPE, and the "local:" form makes the event log write its
        ' entries as files under that folder.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & dir)
        Dim log As New NotifyEventLog("B1Tests", "B1Tests.exe")

        ' errNotify returns a nonzero value here. The message Code is written as the entry's
        ' InstanceID, and its Level maps to the Warning entry type.
        Assert.NotEqual(0L, log.errNotify(New Abstract.MessageManager.CLastError With {.Code = 6001, .Message = "hello", .Level = NotifyEventLog.SystemEventErrorLevel.warning}))

        Dim text As String = events(dir)
        Assert.Contains("InstanceID: 6001", text)
        Assert.Contains("EntryType: " & CInt(EventLogEntryType.Warning), text)
        Assert.Contains("hello", text)
    End Sub

    <Fact>
    Public Sub SharedHelpers()
        ' The fraction ".5" is read as 5 milliseconds. The DMY-only parser drops the time part of
        ' its input.
        Assert.Equal(New Date(2026, 12, 16, 1, 2, 3, 5), MELNOFEN_CShared.getDateTimeFromStringDMYHMS("16/12/2026 01:02:03.5"))
        Assert.Equal(New Date(2026, 12, 16), MELNOFEN_CShared.getDateFromStringDMY("16/12/2026 10:00"))
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}$", MELNOFEN_CShared.getTimestamp())

        Dim file As String = Path.Combine(newFolder(), "a.txt")
        MELNOFEN_CShared.Str2AsciiFileEx(file, "one", FileMode.Create)
        MELNOFEN_CShared.Str2AsciiFileEx(file, "two", FileMode.Append)
        Dim text As String = Nothing
        Assert.True(MELNOFEN_CShared.asciiFile2Str(file, text))
        ' Each written string is followed by CRLF, so Create and then Append leave two terminated
        ' lines.
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf, text)

        Dim drive As String = "", folder As String = "", name As String = "", ext As String = ""
        MELNOFEN_CShared.splitFileName("C:/data/in.txt", drive, folder, name, ext)
        ' The drive letter comes back without its colon, and the folder keeps its leading and
        ' trailing slashes.
        Assert.Equal({"C", "/data/", "in", "txt"}, {drive, folder, name, ext})
        MELNOFEN_CShared.splitFileName("/data.v2/in", drive, folder, name, ext)
        Assert.Equal({"", "/data.v2/", "in", ""}, {drive, folder, name, ext})

        Dim brothers() As String = {"Doc.txt", "Doc_1.txt", "Doc_3.txt"}
        ' By default the lowest free suffix is used, so 2 fills the gap between 1 and 3. With
        ' False the result is one past the highest, so 4.
        Assert.Equal("Doc_2.txt", MELNOFEN_CShared.getNextUniqueName(brothers, "Doc", "txt", "_"))
        Assert.Equal("Doc_4.txt", MELNOFEN_CShared.getNextUniqueName(brothers, "Doc", "txt", "_", False))
        ' A base name with no existing variants comes back bare. An extension given as ".txt"
        ' yields the same form as "txt".
        Assert.Equal("Other.txt", MELNOFEN_CShared.getNextUniqueName(brothers, "Other", ".txt", "_"))
        Assert.Equal("Doc_4.txt", MELNOFEN_CShared.getNextUniqueName({"Doc_3.txt"}, "Doc", "txt", "_", False))
    End Sub

End Class
