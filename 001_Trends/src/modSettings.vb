''' <summary>
''' Works out where per-user settings and export folders live, and chooses between a local setup and
''' a cloud one based on IsOnCloud, which is true when the SchoolId environment variable is not
''' empty. Off the cloud, settings go to the registry through GetSetting/SaveSetting. On the cloud
''' they go to a SQL UserSetting table keyed by UserAccountId, and the names in XmlSettingNames go
''' to an XML file under SettingsFolder. Cached fields hold the user identity, the table-exists
''' flags and the exported flag, so each table is created and the account row is looked up or
''' inserted on first use. GetDocsFolder builds a list of candidate folders for each ExportFileType
''' and returns the first one it can create and has the requested permissions on, with an optional
''' browse dialog as a fallback.
''' </summary>
Public Module modSettings

    ''' <summary>
    ''' Cached on the first non-empty read of the USERNAME environment variable; an empty result is
    ''' read again on the next call.
    ''' </summary>
    Private m_sUserName As String
    Private m_sUserDomain As String
    ''' <summary>
    ''' Zero means "not loaded yet", so a lookup that returns 0 is repeated on every later read of
    ''' UserAccountId.
    ''' </summary>
    Private m_UserAccountId As Integer
    ''' <summary>
    ''' Becomes True once CreateTable_UserSetting succeeds. That function returns True or throws, so
    ''' the CREATE script runs at most once per process after a success.
    ''' </summary>
    Private m_bTableExistsUserSetting As Boolean
    Private m_bTableExistsUserAccount As Boolean
    ''' <summary>
    ''' Cache for UserSettingsExported. It only changes off the cloud, because the cloud branch
    ''' returns True without touching it.
    ''' </summary>
    Private m_bUserSettingsExported As Boolean

    'Local variable(s) to hold property value(s)::
    Private SSQL As String

    ''' <summary>
    ''' Shared data-access object used by the table creation, the account lookup, the setting reads
    ''' and deletes, and the DiskOut_Config query. SaveSettingDB creates its own local instance
    ''' instead.
    ''' </summary>
    Private l_dataAccess As New DataAccess
    ' Settings file and tags
    Private Const XMLSETTINGS_SUBFOLDER As String = "Schools"

    Private Const XMLSETTINGS_FILENAME As String = "Settings.XML"

    ''' <summary>
    ''' Built on first use by XmlSettingNames. It holds the canonical casing that DoStoreInXml and
    ''' FixSettingName rewrite names to.
    ''' </summary>
    Dim m_XmlSettingNames As String()
    ''' <summary>
    ''' The switch every other member branches on. Any non-empty SchoolId, whatever its value,
    ''' selects the cloud paths.
    ''' </summary>
    Public ReadOnly Property IsOnCloud As Boolean
        Get
            Return Not String.IsNullOrEmpty(Environ("SchoolId"))
        End Get
    End Property

    ''' <summary>
    ''' The first read runs CreateTable_UserSetting. A failure there propagates out of this getter
    ''' instead of returning False.
    ''' </summary>
    Public ReadOnly Property TableExistsUserSetting() As Boolean
        Get
            If Not m_bTableExistsUserSetting Then
                m_bTableExistsUserSetting = CreateTable_UserSetting()
            End If
            TableExistsUserSetting = m_bTableExistsUserSetting
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as TableExistsUserSetting: GetUserAccountId reads this before its query so that
    ''' the UserAccount table exists first.
    ''' </summary>
    Public ReadOnly Property TableExistsUserAccount() As Boolean
        Get

            If (Not m_bTableExistsUserAccount) Then
                m_bTableExistsUserAccount = CreateTable_UserAccount()
            End If

            TableExistsUserAccount = m_bTableExistsUserAccount
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            ' Only a null or empty cache triggers a reread, so a user with no USERNAME variable
            ' causes a lookup on every access.
            If String.IsNullOrEmpty(m_sUserName) Then m_sUserName = GetEnvironmentVar("USERNAME")

            Return m_sUserName
        End Get
    End Property

    Public ReadOnly Property UserDomain() As String
        Get
            If String.IsNullOrEmpty(m_sUserDomain) Then m_sUserDomain = GetEnvironmentVar("USERDOMAIN")

            Return m_sUserDomain
        End Get
    End Property

    ''' <summary>
    ''' On the cloud the id comes from the USERACCOUNTID environment variable, and the string is
    ''' implicitly converted to Integer. Off the cloud, GetUserAccountId finds or creates the
    ''' account row for UserDomain plus UserName.
    ''' </summary>
    Public ReadOnly Property UserAccountId() As Integer
        Get
            If (m_UserAccountId = 0) Then
                If IsOnCloud Then
                    m_UserAccountId = GetEnvironmentVar("USERACCOUNTID")
                Else
                    m_UserAccountId = GetUserAccountId()
                End If
            End If

            Return m_UserAccountId
        End Get
    End Property

    ''' <summary>
    ''' Off the cloud, this reads a marker named Exported from section "User" plus the account id,
    ''' for example "User42". A stored "False" or "True" string converts implicitly to Boolean. If
    ''' the marker is False, ExportUserSettings runs, and that function writes the marker as True.
    ''' On the cloud the getter always reports True, so GetSettingDB and DeleteSettingDB never stop
    ''' on this check there.
    ''' </summary>
    Private ReadOnly Property UserSettingsExported() As Boolean
        Get
            If Not IsOnCloud Then
                If (Not m_bUserSettingsExported) Then
                    m_bUserSettingsExported = GetSettingXml("Trends", "User" & UserAccountId, "Exported", "False")
                    If (Not m_bUserSettingsExported) Then
                        m_bUserSettingsExported = ExportUserSettings
                    End If
                End If

                Return m_bUserSettingsExported
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Names listed here are matched without regard to case and stored under their listed casing.
    ''' DoStoreInXml decides membership, and ExportUserSettings skips these names.
    ''' </summary>
    Public ReadOnly Property XmlSettingNames() As String()
        Get
            If (m_XmlSettingNames Is Nothing) Then
                '
                ' Note: because server name is indexed and we are using "case-sensitive" check settings with the same name like defalt ones can be stored in xml by mistake
                '
                m_XmlSettingNames = New String() {"ServerName", "ServerName2", "ServerNM", "WorkingDB"}
            End If
            Return m_XmlSettingNames
        End Get
    End Property

    ''' <summary>
    ''' Off the cloud, a fixed install folder is returned. On the cloud, each school gets its own
    ''' subfolder: with SchoolId "12" the result is ExePath() &amp; "\Schools\12". SettingsPath
    ''' appends the file name to this.
    ''' </summary>
    Public ReadOnly Property SettingsFolder() As String
        Get
            Dim sSchoolId As String = GetEnvironmentVar("SchoolId")
            If String.IsNullOrEmpty(sSchoolId) Then
                SettingsFolder = ExePath()
                SettingsFolder = "C:\Program Files (x86)\CYBELIO\Trends 2000"
            Else 'If String.IsNullOrEmpty(sSchoolId) Then
                SettingsFolder = ExePath() & "\" & XMLSETTINGS_SUBFOLDER & "\" & sSchoolId
            End If       'If String.IsNullOrEmpty(sSchoolId) Then
        End Get
    End Property

    Dim m_TrendsRegSections As String()
    ''' <summary>
    ''' The registry sections ExportUserSettings walks. Settings stored in any other section are not
    ''' copied by the export.
    ''' </summary>
    Public ReadOnly Property TrendsRegSections() As String()
        Get
            If (m_TrendsRegSections Is Nothing) Then
                m_TrendsRegSections = New String() {"Missing Key", "AuthPay", "Checks", "EmplInfo", "Inventory", "Inventory Reports",
                                                         "Leave", "Personnel", "PrintPO", "PyrlReports", "Requisitions", "Settings"}
            End If
            Return m_TrendsRegSections
        End Get
    End Property

    ''' <summary>
    ''' Cloud XML reads and writes go to this full file path. DeleteSettingXml is the exception and
    ''' takes its path as a parameter.
    ''' </summary>
    Public ReadOnly Property SettingsPath() As String
        Get
            ' Joined with a backslash, as SaveSettingXml cuts the file name at the last one.
            Return SettingsFolder() & "\" & XMLSETTINGS_FILENAME
        End Get
    End Property

    ''' <summary>
    ''' Returned in DocFolderResult.status: success comes with a DocPath, and InvalidPath comes with
    ''' ErrorMessage filled and DocPath empty.
    ''' </summary>
    Public Enum DocFolderResultStatus
        success = 0
        InvalidPath = 1
    End Enum

    ''' <summary>
    ''' Result of GetDocsFolder. Callers check status first, then use DocPath, which always ends in
    ''' a backslash when it came from the candidate list.
    ''' </summary>
    Public Structure DocFolderResult
        Public ErrorMessage As String
        Public DocPath As String
        Public status As DocFolderResultStatus
    End Structure

    ''' <summary>
    ''' Chooses the base folder in GetDocsFolder. Types without their own Case fall into the Case
    ''' Else default on the cloud, and off the cloud they leave the first candidate empty.
    ''' </summary>
    Public Enum ExportFileType
        OtherFileType = 0
        DirDep = 1
        TeachersRetirement = 2
        Treasury = 3
        TreasuryUNP = 4
        WindowsTemp = 5
        DimensionVerify = 6
        LogFiles = 7
        PayrollTemp = 8
        TreasuryCheckHist = 9
        Personnel = 10
        CheckHist = 11
        Payroll = 12
        Cybelio = 13
        PayrollReports = 14
    End Enum

    ' Cloud and offline file(s) permissions for selected path.
    Public Enum ValidationOptions
        ''' <summary>
        ''' These are bit flags combined with Or. GetDocsFolder tests the Cloud* bits when IsOnCloud
        ''' is true and the Offline* bits otherwise, so a value holding only CloudWrite checks
        ''' nothing off the cloud.
        ''' </summary>
        NoPathValidation = 0 'Just returns first path
        OfflineRead = 1 'To validate offline read access
        CloudRead = 2 'To validate cloud read access
        OfflineWrite = 4 'To validate offline write access
        CloudWrite = 8 'To validate cloud write access
        ''' <summary>
        ''' 12 is OfflineWrite plus CloudWrite, so passing it also asks for write permission on the
        ''' returned folder. GetDocsFolder treats the option as set only when both bits are present.
        ''' </summary>
        ReturnCloudInitDir = 12 'Special option for selecting cloud init file directory.
    End Enum

    ''' <summary>
    ''' Also bit flags. ForceBrowse implies ShowBrowse, and RaiseErrorOnEmptyPath can be combined
    ''' with either.
    ''' </summary>
    Public Enum InvalidPathOptions
        NoPathInvalidOption = 0 'Return invalid path
        ShowBrowse = 1 'If selected path hasn't required permissions, open browse dialog for user.
        ForceBrowse = 2 'Open browse dialog if empty or no required permissions.
        RaiseErrorOnEmptyPath = 4
    End Enum

    ''' <summary>
    ''' Returns the first candidate folder that can be created and passes HasFilePermission. When
    ''' none passes, the browse options run next, then the error options. Offline, candidate 0 is
    ''' specific to the type and candidates 1 to 5 are general fallbacks. On the cloud only
    ''' candidate 0 is set. An exception raised while creating a folder only skips that candidate,
    ''' but a failed DiskOut_Config lookup or the RaiseErrorOnEmptyPath option raises to the caller.
    ''' </summary>
    Public Function GetDocsFolder(
        ByVal documentType As ExportFileType,
        Optional ByVal ValidationOptions As ValidationOptions = ValidationOptions.OfflineWrite,
        Optional ByVal InvalidPathOptions As InvalidPathOptions = InvalidPathOptions.NoPathInvalidOption,
        Optional ByVal defaultOfflineFolder As String = "") As DocFolderResult

        Dim CheckPath As Boolean
        Dim ShowBrowse As Boolean
        Dim ForceBrowse As Boolean
        Dim RaiseErrorEmptyPath As Boolean
        Dim result As New DocFolderResult
        Dim bIsOnCloud As Boolean
        Dim bGetCloudInitDir As Boolean
        Dim bValRead As Boolean
        Dim bValWrite As Boolean

        Dim DocFolder() As Object = Nothing
        Dim sSubFolder As Object = Nothing
        Dim sPaths As String
        Dim i As Integer

        Dim vDocPath As Object = Nothing

        result.status = DocFolderResultStatus.success

        ' There are 100 slots, and unset slots stay Nothing. The scan and the subfolder loop both
        ' stop at the first empty slot, so the candidates must stay contiguous from index 0.
        Array.Resize(DocFolder, 100)
        ' On the cloud the system id is part of every share path, so a zero id fails early here.
        ' LogFiles is exempt and gets a folder ending in "000\".
        If g_Lng_SysIdNum = 0 And documentType <> ExportFileType.LogFiles And IsOnCloud Then
            Err.Raise(vbObjectError + 2020, "modSettings.GetDocsFolder", "School number unavailable.")
        End If

        ' If just store the real method call to "bIsOnCloud", the expression will be 
        ' called during each pass through the conditions. By storing the result into a variable outside of
        ' the loop, the performance will improve.
        bIsOnCloud = modSettings.IsOnCloud

        ' ForceBrowse turns on ShowBrowse as well. For example, InvalidPathOptions 5 (ShowBrowse
        ' Or RaiseErrorOnEmptyPath) gives ShowBrowse True, ForceBrowse False and
        ' RaiseErrorEmptyPath True.
        ShowBrowse = CBool(InvalidPathOptions And modSettings.InvalidPathOptions.ShowBrowse) Or CBool(InvalidPathOptions And modSettings.InvalidPathOptions.ForceBrowse)
        ForceBrowse = CBool(InvalidPathOptions And modSettings.InvalidPathOptions.ForceBrowse)
        RaiseErrorEmptyPath = CBool(InvalidPathOptions And modSettings.InvalidPathOptions.RaiseErrorOnEmptyPath)

        ' The result is True only when the value contains both bit 4 and bit 8. A value of 8 alone
        ' (CloudWrite) does not select the init directory.
        bGetCloudInitDir = ((ValidationOptions And modSettings.ValidationOptions.ReturnCloudInitDir) = modSettings.ValidationOptions.ReturnCloudInitDir)

        ' This is read for every document type, but only the offline PayrollReports case uses it.
        ' On the cloud, the read goes through GetSettingDB's table and export checks.
        sPaths = modSettings.GetSettingDB("Trends", "Settings", "ServerPath", "None")

        ' Get possible permissions we need to validate for selected path(s).
        If bIsOnCloud Then
            ' Example: ReturnCloudInitDir (12) on the cloud gives 12 And 2 = 0, so no read check,
            ' and 12 And 8 = 8, so a write check.
            bValRead = CBool(ValidationOptions And modSettings.ValidationOptions.CloudRead)
            bValWrite = CBool(ValidationOptions And modSettings.ValidationOptions.CloudWrite)
        Else 'If bIsOnCloud Then
            bValRead = CBool(ValidationOptions And modSettings.ValidationOptions.OfflineRead)
            bValWrite = CBool(ValidationOptions And modSettings.ValidationOptions.OfflineWrite)
        End If       'If bIsOnCloud Then

        ' If NO PATH IS READ FROM REGISTRY THEN USE BASE ONE PER EXPORTFILETYPE:

        If bIsOnCloud Then

            ' The init directory is the only candidate, so if it cannot be created or written, the
            ' result is empty unless browse options are given.
            If bGetCloudInitDir Then
                ' If passed in value uses ReturnCloudInitDir flag, override logic
                ' Not going thru standard logic below because initialization directory may change
                DocFolder(0) = "\\tsclient\Storage\"
            Else

                ' Each cloud case sets only DocFolder(0), so there is no fallback list on the
                ' cloud.
                Select Case documentType
                    Case ExportFileType.DimensionVerify
                        DocFolder(0) = AppDomain.CurrentDomain.BaseDirectory

                    Case ExportFileType.CheckHist
                        DocFolder(0) = AppDomain.CurrentDomain.BaseDirectory & "\"
                        sSubFolder = "ChkHist"

                    Case ExportFileType.LogFiles
                        ' Right("000" & id, 3) pads the system id to three digits: id 7 gives
                        ' "0007" and then "007". An id of 1234 is cut to "234".
                        DocFolder(0) = "\\files.example\Exports\$Application Logs\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\"

                    Case ExportFileType.Treasury, ExportFileType.TreasuryUNP
                        DocFolder(0) = "\\files.example\Exports\$Treasury Cloud Files\WarrantFiles\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\"

                    Case ExportFileType.TreasuryCheckHist
                        DocFolder(0) = "\\files.example\Exports\$Trends Cloud Shared Folder\ChkHist\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\"

                    Case ExportFileType.PayrollReports
                        DocFolder(0) = "\\files.example\Exports\$Trends Cloud Shared Folder\PayrollRpts\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\"

                    Case ExportFileType.Payroll
                        ' Payroll, PayrollTemp, TeachersRetirement and Personnel all sit under the
                        ' same "\050\" branch of the school's folder; Case Else uses that branch
                        ' itself.
                        DocFolder(0) = "\\files.example\Exports\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\050\Payroll\"

                    Case ExportFileType.PayrollTemp

                        'Last folder will already be created.
                        'OldRly was creating extra files in export directory.
                        DocFolder(0) = "\\files.example\Exports\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\050\Payroll\PayTemp\"

                    Case ExportFileType.TeachersRetirement
                        DocFolder(0) = "\\files.example\Exports\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\050\TRS\"

                    Case ExportFileType.Personnel
                        DocFolder(0) = "\\files.example\Exports\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\050\Personnel\"

                    Case ExportFileType.WindowsTemp
                        DocFolder(0) = modEnvironment.GetTempDir()

                    Case Else
                        DocFolder(0) = "\\files.example\Exports\Trends\" & Microsoft.VisualBasic.Right("000" & g_Lng_SysIdNum.ToString, 3) & "\050\"

                End Select 'Select Case ExportFileType
            End If 'If bGetCloudInitDir
        Else 'If bIsOnCloud Then

            ' These are needed because we have different paths for different versions of windows.
            Dim CSIDL_MYDOCUMENTS As Integer = CSIDL_PERSONAL


            ' Offline, DocFolder(0) is either a fixed folder or is left for the CheckPath query.
            ' sSubFolder is appended later to the fallback entries 1 to 5 only.
            Select Case documentType
                Case ExportFileType.OtherFileType
                    ' An empty defaultOfflineFolder falls back to the per-user documents folder;
                    ' any other value is used as given.
                    If String.IsNullOrEmpty(defaultOfflineFolder) Then
                        DocFolder(0) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\Trends\"
                    Else 'If String.IsNullOrEmpty(DefaultOfflineFolder) Then
                        DocFolder(0) = defaultOfflineFolder
                    End If       'If String.IsNullOrEmpty(DefaultOfflineFolder) Then

                Case ExportFileType.DimensionVerify
                    DocFolder(0) = AppDomain.CurrentDomain.BaseDirectory

                ' The DiskOut_Config types only set CheckPath and SSQL here; the candidate is
                ' filled in after the Select Case from the first row of the query.
                Case ExportFileType.DirDep
                    CheckPath = True
                    SSQL = "SELECT DCFG_DDEP_PATH AS Path FROM DiskOut_Config"

                Case ExportFileType.LogFiles
                    DocFolder(0) = AppDomain.CurrentDomain.BaseDirectory & "\"
                    sSubFolder = "Logs"


                Case ExportFileType.TeachersRetirement
                    CheckPath = True
                    SSQL = "SELECT dcfg_NewTR_Path AS Path FROM DiskOut_Config"


                Case ExportFileType.Treasury
                    CheckPath = True
                    SSQL = "SELECT DCFG_WARRFLE_PATH AS Path FROM DiskOut_Config"

                ' This uses the same column as Treasury, and sSubFolder makes it a CheckHist
                ' folder below it. The same subfolder is also added to each fallback.
                Case ExportFileType.TreasuryCheckHist
                    CheckPath = True
                    SSQL = "SELECT DCFG_WARRFLE_PATH AS Path FROM DiskOut_Config"
                    sSubFolder = "CheckHist"

                Case ExportFileType.CheckHist
                    DocFolder(0) = AppDomain.CurrentDomain.BaseDirectory & "\"
                    sSubFolder = "ChkHist"

                Case ExportFileType.TreasuryUNP
                    CheckPath = True
                    SSQL = "SELECT DCFG_WARRFLE_PATH AS Path FROM DiskOut_Config"

                Case ExportFileType.WindowsTemp
                    DocFolder(0) = modEnvironment.GetTempDir()


                ' Candidate 0 already ends in Payroll\, and setting sSubFolder also moves each
                ' fallback into a Payroll subfolder.
                Case ExportFileType.Payroll
                    DocFolder(0) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\Trends\Payroll\"
                    sSubFolder = "Payroll"

                Case ExportFileType.PayrollTemp
                    DocFolder(0) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\Trends\Payroll\Temp"
                    sSubFolder = "Payroll"

                Case ExportFileType.Personnel
                    DocFolder(0) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\Trends\Personnel\"
                    sSubFolder = "Personnel"

                Case ExportFileType.Cybelio
                    DocFolder(0) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\"

                Case ExportFileType.PayrollReports
                    ' "None" is the default of an absent server path, which names no folder.
                    If sPaths <> "None" Then
                        If Microsoft.VisualBasic.Right(sPaths, 1) <> "\" Then sPaths = sPaths & "\"
                        DocFolder(0) = sPaths & "PayrollRpts\"
                    End If

            End Select       'Select Case ExportFileType

            'IF NO PATH IS READ FROM REGISTRY THEN USE DEFAULT OFFLINE PATHS
            If CheckPath Then

                ' Only the first row is read. Example: Path "D:\Out" with sSubFolder "CheckHist"
                ' becomes "D:\Out\CheckHist\". No row at all throws out of GetDocsFolder.
                Using rsCheckPath As System.Data.DataTableReader = l_dataAccess.GetDataTable(SSQL, Nothing).CreateDataReader
                    If rsCheckPath.Read Then
                        DocFolder(0) = rsCheckPath("Path").ToString
                        If Microsoft.VisualBasic.Right(DocFolder(0), 1) <> ("\") Then
                            DocFolder(0) = DocFolder(0) & "\"
                        End If
                        If Not String.IsNullOrEmpty(sSubFolder) Then
                            DocFolder(0) = DocFolder(0) & sSubFolder & "\"
                        End If
                    Else 'If rsCheckPath.Read Then
                        Throw New Exception("Path does not exist in [DiskOut_Config].")
                    End If 'If rsCheckPath.Read Then
                End Using        '` Do Not Remove Using  rsCheckPath.Dispose()
            End If 'If CheckPath Then

            ' Fallbacks come in a fixed order: the user's documents, then the system drive's
            ' folders down to its root, then the application's base directory.
            DocFolder(1) = modCommonAPI.GetSpecialfolder(CSIDL_MYDOCUMENTS) & "\CYBELIO\Trends\"

            DocFolder(2) = Environ("SystemDrive") & "\CYBELIO\Trends\"
            DocFolder(3) = Environ("SystemDrive") & "\CYBELIO\"
            DocFolder(4) = Environ("SystemDrive") & "\"
            DocFolder(5) = AppDomain.CurrentDomain.BaseDirectory

            ' This is to accomadate for extra directories.
            If Not String.IsNullOrEmpty(sSubFolder) Then
                ' The loop starts at 1 because candidate 0 already has the subfolder where needed.
                ' It stops at slot 6, which is the first empty slot.
                For i = 1 To UBound(DocFolder)
                    If String.IsNullOrEmpty(DocFolder(i)) Then
                        Exit For
                    Else
                        DocFolder(i) = DocFolder(i) & sSubFolder & "\"
                    End If      '(DocFolder(i)) Then
                Next 'For i = 1 To UBound(DocFolder)
            End If 'If Not String.IsNullOrEmpty(SubFolder) Then
        End If '  If bIsOnCloud Then

        ' This is neccessary for the file tests that handles all of these scenarios.  (Also, this is more efficient.)

        For i = 0 To UBound(DocFolder) ' Check all paths
            ' An empty slot ends the list. After this Exit For, i holds that slot's index, which
            ' the error block uses as the count of candidates tried.
            If String.IsNullOrEmpty(DocFolder(i)) Then
                Exit For
            Else 'If String.IsNullOrEmpty(DocFolder:(i)) Then
                If Not Microsoft.VisualBasic.Right(DocFolder(i), 1) = "\" Then
                    DocFolder(i) = DocFolder(i) & "\"
                End If

                ' CreateDirectory does nothing when the folder already exists. An exception only
                ' moves on to the next candidate.
                Try
                    System.IO.Directory.CreateDirectory(DocFolder(i))
                Catch ex As Exception
                    Continue For
                End Try

                ' The first candidate that passes wins. A folder this scan created remains on disk
                ' even when the candidate fails the permission check.
                If HasFilePermission(DocFolder(i), bValRead, bValWrite) Then
                    vDocPath = DocFolder(i)
                    Exit For
                End If 'If modCommonAPI.HavePermission(DocFolder(i), modCommonAPI.FilePermission.ReadPermission) And _
            End If       'If String.IsNullOrEmpty(DocFolder:(i)) Then
        Next 'For i = 0 To UBound(DocFolder)

        ' Assign found path
        result.DocPath = CStr(vDocPath)

        ' This was the fastest way to code it for proper handling with how this handles the normal user interaction.
        If ShowBrowse Then
            ' This is skipped when the scan already found a folder. Otherwise the loop repeats
            ' until a folder passes the checks or the user confirms the cancel prompt. With
            ' ForceBrowse, no cancel prompt is offered.
            Do Until Not String.IsNullOrEmpty(result.DocPath)

                'Display Browse folder Dialog Box.
                result.DocPath = BrowseForFolder(modCommonAPI.GetActiveWindow())

                ' Check is User choose a path.
                If String.IsNullOrEmpty(result.DocPath) Then
                    ' With ForceBrowse, an empty choice just repeats the dialog.
                    If ForceBrowse Then
                        ' Tell the user they must chose a folder.
                        MsgBox("You must choose a folder", MsgBoxStyle.Information, "Trends")
                    Else
                        'User did not select a path, offer to cancel.
                        If MsgBox("Are you sure you want to cancel?", MsgBoxStyle.Information + MsgBoxStyle.YesNo, "Trends") = MsgBoxResult.Yes Then
                            Exit Do
                        End If
                    End If
                Else
                    'Check for required permissions.

                    'test overwrite ability to avoid problems with root temp folder.
                    If HasFilePermission(result.DocPath, bValRead, bValWrite) Then
                        'Eumeration root dir on client should be prompted and expected.
                        Exit Do 'Time to beat it
                    Else 'If modCommonAPI.HavePermission(DocFolder(0)) Then
                        MsgBox("You don't have necessary permissions for this folder.", MsgBoxStyle.Information, "Trends")
                        ' Clearing DocPath keeps the Do Until condition false, so the dialog opens
                        ' again.
                        result.DocPath = ""
                    End If 'If modCommonAPI.HavePermission(DocFolder(0)) Then
                End If
            Loop
        End If 'If ShowBrowse Then

        ' Error Message
        If String.IsNullOrEmpty(result.DocPath) Then
            ' The list is trimmed to the candidates the scan reached. Example: offline with slots
            ' 0 to 5 filled and none passing, the scan stops at slot 6, so i = 6 and slots 0 to 5
            ' stay for the message.
            Array.Resize(DocFolder, i) ' decrement last number
            ' Join puts each path in quotes on its own line, for example 'A' then 'B' on the next
            ' line.
            Dim sDocFolders As String = "'" & Join(DocFolder, "'" & vbNewLine & "'") & "'"
            result.status = DocFolderResultStatus.InvalidPath
            result.ErrorMessage = "Unable to write to the following path(s):" & vbNewLine & sDocFolders & vbNewLine & vbNewLine & "Please contact support at (800) 555-0100."
            ' Without this flag the caller only gets status InvalidPath and must check it.
            If RaiseErrorEmptyPath Then
                Err.Raise(vbObjectError + 2022, "modSettings.GetDocsFolder", "Unable to write to the following path(s):" & vbNewLine & sDocFolders & vbNewLine & vbNewLine & "Please contact support at (800) 555-0100.")
            End If
        End If

        GetDocsFolder = result

    End Function

    ''' <summary>
    ''' With neither flag set, any folder passes. With both set, both the read and write checks must
    ''' succeed. Otherwise only the requested permission is checked through HavePermission.
    ''' </summary>
    Private Function HasFilePermission(
        ByVal sPath As String,
        ByVal bValidateRead As Boolean,
        ByVal bValidateWrite As Boolean) As Boolean
        HasFilePermission = False

        If Not (bValidateRead Or bValidateWrite) Then
            'If no flags are specified, return true
            HasFilePermission = True
        ElseIf bValidateRead And bValidateWrite Then
            HasFilePermission = CBool(
                modCommonAPI.HavePermission(sPath, modCommonAPI.FilePermission.ReadPermission) And
                modCommonAPI.HavePermission(sPath, modCommonAPI.FilePermission.WritePermission))
        ElseIf bValidateRead Then
            HasFilePermission = modCommonAPI.HavePermission(sPath, modCommonAPI.FilePermission.ReadPermission)
        ElseIf bValidateWrite Then
            HasFilePermission = modCommonAPI.HavePermission(sPath, modCommonAPI.FilePermission.WritePermission)
        End If

    End Function


    ''' <summary>
    ''' Passes the dialog's owner window, title and starting folder on to modCommonAPI.
    ''' GetDocsFolder calls it with only the window, so the title and start path keep their empty
    ''' defaults.
    ''' </summary>
    Private Function BrowseForFolder(
        ByVal hwnd As Integer,
        Optional ByVal title As String = "",
        Optional ByVal startPath As String = "") As String

        BrowseForFolder = modCommonAPI.BrowseForFolder(hwnd, title, startPath)

    End Function

    ''' <summary>
    ''' Runs GetDocsFolder with several option combinations and keeps only the last DocPath. If the
    ''' final Treasury lookup succeeds, it deletes EXPEND.dat from that folder; otherwise it shows
    ''' the error message.
    ''' </summary>
    Private Function TestGetDocsFolder() As Object

        Dim sResult As String

        sResult = GetDocsFolder(ExportFileType.Treasury, ValidationOptions.OfflineWrite, InvalidPathOptions.NoPathInvalidOption, "").DocPath


        sResult = GetDocsFolder(ExportFileType.DirDep, ValidationOptions.OfflineWrite, InvalidPathOptions.ForceBrowse, "").DocPath

        sResult = GetDocsFolder(ExportFileType.OtherFileType, ValidationOptions.ReturnCloudInitDir, InvalidPathOptions.ShowBrowse Or InvalidPathOptions.RaiseErrorOnEmptyPath, "C:\").DocPath


        Dim result As DocFolderResult

        result = GetDocsFolder(ExportFileType.Treasury, ValidationOptions.OfflineWrite, InvalidPathOptions.NoPathInvalidOption, "")

        If result.status = DocFolderResultStatus.success Then
            sResult = result.DocPath & "EXPEND.dat"
            If System.IO.File.Exists(sResult) Then
                System.IO.File.Delete(sResult)
            End If 'If File exists, kill
        Else
            MsgBox(result.ErrorMessage, MsgBoxStyle.Information, "Trends")
        End If

        Return Nothing

    End Function

    ' Gets from db user settings table useraccount id for current user 
    Private Function GetUserAccountId() As Integer

        ' TableExistsUserAccount is read first so that the UserAccount table is created before the
        ' lookup script runs.
        Try
            If (Not TableExistsUserAccount) Then Throw New Exception("User account table does not exist, attempt to get setting aborted.")

            Dim SSQL As String

            ' The script finds the row matching domain and user name, inserts one if none exists,
            ' and returns the new identity from SCOPE_IDENTITY. The first call for a user
            ' therefore creates that user's account id.
            SSQL = "SET NOCOUNT ON " &
            "DECLARE @UserDomain varchar(120), @UserName varchar(60), @UserAccountId int " &
            "SELECT @UserDomain=?, @UserName=?, @UserAccountId=0 " &
            "SELECT @UserAccountId=UserAccountId FROM dbo.UserAccount ua WHERE ua.UserDomain=@UserDomain and ua.UserName=@UserName " &
            "SET @UserAccountId=ISNULL(@UserAccountId,0) " &
            "IF @UserAccountId=0 " &
            "BEGIN     " &
            "INSERT UserAccount(UserDomain, UserName) " &
            "SELECT @UserDomain, @UserName     " &
            "SELECT @UserAccountId=SCOPE_IDENTITY() " &
            "END " &
            "SELECT @UserAccountId as UserAccountID "

            ' Parameters are passed as a flat array of alternating name and value. The scalar
            ' result is converted through its string form to Int32.
            Return Convert.ToInt32(l_dataAccess.DBLookupValue(SSQL, New String() {"@UserDomain", UserDomain, "@UserName", UserName}, 30).ToString)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Creates User Settings table in the trends db
    Private Function CreateTable_UserSetting() As Boolean

        Try

            Dim SSQL As String

            ' The script creates the table only when OBJECT_ID finds none, so it can be run again
            ' safely. The schema has no unique key; one row per account, app, section and name is
            ' kept by SaveSettingDB's update-or-insert.
            SSQL = "IF OBJECT_ID('dbo.UserSetting', 'U') IS NULL " &
                   "    CREATE TABLE [dbo].[UserSetting]( " &
                   "           UserSettingId int IDENTITY(1,1) PRIMARY KEY NOT NULL, " &
                   "        UserAccountId int NOT NULL, " &
                   "            AppName varchar(50) NOT NULL, " &
                   "             SectionName varchar(120) Not NULL, " &
                   "        SettingName varchar(120) NOT NULL, " &
                   "        SettingValue varchar(512) NOT NULL) "

            l_dataAccess.ExecuteCommand(SSQL, Nothing, 30)
            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Creates User Account table in the trends db
    Private Function CreateTable_UserAccount() As Boolean

        Try
            Dim SSQL As String

            ' Same guarded creation as UserSetting. UserDomain and UserName here match the varchar
            ' sizes declared in GetUserAccountId's script.
            SSQL = "IF OBJECT_ID('dbo.UserAccount', 'U') IS NULL " &
                   "   CREATE TABLE UserAccount ( " &
                   "       UserAccountId int IDENTITY(1,1) PRIMARY KEY NOT NULL, " &
                   "       UserDomain varchar(120) NOT NULL, " &
                   "       UserName varchar(60) NOT NULL " &
                   "   ) "

            l_dataAccess.ExecuteCommand(SSQL, Nothing, 30)
            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Saves settings to database user settings table
    Public Sub SaveSettingDB(ByVal appName As String, ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)

        Try

            ' Off the cloud, this is a plain registry write. On the cloud it updates or inserts a
            ' row keyed by UserAccountId, appName, sectionName and settingName, so saving twice
            ' leaves one row.
            If Not IsOnCloud Then
                SaveSetting(appName, sectionName, settingName, settingValue)
            Else
                If (Not TableExistsUserSetting) Then Err.Raise(0, , "UserSetting table does not exist." & vbNewLine & " at GetSettingsDBConnection.")

                Dim l_dataAccess As New DataAccess, SSQL As String

                ' The parameters are copied into local variables first, and every later statement
                ' uses those local copies.
                SSQL = " DECLARE @UserAccountId_ int, @AppName_ varchar(50), @SectionName_ varchar(120), @SettingName_ varchar(120), @SettingValue_ varchar(512) " &
                    "SELECT @UserAccountID_ = @UserAccountId, @AppName_ = @AppName, " &
                    " @SectionName_ =  @SectionName, @SettingName_ = @SettingName, @SettingValue_ = @SettingValue " &
                    "IF EXISTS(select top 1 UserSettingId from UserSetting where UserAccountId=@UserAccountId_ and AppName=@AppName_ and SectionName=@SectionName_ and SettingName=@SettingName_) " &
                        "BEGIN" & vbNewLine &
                            "UPDATE us" & vbNewLine &
                                "SET us.SettingValue=@SettingValue_ " &
                                "FROM UserSetting us " &
                                "WHERE " &
                                "us.UserAccountId=@UserAccountId_ " &
                                "AND us.AppName=@AppName_ " &
                                " AND us.SectionName=@SectionName_ " &
                                " AND us.SettingName=@SettingName_" & vbNewLine &
                        "END" & vbNewLine &
                    "ELSE" & vbNewLine &
                        "BEGIN" & vbNewLine &
                            "INSERT UserSetting(UserAccountId, AppName, SectionName, SettingName, SettingValue)" & vbNewLine &
                            "SELECT @UserAccountId_, @AppName_, @SectionName_, @SettingName_, @SettingValue_" & vbNewLine &
                        "END"


                l_dataAccess.ExecuteCommand(SSQL, New String() {"@UserAccountId", UserAccountId.ToString, "@AppName", appName, "@SectionName", sectionName, "@SettingName", settingName, "@SettingValue", settingValue})
            End If

        Catch ex As Exception
            ' Any failure is rethrown as a new exception that keeps the original as its inner
            ' exception, with Err.Description added to the message.
            Throw New Exception("Error occured saving user settings. Description: " & Err.Description, ex)
        End Try

    End Sub

    ' Gets settings from database user settings table ot from local registry 
    Public Function GetSettingDB(ByVal appName As String, ByVal sectionName As String, ByVal settingName As String, Optional ByVal defaultValue As String = "") As String

        ' On the cloud, both the table check and the export check run before the query. A missing
        ' row, or any query exception, returns defaultValue; the exception is also shown in a
        ' message box.
        If Not IsOnCloud Then
            Return GetSetting(appName, sectionName, settingName, defaultValue)
        Else
            If (Not TableExistsUserSetting) Then Err.Raise(0, , "UserSetting table does not exist." & vbNewLine & " at GetSettingsDBConnection.")
            If (Not UserSettingsExported) Then Err.Raise(0, , "Attempts were made to retrieve user settings from database before they were saved" & vbNewLine & " at SaveSettingDB.")

            Dim result As String = Nothing

            Try

                Dim SSQL As String

                SSQL = "SELECT SettingValue FROM dbo.UserSetting WHERE UserAccountId = @AccID AND AppName = @AppName AND SectionName = @SecName AND SettingName= @SettingName "

                Dim rs As System.Data.DataTableReader = l_dataAccess.GetDataTable(SSQL, New String() {"@AccID", UserAccountId.ToString, "@AppName", appName, "@SecName", sectionName, "@SettingName", settingName}).CreateDataReader
                ' Only the first matching row is read. Duplicate rows would not be seen.
                If (rs.Read) Then
                    result = rs("SettingValue").ToString
                Else
                    result = defaultValue
                End If

            Catch ex As Exception
                result = defaultValue
                MsgBox(ex.ToString)
            End Try

            Return result
        End If
    End Function

    ' Deletes setting in db user settings table 
    Public Sub DeleteSettingDB(ByVal appName As String, ByVal sectionName As String, ByVal settingName As String)

        Try

            ' On the cloud this checks the exported flag but not the table flag before deleting.
            ' Off the cloud it deletes the registry value.
            If Not IsOnCloud Then
                DeleteSetting(appName, sectionName, settingName)
            Else
                If (Not UserSettingsExported) Then Err.Raise(0, , "Attempts were made to retrieve user settings from database before they were saved" & vbNewLine & " at SaveSettingDB.")

                Dim SSQL As String

                SSQL = "DELETE FROM dbo.UserSetting" &
                    " WHERE UserAccountId=?" &
                    "    AND AppName=? " &
                    "    AND SectionName=? " &
                    "    AND SettingName=? "


                l_dataAccess.ExecuteCommand(SSQL, New String() {"@UserAccountId", UserAccountId.ToString, "@AppName", appName, "@SectionName", sectionName, "@SettingName", settingName}, 30)
            End If

        Catch ex As Exception
            Throw (ex)
        End Try

    End Sub

    ' Saves user setting to  XmlSettings.XML  or local registry
    ' While in QA we manually can prepare XmlSettings.XML with server name entries
    Public Sub SaveSettingXml(ByVal appName As String, ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)

        Try

            If Not IsOnCloud Then
                SaveSetting(appName, sectionName, settingName, settingValue)
            Else
                Dim xdoc As System.Xml.XmlDocument = GetSettingsDoc(SettingsPath())

                Dim root As System.Xml.XmlNode = xdoc.SelectSingleNode("//root/settings")
                ' FixSettingName makes "servername" and "ServerName" resolve to the same element.
                ' Other names are matched exactly, with case, by the XPath comparison.
                Dim node_path As String = "//root/settings" & "/setting[@appName='" & appName & "' and @sectionName='" & sectionName & "' and @settingName='" & FixSettingName(settingName) & "']"
                Dim node As System.Xml.XmlNode = xdoc.SelectSingleNode(node_path)

                Dim xatr As System.Xml.XmlAttribute

                If (node Is Nothing) Then
                    node = xdoc.CreateElement("setting")

                    xatr = xdoc.CreateAttribute("appName")
                    xatr.Value = appName
                    node.Attributes.SetNamedItem(xatr)

                    xatr = xdoc.CreateAttribute("sectionName")
                    xatr.Value = sectionName
                    node.Attributes.SetNamedItem(xatr)

                    xatr = xdoc.CreateAttribute("settingName")
                    xatr.Value = FixSettingName(settingName)
                    node.Attributes.SetNamedItem(xatr)
                End If

                ' SetNamedItem replaces any existing settingValue attribute, so the element keeps
                ' one value.
                xatr = xdoc.CreateAttribute("settingValue")
                xatr.Value = settingValue
                node.Attributes.SetNamedItem(xatr)

                ' An existing element is already a child of the settings node. AppendChild moves
                ' it to the end, so the save does not create a second copy.
                root.AppendChild(node)

                ' Taking the last backslash-separated part, "Settings.XML", out of the path leaves
                ' its folder, which is created before the save.
                Dim path As String = SettingsPath.Replace(SettingsPath.Split("\").Last(), "")
                If Not System.IO.Directory.Exists(path) Then
                    System.IO.Directory.CreateDirectory(path)
                End If

                xdoc.Save(SettingsPath)
                xdoc = Nothing
            End If

        Catch ex As Exception
            Err.Raise(Err.Number, , Err.Description & vbNewLine & " at SaveSettingXml.")
        End Try
    End Sub

    ' Gets user setting from  XmlSettings.XML or local registry
    ' While in QA we manually can prepare XmlSettings.XML with server name entries
    Public Function GetSettingXml(ByVal appName As String, ByVal sectionName As String, ByVal settingName As String, Optional ByVal defaultValue As String = "") As String

        Dim result As String = Nothing

        Try

            If Not IsOnCloud() Then
                Return GetSetting(appName, sectionName, settingName, defaultValue)
            Else
                Dim xdoc As System.Xml.XmlDocument = GetSettingsDoc(SettingsPath())

                Dim root As System.Xml.XmlNode = xdoc.SelectSingleNode("//root/settings")
                Dim node_path As String = "//root/settings" & "/setting[@appName='" & appName & "' and @sectionName='" & sectionName & "' and @settingName='" & FixSettingName(settingName) & "']"
                Dim node As System.Xml.XmlNode = xdoc.SelectSingleNode(node_path)

                If (node Is Nothing) Then
                    result = defaultValue
                Else
                    result = node.Attributes.GetNamedItem("settingValue").Value
                End If

                xdoc = Nothing

            End If

        Catch ex As Exception
            ' Failures are raised again with the method name and Err.Source added to the
            ' description.
            Err.Raise(Err.Number, , Err.Description & vbNewLine & " at GetSettingXml. in " & Err.Source)
            Return String.Empty
        End Try

        GetSettingXml = result

    End Function

    ' Deletes user setting from  XmlSettings.XML or local registry
    Public Function DeleteSettingXml(ByVal settingsPath As String, ByVal appName As String, ByVal sectionName As String, ByVal settingName As String) As Boolean

        Try

            If Not IsOnCloud() Then DeleteSetting(appName, sectionName, settingName)

            Dim xDoc As System.Xml.XmlDocument = GetSettingsDoc(settingsPath)

            Dim root As System.Xml.XmlNode = xDoc.SelectSingleNode("//root/settings")
            Dim node_path As String = "//root/settings" & "/setting[@appName='" & appName & "' and @sectionName='" & sectionName & "' and @settingName='" & FixSettingName(settingName) & "']"
            Dim node As System.Xml.XmlNode = xDoc.SelectSingleNode(node_path)

            If (Not node Is Nothing) Then
                root.RemoveChild(node)
                xDoc.Save(settingsPath)
            End If

            xDoc = Nothing
            Return True

        Catch ex As Exception
            Err.Raise(Err.Number, , Err.Description & vbNewLine & " at DeleteSettingXml.")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A missing file gives an in-memory skeleton with an empty settings element; the file itself
    ''' is only written when a caller saves it. Setting XmlResolver to Nothing stops the document
    ''' from loading any external resource it references.
    ''' </summary>
    Private Function GetSettingsDoc(ByVal settingsPath As String) As System.Xml.XmlDocument

        Dim xdoc As New System.Xml.XmlDocument()
        xdoc.PreserveWhitespace = True
        xdoc.XmlResolver = Nothing

        If (System.IO.File.Exists(settingsPath)) Then
            ' PreserveWhitespace, set above, keeps the file's existing indentation when it is
            ' loaded and saved again.
            xdoc.Load(settingsPath)
        Else
            '
            ' Create new "setting" file
            '
            Dim doc As String = String.Format("<?xml version=""1.0"" encoding=""UTF-16""?>{0}<root>{0}{1}<settings>{0}{1}</settings>{0}</root>", ControlChars.CrLf, ControlChars.Tab)
            xdoc.LoadXml(doc)
        End If

        Return xdoc

    End Function

    ' Exports user setting from local registry into db user settings table 
    Private Function ExportUserSettings() As Boolean

        If Not IsOnCloud Then
            Dim i As Integer, Settings As String(,), SettingName As String
            ' Loop through each entry in the registry under "Trends"
            Try
                For Each sec As String In TrendsRegSections()
                    ' GetAllSettings returns a two-column array of name and value, or Nothing for
                    ' an empty or missing section. The Nothing check skips those sections.
                    Settings = GetAllSettings("Trends", sec)
                    If Not Settings Is Nothing Then
                        For i = LBound(Settings) To UBound(Settings)
                            SettingName = Settings(i, 0)
                            If (Not DoStoreInXml(SettingName)) Then
                                SaveSettingDB("Trends", sec, SettingName, Settings(i, 1))
                            End If
                        Next 'i 
                    End If 'Not Settings Is Nothing
                Next

                ' Mark settings as exported
                SaveSettingXml("Trends", "User" & UserAccountId.ToString, "Exported", "True")

                Return True

            Catch ex As Exception
                Err.Raise(Err.Number, , Err.Description & vbNewLine & " at ExportUserSettings.")

                Return False

            End Try
        Else
            '
            ' No need to export for cloud users
            '
            Return True
        End If


    End Function

    ''' <summary>
    ''' Compares names without regard to case. On a match it also rewrites the caller's variable
    ''' (ByRef) to the listed casing, for example "servername" becomes "ServerName".
    ''' </summary>
    Public Function DoStoreInXml(ByRef settingName As String) As Boolean
        DoStoreInXml = False
        For Each sName As String In XmlSettingNames()
            If (LCase(sName) & "") = (LCase(settingName) & "") Then
                DoStoreInXml = True
                settingName = sName
                Return DoStoreInXml
            End If
        Next
    End Function

    ''' <summary>
    ''' Uses DoStoreInXml only for its ByRef rewrite. Listed names come back in canonical casing and
    ''' all others come back unchanged, so the XML attribute and its lookups agree.
    ''' </summary>
    Public Function FixSettingName(ByVal settingName As String) As String
        DoStoreInXml(settingName)
        Return settingName
    End Function

    ''' <summary>
    ''' Builds an identity transform: the template copies every attribute and node unchanged, and
    ''' the output setting asks for indented XML.
    ''' </summary>
    Private Function GetStyleSheet() As System.Xml.XmlDocument

        ' transform stylesheet
        Dim doc As String = "<xsl:stylesheet" & vbNewLine
        doc += "  xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""" & vbNewLine
        doc += "  version=""1.0"">" & vbNewLine & vbNewLine
        doc += "<xsl:output method=""xml"" indent=""yes""/>" & vbNewLine & vbNewLine
        doc += "<xsl:template match=""@* | node()"">" & vbNewLine
        doc += "  <xsl:copy>" & vbNewLine
        doc += "    <xsl:apply-templates select=""@* | node()""/>" & vbNewLine
        doc += "  </xsl:copy>" & vbNewLine
        doc += "</xsl:template>" & vbNewLine & vbNewLine
        doc += "</xsl:stylesheet>"

        Dim result As New System.Xml.XmlDocument()
        result.XmlResolver = Nothing
        result.LoadXml(doc)

        Return result

    End Function

    ''' <summary>
    ''' Marking this Obsolete with True makes any call a compile error.
    ''' </summary>
    <Obsolete("Use .Net to create a path instead.", True)>
    Public Sub MkPath(ByVal sPath As String)

        Dim x As Integer
        Dim psubpath() As String
        Dim p As Object = ""

        ' Builds the path one segment at a time, creating each missing prefix. "C:\a\b" tries
        ' "C:\", then "C:\a\", then "C:\a\b\".
        psubpath = Split(sPath, "\")
        For x = LBound(psubpath) To UBound(psubpath)
            p = p & psubpath(x) & "\"
            ' Leaves out the prefixes "\\" and "\\server\" of a UNC path, which cannot be created.
            ' For "\\server\", Split gives four parts, so UBound is 3.
            If Not (p = "\\" Or Left(p, 2) = "\\" And UBound(Split(p, "\")) = 3) Then
                If String.IsNullOrEmpty(Dir(p, vbDirectory)) Then
                    MkDir(p)
                End If
            End If
        Next

    End Sub

End Module
