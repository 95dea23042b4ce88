Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms

' Trends' refresh of local files from the server share (TrendsUpdate, and TrendsMDBUpdate on an
' SQLite Menus.mdb), the toolbar's start, the clean-up of stale processes and the Auto-Update offer
' with its unlock dialog. Every test starts behind the school licence check; none makes a licence
' file or enters an unlock code that could be valid.
Public Class TrendsUpdateTests
    ''' <summary>
    ''' Each test instance gets its own share folder.
    ''' </summary>
    Private ReadOnly share As String = TrendsStartTests.NewFolder()
    ''' <summary>
    ''' A fixed time that every share file gets, and from which the local files' times are offset.
    ''' </summary>
    Private ReadOnly serverTime As Date = New Date(2024, 3, 1, 10, 0, 0)

    Public Sub New()
        ' The work folder sits in a folder of its own, so a name that escapes it is seen.
        WrkDir = Path.Combine(TrendsStartTests.NewFolder(), "w") & "\"
        Directory.CreateDirectory(WrkDir & "bin")
        For Each folder In {"Executables", "System", "custrpt"}
            Directory.CreateDirectory(Path.Combine(share, "autoupdate", folder))
        Next
        ServerDir = share & "\"
        ' The flag starts at "False", so a "True" read afterwards was written during this test.
        SaveSetting("Trends", "Settings", "TrendsUpdate", "False")
    End Sub

    Private Shared Sub WriteFile(ByVal fileName As String, ByVal text As String, ByVal time As Date)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllText(fileName, text)
        ' The write time is set after writing because writing sets it to the current time.
        File.SetLastWriteTime(fileName, time)
    End Sub

    Private Function Local(ByVal name As String) As String
        ' The trailing backslash is trimmed before Path.Combine; names holding "/" reach
        ' subfolders such as bin.
        Return Path.Combine(WrkDir.TrimEnd("\"c), name)
    End Function

    Private Shared Sub CallPrivate(ByVal type As Type, ByVal target As Object, ByVal name As String, ParamArray args() As Object)
        ' The flags cover both private instance and shared methods; shared ones are called with
        ' Nothing as the target.
        type.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).Invoke(target, args)
    End Sub

    ' Runs action while a timer answers each message box with the given button and hands any other
    ' modal dialog to onDialog; returns the messages' texts.
    Friend Shared Function Answering(ByVal answer As DialogResult, ByVal action As Action, Optional ByVal onDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        ' A Forms timer ticks on the UI thread while the action's modal loops run, so every 200 ms
        ' it can reach the dialogs the action opens.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       ' The open forms are copied to a list first, because
                                       ' answering a box closes it and changes
                                       ' Application.OpenForms.
                                       For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                                           ' Only unanswered boxes are handled, so a box still
                                           ' open on the next tick is not counted twice.
                                           If form.GetType().Name = "MessageBoxForm" AndAlso form.DialogResult = DialogResult.None Then
                                               texts.Add(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form))
                                               form.DialogResult = answer
                                           ElseIf form.Modal AndAlso onDialog IsNot Nothing Then
                                               onDialog(form)
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            ' The action runs on this thread; once it returns, disposing the timer stops the
            ' answers.
            action()
        End Using
        Return texts
    End Function

    ' The share's Executables hold each name as "new"; the work folder holds it as "old", off the
    ' server's time by the given minutes (Nothing: missing). Returns the names that were copied.
    Private Function RunTwoMinuteRule(ByVal update As Action, ByVal locals As Dictionary(Of String, Object)) As List(Of String)
        For Each entry In locals
            WriteFile(Path.Combine(share, "autoupdate", "Executables", entry.Key), "new", serverTime)
            ' A positive offset makes the local copy newer, a negative one older: -3 gives a file
            ' three minutes behind the server.
            If entry.Value IsNot Nothing Then WriteFile(Local(entry.Key), "old", serverTime.AddMinutes(entry.Value))
        Next
        update()
        ' A name counts as copied only when its local file now holds "new".
        Return locals.Keys.Where(Function(name) File.Exists(Local(name)) AndAlso File.ReadAllText(Local(name)) = "new").ToList()
    End Function

    ''' <summary>
    ''' The tests expect a three-minute gap to be copied in either direction and a one-minute gap in
    ''' neither; trends.exe, cmdmod.exe and menus.mdb are not copied despite their gap.
    ''' </summary>
    Private Shared ReadOnly Cases As New Dictionary(Of String, Object) From {
        {"servernewer.exe", -3}, {"localnewer.exe", 3}, {"within1.exe", 1}, {"within2.exe", -1},
        {"missing.exe", Nothing}, {"trends.exe", -3}, {"cmdmod.exe", -3}, {"menus.mdb", -3}}

    <Fact>
    Public Sub TrendsUpdateCopiesNewFilesAndTheSplashFollows()
        WriteFile(Path.Combine(share, "autoupdate", "Executables", "app.exe"), "new", serverTime)
        WriteFile(Path.Combine(share, "autoupdate", "Executables", "lib.dll"), "new", serverTime)
        WriteFile(Path.Combine(share, "autoupdate", "custrpt", "r.rpt"), "new", serverTime)
        Using splash As New TrendsExe()
            CallPrivate(GetType(TrendsExe), splash, "TrendsUpdate")
            ' The progress bar ends at 100, and the label names the report, so the custrpt files
            ' are checked after the executables.
            Assert.Equal(100, splash.pbLoading.Value)
            Assert.Equal("Status: Checking - r.rpt", splash.Label1.Text)
        End Using
        Assert.Equal("new", File.ReadAllText(Local("app.exe")))
        ' A library from Executables lands in bin, not in the work folder itself.
        Assert.Equal("new", File.ReadAllText(Local("bin/lib.dll")))
        Assert.False(File.Exists(Local("lib.dll")))
        Assert.Equal("new", File.ReadAllText(Local("custrpt/r.rpt")))
    End Sub

    <Fact>
    Public Sub TrendsUpdateCopiesAtTwoMinutesEitherWayAndFlagsTrendsExe()
        Using splash As New TrendsExe()
            Dim copied = RunTwoMinuteRule(Sub() CallPrivate(GetType(TrendsExe), splash, "TrendsUpdate"), Cases)
            ' The assertion fixes both the set and the order of the copied names.
            Assert.Equal({"servernewer.exe", "localnewer.exe", "missing.exe"}, copied)
        End Using
        ' trends.exe itself is not copied, yet its newer server copy sets the TrendsUpdate flag.
        Assert.Equal("True", GetSetting("Trends", "Settings", "TrendsUpdate"))
    End Sub

    <Fact>
    Public Sub BinMoveCopiesLibrariesIntoBinAndDeletesThemFromTheWorkFolder()
        WriteFile(Local("a.ocx"), "new", serverTime)
        WriteFile(Local("b.tlb"), "new", serverTime)
        WriteFile(Local("c.dll"), "new", serverTime)
        ' The older bin copy of c.dll must be overwritten by the newer one from the work folder.
        WriteFile(Local("bin/c.dll"), "old", serverTime)
        WriteFile(Local("notes.txt"), "new", serverTime)
        Using splash As New TrendsExe()
            CallPrivate(GetType(TrendsExe), splash, "compareWorkDirectoryBinFiles")
        End Using
        Assert.Equal({"a.ocx", "b.tlb", "c.dll"}, Directory.GetFiles(Local("bin")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.All(Directory.GetFiles(Local("bin")), Sub(f) Assert.Equal("new", File.ReadAllText(f)))
        Assert.True(File.Exists(Local("notes.txt")))
        ' Afterwards no file other than the .txt files is left in the work folder.
        Assert.Empty(Directory.GetFiles(WrkDir.TrimEnd("\"c)).Where(Function(f) Not f.EndsWith(".txt")))
    End Sub

    ' Menus.mdb is an SQLite file here (the Jet engine's stand-in) with the three version tables,
    ' made through the driver that the ADODB stand-in opens it with.
    Private Sub MakeMenusMdb(ByVal exeversions As IEnumerable(Of String), ByVal reports As IEnumerable(Of String))
        Using cn As New Odbc.OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};Database=" & Local("Menus.mdb"))
            cn.Open()
            ' Each of the three tables has filename and lastupdate columns; the system table stays
            ' empty.
            For Each table In {("exeversions", exeversions), ("system", {}), ("reports", reports)}
                Using cmd As New Odbc.OdbcCommand("CREATE TABLE " & table.Item1 & "(filename TEXT, lastupdate DATETIME)", cn)
                    cmd.ExecuteNonQuery()
                End Using
                For Each name In table.Item2
                    ' ODBC binds by position, so the two values fill the "?" markers in order;
                    ' each row gets the same server time.
                    Using cmd As New Odbc.OdbcCommand("INSERT INTO " & table.Item1 & " VALUES(?, ?)", cn)
                        cmd.Parameters.AddWithValue("@name", name)
                        cmd.Parameters.AddWithValue("@time", serverTime)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TrendsMDBUpdateCopiesTheFilesThatMenusMdbLists()
        MakeMenusMdb({"app.exe"}, {"r.rpt"})
        WriteFile(Path.Combine(share, "autoupdate", "Executables", "app.exe"), "new", serverTime)
        WriteFile(Path.Combine(share, "autoupdate", "custrpt", "r.rpt"), "new", serverTime)
        ' Only names listed in Menus.mdb are refreshed: exeversions entries from Executables and
        ' reports entries from custrpt.
        TrendsMDBUpdate()
        Assert.Equal("new", File.ReadAllText(Local("app.exe")))
        Assert.Equal("new", File.ReadAllText(Local("custrpt/r.rpt")))
    End Sub

    <Fact>
    Public Sub TrendsMDBUpdateCopiesAtTwoMinutesEitherWayFlagsTrendsExeAndSkipsPathNames()
        ' The file sits one level above Executables, where a listed name beginning with "..\" or
        ' "../" would lead from there.
        WriteFile(Path.Combine(share, "autoupdate", "evil.exe"), "new", serverTime)
        MakeMenusMdb(Cases.Keys.Concat({"..\evil.exe", "../evil.exe"}), {})
        Dim copied = RunTwoMinuteRule(AddressOf TrendsMDBUpdate, Cases)
        Assert.Equal({"servernewer.exe", "localnewer.exe", "missing.exe"}, copied)
        Assert.Equal("True", GetSetting("Trends", "Settings", "TrendsUpdate"))
        ' "../evil.exe" from the work folder is the folder made for it in the constructor, so a
        ' copy through the listed names would show here.
        Assert.False(File.Exists(Local("../evil.exe")))
    End Sub

    <Fact>
    Public Sub TrendsBarStartsInTheWorkFolderWithOnlyExitAtMainLogin()
        ' A script stands in for TrendsBar.Exe and writes down its arguments and folder.
        Dim argsFile = Local("args.txt")
        ' The script writes to args.tmp and renames it to args.txt, so the poll below never reads
        ' a half-written file.
        File.WriteAllText(Local("TrendsBar.Exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > args.tmp; pwd >> args.tmp; mv args.tmp args.txt" & vbLf)
        ' The script has to be made executable before Process.Start can run it.
        Process.Start("chmod", "+x """ & Local("TrendsBar.Exe") & """").WaitForExit()
        ' The arguments as Main keeps them from "Trends.exe -other -exitatmainlogin".
        Dim arguments(10) As String
        arguments(0) = "-exitatmainlogin"
        ' Wrapping the array in an Object() passes it as the method's single argument instead of
        ' spreading it over the parameter list.
        CallPrivate(GetType(Module1), Nothing, "StartTrendsBar", New Object() {arguments})
        For i = 1 To 50
            If File.Exists(argsFile) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Only "-exitatmainlogin" is passed on, and the program starts in WrkDir, shown without
        ' its trailing backslash.
        Assert.Equal({"-exitatmainlogin", WrkDir.TrimEnd("\"c)}, File.ReadAllLines(argsFile))
    End Sub

    <Fact>
    Public Sub KillprocessesEndsTheToolbarAndTheUpdater()
        Dim started = {"TrendsBar", "UpdateClient"}.Select(Function(name)
                                                              ' Copies of /bin/sleep under those names give two
                                                              ' processes that would run for 30 seconds.
                                                              File.Copy("/bin/sleep", Local(name))
                                                              Return Process.Start(Local(name), "30")
                                                          End Function).ToList()
        CallPrivate(GetType(Module1), Nothing, "Killprocesses")
        ' Each must exit within five seconds, well before its sleep ends, so Killprocesses ended
        ' both.
        Assert.All(started, Sub(p) Assert.True(p.WaitForExit(5000)))
    End Sub

    <Fact>
    Public Sub MissingLicenceOffersAutoUpdateAndAnOverrideCodeThatRefreshes()
        SaveSetting("Trends", "Settings", "ServerName", "127.0.0.1")
        Using da As New DataAccess()
            da.ExecuteCommand("DELETE FROM sys_info", Nothing)
            ' The row points sys_info at this test's share under school 7, the id the licence
            ' check runs for.
            da.ExecuteCommand("INSERT INTO sys_info VALUES (CAST(@id AS integer), @path, @name)", {"@id", "7", "@path", share, "@name", "SRV1"})
        End Using
        ' An empty menus.mdb is placed on the share before the splash loads.
        WriteFile(Path.Combine(share, "autoupdate", "menus.mdb"), "", serverTime)
        Dim codes As New List(Of String), shown As Date
        Using splash As New TrendsExe()
            ' The unlock dialog's code is read, refreshed a second later and read again; then the
            ' dialog is closed unanswered.
            Dim texts = Answering(DialogResult.Yes, AddressOf splash.Show,
                                  Sub(dialog)
                                      ' The cast expects the only other modal form to be the
                                      ' unlock dialog.
                                      Dim unlock As frmUnlock = dialog
                                      ' The first tick records the override code and when it was
                                      ' read.
                                      If codes.Count = 0 Then shown = Now : codes.Add(unlock.txtOverride.Text)
                                      ' Later ticks wait 1.2 seconds after that; once two codes
                                      ' exist the handler does nothing more.
                                      If codes.Count <> 1 OrElse Now < shown.AddSeconds(1.2) Then Return
                                      unlock.btnRefresh.PerformClick()
                                      codes.Add(unlock.txtOverride.Text)
                                      ' The dialog is closed without an unlock code, leaving the
                                      ' load without a licence.
                                      unlock.Close()
                                  End Sub)
            ' The single message box is the Auto-Update offer, answered Yes, and the splash ends
            ' on the missing-licence text.
            Assert.Contains("Auto-Update", texts.Single())
            Assert.Equal("School License File Not Found", splash.Label1.Text)
        End Using
        Assert.Equal(2, codes.Count)
        Assert.NotEqual("", codes(0))
        Assert.NotEqual(codes(0), codes(1))
        Assert.False(SchoolFileExist)
    End Sub

    <Fact>
    Public Sub UnlockAnswersAnEmptyAndAWrongCodeWithTheirMessages()
        Using unlock As New frmUnlock()
            ' Showing the form first matters: Button.PerformClick does nothing for a button that
            ' cannot be selected.
            unlock.Show()
            ' "WRONG" holds letters that no hexadecimal unlock code holds.
            Dim texts = Answering(DialogResult.OK, Sub()
                                                       unlock.txtUnlock.Text = ""
                                                       ' Each click raises one message box, answered OK, so
                                                       ' the texts come back in click order: empty code,
                                                       ' then wrong code.
                                                       unlock.btnOK.PerformClick()
                                                       unlock.txtUnlock.Text = "WRONG"
                                                       unlock.btnOK.PerformClick()
                                                   End Sub)
            Assert.Equal({"You have not entered an unlock code!", "Unlock code is invalid for this override code."}, texts)
            ' Neither answer authorizes the dialog.
            Assert.False(unlock.Authorized)
        End Using
    End Sub
End Class
