Imports Abstract.ComponentVersion
Imports Abstract.Environment
Imports Abstract.MessageManager

''' <summary>
''' Each test drives one helper from the Abstract library directly, with the entry assembly, fresh
''' folders or in-memory objects as inputs, and checks the values it hands back.
''' </summary>
Public Class AbstractTests

    <Fact>
    Public Sub ComponentVerDescribesTheRunningProgram()
        Dim entry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        Dim cv As New ComponentVer

        ' Revision reads the third part of the version and Build the fourth.
        Assert.Equal(entry.GetName().Version.ToString(), String.Join(".", cv.Major, cv.Minor, cv.Revision, cv.Build))
        ' EXEName is the bare file name of the entry assembly. Path joined with it gives back the
        ' assembly's CodeBase, so Path must keep the same URI form and end with a separator.
        Assert.Equal(Path.GetFileName(entry.Location), cv.EXEName)
        Assert.Equal(entry.CodeBase, cv.Path & cv.EXEName)
    End Sub

    <Fact>
    Public Sub SharedEnvironmentSplitsTheConfigFile()
        ' The user name comes back trimmed and upper-cased. The config file is split after its
        ' last slash into the folder and the full file name.
        Dim env As New SharedEnvironment(" bob ", "/etc/app/my.app.EXE.Config")

        Assert.Equal("BOB", env.username)
        Assert.Equal("/etc/app/", env.configPath)
        Assert.Equal("my.app.EXE.Config", env.configFileName)
        ' The standard flag is set for a name ending in ".exe.config" in any letter case. A plain
        ' "app.config", or no config file at all, leaves it False, and a blank path throws
        ' ConfigFileMissingException.
        Assert.True(env.configIsDotNETStandard)
        Assert.False(New SharedEnvironment("bob", "/etc/app.config").configIsDotNETStandard)
        Assert.True(New SharedEnvironment("bob", "/etc/app.exe.config").configIsDotNETStandard)
        Assert.False(New SharedEnvironment("bob").configIsDotNETStandard)
        Assert.Throws(Of Abstract.ConfigFileMissingException)(Function() New SharedEnvironment("bob", "  "))
    End Sub

    <Fact>
    Public Sub OErrorReadIsDestructiveAndKeepsEveryField()
        Dim oe As New OError
        ' All eight fields are given non-default values so that the first read can show that none
        ' of them is lost.
        oe.PersistError(New CLastError With {.Code = 7, .Message = "m", .Source = "s", .Category = 3,
                                             .CodeButtons = 1, .Level = 16, .IdHelp = 9, .AlterMessage = "a"})

        Dim first As ILastError = oe.LastError()
        Assert.Equal({"7", "m", "s", "3", "1", "16", "9", "a"},
                     {first.Code.ToString(), first.Message, first.Source, first.Category.ToString(),
                      first.CodeButtons.ToString(), first.Level.ToString(), first.IdHelp.ToString(), first.AlterMessage})
        ' LastError hands back the stored error and then resets it, so a second read sees a zero
        ' code and category and an empty message.
        Dim second As ILastError = oe.LastError()
        Assert.Equal({"0", "", "0", "0"}, {second.Code.ToString(), second.Message, second.Category.ToString(), second.Level.ToString()})
    End Sub

    <Fact>
    Public Sub CSharedTextDatesAndFiles()
        ' Each "@" in the template is replaced in turn by the next array item. An "@" inside an
        ' inserted value is not treated as a placeholder, and an empty first item leaves only "b".
        Assert.Equal("Mail a@b.it to x", Abstract.CShared.InsertString("Mail @ to @", {"a@b.it", "x"}))
        Assert.Equal("b", Abstract.CShared.InsertString("@@", {"", "b"}))

        Dim drive As String = "", folder As String = "", name As String = "", ext As String = ""
        ' The dot in the folder name is not taken as an extension separator. The last segment has
        ' no dot, so the extension stays empty, and without a drive letter the drive is empty too.
        Abstract.CShared.splitFileName("/etc/my.app/config", drive, folder, name, ext)
        Assert.Equal({"", "/etc/my.app/", "config", ""}, {drive, folder, name, ext})

        ' Local time at the offset, given back in GMT.
        Assert.Equal(New Date(2026, 12, 15, 11, 30, 0), Abstract.CShared.getDateTimeFromGMTTimeString("Tue, 15 Dec 2026 10:00:00 -0130"))
        ' The CET form subtracts its offset as well: 10:00 at +0115 becomes 08:45.
        Assert.Equal(New Date(2026, 12, 15, 8, 45, 0), Abstract.CShared.getDateTimeFromCETTimeString("Tue, 15 Dec 2026 10:00:00 +0115 (CET)"))

        Dim udl As String = Path.Combine(newFolder(), "b1.udl")
        Abstract.CShared.createUDL(udl, Abstract.CShared.DBType.MSSQLServer, "a-long-server-name", "SBODEMOIT", "sa", "secret")
        ' The second call reuses the same path. Read back as UTF-16, the file ends with the
        ' catalog and data source of that latest call.
        Abstract.CShared.createUDL(udl, Abstract.CShared.DBType.MSSQLServer, "s", "DB", "sa", "pw")
        Assert.EndsWith("Initial Catalog=DB;Data Source=s", Text.Encoding.Unicode.GetString(File.ReadAllBytes(udl)))
    End Sub

    ''' <summary>
    ''' The listener appends "name:message" to a list shared by every listener, so the test can
    ''' check the order of the calls.
    ''' </summary>
    Private Class Listener
        Implements INotifyMessage
        Public name As String
        Public calls As List(Of String)

        Public Function errNotify(msg As ILastError) As Long Implements INotifyMessage.errNotify
            calls.Add(name & ":" & msg.Message)
            Return 0
        End Function
    End Class

    <Fact>
    Public Sub NotificatorFiresEveryListenerInOrder()
        Dim calls As New List(Of String)
        Dim n As New Notificator(New CLastError With {.Message = "hello"})
        n.notifications.Add(New Listener With {.name = "b", .calls = calls})
        ' "a" is inserted ahead of "b", so the expected order shows that fire walks the list from
        ' front to back.
        n.notifications.Insert(0, New Listener With {.name = "a", .calls = calls})

        n.fire()

        Assert.Equal({"a:hello", "b:hello"}, calls)
        ' A Notificator built without a message throws MessageUnknownException when it is fired.
        Assert.Throws(Of Abstract.MessageUnknownException)(Sub() Call New Notificator().fire())
    End Sub

End Class
