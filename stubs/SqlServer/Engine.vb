' Stand-in for Microsoft SQL Server, not SQL Server: runs the T-SQL that MydbDll sends on SQLite, one file a
' database. The list of databases is kept in databases.txt of the data folder; each file keeps its logical
' file names (__files) and its identity columns (__identity).
Module Engine
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly Dbs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Gate As New Object
    Private Folder As String

    Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Sub Load(dataFolder As String)
        Folder = dataFolder
        Directory.CreateDirectory(Folder)
        If File.Exists(ListFile()) Then
            For Each line In File.ReadAllLines(ListFile())
                Dim p = line.Split(ControlChars.Tab)
                Dbs(p(0)) = p(1)
            Next
        End If
    End Sub

    Private Function ListFile() As String
        Return Path.Combine(Folder, "databases.txt")
    End Function

    Private Sub Save()
        File.WriteAllLines(ListFile(), Dbs.Select(Function(kv) kv.Key & ControlChars.Tab & kv.Value))
    End Sub

    Function Exists(db As String) As Boolean
        SyncLock Gate
            ' The name master is accepted here without an entry in the list, and Open turns it
            ' into an empty in-memory SQLite database, unlike SQL Server's master, which holds the
            ' system catalog.
            Return Dbs.ContainsKey(db) OrElse db.Equals("master", StringComparison.OrdinalIgnoreCase)
        End SyncLock
    End Function

    Private Function Known(db As String, number As Integer, message As String) As String
        If Not Dbs.ContainsKey(db) Then Throw New SqlError(number, message)
        Return Dbs(db)
    End Function

    Private Sub IsNew(db As String)
        If Dbs.ContainsKey(db) Then Throw New SqlError(1801, "Database '" & db & "' already exists. Choose a different database name.")
    End Sub

    Private Function NotFound(db As String) As String
        Return "Database '" & db & "' does not exist. Make sure that the name is entered correctly."
    End Function

    Private Function FilePath(p As String) As String
        Return Path.GetFullPath(p.Replace("\"c, "/"c))
    End Function

    Private Function OpenFile(file As String) As SqliteConnection
        Dim c As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString())
        c.Open()
        Return c
    End Function

    Private Function Open(db As String) As SqliteConnection
        Return OpenFile(If(db = "", ":memory:", Known(db, 911, NotFound(db))))
    End Function

    Private Sub Exec(c As SqliteConnection, sql As String, ParamArray args As Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To args.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(args(i)), args(i + 1))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs a batch: one DONE a statement, an ERROR and a DONE with the error bit at the first failure.
    Sub Run(sess As Session, sql As String, prm As Dictionary(Of String, Object), w As Tds)
        Dim stmts = Split(sql)
        SyncLock Gate
            Try
                For i = 0 To stmts.Count - 1
                    Statement(sess, stmts(i), prm, w, If(i < stmts.Count - 1, 1, 0))
                Next
                If stmts.Count = 0 Then w.Done(0, 0, 0)
            Catch ex As SqlError
                ' A failing statement ends the rest of the batch here whatever the error, while in
                ' SQL Server many statement-level errors let the batch go on.
                w.Err(ex.Number, 16, ex.Message) : w.Done(2, 0, 0)
            Catch ex As SqliteException
                w.Err(ErrNumber(ex.Message), 16, ex.Message) : w.Done(2, 0, 0)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                w.Err(50000, 16, ex.Message) : w.Done(2, 0, 0)
            End Try
        End SyncLock
    End Sub

    Private Function ErrNumber(message As String) As Integer
        For Each e In {("no such table", 208), ("no such column", 207), ("UNIQUE", 2627), ("NOT NULL", 515), ("syntax error", 102)}
            If message.Contains(e.Item1) Then Return e.Item2
        Next
        Return 50000
    End Function

    ' Splits a batch at the semicolons outside string literals.
    Private Function Split(sql As String) As List(Of String)
        Dim list As New List(Of String), start = 0, quoted = False
        For i = 0 To sql.Length
            If i = sql.Length OrElse (sql(i) = ";"c And Not quoted) Then
                Dim s = sql.Substring(start, i - start).Trim()
                If s <> "" Then list.Add(s)
                start = i + 1
            ElseIf sql(i) = "'"c Then
                quoted = Not quoted
            End If
        Next
        Return list
    End Function

    Private Sub Statement(sess As Session, sql As String, prm As Dictionary(Of String, Object), w As Tds, more As Integer)
        Dim m = Regex.Match(sql, "^USE\s+\[?([^\]\s;]+)\]?\s*", Opt)
        If m.Success Then
            Dim db = m.Groups(1).Value
            If Not Exists(db) Then Throw New SqlError(911, NotFound(db))
            sess.Db = If(Dbs.ContainsKey(db), db, "")
            sql = sql.Substring(m.Length)
        End If
        If sql <> "" AndAlso Not ServerCommand(sql) Then
            m = Regex.Match(sql, "^DROP\s+TABLE\s+(?:\[?(\w+)\]?\.\[?dbo\]?\.)?\[?(\w+)\]?$", Opt)
            Using c = Open(If(m.Groups(1).Success, m.Groups(1).Value, sess.Db))
                If m.Success Then
                    Exec(c, "DROP TABLE [" & m.Groups(2).Value & "]")
                    Exec(c, "DELETE FROM __identity WHERE tbl = @t", "@t", m.Groups(2).Value)
                ElseIf Regex.IsMatch(sql, "^CREATE\s+TABLE\b", Opt) Then
                    CreateTable(c, Translate(sql))
                Else
                    Query(c, Translate(sql), prm, w, more)
                    Return
                End If
            End Using
        End If
        w.Done(more, 0, 0)
    End Sub

    ' The statements that work on databases as a whole, on the server's list and the files.
    Private Function ServerCommand(sql As String) As Boolean
        ' Any COLLATE clause or file size in the statement is ignored here and no log file is
        ' made, whereas SQL Server applies the collation and creates the log file.
        Dim m = Regex.Match(sql, "^CREATE\s+DATABASE\s+\[?(\w+)\]?(?:.*?\bNAME\s*=\s*\[?(\w+)\]?\s*,\s*FILENAME\s*=\s*N?'([^']*)')?(?:.*?\bNAME\s*=\s*\[?(\w+)\]?)?", Opt)
        If m.Success Then
            Dim db = m.Groups(1).Value
            Dim file = If(m.Groups(3).Success, FilePath(m.Groups(3).Value), Path.Combine(Folder, db & ".mdf"))
            IsNew(db)
            If Not Directory.Exists(Path.GetDirectoryName(file)) Then Throw New SqlError(5133, "Directory lookup for the file """ & file & """ failed with the operating system error 2(The system cannot find the file specified.).")
            If IO.File.Exists(file) Then Throw New SqlError(5170, "Cannot create file '" & file & "' because it already exists.")
            Using c = OpenFile(file)
                Exec(c, "CREATE TABLE __identity(tbl TEXT COLLATE NOCASE PRIMARY KEY, col TEXT, seed INT, inc INT, cur INT); CREATE TABLE __files(data TEXT, log TEXT); INSERT INTO __files VALUES(@d, @l)",
                     "@d", If(m.Groups(2).Success, m.Groups(2).Value, db), "@l", If(m.Groups(4).Success, m.Groups(4).Value, db & "_log"))
            End Using
            Dbs(db) = file : Save()
            Return True
        End If
        m = Regex.Match(sql, "^ALTER\s+DATABASE\s+\[?(\w+)\]?", Opt)
        If m.Success Then
            ' ALTER DATABASE only checks that the database is listed; the options it names are not
            ' applied, unlike SQL Server.
            Known(m.Groups(1).Value, 5011, "User does not have permission to alter database '" & m.Groups(1).Value & "', the database does not exist, or the database is not in a state that allows access checks.")
            Return True
        End If
        m = Regex.Match(sql, "^DROP\s+DATABASE\s+\[?(\w+)\]?$", Opt)
        If m.Success Then
            Dim db = m.Groups(1).Value
            Dim file = Known(db, 3701, "Cannot drop the database '" & db & "', because it does not exist or you do not have permission.")
            Dbs.Remove(db) : Save() : IO.File.Delete(file)
            Return True
        End If
        m = Regex.Match(sql, "^(?:EXEC\s+)?sp_attach_db\s+@dbname\s*=\s*N?'([^']*)'\s*,\s*@filename1\s*=\s*N?'([^']*)'", Opt)
        If m.Success Then
            Dim db = m.Groups(1).Value, file = FilePath(m.Groups(2).Value)
            IsNew(db)
            If Not IO.File.Exists(file) Then Throw New SqlError(5120, "Unable to open the physical file """ & file & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            Dbs(db) = file : Save()
            Return True
        End If
        m = Regex.Match(sql, "^(?:EXEC\s+)?sp_detach_db\s+@dbname\s*=\s*N?'([^']*)'", Opt)
        If m.Success Then
            Known(m.Groups(1).Value, 15010, "The database '" & m.Groups(1).Value & "' does not exist. Supply a valid database name.")
            Dbs.Remove(m.Groups(1).Value) : Save()
            Return True
        End If
        m = Regex.Match(sql, "^BACKUP\s+DATABASE\s+\[?(\w+)\]?\s+TO\s+DISK\s*=\s*N?'([^']*)'", Opt)
        If m.Success Then
            Dim bak = FilePath(m.Groups(2).Value)
            Using c = Open(m.Groups(1).Value)
                If Not Directory.Exists(Path.GetDirectoryName(bak)) Then Throw New SqlError(3201, "Cannot open backup device '" & bak & "'. Operating system error 3(The system cannot find the path specified.).")
                ' The target is deleted and replaced by a SQLite copy, whereas SQL Server by
                ' default appends a new backup set in its own format to an existing file.
                IO.File.Delete(bak)
                Exec(c, "VACUUM INTO @f", "@f", bak)
            End Using
            Return True
        End If
        m = Regex.Match(sql, "^RESTORE\s+DATABASE\s+\[?(\w+)\]?\s+FROM\s+DISK\s*=\s*N?'([^']*)'(.*)$", Opt)
        If m.Success Then
            Restore(m.Groups(1).Value, FilePath(m.Groups(2).Value), m.Groups(3).Value)
            Return True
        End If
        m = Regex.Match(sql, "^DBCC\s+SHRINKDATABASE\s*\(\s*\[?(\w+)\]?\s*\)", Opt)
        If m.Success Then
            Using c = Open(m.Groups(1).Value)
                Exec(c, "VACUUM")
            End Using
            Return True
        End If
        Return False
    End Function

    ' RESTORE ... WITH MOVE 'logical' TO 'file', ...: the data goes to the data file's target.
    Private Sub Restore(db As String, bak As String, options As String)
        If Not IO.File.Exists(bak) Then Throw New SqlError(3201, "Cannot open backup device '" & bak & "'. Operating system error 2(The system cannot find the file specified.).")
        If Dbs.ContainsKey(db) Then Throw New SqlError(3154, "The backup set holds a backup of a database other than the existing '" & db & "' database.")
        Dim names As New List(Of String)
        Using c = OpenFile(bak), cmd = c.CreateCommand()
            cmd.CommandText = "SELECT data, log FROM __files"
            Using r = cmd.ExecuteReader()
                r.Read()
                names.Add(r.GetString(0)) : names.Add(r.GetString(1))
            End Using
        End Using
        Dim target = Path.Combine(Folder, db & ".mdf")
        For Each mv As Match In Regex.Matches(options, "MOVE\s+N?'([^']*)'\s+TO\s+N?'([^']*)'", Opt)
            Dim logical = mv.Groups(1).Value
            If Not names.Contains(logical, StringComparer.OrdinalIgnoreCase) Then Throw New SqlError(3234, "Logical file '" & logical & "' is not part of database '" & db & "'. Use RESTORE FILELISTONLY to list the logical file names.")
            ' Only a MOVE of the data file changes the target; a MOVE of the log file is checked
            ' but has no effect, since no log file exists here.
            If logical.Equals(names(0), StringComparison.OrdinalIgnoreCase) Then target = FilePath(mv.Groups(2).Value)
        Next
        IO.File.Copy(bak, target, True)
        Dbs(db) = target : Save()
    End Sub

    ' T-SQL to SQLite: N'..' literals, name = ROW_NUMBER() OVER (...), IDENT_CURRENT('t'), d.dbo.t names.
    Private Function Translate(sql As String) As String
        Dim sb As New StringBuilder, quoted = False
        For i = 0 To sql.Length - 1
            If sql(i) = "'"c Then quoted = Not quoted
            If Not quoted AndAlso (sql(i) = "N"c Or sql(i) = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso
               (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) Or sql(i - 1) = "_"c)) Then Continue For
            sb.Append(sql(i))
        Next
        sql = Regex.Replace(sb.ToString(), "\b(\w+)\s*=\s*(ROW_NUMBER\s*\(\s*\)\s*OVER\s*\([^)]*\))", "$2 AS $1", Opt)
        ' IDENT_CURRENT gives NULL here until the first insert, while SQL Server returns the seed
        ' for a table that never had rows.
        sql = Regex.Replace(sql, "IDENT_CURRENT\s*\(\s*'([^']*)'\s*\)", "(SELECT cur FROM __identity WHERE tbl = '$1')", Opt)
        Return Regex.Replace(sql, "\b(?:\w+\.)?dbo\.", "", Opt)
    End Function

    ' CREATE TABLE as GetTableStruct writes it; IDENTITY(seed, inc) becomes a row of __identity and a trigger.
    Private Sub CreateTable(c As SqliteConnection, sql As String)
        Dim table = Regex.Match(sql, "^CREATE\s+TABLE\s+\[?(\w+)\]?", Opt).Groups(1).Value
        Dim id = Regex.Match(sql, "(\w+)\]?\s+\[?\w+\]?\s*IDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)", Opt)
        sql = Regex.Replace(sql, "\s*IDENTITY\s*\([^)]*\)(\s+NOT\s+NULL)?", "", Opt)
        ' Constraint names are dropped here and the catalog later calls every key PK_ plus the
        ' table name, unlike SQL Server, which keeps the given name.
        sql = Regex.Replace(sql, "\s*,?\s*(?:CONSTRAINT\s+\[?\w+\]?\s+)?PRIMARY\s+KEY\s+(?:NON)?CLUSTERED\s*(?=\()", ", PRIMARY KEY ", Opt)
        sql = Regex.Replace(sql, "\)\s*WITH\s*\([^)]*\)", ")", Opt)
        sql = Regex.Replace(sql, "\s*ON\s+\[PRIMARY\]|\(\s*max\s*\)", "", Opt)
        sql = Regex.Replace(sql, "(?<=[\w\]]\s+)\[(\w+)\]", "$1", Opt)
        ' Every text column compares case-insensitively through NOCASE, whatever collation the
        ' database was created with.
        sql = Regex.Replace(sql, "(?<=[\w\]]\s+)(\b(?:n?(?:var)?char|n?text)\b(?:\s*\(\s*\d+\s*\))?)", "$1 COLLATE NOCASE", Opt)
        Exec(c, sql)
        If id.Success Then
            Exec(c, "INSERT INTO __identity VALUES(@t, @c, @s, @i, NULL)", "@t", table, "@c", id.Groups(1).Value, "@s", CLng(id.Groups(2).Value), "@i", CLng(id.Groups(3).Value))
            Exec(c, "CREATE TRIGGER [__identity_" & table & "] AFTER INSERT ON [" & table & "] BEGIN " &
                 "UPDATE __identity SET cur = IFNULL(cur + inc, seed) WHERE tbl = '" & table & "'; " &
                 "UPDATE [" & table & "] SET [" & id.Groups(1).Value & "] = (SELECT cur FROM __identity WHERE tbl = '" & table & "') WHERE rowid = NEW.rowid; END")
        End If
    End Sub

    ' INFORMATION_SCHEMA and sys views of the database, made anew for the query that reads them.
    Private Sub Catalog(c As SqliteConnection)
        Const T = " TEXT COLLATE NOCASE"
        Exec(c, "ATTACH ':memory:' AS INFORMATION_SCHEMA; ATTACH ':memory:' AS sys;" &
             "CREATE TABLE INFORMATION_SCHEMA.TABLES(TABLE_NAME" & T & ");" &
             "CREATE TABLE INFORMATION_SCHEMA.TABLE_CONSTRAINTS(CONSTRAINT_NAME" & T & ", TABLE_NAME" & T & ", CONSTRAINT_TYPE" & T & ");" &
             "CREATE TABLE INFORMATION_SCHEMA.KEY_COLUMN_USAGE(CONSTRAINT_NAME" & T & ", TABLE_NAME" & T & ", COLUMN_NAME" & T & ");" &
             "CREATE TABLE sys.schemas(schema_id INT, name" & T & "); INSERT INTO sys.schemas VALUES(1, 'dbo');" &
             "CREATE TABLE sys.sysobjects(id INT, uid INT, name" & T & ", xtype" & T & ");" &
             "CREATE TABLE sys.syscolumns(id INT, colid INT, name" & T & ", PRIMARY KEY(id, colid)) WITHOUT ROWID;" &
             "CREATE TABLE sys.identity_columns(object_id INT, name" & T & ");" &
             "INSERT INTO INFORMATION_SCHEMA.TABLES SELECT name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_%' ESCAPE '\';" &
             "INSERT INTO sys.sysobjects SELECT rowid, 1, TABLE_NAME, 'U' FROM INFORMATION_SCHEMA.TABLES;" &
             "INSERT INTO sys.syscolumns SELECT o.id, p.cid, p.name FROM sys.sysobjects o, pragma_table_info(o.name, 'main') p;" &
             "INSERT INTO sys.identity_columns SELECT o.id, i.col FROM sys.sysobjects o JOIN main.__identity i ON i.tbl = o.name;" &
             "INSERT INTO INFORMATION_SCHEMA.TABLE_CONSTRAINTS SELECT DISTINCT 'PK_' || o.name, o.name, 'PRIMARY KEY' FROM sys.sysobjects o, pragma_table_info(o.name, 'main') p WHERE p.pk > 0;" &
             "INSERT INTO INFORMATION_SCHEMA.KEY_COLUMN_USAGE SELECT 'PK_' || o.name, o.name, p.name FROM sys.sysobjects o, pragma_table_info(o.name, 'main') p WHERE p.pk > 0 ORDER BY o.id, p.pk;")
    End Sub

    Private Sub Query(c As SqliteConnection, sql As String, prm As Dictionary(Of String, Object), w As Tds, more As Integer)
        If Regex.IsMatch(sql, "INFORMATION_SCHEMA\.|\bsys\.", Opt) Then Catalog(c)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            For Each kv In prm
                cmd.Parameters.AddWithValue(kv.Key, kv.Value)
            Next
            Using r = cmd.ExecuteReader()
                If r.FieldCount = 0 Then
                    Dim dml = Regex.IsMatch(sql, "^(INSERT|UPDATE|DELETE)\b", Opt)
                    w.Done(more Or If(dml, &H10, 0), 0, Math.Max(r.RecordsAffected, 0))
                Else
                    w.Done(more Or &H10, &HC1, Rows(r, w))
                End If
            End Using
        End Using
    End Sub

    ' COLMETADATA and ROWs; a column's type follows its declared type, else its values.
    Private Function Rows(r As SqliteDataReader, w As Tds) As Integer
        Dim n = r.FieldCount, data As New List(Of Object()), kinds(n - 1) As String
        For i = 0 To n - 1
            kinds(i) = Kind(r.GetDataTypeName(i))
        Next
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            data.Add(v)
        End While
        w.U8(&H81) : w.U16(n)
        For i = 0 To n - 1
            Dim c = i
            If kinds(i) = "d" Then kinds(i) &= data.Select(Function(v) If(IsDBNull(v(c)), 0, (Decimal.GetBits(CDec(v(c)))(3) >> 16) And 255)).DefaultIfEmpty(0).Max()
            w.U32(0) : w.U16(9)
            Select Case kinds(i)
                Case "i" : w.Raw({&H26, 4})
                Case "l" : w.Raw({&H26, 8})
                Case "s" : w.Raw({&H26, 2})
                Case "b" : w.Raw({&H26, 1})
                Case "t" : w.Raw({&H68, 1})
                Case "f" : w.Raw({&H6D, 8})
                Case "r" : w.Raw({&H6D, 4})
                Case "dt" : w.Raw({&H6F, 8})
                Case "n" : w.Raw({&HE7, &HFF, &HFF}) : w.Raw(Tds.Collation)
                Case Else : w.Raw({&H6C, 17, 38, CByte(kinds(i).Substring(1))})
            End Select
            w.BVarChar(r.GetName(i))
        Next
        For Each v In data
            w.U8(&HD1)
            For i = 0 To n - 1
                Value(w, kinds(i), v(i))
            Next
        Next
        Return data.Count
    End Function

    Private Function Kind(declared As String) As String
        If declared = "REAL" Then Return "f"
        Dim t = Regex.Replace(declared, "[\[\]]|\s*\(.*", "").ToLowerInvariant()
        Select Case t
            Case "int" : Return "i"
            Case "bigint", "integer" : Return "l"
            Case "smallint" : Return "s"
            Case "tinyint" : Return "b"
            Case "bit" : Return "t"
            Case "float", "double" : Return "f"
            Case "real" : Return "r"
            Case "datetime", "smalldatetime", "date", "datetime2" : Return "dt"
            Case "decimal", "numeric", "money", "smallmoney" : Return "d"
            Case Else : Return "n"
        End Select
    End Function

    Private Sub Value(w As Tds, kind As String, v As Object)
        If IsDBNull(v) Then
            If kind = "n" Then w.U64(-1) Else w.U8(0)
            Return
        End If
        Select Case kind
            Case "i" : w.U8(4) : w.U32(CInt(v))
            Case "l" : w.U8(8) : w.U64(CLng(v))
            Case "s" : w.U8(2) : w.Raw(BitConverter.GetBytes(CShort(v)))
            Case "b" : w.U8(1) : w.U8(CByte(v))
            Case "t" : w.U8(1) : w.U8(If(CBool(v), 1, 0))
            Case "f" : w.U8(8) : w.Raw(BitConverter.GetBytes(CDbl(v)))
            Case "r" : w.U8(4) : w.Raw(BitConverter.GetBytes(CSng(v)))
            Case "dt"
                Dim d = CDate(v)
                w.U8(8) : w.U32((d.Date - New DateTime(1900, 1, 1)).Days) : w.U32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "n"
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                w.U64(b.Length)
                If b.Length > 0 Then w.U32(b.Length) : w.Raw(b)
                w.U32(0)
            Case Else
                Dim bits = Decimal.GetBits(Math.Round(Math.Abs(CDec(v)) * CDec(10 ^ CInt(kind.Substring(1)))))
                w.U8(17) : w.U8(If(CDec(v) < 0, 0, 1)) : w.U32(bits(0)) : w.U32(bits(1)) : w.U32(bits(2)) : w.U32(0)
        End Select
    End Sub
End Module
