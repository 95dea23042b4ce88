' modSettings' export folders (GetDocsFolder, offline) and the hosted settings file (SchoolId set),
' which reach Windows DLLs through Declare: .ci/test loads stubs/win32 for them and gives the run a
' HOME of its own, whose Documents folder the code finds.
Public Class DocsFolderTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a new GUID-named folder under the temp directory, so read-only
    ''' folders made by one test never meet another's.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "trends-tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly documents As String = Win(Environment.GetEnvironmentVariable("HOME") & "/Documents")
    ''' <summary>
    ''' Each folder that ReadOnlyFolder marks is listed here so Dispose can clear the attribute;
    ''' otherwise those folders would stay read-only for later tests.
    ''' </summary>
    Private ReadOnly readOnlyFolders As New List(Of String)

    ' A path as the Windows DLLs give it back.
    Private Shared Function Win(ByVal path As String) As String
        Return path.Replace("/", "\")
    End Function

    Private Function ReadOnlyFolder(ByVal folder As String) As String
        ' Creates the folder when missing and ORs ReadOnly into its attributes so the others stay.
        ' It returns the path so that a call can sit inside an argument.
        Directory.CreateDirectory(folder)
        File.SetAttributes(folder, File.GetAttributes(folder) Or System.IO.FileAttributes.ReadOnly)
        readOnlyFolders.Add(folder)
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In readOnlyFolders
            File.SetAttributes(folder, File.GetAttributes(folder) And Not System.IO.FileAttributes.ReadOnly)
        Next
        ' SystemDrive and SchoolId are set by single tests; clearing them keeps the next test off
        ' that drive folder and out of the hosted settings file.
        Environment.SetEnvironmentVariable("SystemDrive", Nothing)
        Environment.SetEnvironmentVariable("SchoolId", Nothing)
    End Sub

    <Fact>
    Public Sub FixedFolderIsMadeUnderDocuments()
        Dim result = GetDocsFolder(ExportFileType.Personnel)
        Assert.Equal(DocFolderResultStatus.success, result.status)
        Assert.Equal(documents & "\CYBELIO\Trends\Personnel\", result.DocPath)
        Assert.True(Directory.Exists(result.DocPath))
    End Sub

    <Fact>
    Public Sub FolderReadFromDiskOutConfigTakesTheTypesSubFolder()
        Dim folder = Win(root) & "\warrants"
        ' ServerName points DataAccess at the local database, which it reads on first use, so
        ' GetDocsFolder finds the row written below.
        SaveSetting("Trends", "Settings", "ServerName", "127.0.0.1")
        Using da As New DataAccess()
            da.ExecuteCommand("DELETE FROM diskout_config", Nothing)
            da.ExecuteCommand("INSERT INTO diskout_config (dcfg_warrfle_path) VALUES (@path)", {"@path", folder})
        End Using
        Dim result = GetDocsFolder(ExportFileType.TreasuryCheckHist)
        ' The warrant path from the table gets the type's subfolder and a backslash:
        ' "...\warrants" becomes "...\warrants\CheckHist\".
        Assert.Equal(folder & "\CheckHist\", result.DocPath)
        Assert.True(Directory.Exists(result.DocPath))
    End Sub

    <Fact>
    Public Sub FolderWithoutWritePermissionIsPassedOver()
        ' The given folder is read-only, so the result falls to the fixed folder under Documents
        ' and still reports success.
        Dim result = GetDocsFolder(ExportFileType.OtherFileType, defaultOfflineFolder:=ReadOnlyFolder(root))
        Assert.Equal(DocFolderResultStatus.success, result.status)
        Assert.Equal(documents & "\CYBELIO\Trends\", result.DocPath)
    End Sub

    <Fact>
    Public Sub InvalidPathListsTheFoldersTried()
        ' The given folder, Documents', the system drive's and the program's are all read-only.
        Dim drive = Path.Combine(root, "C")
        ReadOnlyFolder(Path.Combine(drive, "CYBELIO", "Trends"))
        ReadOnlyFolder(Path.Combine(drive, "CYBELIO"))
        ReadOnlyFolder(drive)
        ReadOnlyFolder(documents & "\CYBELIO\Trends")
        ReadOnlyFolder(AppDomain.CurrentDomain.BaseDirectory)
        ' SystemDrive is pointed into the temp folder so the drive candidates are folders the test
        ' can lock.
        Environment.SetEnvironmentVariable("SystemDrive", drive)
        Dim given = ReadOnlyFolder(Path.Combine(root, "given"))

        Dim result = GetDocsFolder(ExportFileType.OtherFileType, defaultOfflineFolder:=given)

        Assert.Equal(DocFolderResultStatus.InvalidPath, result.status)
        Assert.True(String.IsNullOrEmpty(result.DocPath))
        ' The order the message lists the attempts in: the given folder, Documents, the system
        ' drive from deepest to its root, then the base folder, each with a trailing backslash.
        Dim tried = {given & "\", documents & "\CYBELIO\Trends\", drive & "\CYBELIO\Trends\", drive & "\CYBELIO\", drive & "\", AppDomain.CurrentDomain.BaseDirectory & "\"}
        ' Only the start is checked: the header line, then each path quoted on a line of its own.
        Assert.StartsWith("Unable to write to the following path(s):" & vbNewLine & "'" & Join(tried, "'" & vbNewLine & "'") & "'" & vbNewLine, result.ErrorMessage)
    End Sub

    <Fact>
    Public Sub HostedSettingsAreKeptInTheSchoolsSettingsFile()
        Dim schoolId = Guid.NewGuid().ToString("N")
        Dim schools = Path.Combine(Path.GetDirectoryName(Environment.GetCommandLineArgs()(0)), "Schools")
        Environment.SetEnvironmentVariable("SchoolId", schoolId)
        Try
            SaveSettingXml("Trends", "Settings", "servername", "SRV1")
            ' A second save under a name differing only in case replaces the first entry, and the
            ' lower-case name reads the later value back.
            SaveSettingXml("Trends", "Settings", "ServerName", "SRV7")
            Assert.Equal("SRV7", GetSettingXml("Trends", "Settings", "servername"))
            Assert.Equal("none", GetSettingXml("Trends", "Settings", "WorkingDB", "none"))
            Dim xml = File.ReadAllText(Path.Combine(schools, schoolId, "Settings.XML"))
            ' Splitting on "<setting " and dropping the text before the first match gives one
            ' piece per element, so one piece means both saves shared an entry.
            Assert.Single(Split(xml, "<setting ").Skip(1))
            Assert.Contains("settingValue=""SRV7""", xml)
        Finally
            If Directory.Exists(Path.Combine(schools, schoolId)) Then Directory.Delete(Path.Combine(schools, schoolId), True)
            If Directory.Exists(schools) AndAlso Not Directory.EnumerateFileSystemEntries(schools).Any() Then Directory.Delete(schools)
        End Try
    End Sub
End Class
