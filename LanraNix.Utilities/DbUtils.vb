Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

''' <summary>
''' Runs SQL on the program's SQLite data file. The SQLite members take SQLiteParameters. The older members
''' take a CommandType and SqlParameters: text runs as it is, and a stored procedure is SQL kept in the data
''' file's StoredProcedure table (Name, Body), its @-names bound from the SqlParameters of the same name.
''' Errors are not caught here; the callers handle them.
''' </summary>
Public Module DbUtils

    ''' <summary>
    ''' Runs the SQL and returns one table per result set. Nothing slots in params are skipped.
    ''' </summary>
    Public Function ExecuteSqLiteDataset(connectionString As String, sql As String, Optional params As SQLiteParameter() = Nothing) As DataSet
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn)
                AddSqLiteParameters(cmd, params)
                Return Fill(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the SQL and returns the number of rows it changed. Nothing slots in params are skipped.
    ''' </summary>
    Public Function ExecuteSqLiteNonQuery(connectionString As String, sql As String, Optional params As SQLiteParameter() = Nothing) As Integer
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn)
                AddSqLiteParameters(cmd, params)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True when the table has a column of that name (any case).
    ''' </summary>
    Public Function CheckIfColumnExists(connectionString As String, tableName As String, columnName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM pragma_table_info(@TableName) WHERE name = @ColumnName COLLATE NOCASE;"
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn)
                cmd.Parameters.AddWithValue("@TableName", tableName)
                cmd.Parameters.AddWithValue("@ColumnName", columnName)
                Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the text or the stored procedure and returns one table per result set.
    ''' </summary>
    Public Function ExecuteDataset(connectionString As String, commandType As CommandType, commandText As String, ParamArray commandParameters As SqlParameter()) As DataSet
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As SQLiteCommand = PrepareCommand(conn, commandType, commandText, commandParameters)
                Dim ds As DataSet = Fill(cmd)
                ' A procedure with one SELECT per form table (RetrieveTaxData ...) answers with the table that has rows,
                ' as the IF of the SQL Server procedure did: its callers read Tables(0).
                For Each empty As DataTable In ds.Tables.Cast(Of DataTable)().Where(Function(t) t.Rows.Count = 0).ToList()
                    If commandType = CommandType.StoredProcedure AndAlso ds.Tables.Count > 1 Then ds.Tables.Remove(empty)
                Next
                Return ds
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the text or the stored procedure and returns the number of rows it changed.
    ''' </summary>
    Public Function ExecuteNonQuery(connectionString As String, commandType As CommandType, commandText As String, ParamArray commandParameters As SqlParameter()) As Integer
        Using conn As New SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As SQLiteCommand = PrepareCommand(conn, commandType, commandText, commandParameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs a script of one or more statements and returns the number of rows it changed.
    ''' </summary>
    Public Function ExecuteLongQuery(connectionString As String, sql As String) As Integer
        Return ExecuteNonQuery(connectionString, CommandType.Text, sql)
    End Function

    Private Sub AddSqLiteParameters(cmd As SQLiteCommand, params As SQLiteParameter())
        If params Is Nothing Then Return
        For Each p As SQLiteParameter In params
            If p IsNot Nothing Then cmd.Parameters.Add(p)
        Next
    End Sub

    Private Function Fill(cmd As SQLiteCommand) As DataSet
        Dim ds As New DataSet()
        Using da As New SQLiteDataAdapter(cmd)
            da.Fill(ds)
        End Using
        Return ds
    End Function

    ''' <summary>
    ''' Text keeps the given parameters. A stored procedure's body is read from the StoredProcedure table, and
    ''' each @-name in it is bound to the SqlParameter of that name (any case), or to NULL when none is given.
    ''' </summary>
    Private Function PrepareCommand(conn As SQLiteConnection, commandType As CommandType, commandText As String, commandParameters As SqlParameter()) As SQLiteCommand
        Dim given As New List(Of SqlParameter)
        If commandParameters IsNot Nothing Then given.AddRange(commandParameters.Where(Function(p) p IsNot Nothing))

        Dim cmd As New SQLiteCommand(conn)
        If commandType = CommandType.StoredProcedure Then
            Using lookup As New SQLiteCommand("SELECT Body FROM StoredProcedure WHERE Name = @Name COLLATE NOCASE;", conn)
                lookup.Parameters.AddWithValue("@Name", commandText)
                Dim body As Object = lookup.ExecuteScalar()
                If body Is Nothing OrElse IsDBNull(body) Then
                    Throw New InvalidOperationException("The stored procedure '" & commandText & "' is not in the data file.")
                End If
                cmd.CommandText = body.ToString()
            End Using
            Dim names = Regex.Matches(cmd.CommandText, "@\w+").Cast(Of Match)().Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
            For Each name As String In names
                Dim match As SqlParameter = given.FirstOrDefault(Function(p) String.Equals(ParameterName(p), name, StringComparison.OrdinalIgnoreCase))
                cmd.Parameters.AddWithValue(name, If(match Is Nothing, DBNull.Value, If(match.Value, DBNull.Value)))
            Next
        Else
            cmd.CommandText = commandText
            For Each p As SqlParameter In given
                cmd.Parameters.AddWithValue(ParameterName(p), If(p.Value, DBNull.Value))
            Next
        End If
        Return cmd
    End Function

    Private Function ParameterName(p As SqlParameter) As String
        Return If(p.ParameterName.StartsWith("@"), p.ParameterName, "@" & p.ParameterName)
    End Function

End Module
