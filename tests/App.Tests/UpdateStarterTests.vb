Imports System.Reflection

Public Class UpdateStarterTests
    Private Shared Sub WriteIni(ByVal file As String, ByVal ParamArray lines() As String)
        ' Joins the lines with CRLF and adds a trailing CRLF, giving INI text.
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Private Shared Sub WriteInfo(ByVal folder As String, ByVal ParamArray nameAndHash() As String)
        ' Arguments alternate between a name and a hash, so count is half the length. For example,
        ' four arguments give count=2 and the sections [info/1] and [info/2].
        Dim lines As New List(Of String) From {"[info]", "count=" & nameAndHash.Length \ 2}
        For i As Integer = 0 To nameAndHash.Length - 1 Step 2
            Dim file As String = Path.Combine(folder, nameAndHash(i))
            ' A Nothing hash means the file's real SHA-256 is used. Size always comes from the
            ' file, so a given hash can disagree with the content while the size still matches.
            lines.AddRange({"[info/" & (i \ 2 + 1) & "]", "name=" & nameAndHash(i), "size=" & New FileInfo(file).Length, "hash=" & If(nameAndHash(i + 1), Sha256(file))})
        Next
        WriteIni(Path.Combine(folder, "list.info"), lines.ToArray())
    End Sub

    ''' <summary>
    ''' The download server's folder: the list dpc.txt, folders.txt with two folders, and each
    ''' folder's list.info; data/bad.txt is listed with a hash that its content does not have.
    ''' </summary>
    Private Shared Function MakeServerFolder(ByVal runExe As String) As String
        Dim root As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(root, "apps"))
        Directory.CreateDirectory(Path.Combine(root, "data"))
        File.Copy(Built("HI.StartUp.X64.exe"), Path.Combine(root, "apps", "HI.StartUp.X64.exe"))
        File.WriteAllText(Path.Combine(root, "data", "good.txt"), "good")
        File.WriteAllText(Path.Combine(root, "data", "bad.txt"), "served")
        WriteInfo(Path.Combine(root, "apps"), "HI.StartUp.X64.exe", Nothing)
        WriteInfo(Path.Combine(root, "data"), "good.txt", Nothing, "bad.txt", New String("0"c, 64))
        ' Each list.info must exist before this line, because folders.txt records that file's
        ' hash.
        WriteIni(Path.Combine(root, "folders.txt"), "[info]", "count=2",
                 "[info/1]", "name=list.info", "folder=apps", "hash=" & Sha256(Path.Combine(root, "apps", "list.info")),
                 "[info/2]", "name=list.info", "folder=data", "hash=" & Sha256(Path.Combine(root, "data", "list.info")))
        ' runExe becomes the [run] exe path. The Theory passes one path inside the download folder
        ' and one that climbs out of it.
        WriteIni(Path.Combine(root, "dpc.txt"), "[info]", "list=folders.txt", "[run]", "exe=" & runExe)
        Return root
    End Function

    ''' <summary>
    ''' dpc.txt points src at the local server. dpc.ini is written only when confirm is given; the
    ''' quit test passes Nothing and then expects the app to create the file.
    ''' </summary>
    Private Shared Function MakeHome(ByVal port As Integer, ByVal confirm As String) As String
        Dim home As String = NewFolder()
        WriteIni(Path.Combine(home, "dpc.txt"), "[dpc]", "src=http://127.0.0.1:" & port)
        If confirm IsNot Nothing Then WriteIni(Path.Combine(home, "dpc.ini"), "[starter]", "confirm=" & confirm)
        Return home
    End Function

    <Fact>
    Public Sub CheckForUpdates_DownloadsWhatDiffersAndDropsAMismatch()
        Dim port As Integer
        Dim root As String = MakeServerFolder("apps/HI.StartUp.X64.exe")
        Using server As Process = ServeFolder(root, port)
            Try
                Dim home As String = MakeHome(port, "No")
                ' Downloads land under home in this folder, which mirrors the server's apps/data
                ' layout.
                Dim dpc As String = Path.Combine(home, "ValdaNia", "DPC")
                Dim good As String = Path.Combine(dpc, "data", "good.txt")

                ' First run: one message box. good.txt and the exe arrive intact, while the
                ' mismatching bad.txt leaves no file behind, not even a partial name matching
                ' bad.txt*.
                Assert.Equal(1, RunApp(home, NewFolder()))
                Assert.Equal("good", File.ReadAllText(good))
                Assert.Equal(Sha256(Path.Combine(root, "apps", "HI.StartUp.X64.exe")), Sha256(Path.Combine(dpc, "apps", "HI.StartUp.X64.exe")))
                Assert.Empty(Directory.GetFiles(Path.Combine(dpc, "data"), "bad.txt*"))

                ' Second run: good.txt gets a fixed old timestamp and bad.txt gets local content.
                ' Both surviving shows that a matching file is not downloaded again and that a
                ' mismatching download does not replace the local file.
                Dim old As New DateTime(2000, 1, 1)
                File.SetLastWriteTimeUtc(good, old)
                File.WriteAllText(Path.Combine(dpc, "data", "bad.txt"), "local")
                Assert.Equal(1, RunApp(home, NewFolder()))
                Assert.Equal(old, File.GetLastWriteTimeUtc(good))
                Assert.Equal("local", File.ReadAllText(Path.Combine(dpc, "data", "bad.txt")))
            Finally
                ' The kill sits in Finally so the python server ends even when an assertion fails.
                server.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The inside path gives one message box and a log. "../../outside" resolves from the DPC
    ''' folder to home/outside, where a real copy of the exe sits, yet that run gives two message
    ''' boxes and no log, so the program is refused.
    ''' </summary>
    <Theory>
    <InlineData("apps/HI.StartUp.X64.exe", 1)>
    <InlineData("../../outside/HI.StartUp.X64.exe", 2)>
    Public Sub Run_StartsTheListedProgramOnlyFromTheDownloadFolder(ByVal runExe As String, ByVal messages As Integer)
        Dim port As Integer
        Using server As Process = ServeFolder(MakeServerFolder(runExe), port)
            Try
                Dim home As String = MakeHome(port, "No")
                Directory.CreateDirectory(Path.Combine(home, "outside"))
                File.Copy(Built("HI.StartUp.X64.exe"), Path.Combine(home, "outside", "HI.StartUp.X64.exe"))
                Dim work As String = NewFolder()

                Assert.Equal(messages, RunApp(home, work))
                Assert.Equal(If(messages = 1, "HI.StartUp ran:", Nothing), WaitForLog(work))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Quit_EndsAndWritesTheConfirmChoice()
        ' Nothing listens on this free port, so there is no update source. The quit path must
        ' still end the app without any message boxes.
        Dim home As String = MakeHome(FreePort(), Nothing)
        Dim work As String = NewFolder()

        Assert.Equal(0, RunApp(home, work, True))
        Assert.Contains("confirm=Yes", File.ReadAllText(Path.Combine(home, "dpc.ini")))
        ' No log means HI.StartUp was not started on quit.
        Assert.Null(WaitForLog(work))
    End Sub

    <Fact>
    Public Sub Ini_GivesDefaultsAndReadsBooleansAndNumbers()
        Dim ini As String = Path.Combine(NewFolder(), "test.ini")
        Dim s As String = ""
        ' With no file at all, the default is returned.
        starter.modIni.WriteRead_Value(False, "a", "name", s, "default", ini)
        Assert.Equal("default", s)

        WriteIni(ini, "[A]", "Name = value", "yes=yes please", "one=1", "true=True", "number=12abc", "text=abc")
        ' Section and key match regardless of case ("a" finds [A], "NAME" finds Name), and spaces
        ' around "=" are trimmed.
        starter.modIni.WriteRead_Value(False, "a", "NAME", s, "", ini)
        Assert.Equal("value", s)
        starter.modConfig.WriteRead_Value_w_file(False, "a", "NAME", s, "", ini)
        Assert.Equal("value", s)
        Dim one As Boolean
        starter.modConfig.WriteRead_Value_w_file(False, "a", "one", one, False, ini)
        Assert.True(one)

        ' Booleans as shown: "yes please" and "1" read as True, "True" reads as False, and a
        ' missing key gives the default True. f starts at the opposite of the expected value, so
        ' each assertion proves the call assigned it.
        For Each pair In {("yes", True), ("one", True), ("true", False), ("missing", True)}
            Dim f As Boolean = Not pair.Item2
            starter.modIni.WriteRead_Value(False, "a", pair.Item1, f, True, ini)
            Assert.Equal(pair.Item2, f)
        Next

        Dim n As Integer
        ' "12abc" reads as its leading digits, 12. "abc" reads as 0 rather than the default 5.
        starter.modIni.WriteRead_Value(False, "a", "number", n, 0, ini)
        Assert.Equal(12, n)
        starter.modIni.WriteRead_Value(False, "a", "text", n, 5, ini)
        Assert.Equal(0, n)
        Dim u As ULong
        starter.modIni.WriteRead_UInt64(False, "a", "missing", u, 7UL, ini)
        Assert.Equal(7UL, u)

        ' A write replaces an existing key, and it adds a missing section [b] with its key.
        starter.modIni.WriteRead_Value(True, "a", "name", "changed", "", ini)
        starter.modIni.WriteRead_Value(True, "b", "added", "new", "", ini)
        starter.modIni.WriteRead_Value(False, "a", "name", s, "", ini)
        Assert.Equal("changed", s)
        starter.modIni.WriteRead_Value(False, "b", "added", s, "", ini)
        Assert.Equal("new", s)
    End Sub

    <Fact>
    Public Sub GetHashKey_IsTheLowerCaseSha256OrEmpty()
        ' The method is reached by reflection through the type name "starter.modHash, App". The
        ' expected result is a fixed lowercase hex digest, and a missing file gives an empty
        ' string.
        Dim getHashKey As MethodInfo = Type.GetType("starter.modHash, App").GetMethod("GetHashKey")
        Dim file As String = Path.Combine(NewFolder(), "abc.txt")
        IO.File.WriteAllText(file, "abc")

        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", getHashKey.Invoke(Nothing, {file}))
        Assert.Equal("", getHashKey.Invoke(Nothing, {file & ".missing"}))
    End Sub

    <Fact>
    Public Sub IsInDownloadFolder_RefusesPathsOutsideIt()
        ' The private instance method is invoked on a new form. The cases show that a path inside
        ' the folder passes, while "../" escapes and a sibling folder whose name merely begins
        ' with DPC ("DPCX") are both refused.
        Dim isIn As MethodInfo = GetType(starter.frmMain).GetMethod("IsInDownloadFolder", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "/ValdaNia/DPC/"
        Using form As New starter.frmMain()
            Assert.True(isIn.Invoke(form, {folder & "apps/a.exe"}))
            Assert.False(isIn.Invoke(form, {folder & "../a.exe"}))
            Assert.False(isIn.Invoke(form, {folder.TrimEnd("/"c) & "X/a.exe"}))
        End Using
    End Sub
End Class
