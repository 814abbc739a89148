Imports GARNOLIOLogService.LogManager
Imports TraceLevels = GARNOLIOLogService.LogManager.LogTrace.ILogTrace.TraceLevels

''' <summary>
''' These tests cover Manager's reading of a repository's plug-in section, and the Trace plug-in's
''' line format, file rotation, argument checks and Unicode file helpers. Each test works in its own
''' temporary folder.
''' </summary>
Public Class LogServiceTests

    <Fact>
    Public Sub ManagerReadsThePlugInsOfTheRepository()
        Dim mgr As New Manager(repository(newFolder()))
        Dim ok As Boolean

        ' ok comes back through a ByRef argument alongside the result.
        Dim plugIns As Dictionary(Of String, PlugIn) = mgr.getPlugInsList(ok)
        Assert.True(ok)
        Assert.Equal({"trace"}, plugIns.Keys)
        Assert.Equal("TalmeDor.dll", plugIns("trace").assemblyName)
        Assert.Equal("TalmeDor.Trace", plugIns("trace").className)

        Dim cfg As Dictionary(Of String, ConfigParam) = mgr.getPlugInConfig("trace", ok)
        Assert.True(ok)
        Assert.Equal("B1LauncherJournalEntry.log", cfg("filename").Value)
        Assert.Equal("1024", cfg("maxLogSize").Value)
    End Sub

    <Fact>
    Public Sub ManagerFailureAnswers()
        Dim folder As String = newFolder()
        ' ok starts True, so the False below proves that the call set it.
        Dim ok As Boolean = True

        Assert.Null(New Manager(Path.Combine(folder, "missing.xml")).getPlugInsList(ok))
        Assert.False(ok)

        Dim repo As String = repository(folder)
        Assert.Null(New Manager(repo).getPlugInConfig("other", ok))
        Assert.False(ok)

        Dim doc As New XmlDocument
        doc.Load(repo)
        doc.SelectSingleNode("//plugIns").RemoveAll()
        doc.Save(repo)
        Dim mgr As New Manager(repo)
        ' An empty plugIns section is not a read failure: ok stays True and the list is Nothing.
        ' The cause is left in lastErrCode 7001 and in lastError, which names the repository file.
        Assert.Null(mgr.getPlugInsList(ok))
        Assert.True(ok)
        Assert.Equal(7001, mgr.lastErrCode)
        Assert.Contains(repo, mgr.lastError)
    End Sub

    <Fact>
    Public Sub TraceWritesOneLinePerCall()
        Dim file As String = Path.Combine(newFolder(), "t.log")
        Dim plain As New TalmeDor.Trace(file)
        For Each level As TraceLevels In {TraceLevels.UNDF, TraceLevels.INFO, TraceLevels.WARN, TraceLevels.CRIT, TraceLevels.DEBG, TraceLevels.NONE}
            plain.trace(level, "msg")
        Next
        ' The signed trace shows the entry assembly's name in parentheses, not the "pgm" argument;
        ' the unsigned one shows no program part.
        Dim signed As New TalmeDor.Trace(file, "pgm", True, False)
        signed.trace(TraceLevels.CRIT, "two", "src")
        Dim unsigned As New TalmeDor.Trace(file, "pgm", False, False)
        unsigned.trace(TraceLevels.INFO, "three", "src")

        Dim lines() As String = IO.File.ReadAllLines(file)
        ' All three instances append to the same file: six plain lines plus one line each makes 8.
        Assert.Equal(8, lines.Length)
        ' The timestamp layout matches getTimestamp's "yyyy/MM/dd HH:mm:ss.fff", and group 1
        ' captures the level label.
        Dim labels As String() = lines.Take(6).Select(Function(l) Text.RegularExpressions.Regex.Match(l, "^\[\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}\] - <(\w+)> - /msg/$").Groups(1).Value).ToArray()
        Assert.Equal({"UNDF", "INFO", "WARN", "CRIT", "DEBG", "NONE"}, labels)
        Assert.EndsWith(String.Format("] - ({0}) - <CRIT> - /two/ - \src\", Reflection.Assembly.GetEntryAssembly().GetName().Name), lines(6))
        Assert.EndsWith("] - <INFO> - /three/ - \src\", lines(7))
    End Sub

    <Fact>
    Public Sub TraceMovesAFullContainerToTheStoreUnderTheNextUniqueName()
        Dim folder As String = newFolder()
        Dim store As String = Directory.CreateDirectory(Path.Combine(folder, "store")).FullName
        Dim file As String = Path.Combine(folder, "t.log")
        IO.File.WriteAllText(Path.Combine(store, "t.log"), "older")
        ' A container size of 1 makes the second message, 1000 characters long, exceed it.
        Dim t As New TalmeDor.Trace(file) With {.logContainerSize = 1, .logContainerStorePath = store}

        t.trace(TraceLevels.INFO, "short")
        Assert.True(IO.File.Exists(file))
        t.trace(TraceLevels.INFO, New String("x"c, 1000))

        Assert.False(IO.File.Exists(file))
        ' The store already holds t.log, so the full file moves in as t1.log. That is what
        ' getNextUniqueName gives for the brothers {"t.log"}, root "t" and no separator: the bare
        ' root is found, so the counter is 1.
        Assert.Contains("/short/", IO.File.ReadAllText(Path.Combine(store, "t1.log")))
    End Sub

    <Fact>
    Public Sub TraceNeedsItsContainerAndProgramName()
        ' A blank name throws just as an empty one does.
        Assert.Throws(Of GARNOLIOLogService.ContainerNameUndefException)(Function() New TalmeDor.Trace(" "))
        Assert.Throws(Of GARNOLIOLogService.ContainerNameUndefException)(Function() New TalmeDor.Trace("", "pgm", True, True))
        Assert.Throws(Of GARNOLIOLogService.ProgramNameUndefException)(Function() New TalmeDor.Trace("t.log", "", True, True))
    End Sub

    <Fact>
    Public Sub TalmeDorUnicodeFiles()
        Dim file As String = Path.Combine(newFolder(), "u.txt")
        Dim record As String = Nothing
        IO.File.WriteAllBytes(file, Text.Encoding.Unicode.GetBytes("ab"))
        Assert.True(TalmeDor.MShared.unicodeFile2Str(file, record))
        Assert.Equal("ab", record)

        Assert.True(TalmeDor.MShared.Str2UnicodeFile(file, "a", Text.Encoding.BigEndianUnicode))
        ' The file holds exactly two bytes: big-endian 'a' is 0x00 0x61, with no byte order mark
        ' or line end added.
        Assert.Equal({0, &H61}, IO.File.ReadAllBytes(file).Select(Function(b) CInt(b)))
    End Sub

End Class
