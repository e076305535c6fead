' Stand-in for System.Data.OleDb and the Jet (Access) provider, which Mono doesn't implement:
' the file named by Data Source is a SQLite database, opened through Mono.Data.Sqlite, and the
' Jet SQL that AutoSender sends is turned into SQLite's. Only the members AutoSender calls.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Inner As New SqliteConnection()
        Public Property ConnectionString As String

        ''' <summary>A missing file fails to open, as with Jet; the password isn't checked.</summary>
        Public Sub Open()
            Dim DataSource As String = Regex.Match(ConnectionString, "Data Source=([^;]*)").Groups(1).Value
            If Not IO.File.Exists(DataSource) Then
                Throw New IO.FileNotFoundException("Could not find file '" & DataSource & "'.")
            End If
            Inner.ConnectionString = "Data Source=" & DataSource.Replace("\", "/")
            Inner.Open()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Inner As SqliteParameterCollection

        Friend Sub New(ByVal Inner As SqliteParameterCollection)
            Me.Inner = Inner
        End Sub

        ''' <summary>Jet binds ? by position, so the name is not used.</summary>
        Public Sub AddWithValue(ByVal Name As String, ByVal Value As Object)
            Inner.Add(New SqliteParameter() With {.Value = Value})
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Friend ReadOnly Inner As New SqliteCommand()
        Public Property CommandText As String
        Public Property CommandType As CommandType
        Public ReadOnly Property Parameters As New OleDbParameterCollection(Inner.Parameters)

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Inner.Connection = Connection.Inner
        End Sub

        ''' <summary>Turns Jet SQL into SQLite's: TOP n, #date# literals and @@IDENTITY.</summary>
        Friend Function Prepared() As SqliteCommand
            Dim Sql As String = Regex.Replace(CommandText, "#(\d{4}/\d{1,2}/\d{1,2}( \d{1,2}:\d{2}(:\d{2})?)?)#", "'$1'")
            Sql = Sql.Replace("@@IDENTITY", "last_insert_rowid()")
            Dim Top As Match = Regex.Match(Sql, "^(\s*SELECT\s+(DISTINCT\s+)?)TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
            If Top.Success Then
                Sql = Top.Groups(1).Value & Sql.Substring(Top.Length) & " LIMIT " & Top.Groups(3).Value
            End If
            Inner.CommandText = Sql
            Return Inner
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly Command As OleDbCommand

        Public Sub New(ByVal Command As OleDbCommand)
            Me.Command = Command
        End Sub

        Public Function Fill(ByVal Table As DataTable) As Integer
            Using Adapter As New SqliteDataAdapter(Command.Prepared())
                Return Adapter.Fill(Table)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
