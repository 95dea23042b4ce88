Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.Text.RegularExpressions

''' <summary>
''' Trends.exe's access to the Trends database over ODBC, with the server, database and login that
''' DBSettingsFrm.GetSchoolInfo uses. The connection opens when a call first needs it, with the
''' settings of that moment.
''' </summary>
Public Class DataAccess
    Implements IDisposable

    Private m_connection As OdbcConnection

    ''' <summary>
    ''' Whether the connection opened. A failed open is not raised by GetDataTable, which then
    ''' gives an empty table; callers read this to tell that there is no connection.
    ''' </summary>
    Public ReadOnly Property l_ServiceConnected As Boolean
        Get
            Return m_connection IsNot Nothing AndAlso m_connection.State = ConnectionState.Open
        End Get
    End Property

    Private Function Connect() As Boolean
        If l_ServiceConnected Then Return True
        Dim server As String = GetSettingXml("Trends", "Settings", "ServerName", "")
        Dim catalog As String = GetSettingXml("Trends", "Settings", "WorkingDB", "TrendsSQL")
        If m_connection IsNot Nothing Then m_connection.Dispose()
        m_connection = New OdbcConnection("Driver={SQL Server};Server=" & server & ";Database=" & catalog & ";Uid=sa;Pwd=YOUR_PASSWORD")
        Try
            m_connection.Open()
        Catch ex As Exception
            WriteLog(2100, "DataAccess.Connect()", ex.Message)
        End Try
        Return l_ServiceConnected
    End Function

    ''' <summary>
    ''' params holds name/value pairs. ODBC binds by position: SQL that holds "?" markers gets the
    ''' values in the order given; otherwise each name written in the SQL becomes a "?" marker,
    ''' bound in the order the names appear.
    ''' </summary>
    Private Function NewCommand(ByVal sql As String, ByVal params As String(), ByVal timeout As Integer) As OdbcCommand
        Connect()
        Dim cmd As New OdbcCommand(sql, m_connection)
        cmd.CommandTimeout = timeout
        If params Is Nothing OrElse params.Length < 2 Then Return cmd
        If sql.Contains("?") Then
            For i As Integer = 0 To params.Length - 2 Step 2
                cmd.Parameters.AddWithValue(params(i), params(i + 1))
            Next
            Return cmd
        End If
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To params.Length - 2 Step 2
            values(params(i)) = params(i + 1)
        Next
        Dim pattern As String = "(" & String.Join("|", values.Keys.Select(Function(n) Regex.Escape(n))) & ")(?!\w)"
        For Each m As Match In Regex.Matches(sql, pattern, RegexOptions.IgnoreCase)
            cmd.Parameters.AddWithValue(m.Value, values(m.Value))
        Next
        cmd.CommandText = Regex.Replace(sql, pattern, "?", RegexOptions.IgnoreCase)
        Return cmd
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal params As String(), Optional ByVal timeout As Integer = 30) As DataTable
        Dim table As New DataTable()
        If Not Connect() Then Return table
        Using cmd = NewCommand(sql, params, timeout), adapter As New OdbcDataAdapter(cmd)
            adapter.Fill(table)
        End Using
        Return table
    End Function

    Public Function ExecuteCommand(ByVal sql As String, ByVal params As String(), Optional ByVal timeout As Integer = 30) As Integer
        Using cmd = NewCommand(sql, params, timeout)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function DBLookupValue(ByVal sql As String, ByVal params As String(), Optional ByVal timeout As Integer = 30) As Object
        Using cmd = NewCommand(sql, params, timeout)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_connection IsNot Nothing Then m_connection.Dispose()
        m_connection = Nothing
    End Sub
End Class
