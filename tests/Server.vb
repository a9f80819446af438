' Each test makes its own database on the SQL Server stand-in (stubs/SqlServer), reached as localhost.
Module Server
    Public ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "mydb" & Guid.NewGuid().ToString("N"))).FullName
    Private Count As Integer

    Function NewDb(ByRef name As String) As Mydb
        Dim db As New Mydb
        db.SetConnectionInfo("localhost", "sa", "any")
        name = "db" & Threading.Interlocked.Increment(Count) & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(db.CreateDatabase(name, Folder, Mydb.Collation.English))
        Assert.True(db.Connect(name))
        Return db
    End Function

    ' person(id identity key, name NOT NULL default 'x', city) with the rows given as name, city pairs.
    Sub People(db As Mydb, dbName As String, ParamArray rows As String())
        Dim t As New MyTable
        t.AddColumn("id", SqlDbType.Int, True)
        t.AddColumn("name", SqlDbType.NVarChar, False, "50", False, "x")
        t.AddColumn("city", SqlDbType.NVarChar, False, "50")
        t.SetPrimaryKey("id")
        Assert.True(db.CreateTable(dbName, "person", t.Getlist))
        For i = 0 To rows.Length - 1 Step 2
            Assert.Equal(1, db.InsertINTO("person", Fields("name", rows(i), "city", rows(i + 1))))
        Next
    End Sub

    Function Fields(ParamArray pairs As Object()) As MyFields
        Dim f As New MyFields
        For i = 0 To pairs.Length - 1 Step 2
            f.Add(pairs(i), pairs(i + 1))
        Next
        Return f
    End Function

    Function Column(t As DataTable, name As String) As String
        Return String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString()))
    End Function
End Module
