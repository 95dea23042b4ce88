' Brings local files up to date from a server share. It reads file names and last-update times
' from three tables in Menus.mdb and compares each with the matching local file's timestamp.
' Changed or missing files are copied from the server's autoupdate folder. TrendsMDBUpdate opens
' the shared connection first, and ends the program if that fails. It then runs CheckTrendsFiles
' once each for executables, system files and reports, moving TrendsExe's progress bar between
' passes. Only the system pass registers copied .ocx and .dll files, and a failed launch sets
' IsRegError.
Option Strict Off
Option Explicit On

Imports System.IO

Module modCompareFile

	'-------------------------------------------------------------------------------------
	' This Module Will Simply Update The Executables Between The 'Local'
	' Versions And The 'Server' Versions.  By Looking At Their FileDateTime()
	' And Comparing It Against The Corresponding Values In The 'exeversions'
	' Table That Is Maintained By InitFiles.exe.
	'-------------------------------------------------------------------------------------
Public IsRegError As Boolean
Public DoMDBConnect As Short
''' <summary>
''' Shared by ConnectToMenusDB and g_GetRecordset, so every query in a pass reuses one opened
''' connection.
''' </summary>
Public DBConnection As ADODB.Connection
	
    ''' <summary>
    ''' Returns True after Open succeeds; any error jumps to ConnectError and returns False, leaving
    ''' DBConnection assigned but not open.
    ''' </summary>
    Public Function ConnectToMenusDB() As Boolean

        On Error GoTo ConnectError

        Dim tmpSQL As String

        tmpSQL = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WrkDir & "Menus.mdb"

        DBConnection = New ADODB.Connection
        DBConnection.ConnectionString = tmpSQL
        DBConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ' Set before Open so the provider has the password when it opens the database.
        DBConnection.Properties("Jet OLEDB:Database Password").Value = "DB_PASSWORD"
        DBConnection.Open()

        Return True

