' Starts the Trends workstation: the form's Load reads saved settings, looks up the school's
' record and server path in SYS_INFO, and, when the school's .cmp file is on the server and the
' workstation is not on the cloud, brings local files up to date from the server's autoupdate
' folder. The update pass runs CheckFileDates over three server subfolders in turn and copies each
' file whose write time differs from the local one by two minutes or more. It then moves the work
' directory's .ocx, .dll and .tlb files into its bin folder. GetSchoolInfo must run first because
' it sets ServerDir, from which every server path is built, and it reports failure through
' NoServerPath and NoConnect, which Load checks afterwards.
Imports System.ComponentModel
Imports System.IO

Friend Class TrendsExe
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Holds the TrendsUpdate setting as read at load; the shown code only assigns it.
	''' </summary>
	Private UpdateTrends As Boolean
	''' <summary>
	''' Running count of server files visited by CheckFileDates. It is never reset, so it keeps
	''' growing across all three folders of one update pass.
	''' </summary>
	Private FileCtr As Integer
	''' <summary>
	''' Set when the server path is unusable, so that Load can stop, since Application.Exit does not
	''' end the method that calls it.
	''' </summary>
	Private NoServerPath As Boolean
	
	
	''' <summary>
	''' Executables takes every file into WrkDir, System takes only .ocx/.dll/.tlb into winSysDir,
	''' and custrpt goes into its own subfolder. The bin move comes last so that dlls just copied
	''' into WrkDir end up in bin.
	''' </summary>
	Private Sub TrendsUpdate()
		
		WriteLog(2100, "TrendsExe.TrendsUpdate()", "Checking for updates from the server.")

        ' File.Copy does not create folders, so custrpt must exist before its files are copied
        ' into it.
        If Directory.Exists(WrkDir & "custrpt\") = False Then Directory.CreateDirectory(WrkDir & "custrpt\")

		Label1.Text = "Checking for Updates ....."
		System.Windows.Forms.Application.DoEvents()
		
		CheckFileDates("Executables" & "\", WrkDir, 0)
		CheckFileDates("System" & "\", winSysDir, 1)
		CheckFileDates("custrpt" & "\", WrkDir & "custrpt\", 0)

        compareWorkDirectoryBinFiles()
		
	End Sub

    ''' <summary>
    ''' Copies every .ocx, .dll and .tlb in WrkDir into WrkDir\bin and then deletes each
    ''' work-directory file whose name is found in bin, so the net effect is a move. Failures are
    ''' logged per file and do not stop the loops.
    ''' </summary>
    Private Sub compareWorkDirectoryBinFiles()
        Dim NbrOfFilesCopied As Short ' loads 
        Dim NbrOfFilesDel As Short 'cleans and deletes
        Dim sBinDir As String = Path.Combine(WrkDir, "bin")

        Dim diBin = New DirectoryInfo(sBinDir)
        Dim IEfoBin = From f As FileInfo In diBin.GetFiles().Cast(Of FileInfo)() Where (f.Extension = ".ocx" OrElse f.Extension = ".dll" OrElse f.Extension = ".tlb") Order By f.Name Select f

        Dim di = New DirectoryInfo(WrkDir)
        Dim IEfo = From f As FileInfo In di.GetFiles().Cast(Of FileInfo)() Where (f.Extension = ".ocx" OrElse f.Extension = ".dll" OrElse f.Extension = ".tlb") Order By f.Name Select f

        For Each file In IEfo
            Try
                ' Overwrite is on so that an older bin copy is replaced.
                System.IO.File.Copy(file.FullName, Path.Combine(WrkDir, "bin", file.Name), True)
                NbrOfFilesCopied += 1
            Catch ex As Exception
                WriteLog(2100, "TrendsExe.compareWorkDirectoryBinFiles()", $"Issue with updating file: {file.FullName & vbNewLine & vbNewLine & ex.Message}")
            End Try

        Next

        WriteLog(2100, "TrendsExe.compareWorkDirectoryBinFiles()", "Files moved to bin directory: " & NbrOfFilesCopied)

        Dim sFileName As String


        ' This bin listing is taken after the copy loop, so files copied just now are in it;
        ' GetFiles runs when the query is built here.
        Dim diBin1 = New DirectoryInfo(sBinDir)

        ' work directory interface with data to find filenames
        Dim IefoBinIf = From f As FileInfo In diBin1.GetFiles().Cast(Of FileInfo)() Where (f.Extension = ".ocx" OrElse f.Extension = ".dll" OrElse f.Extension = ".tlb") Order By f.Name


        ' delete files in work directory.
        For Each file In IEfo
            Try
                sFileName = file.Name
                For Each f In IefoBinIf
                    ' Deletion depends only on a same-named file being in bin, not on whether this
                    ' pass's copy of that file succeeded.
                    If sFileName = f.Name Then  ' file found in other directory as well (assume bin)
                        System.IO.File.Delete(file.FullName)
                        NbrOfFilesDel += 1
                    End If
                Next
            Catch ex As Exception
                WriteLog(2100, "TrendsExe.compareWorkDirectoryBinFiles()", $"Issue with Cleaning file: {file.FullName & vbNewLine & vbNewLine & ex.Message}")
            End Try

        Next

        WriteLog(2100, "TrendsExe.compareWorkDirectoryBinFiles()", "Files cleaned out of work directory: " & NbrOfFilesDel)

    End Sub
	
	''' <summary>
	''' Pattern 1 takes only .ocx, .dll and .tlb files; any other value takes every file. SubFolder
	''' must end in a backslash.
	''' </summary>
	Private Sub CheckFileDates(ByRef SubFolder As String, ByRef WorkingDir As String, ByVal Pattern As Integer)
		'----------------------------------------------------------------------------------------
		'This sub compares the dates from files in both server and local directories. 
		'----------------------------------------------------------------------------------------
		
		Dim Workstation_file_date As Date 'Last Modified Date From The Files On The Workstation
		Dim Server_file_date As Date 'Last Modified Date From The Files On The Server
		Dim LocalPath As String
		Dim serverFolder As String
		Dim fileNames As Object
		Dim FileCount As Integer
		
		' SubFolder ends in a backslash, so serverFolder does too, which the File.Exists
		' concatenation below relies on.
		serverFolder = Path.Combine(ServerDir, "autoupdate", SubFolder)
        If Pattern = 1 Then
            Dim directory = New DirectoryInfo(serverFolder)
            ' GetFiles runs here, outside the Try below, so a missing server folder throws out of
            ' this method and is reported by Load's handler.
            fileNames = From f As FileInfo In directory.GetFiles().Cast(Of FileInfo)() Where (f.Extension = ".ocx" OrElse f.Extension = ".dll" OrElse f.Extension = ".tlb") Order By f.Name Select f
        Else
            Dim directory = New DirectoryInfo(serverFolder)
            fileNames = From f As FileInfo In directory.GetFiles().Cast(Of FileInfo)() Order By f.Name Select f
        End If

        ' FileCount is the progress bar's denominator. With zero files the loop below never runs,
        ' so there is no division by zero.
        For Each file As FileInfo In fileNames
            FileCount = FileCount + 1
        Next

        Try
			WriteLog(2100, "TrendsExe.CheckFileDates()", "Checking file dates from serverpath=" & SubFolder)

            If Strings.Right(WorkingDir, 1) <> "\" Then
                WorkingDir = WorkingDir & "\"
            End If

            For Each File As FileInfo In fileNames

                Try
                    Dim localFileExists As Boolean = True
                    ' Counted before any file is skipped, so skipped files still advance the
                    ' progress bar.
                    FileCtr += 1

                    ' Plain concatenation works only because SubFolder ends in a backslash, which
                    ' makes serverFolder end in one too.
                    If System.IO.File.Exists(serverFolder & File.Name) Then

                        ' menus.mdb is copied by Load instead; both names are matched
                        ' case-insensitively.
                        If LCase(File.Name) <> "menus.mdb" And LCase(File.Name) <> "cmdmod.exe" Then
                            Label1.Text = "Status: Checking - " & File.Name
                            System.Windows.Forms.Application.DoEvents()

                            Dim localFile As FileInfo = Nothing
                            ' Because FileCtr carries over between folders, later folders
                            ' overshoot. With 10 Executables files followed by a System folder of
                            ' 4, the first System file gives Int(11 / 4 * 100) = 275, so the bar
                            ' keeps its last value.
                            If Int(FileCtr / FileCount * 100) < 101 Then
                                pbLoading.Value = CInt(Int(FileCtr / FileCount * 100))
                            End If

                            System.Windows.Forms.Application.DoEvents()

                            ' An Executables dll is compared against its bin copy but copied into
                            ' WorkingDir below; compareWorkDirectoryBinFiles then moves it into
                            ' bin.
                            LocalPath = AppendLocalSubfolder(WorkingDir, SubFolder, File.Name)

                            If System.IO.File.Exists(LocalPath) Then
                                localFile = My.Computer.FileSystem.GetFileInfo(LocalPath)
                                ' Clears read-only and other attributes so that the overwriting
                                ' copy below can replace the file.
                                System.IO.File.SetAttributes(LocalPath, IO.FileAttributes.Normal)
                                Workstation_file_date = localFile.LastWriteTime
                            Else
                                localFileExists = False
                            End If

                            Server_file_date = File.LastWriteTime
                            ' When there is no local file, Workstation_file_date still holds the
                            ' previous file's date or the Date default, so the decision rests on
                            ' localFileExists.
                            Dim file_time_difference As System.TimeSpan = Server_file_date.Subtract(Workstation_file_date)
                            ' TimeSpan parts carry the sign, so any gap under 2 minutes either way
                            ' counts as equal: server 10:00:00 against workstation 09:58:30 gives
                            ' Minutes 1 and no copy, 10:03 against 10:00 gives 3 and a copy, and so
                            ' does a workstation file newer by 2 minutes or more.
                            If file_time_difference.Hours = 0 And file_time_difference.Days = 0 And (file_time_difference.Minutes = 0 Or Math.Abs(file_time_difference.Minutes) < 2) And localFileExists = True Then
                                ' Making the dates equal makes the next test treat the file as
                                ' unchanged.
                                Server_file_date = Workstation_file_date
                            End If

                            If Server_file_date <> Workstation_file_date Or localFileExists = False Then
                                ' trends.exe is never overwritten here. The flag is read and reset
                                ' to False at the start of the next Load.
                                If LCase(File.Name) = LCase("trends.exe") Then
                                    SaveSettingDB("Trends", "Settings", "TrendsUpdate", True)
                                Else
                                    System.IO.File.Copy(File.FullName, Path.Combine(WorkingDir, File.Name), True)

                                    System.Windows.Forms.Application.DoEvents()
                                    If IsSystemFile(SubFolder, File.Name) Then
                                        ' Shell returns without waiting for regsvr32, and /s
                                        ' suppresses its dialogs. Only System files are
                                        ' registered, from winSysDir, whose path is expected to
                                        ' end in a backslash.
                                        Shell(winSysDir & "regsvr32.exe /s """ & WorkingDir & File.Name & """")
                                    End If
                                End If
                            End If
                        End If

                    End If

                Catch ex As Exception
                    ' A failure on one file is logged, and the loop goes on with the next one.
                    WriteLog(2100, "TrendsExe.CheckFileDates()", $"Issue with updating file: {File.Name & vbNewLine & vbNewLine & ex.Message}")
                End Try

            Next
			
			
        Catch ex As Exception
            WriteLog(2100, "TrendsExe.CheckFileDates()", ex.Message)
        End Try
		
	End Sub

    ''' <summary>
    ''' Returns True only for a SubFolder of "system\" in any case. The Executables branch gives
    ''' False just like the fallback, so the file name never changes the result.
    ''' </summary>
    Private Function IsSystemFile(ByVal SubFolder As String, ByRef FileName As String) As Boolean

        If LCase(SubFolder) = "executables" & "\" And (LCase(Strings.Right(FileName, 3)) = "ocx" Or LCase(Strings.Right(FileName, 3)) = "dll") Then
            IsSystemFile = False
        ElseIf LCase(SubFolder) = "system" & "\" Then
            IsSystemFile = True
        Else

            IsSystemFile = False
        End If

    End Function


    ''' <summary>
    ''' LCase makes "X.DLL" match, and InStr finds ".dll" anywhere in the name, so "x.dll.config"
    ''' from Executables is also placed under bin.
    ''' </summary>
    Private Function AppendLocalSubfolder(ByVal WorkingDir As String, ByVal SubFolder As String, ByRef FileName As String) As String

        'dll files are moved down to "bin" in local dir. This solved the issue with prog being
        'unable to update .dll files due to file access perms.
        If LCase(SubFolder) = "executables" & "\" And InStr(1, LCase(FileName), ".dll") > 0 Then
            AppendLocalSubfolder = WorkingDir & "bin\" & FileName
        Else
            AppendLocalSubfolder = WorkingDir & FileName
        End If
    End Function

    Private Sub GetSchoolInfo()

        Try
            ' GetServer is called only when no server has been chosen yet.
            If SelServer = "" Then GetServer()
            WriteLog(2100, "TrendsExe.GetSchoolInfo()", "Attempting connection to server=" & SelServer)

            Using da = New DataAccess

                SSQL = "SELECT * FROM SYS_INFO"

                Using dr = da.GetDataTable(SSQL, Nothing).CreateDataReader()
                    ' Only the first row is read. With no rows, ServerPath keeps the value Load
                    ' read from the saved settings.
                    If dr.Read Then
                        school_id = dr("sysi_id_num").ToString
                        ServerPath = dr("sysi_database_Path").ToString
                        ServerName = dr("SYSI_Server_Name").ToString
                        g_Lng_SysIdNum = Val(school_id)
                    End If
                End Using

                ' NoConnect is only ever set here, never cleared; Load checks it once this method
                ' returns.
                If da.l_ServiceConnected = False Then
                    NoConnect = True
                End If

            End Using


            If ServerPath = "" Or Not Directory.Exists(ServerPath) Then
                MsgBox($"The Server Path Is Not Shared Correctly Or Cannot Be Found! {vbCrLf & vbCrLf} Please Contact Your System Administrator For Further Assistance.", MsgBoxStyle.Critical, "Trends.exe - GetSchoolInfo")
                ' Application.Exit does not stop this method, so the flag and Return are what let
                ' Load stop.
                Application.Exit()
                NoServerPath = True
                Return
            End If

            ' ServerDir is overwritten with ServerPath below, so in the end it holds the database
            ' path with a trailing backslash.
            If Strings.Right(ServerDir, 1) <> "\" Then ServerDir = ServerDir & "\"
            If Strings.Right(ServerPath, 1) <> "\" Then ServerPath = ServerPath & "\"

            'write the settings for later use by Trends
            SaveSettingDB("Trends", "Settings", "School_ID", school_id)

            SaveSettingXml("Trends", "Settings", "ServerNM", ServerName & "")

            SaveSettingDB("Trends", "Settings", "ServerPath", ServerPath)
            ' Load's menus.mdb copy and CheckFileDates both build their server paths from
            ' ServerDir.
            ServerDir = ServerPath

        Catch ex As Exception

            ' After this handler, Load carries on: NoServerPath stays False, and the settings
            ' dialog lets the user correct the connection first.
            errorMark = "8c"
            WriteLog(2100, "TrendsExe.GetSchoolInfo()", "Mark=" & errorMark & "; " & ex.Message)
            GetServer()
            DBSettingsFrm.ShowDialog()
            DBSettingsFrm.Close()
            Application.DoEvents()

        End Try
			
    End Sub
	
	
	''' <summary>
	''' Loads the saved settings, shows the form, resolves the server through GetSchoolInfo, and
	''' then either updates from the server or, when the school file is missing, offers to run the
	''' updater. Any exception ends in a message giving the last errorMark.
	''' </summary>
	Private Sub TrendsExe_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
				
        Dim field As Short
        Dim lockFile As String
			
        Try

            ' errorMark records how far Load got and is shown in the error message in the handler.
            errorMark = "3"
            school_id = GetSettingDB("Trends", "Settings", "School_ID", "")
            UpdateTrends = CBool(GetSettingDB("Trends", "Settings", "TrendsUpdate", CStr(False)))
            ServerPath = GetSettingDB("Trends", "Settings", "ServerPath", "")
            ' The flag is cleared right after it is read, so it acts only once per set.
            SaveSettingDB("Trends", "Settings", "TrendsUpdate", CStr(False))
            ServerDir = ServerPath
            g_Lng_SysIdNum = Val(school_id)
            ' Showing the form and pumping events makes it visible before the slow server work
            ' starts.
            Show()
            Application.DoEvents()

            If IsOnCloud = True And System.IO.Directory.Exists("c:\WrkStaTemp") Then
                ' server path is not being set - delete temp directory so it will and the next load will connect to it
                Directory.Delete("c:\WrkStaTemp", True)
            End If

            GetSchoolInfo()
            ' The server path's message has been shown, and the application is exiting.
            If NoServerPath Then Return

            errorMark = "4b"
            If NoConnect Then
                MsgBox("A Connection To The Trends Database Could Not Be Established!" & vbNewLine & vbNewLine & "Please Contact Your System Administrator For Furthur Assistance!", MsgBoxStyle.Critical, "Trends.Exe - Load()")
                Application.Exit()
                Return
            End If


            If Not IsOnCloud Then
                Label1.Text = "Updating Menus.mdb"
                WriteLog(2100, "TrendsExe.Form_Load()", "Attempting to copy Menus.mdb and license file from server.")
                ' Plain concatenation relies on the trailing backslash GetSchoolInfo gives
                ' ServerDir.
                File.Copy(ServerDir & "autoupdate\menus.mdb", WrkDir & "menus.mdb", True)
                errorMark = "5b"
            End If

            'check the autoupdate folder for the correct school file
            ' Ticket No 21341

            Dim SerHLM2123dir = System.IO.Path.Combine(ServerPath, "Autoupdate", "Schol" & Strings.Right("000" & school_id, 3) & ".cmp")

            ' The name pads school_id to three digits: "7" gives Schol007.cmp, and "1234" keeps
            ' only its last three digits, giving Schol234.cmp.
            If System.IO.File.Exists(SerHLM2123dir) = True Then
                If Not IsOnCloud Then

                    ' DoMDBConnect = 1 selects TrendsMDBUpdate; any other value runs the file-date
                    ' update.
                    If DoMDBConnect = 1 Then
                        TrendsMDBUpdate()
                    Else
                        TrendsUpdate()
                    End If

                End If


                ' FileClose with no arguments closes every file opened with FileOpen.
                FileClose()
                SchoolFileExist = True
                errorMark = "6b"
            Else
                If Not IsOnCloud Then
                    Label1.Text = "School License File Not Found"
                    field = MsgBox($"To Continue, You Must Run Auto-Update{vbCrLf}From Any Workstation With Access To The Internet.{vbCrLf & vbCrLf}Would You Like To Run It Now From This Computer?", MsgBoxStyle.YesNo, "Trends.exe")
                    ' On Yes with authorization, the UpdateClient.Build file is deleted and an
                    ' UpdateClass is constructed. Without authorization, Load returns before its
                    ' closing log, and a No answer falls through to it.
                    If field = MsgBoxResult.Yes Then
                        Dim unlockForm As New frmUnlock()
                        unlockForm.ShowDialog()

                        If unlockForm.Authorized Then
                            lockFile = Path.Combine(WrkDir, "UpdateClient.Build")
                            If File.Exists(lockFile) Then
                                File.Delete(lockFile)
                            End If
                            Updating = True
                            Dim updater As New UpdateClass()
                        Else
                            Return
                        End If
                    End If
                End If
            End If
				
            errorMark = "11"
            WriteLog(2100, "TrendsExe.Form_Load()", "Preparing to exit Load event with Mark=" & errorMark)
        Catch ex As Exception
            ' Reports any exception from the steps above, including a missing server update
            ' folder, with the last mark reached.
            MsgBox($"An error has occured during load. {vbCrLf & vbCrLf} Error Message: {ex.Message & vbCrLf} Mark={errorMark}")
            WriteLog(2100, "TrendsExe.Form_Load()", $"An error has occured during load. {vbCrLf & vbCrLf} Error Message: {ex.Message & vbCrLf}Mark={errorMark}")
        End Try
			
    End Sub
End Class
