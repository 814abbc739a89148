''' <summary>
''' Folders, repositories, companies and runs of the launcher, for the tests.
''' </summary>
Friend Module Sandbox
    Friend ReadOnly binDir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

    ''' <summary>
    ''' The folders of the sample repository, which the launcher's build makes beside the program.
    ''' </summary>
    Private ReadOnly SAMPLE_FOLDERS() As String = {"companies", "data/work", "data/archive", "data/failed", "log/store"}

    Friend Const HEADER_JE As String = "DATA;NUMERO;DESCRIZIONE1;DESCRIZIONE2;CONTO;IMPORTO;DA;SEZIONALE;TIPO"

    Function newFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "b1je-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A copy of the built launcher, with its Plug-Ins, sample repository and the sample's folders.
    ''' </summary>
    Function launcher() As String
        Dim built As String = Path.GetFullPath(Path.Combine(binDir, "..", "..", "..", "..", "B1LauncherJournalEntry", "bin",
                                                        Path.GetFileName(Path.GetDirectoryName(binDir)), "net48"))
        Dim folder As String = newFolder()
        For Each f As String In Directory.GetFiles(built).Concat(Directory.GetFiles(Path.Combine(built, "Plug-Ins")))
            Dim target As String = Path.Combine(folder, f.Substring(built.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        For Each d As String In SAMPLE_FOLDERS
            Directory.CreateDirectory(Path.Combine(folder, d))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' The sample repository with its folders made absolute in folder (and created), then each
    ''' "name=value" change applied.
    ''' </summary>
    Function repository(folder As String, ParamArray changes() As String) As String
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(binDir, "Repository.xml"))
        For Each d As String In SAMPLE_FOLDERS
            Directory.CreateDirectory(Path.Combine(folder, d))
        Next
        Dim absolute() As String = {"importAbsolutePath=" & folder & "/data/", "dbServer=" & folder & "/companies",
                                    "path=" & folder & "/log", "storePath=" & folder & "/log/store"}
        For Each change As String In absolute.Concat(changes)
            Dim nameValue() As String = change.Split({"="c}, 2)
            CType(doc.SelectSingleNode("//param[@name='" & nameValue(0) & "']"), XmlElement).SetAttribute("value", nameValue(1))
        Next
        Dim file As String = Path.Combine(folder, "Repository.xml")
        doc.Save(file)
        Return file
    End Function

    ''' <summary>
    ''' The sample company in server, opened through the stand-in; B1Admin creates its environment
    ''' table, which then holds env.
    ''' </summary>
    Function company(server As String, env As String) As SAPbobsCOM.Company
        Dim cmp As New SAPbobsCOM.Company With {.Server = server, .CompanyDB = "SBODEMOIT", .UseTrusted = True}
        Assert.Equal(0, cmp.Connect())
        Assert.Throws(Of CommonLib.B1ConfigurationTableEnvironmentUndefException)(
            Function() New CommonLib.B1Admin(cmp).checkEnvironment(CommonLib.B1Admin.TipiEnvironment.Development))
        sql(server, "INSERT INTO [@SYS_MELNOFEN_OADM] VALUES ('1', '1', @p0)", env)
        Return cmp
    End Function

    ''' <summary>
    ''' Runs a statement on the sample company of server and gives the first value of its result.
    ''' </summary>
    Function sql(server As String, statement As String, ParamArray values() As Object) As Object
        Using cnn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(server, "SBODEMOIT.db"))
            cnn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(statement, cnn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes lines, CRLF ended, as a file of the work folder.
    ''' </summary>
    Sub importFile(folder As String, name As String, ParamArray lines() As String)
        File.WriteAllText(Path.Combine(folder, "data", "work", name), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Runs the launcher copy in folder as its README says, and gives the event log it wrote.
    ''' </summary>
    Function runLauncher(folder As String, ParamArray args() As String) As String
        Return runLauncherWith("local:" & Path.Combine(folder, "events"), folder, args)
    End Function

    ''' <summary>
    ''' The same run, with the kind of event log (MONO_EVENTLOG_TYPE) given.
    ''' </summary>
    Function runLauncherWith(eventLogType As String, folder As String, ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", {"B1LauncherJournalEntry.exe"}.Concat(args))) With {.WorkingDirectory = folder, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = eventLogType
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
        End Using
        Return events(Path.Combine(folder, "events"))
    End Function

    Function events(dir As String) As String
        If Not Directory.Exists(dir) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(dir, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    Function traceOf(folder As String) As String
        Dim file As String = Path.Combine(folder, "log", "B1LauncherJournalEntry.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function
End Module
