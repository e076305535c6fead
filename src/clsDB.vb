' Shared helpers for Jet OLE DB access to .mdb files under the application's startup folder.
' OpenDB returns an open connection that the caller passes to the GetData overloads,
' GetDataFromSql and UpdateData, and later releases with CloseDB. None of these query helpers
' opens or closes that connection. Exceptions are not rethrown: each method catches them, appends
' a message tagged with the method name to DBLog.txt through clsLog, and returns Nothing or False.
' LogWrite opens its own connection to a monthly log database and inserts one row.
Imports System.Data.OleDb

Public Class clsDB
    ''' <summary>
    ''' Mail=True selects B6ProMailDB.mdb instead of B6ProDB.mdb in the same B_db folder. The caller
    ''' owns the returned connection. On failure the result is Nothing, so callers must check it
    ''' before use.
    ''' </summary>
    Public Shared Function OpenDB(Optional ByVal Mail As Boolean = False) As OleDbConnection
        Dim Cn As New OleDbConnection
        Dim DBFile As String = Application.StartupPath & "\B_db\B6ProDB.mdb"
        Try
            If Mail = True Then
                DBFile = Application.StartupPath & "\B_db\B6ProMailDB.mdb"
            End If
            Dim DBUser As String = "Admin"
            Dim DBPass As String = "YOUR_DB_PASSWORD"
            Dim strCon As String = "Provider=Microsoft.Jet.OLEDB.4.0;"
            strCon = strCon & "Data Source=" & DBFile & ";"
            ' With a StartupPath of C:\App, this gives "Provider=Microsoft.Jet.OLEDB.4.0;Data
            ' Source=C:\App\B_db\B6ProDB.mdb;Jet OLEDB:Database Password=" followed by the
            ' password.
            strCon = strCon & "Jet OLEDB:Database Password=" & DBPass
            Cn.ConnectionString = strCon
            Cn.Open()
            Return Cn
        Catch ex As Exception
            ' Logging has its own Try with an empty Catch, so a failure to write the log cannot
            ' escape. Finally disposes the writer either way.
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【OpenDB】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            ' The connection that failed to open is disposed here, because the caller receives
            ' Nothing and cannot release it.
            Cn.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closes and then disposes the connection, and always returns True. Cn must not be Nothing,
    ''' for example the result of a failed OpenDB.
    ''' </summary>
    Public Shared Function CloseDB(ByVal Cn As OleDbConnection) As Boolean
        Cn.Close()
        Cn.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' strOption is placed verbatim after FROM, so it can carry clauses as well as a table name.
    ''' For example, "Users WHERE ID=1" runs "SELECT * FROM Users WHERE ID=1".
    ''' </summary>
    Public Shared Function GetData(ByVal Cn As OleDbConnection, ByVal strOption As String) As DataTable
        Dim Dt As New DataTable
        Try
            Dim strSql As String = "SELECT * FROM " & strOption
            Using cmd As New OleDbCommand(strSql, Cn)
                Using Da As New OleDbDataAdapter(cmd)
                    Da.Fill(Dt)
                End Using
            End Using
            Return Dt
        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【GetData】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            ' Returning Nothing on error lets callers tell a failure apart from a query that
            ' matched no rows, which returns a table with zero rows.
            Dt.Dispose()
            Dt = Nothing
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' The parts are joined with single spaces. For example, ("A.ID, B.Name", "A", "INNER JOIN B ON
    ''' A.ID=B.ID") runs "SELECT A.ID, B.Name FROM A INNER JOIN B ON A.ID=B.ID".
    ''' </summary>
    Public Shared Function GetData(ByVal Cn As OleDbConnection, ByVal strFields As String, ByVal strTable As String, ByVal strJoin As String) As DataTable
        Dim Dt As New DataTable
        Try
            Dim strSql As String = "SELECT " & strFields & " FROM " & strTable & " " & strJoin
            Using cmd As New OleDbCommand(strSql, Cn)
                Using Da As New OleDbDataAdapter(cmd)
                    Da.Fill(Dt)
                End Using
            End Using
            Return Dt
        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【GetData】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            Dt.Dispose()
            Dt = Nothing
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' The table or clause comes second and the distinct field list third. For example, (Cn,
    ''' "Orders", "CustomerID") runs "SELECT DISTINCT CustomerID FROM Orders".
    ''' </summary>
    Public Shared Function GetData(ByVal Cn As OleDbConnection, ByVal strOption As String, ByVal strDistinct As String) As DataTable
        Dim Dt As New DataTable
        Try
            Dim strSql As String = "SELECT DISTINCT " & strDistinct & " FROM " & strOption
            Using cmd As New OleDbCommand(strSql, Cn)
                Using Da As New OleDbDataAdapter(cmd)
                    Da.Fill(Dt)
                End Using
            End Using
            Return Dt
        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【GetData】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            Dt.Dispose()
            Dt = Nothing
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs a caller-built statement unchanged, with the same Nothing-on-error result as the
    ''' GetData overloads.
    ''' </summary>
    Public Shared Function GetDataFromSql(ByVal Cn As OleDbConnection, ByVal strSql As String) As DataTable
        Dim Dt As New DataTable
        Try
            Using cmd As New OleDbCommand(strSql, Cn)
                Using Da As New OleDbDataAdapter(cmd)

                    Da.Fill(Dt)
                End Using
            End Using
            Return Dt
        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【GetDataFromSql】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            Dt.Dispose()
            Dt = Nothing
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns True only when at least one row was affected. A statement matching no rows returns
    ''' False just like an error. Only errors reach DBLog.txt, and those entries include the SQL
    ''' text.
    ''' </summary>
    Public Shared Function UpdateData(ByVal Cn As OleDbConnection, ByVal strSql As String) As Boolean
        Try
            Dim rn As Integer
            Using cmd As New OleDbCommand(strSql, Cn)
                rn = cmd.ExecuteNonQuery()
            End Using
            If rn > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【UpdateData】" & ex.Message.ToString & "[" & strSql & "]")
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            Return False
        End Try

    End Function

    ' LogWrite
    '2008/01/25
    Public Shared Function LogWrite(ByVal UserName As String, ByVal arg As String) As Boolean
        ' Builds the path B_log\B_2000- under StartupPath, followed by the current year and month
        ' as six digits and ".log". This opens a separate connection, independent of OpenDB.
        Dim Cn As New OleDbConnection
        Dim DBFile As String = Application.StartupPath & "\B_log\B_2000-"
        Dim strCon As String
        Dim rn As Integer
        Try
            Dim DBUser As String = "Admin"
            Dim DBPass As String = "YOUR_LOG_DB_PASSWORD"
            DBFile = DBFile & Format(Now, "yyyyMM") & ".log"
            ' A missing monthly file returns False without creating the file or writing to
            ' DBLog.txt. Finally still disposes Cn.
            If System.IO.File.Exists(DBFile) = False Then
                Return False
            End If
            strCon = "Provider=Microsoft.Jet.OLEDB.4.0;"
            strCon = strCon & "Data Source=" & DBFile & ";"
            strCon = strCon & "Jet OLEDB:Database Password=" & DBPass
            Cn.ConnectionString = strCon
            Cn.Open()
            ' The timestamp is embedded as literal text in yy/MM/dd HH:mm:ss form. Action and
            ' Func01 are fixed, and Func03 through Func10 are empty. User and Func02 are
            ' positional ? markers, so the parameters must be added in that order; their names are
            ' not used for matching.
            Dim strSql As String = "INSERT INTO LogData ([Date], [User], [Action], [Func01], [Func02], [Func03], [Func04], [Func05], [Func06], [Func07], [Func08], [Func09], [Func10]) VALUES ('" & Format(Now, "yy/MM/dd HH:mm:ss") & "', ?, '自動送信終了', '自動送信', ?, '', '', '', '', '', '', '', '')"
            Using cmd As New OleDbCommand(strSql, Cn)
                ' If(..., String.Empty) turns a Nothing argument into empty text before binding.
                cmd.Parameters.AddWithValue("@User", If(UserName, String.Empty))
                cmd.Parameters.AddWithValue("@Func02", If(arg, String.Empty))
                rn = cmd.ExecuteNonQuery()
            End Using
            If rn > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Dim wLog As clsLog = Nothing
            Try
                wLog = New clsLog("DBLog.txt", False)
                wLog.WriteLog("【LogWrite】" & ex.Message.ToString)
            Catch
            Finally
                If (Not wLog Is Nothing) Then
                    wLog.Dispose()
                    wLog = Nothing
                End If
            End Try
            Return False
        Finally
            ' Runs on every exit path, including the early return for a missing file and the error
            ' path, so the connection is always disposed.
            If (Not Cn Is Nothing) Then
                Cn.Dispose()
                Cn = Nothing
            End If
        End Try
    End Function

End Class
