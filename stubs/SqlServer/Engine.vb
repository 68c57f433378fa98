' Part of the SQL Server stand-in: runs the T-SQL that the program sends on SQLite.
' Only what the program's statements need: IF / BEGIN ... END control flow, OBJECT_ID,
' sys.databases and sys.foreign_keys, CREATE DATABASE [... FOR ATTACH], CREATE TABLE with
' IDENTITY, ALTER TABLE ... ADD CONSTRAINT ... FOREIGN KEY, GETDATE, ISNULL, CAST(... AS NVARCHAR)
' and string concatenation with +. Errors carry SQL Server's numbers.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Class StatementResult
    Public Columns As List(Of ColumnInfo)
    Public Rows As New List(Of Object())
    Public Count As Long
    Public Command As Integer
    Public Failure As SqlError
End Class

''' <summary>The databases: one SQLite file each in the data folder, or a file attached by its path.</summary>
Friend Class DataStore
    Public ReadOnly Folder As String
    Public ReadOnly Lock As New Object()

    Public Sub New(folder As String)
        Me.Folder = folder
        Directory.CreateDirectory(folder)
    End Sub

    ' NAME.db in the folder, or the path written in NAME.attach; Nothing when there is none
    Public Function PathOf(name As String) As String
        Dim own = Path.Combine(Folder, name & ".db")
        If File.Exists(own) Then Return own
        Dim pointer = Path.Combine(Folder, name & ".attach")
        Return If(File.Exists(pointer), File.ReadAllText(pointer).Trim(), Nothing)
    End Function

    Public Function Names() As List(Of String)
        Return Directory.GetFiles(Folder).Where(Function(f) f.EndsWith(".db") OrElse f.EndsWith(".attach")).
            Select(Function(f) Path.GetFileNameWithoutExtension(f)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Public Sub Create(name As String)
        SyncLock Lock
            If name.Equals("master", StringComparison.OrdinalIgnoreCase) OrElse PathOf(name) IsNot Nothing Then
                Throw New SqlError(1801, $"Database '{name}' already exists. Choose a different database name.")
            End If
            Using con As New SqliteConnection($"Data Source={Path.Combine(Folder, name & ".db")}")
                con.Open()
                Using cmd = con.CreateCommand()
                    cmd.CommandText = "CREATE TABLE sys_foreign_keys(name TEXT COLLATE NOCASE, parent_table TEXT, referenced_table TEXT)"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End SyncLock
    End Sub

    ' Only a file of the stand-in's own format (SQLite with sys_foreign_keys) can be attached
    Public Sub Attach(name As String, file As String)
        SyncLock Lock
            If name.Equals("master", StringComparison.OrdinalIgnoreCase) OrElse PathOf(name) IsNot Nothing Then
                Throw New SqlError(1801, $"Database '{name}' already exists. Choose a different database name.")
            End If
            If Not IO.File.Exists(file) Then
                Throw New SqlError(5120, $"Unable to open the physical file ""{file}"". Operating system error 2: ""2(The system cannot find the file specified.)"".")
            End If
            Dim valid = False
            Try
                Using con As New SqliteConnection($"Data Source={file};Mode=ReadOnly;Pooling=False")
                    con.Open()
                    Using cmd = con.CreateCommand()
                        cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE name='sys_foreign_keys'"
                        valid = CLng(cmd.ExecuteScalar()) = 1
                    End Using
                End Using
            Catch ex As SqliteException
            End Try
            If Not valid Then
                Throw New SqlError(5172, $"The header for file '{file}' is not a valid database file header. The FILE SIZE property is incorrect.")
            End If
            IO.File.WriteAllText(Path.Combine(Folder, name & ".attach"), file)
        End SyncLock
    End Sub
End Class

''' <summary>One session's database context.</summary>
Friend Class Engine
    Implements IDisposable

    Private ReadOnly store As DataStore
    Private con As SqliteConnection
    Private dbName As String

    Public Sub New(store As DataStore)
        Me.store = store
    End Sub

    Public Sub Use(name As String)
        Dim file As String = Nothing
        If Not name.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            file = store.PathOf(name)
            If file Is Nothing Then
                Throw New SqlError(4060, $"Cannot open database ""{name}"" requested by the login. The login failed.", 11)
            End If
        End If
        con?.Dispose()
        ' Master is an in-memory SQLite database in this stub, so a table created while master is
        ' current is lost when Use switches database or the session ends, whereas SQL Server keeps
        ' it.
        con = New SqliteConnection(If(file Is Nothing, "Data Source=:memory:", $"Data Source={file};Default Timeout=30"))
        con.Open()
        dbName = name
        Run("PRAGMA foreign_keys=ON")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        con?.Dispose()
    End Sub

    Public Sub Execute(sql As String, parameters As Dictionary(Of String, Object), results As List(Of StatementResult))
        If con Is Nothing Then Use("master")
        ' sys_databases exists only while master is current and holds only a name column, so
        ' sys.databases queried from another database fails with error 208 here, unlike SQL
        ' Server, where that view is visible from every database.
        If dbName.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            ' sys.databases of master is read from the data folder each time
            Run("DROP TABLE IF EXISTS sys_databases; CREATE TABLE sys_databases(name TEXT COLLATE NOCASE)")
            For Each n In store.Names().Append("master")
                Run("INSERT INTO sys_databases VALUES (@n)", New Dictionary(Of String, Object) From {{"@n", n}})
            Next
        End If
        Dim tokens = Tokenize(sql)
        Dim i = 0
        For Each s In ParseBlock(tokens, i, False)
            RunStatement(s, parameters, results)
        Next
    End Sub

    '--- statements ----------------------------------------------------------

    Private Class Statement
        Public Tokens As List(Of Token)        ' a plain statement
        Public Condition As List(Of Token)     ' IF
        Public Body As List(Of Statement)      ' IF branch or BEGIN ... END
    End Class

    Private Shared ReadOnly StatementWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "IF", "BEGIN", "END", "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER"}

    Private Function ParseBlock(tokens As List(Of Token), ByRef i As Integer, untilEnd As Boolean) As List(Of Statement)
        Dim list As New List(Of Statement)
        While i < tokens.Count
            If tokens(i).Text = ";" Then
                i += 1
            ElseIf untilEnd AndAlso tokens(i).IsWord("END") Then
                i += 1
                Return list
            Else
                list.Add(ParseStatement(tokens, i))
            End If
        End While
        If untilEnd Then Throw New SqlError(102, "Incorrect syntax near 'BEGIN'.", 15)
        Return list
    End Function

    Private Function ParseStatement(tokens As List(Of Token), ByRef i As Integer) As Statement
        Dim t = tokens(i)
        If t.IsWord("IF") Then
            i += 1
            Dim s As New Statement With {.Condition = ReadClause(tokens, i, False)}
            s.Body = New List(Of Statement) From {ParseStatement(tokens, i)}
            Return s
        ElseIf t.IsWord("BEGIN") Then
            i += 1
            Return New Statement With {.Body = ParseBlock(tokens, i, True)}
        End If
        Return New Statement With {.Tokens = ReadClause(tokens, i, True)}
    End Function

    ' Tokens up to the next statement at parenthesis depth 0; INSERT ... SELECT stays one statement
    Private Function ReadClause(tokens As List(Of Token), ByRef i As Integer, includeFirst As Boolean) As List(Of Token)
        Dim list As New List(Of Token)
        Dim depth = 0
        Dim start = i
        While i < tokens.Count
            Dim t = tokens(i)
            If depth = 0 AndAlso (i > start OrElse Not includeFirst) Then
                If t.Text = ";" Then Exit While
                If t.Kind = TokenKind.Word AndAlso StatementWords.Contains(t.Text) AndAlso
                   Not (t.IsWord("SELECT") AndAlso list.Count > 0 AndAlso list(0).IsWord("INSERT")) Then Exit While
            End If
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            list.Add(t)
            i += 1
        End While
        If list.Count = 0 Then Throw New SqlError(102, $"Incorrect syntax near '{If(i < tokens.Count, tokens(i).Text, "")}'.", 15)
        Return list
    End Function

    Private Sub RunStatement(s As Statement, parameters As Dictionary(Of String, Object), results As List(Of StatementResult))
        If s.Condition IsNot Nothing Then
            Dim result = Query("SELECT CASE WHEN " & Translate(s.Condition) & " THEN 1 ELSE 0 END", parameters)
            If CLng(result.Rows(0)(0)) = 1 Then s.Body.ForEach(Sub(b) RunStatement(b, parameters, results))
            Return
        End If
        If s.Body IsNot Nothing Then
            s.Body.ForEach(Sub(b) RunStatement(b, parameters, results))
            Return
        End If

        Dim tokens = s.Tokens
        Dim text = String.Join(" ", tokens.Select(Function(t) t.Text))
        Dim first = tokens(0).Text.ToUpperInvariant()
        Dim second = If(tokens.Count > 1, tokens(1).Text.ToUpperInvariant(), "")
        If first = "CREATE" AndAlso second = "DATABASE" Then
            CreateDatabase(tokens)
        ElseIf first = "CREATE" AndAlso second = "TABLE" Then
            Run(CreateTableSql(Translate(tokens)), parameters)
        ElseIf first = "ALTER" AndAlso Regex.IsMatch(text, "\bFOREIGN\s+KEY\b", RegexOptions.IgnoreCase) Then
            AddForeignKey(text)
        ElseIf first = "SELECT" Then
            Dim result = Query(Translate(tokens), parameters)
            result.Command = &HC1
            results.Add(result)
        ElseIf first = "INSERT" OrElse first = "UPDATE" OrElse first = "DELETE" Then
            Dim count = Run(Translate(tokens), parameters, first)
            results.Add(New StatementResult With {.Count = count, .Command = If(first = "INSERT", &HC3, If(first = "DELETE", &HC4, &HC5))})
        Else
            Run(Translate(tokens), parameters)
        End If
    End Sub

    ' CREATE DATABASE [name] or CREATE DATABASE [name] ON (FILENAME='...')[, (...)] FOR ATTACH
    Private Sub CreateDatabase(tokens As List(Of Token))
        Dim name = tokens(2).Text.Trim("["c, "]"c)
        If tokens.Last().IsWord("ATTACH") Then
            Dim file = tokens.First(Function(t) t.Kind = TokenKind.Str)
            store.Attach(name, Unquote(file.Text))
        Else
            store.Create(name)
        End If
    End Sub

    ' INT IDENTITY(1,1) PRIMARY KEY becomes SQLite's own counter; NVARCHAR compares without case
    ' as under SQL Server's default collation; DECIMAL is kept as REAL so that sums stay decimal.
    Private Shared Function CreateTableSql(sql As String) As String
        ' DECIMAL columns get SQLite's REAL affinity, so values are stored as binary floating
        ' point rather than SQL Server's exact decimals, and a VARCHAR or NVARCHAR length is not
        ' enforced: a longer string is stored whole where SQL Server rejects it.
        sql = Regex.Replace(sql, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\b(N?VARCHAR\s*\(\s*\d+\s*\))", "$1 COLLATE NOCASE", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\bDECIMAL\s*\(", "DECIMAL_REAL(", RegexOptions.IgnoreCase)
    End Function

    ' SQLite adds no constraint to an existing table: the table is built again with it
    Private Sub AddForeignKey(text As String)
        Dim m = Regex.Match(text, "ALTER\s+TABLE\s+\[?(\w+)\]?\s+ADD\s+CONSTRAINT\s+\[?(\w+)\]?\s+FOREIGN\s+KEY\s*\(([^)]*)\)\s*REFERENCES\s+\[?(\w+)\]?\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New SqlError(102, "Incorrect syntax near 'FOREIGN'.", 15)
        Dim table = m.Groups(1).Value
        Dim name = m.Groups(2).Value
        Dim createSql = TryCast(Query("SELECT sql FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE",
                                      New Dictionary(Of String, Object) From {{"@t", table}}).Rows.FirstOrDefault()?(0), String)
        If createSql Is Nothing Then Throw New SqlError(4902, $"Cannot find the object ""{table}"" because it does not exist or you do not have permissions.")
        Dim body = createSql.Substring(createSql.IndexOf("("c))
        body = body.Substring(0, body.LastIndexOf(")"c)) & $", CONSTRAINT {name} FOREIGN KEY ({m.Groups(3).Value}) REFERENCES {m.Groups(4).Value}({m.Groups(5).Value}))"
        Run("PRAGMA foreign_keys=OFF")
        Try
            Run("BEGIN")
            Run($"CREATE TABLE {table}__new {body}")
            Run($"INSERT INTO {table}__new SELECT * FROM {table}")
            Run($"DROP TABLE {table}")
            Run($"ALTER TABLE {table}__new RENAME TO {table}")
            Run("INSERT INTO sys_foreign_keys VALUES (@n, @p, @r)", New Dictionary(Of String, Object) From {{"@n", name}, {"@p", table}, {"@r", m.Groups(4).Value}})
            If Query($"PRAGMA foreign_key_check({table})", Nothing).Rows.Count > 0 Then
                Throw New SqlError(547, $"The ALTER TABLE statement conflicted with the FOREIGN KEY constraint ""{name}"". The conflict occurred in database ""{dbName}"", table ""dbo.{m.Groups(4).Value}"".")
            End If
            Run("COMMIT")
        Catch
            Run("ROLLBACK")
            Throw
        Finally
            Run("PRAGMA foreign_keys=ON")
        End Try
    End Sub

    '--- translation ---------------------------------------------------------

    Private Shared Function Translate(tokens As List(Of Token)) As String
        Dim out As New List(Of String)
        Dim textEnds As New HashSet(Of Integer)   ' ")" that closes a CAST(... AS NVARCHAR)
        Dim castStarts As New Stack(Of Integer)
        Dim i = 0
        While i < tokens.Count
            Dim t = tokens(i)
            Dim nextText = If(i + 1 < tokens.Count, tokens(i + 1).Text, "")
            If t.IsWord("GETDATE") AndAlso nextText = "(" Then
                out.Add("strftime('%Y-%m-%d %H:%M:%f','now','localtime')")
                i += 3
                Continue While
            ElseIf t.IsWord("ISNULL") Then
                out.Add("IFNULL")
            ElseIf t.IsWord("OBJECT_ID") AndAlso nextText = "(" Then
                ' OBJECT_ID here gives 1 for an existing table and NULL for anything else,
                ' including views and other objects, while SQL Server returns the object's id for
                ' any schema object; only tests against NULL behave alike.
                out.Add($"(SELECT 1 FROM sqlite_master WHERE type='table' AND name={tokens(i + 2).Text} COLLATE NOCASE)")
                i = tokens.FindIndex(i, Function(x) x.Text = ")") + 1
                Continue While
            ElseIf t.IsWord("sys") AndAlso nextText = "." Then
                out.Add("sys_" & tokens(i + 2).Text)
                i += 3
                Continue While
            ElseIf t.IsWord("AS") AndAlso Regex.IsMatch(nextText, "^N?(VAR)?CHAR$", RegexOptions.IgnoreCase) Then
                ' The target length is dropped, so CAST(x AS NVARCHAR(5)) is not cut to five
                ' characters as it is in SQL Server.
                out.Add("AS TEXT")
                i += 2
                If i < tokens.Count AndAlso tokens(i).Text = "(" Then i = tokens.FindIndex(i, Function(x) x.Text = ")") + 1
                If castStarts.Count > 0 Then textEnds.Add(castStarts.Peek())
                Continue While
            ElseIf t.Text = "(" Then
                castStarts.Push(If(i > 0 AndAlso tokens(i - 1).IsWord("CAST"), i, -1))
                out.Add(t.Text)
            ElseIf t.Text = ")" Then
                Dim opened = If(castStarts.Count > 0, castStarts.Pop(), -1)
                out.Add(If(textEnds.Contains(opened), ")" & ChrW(1), ")"))
            ElseIf t.Text = "+" Then
                ' + joins strings when a side is a string literal or a CAST to NVARCHAR
                Dim prevText = If(out.Count > 0, out(out.Count - 1), "")
                ' The choice rests on the neighbouring tokens, not on types: two string columns
                ' joined with + are added as numbers by SQLite, where SQL Server concatenates
                ' them.
                Dim joins = prevText.StartsWith("'") OrElse prevText.EndsWith(ChrW(1)) OrElse
                            nextText.StartsWith("'") OrElse tokens(i + 1).IsWord("CAST")
                out.Add(If(joins, "||", "+"))
            Else
                out.Add(t.Text)
            End If
            i += 1
        End While
        Return String.Join(" ", out).Replace(ChrW(1), "")
    End Function

    Private Shared Function Unquote(s As String) As String
        Return s.Substring(1, s.Length - 2).Replace("''", "'")
    End Function

    '--- running on SQLite ---------------------------------------------------

    Private Function NewCommand(sql As String, parameters As Dictionary(Of String, Object)) As SqliteCommand
        Dim cmd = con.CreateCommand()
        cmd.CommandText = sql
        If parameters IsNot Nothing Then
            For Each p In parameters
                If sql.IndexOf(p.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
        End If
        Return cmd
    End Function

    Private Function Run(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing, Optional verb As String = Nothing) As Integer
        Try
            Using cmd = NewCommand(sql, parameters)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw ToSqlError(ex, sql, verb)
        End Try
    End Function

    Private Function Query(sql As String, parameters As Dictionary(Of String, Object)) As StatementResult
        Dim result As New StatementResult With {.Columns = New List(Of ColumnInfo)}
        Try
            Using cmd = NewCommand(sql, parameters), r = cmd.ExecuteReader()
                For c = 0 To r.FieldCount - 1
                    Dim name = r.GetName(c)
                    result.Columns.Add(New ColumnInfo With {.Name = If(Regex.IsMatch(name, "^[A-Za-z_]\w*$"), name, "")})
                Next
                ' read on the first row, where a computed column shows the storage class of its value
                Dim declared As List(Of String) = Nothing
                While r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    result.Rows.Add(values)
                    If declared Is Nothing Then declared = DeclaredTypes(r)
                End While
                If declared Is Nothing Then declared = DeclaredTypes(r)
                For c = 0 To result.Columns.Count - 1
                    SetKind(result.Columns(c), declared(c), result.Rows.Select(Function(v) v(c)).FirstOrDefault(Function(v) v IsNot DBNull.Value))
                    For Each row In result.Rows
                        row(c) = Convert(row(c), result.Columns(c).Kind)
                    Next
                Next
            End Using
        Catch ex As SqliteException
            Throw ToSqlError(ex, sql, "SELECT")
        End Try
        Return result
    End Function

    ' The declared type of each table column; a computed one gives its value's storage class
    Private Shared Function DeclaredTypes(r As SqliteDataReader) As List(Of String)
        Return Enumerable.Range(0, r.FieldCount).Select(Function(c)
                                                            Try
                                                                Return r.GetDataTypeName(c).ToUpperInvariant()
                                                            Catch ex As Exception
                                                                Return ""
                                                            End Try
                                                        End Function).ToList()
    End Function

    ' Declared column types map to SQL Server's; computed values take the type of their value
    Private Shared Sub SetKind(col As ColumnInfo, declared As String, sample As Object)
        Dim size = Regex.Match(declared, "\((\d+)(?:\s*,\s*(\d+))?\)")
        If declared.StartsWith("NVARCHAR") OrElse declared.StartsWith("VARCHAR") Then
            col.Kind = SqlKind.NVarChar
            If size.Success Then col.Size = Integer.Parse(size.Groups(1).Value)
        ElseIf declared.StartsWith("DECIMAL") Then
            col.Kind = SqlKind.Decimal
            If size.Success Then col.Precision = Integer.Parse(size.Groups(1).Value)
            If size.Groups(2).Success Then col.Scale = Integer.Parse(size.Groups(2).Value)
        ElseIf declared = "DATE" Then
            col.Kind = SqlKind.Date
        ElseIf declared = "DATETIME" Then
            col.Kind = SqlKind.DateTime
        ElseIf declared = "BIT" Then
            col.Kind = SqlKind.Bit
        ElseIf declared = "INT" OrElse (declared = "INTEGER" AndAlso Not TypeOf sample Is Double AndAlso Not TypeOf sample Is String) Then
            col.Kind = If(TypeOf sample Is Long AndAlso (CLng(sample) > Integer.MaxValue OrElse CLng(sample) < Integer.MinValue), SqlKind.BigInt, SqlKind.Int)
        ElseIf TypeOf sample Is Double Then
            col.Kind = SqlKind.Decimal
        ElseIf TypeOf sample Is String Then
            col.Kind = SqlKind.NVarChar
        Else
            col.Kind = SqlKind.Int
        End If
    End Sub

    Private Shared Function Convert(v As Object, kind As SqlKind) As Object
        If v Is DBNull.Value Then Return v
        Dim inv = CultureInfo.InvariantCulture
        Select Case kind
            Case SqlKind.Int : Return System.Convert.ToInt32(v, inv)
            Case SqlKind.BigInt : Return System.Convert.ToInt64(v, inv)
            Case SqlKind.Bit : Return System.Convert.ToInt64(v, inv) <> 0
            Case SqlKind.Decimal : Return System.Convert.ToDecimal(v, inv)
            Case SqlKind.Date, SqlKind.DateTime : Return Date.Parse(System.Convert.ToString(v, inv), inv)
            Case Else : Return System.Convert.ToString(v, inv)
        End Select
    End Function

    ' SQLite's messages become SQL Server's errors
    Private Function ToSqlError(ex As SqliteException, sql As String, verb As String) As SqlError
        Dim msg = ex.Message
        Dim m As Match
        m = Regex.Match(msg, "no such table: (?:main\.)?(\w+)")
        If m.Success Then Return New SqlError(208, $"Invalid object name '{m.Groups(1).Value}'.")
        m = Regex.Match(msg, "no such column: (?:\w+\.)?(\w+)")
        If m.Success Then Return New SqlError(207, $"Invalid column name '{m.Groups(1).Value}'.")
        m = Regex.Match(msg, "table (\w+) already exists")
        If m.Success Then Return New SqlError(2714, $"There is already an object named '{m.Groups(1).Value}' in the database.")
        m = Regex.Match(msg, "UNIQUE constraint failed: (\w+)\.")
        ' Every UNIQUE failure is reported as a primary key violation named PK_ plus the table,
        ' whereas SQL Server names the constraint that failed and reports a unique index with
        ' error 2601 and a unique constraint as UNIQUE KEY.
        If m.Success Then Return New SqlError(2627, $"Violation of PRIMARY KEY constraint 'PK_{m.Groups(1).Value}'. Cannot insert duplicate key in object 'dbo.{m.Groups(1).Value}'.", 14)
        m = Regex.Match(msg, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlError(515, $"Cannot insert the value NULL into column '{m.Groups(2).Value}', table '{dbName}.dbo.{m.Groups(1).Value}'; column does not allow nulls. {verb} fails.")
        If msg.Contains("FOREIGN KEY constraint failed") Then
            ' The constraint name is guessed as the first recorded key whose parent or referenced
            ' table is named in the statement, falling back to FK; SQL Server names the key that
            ' actually failed.
            Dim fk = Query("SELECT name, parent_table, referenced_table FROM sys_foreign_keys", Nothing).Rows.
                FirstOrDefault(Function(row) Regex.IsMatch(sql, $"\b({row(1)}|{row(2)})\b", RegexOptions.IgnoreCase))
            Dim name = If(fk Is Nothing, "FK", CStr(fk(0)))
            Return New SqlError(547, $"The {verb} statement conflicted with the FOREIGN KEY constraint ""{name}"". The conflict occurred in database ""{dbName}"".")
        End If
        m = Regex.Match(msg, "near ""([^""]*)"": syntax error")
        If m.Success Then Return New SqlError(102, $"Incorrect syntax near '{m.Groups(1).Value}'.", 15)
        ' Any other SQLite message is passed on unchanged under number 50000, where SQL Server
        ' would give its own number and text.
        Return New SqlError(50000, msg)
    End Function

    '--- tokens --------------------------------------------------------------

    Private Enum TokenKind
        Word
        Str
        Other
    End Enum

    Private Class Token
        Public Text As String
        Public Kind As TokenKind
        Public Function IsWord(w As String) As Boolean
            Return Kind = TokenKind.Word AndAlso Text.Equals(w, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Private Shared ReadOnly TokenPattern As New Regex(
        "\s+|--[^\n]*|/\*.*?\*/|(?<str>N?'(?:[^']|'')*')|(?<word>[A-Za-z_][\w$#]*|\[[^\]]*\])|@\w+|\d+(?:\.\d+)?|<>|<=|>=|!=|\|\||.",
        RegexOptions.Singleline)

    Private Shared Function Tokenize(sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        For Each m As Match In TokenPattern.Matches(sql)
            Dim v = m.Value
            If v.Trim() = "" OrElse v.StartsWith("--") OrElse v.StartsWith("/*") Then Continue For
            If m.Groups("str").Success Then
                list.Add(New Token With {.Text = If(v.StartsWith("N"), v.Substring(1), v), .Kind = TokenKind.Str})
            Else
                list.Add(New Token With {.Text = v, .Kind = If(m.Groups("word").Success, TokenKind.Word, TokenKind.Other)})
            End If
        Next
        Return list
    End Function

End Class
