' Jobs 17 to 20: a Myrecordset over a result of the stand-in, and the rows it moves over, adds, changes and deletes.
Public Class RecordsetTests
    ''' <summary>
    ''' Filled by NewDb through its ByRef parameter on the next line, so it must be declared before
    ''' db for the initializers to run in that order.
    ''' </summary>
    Private dbName As String
    Private ReadOnly db As Mydb = NewDb(dbName)
    ''' <summary>
    ''' Declared after db so the recordset is built on the database this instance already created.
    ''' </summary>
    Private ReadOnly rs As New Myrecordset(db)

    Private Sub Open(ParamArray names As String())
        ' Pairs each name with the city Oslo, so {"Ann","Bob"} becomes {"Ann","Oslo","Bob","Oslo"}
        ' for People.
        People(db, dbName, names.SelectMany(Function(n) {n, "Oslo"}).ToArray())
        rs.DataSource = db.SelectFrom("person")
    End Sub

    <Fact>
    Public Sub Browse_MovesSayWhetherTheyMoved()
        Open("Ann", "Bob", "Cy")
        ' Reads the first row before the loop because MoveNext advances before each later read.
        Dim seen = rs.Field("name")
        Do While rs.MoveNext()
            ' Column 1 is name, since id is column 0.
            seen &= rs.Field(1)
        Loop
        Assert.Equal("AnnBobCy", seen)
        Assert.Equal(3, rs.Count)
        ' The MoveNext that returned False left the recordset on Cy, so stepping back lands on
        ' Bob.
        Assert.True(rs.MovePrevious())
        Assert.Equal("Bob", rs.Field("name"))
        Assert.True(rs.MoveFirst())
        Assert.False(rs.MovePrevious())
        Assert.True(rs.MoveLast())
        ' Positions count from 0, so the third row is 2.
        Assert.Equal(2, rs.Position)
        Assert.Equal("Ann", rs.Field("name", 0))
    End Sub

    <Fact>
    Public Sub AddNew_InDatabaseAndRecordset()
        Open("Ann")
        Assert.True(rs.AddNew(Fields("name", "Bob", "city", "Rome")))
        ' Ann took identity 1, so Bob's new id is 2.
        Assert.Equal(2, rs.GetLastID)
        Assert.Equal(2, rs.Count)
        Assert.Equal("Bob", rs.Field("name", 1))
        Assert.Equal("Ann,Bob", Column(db.SelectFrom("person"), "name"))
        Dim t As New MyTable
        t.AddColumn("id", SqlDbType.Int, True)
        t.AddColumn("at", SqlDbType.DateTime)
        Assert.True(db.CreateTable(dbName, "visit", t.Getlist))
        rs.DataSource = db.SelectFrom("visit")
        ' Visit has no primary key set, and AddNew must still insert into it.
        Assert.True(rs.AddNew(Fields("at", #1/2/2026#)))
        Assert.Equal(1, db.SelectFrom("visit").Rows.Count)
    End Sub

    <Fact>
    Public Sub Update_CurrentRowInBoth()
        Open("Ann", "Bob")
        rs.MoveNext()
        Assert.True(rs.Update("city", "Rome"))
        ' Overwrites the Rome just written; only the current second row changes, so Ann keeps
        ' Oslo.
        Assert.True(rs.Update(Fields("name", "Bo", "city", "Bonn")))
        Assert.Equal("Bo Bonn", rs.Field("name") & " " & rs.Field("city"))
        Assert.Equal("Oslo,Bonn", Column(db.SelectFrom("person"), "city"))
    End Sub

    <Fact>
    Public Sub Delete_CurrentRowsAndGroups()
        Open("Ann", "Bob", "Cy", "Di", "Ed", "Flo")
        ' Two deletes at row 0 remove Ann, then Bob. "0,2" then removes Cy and Ed from Cy, Di, Ed,
        ' Flo.
        Assert.True(rs.Delete())
        Assert.True(rs.Delete())
        Assert.True(rs.Delete("0,2"))
        Assert.Equal("Di,Flo", Column(db.SelectFrom("person"), "name"))
        Assert.Equal("Di Flo", rs.Field("name", 0) & " " & rs.Field("name", 1))
    End Sub

    <Fact>
    Public Sub Delete_GroupSortedAsNumbers()
        Open("a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l")
        ' Removes c and k. The indexes must be ordered as numbers, since as text "10" sorts before
        ' "2".
        Assert.True(rs.Delete("2,10"))
        Assert.Equal("a,b,d,e,f,g,h,i,j,l", Column(db.SelectFrom("person"), "name"))
        Assert.Equal(10, rs.Count)
        Assert.Equal("l", rs.Field("name", 9))
    End Sub

    <Fact>
    Public Sub Delete_SelectedGridRows()
        Open("Ann", "Bob", "Cy")
        ' Showing the form lets the grid build its rows from the binding before any are selected.
        Using f As New Form, grid As New DataGridView With {.DataSource = rs.DataBind}
            f.Controls.Add(grid)
            f.Show()
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            grid.Rows(2).Selected = True
            Assert.True(rs.Delete(grid.SelectedRows))
        End Using
        Assert.Equal("Bob", Column(db.SelectFrom("person"), "name"))
        Assert.Equal(1, rs.Count)
    End Sub

    <Fact>
    Public Sub JoinAndQueryResults_RefuseEdits()
        Open("Ann")
        Dim t As DataTable = Nothing
        db.Query("SELECT * FROM person", t)
        ' Edits are refused both for a plain query result and for a self-join, and person stays
        ' unchanged.
        For Each source In {t, db.SelectByJoin("person", Mydb.JoinType.Inner_Join, "person AS p", "person.id = p.id")}
            Dim r As New Myrecordset(db) With {.DataSource = source}
            Assert.False(r.AddNew(Fields("name", "Bob")))
            Assert.False(r.Update("name", "Bob"))
            Assert.False(r.Delete())
        Next
        Assert.Equal("Ann", Column(db.SelectFrom("person"), "name"))
    End Sub
End Class
