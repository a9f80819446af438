' Jobs 1 to 16 of Mydb, each through its public calls, against the SQL Server stand-in.
Public Class MydbTests
    Private dbName As String
    ''' <summary>
    ''' xUnit creates a new instance for every test, so each test runs with its own Mydb made by
    ''' this initializer.
    ''' </summary>
    Private ReadOnly db As Mydb = NewDb(dbName)

    <Fact>
    Public Sub Connect_KnownDatabaseOnly()
        db.Disconnect()
        Assert.True(db.Connect(dbName, "localhost", "sa", "any"))
        db.Disconnect()
        Assert.False(db.Connect("nosuchdb"))
    End Sub

    <Fact>
    Public Sub CreateDatabase_InFolderOnce()
        Assert.True(IO.File.Exists(IO.Path.Combine(Folder, dbName & ".mdf")))
        ' A second create with the same name fails on the server; the next two fail on a missing
        ' folder and on a port where nothing listens.
        Assert.False(db.CreateDatabase(dbName, Folder, Mydb.Collation.English))
        Assert.False(db.CreateDatabase("other" & dbName, IO.Path.Combine(Folder, "missing"), Mydb.Collation.English))
        Assert.False(db.CreateDatabase("other" & dbName, Folder, Mydb.Collation.English, "127.0.0.1,1", "sa", "any")) 'no server there
    End Sub

    <Fact>
    Public Sub CreateTable_IdentityDefaultNotNullAndKey()
        People(db, dbName, "Ann", "Oslo")
        ' city alone is enough, as the row then gets name x (checked below), while an explicit
        ' null name is refused and inserts nothing.
        Assert.Equal(1, db.InsertINTO("person", Fields("city", "Rome")))
        Assert.Equal(0, db.InsertINTO("person", Fields("name", DBNull.Value)))
        Dim t = db.SelectFrom("person")
        Assert.Equal("1,2", Column(t, "id"))
        Assert.Equal("Ann,x", Column(t, "name"))
        Coded()
        ' The key column compares without case, so B collides with b and the second insert returns
        ' 0.
        Assert.Equal(1, db.InsertINTO("coded", Fields("code", "b", "n", 1)))
        Assert.Equal(0, db.InsertINTO("coded", Fields("code", "B", "n", 2)))
    End Sub

    <Fact>
    Public Sub TableInformation()
        People(db, dbName)
        Coded()
        ' Table lookup ignores case, so Person finds person.
        Assert.True(db.TableExist("Person"))
        Assert.False(db.TableExist("nosuch"))
        Assert.Equal({"id", "name", "city"}, db.GettableFields("person"))
        Assert.Equal({"id"}, db.GetPrimaryField("person"))
        Assert.Equal("id", db.GetIdentityField("person"))
        ' coded has no identity column, so an empty string comes back.
        Assert.Equal("", db.GetIdentityField("coded"))
    End Sub

    <Fact>
    Public Sub Insert_GivesLastId_AlsoWithoutIdentity()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome")
        Assert.Equal(2L, db.GetLastID())
        Coded()
        Assert.Equal(1, db.InsertINTO("coded", Fields("code", "b")))
        Assert.Equal(1, db.InsertINTO("coded", Fields("code", "a")))
        Assert.Equal("a,b", Column(db.SelectFrom("coded"), "code"))
    End Sub

    <Fact>
    Public Sub Select_WhereOrderPageAndSafety()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome", "Cy", "Oslo")
        ' The filter matches Oslo despite the lower case, and id DESC puts Cy (id 3) before Ann
        ' (id 1).
        Assert.Equal("Cy,Ann", Column(db.SelectFrom("person", "name", "city = N'oslo'", "", "id DESC"), "name"))
        ' A page of 2 and 3 keeps rows 2 to 3 in row-number order, Bob and Cy, while GetAllCount
        ' still reports all 3 matching rows.
        Dim page = db.SelectFrom("person", "*", "", "2 and 3")
        Assert.Equal("Bob,Cy", Column(page, "name"))
        Assert.Equal(3L, db.GetAllCount())
        db.ShowRowNumber = True
        ' The row numbers come back in a column found both as Nom and as nom, since DataTable
        ' matches a column name ignoring case when no exact match exists.
        Assert.Equal("1,2,3", Column(db.SelectFrom("person", "name", ""), "Nom"))
        Assert.Equal("2,3", Column(db.SelectFrom("person", "name", "", "2 and 3"), "nom"))
        Assert.False(db.IS_SQLSafe("1=1; DROP TABLE person"))
        ' A where clause that IS_SQLSafe rejects gives an empty table.
        Assert.Equal(0, db.SelectFrom("person", "*", "1=1; DELETE FROM person").Rows.Count)
        Assert.False(db.IS_SQLSafe("1=1) update person set city = N'x' --"))
        Assert.False(db.IS_SQLSafe("1=1; SELECT 1"))
    End Sub

    <Fact>
    Public Sub SelectByGroup_HavingAndLimit()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome", "Cy", "Oslo", "Di", "Bonn")
        ' Oslo has 2 people and Bonn and Rome 1 each, so only Oslo passes COUNT(id) > 1.
        Dim t = db.SelectByGroup("person", "city, COUNT(id) AS n", "city", "", "COUNT(id) > 1")
        Assert.Equal("Oslo", Column(t, "city"))
        ' Sorted by city the groups are Bonn 1, Oslo 2, Rome 1, and rows 1 and 2 keep Bonn and
        ' Oslo.
        t = db.SelectByGroup("person", "city, COUNT(id) AS n", "city", "", "", "1 and 2", "city")
        Assert.Equal("Bonn,Oslo", Column(t, "city"))
        Assert.Equal("1,2", Column(t, "n"))
    End Sub

    <Fact>
    Public Sub SelectByJoin_EachType()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome", "Cy", "Bonn")
        Assert.True(db.CreateTable(dbName, "phone", PhoneTable.Getlist))
        ' Ann gets two phones, Bob one, Cy none.
        For Each p In {1, 1, 2}
            Assert.Equal(1, db.InsertINTO("phone", Fields("person_id", p, "number", "n" & p)))
        Next
        Dim t = db.SelectByJoin("person", Mydb.JoinType.Inner_Join, "phone", "person.id = phone.person_id")
        Assert.Equal(3, t.Rows.Count)
        ' Three columns from each table make 6.
        Assert.Equal(6, t.Columns.Count)
        t = db.SelectByJoin("person", Mydb.JoinType.Inner_Join, "phone", "person.id = phone.person_id", "name, number", "name = N'Bob'", "", "number")
        Assert.Equal("Bob n2", t.Rows(0)(0) & " " & t.Rows(0)(1))
        ' Phone ids 3, 2, 1 belong to Bob, Ann, Ann, so descending order and rows 1 and 2 give
        ' Bob, Ann, while GetAllCount counts all 3 joined rows.
        t = db.SelectByJoin("person", Mydb.JoinType.Inner_Join, "phone", "person.id = phone.person_id", "name, number", "", "1 and 2", "phone.id DESC")
        Assert.Equal("Bob,Ann", Column(t, "name"))
        Assert.Equal(3L, db.GetAllCount())
        ' Left and full joins add Cy, who has no phone, as a fourth row; the right join adds
        ' nothing, since every phone has a person.
        Assert.Equal(4, db.SelectByJoin("person", Mydb.JoinType.Left_Outer_Join, "phone", "person.id = phone.person_id").Rows.Count)
        Assert.Equal(3, db.SelectByJoin("person", Mydb.JoinType.Right_Outer_Join, "phone", "person.id = phone.person_id").Rows.Count)
        Assert.Equal(4, db.SelectByJoin("person", Mydb.JoinType.Outer_Join, "phone", "person.id = phone.person_id").Rows.Count)
    End Sub

    ' coded(code text key, n), with no identity column.
    Private Sub Coded()
        Dim k As New MyTable
        k.AddColumn("code", SqlDbType.NVarChar, False, "10", False)
        k.AddColumn("n", SqlDbType.Int)
        k.SetPrimaryKey("code")
        Assert.True(db.CreateTable(dbName, "coded", k.Getlist))
    End Sub

    Private Function PhoneTable() As MyTable
        Dim t As New MyTable
        t.AddColumn("id", SqlDbType.Int, True)
        t.AddColumn("person_id", SqlDbType.Int)
        t.AddColumn("number", SqlDbType.NVarChar, False, "20")
        t.SetPrimaryKey("id")
        Return t
    End Function

    <Fact>
    Public Sub Update_And_Delete_CountRows()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome", "Cy", "Oslo")
        ' Ann and Cy live in Oslo, so two rows change.
        Assert.Equal(2, db.Update("person", Fields("city", "Bergen"), "city = N'Oslo'"))
        Assert.Equal("Bergen,Rome,Bergen", Column(db.SelectFrom("person"), "city"))
        Assert.Equal(1, db.DeleteFrom("person", "name = N'Bob'"))
        ' Without a filter the two remaining rows are deleted.
        Assert.Equal(2, db.DeleteFrom("person"))
    End Sub

    <Fact>
    Public Sub Query_RowsAffectedAndTable()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome")
        Assert.Equal(2, db.Query("UPDATE person SET city = 'X'"))
        Dim t As DataTable = Nothing
        ' For a SELECT the count is the number of rows placed in t.
        Assert.Equal(2, db.Query("SELECT name, city FROM person", t))
        Assert.Equal("X,X", Column(t, "city"))
    End Sub

    <Fact>
    Public Sub Drop_TableAndDatabase()
        People(db, dbName)
        Assert.True(db.DropTable(dbName, "person"))
        Assert.False(db.TableExist("person"))
        db.Disconnect()
        Assert.True(db.DropDatabase(dbName))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, dbName & ".mdf")))
        ' A second drop fails because the name is no longer listed.
        Assert.False(db.DropDatabase(dbName))
    End Sub

    <Fact>
    Public Sub Backup_Restore()
        People(db, dbName, "Ann", "Oslo", "Bob", "Rome")
        Dim bak = IO.Path.Combine(Folder, dbName)
        ' Backupdb is given a path without extension, and the file appears with .bak added.
        Assert.True(db.Backupdb(dbName, bak))
        Assert.True(IO.File.Exists(bak & ".bak"))
        Assert.True(db.Connect(dbName))
        db.DeleteFrom("person")
        db.Disconnect()
        ' Restoring onto bak2 yields bak2.mdf and brings back the rows deleted above.
        Assert.True(db.Restoredb(dbName, bak & ".bak", bak & "2"))
        Assert.True(IO.File.Exists(bak & "2.mdf"))
        Assert.True(db.Connect(dbName))
        Assert.Equal("Ann,Bob", Column(db.SelectFrom("person"), "name"))
        db.Disconnect()
        ' A backup file that does not exist makes the restore fail.
        Assert.False(db.Restoredb(dbName, bak & "none.bak", bak & "3"))
    End Sub

    <Fact>
    Public Sub Detach_Attach()
        People(db, dbName, "Ann", "Oslo")
        ' Detaching leaves the data file in place.
        Assert.True(db.Detachdb(dbName))
        Dim mdf = IO.Path.Combine(Folder, dbName & ".mdf")
        Assert.True(IO.File.Exists(mdf))
        Assert.False(db.Connect(dbName, "localhost", "newlogin", "any")) 'a new login: no pooled connection
        Assert.True(db.Attachdb(dbName, mdf, IO.Path.Combine(Folder, dbName & "_log.ldf")))
        Assert.True(db.Connect(dbName))
        Assert.Equal("Ann", Column(db.SelectFrom("person"), "name"))
    End Sub

    <Fact>
    Public Sub Shrink_MakesFileSmaller()
        Dim t As New MyTable
        t.AddColumn("body", SqlDbType.NText)
        Assert.True(db.CreateTable(dbName, "doc", t.Getlist))
        For i = 1 To 100
            ' 100 rows of 5000 characters make the file large, and the delete below frees space
            ' inside it without cutting the file, so the shrink has something to give back.
            Assert.Equal(1, db.InsertINTO("doc", Fields("body", New String("x"c, 5000))))
        Next
        Assert.Equal(100, db.DeleteFrom("doc"))
        Dim mdf As New IO.FileInfo(IO.Path.Combine(Folder, dbName & ".mdf"))
        Dim before = mdf.Length
        db.Disconnect()
        Assert.True(db.Shrinkdb(dbName))
        mdf.Refresh()
        Assert.True(mdf.Length < before)
    End Sub

    <Fact>
    Public Sub ServerCommand_RunsWithoutDatabase()
        People(db, dbName, "Ann", "Oslo")
        ' The batch starts with USE and goes straight on to the UPDATE, with no separator between
        ' them.
        Assert.True(db.CustomDBMSCommqnd("USE [" & dbName & "] UPDATE person SET city = N'Rome'"))
        Assert.Equal("Rome", Column(db.SelectFrom("person"), "city"))
        ' A misspelt keyword is a syntax error, so the command reports false.
        Assert.False(db.CustomDBMSCommqnd("UPDATTE person SET city = N'x'"))
    End Sub
End Class
