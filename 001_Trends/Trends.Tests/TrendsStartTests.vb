Imports System.Reflection

' Trends.exe's start: the server name, the log, the server dialog, the school's settings read from
' the Trends database (PostgreSQL from .ci/test) and the Auto-Update start. VB's settings go to a
' registry under $HOME/.mono, so .ci/test gives the run a HOME of its own.
Public Class TrendsStartTests
    ''' <summary>
    ''' Each test starts with its own work folder, with connecting allowed, and without the four
    ''' settings the start writes, so no earlier value can satisfy an assertion.
    ''' </summary>
    Public Sub New()
        WrkDir = NewFolder() & "\"
        NoConnect = False
        For Each name In {"ServerName", "School_ID", "ServerPath", "ServerNM"}
            Try
                ' DeleteSetting raises ArgumentException for a setting that is not there; that
                ' case is ignored, so a missing setting counts as deleted.
                DeleteSetting("Trends", "Settings", name)
            Catch ex As ArgumentException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Shared so the other test classes can make folders too; each call returns a new GUID-named
    ''' folder that already exists.
    ''' </summary>
    Friend Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "trends-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Function Setting(ByVal name As String) As String
        ' The empty default lets an assertion tell an unset setting by "".
        Return GetSetting("Trends", "Settings", name, "")
    End Function

    ' The one sys_info row, written through the program's DataAccess on the stand-in server.
    Private Shared Sub SetSysInfo(ByVal id As Integer, ByVal share As String, ByVal serverName As String)
        ' ServerName must name the local server before DataAccess is made, since its connection
        ' reads the setting when first needed.
        SaveSetting("Trends", "Settings", "ServerName", "127.0.0.1")
        Using da As New DataAccess()
            da.ExecuteCommand("DELETE FROM sys_info", Nothing)
            ' The SQL has no "?" markers, so DataAccess turns each named value into a marker in
            ' the order the names appear; the id travels as text and the CAST makes it an integer.
            da.ExecuteCommand("INSERT INTO sys_info VALUES (CAST(@id AS integer), @path, @name)", {"@id", id.ToString(), "@path", share, "@name", serverName})
        End Using
    End Sub

    <Fact>
    Public Sub GetServerTakesTheSettingElseServerNameTxtOnce()
        Dim textFile = Path.Combine(WrkDir, "ServerName.txt")
        ' First round: the file's first line holds only spaces, so no server is taken, yet the
        ' file is still deleted.
        File.WriteAllText(textFile, "  " & vbCrLf & "SRV-X")
        GetServer()
        Assert.Equal("", SelServer)
        Assert.False(File.Exists(textFile))

        ' Second round: "SRV-A" is taken, saved as the ServerName setting, and the file is
        ' removed.
        File.WriteAllText(textFile, "SRV-A" & vbCrLf)
        GetServer()
        Assert.Equal("SRV-A", SelServer)
        Assert.Equal("SRV-A", Setting("ServerName"))
        Assert.False(File.Exists(textFile))

        ' Third round: the setting now exists, so the file is neither read nor deleted and
        ' SelServer keeps "SRV-A".
        File.WriteAllText(textFile, "SRV-B")
        GetServer()
        Assert.Equal("SRV-A", SelServer)
        Assert.True(File.Exists(textFile))
    End Sub

    <Fact>
    Public Sub WriteLogAppendsAlignedLines()
        WriteLog(2000, "TrendsExe.Sub Main()", "started")
        WriteLog(123456, New String("m"c, 60), "capped")
        Dim lines = File.ReadAllLines(Path.Combine(WrkDir, "1033.eventslog.txt"))
        Assert.Equal(2, lines.Length)
        ' A line ends with the number right-aligned in six characters, two spaces, then the
        ' procedure padded to 50: "TrendsExe.Sub Main()" has 20 characters, so 30 spaces follow.
        Assert.EndsWith("  2000  TrendsExe.Sub Main()" & Space(30) & "started", lines(0))
        ' Numbers above 99999 are written as 99999, and a 60-character procedure name is cut to
        ' 30, with 20 spaces keeping the 50-character field.
        Assert.EndsWith(" 99999  " & New String("m"c, 30) & Space(20) & "capped", lines(1))
    End Sub

    <Fact>
    Public Sub ServerDialogOkSavesTheServerAndReadsSysInfo()
        Dim share = NewFolder()
        SetSysInfo(42, share, "SRV1")
        ' With ServerName removed, the name typed into the dialog is the only source for the saved
        ' server.
        DeleteSetting("Trends", "Settings", "ServerName")
        Using dialog As New DBSettingsFrm()
            dialog.Show()
            dialog.Text1.Text = "127.0.0.1"
            dialog.Command2.PerformClick()
        End Using
        ' OK saves the typed server and copies the sys_info row into School_ID, ServerPath and
        ' ServerNM and into the globals; here the path is kept without a trailing backslash.
        Assert.False(NoConnect)
        Assert.Equal("127.0.0.1", Setting("ServerName"))
        Assert.Equal("42", Setting("School_ID"))
        Assert.Equal(share, Setting("ServerPath"))
        Assert.Equal("SRV1", Setting("ServerNM"))
        Assert.Equal(42, g_Lng_SysIdNum)
        Assert.Equal(share, ServerDir)

        ' Opened by SetDBSettings, OK with a changed name asks for a restart.
        SaveSetting("Trends", "Settings", "ServerName", "OLD")
        ' The timer calls the dialog handler on each tick while the dialog is open, so this flag
        ' makes it fill in and click OK only once.
        Dim clicked = False
        Using dialog As New DBSettingsFrm()
            ' SetDBSettings shows the dialog modally; the handler enters the new server, and Yes
            ' answers the message that follows.
            Dim texts = TrendsUpdateTests.Answering(Windows.Forms.DialogResult.Yes, Sub() dialog.SetDBSettings(),
                                                    Sub(form)
                                                        If clicked Then Return
                                                        clicked = True
                                                        dialog.Text1.Text = "127.0.0.1"
                                                        dialog.Command2.PerformClick()
                                                    End Sub)
            ' Exactly one message box appears, because the saved name "OLD" differs from the one
            ' entered.
            Assert.Contains("Trends Must Be Restarted", texts.Single())
        End Using
        Assert.Equal("127.0.0.1", Setting("ServerName"))
    End Sub

    <Fact>
    Public Sub SplashReadsSysInfoThroughDataAccess()
        Dim share = NewFolder()
        SetSysInfo(7, share, "SRV2")
        Using splash As New TrendsExe()
            ' GetSchoolInfo is private, so it is reached through reflection on the instance.
            GetType(TrendsExe).GetMethod("GetSchoolInfo", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(splash, Nothing)
        End Using
        Assert.False(NoConnect)
        Assert.Equal("7", Setting("School_ID"))
        ' Unlike the dialog's OK, this load saves the share with a trailing backslash.
        Assert.Equal(share & "\", Setting("ServerPath"))
        Assert.Equal("SRV2", Setting("ServerNM"))
        Assert.Equal(share & "\", ServerDir)
        ' SQL with its own markers takes the values in the order given.
        Using da As New DataAccess()
            ' With "?" markers already in the SQL, the names are ignored and the values bind in
            ' the order given: "7", then "SRV2".
            Dim rows = da.GetDataTable("SELECT * FROM sys_info WHERE sysi_id_num = CAST(? AS integer) AND sysi_server_name = ?", {"@id", "7", "@name", "SRV2"}).Rows
            Assert.Equal(1, rows.Count)
            Assert.Equal("SRV2", rows(0)("sysi_server_name"))
        End Using
    End Sub

    <Fact>
    Public Sub SplashStopsAtTheServerPathOrConnectionMessage()
        ' A share that is not there is not kept, and the load goes no further.
        SetSysInfo(7, Path.Combine(NewFolder(), "gone"), "SRV1")
        Using splash As New TrendsExe()
            ' Show runs the load; its single message box is answered OK.
            Assert.Contains("Server Path Is Not Shared", TrendsUpdateTests.Answering(Windows.Forms.DialogResult.OK, AddressOf splash.Show).Single())
        End Using
        Assert.Equal("", Setting("ServerPath"))
        ' Nor does it go past an unreachable database.
        SaveSetting("Trends", "Settings", "ServerPath", NewFolder())
        SaveSetting("Trends", "Settings", "ServerName", "127.0.0.2")
        Using splash As New TrendsExe()
            Assert.Contains("Connection To The Trends Database", TrendsUpdateTests.Answering(Windows.Forms.DialogResult.OK, AddressOf splash.Show).Single())
        End Using
        ' The general load error must not be logged, so both stops have to come from the handled
        ' checks rather than an exception.
        Assert.DoesNotContain("An error has occured during load", File.ReadAllText(Path.Combine(WrkDir, "1033.eventslog.txt")))
    End Sub

    <Fact>
    Public Sub DataAccessIsNotConnectedWhenTheServerCannotBeReached()
        SaveSetting("Trends", "Settings", "ServerName", "127.0.0.2")
        Using da As New DataAccess()
            ' Connect catches the failed open and logs it, so GetDataTable returns an empty table
            ' rather than raising, and l_ServiceConnected reports False.
            Assert.Equal(0, da.GetDataTable("SELECT * FROM SYS_INFO", Nothing).Rows.Count)
            Assert.False(da.l_ServiceConnected)
        End Using
    End Sub

    <Fact>
    Public Sub OfflineSettingsRoundTripAndListedNamesTakeTheirCasing()
        SaveSettingDB("Trends", "Checks", "Printer", "P1")
        Assert.Equal("P1", GetSettingDB("Trends", "Checks", "Printer"))
        DeleteSettingDB("Trends", "Checks", "Printer")
        ' After the delete the given default comes back.
        Assert.Equal("none", GetSettingDB("Trends", "Checks", "Printer", "none"))
        SaveSettingXml("Trends", "Settings", "ServerName2", "SRV9")
        Assert.Equal("SRV9", GetSettingXml("Trends", "Settings", "ServerName2"))

        Dim name = "servername"
        ' The name is passed by reference and rewritten to its listed casing when it is one of the
        ' names kept in the XML file.
        Assert.True(DoStoreInXml(name))
        Assert.Equal("ServerName", name)
        Assert.Equal("WorkingDB", FixSettingName("workingdb"))
        ' A name that is not listed comes back as given.
        Assert.Equal("Printer", FixSettingName("Printer"))
    End Sub

    <Fact>
    Public Sub AutoUpdateStartsUpdateClientForTrends()
        ' UpdateClient.exe as the solution builds it, with its libraries, in the work folder; the
        ' update server stand-in holds a query for school 7's Trends, which the updater saves.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        ' Every file of the build output is copied into the work folder so UpdateClient.exe runs
        ' there with its libraries.
        For Each file In Directory.GetFiles(bin)
            IO.File.Copy(file, Path.Combine(WrkDir.TrimEnd("\"c), Path.GetFileName(file)))
        Next
        Dim data = NewFolder(), programFiles = NewFolder()
        Directory.CreateDirectory(Path.Combine(data, "3", "queries", "7"))
        ' The server hands out what sits under its data folder at 3\queries\7; 7 matches the
        ' school_id set below.
        File.WriteAllText(Path.Combine(data, "3", "queries", "7", "Fix.sql"), "UPDATE a SET b = 1")
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        ' Binding to port 0 lets the system pick a free port; stopping releases it for the update
        ' server to take.
        listener.Stop()
        ' UpdateClient.json points the client at that port with the same user and password the
        ' server is started with.
        File.WriteAllText(Path.Combine(WrkDir, "UpdateClient.json"), "{""UpdateLocations"":[{""BaseUri"":""http://127.0.0.1:" & port &
                          "/"",""Credentials"":{""User"":""updater"",""Pass"":""secret""}}]}")
        ' ProgramFiles(x86) is redirected so the saved query lands in a temp folder that the
        ' assertion can read.
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", programFiles)
        Dim query = Path.Combine(programFiles, "CYBELIO", "Trends 2000", "Queries", "Fix.sql")
        Using server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(bin, "UpdaterApi.exe") & """ " & port & " """ & data & """ updater secret") With
                                     {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading one line waits until the server has written its first output before the
            ' update starts.
            server.StandardOutput.ReadLine()
            school_id = "7"
            ServerPath = "/srv/trends share\"
            ' Making UpdateClass is all the test does to start the update; school_id and
            ' ServerPath are set first because it reads them.
            Dim updater As New UpdateClass()
            ' Polls for the saved query for up to 100 × 100 ms, ten seconds.
            For i = 1 To 100
                If File.Exists(query) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The server is killed whether or not the file arrived; the assertion then reports
            ' which.
            server.Kill()
        End Using
        Assert.Equal("UPDATE a SET b = 1", File.ReadAllText(query))
    End Sub

    <Fact>
    Public Sub TrendsExeStartsWithItsLibrariesInBin()
        ' A copy of the build as TrendsUpdate leaves it, its libraries moved into bin; the run gets
        ' a HOME of its own, so it keeps no settings of the tests.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory, folder = NewFolder()
        ' The copy has the libraries in bin and only Trends.exe and its config beside it, as the
        ' bin move leaves a work folder.
        Directory.CreateDirectory(Path.Combine(folder, "bin"))
        For Each file In Directory.GetFiles(bin, "*.dll")
            IO.File.Copy(file, Path.Combine(folder, "bin", Path.GetFileName(file)))
        Next
        For Each name In {"Trends.exe", "Trends.exe.config"}
            File.Copy(Path.Combine(bin, name), Path.Combine(folder, name))
        Next
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(folder, "Trends.exe") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("HOME") = NewFolder()
        Dim log = Path.Combine(folder, "1033.eventslog.txt")
        Using trends = Process.Start(start)
            For i = 1 To 100
                ' AndAlso binds tighter than OrElse, so the wait ends when the log shows the start
                ' line or the process has exited, at most after ten seconds.
                If File.Exists(log) AndAlso File.ReadAllText(log).Contains("Executing from directory") OrElse trends.HasExited Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' A process still running after the wait is killed through a lookup by its id.
            If Not trends.HasExited Then Process.GetProcessById(trends.Id).Kill()
        End Using
        Assert.Contains("> > > Executing from directory: " & folder, File.ReadAllText(log))
    End Sub
End Class
