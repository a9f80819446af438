Imports System.Data.SqlClient

''' <summary>
''' Wraps SQL Server access through System.Data.SqlClient around one long-lived connection,
''' myConnection. Connect opens it, and the schema lookups, selects, inserts, updates, deletes and
''' Query calls all need it open first. Server-level jobs (attach, detach, backup, restore, create,
''' shrink, drop and custom commands) instead open a separate connection through GetConnection with
''' no database named, run their statements and close it. Every short overload fills in the server
''' and credentials kept by SetConnectionInfo. Selects funnel into PublicSelect, which builds the
''' SQL text, picks a default ORDER BY from the identity or primary key, and stores the total in
''' Allcount for paged reads; InsertINTO can store the new identity in LastID. A caught SqlException
''' becomes a False, 0 or empty result, shown in a message box only when MSGControl is True.
''' </summary>
Public Class Mydb
    ''' <summary>
    ''' When True, caught SqlExceptions and failed preconditions (closed connection, unknown table,
    ''' rejected filter) are shown with MsgBox; when False the methods fail silently and only their
    ''' return value tells.
    ''' </summary>
    Private ClassErrorMsg As Boolean
    ''' <summary>
    ''' Written only by InsertINTO after a successful insert with GetID set, and left unchanged when
    ''' the identity lookup gives NULL or no row, so GetLastID can return a value from an earlier
    ''' insert.
    ''' </summary>
    Private LastID As Long
    ''' <summary>
    ''' Written only by PublicSelect on a paged read (non-empty Limit): the number of rows matching
    ''' the WHERE clause before paging and grouping. Unpaged reads leave the previous value in
    ''' place.
    ''' </summary>
    Private Allcount As Long
    ''' <summary>
    ''' Shared by Connect, Disconnect and every data method; the server-level methods never run
    ''' their statements on it, but Detachdb, Backupdb and Restoredb close it first.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Defaults used by every short overload; leaving both user name and password empty selects
    ''' Windows integrated security.
    ''' </summary>
    Private dbServerName As String = "localhost"
    Private dbUserName As String = ""
    Private dbPassword As String = ""
    ''' <summary>
    ''' When True, PublicSelect adds a ROW_NUMBER column (Nom, or nom on paged reads) in front of
    ''' the selected fields, numbered in the same order as the ORDER BY.
    ''' </summary>
    Private ShowRowNom As Boolean = False       'show row nomber 

    Public Property MSGControl() As Boolean
        Get
            Return ClassErrorMsg
        End Get
        Set(ByVal Value As Boolean)
            ClassErrorMsg = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so it is an Object property; the Set converts the value to Boolean
    ''' when it is stored in ShowRowNom, and a value that cannot convert throws there.
    ''' </summary>
    Public Property ShowRowNumber()
        Get
            Return ShowRowNom
        End Get
        Set(ByVal Value)
            ShowRowNom = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stores the values for the short overloads; an open connection keeps its settings until
    ''' Connect runs again.
    ''' </summary>
    Public Sub SetConnectionInfo(ByVal Server As String, ByVal Username As String, ByVal Pass As String)
        dbServerName = Server
        dbUserName = Username
        dbPassword = Pass
    End Sub

#Region "Join Type , Collaction"
    ''' <summary>
    ''' The ordinal of each member indexes Collationlst, so Arabic gives Arabic_CI_AS and English
    ''' gives Latin1_General_CI_AS.
    ''' </summary>
    Public Enum Collation As Integer
        Arabic
        English
        Persian
    End Enum
    ''' <summary>
    ''' The ordinal indexes JoinTypelst; Outer_Join produces a FULL OUTER JOIN.
    ''' </summary>
    Public Enum JoinType As Integer
        Inner_Join
        Outer_Join
        Left_Outer_Join
        Right_Outer_Join
    End Enum
    ''' <summary>
    ''' Both arrays must keep the order of their enums. CreateDatabase and SelectByJoin index them
    ''' with the enum value directly, and a value past the end throws IndexOutOfRangeException,
    ''' which those methods do not catch.
    ''' </summary>
    Private JoinTypelst As String() = {"Inner Join", "Full Outer Join", "Left Outer Join", "Right Outer Join"}
    Private Collationlst As String() = {"Arabic_CI_AS", "Latin1_General_CI_AS", "Latin1_General_CI_AI"}
#End Region

#Region "Open / Close Connection , Attach  , detach database , Backup/Restore database"
    ''' <summary>
    ''' Opens myConnection against the given database and reports success from the connection state
    ''' rather than from the exception, so a failed Open (SqlException caught and optionally shown)
    ''' returns False. Exceptions other than SqlException, such as a malformed connection string,
    ''' are not caught.
    ''' </summary>
    Public Function Connect(ByVal Dbname As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim windowsAuth As String
        ' Both values must be empty for integrated security; Username "sa" with an empty Pass
        ' still builds a User Id/Password pair with an empty password.
        If Username = "" And Pass = "" Then
            windowsAuth = ";integrated security=true"
        Else
            windowsAuth = ";User Id=" & Username & ";Password=" & Pass & ";"
        End If

        ' An empty server name falls back to localhost; GetConnection has no such fallback.
        If Server = "" Then
            Server = "localhost"
        End If

        ' Closed before its ConnectionString is replaced, because SqlConnection refuses a new
        ' connection string while open; Close on an already closed connection does nothing.
        myConnection.Close()
        myConnection.ConnectionString = "Server=" & Server & ";Database=" & Dbname & windowsAuth

        Try
            myConnection.Open()
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
        End Try

        If myConnection.State = ConnectionState.Open Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Connects with the stored server and credentials.
    ''' </summary>
    Public Function Connect(ByVal DBname As String) As Boolean
        Return Connect(DBname, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Only SqlException is caught; after this call every data method reports "not connected" until
    ''' Connect runs again.
    ''' </summary>
    Public Sub Disconnect()
        Try
            myConnection.Close()
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs sp_attach_db on a new server-level connection, with the database name and both file
    ''' paths placed into N'...' literals in the command text. GetConnection opens inside the Try,
    ''' so a failed open also returns False.
    ''' </summary>
    Public Function Attachdb(ByVal Dbname As String, ByVal mdfLocation As String, ByVal ldfLocation As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Dim sql As String = "sp_attach_db @dbname = N'" & Dbname & "', " & vbNewLine & _
            "@filename1 = N'" & mdfLocation & "', " & vbNewLine & _
            "@filename2 = N'" & ldfLocation & "'"

        myCommand.CommandText = sql

        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function Attachdb(ByVal Dbname As String, ByVal mdfLocation As String, ByVal ldfLocation As String) As Boolean
        Return Attachdb(Dbname, mdfLocation, ldfLocation, dbServerName, dbUserName, dbPassword)
    End Function

    Public Function Detachdb(ByVal Dbname As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Try

            Disconnect()
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.CommandText = "ALTER DATABASE " & Dbname & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE "
            myCommand.ExecuteNonQuery()
            myCommand.CommandText = "sp_detach_db @dbname = N'" & Dbname & "', @skipchecks='true'"
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function Detachdb(ByVal Dbname As String) As Boolean
        Return Detachdb(Dbname, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Closes myConnection first, then writes a full backup on a separate connection. ".bak" is
    ''' always appended, so toFilename "C:\bk\shop" writes C:\bk\shop.bak; Restoredb takes its file
    ''' name exactly as given, so the full name with .bak is needed there.
    ''' </summary>
    Public Function Backupdb(ByVal Dbname As String, ByVal toFilename As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Try
            Disconnect()
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.CommandText = "BACKUP DATABASE " & Dbname & " TO DISK =N'" & toFilename & ".bak'"
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function Backupdb(ByVal Dbname As String, ByVal toFilename As String) As Boolean
        Return Backupdb(Dbname, toFilename, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Detaches the existing database through Detachdb and only then restores. If the detach fails,
    ''' for example because the database does not exist on the server, the restore is never
    ''' attempted and False is returned; if the restore fails after a successful detach, the old
    ''' database stays detached. The MOVE clauses assume logical names Dbname and Dbname_log, the
    ''' names CreateDatabase gives: Dbname "shop" with Moveto "D:\data\shop" writes D:\data\shop.mdf
    ''' and D:\data\shop_log.ldf.
    ''' </summary>
    Public Function Restoredb(ByVal Dbname As String, ByVal bckFilename As String, ByVal Moveto As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Dim sql As String = "RESTORE DATABASE " & Dbname & " FROM DISK =N'" & bckFilename & "'"
        sql = sql & " WITH MOVE '" & Dbname & "' TO '" & Moveto & ".mdf'"
        sql = sql & ", MOVE '" & Dbname & "_log' TO '" & Moveto & "_log.ldf'"

        myCommand.CommandText = sql

        myConnection.Close()
        If Detachdb(Dbname, Server, Username, Pass) Then
            Try
                myCommand.Connection = GetConnection(Server, Username, Pass)
                myCommand.ExecuteNonQuery()
                myCommand.Connection.Close()
                Return True
            Catch ex As SqlException
                If ClassErrorMsg Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
                End If
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    Public Function Restoredb(ByVal Dbname As String, ByVal bckFilename As String, ByVal Moveto As String) As Boolean
        Return Restoredb(Dbname, bckFilename, Moveto, dbServerName, dbUserName, dbPassword)
    End Function

#End Region

#Region "Create Database , Create Table , Shrink database"

    ''' <summary>
    ''' Creates a database whose data and log files sit directly in dbFileLocation as dbName.mdf and
    ''' dbName_log.ldf, with logical names dbName and dbName_log, the names Restoredb's MOVE clauses
    ''' expect. The collation string comes from Collationlst; Persian maps to Latin1_General_CI_AI.
    ''' </summary>
    Public Function CreateDatabase(ByVal dbName As String, ByVal dbFileLocation As String, ByVal dbCollation As Collation, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        ' A backslash is inserted between folder and file name, so dbFileLocation is given without
        ' a trailing one: "C:\db" with dbName "shop" yields C:\db\shop.mdf and C:\db\shop_log.ldf.
        Dim sql As String = "CREATE DATABASE " & dbName _
                            & " ON PRIMARY( NAME = " & dbName & ",  " _
                            & "FILENAME = '" & dbFileLocation & "\" & dbName & ".mdf' )" _
                            & "LOG ON ( " _
                            & " NAME = " & dbName & "_log,  FILENAME = '" & dbFileLocation _
                            & "\" & dbName & "_log.ldf' )" _
                            & "COLLATE " & Collationlst(dbCollation) & ";"


        myCommand.CommandText = sql

        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function CreateDatabase(ByVal dbName As String, ByVal dbFileLocation As String, ByVal dbCollation As Collation) As Boolean
        Return CreateDatabase(dbName, dbFileLocation, dbCollation, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' The connection from GetConnection names no database, so "USE [dbName]" at the start of the
    ''' same batch switches to the target database before CREATE TABLE runs. The column list and
    ''' closing text come from GetTableStruct.
    ''' </summary>
    Public Function CreateTable(ByVal dbName As String, ByVal Tablename As String, ByVal Stracture As ArrayList, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Dim sql As String = "USE [" & dbName & "] CREATE TABLE [" & Tablename & "]("
        sql = sql & GetTableStruct(Stracture)

        myCommand.CommandText = sql
        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function CreateTable(ByVal dbName As String, ByVal Tablename As String, ByVal Stracture As ArrayList) As Boolean
        Return CreateTable(dbName, Tablename, Stracture, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Shrinks the named database on a separate connection; NO_INFOMSGS suppresses informational
    ''' messages, and any error arrives as a SqlException and is returned as False.
    ''' </summary>
    Public Function Shrinkdb(ByVal dbName As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Dim sql As String = "DBCC SHRINKDATABASE (" & dbName & ")with NO_INFOMSGS"

        myCommand.CommandText = sql

        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function Shrinkdb(ByVal dbName As String) As Boolean
        Return Shrinkdb(dbName, dbServerName, dbUserName, dbPassword)
    End Function
#End Region

#Region "Safe SQL , Last ID, All count, Custom DBMS Command"

#Region "IS SQL Safe?"
    ''' <summary>
    ''' Returns False when any listed keyword or a semicolon occurs anywhere in strSQL. The
    ''' comparison is a case-insensitive plain substring test that ignores word boundaries:
    ''' "updated_on &gt; 0" contains "UPDATE" and is rejected, while "Age &gt; 3" passes.
    ''' PublicSelect applies it to the WHERE text only.
    ''' </summary>
    Public Function IS_SQLSafe(ByVal strSQL As String) As Boolean
        Dim ArgStr() As String = {"DELETE", _
                                  "ALTER", _
                                  "DROP", _
                                  "INSERT", _
                                  "CREATE", _
                                  "OPEN", _
                                  "BEGIN", _
                                  "DECLARE", _
                                  "UPDATE", _
                                  ";"}
        Dim str As String
        IS_SQLSafe = True
        For Each str In ArgStr
            ' InStr returns the 1-based position, or 0 when absent, so any non-zero result is a
            ' match and the loop stops at the first one.
            If Not InStr(strSQL, str, CompareMethod.Text) = 0 Then
                IS_SQLSafe = False
                Exit Function
            End If
        Next
    End Function
#End Region

    ''' <summary>
    ''' Total from the most recent paged select; unpaged selects do not update it.
    ''' </summary>
    Public Function GetAllCount() As Long
        Return Allcount
    End Function
    ''' <summary>
    ''' Identity value recorded by the last InsertINTO that asked for it.
    ''' </summary>
    Public Function GetLastID() As Long
        Return LastID
    End Function

    ''' <summary>
    ''' Runs any text through ExecuteNonQuery on a fresh server-level connection, not on
    ''' myConnection. Because no database is named there, unqualified object names resolve in the
    ''' login's default database unless the text starts with USE or uses three-part names.
    ''' </summary>
    Public Function CustomDBMSCommqnd(ByVal strCommand As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        myCommand.CommandText = strCommand
        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch myerror As SqlException
            If ClassErrorMsg Then
                MsgBox(myerror.Message, MsgBoxStyle.Information, "Error " & myerror.Number)
            End If
            Return False
        End Try
    End Function
    Public Function CustomDBMSCommqnd(ByVal strCommand As String) As Boolean
        Return CustomDBMSCommqnd(strCommand, dbServerName, dbUserName, dbPassword)
    End Function

#End Region

#Region "Table infromation :get primary key, get identity field,Table Exist?"

    ''' <summary>
    ''' Returns the primary key column names of tblName as a String array, one element per key
    ''' column. A single element "" stands for both "not connected" and "no primary key", which is
    ''' why PublicSelect tests element 0 against "".
    ''' </summary>
    Public Function GetPrimaryField(ByVal tblName As String) As Array

        Dim BufferTable As New DataTable
        Dim i As Integer

        ' This start value {""} is what callers receive on any early return or empty result.
        Dim FieldsArray() As String = {""}

        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand

        myDataAdapter.SelectCommand.Connection = myConnection

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return FieldsArray
        End If

        myDataAdapter.SelectCommand.CommandText = "SELECT a.COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS a INNER JOIN INFORMATION_SCHEMA.TABLE_CONSTRAINTS AS b ON a.CONSTRAINT_NAME = b.CONSTRAINT_NAME WHERE(a.TABLE_NAME = @tblName) AND (b.CONSTRAINT_TYPE = 'Primary key')"
        ' Concatenating "" turns a Nothing table name into an empty string, so the parameter
        ' always receives a string value.
        myDataAdapter.SelectCommand.Parameters.AddWithValue("@tblName", tblName & "")

        ' Fill leaves an already open connection open; an error here is not caught and propagates
        ' to the caller.
        myDataAdapter.Fill(BufferTable)

        If BufferTable.Rows.Count > 0 Then
            ReDim FieldsArray(BufferTable.Rows.Count - 1)
            For i = 0 To BufferTable.Rows.Count - 1
                FieldsArray(i) = BufferTable.Rows(i).Item(0)
            Next
        End If

        Return FieldsArray

    End Function

    ''' <summary>
    ''' Returns the identity column name of user table tblName, or "". The LEFT JOIN keeps a row for
    ''' a table without identity, with a NULL name that ToString turns into "". An unknown table
    ''' yields no rows, and the function then ends with the "" set at its start.
    ''' </summary>
    Public Function GetIdentityField(ByVal tblName As String) As String

        GetIdentityField = ""
        Dim BufferTable As New DataTable
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim sql As String = "select  i.name identitycolname from  sys.schemas s join sys.sysobjects o on o.uid = s.schema_id left join sys.identity_columns i on o.id = i.object_id where o.xtype = 'U'and o.name =@tblName order by s.name, o.name"
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand
        myDataAdapter.SelectCommand.Connection = myConnection

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return GetIdentityField
        End If

        myDataAdapter.SelectCommand.CommandText = sql
        myDataAdapter.SelectCommand.Parameters.AddWithValue("@tblName", tblName & "")

        myDataAdapter.Fill(BufferTable)

        If BufferTable.Rows.Count > 0 Then
            ' With tables of the same name in several schemas, the ORDER BY sorts by schema name
            ' and the first row's identity column is returned.
            Return BufferTable.Rows(0).Item(0).ToString
        End If

    End Function

    ''' <summary>
    ''' True when INFORMATION_SCHEMA.TABLES of the connected database has a row with this name in
    ''' any schema; that view lists views as well as base tables, so a view name also returns True.
    ''' </summary>
    Public Function TableExist(ByVal tbName As String) As Boolean

        Dim BufferTable As New DataTable
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand
        myDataAdapter.SelectCommand.Connection = myConnection

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return False
        End If
        myDataAdapter.SelectCommand.CommandText = "SELECT TABLE_NAME AS TableName FROM INFORMATION_SCHEMA.TABLES WHERE(TABLE_NAME=@tbName);"
        myDataAdapter.SelectCommand.Parameters.AddWithValue("@tbName", tbName & "")

        myDataAdapter.Fill(BufferTable)

        If BufferTable.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the column names of tblName, or {""} when not connected or when the name fails
    ''' TableExist. PublicSelect expands "*" through it and uses element 0 as the COUNT argument for
    ''' paged reads.
    ''' </summary>
    Public Function GettableFields(ByVal tblName As String) As Array

        Dim i As Integer
        Dim FieldsArray() As String = {""}

        Dim BufferTable As New DataTable
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand
        myDataAdapter.SelectCommand.Connection = myConnection

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return FieldsArray
        End If

        If Not (TableExist(tblName)) Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong table name .", MsgBoxStyle.Information)
            End If
            Return FieldsArray
        End If

        ' sysobjects is matched by name only, so the columns come from whatever object carries
        ' that name.
        myDataAdapter.SelectCommand.CommandText = "SELECT c.name FROM sys.syscolumns AS c LEFT OUTER JOIN sys.sysobjects AS o ON c.id = o.id WHERE (o.name = @tblName)"
        myDataAdapter.SelectCommand.Parameters.AddWithValue("@tblName", tblName & "")
        myDataAdapter.Fill(BufferTable)
        If BufferTable.Rows.Count > 0 Then
            ReDim FieldsArray(BufferTable.Rows.Count - 1)

            For i = 0 To BufferTable.Rows.Count - 1
                FieldsArray(i) = BufferTable.Rows(i).Item(0)
            Next
        End If
        Return FieldsArray

    End Function

#End Region

#Region "Drop Table , Drop Database"

    ''' <summary>
    ''' The three-part name dbName.dbo.tblName is needed because the server-level connection is not
    ''' inside the target database; only tables in the dbo schema are reached this way.
    ''' </summary>
    Public Function DropTable(ByVal dbName As String, ByVal tblName As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand
        Dim sql As String = "DROP Table " & dbName & ".dbo." & tblName
        myCommand.CommandText = sql

        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function DropTable(ByVal dbName As String, ByVal tblName As String) As Boolean
        Return DropTable(dbName, tblName, dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Puts the database in single-user mode with ROLLBACK IMMEDIATE, so other sessions'
    ''' transactions are rolled back and their connections dropped, then drops it. Unlike Detachdb
    ''' it does not close myConnection first.
    ''' </summary>
    Public Function DropDatabase(ByVal dbName As String, ByVal Server As String, ByVal Username As String, ByVal Pass As String) As Boolean
        Dim myCommand As New SqlCommand

        Try
            myCommand.Connection = GetConnection(Server, Username, Pass)
            myCommand.CommandText = "ALTER DATABASE " & dbName & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE "
            myCommand.ExecuteNonQuery()
            myCommand.CommandText = "DROP Database " & dbName
            myCommand.ExecuteNonQuery()
            myCommand.Connection.Close()
            Return True
        Catch ex As SqlException
            If ClassErrorMsg Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return False
        End Try
    End Function
    Public Function DropDatabase(ByVal dbName As String) As Boolean
        Return DropDatabase(dbName, dbServerName, dbUserName, dbPassword)
    End Function

#End Region

#Region "Get Connection , Get Table Struct , Get PK"
    ''' <summary>
    ''' Builds a connection string like Connect's but with no Database keyword, opens it and hands
    ''' it to the caller, who must close it. An Open failure surfaces as SqlException inside each
    ''' caller's Try. An empty Server is passed on as is.
    ''' </summary>
    Private Function GetConnection(ByVal Server As String, ByVal Username As String, ByVal Pass As String) As SqlConnection
        Dim windowsAuth As String
        If Username = "" And Pass = "" Then
            windowsAuth = ";integrated security=true"
        Else
            windowsAuth = ";User Id=" & Username & ";Password=" & Pass & ";"
        End If

        Dim sconn As New SqlClient.SqlConnection("server=" & Server & windowsAuth)
        sconn.Open()

        Return sconn
    End Function
    Private Function GetConnection() As SqlConnection
        Return GetConnection(dbServerName, dbUserName, dbPassword)
    End Function

    ''' <summary>
    ''' Turns the Stracture list into the column part of a CREATE TABLE. Each MyTable.Mytblstruct
    ''' item becomes one column definition read through late binding, a String item supplies the key
    ''' clause through GetPK, and other items are ignored. An identity column gets only name, type
    ''' and IDENTITY(1,1); other columns get an optional "(length)" and NULL or NOT NULL. Name,
    ''' nvarchar, length "50", not nullable gives "[Name] [nvarchar](50) NOT NULL "; identity id,
    ''' int gives "[id] [int] IDENTITY(1,1)".
    ''' </summary>
    Private Function GetTableStruct(ByVal tblStracture) As String

        Dim myStr As String = ""
        Dim Identstr As String
        Dim Tablestr As String = ""
        Dim myItem As Object

        For Each myItem In tblStracture
            If TypeOf (myItem) Is MyTable.Mytblstruct Then
                ' Debug.Print is compiled only into debug builds.
                Debug.Print(myItem.MyIdentity)
                Identstr = IIf(myItem.MyIdentity = True, " IDENTITY(1,1)", "")

                ' myStr is empty before the first column and ", " afterwards, so separators go
                ' only between columns.
                Tablestr = Tablestr + myStr
                Tablestr &= "[" & myItem.MyColumn & "] [" & myItem.MyDataType & "]" & Identstr
                If myItem.MyIdentity = False Then
                    Tablestr = Tablestr & IIf(myItem.MyLength = "", "", "(" & myItem.MyLength & ")")
                End If
                If Not myItem.MyIdentity Then
                    Tablestr = Tablestr & IIf(myItem.MyCanNull, " NULL ", " NOT NULL ")
                End If

                ' A non-empty default is always written as a Unicode string literal N'...',
                ' whatever the column type.
                Tablestr = Tablestr & IIf(myItem.MyDefault = "", "", "DEFAULT(N'" & myItem.MyDefault & "')")

                myStr = ", "
            End If
        Next

        ' The key text is appended right after the last column with nothing in between, so the
        ' String in the list must carry its own leading comma, for example ", PRIMARY KEY ([id])".
        ' The closing parenthesis and ON [PRIMARY] then end the statement.
        Tablestr = Tablestr & GetPK(tblStracture)
        Tablestr = Tablestr & ") ON [PRIMARY]"

        Return Tablestr

    End Function

    ''' <summary>
    ''' Returns the first String item of the list, or "" when there is none; later String items are
    ''' ignored.
    ''' </summary>
    Private Function GetPK(ByVal tblStracture) As String

        Dim item As Object
        Dim PK As String = ""

        For Each item In tblStracture
            If TypeOf (item) Is String Then
                PK = item
                Exit For
            End If
        Next

        Return PK
    End Function

#End Region

#Region "Explode"
    Private Function Explode(ByRef MyArray As ArrayList, ByVal W As String) As String

        ' tik is empty before the first item and " , " after it.
        Dim tik As String = ""      'for ","

        Explode = ""

        Dim ItemArray As New MyFields.Mystruct
        Dim Item As New MyFields.Mystruct

        Dim FV As New MyFields.Mystruct

        Select Case W
            Case "Fields"
                For Each FV In MyArray
                    Explode &= tik & FV.MyField
                    tik = " , "

                Next

            Case "Values"
                Dim i As Integer = 1
                For Each Item In MyArray
                    Explode &= tik
                    Explode &= "@Var" & i
                    i = i + 1
                    tik = " , "
                Next

            Case "FV"
                Dim i As Integer = 1
                For Each ItemArray In MyArray
                    Explode &= tik
                    Explode &= ItemArray.MyField & "="
                    Explode &= "@Var" & i
                    i = i + 1
                    tik = " , "
                Next
        End Select

        Return Explode


    End Function
#End Region

#Region "Public Function Select From ,Select By Join"

#Region "private select "

    ''' <summary>
    ''' Builds and runs the SELECT behind every select method. tblName is a table name or a join
    ''' expression from SelectByJoin; only tblFirst is checked with TableExist and used for default
    ''' ordering and counting. Any rejected input or SqlException returns an empty table; otherwise
    ''' the result is named after tblName. A non-empty Limit must read like "11 and 20", because it
    ''' is placed after BETWEEN on the row number.
    ''' </summary>
    Private Function PublicSelect(ByVal tblName As String, ByVal Fields As String, ByVal Args As String, ByVal GroupBy As String, ByVal Having As String, ByVal Limit As String, ByVal OrderBy As String) As DataTable

        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim myTable As New DataTable
        Dim FieldStr, Tic, Where, strGroupBy, Orderstr, AllCountSQL As String
        Dim CountTable As New DataTable
        Dim FieldsNom As String
        Dim tblFirst As String = Split(tblName, " ")(0)     'a join's first table

        Tic = ""
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand
        myDataAdapter.SelectCommand.Connection = myConnection

        FieldStr = ""
        Where = ""
        strGroupBy = ""
        AllCountSQL = ""
        FieldsNom = ""

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return myTable
        End If

        If Not (TableExist(tblFirst)) Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong table name .", MsgBoxStyle.Information)
            End If
            Return myTable
        End If

        'zamani k az * estefade nashavad oon ra be field ha tabdil mikonad
        If (Fields = "*" Or Fields = "") And tblFirst = tblName Then
            ' "*" or an empty Fields is expanded to explicit column names only for a plain table
            ' (tblFirst equals tblName); for a join, Fields passes through unchanged, including
            ' "*".
            For Each gettableFieldsitem As String In GettableFields(tblName)
                FieldStr = FieldStr & Tic & gettableFieldsitem
                Tic = " , "
            Next
        Else
            FieldStr = Fields
        End If

        ' An empty Args means no WHERE; otherwise the text must pass IS_SQLSafe and is wrapped as
        ' WHERE(Args).
        If Args = "" Then
            Where = ""
        Else
            If IS_SQLSafe(Args) Then
                Where = " WHERE(" & Args & ")"
            Else
                If ClassErrorMsg = True Then
                    MsgBox("Sql command is not safe command !", MsgBoxStyle.Information)
                End If
                Return myTable
            End If
        End If

        ' With no OrderBy, the default is tblFirst's identity column, else its first primary key
        ' column, both qualified with the table name; each lookup is a separate query. A table
        ' with neither leaves Orderstr as " ORDER BY " with nothing after, which the check further
        ' down rejects.
        If OrderBy = "" Then
            If GetIdentityField(tblFirst).Length > 0 Then
                Orderstr = " ORDER BY " & tblFirst & "." & GetIdentityField(tblFirst)
            Else
                If GetPrimaryField(tblFirst)(0) <> "" Then
                    Orderstr = " ORDER BY " & tblFirst & "." & GetPrimaryField(tblFirst)(0)
                Else
                    If GetIdentityField(tblFirst).Length > 0 Then
                        Orderstr = " ORDER BY " & GetIdentityField(tblFirst)(0)
                    Else
                        Orderstr = " ORDER BY " & GetPrimaryField(tblFirst)(0)
                    End If
                End If

            End If
        Else
            Orderstr = " ORDER BY " & OrderBy
        End If

        ' HAVING is added only together with GROUP BY; a Having given without GroupBy is dropped.
        If GroupBy <> "" Then
            strGroupBy = " GROUP BY " & GroupBy
            If Having <> "" Then
                strGroupBy = strGroupBy & " HAVING(" & Having & ")"
            End If
        End If

        ' A table with no identity and no primary key can only be read with an explicit OrderBy;
        ' otherwise an empty table is returned here.
        If Orderstr = " ORDER BY " Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong Order By arg .", MsgBoxStyle.Information)
            End If
            Return myTable
        End If

        ' Unpaged read: a single statement, optionally numbered in the Nom column.
        If Limit = "" Then

            If ShowRowNom Then
                FieldsNom = "SELECT Nom = ROW_NUMBER() OVER (" & Orderstr & ")," & FieldStr & " FROM " & tblName & Where & strGroupBy & Orderstr
            Else
                FieldsNom = "SELECT " & FieldStr & " FROM " & tblName & Where & strGroupBy & Orderstr
            End If

        Else

            ' Paged read: the inner query numbers every matching row as nom using the same
            ' ordering, and the outer query keeps rows whose nom falls within Limit. For table
            ' Person with identity id and Limit "11 and 20", the inner query is "SELECT nom =
            ' ROW_NUMBER() OVER ( ORDER BY Person.id), ... FROM Person" and the outer one ends
            ' "WHERE (nom between 11 and 20)", giving the 11th to 20th rows. The ordering sits
            ' only inside OVER, since a derived table may not carry an ORDER BY.
            AllCountSQL = "SELECT nom = ROW_NUMBER() OVER (" & Orderstr & "), " & FieldStr & " FROM " & tblName & Where & strGroupBy

            ' The regex removes everything up to an alias's "AS " and every "table." qualifier, so
            ' the outer query names the columns the derived table exposes: "p.Name AS N, q.Age"
            ' becomes "N, Age". AllCountSQL is then rebuilt as a COUNT over tblFirst's first
            ' column, with the same FROM and WHERE but no GROUP BY.
            FieldsNom = "SELECT " & IIf(ShowRowNom, "nom , ", "") & Regex.Replace(FieldStr, "[^,]*\bAS\s+|\w+\.", "", RegexOptions.IgnoreCase) & _
            " FROM (" & AllCountSQL & ")AS TMP" & _
            " WHERE (nom between " & Limit & ")"

            'All count setence
            AllCountSQL = "SELECT COUNT(" & tblFirst & "." & GettableFields(tblFirst)(0) & ")From " & tblName & Where & ";"

        End If

        ' The count runs before the main query, so Allcount is updated even if the main query then
        ' fails; a failed count skips the main query and returns the empty table.
        Try
            If AllCountSQL <> "" Then
                myDataAdapter.SelectCommand.CommandText = AllCountSQL
                myDataAdapter.Fill(CountTable)
                Allcount = CountTable.Rows(0).Item(0)
            End If

            myDataAdapter.SelectCommand.CommandText = FieldsNom
            myDataAdapter.Fill(myTable)
            ' The result is named after tblName, which for a join is the whole join text.
            myTable.TableName = tblName
            Return myTable

        Catch ex As SqlException
            If ClassErrorMsg = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return myTable
        End Try

    End Function

#End Region

#Region "Select From"
    ''' <summary>
    ''' Select with filter, page and explicit ordering; an empty string means "not given".
    ''' </summary>
    Function SelectFrom(ByVal tblName As String, ByVal Fields As String, ByVal Args As String, ByVal Limit As String, ByVal OrderBy As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, "", "", Limit, OrderBy)
    End Function

    ''' <summary>
    ''' Every column of a plain table, unfiltered, in default key order.
    ''' </summary>
    Function SelectFrom(ByVal tblName As String) As DataTable
        Return PublicSelect(tblName, "*", "", "", "", "", "")
    End Function
    Function SelectFrom(ByVal tblName As String, ByVal Fields As String, ByVal Args As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, "", "", "", "")
    End Function
    ''' <summary>
    ''' Limit uses the "first and last" row-number form, for example "1 and 10".
    ''' </summary>
    Function SelectFrom(ByVal tblName As String, ByVal Fields As String, ByVal Args As String, ByVal Limit As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, "", "", Limit, "")
    End Function

#End Region

#Region "Select By Group"

    ''' <summary>
    ''' Grouped select with no filter. Without OrderBy, the default ordering uses the table's
    ''' identity or key column, which SQL Server accepts only if that column is grouped or
    ''' aggregated; otherwise the error is caught and an empty table returned. Use the
    ''' seven-argument overload to order by a grouped column.
    ''' </summary>
    Function SelectByGroup(ByVal tblName As String, ByVal Fields As String, ByVal GroupBy As String) As DataTable
        Return PublicSelect(tblName, Fields, "", GroupBy, "", "", "")
    End Function

    Function SelectByGroup(ByVal tblName As String, ByVal Fields As String, ByVal GroupBy As String, ByVal Args As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, GroupBy, "", "", "")
    End Function
    Function SelectByGroup(ByVal tblName As String, ByVal Fields As String, ByVal GroupBy As String, ByVal Args As String, ByVal Having As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, GroupBy, Having, "", "")
    End Function
    Function SelectByGroup(ByVal tblName As String, ByVal Fields As String, ByVal GroupBy As String, ByVal Args As String, ByVal Having As String, ByVal Limit As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, GroupBy, Having, Limit, "")
    End Function
    Function SelectByGroup(ByVal tblName As String, ByVal Fields As String, ByVal GroupBy As String, ByVal Args As String, ByVal Having As String, ByVal Limit As String, ByVal OrderBy As String) As DataTable
        Return PublicSelect(tblName, Fields, Args, GroupBy, Having, Limit, OrderBy)
    End Function
#End Region

#Region "Select by join"

    ''' <summary>
    ''' Join with all columns ("*" passes through unexpanded), no filter, no page, and default
    ''' ordering on tblFrom.
    ''' </summary>
    Function SelectByJoin(ByVal tblFrom As String, ByVal Type As JoinType, ByVal tblTo As String, ByVal OnKey As String) As DataTable
        Return SelectByJoin(tblFrom, Type, tblTo, OnKey, "*", "", "", "")
    End Function
    Function SelectByJoin(ByVal tblFrom As String, ByVal Type As JoinType, ByVal tblTo As String, ByVal OnKey As String, ByVal Fields As String) As DataTable
        Return SelectByJoin(tblFrom, Type, tblTo, OnKey, Fields, "", "", "")
    End Function

    Function SelectByJoin(ByVal tblFrom As String, ByVal Type As JoinType, ByVal tblTo As String, ByVal OnKey As String, ByVal Fields As String, ByVal Args As String) As DataTable
        Return SelectByJoin(tblFrom, Type, tblTo, OnKey, Fields, Args, "", "")
    End Function

    Function SelectByJoin(ByVal tblFrom As String, ByVal Type As JoinType, ByVal tblTo As String, ByVal OnKey As String, ByVal Fields As String, ByVal Args As String, ByVal Limit As String) As DataTable
        Return SelectByJoin(tblFrom, Type, tblTo, OnKey, Fields, Args, Limit, "")
    End Function

    ''' <summary>
    ''' Builds the FROM text "tblFrom &lt;join&gt; tblTo ON OnKey" and passes it to PublicSelect as
    ''' the table name. Orders, Left_Outer_Join, Customers and "Orders.CustId = Customers.Id" give
    ''' "Orders Left Outer Join Customers ON Orders.CustId = Customers.Id", and tblFirst becomes
    ''' "Orders". tblFrom should be a bare table name, since the existence check and default ORDER
    ''' BY use the text before the first space.
    ''' </summary>
    Function SelectByJoin(ByVal tblFrom As String, ByVal Type As JoinType, ByVal tblTo As String, ByVal OnKey As String, ByVal Fields As String, ByVal Args As String, ByVal Limit As String, ByVal OrderBy As String) As DataTable
        Dim SelectstrFrom As String = ""

        SelectstrFrom = tblFrom & " " & JoinTypelst(Type) & " " & tblTo & " ON " & OnKey

        Return PublicSelect(SelectstrFrom, Fields, Args, "", "", Limit, OrderBy)

    End Function

#End Region

#End Region

#Region "Databse Modify Fuctions"

#Region "Insert , Update , delete , Query , Fetch"

    Function InsertINTO(ByVal tblName As String, ByVal myData As MyFields, ByVal GetID As Boolean) As Integer
        Dim i As Integer = 1
        Dim InsertCon As New SqlCommand
        Dim item As New MyFields.Mystruct
        Dim MyTable As DataTable

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database not connected .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        If Not (TableExist(tblName)) Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong table name .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        Try
            InsertCon.CommandText = "INSERT INTO " & tblName & "(" & Explode(myData.Getlist, "Fields") & ") VALUES ("
            InsertCon.CommandText = InsertCon.CommandText & Explode(myData.Getlist, "Values") & ")"


            ' Parameters are numbered from 1 in the same list order Explode used for the
            ' placeholders, so both must walk the same list.
            For Each item In myData.Getlist
                InsertCon.Parameters.AddWithValue("@Var" & i, item.MyValue)
                i = i + 1
            Next

            InsertCon.Connection = myConnection
            ' Assigning to the function name sets the value returned when the function ends,
            ' including after a caught exception.
            InsertINTO = InsertCon.ExecuteNonQuery
            ' IDENT_CURRENT gives the last identity value generated for the table in any session.
            ' It is read through SelectFrom, which returns that value once per table row, so only
            ' the first row is used. A NULL, as for a table without identity, leaves LastID
            ' unchanged, and the empty Limit leaves Allcount untouched.
            If GetID And InsertINTO > 0 Then
                ' Row numbering is switched off for this read so that column 0 is the identity
                ' value rather than Nom, then restored.
                Dim ret As Boolean = ShowRowNom
                ShowRowNom = False
                MyTable = SelectFrom(tblName, " IDENT_CURRENT('" & tblName & "')", "", "")
                ShowRowNom = ret
                If MyTable.Rows.Count > 0 AndAlso Not IsDBNull(MyTable.Rows(0).Item(0)) Then
                    LastID = MyTable.Rows(0).Item(0)
                End If
            End If

        Catch ex As SqlException
            If ClassErrorMsg = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
        End Try


    End Function

    ''' <summary>
    ''' Records the new identity in LastID by default.
    ''' </summary>
    Function InsertINTO(ByVal tblName As String, ByVal myData As MyFields) As Integer
        Return InsertINTO(tblName, myData, True)
    End Function

    ''' <summary>
    ''' Updates rows through a parameterized SET list built by Explode in "FV" mode. Args goes into
    ''' WHERE(...) as written, and an empty Args updates every row. Returns the rows affected, or 0
    ''' on a closed connection, unknown table or SqlException.
    ''' </summary>
    Function Update(ByVal tblName As String, ByVal myData As MyFields, ByVal Args As String) As Integer
        Dim UpdateCon As New SqlCommand
        Dim myUpdate As String
        Dim item As New MyFields.Mystruct
        Dim FC As Integer

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database not connected .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        If Not (TableExist(tblName)) Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong table name .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        Try
            myUpdate = "UPDATE " & tblName & " SET "
            myUpdate = myUpdate & Explode(myData.Getlist, "FV")
            myUpdate = myUpdate & IIf(Args = "", ";", " WHERE(" & Args & ");")

            UpdateCon.Connection = myConnection
            UpdateCon.CommandText = myUpdate

            FC = 1
            For Each item In myData.Getlist
                UpdateCon.Parameters.AddWithValue("@Var" & FC, item.MyValue)
                FC = FC + 1
            Next
            Return UpdateCon.ExecuteNonQuery

        Catch ex As SqlException
            If ClassErrorMsg = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' With no condition this updates every row of the table.
    ''' </summary>
    Function Update(ByVal tblName As String, ByVal myData As MyFields) As Integer
        Return Update(tblName, myData, "")
    End Function

    ''' <summary>
    ''' Deletes rows matching Args, or every row when Args is empty, and returns the count deleted.
    ''' A 0 also signals a closed connection, unknown table or SqlException.
    ''' </summary>
    Function DeleteFrom(ByVal tblName As String, ByVal Args As String) As Integer
        Dim DelCon As New SqlCommand
        Dim delStr As String

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        If Not (TableExist(tblName)) Then
            If ClassErrorMsg = True Then
                MsgBox("Wrong table name .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        Try
            delStr = "DELETE FROM " & tblName & IIf(Args = "", ";", " WHERE(" & Args & ");")
            DelCon.Connection = myConnection
            DelCon.CommandText = delStr
            Return DelCon.ExecuteNonQuery

        Catch ex As SqlException
            If ClassErrorMsg = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return 0

        End Try

    End Function

    ''' <summary>
    ''' Deletes every row of the table.
    ''' </summary>
    Function DeleteFrom(ByVal tblName As String) As Integer
        Return DeleteFrom(tblName, "")
    End Function

    ''' <summary>
    ''' Runs any statement on myConnection and returns ExecuteNonQuery's count, which is -1 for
    ''' statements other than INSERT, UPDATE or DELETE. A 0 also stands for a closed connection or
    ''' SqlException.
    ''' </summary>
    Public Function Query(ByVal strSQL As String) As Integer
        Dim myCommand As New SqlCommand

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database not connected .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        Try
            myCommand.CommandText = strSQL
            myCommand.Connection = myConnection

            Return myCommand.ExecuteNonQuery

        Catch MyError As SqlException
            If ClassErrorMsg Then
                MsgBox(MyError.Message, MsgBoxStyle.Information, "Error " & MyError.Number)
            End If
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Runs a query, hands back the result through Table and returns its row count. Table is
    ''' replaced only on success; on a closed connection or SqlException it keeps what the caller
    ''' passed and 0 is returned, the same value as an empty result.
    ''' </summary>
    Public Function Query(ByVal strSQL As String, ByRef Table As DataTable) As Integer
        Dim myDataAdapter As New SqlClient.SqlDataAdapter
        Dim QueryResultTable As New DataTable
        myDataAdapter.SelectCommand = New SqlClient.SqlCommand
        myDataAdapter.SelectCommand.Connection = myConnection

        If myConnection.State <> ConnectionState.Open Then
            If ClassErrorMsg = True Then
                MsgBox("Database is not connected .", MsgBoxStyle.Information)
            End If
            Return 0
        End If

        Try
            myDataAdapter.SelectCommand.CommandText = strSQL
            myDataAdapter.Fill(QueryResultTable)
            ' The result always gets the name "er Join", whatever the query.
            QueryResultTable.TableName = "er Join"
            Table = QueryResultTable
            Return QueryResultTable.Rows.Count

        Catch ex As SqlException
            If ClassErrorMsg = True Then
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error " & ex.Number)
            End If
            Return 0
        End Try

    End Function

#End Region

#End Region

End Class
