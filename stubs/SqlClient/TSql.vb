' Stands in for SQL Server itself, behind the client types of SqlClient.vb: a T-SQL batch is split
' into statements and run one by one on the database's SQLite file. Each statement is translated by
' general rules (TOP, ISNULL, GETDATE, CAST AS DATE, string +, OUTPUT, FOR XML PATH, lock hints,
' IDENTITY, computed columns, ...); batches keep their variables, IF and BEGIN/END, @@ROWCOUNT and
' BEGIN/COMMIT TRANSACTION; the catalog views, CREATE DATABASE, BACKUP and RESTORE work on the files.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.SqlClient

    Friend Class TSql

        Friend Class ResultSet
            Public Names As New List(Of String)
            Public Rows As New List(Of Object())
        End Class

        Private Class Tok
            Public ReadOnly Kind As Char   ' W word or [name], S string, N number, V @variable, P punctuation
            Public ReadOnly Text As String

            Sub New(kind As Char, text As String)
                Me.Kind = kind
                Me.Text = text
            End Sub

            Function Eq(ParamArray words As String()) As Boolean
                Return Kind = "W"c AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
            End Function

            ReadOnly Property Bare As String
                Get
                    Return Text.Trim("["c, "]"c)
                End Get
            End Property
        End Class

        Private Class Stmt
            Public Toks As List(Of Tok)      ' the statement, or the condition of an IF
            Public Block As List(Of Stmt)    ' BEGIN ... END
            Public IfTrue, IfFalse As Stmt
        End Class

        Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly Starters As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "IF", "BEGIN", "END", "ELSE", "DECLARE", "SET", "COMMIT", "EXEC", "EXECUTE", "BACKUP", "RESTORE"}
        Private Shared ReadOnly TypeIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"image", 34}, {"text", 35}, {"date", 40}, {"tinyint", 48}, {"smallint", 52}, {"int", 56}, {"integer", 56}, {"smalldatetime", 58},
            {"real", 59}, {"money", 60}, {"datetime", 61}, {"float", 62}, {"ntext", 99}, {"bit", 104}, {"decimal", 106}, {"numeric", 108},
            {"bigint", 127}, {"varbinary", 165}, {"varchar", 167}, {"char", 175}, {"nvarchar", 231}, {"nchar", 239}}

        Private ReadOnly conn As SqlConnection
        Private ReadOnly vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Results As New List(Of ResultSet)
        Friend Affected As Integer = -1
        Private openTrans As Integer

        Friend Sub New(connection As SqlConnection)
            conn = connection
            vars("@_rowcount") = 0L
        End Sub

        Friend Sub SetVariable(name As String, value As Object)
            vars(name) = ToSqlite(value)
        End Sub

        ' ---------------------------------------------------------------- databases and files

        Friend Shared Function DatabaseFile(name As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Welbedor pro", "SqlServer", name & ".db")
        End Function

        Private Shared Function DatabaseNames() As List(Of String)
            Dim folder = Path.GetDirectoryName(DatabaseFile("master"))
            Dim names = Directory.GetFiles(folder, "*.db").Select(Function(f) Path.GetFileNameWithoutExtension(f)).
                Where(Function(n) Not n.Equals("master", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
            names.Insert(0, "master")
            Return names
        End Function

        ''' <summary>Opens a database file; a connection for T-SQL also gets foreign keys, the functions and the catalog views.</summary>
        Friend Shared Function OpenFile(file As String, forTSql As Boolean) As SqliteConnection
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Dim c As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString())
            c.Open()
            If Not forTSql Then Return c
            c.CreateFunction(Of Object, Object)("YEAR", Function(x) DatePart(x, Function(d) d.Year), True)
            c.CreateFunction(Of Object, Object)("MONTH", Function(x) DatePart(x, Function(d) d.Month), True)
            c.CreateFunction(Of Object, Object, Object)("TSQL_RIGHT", Function(s, n) If(IsNull(s) OrElse IsNull(n), DBNull.Value, CObj(Tail(s.ToString(), Convert.ToInt32(n)))), True)
            c.CreateFunction(Of Object, Object, Object, Object)("DATEDIFF", AddressOf DateDifference, True)
            c.CreateFunction(Of Object, Object, Object)("TSQL_CONVERT", AddressOf Styled, True)
            c.CreateFunction(Of Object, Object)("XMLTEXT", Function(x) If(IsNull(x), x, x.ToString().Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")), True)
            c.CreateFunction(Of Object, Object)("TYPE_ID", Function(x) TypeId(x), True)
            c.CreateFunction(Of Object, Object)("TYPE_NAME", Function(x) If(IsNull(x), x, CObj(TypeIds.FirstOrDefault(Function(p) p.Value = Convert.ToInt32(x)).Key)), True)
            c.CreateFunction(Of Object, Object)("FK_NAMES", Function(x) JsonList(Regex.Matches(If(IsNull(x), "", x.ToString()), "CONSTRAINT\s+(\S+)\s+FOREIGN\s+KEY", RegexOptions.IgnoreCase).Cast(Of Match)().Select(Function(m) m.Groups(1).Value.Trim("["c, "]"c))))
            c.CreateFunction(Of Object)("DB_LIST", Function() JsonList(DatabaseNames()))
            c.CreateFunction(Of Object, Object)("DB_ID", Function(x)
                                                             Dim i = DatabaseNames().FindIndex(Function(n) n.Equals(x?.ToString(), StringComparison.OrdinalIgnoreCase))
                                                             Return If(i < 0, DBNull.Value, CObj(If(i = 0, 1, i + 4)))
                                                         End Function)
            Using cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA foreign_keys = ON;
                    CREATE TEMP VIEW sys_databases AS SELECT value COLLATE NOCASE AS name, DB_ID(value) AS database_id FROM json_each(DB_LIST());
                    CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.name COLLATE NOCASE AS name, TYPE_ID(p.type) AS user_type_id,
                        TYPE_ID(p.type) AS system_type_id, CASE WHEN p.""notnull"" OR p.pk THEN 0 ELSE 1 END AS is_nullable
                        FROM main.sqlite_schema m JOIN pragma_table_xinfo(m.name) p WHERE m.type = 'table';
                    CREATE TEMP VIEW sys_foreign_keys AS SELECT j.value COLLATE NOCASE AS name, m.rowid AS parent_object_id
                        FROM main.sqlite_schema m JOIN json_each(FK_NAMES(m.sql)) j WHERE m.type = 'table';
                    CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME,
                        p.name COLLATE NOCASE AS COLUMN_NAME, TYPE_NAME(TYPE_ID(p.type)) AS DATA_TYPE, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE
                        FROM main.sqlite_schema m JOIN pragma_table_xinfo(m.name) p WHERE m.type = 'table';
                    CREATE TEMP VIEW sys_dm_exec_sessions AS SELECT NULL AS session_id, NULL AS database_id WHERE 0;"
                cmd.ExecuteNonQuery()
            End Using
            Return c
        End Function

        ' ---------------------------------------------------------------- functions registered on each connection

        Private Shared Function IsNull(x As Object) As Boolean
            Return x Is Nothing OrElse TypeOf x Is DBNull
        End Function

        Private Shared Function AsDate(x As Object) As Date?
            Dim d As Date
            If Not IsNull(x) AndAlso Date.TryParse(x.ToString(), Invariant, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function

        Private Shared Function DatePart(x As Object, part As Func(Of Date, Integer)) As Object
            Dim d = AsDate(x)
            Return If(d.HasValue, CObj(part(d.Value)), DBNull.Value)
        End Function

        Private Shared Function Tail(s As String, n As Integer) As String
            Return s.Substring(Math.Max(0, s.Length - Math.Max(0, n)))
        End Function

        ''' <summary>DATEDIFF(DAY, a, b): the midnights crossed from a to b.</summary>
        Private Shared Function DateDifference(unit As Object, first As Object, second As Object) As Object
            Dim a = AsDate(first), b = AsDate(second)
            If Not a.HasValue OrElse Not b.HasValue Then Return DBNull.Value
            If Not {"day", "dd", "d"}.Contains(unit.ToString().ToLowerInvariant()) Then Throw New ArgumentException("DATEDIFF counts days only here.")
            Return CLng((b.Value.Date - a.Value.Date).TotalDays)
        End Function

        ''' <summary>CONVERT(varchar, x, style): style 1 of money is 1,234.50; 111 of a date is yyyy/mm/dd.</summary>
        Private Shared Function Styled(value As Object, style As Object) As Object
            If IsNull(value) Then Return DBNull.Value
            Dim n = Convert.ToInt32(style)
            ' Any integer or floating value gets two decimals under every style. So
            ' CONVERT(varchar, x, 1) of an int column holding 5 gives 5.00 here, where SQL Server
            ' ignores the style for integers and gives 5.
            If TypeOf value Is Long OrElse TypeOf value Is Double Then Return Convert.ToDecimal(value).ToString(If(n = 1, "#,0.00", "0.00"), Invariant)
            Dim d = AsDate(value)
            If d.HasValue AndAlso n = 111 Then Return d.Value.ToString("yyyy/MM/dd", Invariant)
            ' A date under any style but 111 comes back as its stored yyyy-MM-dd text, where SQL
            ' Server formats it by the style (103 gives dd/mm/yyyy).
            Return value.ToString()
        End Function

        Private Shared Function TypeId(declared As Object) As Object
            Dim id As Integer
            If IsNull(declared) OrElse Not TypeIds.TryGetValue(Regex.Match(declared.ToString(), "^\s*(\w+)").Groups(1).Value, id) Then Return DBNull.Value
            Return id
        End Function

        Private Shared Function JsonList(items As IEnumerable(Of String)) As String
            Return "[" & String.Join(",", items.Select(Function(s) """" & s.Replace("\", "\\").Replace("""", "\""") & """")) & "]"
        End Function

        ' ---------------------------------------------------------------- values in and out

        ''' <summary>A .NET value as SQLite stores it: dates as text, decimals as numbers, bits as 0/1.</summary>
        Friend Shared Function ToSqlite(value As Object) As Object
            If IsNull(value) Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
            If TypeOf value Is Date Then
                Dim d = CDate(value)
                ' Fractions of a second are dropped: a Date with milliseconds is stored to the
                ' second, where SQL Server's datetime keeps them to about three milliseconds.
                Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), Invariant)
            End If
            ' Decimals are held as Double, so sums and products in SQLite are floating point. For
            ' example, 0.1 + 0.2 gives 0.30000000000000004 until FromSqlite rounds it to a
            ' declared scale. Values past about 15 significant digits also lose digits that SQL
            ' Server's decimal keeps.
            If TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single Then Return Convert.ToDouble(value)
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then Return Convert.ToInt64(value)
            If TypeOf value Is String OrElse TypeOf value Is Byte() Then Return value
            Return value.ToString()
        End Function

        ''' <summary>A stored value with the .NET type SQL Server gives its declared column type.</summary>
        Private Shared Function FromSqlite(raw As Object, declared As String) As Object
            If IsNull(raw) Then Return DBNull.Value
            Dim m = Regex.Match(declared.ToUpperInvariant(), "^\s*(\w+)\s*(?:\(\s*\w+\s*(?:,\s*(\d+))?)?")
            Dim kind = m.Groups(1).Value
            Select Case kind
                Case "INT", "INTEGER", "SMALLINT", "TINYINT", "BIGINT"
                    If TypeOf raw Is String Then Return raw
                    Dim n = Convert.ToInt64(raw)
                    Return If(kind = "BIGINT" OrElse n > Integer.MaxValue OrElse n < Integer.MinValue, CObj(n), CObj(CInt(n)))
                ' FLOAT and REAL columns come back as Decimal here, where SqlClient gives Double
                ' and Single.
                Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY", "REAL", "FLOAT"
                    Dim d As Decimal
                    If TypeOf raw Is String Then
                        If Not Decimal.TryParse(raw.ToString(), NumberStyles.Float, Invariant, d) Then Return raw
                    Else
                        d = Convert.ToDecimal(raw)
                    End If
                    Dim scale = If(kind.EndsWith("MONEY"), 4, If(m.Groups(2).Success, CInt(m.Groups(2).Value), -1))
                    If scale >= 0 Then d = Decimal.Round(d, scale) + New Decimal(0, 0, 0, False, CByte(scale))
                    Return d
                Case "DATE", "DATETIME", "DATETIME2", "SMALLDATETIME"
                    Dim d = AsDate(raw)
                    Return If(d.HasValue, CObj(d.Value), raw)
                Case "BIT"
                    Return If(TypeOf raw Is String, raw, CObj(Convert.ToDouble(raw) <> 0))
                Case Else
                    If TypeOf raw Is Long Then Return FromSqlite(raw, "INT")
                    If TypeOf raw Is Double Then Return Convert.ToDecimal(raw)
                    ' A computed date (MIN of a DATE column, date(...)) comes back as text.
                    If TypeOf raw Is String AndAlso Regex.IsMatch(raw.ToString(), "^\d{4}-\d\d-\d\d( \d\d:\d\d:\d\d)?$") Then Return FromSqlite(raw, "DATE")
                    Return raw
            End Select
        End Function

        ''' <summary>A variable's value held as its DECLAREd type.</summary>
        Private Shared Function Typed(value As Object, type As String) As Object
            value = ToSqlite(value)
            If IsNull(value) Then Return value
            Select Case Regex.Match(type, "^\w+").Value.ToUpperInvariant()
                ' The result is a 64-bit integer whatever the declared size. So an INT variable
                ' set past 2147483647 keeps the value here, where SQL Server raises an arithmetic
                ' overflow error.
                Case "INT", "BIGINT", "SMALLINT", "TINYINT" : Return Convert.ToInt64(Decimal.Truncate(Convert.ToDecimal(value, Invariant)))
                Case "BIT" : Return If(Convert.ToDecimal(value, Invariant) <> 0, 1L, 0L)
                ' The declared length is not applied: an NVARCHAR(3) variable set to 'abcdef'
                ' keeps all six characters, where SQL Server cuts it to 'abc'.
                Case "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT" : Return Convert.ToString(value, Invariant)
                Case Else : Return value
            End Select
        End Function

        ' ---------------------------------------------------------------- running SQLite

        Private Function Command(sql As String) As SqliteCommand
            Dim cmd = conn.Inner.CreateCommand()
            cmd.CommandText = sql
            cmd.Transaction = conn.Tran?.Inner
            For Each m As Match In Regex.Matches(sql, "'(?:[^']|'')*'|@\w+")
                If m.Value.StartsWith("@") AndAlso Not cmd.Parameters.Contains(m.Value) Then
                    Dim value As Object = Nothing
                    If Not vars.TryGetValue(m.Value, value) Then Throw New SqlException($"Must declare the scalar variable ""{m.Value}"".", 137)
                    cmd.Parameters.AddWithValue(m.Value, value)
                End If
            Next
            Return cmd
        End Function

        Private Shared Function Failure(ex As SqliteException) As SqlException
            Dim number = 50000
            Select Case ex.SqliteExtendedErrorCode
                ' A duplicate in a unique index also maps to 2627. SQL Server gives 2601 for a
                ' unique index and 2627 for a PRIMARY KEY or UNIQUE constraint.
                Case 2067, 1555 : number = 2627     ' UNIQUE, PRIMARY KEY
                Case 787 : number = 547             ' FOREIGN KEY
                Case 1299 : number = 515            ' NOT NULL
                Case 275 : number = If(ex.Message.Contains("length"), 2628, 547)   ' CHECK; the length checks stand for NVARCHAR(n)
                Case Else
                    If ex.Message.Contains("no such table") Then
                        number = 208
                    ElseIf ex.Message.Contains("no such column") OrElse ex.Message.Contains("has no column") Then
                        number = 207
                    ElseIf ex.Message.Contains("syntax error") Then
                        number = 102
                    End If
            End Select
            Return New SqlException(ex.Message, number, ex)
        End Function

        Private Function Sqlite(sql As String) As Integer
            Using cmd = Command(sql)
                Try
                    Return cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw Failure(ex)
                End Try
            End Using
        End Function

        Private Function Query(sql As String) As ResultSet
            Using cmd = Command(sql)
                Try
                    Using reader = cmd.ExecuteReader()
                        Dim result As New ResultSet
                        For i = 0 To reader.FieldCount - 1
                            result.Names.Add(reader.GetName(i))
                        Next
                        Dim declared(reader.FieldCount - 1) As String
                        While reader.Read()
                            If result.Rows.Count = 0 Then declared = DeclaredTypes(reader)
                            Dim values(reader.FieldCount - 1) As Object
                            For i = 0 To values.Length - 1
                                values(i) = reader.GetValue(i)
                                If Not IsNull(values(i)) Then values(i) = FromSqlite(values(i), If(declared(i), reader.GetDataTypeName(i)))
                            Next
                            result.Rows.Add(values)
                        End While
                        Return result
                    End Using
                Catch ex As SqliteException
                    Throw Failure(ex)
                End Try
            End Using
        End Function

        ''' <summary>The declared DECIMAL(p,s) of result columns taken from a table (the reader gives the name alone).</summary>
        Private Function DeclaredTypes(reader As SqliteDataReader) As String()
            Dim declared(reader.FieldCount - 1) As String
            Dim schema As DataTable = Nothing
            For i = 0 To declared.Length - 1
                If Not {"DECIMAL", "NUMERIC"}.Contains(reader.GetDataTypeName(i).ToUpperInvariant()) Then Continue For
                If schema Is Nothing Then schema = reader.GetSchemaTable()
                Using cmd = conn.Inner.CreateCommand()
                    cmd.Transaction = conn.Tran?.Inner
                    cmd.CommandText = "SELECT type FROM pragma_table_info($t) WHERE name = $c"
                    cmd.Parameters.AddWithValue("$t", schema.Rows(i)("BaseTableName"))
                    cmd.Parameters.AddWithValue("$c", schema.Rows(i)("BaseColumnName"))
                    declared(i) = TryCast(cmd.ExecuteScalar(), String)
                End Using
            Next
            Return declared
        End Function

        Private Function Scalar(t As List(Of Tok)) As Object
            Dim r = Query(Translate(t))
            Return If(r.Rows.Count = 0, DBNull.Value, r.Rows(0)(0))
        End Function

        ' ---------------------------------------------------------------- tokens

        Private Shared Function Lex(sql As String) As List(Of Tok)
            Dim toks As New List(Of Tok)
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i), j = i + 1
                Dim nextC = If(j < sql.Length, sql(j), ControlChars.NullChar)
                If Char.IsWhiteSpace(c) Then
                ElseIf c = "-"c AndAlso nextC = "-"c Then
                    j = sql.IndexOf(ControlChars.Lf, i)
                    If j < 0 Then j = sql.Length
                ElseIf c = "/"c AndAlso nextC = "*"c Then
                    j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    j = If(j < 0, sql.Length, j + 2)
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nextC = "'"c) Then
                    ' N'...' is the same text: SQLite's strings are all Unicode.
                    Dim start = If(c = "'"c, i, j)
                    j = start + 1
                    Do
                        j = sql.IndexOf("'"c, j)
                        If j < 0 Then Throw New SqlException("Unclosed quotation mark after the character string.", 105)
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 Else Exit Do
                    Loop
                    j += 1
                    toks.Add(New Tok("S"c, sql.Substring(start, j - start)))
                ElseIf c = "["c Then
                    j = sql.IndexOf("]"c, i) + 1
                    If j = 0 Then Throw New SqlException("Unclosed quotation mark after the identifier.", 105)
                    toks.Add(New Tok("W"c, sql.Substring(i, j - i)))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                    While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c OrElse sql(j) = "$"c)
                        j += 1
                    End While
                    toks.Add(New Tok(If(c = "@"c, "V"c, "W"c), sql.Substring(i, j - i)))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nextC)) Then
                    While j < sql.Length AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c)
                        j += 1
                    End While
                    toks.Add(New Tok("N"c, sql.Substring(i, j - i)))
                Else
                    If j < sql.Length AndAlso {"<>", "<=", ">=", "!=", "+=", "-=", "||"}.Contains(sql.Substring(i, 2)) Then j += 1
                    toks.Add(New Tok("P"c, sql.Substring(i, j - i)))
                End If
                i = j
            End While
            Return toks
        End Function

        ''' <summary>The tokens as text; a word keeps its "(" so that a declared type stays whole.</summary>
        Private Shared Function Join(t As IEnumerable(Of Tok)) As String
            Dim out As New Text.StringBuilder
            Dim before As Tok = Nothing
            For Each x In t
                If before IsNot Nothing AndAlso Not (x.Text = "(" AndAlso before.Kind = "W"c) Then out.Append(" "c)
                out.Append(x.Text)
                before = x
            Next
            Return out.ToString()
        End Function

        ''' <summary>Tokens from pieces: text is lexed, tokens and token lists are taken as they are.</summary>
        Private Shared Function Cat(ParamArray parts As Object()) As List(Of Tok)
            Dim out As New List(Of Tok)
            For Each part In parts
                If TypeOf part Is String Then
                    out.AddRange(Lex(CStr(part)))
                ElseIf TypeOf part Is Tok Then
                    out.Add(DirectCast(part, Tok))
                ElseIf part IsNot Nothing Then
                    out.AddRange(DirectCast(part, IEnumerable(Of Tok)))
                End If
            Next
            Return out
        End Function

        Private Shared Function At(t As List(Of Tok), i As Integer) As String
            Return If(i >= 0 AndAlso i < t.Count, t(i).Text, "")
        End Function

        ''' <summary>The index of the parenthesis that closes the one at open.</summary>
        Private Shared Function Close(t As List(Of Tok), open As Integer) As Integer
            Dim depth = 0
            For i = open To t.Count - 1
                If t(i).Text = "(" Then depth += 1
                If t(i).Text = ")" Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw New SqlException("Incorrect syntax: a parenthesis is not closed.", 102)
        End Function

        ''' <summary>The first token from start on, outside parentheses, that is the word (or sign).</summary>
        Private Shared Function Find(t As List(Of Tok), start As Integer, word As String) As Integer
            Dim depth = 0
            For i = Math.Max(start, 0) To t.Count - 1
                If t(i).Text = "(" Then depth += 1
                If t(i).Text = ")" Then depth -= 1
                If depth = 0 AndAlso (t(i).Eq(word) OrElse (t(i).Kind = "P"c AndAlso t(i).Text = word)) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The pieces between start and finish separated by commas outside parentheses.</summary>
        Private Shared Function Split(t As List(Of Tok), start As Integer, finish As Integer) As List(Of List(Of Tok))
            Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
            Dim depth = 0
            For i = start To finish - 1
                If t(i).Text = "(" Then depth += 1
                If t(i).Text = ")" Then depth -= 1
                If depth = 0 AndAlso t(i).Text = "," Then parts.Add(New List(Of Tok)) Else parts.Last().Add(t(i))
            Next
            Return parts
        End Function

        Private Shared Function JoinWith(parts As IEnumerable(Of List(Of Tok)), separator As String) As List(Of Tok)
            Dim out As New List(Of Tok)
            For Each part In parts
                If out.Count > 0 Then out.Add(New Tok("P"c, separator))
                out.AddRange(part)
            Next
            Return out
        End Function

        Private Shared Function Quote(s As String) As String
            Return "'" & s.Replace("'", "''") & "'"
        End Function

        ' ---------------------------------------------------------------- batches

        Private Function ParseList(t As List(Of Tok), ByRef i As Integer, untilEnd As Boolean) As List(Of Stmt)
            Dim list As New List(Of Stmt)
            While i < t.Count
                If t(i).Text = ";" Then
                    i += 1
                ElseIf untilEnd AndAlso t(i).Eq("END") Then
                    i += 1
                    Return list
                Else
                    list.Add(ParseOne(t, i))
                End If
            End While
            If untilEnd Then Throw New SqlException("Incorrect syntax: BEGIN has no END.", 102)
            Return list
        End Function

        Private Function ParseOne(t As List(Of Tok), ByRef i As Integer) As Stmt
            Dim s As New Stmt
            If t(i).Eq("IF") Then
                i += 1
                s.Toks = Collect(t, i, True)
                s.IfTrue = ParseOne(t, i)
                While At(t, i) = ";"
                    i += 1
                End While
                If i < t.Count AndAlso t(i).Eq("ELSE") Then
                    i += 1
                    s.IfFalse = ParseOne(t, i)
                End If
            ElseIf t(i).Eq("BEGIN") AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).Eq("TRAN", "TRANSACTION")) Then
                i += 1
                s.Block = ParseList(t, i, True)
            Else
                s.Toks = Collect(t, i, False)
            End If
            Return s
        End Function

        ''' <summary>
        ''' One statement's tokens: up to a semicolon or the word that starts the next statement (an
        ''' IF's condition ends where its statement starts). SELECT after UNION or in INSERT, SET in
        ''' UPDATE, ON DELETE, ALTER COLUMN, DROP CONSTRAINT and CASE ... END stay inside.
        ''' </summary>
        Private Shared Function Collect(t As List(Of Tok), ByRef i As Integer, condition As Boolean) As List(Of Tok)
            Dim out As New List(Of Tok)
            Dim depth = 0, cases = 0
            Dim head = If(condition, "", t(i).Text.ToUpperInvariant())
            While i < t.Count
                Dim k = t(i)
                If depth = 0 AndAlso k.Text = ";" Then Exit While
                If depth = 0 AndAlso (condition OrElse out.Count > 0) AndAlso k.Eq(Starters) Then
                    Dim before = If(out.Count > 0, out.Last(), New Tok("P"c, ""))
                    Dim stays = (cases > 0 AndAlso k.Eq("END", "ELSE")) OrElse
                        (k.Eq("SELECT") AndAlso (before.Eq("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse head = "INSERT")) OrElse
                        (k.Eq("SET") AndAlso head = "UPDATE" AndAlso Not out.Any(Function(x) x.Eq("SET"))) OrElse
                        (k.Eq("DELETE", "UPDATE") AndAlso before.Eq("ON")) OrElse
                        (k.Eq("ALTER") AndAlso At(t, i + 1).ToUpperInvariant() = "COLUMN") OrElse
                        (k.Eq("DROP") AndAlso head = "ALTER")
                    If Not stays Then Exit While
                End If
                If k.Text = "(" Then depth += 1
                If k.Text = ")" Then depth -= 1
                If k.Eq("CASE") Then cases += 1
                If k.Eq("END") AndAlso cases > 0 Then cases -= 1
                out.Add(k)
                i += 1
            End While
            Return out
        End Function

        Friend Sub Run(sql As String)
            Dim toks = Lex(sql)
            For k = toks.Count - 2 To 0 Step -1
                If toks(k).Eq("dbo") AndAlso toks(k + 1).Text = "." Then toks.RemoveRange(k, 2)   ' the one schema
            Next
            Dim i = 0
            Dim statements = ParseList(toks, i, False)
            Try
                For Each s In statements
                    Exec(s)
                Next
            Catch When openTrans > 0
                ' As with SET XACT_ABORT ON: an error rolls back the batch's own transaction.
                openTrans = 0
                Sqlite("ROLLBACK TO tsql_tran; RELEASE tsql_tran")
                Throw
            End Try
        End Sub

        Private Sub Exec(s As Stmt)
            If s.Block IsNot Nothing Then
                For Each inner In s.Block
                    Exec(inner)
                Next
            ElseIf s.IfTrue IsNot Nothing Then
                If Convert.ToInt32(Scalar(Cat("SELECT CASE WHEN", s.Toks, "THEN 1 ELSE 0 END"))) = 1 Then
                    Exec(s.IfTrue)
                ElseIf s.IfFalse IsNot Nothing Then
                    Exec(s.IfFalse)
                End If
            ElseIf s.Toks.Count > 0 Then
                Statement(s.Toks)
            End If
        End Sub

        Private Sub Counted(n As Integer)
            Affected = Math.Max(Affected, 0) + n
            vars("@_rowcount") = CLng(n)
        End Sub

        Private Sub Assign(name As String, op As String, value As Object)
            If Not types.ContainsKey(name) Then Throw New SqlException($"Must declare the scalar variable ""{name}"".", 137)
            value = ToSqlite(value)
            If op = "+=" Then
                Dim old = vars(name)
                If IsNull(old) OrElse IsNull(value) Then
                    value = DBNull.Value
                ElseIf TypeOf old Is String OrElse TypeOf value Is String Then
                    value = old.ToString() & value.ToString()
                Else
                    value = Convert.ToDouble(old) + Convert.ToDouble(value)
                End If
            End If
            vars(name) = Typed(value, types(name))
        End Sub

        Private Sub Statement(t As List(Of Tok))
            Select Case t(0).Text.ToUpperInvariant()
                Case "DECLARE"
                    For Each item In Split(t, 1, t.Count)
                        Dim eq = Find(item, 1, "=")
                        types(item(0).Text) = Join(item.GetRange(1, If(eq < 0, item.Count, eq) - 1))
                        vars(item(0).Text) = If(eq < 0, DBNull.Value, Typed(Scalar(Cat("SELECT", item.Skip(eq + 1))), types(item(0).Text)))
                    Next
                Case "SET"
                    ' SET XACT_ABORT ON and other options: a failing batch is always rolled back here.
                    If t(1).Kind = "V"c Then
                        Assign(t(1).Text, t(2).Text, Scalar(Cat("SELECT", t.Skip(3))))
                        vars("@_rowcount") = 1L
                    End If
                Case "BEGIN"   ' BEGIN TRANSACTION, which may sit inside the client's transaction
                    If openTrans = 0 Then Sqlite("SAVEPOINT tsql_tran")
                    openTrans += 1
                Case "COMMIT"
                    openTrans -= 1
                    If openTrans = 0 Then Sqlite("RELEASE tsql_tran")
                    If openTrans < 0 Then Throw New SqlException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902)
                Case "EXEC", "EXECUTE"
                    ' EXEC sp_executesql @sql runs the text as a batch of its own.
                    Dim inner As New TSql(conn)
                    ' Only the first value after the procedure name is run as the text. Parameter
                    ' definitions and values given after it are not handed to the inner batch,
                    ' which starts without the caller's variables. Its row counts are not added to
                    ' Affected, so ExecuteNonQuery gives -1 for an EXEC of an UPDATE unless the
                    ' outer batch counted rows of its own.
                    inner.Run(Convert.ToString(Scalar(Cat("SELECT", t.Skip(2)))))
                    Results.AddRange(inner.Results)
                Case "BACKUP" : Backup(t)
                Case "RESTORE" : Restore(t)
                Case "CREATE"
                    If t(1).Eq("DATABASE") Then
                        CreateDatabase(t(2).Bare)
                    Else
                        Sqlite(Translate(If(t(1).Eq("TABLE"), CreateTable(t), t)))
                    End If
                Case "ALTER" : AlterTable(t)
                Case "UPDATE" : Update(t)
                Case "SELECT"
                    If t.Count > 2 AndAlso t(1).Kind = "V"c AndAlso (t(2).Text = "=" OrElse t(2).Text = "+=") Then
                        SelectInto(t)
                    Else
                        Dim r = Query(Translate(t))
                        Results.Add(r)
                        vars("@_rowcount") = CLng(r.Rows.Count)
                    End If
                Case "INSERT"
                    Counted(Sqlite(Translate(InsertDates(t))))
                Case "DELETE"
                    Counted(Sqlite(Translate(t)))
                Case Else
                    Sqlite(Translate(t))
            End Select
        End Sub

        ''' <summary>SELECT @v = x, @w += y FROM ...: each row read assigns the variables in turn.</summary>
        Private Sub SelectInto(t As List(Of Tok))
            Dim fromAt = Find(t, 0, "FROM")
            Dim items = Split(t, 1, If(fromAt < 0, t.Count, fromAt))
            Dim r = Query(Translate(Cat("SELECT", JoinWith(items.Select(Function(x) x.Skip(2).ToList()), ","), If(fromAt < 0, Nothing, t.Skip(fromAt)))))
            For Each row In r.Rows
                For i = 0 To items.Count - 1
                    Assign(items(i)(0).Text, items(i)(1).Text, row(i))
                Next
            Next
            vars("@_rowcount") = CLng(r.Rows.Count)
        End Sub

        ' ---------------------------------------------------------------- translation

        ''' <summary>The T-SQL statement in SQLite's dialect, by the general rules.</summary>
        Private Function Translate(source As List(Of Tok)) As String
            Dim t As New List(Of Tok)(source)
            Dim i = 0
            While i < t.Count
                Dim k = t(i)
                Dim isCall = At(t, i + 1) = "("
                If k.Eq("sys", "INFORMATION_SCHEMA") AndAlso At(t, i + 1) = "." Then
                    ' The catalog views are temporary views named sys_columns and so on.
                    t(i) = New Tok("W"c, k.Text & "_" & t(i + 2).Text)
                    t.RemoveRange(i + 1, 2)
                ElseIf k.Eq("WITH") AndAlso isCall AndAlso t(i + 2).Eq("UPDLOCK", "HOLDLOCK", "NOLOCK", "ROWLOCK") Then
                    t.RemoveRange(i, Close(t, i + 1) - i + 1)   ' lock hints: SQLite locks the whole file
                    Continue While
                ElseIf k.Kind = "V"c AndAlso k.Text.Equals("@@ROWCOUNT", StringComparison.OrdinalIgnoreCase) Then
                    t(i) = New Tok("V"c, "@_rowcount")
                ElseIf k.Eq("TOP") AndAlso i > 0 AndAlso t(i - 1).Eq("SELECT", "DISTINCT") Then
                    Dim count = If(isCall, t.GetRange(i + 1, Close(t, i + 1) - i), t.GetRange(i + 1, 1))
                    t.RemoveRange(i, count.Count + 1)
                    Dim depth = 0, e = i
                    While e < t.Count AndAlso Not (depth = 0 AndAlso t(e).Text = ")")
                        If t(e).Text = "(" Then depth += 1
                        If t(e).Text = ")" Then depth -= 1
                        e += 1
                    End While
                    t.InsertRange(e, Cat("LIMIT", count))
                    Continue While
                ElseIf isCall AndAlso k.Kind = "W"c Then
                    Dim e = Close(t, i + 1)
                    Dim args = Split(t, i + 2, e)
                    Dim replacement As List(Of Tok) = Nothing
                    Select Case k.Text.ToUpperInvariant()
                        Case "ISNULL" : t(i) = New Tok("W"c, "IFNULL")
                        Case "RIGHT" : t(i) = New Tok("W"c, "TSQL_RIGHT")   ' RIGHT is a join word in SQLite
                        ' last_insert_rowid gives the last row inserted through this SQLite
                        ' connection in any batch, and 0 before any insert. SCOPE_IDENTITY keeps
                        ' to the current scope and gives NULL when nothing was inserted there.
                        Case "SCOPE_IDENTITY" : t(i) = New Tok("W"c, "last_insert_rowid")
                        ' datetime('now', 'localtime') is to the second, so GETDATE has no
                        ' milliseconds here, unlike SQL Server's.
                        Case "GETDATE" : replacement = Cat("datetime('now', 'localtime')")
                        Case "DATEDIFF" : t(i + 2) = New Tok("S"c, Quote(t(i + 2).Text))   ' the date part as text
                        Case "CAST"
                            Dim a = args.Last().FindLastIndex(Function(x) x.Eq("AS"))
                            ' CASTs to any other type go to SQLite as written, where CAST('abc' AS
                            ' INT) gives 0 rather than SQL Server's conversion error.
                            If a >= 0 AndAlso args.Last()(a + 1).Eq("DATE", "DATETIME") Then replacement = Cat(args.Last()(a + 1).Text.ToLowerInvariant(), "(", args.Last().Take(a), ")")
                        Case "CONVERT"
                            replacement = If(args.Count = 3, Cat("TSQL_CONVERT(", args(1), ",", args(2), ")"), Cat("CAST(", args(1), "AS", args(0), ")"))
                        Case "OBJECT_ID"
                            ' The name is compared with table names alone. The dbo. that Run
                            ' strips from words stays inside a string, so
                            ' OBJECT_ID('dbo.Customers') gives NULL here while SQL Server finds
                            ' the table. A second argument such as 'U' is ignored.
                            replacement = Cat("(SELECT rowid FROM main.sqlite_schema WHERE type IN ('table', 'view') AND name = (", args(0), ") COLLATE NOCASE)")
                        Case "COL_LENGTH"
                            ' The result is 1 whenever the column exists, not its length in bytes
                            ' as in SQL Server. A dbo. inside the table string finds no table.
                            replacement = Cat("(SELECT 1 FROM pragma_table_xinfo(", args(0), ") WHERE name = (", args(1), ") COLLATE NOCASE)")
                    End Select
                    If replacement IsNot Nothing Then
                        t.RemoveRange(i, e - i + 1)
                        t.InsertRange(i, replacement)
                        Continue While
                    End If
                End If
                i += 1
            End While
            ' T-SQL's + joins text when either side is text (a literal, a text function or cast,
            ' or the result of another such +).
            For i = 0 To t.Count - 1
                ' Text columns and variables are not recognised as text, so a + between two of
                ' them stays a numeric addition in SQLite. Columns holding 'ab' and 'cd' give 0,
                ' where SQL Server joins them.
                If t(i).Text = "+" AndAlso (Textual(t, OperandStart(t, i - 1)) OrElse Textual(t, i + 1)) Then t(i) = New Tok("P"c, "||")
            Next
            ' (SELECT x FROM ... ORDER BY ... FOR XML PATH('')) joins the rows' XML-escaped text.
            Dim f = t.FindIndex(Function(x) x.Eq("XML"))
            While f > 0 AndAlso t(f - 1).Eq("FOR")
                Dim sel = f - 1, depth = 0
                While sel > 0 AndAlso Not (depth = 0 AndAlso t(sel - 1).Text = "(")
                    If t(sel - 1).Text = ")" Then depth += 1
                    If t(sel - 1).Text = "(" Then depth -= 1
                    sel -= 1
                End While
                Dim fromAt = Find(t, sel + 1, "FROM")
                Dim replacement = Cat("SELECT group_concat(xml_path_value, '') FROM (SELECT XMLTEXT(", t.GetRange(sel + 1, fromAt - sel - 1),
                                      ") AS xml_path_value", t.GetRange(fromAt, f - 1 - fromAt), ")")
                t.RemoveRange(sel, Close(t, f + 2) - sel + 1)
                t.InsertRange(sel, replacement)
                f = t.FindIndex(Function(x) x.Eq("XML"))
            End While
            Return Join(t)
        End Function

        Private Shared Function OperandStart(t As List(Of Tok), last As Integer) As Integer
            If At(t, last) <> ")" Then Return last
            Dim depth = 0
            For i = last To 0 Step -1
                If t(i).Text = ")" Then depth += 1
                If t(i).Text = "(" Then depth -= 1
                If depth = 0 Then Return If(i > 0 AndAlso t(i - 1).Kind = "W"c, i - 1, i)
            Next
            Return last
        End Function

        Private Shared Function Textual(t As List(Of Tok), s As Integer) As Boolean
            If s < 0 OrElse s >= t.Count Then Return False
            If t(s).Kind = "S"c OrElse At(t, s - 1) = "||" Then Return True
            If t(s).Text = "(" Then Return Textual(t, s + 1)
            If At(t, s + 1) <> "(" Then Return False
            Dim args = Split(t, s + 2, Close(t, s + 1))
            Select Case t(s).Text.ToUpperInvariant()
                Case "CAST"
                    Dim a = args.Last().FindLastIndex(Function(x) x.Eq("AS"))
                    Return a >= 0 AndAlso Regex.IsMatch(args.Last()(a + 1).Text, "CHAR|TEXT", RegexOptions.IgnoreCase)
                Case "IFNULL", "COALESCE" : Return args.Any(Function(a) Textual(a, 0))
                Case "TSQL_CONVERT", "TSQL_RIGHT", "LEFT", "LTRIM", "RTRIM", "SUBSTRING", "REPLACE", "UPPER", "LOWER" : Return True
            End Select
            Return False
        End Function

        ''' <summary>Values written to a DATE column keep the date alone, as SQL Server's DATE does.</summary>
        Private Function AsColumn(expr As List(Of Tok), table As String, column As String) As List(Of Tok)
            Dim type = Query($"SELECT type FROM pragma_table_info({Quote(table)}) WHERE name = {Quote(column)} COLLATE NOCASE")
            If type.Rows.Count > 0 AndAlso String.Equals(type.Rows(0)(0).ToString(), "DATE", StringComparison.OrdinalIgnoreCase) Then Return Cat("date(", expr, ")")
            Return expr
        End Function

        Private Function InsertDates(t As List(Of Tok)) As List(Of Tok)
            Dim n = If(t(1).Eq("INTO"), 2, 1)
            ' An INSERT without a column list, or with a SELECT instead of VALUES, is passed on
            ' unchanged. A value with a time written to a DATE column that way keeps its time,
            ' unlike SQL Server's DATE.
            If At(t, n + 1) <> "(" Then Return t
            Dim columns = Split(t, n + 2, Close(t, n + 1))
            Dim v = Close(t, n + 1) + 1
            If Not t(v).Eq("VALUES") Then Return t
            Dim out = t.GetRange(0, v + 1)
            v += 1
            While At(t, v) = "("
                Dim e = Close(t, v)
                Dim values = Split(t, v + 1, e)
                out.AddRange(Cat("(", JoinWith(values.Select(Function(x, j) AsColumn(x, t(n).Bare, columns(j).Last().Bare)), ","), ")"))
                v = e + 1
                If At(t, v) = "," Then out.Add(t(v)) : v += 1
            End While
            out.AddRange(t.Skip(v))
            Return out
        End Function

        ''' <summary>
        ''' UPDATE with T-SQL's forms: UPDATE alias SET ... FROM table alias JOIN ... moves the target
        ''' out of the FROM list; OUTPUT inserted.x, deleted.x returns the new and the old values.
        ''' </summary>
        Private Sub Update(t As List(Of Tok))
            Dim setAt = Find(t, 0, "SET"), outAt = Find(t, setAt, "OUTPUT"), fromAt = Find(t, setAt, "FROM"), whereAt = Find(t, setAt, "WHERE")
            Dim clauseEnd = Function(start As Integer) {outAt, fromAt, whereAt, t.Count}.Where(Function(x) x > start).Min()
            Dim table = t(1), targetAlias As Tok = Nothing
            Dim from As List(Of Tok) = If(fromAt < 0, Nothing, t.GetRange(fromAt + 1, clauseEnd(fromAt) - fromAt - 1))
            Dim where = If(whereAt < 0, Nothing, t.GetRange(whereAt + 1, clauseEnd(whereAt) - whereAt - 1))
            If from IsNot Nothing Then
                Dim k = If(At(from, 1).ToUpperInvariant() = "AS", 2, 1)
                Dim named = If(k < from.Count AndAlso from(k).Kind = "W"c AndAlso Not from(k).Eq("JOIN", "INNER", "LEFT", "ON", "CROSS"), from(k), from(0))
                If named.Bare.Equals(table.Bare, StringComparison.OrdinalIgnoreCase) OrElse from(0).Bare.Equals(table.Bare, StringComparison.OrdinalIgnoreCase) Then
                    table = from(0)
                    targetAlias = named
                    k = If(named Is from(0), 1, k + 1)
                    If from(k).Eq("INNER") Then k += 1
                    Dim onAt = Find(from, k, "ON")
                    Dim condEnd = onAt + 1
                    While condEnd < from.Count AndAlso Not from(condEnd).Eq("JOIN", "INNER", "LEFT", "RIGHT", "CROSS")
                        condEnd += 1
                    End While
                    Dim cond = from.GetRange(onAt + 1, condEnd - onAt - 1)
                    where = If(where Is Nothing, cond, Cat("(", cond, ") AND (", where, ")"))
                    from = Cat(from.GetRange(k + 1, onAt - k - 1), from.Skip(condEnd))
                End If
            End If
            Dim sets = JoinWith(Split(t, setAt + 1, clauseEnd(setAt)).Select(Function(a)
                                                                               Dim eq = Find(a, 0, "=")
                                                                               Return Cat(a(eq - 1), "=", AsColumn(a.Skip(eq + 1).ToList(), table.Bare, a(eq - 1).Bare))
                                                                           End Function), ",")
            Dim target = Cat(table, If(targetAlias Is Nothing OrElse targetAlias Is table, Nothing, Cat("AS", targetAlias)))
            Dim whereClause = If(where Is Nothing, Nothing, Cat("WHERE", where))
            If outAt < 0 Then
                Counted(Sqlite(Translate(Cat("UPDATE", target, "SET", sets, If(from Is Nothing, Nothing, Cat("FROM", from)), whereClause))))
                Return
            End If
            Sqlite(Translate(Cat("DROP TABLE IF EXISTS temp.deleted; CREATE TEMP TABLE deleted AS SELECT rowid AS deleted_rowid, * FROM", target, whereClause)))
            Dim n = Sqlite(Translate(Cat("UPDATE", target, "SET", sets, "WHERE rowid IN (SELECT deleted_rowid FROM temp.deleted)")))
            Results.Add(Query(Translate(Cat("SELECT", t.GetRange(outAt + 1, clauseEnd(outAt) - outAt - 1), "FROM", table,
                                            "AS inserted JOIN temp.deleted AS deleted ON inserted.rowid = deleted.deleted_rowid"))))
            Sqlite("DROP TABLE temp.deleted")
            Counted(n)
        End Sub

        ''' <summary>CREATE TABLE with each column definition translated.</summary>
        Private Shared Function CreateTable(t As List(Of Tok)) As List(Of Tok)
            Dim open = t.FindIndex(Function(x) x.Text = "(")
            Dim closing = Close(t, open)
            Dim defs = Split(t, open + 1, closing).Select(Function(d) If(d(0).Eq("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK"), d, ColumnDef(d)))
            Return Cat(t.GetRange(0, open + 1), JoinWith(defs, ","), t.Skip(closing))
        End Function

        ''' <summary>
        ''' INT IDENTITY(1,1) PRIMARY KEY becomes an autoincrement key, AS (x) PERSISTED a stored
        ''' generated column; text columns compare without case (the database's CI collation) and
        ''' keep their length; a DEFAULT call gets the parentheses SQLite wants.
        ''' </summary>
        Private Shared Function ColumnDef(d As List(Of Tok)) As List(Of Tok)
            If d(1).Eq("AS") Then Return Cat(d(0), "GENERATED ALWAYS AS", d.GetRange(2, Close(d, 2) - 1), "STORED")
            Dim typeEnd = If(At(d, 2) = "(", Close(d, 2), 1)
            ' One word, as SQLite keeps "DECIMAL(18,2)" whole as the declared type; (MAX) is left out.
            Dim out = Cat(d(0), New Tok("W"c, String.Concat(d.GetRange(1, If(At(d, 3).ToUpperInvariant() = "MAX", 1, typeEnd)).Select(Function(x) x.Text))))
            Dim rest = d.Skip(typeEnd + 1).ToList()
            Dim identity = rest.FindIndex(Function(x) x.Eq("IDENTITY"))
            If identity >= 0 Then
                ' The seed and step are dropped: IDENTITY(1000, 10) still numbers rows 1, 2, 3
                ' here, where SQL Server gives 1000, 1010, 1020. With no PRIMARY KEY in the
                ' definition, AUTOINCREMENT is not added and the column gets no automatic values.
                rest.RemoveRange(identity, If(At(rest, identity + 1) = "(", Close(rest, identity + 1) - identity + 1, 1))
                out(1) = New Tok("W"c, "INTEGER")
                Dim key = rest.FindIndex(Function(x) x.Eq("KEY"))
                If key >= 0 Then rest.Insert(key + 1, New Tok("W"c, "AUTOINCREMENT"))
            End If
            If d(1).Eq("NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT") Then
                ' NOCASE folds only the ASCII letters A to Z, so 'É' and 'é' compare as different
                ' here, where a case-insensitive SQL Server collation treats them as equal.
                out.AddRange(Lex("COLLATE NOCASE"))
                If typeEnd = 4 AndAlso d(3).Kind = "N"c Then rest.AddRange(Lex($"CHECK (length({d(0).Text}) <= {d(3).Text})"))
            End If
            For i = rest.Count - 2 To 0 Step -1
                If rest(i).Eq("DEFAULT") AndAlso rest(i + 1).Kind = "W"c AndAlso At(rest, i + 2) = "(" Then
                    rest.Insert(Close(rest, i + 2) + 1, New Tok("P"c, ")"))
                    rest.Insert(i + 1, New Tok("P"c, "("))
                End If
            Next
            out.AddRange(rest)
            Return out
        End Function

        ''' <summary>
        ''' ADD column runs as it is; ADD CONSTRAINT, DROP CONSTRAINT and ALTER COLUMN edit the
        ''' table's stored definition, which leaves its rows as they are; a new foreign key must hold
        ''' for the rows already there.
        ''' </summary>
        Private Sub AlterTable(t As List(Of Tok))
            Dim table = t(2).Bare
            If t(3).Eq("ADD") AndAlso Not t(4).Eq("CONSTRAINT") Then
                ' SQLite's own ADD COLUMN rules apply, so a UNIQUE or PRIMARY KEY column, or a
                ' PERSISTED computed column, is refused here though SQL Server can add it.
                Sqlite(Translate(Cat(t.GetRange(0, 3), "ADD COLUMN", ColumnDef(t.Skip(4).ToList()))))
                Return
            End If
            Dim sql = Query($"SELECT sql FROM main.sqlite_schema WHERE type = 'table' AND name = {Quote(table)} COLLATE NOCASE")
            If sql.Rows.Count = 0 Then Throw New SqlException($"Cannot find the object ""{table}"" because it does not exist or you do not have permissions.", 4902)
            Dim d = Lex(sql.Rows(0)(0).ToString())
            Dim open = d.FindIndex(Function(x) x.Text = "(")
            Dim parts = Split(d, open + 1, Close(d, open))
            Dim name = If(t.Count > 5, t(5).Bare, "")
            Dim constraintAt = parts.FindIndex(Function(p) p(0).Eq("CONSTRAINT") AndAlso p(1).Bare.Equals(name, StringComparison.OrdinalIgnoreCase))
            If t(3).Eq("ADD") Then
                If constraintAt >= 0 Then Throw New SqlException($"There is already an object named '{name}' in the database.", 2714)
                parts.Add(t.Skip(4).ToList())
            ElseIf t(3).Eq("DROP") AndAlso t(4).Eq("CONSTRAINT") Then
                If constraintAt < 0 Then Throw New SqlException($"'{name}' is not a constraint.", 3728)
                parts.RemoveAt(constraintAt)
            ElseIf t(3).Eq("ALTER") AndAlso t(4).Eq("COLUMN") Then
                Dim columnAt = parts.FindIndex(Function(p) Not p(0).Eq("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK") AndAlso p(0).Bare.Equals(name, StringComparison.OrdinalIgnoreCase))
                If columnAt < 0 Then Throw New SqlException($"ALTER TABLE ALTER COLUMN failed because column '{name}' does not exist in table '{table}'.", 4924)
                ' Narrowing NVARCHAR(100) to NVARCHAR(10) keeps longer values already stored, and
                ' the new length check binds only later writes. SQL Server refuses the change
                ' while a row is too long.
                parts(columnAt) = ColumnDef(t.Skip(5).ToList())
            Else
                Sqlite(Translate(t))
                Return
            End If
            Dim definition = Translate(Cat(d.GetRange(0, open + 1), JoinWith(parts, ","), ")"))
            Dim version = Convert.ToInt64(Query("PRAGMA schema_version").Rows(0)(0))
            Sqlite("SAVEPOINT tsql_alter; PRAGMA writable_schema = ON")
            Try
                Sqlite($"UPDATE main.sqlite_schema SET sql = {Quote(definition)} WHERE type = 'table' AND name = {Quote(table)} COLLATE NOCASE")
                Sqlite($"PRAGMA schema_version = {version + 1}; PRAGMA writable_schema = OFF")
                ' Only foreign keys are checked against the rows already there. A new CHECK or
                ' UNIQUE constraint is written into the definition even when existing rows break
                ' it, where SQL Server checks them and refuses the change.
                If Query($"SELECT 1 FROM pragma_foreign_key_check({Quote(table)})").Rows.Count > 0 Then
                    Throw New SqlException($"The ALTER TABLE statement conflicted with the FOREIGN KEY constraint ""{name}"".", 547)
                End If
                Sqlite("RELEASE tsql_alter")
            Catch
                Sqlite("PRAGMA writable_schema = OFF; ROLLBACK TO tsql_alter; RELEASE tsql_alter")
                Throw
            End Try
        End Sub

        ' ---------------------------------------------------------------- databases

        Private Shared Sub CreateDatabase(name As String)
            Dim file = DatabaseFile(name)
            If IO.File.Exists(file) Then Throw New SqlException($"Database '{name}' already exists. Choose a different database name.", 1801)
            Using c = OpenFile(file, False), cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA user_version = 1"
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The DISK = value as a local path. A Windows path is split after its last backslash: the
        ''' folder keeps it, as the program's Directory.CreateDirectory("C:\backup\") names the folder here,
        ''' whether or not Path.Combine put a "/" after it.
        ''' </summary>
        Private Function DiskPath(t As List(Of Tok), diskAt As Integer) As String
            Dim withAt = Find(t, diskAt, "WITH")
            Dim p = Convert.ToString(Scalar(Cat("SELECT", t.GetRange(diskAt + 2, If(withAt < 0, t.Count, withAt) - diskAt - 2))))
            Dim cut = p.LastIndexOf("\"c)
            ' A "/" further on was put by Path.Combine after a folder named without the backslash
            ' (Path.Combine("C:\backup", name)): that folder is the part before it.
            If cut >= 0 AndAlso p.LastIndexOf("/"c) <= cut + 1 Then p = p.Substring(0, cut + 1) & "/" & p.Substring(cut + 1).TrimStart("/"c)
            Return Path.GetFullPath(p)
        End Function

        ''' <summary>BACKUP DATABASE x TO DISK = p [WITH FORMAT | INIT]: the file's copy.</summary>
        Private Sub Backup(t As List(Of Tok))
            Dim name = t(2).Bare
            Dim target = DiskPath(t, Find(t, 3, "DISK"))
            Dim source = DatabaseFile(name)
            If Not File.Exists(source) Then Throw New SqlException($"Database '{name}' does not exist.", 911)
            If Not Directory.Exists(target.Substring(0, target.LastIndexOf("/"c))) Then
                Throw New SqlException($"Cannot open backup device '{target}'. Operating system error 3(The system cannot find the path specified.).", 3201)
            End If
            If File.Exists(target) Then
                ' Without FORMAT or INIT SQL Server appends a backup set, and RESTORE reads the first.
                If Not t.Any(Function(x) x.Eq("FORMAT", "INIT")) Then Return
                File.Delete(target)
            End If
            Using c = OpenFile(source, False), cmd = c.CreateCommand()
                cmd.CommandText = "VACUUM INTO " & Quote(target)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw Failure(ex)
                End Try
            End Using
        End Sub

        ''' <summary>RESTORE DATABASE x FROM DISK = p WITH REPLACE: the copy becomes the database.</summary>
        Private Sub Restore(t As List(Of Tok))
            Dim name = t(2).Bare
            Dim source = DiskPath(t, Find(t, 3, "DISK"))
            If Not File.Exists(source) Then
                Throw New SqlException($"Cannot open backup device '{source}'. Operating system error 2(The system cannot find the file specified.).", 3201)
            End If
            ' Only this connection's own database is compared, so other open connections to the
            ' same database do not stop the restore. SQL Server refuses while any other session
            ' uses it.
            If name.Equals(conn.Database, StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlException("Exclusive access could not be obtained because the database is in use.", 3101)
            End If
            Using backupFile = OpenFile(source, False), database = OpenFile(DatabaseFile(name), False)
                Try
                    backupFile.BackupDatabase(database)
                Catch ex As SqliteException
                    Throw New SqlException($"The media family on device '{source}' is incorrectly formed. SQL Server cannot process this media family.", 3241, ex)
                End Try
            End Using
        End Sub

    End Class

End Namespace
