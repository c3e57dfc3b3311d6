' Stand-in for SQL Server (SQLite-backed): the command. Runs a T-SQL batch statement by statement through the
' rewriter ("declare @x" / "set @x =" / "select @x = ..." keep variables that later statements get as parameters);
' the last statement gives the result. CommandType.StoredProcedure runs the stand-in's own procedure text.

Namespace SqlServerStandIn

    Public Class SqlServerStandInCommand
        Inherits DbCommand

        Private ReadOnly _parameters As New SqlServerStandInParameterCollection

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Cancel does nothing in this stub, unlike SqlCommand, which tries to stop a command that
        ''' is running.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Prepare does nothing here, unlike SqlCommand, which asks the server for a prepared form
        ''' of the command.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlServerStandInParameter
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using c = RunBatch()
                ' Only the count of the last statement comes back here, where SqlCommand gives the
                ' rows affected by the whole batch.
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using c = RunBatch()
                Return c.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Only the last statement's rows can be read here, since the earlier statements run
        ''' without a reader; in SQL Server each SELECT of the batch gives its own result set.
        ''' </summary>
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim c = RunBatch()
            Return New SqlServerStandInDataReader(c.ExecuteReader(behavior), behavior, SqlRewriter.BitColumns(c.CommandText))
        End Function

        ''' <summary>Runs every statement of the batch but the last and returns the last one, ready to run.</summary>
        Private Function RunBatch() As SqliteCommand
            Dim conn = DirectCast(Connection, SqlServerStandInConnection)
            ' A stored procedure's text comes from StandInProcedures, not from the database as in
            ' SQL Server.
            Dim text = If(CommandType = CommandType.StoredProcedure, StandInProcedures.Find(CommandText), CommandText)
            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim stringVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each p As DbParameter In _parameters
                Dim name = If(p.ParameterName.StartsWith("@"), p.ParameterName, "@" & p.ParameterName)
                vars(name) = ToSqlite(p.Value)
                If TypeOf p.Value Is String Then stringVars.Add(name)
            Next
            Dim statements = SqlRewriter.SplitStatements(text, "declare|select|set\s+@|insert|update|delete")
            If statements.Count = 0 Then statements.Add("SELECT 0 WHERE 0")
            For i = 0 To statements.Count - 2
                RunStatement(conn, statements(i), vars, stringVars)
            Next
            Dim last = statements.Last()
            If Regex.IsMatch(last, "^\s*(create|alter|drop)\b", RegexOptions.IgnoreCase) Then
                conn.RunDdl(last)
                last = "SELECT 0 WHERE 0"
            End If
            Return MakeCommand(conn, last, vars, stringVars)
        End Function

        Private Sub RunStatement(conn As SqlServerStandInConnection, s As String, vars As Dictionary(Of String, Object), stringVars As HashSet(Of String))
            Dim opt = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim m = Regex.Match(s, "^\s*declare\s+(@\w+)\s+(\w+(?:\s*\([^)]*\))?)(?:\s*=\s*(.+))?$", opt)
            If m.Success Then
                If Regex.IsMatch(m.Groups(2).Value, "char|text", RegexOptions.IgnoreCase) Then stringVars.Add(m.Groups(1).Value)
                s = "SELECT " & m.Groups(1).Value & " = " & If(m.Groups(3).Success, m.Groups(3).Value, "NULL")
            End If
            m = Regex.Match(s, "^\s*set\s+(@\w+\s*=.+)$", opt)
            If m.Success Then s = "SELECT " & m.Groups(1).Value
            If Regex.IsMatch(s, "^\s*(create|alter|drop)\b", RegexOptions.IgnoreCase) Then
                conn.RunDdl(s)
            ElseIf Regex.IsMatch(s, "^\s*select\s+@\w+\s*=(?!=)", RegexOptions.IgnoreCase) Then
                Dim targets As New List(Of String)
                Dim sql = Regex.Replace(s, "(?<=^\s*select\s+|,\s*)(@\w+)\s*=(?!=)", Function(x)
                                                                                      targets.Add(x.Groups(1).Value)
                                                                                      Return ""
                                                                                  End Function, opt)
                Using c = MakeCommand(conn, sql, vars, stringVars), r = c.ExecuteReader()
                    While r.Read()
                        For k = 0 To targets.Count - 1
                            vars(targets(k)) = ToSqlite(r.GetValue(k))
                        Next
                    End While
                End Using
            Else
                Using c = MakeCommand(conn, s, vars, stringVars)
                    c.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Private Function MakeCommand(conn As SqlServerStandInConnection, statement As String, vars As Dictionary(Of String, Object), stringVars As HashSet(Of String)) As SqliteCommand
            FunctionContext.Connection = conn
            Dim c As New SqliteCommand(New SqlRewriter(conn, stringVars).Rewrite(statement), conn.Inner) With {.CommandTimeout = CommandTimeout}
            conn.Commands.Add(c)
            If Transaction IsNot Nothing Then c.Transaction = DirectCast(Transaction, SqlServerStandInTransaction).Inner
            For Each kv In vars
                c.Parameters.Add(New SqliteParameter(kv.Key, kv.Value))
            Next
            Return c
        End Function

        ''' <summary>A .NET value as SQLite stores it: Guid and Date as sortable text, Boolean and Enum as integer.</summary>
        Friend Shared Function ToSqlite(v As Object) As Object
            If TSql.IsNull(v) Then Return DBNull.Value
            If TypeOf v Is Guid Then Return v.ToString()
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Boolean
                    Return If(CBool(v), 1L, 0L)
                Case TypeCode.DateTime
                    Return CDate(v).ToString(TSql.DateFormat, CultureInfo.InvariantCulture)
                Case TypeCode.Decimal, TypeCode.Single
                    Return CDbl(v)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64
                    Return Convert.ToInt64(v)
            End Select
            Return v
        End Function

    End Class

End Namespace