ConnectError:
        ConnectToMenusDB = False

    End Function

    ''' <summary>
    ''' Replaces the caller's recordset with a new one on the shared connection; State 0 means
    ''' closed, in which case a reconnect is attempted first.
    ''' </summary>
    Public Sub g_GetRecordset(ByRef RecordsetName As ADODB.Recordset, _
    ByRef SSQL As String, ByRef CurType As ADODB.CursorTypeEnum, _
    ByRef TypeLock As ADODB.LockTypeEnum)

        If DBConnection.State = 0 Then ConnectToMenusDB()

        RecordsetName = New ADODB.Recordset
        RecordsetName.Open(SSQL, DBConnection, CurType, TypeLock)

    End Sub

    ' Copied All Functions Below As We Wanted To Keep This Module Separate For
	' Autoupdates.
	Public Sub TrendsMDBUpdate()
		Dim tmpSQL As String
		Dim tmpPath As String
		
        Dim ReturnValue As Double
        Dim connected As Boolean

        connected = ConnectToMenusDB()

		If connected = False Then
            MsgBox( _
            "A Connection Attempt To The Menus.mdb" & vbNewLine & _
            "Database Has Failed!" & vbNewLine & vbNewLine & _
            "Please Contact Your System Administrator" & vbNewLine & _
            "For Further Assistance.", MsgBoxStyle.Critical, "Trends.exe - TrendsMDBUpdate")
			End
		End If
		
        ' The third pass copies into this folder, and File.Copy raises an error if the destination
        ' folder is missing.
        If Directory.Exists(WrkDir & "custrpt\") = False Then
            Directory.CreateDirectory(WrkDir & "custrpt\")
        End If
		
		'Update Trends.exe
        tmpPath = Environment.SystemDirectory & "\"
		' The values 1, 33, 66 and 100 mark the start of each of the three passes and the end.
		TrendsExe.pbLoading.Visible = True
		TrendsExe.pbLoading.Value = 1
        ' Lets the label and bar repaint before the pass blocks the UI thread.
        Application.DoEvents()
		TrendsExe.Label1.Text = "Updating Executables..."
        tmpSQL = "SELECT filename, lastupdate FROM exeversions ORDER BY filename"
		' SubFolder picks the server source folder under autoupdate; targetDir is joined directly
		' to each file name, so it must end with a backslash.
		CheckTrendsFiles(tmpSQL, WrkDir, "Executables\", False)
		
        ' Update Windows System.
        TrendsExe.pbLoading.Value = 33
		Application.DoEvents()
		TrendsExe.Label1.Text = "Updating Windows System..."
		tmpSQL = "SELECT filename, lastupdate FROM system ORDER BY filename"
		' Only this pass asks for registration, since only system files are registered.
		CheckTrendsFiles(tmpSQL, tmpPath, "System\", True)
		
		'Update Custrpt.
		TrendsExe.pbLoading.Value = 66
        Application.DoEvents()
		TrendsExe.Label1.Text = "Updating CustRpt..."
		tmpSQL = "SELECT filename, lastupdate FROM reports ORDER BY filename"
		CheckTrendsFiles(tmpSQL, WrkDir & "custrpt\", "custrpt\", False)
		
		TrendsExe.pbLoading.Value = 100
		TrendsExe.Label1.Text = "Finishing Update..."
		
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ' Check And Update Files From Server.
    Private Sub CheckTrendsFiles(ByRef strQuery As String, ByRef targetDir As String, ByRef SubFolder As String, ByRef argRegChk As Boolean)

        ' ReturnValue holds the process ID that Shell returns.
        Dim ReturnValue As Double,
        localTime As Date,
        serverTime As Date,
        localFile As String

        Dim rs As New ADODB.Recordset

        On Error GoTo ErrorHandler

        g_GetRecordset(rs, strQuery, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

        ' An empty result skips the loop and just closes the recordset.
        If Not rs.EOF Then
            Do While rs.EOF = False
                ' A name that fails this check is skipped, so every copy target stays inside
                ' targetDir.
                If Not IsPlainFileName(Convert.ToString(rs.Fields("fileName").Value)) Then
                    rs.MoveNext()
                    Continue Do
                End If
                If File.Exists(targetDir & rs.Fields("fileName").Value) Then
                    ' File names are matched in lower case; cmdmod.exe and menus.mdb are never
                    ' replaced when present.
                    Select Case LCase(rs.Fields("fileName").Value)
                        Case Is = "cmdmod.exe", "menus.mdb"
                            'Do Nothing.
                        Case Else
                            localFile = targetDir & rs.Fields("fileName").Value
                            localTime = FileDateTime(localFile)
                            serverTime = rs.Fields("lastupdate").Value
                            ' Files within two minutes of each other count as the same: server
                            ' 10:00 and local 10:01 give 1, so nothing happens; local 10:05 gives
                            ' 5, so the file is replaced. Math.Abs makes direction irrelevant, so
                            ' an older server copy also replaces the local one.
                            If Math.Abs(DateDiff(DateInterval.Minute, serverTime, localTime)) < 2 Then
                                ' Do Nothing.
                            Else
                                Select Case LCase(rs.Fields("fileName").Value)
                                    Case Is = "trends.exe"
                                        ' trends.exe is never copied here; a TrendsUpdate setting
                                        ' is saved as True instead.
                                        SaveSettingDB("Trends", "Settings", "TrendsUpdate", True)
                                    Case Else
                                        ' Change File Attribs, Kill File, and Copy File.
                                        File.SetAttributes(localFile, System.IO.FileAttributes.Normal)
                                        Kill(localFile)
                                        ' File.Copy is called without overwrite, which is why the
                                        ' local file is deleted beforehand.
                                        File.Copy(ServerDir & "autoupdate\" & SubFolder & rs.Fields("fileName").Value, localFile)
                                        Application.DoEvents()
                                End Select
                                If argRegChk = True Then
                                    If LCase(Right(rs.Fields("fileName").Value, 3)) = "ocx" Or LCase(Right(rs.Fields("fileName").Value, 3)) = "dll" Then
                                        ' /s keeps regsvr32 silent. Shell does not wait, so only a
                                        ' failure to start (process ID 0) is seen, not the
                                        ' registration result.
                                        ReturnValue = Shell(winSysDir & "\regsvr32.exe /s """ & localFile & """", AppWinStyle.MinimizedFocus, False)
                                        If ReturnValue = 0 Then
                                            IsRegError = True
                                        End If
                                        Application.DoEvents()
                                    End If
                                End If
                            End If ' End Date Comp. IF
                    End Select
                Else
                    Select Case LCase(rs.Fields("fileName").Value)
                        ' Unlike the existing-file branch, a missing trends.exe is also skipped
                        ' and no flag is saved.
                        Case Is = "cmdmod.exe", "menus.mdb", "trends.exe"
                            ' Do Nothing.
                        Case Else
                            localFile = targetDir & rs.Fields("fileName").Value
                            ' File Doesn't Exist Locally
                            ' ...Copy File
                            File.Copy(ServerDir & "autoupdate\" & SubFolder & rs.Fields("fileName").Value, localFile)
                            Application.DoEvents()
                            If argRegChk = True Then
                                If LCase(Right(rs.Fields("fileName").Value, 3)) = "ocx" Or LCase(Right(rs.Fields("fileName").Value, 3)) = "dll" Then
                                    ReturnValue = Shell(Environment.SystemDirectory & "\regsvr32.exe /s """ & localFile & """", AppWinStyle.MinimizedFocus, False)
                                    If ReturnValue = 0 Then
                                        IsRegError = True
                                    End If
                                    Application.DoEvents()
                                End If
                            End If
                    End Select
                End If
                ' Rows rejected by IsPlainFileName advance on their own before Continue Do, so
                ' each row is visited once.
                rs.MoveNext()
            Loop ' End Do While rs.EOF -- Loop
        End If ' End Not rs.EOF If
        rs.Close()

        Exit Sub

' Any error ends the rest of this pass. The recordset is closed if still open, the error is
' reported, and TrendsMDBUpdate then moves on to the next pass.
ErrorHandler:
        If rs.State <> 0 Then rs.Close()

        MsgBox("Trends.exe Has Encountered An Error While" & vbNewLine & _
        "Attempting To Update Local Files!" & vbNewLine & vbNewLine & _
        "Please Contact Trends Development Staff At" & vbNewLine & _
        "1 (800) 555-0100 With This Message!" & vbNewLine & vbNewLine & _
        "Error Description: " & Err.Description & vbNewLine & _
        "Error Number: " & CStr(Err.Number) & vbNewLine & _
        "Module: CheckTrendsFiles()", MsgBoxStyle.Critical, "Trends.exe Update")

    End Sub

    ' A file name from the version tables names a single file inside its folder.
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        ' Convert.ToString turns a DBNull field into an empty string, so a null name is rejected
        ' here.
        If String.IsNullOrEmpty(name) Then Return False
        ' Outside Windows the invalid characters hold neither the backslash nor the colon, so both
        ' directory separators and the colon are named too: any name with a folder or drive part fails.
        If name.IndexOfAny(Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c}).ToArray()) >= 0 Then Return False
        ' These two names would point at the target folder itself or its parent.
        If name = "." OrElse name = ".." Then Return False
        Return True
    End Function

End Module
