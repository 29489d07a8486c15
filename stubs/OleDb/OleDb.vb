' Stand-in for System.Data.OleDb with the SQL Server provider (SQLOLEDB.1): the classes and members the
' project calls, handing on to MariaDB through MySqlConnector. The SQLOLEDB connection string becomes a
' MariaDB one, sessions run in sql_mode MSSQL, and AdaptSql rewrites the few T-SQL forms the project's
' SQL uses. Positional ? parameters bind in order; Guids go as their lowercase 36-character text.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        VarChar = 200
    End Enum

    ' Only passed around (always Nothing in the project); no transactions are begun.
    Public Class OleDbTransaction
    End Class

    Public Class OleDbConnection
        Friend ReadOnly Inner As MySqlConnection

        ' Provider=SQLOLEDB.1;Data Source=host[\instance][,port];Initial Catalog=db;User ID=..;Password=..
        Public Sub New(connectionString As String)
            Dim cs As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim v = Function(k As String) If(cs.ContainsKey(k), CStr(cs(k)), Nothing)
            Dim src() As String = If(v("Data Source"), "localhost").Split(","c)
            ' The instance name after a backslash is dropped, and a missing port means 3306,
            ' whereas SQLOLEDB uses the instance name to find the SQL Server it connects to.
            Dim host As String = src(0).Split("\"c)(0).Trim
            Dim b As New MySqlConnectionStringBuilder With {
                .Server = If(host = "." OrElse host.ToLower = "(local)" OrElse host = "", "127.0.0.1", host),
                .Port = If(src.Length > 1, CUInt(src(1).Trim), 3306UI),
                .Database = v("Initial Catalog"),
                .UserID = If(v("User ID"), Environment.UserName),
                .Password = v("Password"),
                .UseAffectedRows = False,
                .TreatTinyAsBoolean = False,
                .GuidFormat = MySqlGuidFormat.Char36,
                .AllowUserVariables = True,
                .NoBackslashEscapes = True,
                .ConvertZeroDateTime = True}
            Inner = New MySqlConnection(b.ConnectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
            ' Unlike OleDbConnection.Open, which only opens the link, this also sets the session's
            ' sql_mode, so every statement on the connection is read in MariaDB's MSSQL mode with
            ' backslashes taken literally in strings.
            Using c As New MySqlCommand("SET SESSION sql_mode='MSSQL,NO_BACKSLASH_ESCAPES'", Inner)
                c.ExecuteNonQuery()
            End Using
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    Public Class OleDbParameter
        Public Property Value As Object

        Public Sub New()
        End Sub

        ' The name and type are ignored: SQLOLEDB binds ? markers by position.
        Public Sub New(name As String, dataType As OleDbType)
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Shadows Function Add(p As OleDbParameter) As OleDbParameter
            MyBase.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Friend Connection As OleDbConnection
        Public Property CommandText As String
        ''' <summary>
        ''' CommandType is stored but never read, so every command runs as SQL text, unlike
        ''' OleDbCommand, which calls a stored procedure by name when CommandType is
        ''' StoredProcedure.
        ''' </summary>
        Public Property CommandType As CommandType
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Friend Function ToMySql() As MySqlCommand
            ' OleDb hands the command text to the provider as written, but here every text first
            ' passes through AdaptSql.
            Dim c As New MySqlCommand(AdaptSql(CommandText), Connection.Inner)
            For Each p As OleDbParameter In Parameters
                Dim v As Object = If(p.Value, DBNull.Value)
                If TypeOf v Is Guid Then v = v.ToString()
                c.Parameters.Add(New MySqlParameter With {.Value = v})
            Next
            Return c
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using c = ToMySql()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using c = ToMySql()
                Return c.ExecuteScalar()
            End Using
        End Function

        ' Rewrites the T-SQL forms of the project's SQL into MariaDB (sql_mode MSSQL) SQL.
        Public Shared Function AdaptSql(sql As String) As String
            Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            sql = Regex.Replace(sql, "\bSET\s+IDENTITY_INSERT\s+\S+\s+(ON|OFF)\b", "", RX).Trim
            sql = Regex.Replace(sql, "\bDATEADD\s*\(\s*D\s*,\s*0\s*,\s*DATEDIFF\s*\(\s*D\s*,\s*0\s*,\s*([^()]+?)\s*\)\s*\)", "CAST($1 AS DATE)", RX)
            sql = Regex.Replace(sql, "\bisnull\s*\(", "IFNULL(", RX)
            ' convert(varchar[(n)], x) -> CAST(x AS CHAR[(n)])
            Dim m As Match = Regex.Match(sql, "\bconvert\s*\(\s*n?varchar\s*(\(\s*\d+\s*\))?\s*,", RX)
            While m.Success
                Dim close As Integer = CloseParen(sql, m.Index + m.Length)
                Dim x As String = sql.Substring(m.Index + m.Length, close - m.Index - m.Length).Trim
                sql = sql.Substring(0, m.Index) & "CAST(" & x & " AS CHAR" & m.Groups(1).Value.Replace(" ", "") & ")" & sql.Substring(close + 1)
                m = Regex.Match(sql, "\bconvert\s*\(\s*n?varchar\s*(\(\s*\d+\s*\))?\s*,", RX)
            End While
            ' select [distinct] top(n) ... -> select [distinct] ... LIMIT n, at the end of that select
            m = Regex.Match(sql, "\bselect(\s+distinct)?\s+top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RX)
            While m.Success
                Dim close As Integer = CloseParen(sql, m.Index + m.Length)
                ' For example, select top(5) a from t becomes select a from t LIMIT 5: no closing
                ' parenthesis follows the match, so CloseParen gives the end of the text and LIMIT
                ' goes last.
                sql = sql.Substring(0, close).TrimEnd & " LIMIT " & m.Groups(2).Value & m.Groups(3).Value & sql.Substring(close)
                sql = sql.Substring(0, m.Index) & "select" & m.Groups(1).Value & " " & sql.Substring(m.Index + m.Length)
                m = Regex.Match(sql, "\bselect(\s+distinct)?\s+top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RX)
            End While
            ' a + b + ... where an operand is a string -> CONCAT(a, b, ...)
            Dim isStr = Function(op As String) Regex.IsMatch(op, "^('|IFNULL\s*\(|CONCAT\s*\(|CAST\s*\(.*\bAS\s+CHAR\b)", RX)
            Dim p As Integer = NextPlus(sql, 0)
            While p >= 0
                Dim st As Integer = OperandStart(sql, p), en As Integer = OperandEnd(sql, p)
                Dim parts As New List(Of String) From {sql.Substring(st, p - st).Trim, sql.Substring(p + 1, en - p - 1).Trim}
                If isStr(parts(0)) OrElse isStr(parts(1)) Then
                    Dim q As Integer = sql.Length - sql.Substring(en).TrimStart.Length
                    While q < sql.Length AndAlso sql(q) = "+"c
                        Dim e2 As Integer = OperandEnd(sql, q)
                        parts.Add(sql.Substring(q + 1, e2 - q - 1).Trim)
                        en = e2
                        q = sql.Length - sql.Substring(en).TrimStart.Length
                    End While
                    q = sql.Substring(0, st).TrimEnd.Length - 1
                    While q >= 0 AndAlso sql(q) = "+"c
                        Dim s2 As Integer = OperandStart(sql, q)
                        parts.Insert(0, sql.Substring(s2, q - s2).Trim)
                        st = s2
                        q = sql.Substring(0, st).TrimEnd.Length - 1
                    End While
                    ' For example, 'x' + name + 'y' becomes CONCAT('x', name, 'y'), and the scan
                    ' resumes just inside CONCAT( so that a + nested in the operands is still
                    ' found.
                    sql = sql.Substring(0, st) & "CONCAT(" & String.Join(", ", parts) & ")" & sql.Substring(en)
                    p = NextPlus(sql, st + 7)
                Else
                    p = NextPlus(sql, p + 1)
                End If
            End While
            Return sql
        End Function

        ' Index of the first ")" closing the group that position i is in, or the end of s.
        Private Shared Function CloseParen(s As String, i As Integer) As Integer
            Dim depth As Integer = 0
            While i < s.Length
                Select Case s(i)
                    Case "'"c : i = s.IndexOf("'"c, i + 1)
                    Case "("c : depth += 1
                    Case ")"c
                        If depth = 0 Then Return i
                        depth -= 1
                End Select
                i += 1
            End While
            Return s.Length
        End Function

        ' Index of the next "+" outside string literals, from position i (itself outside one), or -1.
        Private Shared Function NextPlus(s As String, i As Integer) As Integer
            While i < s.Length
                If s(i) = "'"c Then i = s.IndexOf("'"c, i + 1)
                If s(i) = "+"c Then Return i
                i += 1
            End While
            Return -1
        End Function

        ' Start of the operand left of the operator at p: 'literal', name, name(...) or (...).
        Private Shared Function OperandStart(s As String, p As Integer) As Integer
            Dim i As Integer = s.Substring(0, p).TrimEnd.Length - 1
            If i < 0 Then Return 0
            If s(i) = "'"c Then Return s.LastIndexOf("'"c, i - 1)
            If s(i) = ")"c Then
                Dim depth As Integer = 0
                Do
                    If s(i) = ")"c Then depth += 1
                    If s(i) = "("c Then depth -= 1
                    i -= 1
                Loop Until depth = 0
            End If
            While i >= 0 AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_.@[]".Contains(s(i)))
                i -= 1
            End While
            Return i + 1
        End Function

        ' End (exclusive) of the operand right of the operator at p.
        Private Shared Function OperandEnd(s As String, p As Integer) As Integer
            Dim i As Integer = s.Length - s.Substring(p + 1).TrimStart.Length
            If i >= s.Length Then Return i
            If s(i) = "'"c Then Return s.IndexOf("'"c, i + 1) + 1
            While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_.@[]".Contains(s(i)))
                i += 1
            End While
            If i < s.Length AndAlso s(i) = "("c Then i = CloseParen(s, i + 1) + 1
            Return i
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Command As OleDbCommand

        Public Sub New(selectCommand As OleDbCommand)
            Command = selectCommand
        End Sub

        Public Function Fill(table As DataTable) As Integer
            Using c = Command.ToMySql(), a As New MySqlDataAdapter(c)
                Return a.Fill(table)
            End Using
        End Function
    End Class

End Namespace
