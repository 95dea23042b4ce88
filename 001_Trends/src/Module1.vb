' Launches the desktop program. Main closes a fixed list of helper processes in the current
' session, resolves the server name, shows the main form and, unless an update marker file is
' present, starts TrendsBar.Exe and exits. Shared module fields carry state between these steps,
' above all WrkDir, which Main must set before GetServer, WriteLog or StartTrendsBar run because
' each builds paths from it. errorMark records how far Main got, so the error message and the log
' can name the stage. WriteLog appends fixed-width lines to an events log in WrkDir.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Environment
Imports System.Diagnostics
Imports System.Reflection

Module Module1
    ''' <summary>
    ''' Stage marker ("a1", "a2") set as Main advances; both the error box and the log include it.
    ''' </summary>
    Public errorMark As String
    Public NoConnect As Boolean = False
    Public winSysDir As String = GetFolderPath(SpecialFolder.SystemX86) 'Holds name of user's Windows\System directory.
    Public school_id As String 'Holds Current DB Connection school_id.
    Public ServerPath As String
    Public ServerName As String
    Public ServerDir As String
    Public SchoolFileExist As Boolean
    Public SelServer As String
    Public SSQL As String
    Public g_Lng_SysIdNum As Integer
    Public MainMenuDir As String
    ''' <summary>
    ''' Application folder; Main gives it a trailing backslash, so later code can append file names
    ''' directly.
    ''' </summary>
    Public WrkDir As String
    Public Updating As Boolean

    Private Sub Killprocesses()
        Dim myprocesses() As Process, myprocess As Process
        Dim proc As Integer
        Dim ProcesstoKill(7) As String
        ProcesstoKill(0) = "TrendsBar"
        ProcesstoKill(1) = "MainMenuProxy"
        ProcesstoKill(2) = "0525CYBELIO"
        ProcesstoKill(3) = "MainMenu"
        ProcesstoKill(4) = "TrendsDskUtilty"
        ProcesstoKill(5) = "CYBELIO Server Client"
        ProcesstoKill(6) = "CYBELIO OCAS Wizard"
        ProcesstoKill(7) = "UpdateClient"
        ' Goes through each of the eight names and gathers the running processes with that name.
        For proc = 0 To UBound(ProcesstoKill, 1)
            myprocesses = Process.GetProcessesByName(ProcesstoKill(proc))

            ' Only processes in this process's own session are killed, so other users' sessions on
            ' the same machine keep running. A failed Kill, such as on a process that has already
            ' exited, is ignored so the loop continues.
            For Each myprocess In myprocesses.Where(Function(p) p.SessionId = Process.GetCurrentProcess.SessionId)
                Try
                    myprocess.Kill()
                Catch ex As Exception
                End Try
            Next
        Next proc
    End Sub
    ''' <summary>
    ''' Reads the server name from the XML settings. Only when that is empty does it fall back to
    ''' the first line of ServerName.txt, save a non-blank value to the settings and delete the
    ''' file, so the text file is consumed once.
    ''' </summary>
    Public Sub GetServer()
        Dim textFile As String
        textFile = Path.Combine(WrkDir, "ServerName.txt")
        SelServer = GetSettingXml("Trends", "Settings", "ServerName", "")
        'Get Server name from ServerName.txt file
        If SelServer = "" Then
            If File.Exists(textFile) Then
                Using reader As New StreamReader(File.Open(textFile, FileMode.Open))
                    Dim lineOfText = reader.ReadLine()
                    If Trim(lineOfText) <> "" Then
                        SelServer = lineOfText
                        SaveSettingXml("Trends", "Settings", "ServerName", lineOfText)
                    End If
                End Using
                ' Runs after the Using block has closed the reader, since the file cannot be
                ' deleted while it is still open.
                File.Delete(textFile)
            End If
        End If
    End Sub

    Public Sub Main()
        Dim watch As Stopwatch = New Stopwatch()
        watch.Start()
        Try
            ' Only "-exitatmainlogin" (in any case) is kept from the command line; it is copied
            ' into arguments and later forwarded to TrendsBar.
            Dim strCmdArgs() As String = Command.Split()
            Dim argstr As String
            Dim i, j As Short
            Dim arguments(10) As String
            For i = 0 To UBound(strCmdArgs)
                If LCase(strCmdArgs(i)) = "-exitatmainlogin" Then
                    arguments(j) = strCmdArgs(i)
                    j += 1
                End If
            Next i
            errorMark = "a1"
            WrkDir = My.Application.Info.DirectoryPath
            argstr = "> > > Executing from directory: " + WrkDir
            ' WriteLog accepts WrkDir with or without the trailing backslash, so logging here
            ' before the backslash is added works.
            WriteLog(2000, "TrendsExe.Sub Main()", argstr)
            DoMDBConnect = Val(GetSettingDB("Trends", "Settings", "mdbconnect", 0))

            Killprocesses()
            If Microsoft.VisualBasic.Right(WrkDir, 1) <> "\" Then
                WrkDir = WrkDir & "\"
            End If
            ' Create the bin directory
            Directory.CreateDirectory(Path.Combine(WrkDir, "bin"))
            GetServer()
            ' With no saved server name, the settings dialog is shown modally before the main
            ' form.
            If SelServer = "" Then
                Dim DBSettings As New DBSettingsFrm
                DBSettings.ShowDialog()
            End If
            errorMark = "a2"
            Dim TrendsEXE As New TrendsExe()
            TrendsEXE.Show()
            'If FilesStillUpdating.txt file present. set flag to pause executing TrendsExe
            'this happens when os restarts and filesupdated.txt still not moved to fileupdated.bak.
            If File.Exists(Path.Combine(WrkDir, "FilesUpdated.txt")) = False Then
                ' A missing school file shows a message unless an update is in progress; either
                ' way the form closes and the application exits.
                If SchoolFileExist = True Then
                    SaveSettingDB("Trends", "Settings", "TrendsEXE", True)
                    If File.Exists(Path.Combine(WrkDir, "MainNoShell.dat")) = False Then StartTrendsBar(arguments)
                Else
                    If Not (Updating) Then
                        MsgBox("School License File Not Found " & vbCrLf & vbCrLf & " Trends MainMenu Not Loading ! " & vbCrLf & vbCrLf & " Please Contact Your System Administrator", vbExclamation, "Trends")
                    End If
                End If
                TrendsEXE.Close()
                Application.Exit()
            End If
        Catch ex As Exception
            MsgBox("An error has occured at Trends.Exe.Sub Main(" & errorMark & "). " & vbCrLf & " Error Message: " & ex.Message, MsgBoxStyle.OkOnly)
            WriteLog(2000, "TrendsExe.Sub Main()", "Mark=" & errorMark & "; " & ex.Message)
        Finally
            ' The Finally block logs total launch time even when Main failed.
            watch.Stop()
            WriteLog(2000, "TrendsExe.Sub Main()", String.Format("Trends took {0} seconds to finish launch sequence.", watch.Elapsed.TotalSeconds))
        End Try
    End Sub

    Private Sub StartTrendsBar(ByRef arguments() As String)
        ' *************************************************************************************
        ' * This process starts up "TrendsBar.Exe". Note that the command line arguments for  *
        ' * "Trends.Exe" are passed down to "TrendsBar.Exe".                                  *
        ' *************************************************************************************
        Try
            Dim TrendsBarPrcs As New Process

            With TrendsBarPrcs
                .StartInfo.UseShellExecute = True
                ' WrkDir ends in a backslash, which is no folder name outside Windows.
                .StartInfo.WorkingDirectory = WrkDir.TrimEnd("\"c)
                .StartInfo.FileName = Path.Combine(WrkDir, "TrendsBar.Exe")
                ' Empty slots of the eleven-element array join as extra spaces. Trim reduces
                ' "-exitatmainlogin" plus ten spaces to just the switch, or to an empty string
                ' when no switch was given.
                .StartInfo.Arguments = Trim(Join(arguments, " "))
                .Start()
            End With
        Catch ex As Exception
            WriteLog(2000, "TrendsExe.Sub startTrendsBar()", "Mark=" & errorMark & "; " & ex.Message)
        End Try

    End Sub

    Public Sub WriteLog(ByRef pszID As Integer, ByRef pszMethod As String, ByRef pszDescription As String)
        ' Subroutine for inserting a new Event Log. Note that for any future
        ' Event Log reports, the format of the Event Log will be accounted for.
        Dim wrDir, eventslog As String
        If Microsoft.VisualBasic.Right(WrkDir, 1) = "\" Then
            wrDir = WrkDir
        Else
            wrDir = WrkDir + "\"
        End If
        eventslog = wrDir & "1033.eventslog.txt"
        ' Caps the ID at five digits so it fits the six-character column; because pszID is ByRef,
        ' a variable passed in receives the capped value.
        If pszID > 99999 Then
            pszID = 99999
        End If

        ' A method name over 50 characters is cut to its first 30; the write below then pads or
        ' cuts it to exactly 50.
        If Len(pszMethod) > 50 Then
            pszMethod = Microsoft.VisualBasic.Left(pszMethod, 30)
        End If

        Using sw As StreamWriter = New StreamWriter(eventslog, True)
            ' Example: ID 2000 becomes "  2000", right-aligned in six characters, followed by two
            ' spaces, the method name padded to 50 characters, and then the description. The file
            ' is opened in append mode.
            sw.WriteLine(Now.ToString("MM/dd/yyyy HH:mm:ss tt") & Microsoft.VisualBasic.Right((Microsoft.VisualBasic.Space(6) & pszID), 6) & Microsoft.VisualBasic.Space(2) & Microsoft.VisualBasic.Left(pszMethod & Space(50), 50) & pszDescription)
        End Using
    End Sub

End Module
