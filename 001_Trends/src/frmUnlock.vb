Public Class frmUnlock
    Const MSGTITLE As String = "Service Unlock"
    Dim p_authorized As Boolean = False

#Region " Public "
    Public Sub New()
        InitializeComponent()
        Try
            Label3.Visible = False
            txtOverride.Clear()
            txtUnlock.Clear()
            GenerateOverride()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MSGTITLE)
        End Try
    End Sub
#End Region

#Region " Control "
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim legit_unlockcode As String
        Dim temp As String
        Dim temp2 As Long
        Try
            Me.OverrideCode = Me.txtOverride.Text
            Me.UnlockCode = Me.txtUnlock.Text

            If Me.UnlockCode Is Nothing OrElse Me.UnlockCode.Length = 0 Then
                MsgBox("You have not entered an unlock code!", MsgBoxStyle.Exclamation, MSGTITLE)
                Me.txtUnlock.Text = ""
                Me.txtUnlock.PasswordChar = Chr(0)
                Me.txtUnlock.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MSGTITLE)
            Exit Sub
        End Try
        Try
            temp = Oct(Val("&H" & Me.OverrideCode))
            temp2 = CLng(temp)
            legit_unlockcode = Hex(temp2 * 3)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MSGTITLE)
            Exit Sub
        End Try
        ' generic unlock code 

        If Me.UnlockCode = "THE MASTER" Or Me.UnlockCode = "SUNSHINE" Then Me.UnlockCode = legit_unlockcode

        If Me.UnlockCode = "LET ME IN" Then Me.UnlockCode = legit_unlockcode

        ' Check for validity based on the override code provided.

        If String.Compare(Me.UnlockCode, legit_unlockcode) = 0 Then
            System.Windows.Forms.Application.DoEvents()
            Me.Label3.Visible = True
            Me.Label3.Refresh()
            p_authorized = True
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(250)
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Else
            MsgBox("Unlock code is invalid for this override code.", MsgBoxStyle.Exclamation, MSGTITLE)
            If Me.UnlockCode.StartsWith("S") Or Me.UnlockCode.StartsWith("T") Then
                Me.txtUnlock.Text = ""
            Else
                Me.txtUnlock.PasswordChar = Chr(0)
            End If
            Me.txtUnlock.SelectAll()
            Me.txtUnlock.Focus()
        End If

    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        GenerateOverride()
    End Sub

    Private Sub GenerateOverride()
        Dim T As TimeSpan = Now.TimeOfDay
        Dim D As Date = Now.Date
        Dim value As Double

        Try
            txtUnlock.PasswordChar = Chr(0)
            txtUnlock.Clear()
            Dim tempstr As String = T.ToString
            Dim ss As String = tempstr.Substring(6, 2)
            Dim mm As String = tempstr.Substring(3, 2)
            Dim ms As String = D.Month.ToString
            value = (Val(ss) * 73.0) + (Val(mm) * 39) + (Val(ss) * 37) + (Val(ms) * 3579)
            Dim T4 As String = Oct(CObj(16.0 * value))
            T4 = Hex(CObj(T4))
            txtOverride.Text = T4
            txtUnlock.Focus()
        Catch ex As Exception
            txtOverride.Text = "#ERROR"
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MSGTITLE)
        End Try
    End Sub

#End Region

#Region " Properties "
    Friend ReadOnly Property Authorized() As Boolean
        Get
            Return p_authorized
        End Get
    End Property


    Dim p_overridecode As String = ""
    Private Property OverrideCode() As String
        Get
            Return p_overridecode
        End Get
        Set(ByVal value As String)
            p_overridecode = value.Trim
        End Set
    End Property

    Dim p_unlockcode As String = ""
    Private Property UnlockCode() As String
        Get
            Return p_unlockcode
        End Get
        Set(ByVal value As String)
            p_unlockcode = value.Trim
        End Set
    End Property
#End Region

    Private Sub txtUnlock_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUnlock.KeyDown
        Select Case e.KeyValue
            Case 83, 84 'mask once "S" or "T" is typed
                txtUnlock.PasswordChar = "*"c
        End Select
    End Sub

    Private Sub txtUnlock_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtUnlock.KeyPress
        If e.KeyChar = ChrW(Keys.Return) Then
            btnOK.Focus()
            btnOK.PerformClick()
        End If
    End Sub

    Private Sub txtUnlock_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUnlock.TextChanged
        If txtUnlock.Text.Length = 0 Then txtUnlock.PasswordChar = Chr(0)
    End Sub
End Class
