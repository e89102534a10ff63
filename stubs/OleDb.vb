' Stand-in for System.Data.OleDb and its Jet engine, which Mono lacks (every OleDb call throws
' NotImplementedException there). It hands the work to SQLite through Mono.Data.Sqlite, with only
' the members that the pages call. Like OLE DB it binds parameters by position, whatever their
' names; it turns Jet's SELECT TOP n into LIMIT n and SELECT @@IDENTITY into last_insert_rowid().
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New SqliteConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New Generic.List(Of Object)

        ' The name is not used: values bind in the order they are added.
        Public Sub Add(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly mConnection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            mConnection = connection
        End Sub

        ' Each @name placeholder becomes a positional ?, in the order it stands in the SQL.
        Friend Function ToSqlite() As SqliteCommand
            Dim strSQL As String = CommandText.Replace("@@IDENTITY", "last_insert_rowid()")
            strSQL = Regex.Replace(strSQL, "@\w+", "?")
            strSQL = Regex.Replace(strSQL, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim cmd As New SqliteCommand(strSQL, mConnection.Inner)
            For Each value As Object In Parameters.Values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            Return cmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader())
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader(behavior))
        End Function

        Public Function ExecuteScalar() As Object
            Return ToSqlite().ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly mSelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            mSelectCommand = selectCommand
        End Sub

        ' Opens and closes the connection itself, as its callers never open it.
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return New SqliteDataAdapter(mSelectCommand.ToSqlite()).Fill(dataTable)
        End Function
    End Class

    ' Enumerable, so that a Repeater, DataList or DropDownList binds to it.
    Public Class OleDbDataReader
        Implements Collections.IEnumerable
        Private ReadOnly mReader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            mReader = reader
        End Sub

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Sub Close()
            mReader.Close()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return mReader(ordinal)
            End Get
        End Property

        Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return mReader.GetEnumerator()
        End Function
    End Class

End Namespace
