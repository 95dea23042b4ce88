' Stand-in for ADODB, the COM data library that Trends.exe uses (not to be had here). It holds only
' the members that the program calls and hands each of them on to System.Data.Odbc:
'   Provider=SQLOLEDB...            -> Driver={SQL Server} (PostgreSQL through stubs/odbc/odbcinst.ini)
'   Provider=Microsoft.Jet.OLEDB.4.0 -> Driver={Microsoft Access Driver (*.mdb)} (an SQLite file here)
Namespace ADODB

    Public Enum CursorLocationEnum
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum

    Public Class [Property]
        Public Property Value As Object
    End Class

    Public Class Properties
        Private ReadOnly m_items As New Dictionary(Of String, [Property])(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Any name gives a new empty Property here, unlike ADO, which raises an error for a name
        ''' not in the collection.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As [Property]
            Get
                If Not m_items.ContainsKey(name) Then m_items(name) = New [Property]()
                Return m_items(name)
            End Get
        End Property
    End Class

    Public Class Connection
        Public Property ConnectionString As String
        ''' <summary>
        ''' This stub stores CursorLocation but Open never reads it, whereas in ADO it chooses a
        ''' client or server cursor.
        ''' </summary>
        Public Property CursorLocation As CursorLocationEnum
        Public Property CommandTimeout As Integer = 30
        Public ReadOnly Property Properties As New Properties()
        Friend OdbcConnection As OdbcConnection

        ' 0 is closed, 1 is open, as ADO's adStateClosed and adStateOpen.
        Public ReadOnly Property State As Integer
            Get
                Return If(OdbcConnection IsNot Nothing AndAlso OdbcConnection.State = ConnectionState.Open, 1, 0)
            End Get
        End Property

        Public Sub Open()
            Dim ado As New Common.DbConnectionStringBuilder()
            ado.ConnectionString = ConnectionString
            Dim odbc As New OdbcConnectionStringBuilder()
            Dim provider As String = Value(ado, "Provider")
            If provider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) Then
                odbc.Driver = "Microsoft Access Driver (*.mdb)"
                odbc("Database") = LocalPath(Value(ado, "Data Source"))
            Else
                odbc.Driver = "SQL Server"
                odbc("Server") = Value(ado, "Data Source")
                odbc("Database") = Value(ado, "Initial Catalog")
                odbc("Uid") = Value(ado, "User ID")
                ' The password is taken only from the Pwd key, so a Password key that SQLOLEDB
                ' would accept is dropped.
                odbc("Pwd") = Value(ado, "Pwd")
            End If
            OdbcConnection = New OdbcConnection(odbc.ConnectionString)
            OdbcConnection.Open()
        End Sub

        ' Closing what is not open raises, as ADO does.
        Public Sub Close()
            If State = 0 Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            OdbcConnection.Close()
        End Sub

        Private Shared Function Value(ByVal builder As Common.DbConnectionStringBuilder, ByVal key As String) As String
            Dim found As Object = Nothing
            If builder.TryGetValue(key, found) Then Return CStr(found)
            Return ""
        End Function

        ' The ODBC driver opens the file itself, so a Windows path is turned into this system's
        ' form: separators, and the file name matched without regard to case.
        Private Shared Function LocalPath(ByVal fileName As String) As String
            If IO.Path.DirectorySeparatorChar = "\"c Then Return fileName
            fileName = fileName.Replace("\"c, "/"c)
            Dim folder As String = IO.Path.GetDirectoryName(fileName)
            If Not IO.File.Exists(fileName) AndAlso IO.Directory.Exists(folder) Then
                For Each candidate As String In IO.Directory.GetFiles(folder)
                    If String.Equals(IO.Path.GetFileName(candidate), IO.Path.GetFileName(fileName), StringComparison.OrdinalIgnoreCase) Then Return candidate
                Next
            End If
            Return fileName
        End Function
    End Class

    Public Class Field
        Private ReadOnly m_recordset As Recordset
        Private ReadOnly m_name As String

        Friend Sub New(ByVal recordset As Recordset, ByVal name As String)
            m_recordset = recordset
            m_name = name
        End Sub

        ''' <summary>
        ''' Value is read-only here, unlike ADO's Field.Value, which can also be set.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return m_recordset.CurrentRow()(m_name)
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly m_recordset As Recordset

        Friend Sub New(ByVal recordset As Recordset)
            m_recordset = recordset
        End Sub

        ''' <summary>
        ''' Only a column name is taken, whereas ADO's Fields also accepts a numeric index.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                If Not m_recordset.Table.Columns.Contains(name) Then
                    Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name: " & name)
                End If
                Return New Field(m_recordset, name)
            End Get
        End Property
    End Class

    ' All rows are read when the recordset opens; MoveNext walks through them.
    Public Class Recordset
        Friend Table As New DataTable()
        Private m_position As Integer
        Private m_open As Boolean

        ' 0 is closed, 1 is open, as for Connection.
        Public ReadOnly Property State As Integer
            Get
                Return If(m_open, 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' CursorType and LockType are ignored and every row is read at once, and ActiveConnection
        ''' must be a Connection, whereas ADO also takes a connection string.
        ''' </summary>
        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
            Dim cn As Connection = ActiveConnection
            Using cmd As New OdbcCommand(CStr(Source), cn.OdbcConnection)
                cmd.CommandTimeout = cn.CommandTimeout
                Using adapter As New OdbcDataAdapter(cmd)
                    Table = New DataTable()
                    adapter.Fill(Table)
                End Using
            End Using
            m_position = 0
            m_open = True
        End Sub

        Public Sub Close()
            If State = 0 Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Table = New DataTable()
            m_open = False
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return m_position >= Table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            m_position += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend Function CurrentRow() As DataRow
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return Table.Rows(m_position)
        End Function
    End Class

End Namespace
