' Stand-in for SQL Server (SQLite-backed): the connection. Connection string keys: "Data Source" (the main SQLite
' file, dbo) and "Schema" (folder of *.sql files run in name order when the file does not exist yet);
' |DataDirectory| is AppDomain's "DataDirectory". Every other schema lives in "<main name>.<schema>.db" beside the
' main file, attached on every open. Views that cross databases are kept as temp views, made again on every open.

Namespace SqlServerStandIn

    Public Class SqlServerStandInConnection
        Inherits DbConnection

        Private Shared ReadOnly DefaultSchemas As String() = {"TORTERIO_DOX", "rkv", "DI"}
        Private Shared ReadOnly CreateLock As New Object
        Private Shared ReadOnly Catalogs As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
        Private Shared ReadOnly Ignored As New Regex("^\s*(set|use|print|grant|exec|execute)\b|^\s*alter\s+table\s+\S+\s+(with\s+(no)?check\s+)?(add\s+constraint|check|nocheck)\b", RegexOptions.IgnoreCase)
        Private Shared ReadOnly CreateView As New Regex("^\s*create\s+view\s+(?:(\[?\w+\]?)\s*\.\s*)?(\[?\w+\]?)\s+as\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly CreateTrigger As New Regex("^\s*create\s+trigger\s+(\w+)\s+on\s+(\w+)\s+after\s+insert\s+as\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Private _connectionString As String
        Private _file As String
        Friend Inner As SqliteConnection
        ''' <summary>Attached schema name by lower-case name.</summary>
        Friend ReadOnly Schemas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>"schema.view" of the views kept as temp views.</summary>
        Friend ReadOnly TempViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>SQLite commands made for this connection, disposed on Close (their statements hold the file).</summary>
        Friend ReadOnly Commands As New List(Of SqliteCommand)

        Shared Sub New()
            For Each t In GetType(SqlServerStandInConnection).Assembly.GetTypes().Where(Function(x) x.IsSubclassOf(GetType(SqliteFunction)) AndAlso x.IsDefined(GetType(SqliteFunctionAttribute), False))
                SqliteFunction.RegisterFunction(t)
            Next
        End Sub

        Public Sub New()
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                ' Always "main" here, whatever the connection string says, where SqlConnection
                ' gives the current database's name.
                Return "main"
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                ' The full path of the SQLite file, where SqlConnection gives the server's name.
                Return _file
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' The SQLite library's version, not a SQL Server version string such as callers of
                ' SqlConnection may parse.
                Return "SQLite " & SqliteConnection.SQLiteVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, Inner.State)
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            ' Always throws here, where SqlConnection switches to the named database.
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlServerStandInCommand With {.Connection = Me}
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level is ignored, and the SQLite transaction is begun with its
            ' default, unlike SqlConnection, which begins the transaction at the level asked for.
            Return New SqlServerStandInTransaction(Me, Inner.BeginTransaction())
        End Function

        Public Overrides Sub Close()
            For Each c In Commands
                c.Dispose()
            Next
            Commands.Clear()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides Sub Open()
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = _connectionString}
            _file = Resolve(CStr(b("Data Source")))
            Schemas.Clear()
            TempViews.Clear()
            ' Opening a connection that is open already does not throw here as SqlConnection does:
            ' a new inner connection takes the place of the current one, and the old one is not
            ' closed.
            Inner = New SqliteConnection("Data Source=" & _file)
            SyncLock CreateLock
                Dim isNew = Not File.Exists(_file)
                Inner.Open()
                For Each name In DefaultSchemas.Concat(Directory.GetFiles(Path.GetDirectoryName(_file), Path.GetFileNameWithoutExtension(_file) & ".*.db").
                                 Select(Function(f) Path.GetFileNameWithoutExtension(f).Substring(Path.GetFileNameWithoutExtension(_file).Length + 1)))
                    EnsureSchema(name)
                Next
                If isNew AndAlso b.ContainsKey("Schema") Then
                    Try
                        For Each f In Directory.GetFiles(Resolve(CStr(b("Schema"))), "*.sql").OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                            For Each statement In SqlRewriter.SplitStatements(File.ReadAllText(f), "create|alter|insert|drop|use|print|grant|exec")
                                Try
                                    RunDdl(statement)
                                Catch ex As SqliteException
                                    Throw New InvalidOperationException($"{Path.GetFileName(f)}: {ex.Message.Replace(vbLf, " ")} in: {New SqlRewriter(Me, Nothing).Rewrite(statement)}", ex)
                                End Try
                            Next
                        Next
                    Catch
                        Inner.Close()
                        For Each f In Directory.GetFiles(Path.GetDirectoryName(_file), Path.GetFileNameWithoutExtension(_file) & ".*db")
                            File.Delete(f)
                        Next
                        Throw
                    End Try
                End If
            End SyncLock
            If Exec("SELECT count(*) FROM main.sqlite_master WHERE name = 'standin_views'") > 0 Then
                For Each row In Rows("SELECT schema_name, view_name, sql FROM main.standin_views ORDER BY rowid")
                    Exec(CStr(row(2)))
                    TempViews.Add(row(0) & "." & row(1))
                Next
            End If
            Dim tables = Schemas.Values.Concat({"main"}).Select(Function(s) $"SELECT '{If(s = "main", "dbo", s)}' COLLATE NOCASE AS TABLE_SCHEMA, " &
                $"name COLLATE NOCASE AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM ""{s}"".sqlite_master " &
                "WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' AND name <> 'standin_views'")
            If TempViews.Count > 0 Then tables = tables.Concat({"SELECT schema_name, view_name, 'VIEW' FROM main.standin_views"})
            Exec("CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS " & String.Join(" UNION ALL ", tables))
        End Sub

        Private Shared Function Resolve(value As String) As String
            Dim dataDir = CStr(AppDomain.CurrentDomain.GetData("DataDirectory"))
            If String.IsNullOrEmpty(dataDir) Then dataDir = AppDomain.CurrentDomain.BaseDirectory
            If Not dataDir.EndsWith(Path.DirectorySeparatorChar) Then dataDir &= Path.DirectorySeparatorChar
            Return Path.GetFullPath(value.Replace("|DataDirectory|", dataDir))
        End Function

        ''' <summary>Attaches "main name.schema.db" as schema (ISH_DOX is TORTERIO_DOX; dbo is main) and returns the name to use.</summary>
        Friend Function EnsureSchema(name As String) As String
            name = name.Trim("["c, "]"c)
            If name.Equals("ISH_DOX", StringComparison.OrdinalIgnoreCase) Then name = "TORTERIO_DOX"
            If name.Equals("dbo", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("main", StringComparison.OrdinalIgnoreCase) Then Return "main"
            If Not Schemas.ContainsKey(name) Then
                Exec($"ATTACH DATABASE @p0 AS ""{name}""", Path.Combine(Path.GetDirectoryName(_file), Path.GetFileNameWithoutExtension(_file) & "." & name & ".db"))
                Schemas(name) = name
            End If
            Return Schemas(name)
        End Function

        ''' <summary>Runs SQLite SQL with parameters @p0, @p1, ...; returns the first value when it is a number.</summary>
        Friend Function Exec(sql As String, ParamArray values As Object()) As Long
            Dim result = Rows(sql, values)
            Return If(result.Count > 0 AndAlso TypeOf result(0)(0) Is Long, CLng(result(0)(0)), 0L)
        End Function

        Private Function Rows(sql As String, ParamArray values As Object()) As List(Of Object())
            Dim result As New List(Of Object())
            Using c As New SqliteCommand(sql, Inner)
                For i = 0 To values.Length - 1
                    c.Parameters.Add(New SqliteParameter("@p" & i, values(i)))
                Next
                Using r = c.ExecuteReader()
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        r.GetValues(row)
                        result.Add(row)
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>Runs one DDL statement (from a schema file or a command): CREATE SCHEMA attaches, CREATE VIEW is made
        ''' in its schema's database, or as a recorded temp view when it reaches into other databases; CREATE TRIGGER (after
        ''' insert) becomes a SQLite row trigger.</summary>
        Friend Sub RunDdl(statement As String)
            SyncLock Catalogs
                Catalogs.Remove(_file)
            End SyncLock
            If Ignored.IsMatch(statement) Then Return
            Dim m = Regex.Match(statement, "^\s*create\s+schema\s+(\[?\w+\]?)", RegexOptions.IgnoreCase)
            If m.Success Then
                EnsureSchema(m.Groups(1).Value)
                Return
            End If
            Dim rw As New SqlRewriter(Me, Nothing)
            m = CreateTrigger.Match(statement)
            If m.Success Then
                ' An AFTER INSERT trigger of dbo runs for each new row, "inserted" being that row.
                Dim table = m.Groups(2).Value, inserted = $"(SELECT * FROM ""{table}"" WHERE rowid = NEW.rowid)"
                Exec($"CREATE TRIGGER ""{m.Groups(1).Value}"" AFTER INSERT ON ""{table}"" BEGIN {Regex.Replace(rw.Rewrite(m.Groups(3).Value), "\binserted\b", inserted, RegexOptions.IgnoreCase)}; END")
                ' SQLite fires the newest trigger first: the identity is made again, so that the row has its ID before.
                Dim identity = Rows("SELECT sql FROM sqlite_master WHERE type = 'trigger' AND name = @p0", table & "_identity")
                If identity.Count > 0 Then Exec($"DROP TRIGGER ""{table}_identity""") : Exec(CStr(identity(0)(0)))
                Return
            End If
            m = CreateView.Match(statement)
            If Not m.Success Then
                Dim sql = rw.Rewrite(statement)
                Dim t = Regex.Match(sql, "^\s*create\s+table\s+(\w+)\.", RegexOptions.IgnoreCase)
                If t.Success Then EnsureSchema(t.Groups(1).Value)
                Exec(sql)
                Return
            End If
            Dim schema = EnsureSchema(If(m.Groups(1).Success, m.Groups(1).Value, "dbo"))
            Dim name = m.Groups(2).Value.Trim("["c, "]"c)
            Dim body = rw.Rewrite(m.Groups(3).Value)
            Try
                Exec($"CREATE VIEW ""{schema}"".""{name}"" AS {Regex.Replace(body, $"\b{schema}\.", "", RegexOptions.IgnoreCase)}")
                Exec($"SELECT * FROM ""{schema}"".""{name}"" LIMIT 0")
            Catch ex As SqliteException
                Exec($"DROP VIEW IF EXISTS ""{schema}"".""{name}""")
                Dim sql = $"CREATE TEMP VIEW IF NOT EXISTS ""{name}"" AS {body}"
                Exec(sql)
                Exec("CREATE TABLE IF NOT EXISTS main.standin_views (schema_name TEXT, view_name TEXT, sql TEXT)")
                Exec("INSERT INTO main.standin_views VALUES (@p0, @p1, @p2)", If(schema = "main", "dbo", schema), name, sql)
                TempViews.Add(schema & "." & name)
            End Try
        End Sub

        ''' <summary>Names of the columns declared with a text type in every table and view that has them (for the + rule).</summary>
        Friend ReadOnly Property StringColumns As HashSet(Of String)
            Get
                SyncLock Catalogs
                    If Not Catalogs.ContainsKey(_file) Then
                        Dim text As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), other As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each s In Schemas.Values.Concat({"main", "temp"})
                            For Each row In Rows($"SELECT p.name, p.type FROM ""{s}"".sqlite_master m JOIN pragma_table_info(m.name, '{s}') p WHERE m.type IN ('table', 'view')")
                                If Regex.IsMatch(CStr(row(1)), "char|text|sysname", RegexOptions.IgnoreCase) Then text.Add(CStr(row(0))) Else other.Add(CStr(row(0)))
                            Next
                        Next
                        text.ExceptWith(other)
                        Catalogs(_file) = text
                    End If
                    Return Catalogs(_file)
                End SyncLock
            End Get
        End Property

    End Class

End Namespace
