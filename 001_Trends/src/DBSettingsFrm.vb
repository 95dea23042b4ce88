' Lets the user enter the SQL Server name, stored as an XML setting, and on OK connects through
' ADODB to read the sys_info table into shared module-level variables such as school_id,
' ServerPath and ServerDir. The form's Tag carries the dialog result: "99" marks cancel and an
' empty string marks OK. SetDBSettings and GetDBConnectSettings show the form modally, and the
' buttons hide it so that ShowDialog returns. Text1.Tag keeps the name loaded at start, so
' SetDBSettings can tell whether the user changed it.
Option Strict Off
Option Explicit On

Imports ADODB

Friend Class DBSettingsFrm
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Cancel sets the "99" mark and hides the form, so the modal ShowDialog returns to the caller.
	''' </summary>
	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		Me.Tag = "99"
		Me.Hide()
	End Sub
	
	''' <summary>
	''' The typed name is saved before GetSchoolInfo runs, because that method reads the server name
	''' back from settings, not from Text1.
	''' </summary>
	Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
		Me.Tag = ""
		SaveSettingXml("Trends", "Settings", "ServerName", Text1.Text)
		GetSchoolInfo()
		Me.Hide()
		
	End Sub

    ''' <summary>
    ''' Connects to the saved server and reads the first row of sys_info to set the school ID,
    ''' server path and server name globals. Any failure sets NoConnect and shows a message.
    ''' </summary>
    Private Sub GetSchoolInfo()

        Dim Rs As ADODB.Recordset
        Dim Cn As ADODB.Connection
        Dim CatalogNM, strConnect As String
        Dim UseCloud As Boolean

        On Error GoTo ErrorHandler

        ' Hiding the form and pumping messages lets the screen repaint before the blocking Open
        ' call.
        Me.Hide()
        System.Windows.Forms.Application.DoEvents()

        SelServer = GetSettingXml("Trends", "Settings", "ServerName", "")
        CatalogNM = GetSettingXml("Trends", "Settings", "WorkingDB", "TrendsSQL")

        ' The cloud connection form is used only when this marker file sits beside the executable
        ' and IsOnCloud is also true.
        If System.IO.File.Exists((My.Application.Info.DirectoryPath + "\ElasticCloudAppHost.trends")) Then UseCloud = True

        If IsOnCloud And UseCloud = True Then
            ' The cloud form adds port 1433 and the TCP/IP network library, so a server "HOST"
            ' becomes "HOST,1433".
            strConnect = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=sa;Pwd=YOUR_PASSWORD;Initial Catalog=" & CatalogNM & ";Data Source=" & SelServer & ",1433;" & "Network Library=DBMSSOCN"
        Else
            strConnect = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=sa;Pwd=YOUR_PASSWORD;Initial Catalog=" & CatalogNM & ";Data Source=" & SelServer
        End If

        Cn = New ADODB.Connection
        Cn.ConnectionString = strConnect
        Cn.CursorLocation = CursorLocationEnum.adUseClient
        Cn.CommandTimeout = 60
        Cn.Open()

        Rs = New Recordset
        SSQL = "select * from sys_info"
        Rs.Open(SSQL, Cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

        ' Only the first row is read. An empty table makes this field access fail, which goes to
        ' ErrorHandler. Val keeps the leading digits, so "12AB" becomes 12.
        school_id = Rs.Fields("sysi_id_num").Value
        g_Lng_SysIdNum = CInt(Val(school_id))
        SaveSettingDB("Trends", "Settings", "School_ID", school_id)

        If IsDBNull(Rs.Fields("sysi_database_Path").Value) Then

            ' A null path falls back to the saved ServerPath setting. "None" means it was never
            ' saved, and then the message is shown and End stops the application.
            ServerPath = GetSettingDB("Trends", "Settings", "ServerPath", "None")
            If ServerPath = "None" Then
                ServerPath = ""
                If ServerPath = "" Then
                    MsgBox("The Server Path Is Not Shared Correctly" & vbNewLine & _
                    "Or Cannot Be Found!" & vbNewLine & vbNewLine & _
                    "Please Contact Your System Administrator" & vbNewLine & _
                    "For Further Assistance.", vbCritical + vbOKOnly, "Trends.exe - DBSettingsFrm > GetSchoolInfo")
                    End
                Else
                    ServerDir = ServerPath
                    SaveSettingDB("Trends", "Settings", "ServerPath", ServerPath)
                End If

            End If

        Else
            ' A path from the database overrides and replaces the saved setting, and the row's
            ' server name is stored too.
            ServerPath = Rs.Fields("sysi_database_Path").Value
            ServerDir = ServerPath

            SaveSettingDB("Trends", "Settings", "ServerPath", ServerPath)

			ServerName = Rs.Fields("SYSI_Server_Name").Value & ""
			SaveSettingXml("Trends", "Settings", "ServerNM", ServerName & "")

		End If
		
		ServerDir = ServerPath
		Rs.Close()
		Cn.Close()
		Exit Sub
ErrorHandler: 
		NoConnect = True
		' The connection is closed only if it reached a non-closed state.
		If Not Cn Is Nothing AndAlso Cn.State <> 0 Then Cn.Close()
        MsgBox("A Connection To The Trends Database" & vbNewLine & _
        "Cannot Be Established!" & vbNewLine & vbNewLine & _
        "Please Contact Your System Administrator" & vbNewLine & _
        "For Further Assistance!", vbExclamation + vbOKOnly, "Trends.exe - DbSettingsFrm > GetSchoolInfo")
	End Sub
	
	''' <summary>
	''' Prefills the given server name and shows the form modally. The outcome is left in Tag and in
	''' the saved settings.
	''' </summary>
	Function GetDBConnectSettings(ByRef EngType As String, ByRef ServerNM As String) As String
		ServerPath = GetSettingDB("Trends", "Settings", "ServerPath", "None")
		Text1.Text = ServerNM
		Label1.Enabled = True
		Label2.Text = UCase(ServerPath)
		ShowDialog()
	End Function
	
	''' <summary>
	''' Repeats the dialog until the user cancels, accepts an unchanged name, or confirms the
	''' restart prompt. Answering No reopens the dialog. HideReboot skips the prompt entirely.
	''' </summary>
	Sub SetDBSettings(Optional ByRef HideReboot As Boolean = False)

        Dim ServerName As String = GetSettingXml("Trends", "Settings", "ServerName", "None")
        ServerPath = GetSettingDB("Trends", "Settings", "ServerPath", "None")
        Dim NewWorkingDB As Boolean = False
        Dim Response As Short

        Label2.Text = UCase(ServerPath)
        Text1.Text = ServerName
        Text1.Tag = ServerName
        Label1.Enabled = True
        Do
            ShowDialog()
            ' Tag "99" is the cancel mark set by Command1 and by the designer default, and OK
            ' clears it; on cancel the settings are not saved.
            If Me.Tag = "99" Then
                Me.Close()
                Exit Sub
            End If
            NewWorkingDB = False
            If Not HideReboot Then
                ' For example, Tag "SRV1" and Text "SRV2" trigger the restart prompt.
                If Text1.Text <> Text1.Tag Then
                    Response = MsgBox("Trends Must Be Restarted For Changes" & vbNewLine & _
                                              "To Take Effect!" & vbNewLine & vbNewLine & _
                                              "Would You Like To Restart Trends Now?", _
                                              vbQuestion + vbYesNo, _
                                              "Trends.exe - DBSettingsFrm > SetDBSettings")
                    If Response = vbNo Then Continue Do
                    NewWorkingDB = True
                End If
            End If
            Exit Do
        Loop
        ' The name is saved even when it is unchanged.
        SaveSettingXml("Trends", "Settings", "ServerName", Text1.Text)
        Me.Close()
    End Sub
	
	''' <summary>
	''' Reloads the path label from the stored setting.
	''' </summary>
	Private Sub Command3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command3.Click
		ServerPath = GetSettingDB("Trends", "Settings", "ServerPath", "None")
		Label2.Text = UCase(ServerPath)
	End Sub
	
	''' <summary>
	''' Load runs on the first ShowDialog and refills Text1 from settings. It also sets Text1.Tag as
	''' the baseline for the change check.
	''' </summary>
	Private Sub DBSettingsFrm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		System.Windows.Forms.Application.DoEvents()

		ServerName = GetSettingXml("Trends", "Settings", "Servernm", "")
		
		Text1.Text = GetSettingXml("Trends", "Settings", "Servername", "None")
		Text1.Tag = Text1.Text
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		System.Windows.Forms.Application.DoEvents()
	End Sub
	
	Private Sub Text1_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text1.Enter
		' Selecting all text on focus lets typing replace the whole name.
		Text1.SelectionStart = 0
		Text1.SelectionLength = Len(Text1.Text)
	End Sub
	
	Private Sub Text1_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Text1.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        ' Enter saves the name and moves focus with TAB. Other keys pass through unchanged.
        If KeyAscii = 13 Then
            SaveSettingXml("Trends", "Settings", "ServerName", Text1.Text)
            SendKeys.Send("{TAB}")
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then eventArgs.Handled = True
	End Sub
	
	Private Sub Text1_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text1.Leave
		' Saving on leave persists the name even if Cancel is clicked afterward.
		SaveSettingXml("Trends", "Settings", "ServerName", Text1.Text)
	End Sub
End Class
