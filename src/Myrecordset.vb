Imports System.Data.SqlClient
Imports System.Windows.Forms
''' <summary>
''' Keeps field name/value lists and table column definitions, and wraps a BindingSource over a
''' DataTable as a recordset you can move through, which copies edits to a database through a Mydb
''' object. MyFields collects name/value pairs in the order they are added. Myrecordset.Update and
''' AddNew pass those pairs to Mdb and then copy them into the bound row view. MyTable gathers
''' column descriptions and a primary-key clause in one list that Getlist returns. Myrecordset needs
''' a DataSource before any move, read or edit. Each edit calls Mdb first and changes the local
''' binding only when that call returns True.
''' </summary>
Public Class MyFields
    ''' <summary>
    ''' Holds Mystruct entries in insertion order; duplicate names are kept as separate entries.
    ''' </summary>
    Private Allfields As New Collections.ArrayList 'name, value)
    Structure Mystruct
        Dim MyField As String
        Dim MyValue As Object
    End Structure
    Public Sub Add(ByVal myFname As String, ByVal myVal As Object)
        Dim mystr As Mystruct
        mystr = New Mystruct
        mystr.MyField = myFname
        mystr.MyValue = myVal
        Allfields.Add(mystr)
        mystr = Nothing
    End Sub
    ''' <summary>
    ''' Returns the same ArrayList object the class holds, so changes a caller makes to it show up
    ''' here.
    ''' </summary>
    Public Function Getlist() As Collections.ArrayList
        Return Allfields
    End Function
End Class
Public Class MyTable
    ''' <summary>
    ''' Holds Mytblstruct entries plus, after SetPrimaryKey, one plain String, so readers of Getlist
    ''' must expect both types.
    ''' </summary>
    Private AllColumns As New Collections.ArrayList
    Structure Mytblstruct
        Dim MyColumn As String
        Dim MyDataType As String
        Dim MyIdentity As Boolean
        Dim MyLength As String
        Dim MyCanNull As Boolean
        Dim MyDefault As String
    End Structure
    ''' <summary>
    ''' DataType is stored as its enum name, so SqlDbType.NVarChar is kept as "NVarChar".
    ''' </summary>
    Public Sub AddColumn(ByVal Column As String, ByVal DataType As SqlDbType, ByVal Identity As Boolean, ByVal Length As String, ByVal CanNull As Boolean, ByVal DefaultValue As String)
        Dim mystr As Mytblstruct
        mystr = New Mytblstruct
        mystr.MyColumn = Column
        mystr.MyIdentity = Identity
        mystr.MyDataType = DataType.ToString
        mystr.MyLength = Length
        mystr.MyCanNull = CanNull
        mystr.MyDefault = DefaultValue
        AllColumns.Add(mystr)
        mystr = Nothing
    End Sub
    ''' <summary>
    ''' The shorter overloads fill in defaults: identity False, length "", nullable True, default
    ''' value "".
    ''' </summary>
    Public Sub AddColumn(ByVal Column As String, ByVal DataType As SqlDbType, ByVal Identity As Boolean, ByVal Length As String, ByVal CanNull As Boolean)
        AddColumn(Column, DataType, Identity, Length, CanNull, "")
    End Sub
    Public Sub AddColumn(ByVal Column As String, ByVal DataType As SqlDbType, ByVal Identity As Boolean, ByVal Length As String)
        AddColumn(Column, DataType, Identity, Length, True, "")
    End Sub
    Public Sub AddColumn(ByVal Column As String, ByVal DataType As SqlDbType, ByVal Identity As Boolean)
        AddColumn(Column, DataType, Identity, "", True, "")
    End Sub
    Public Sub AddColumn(ByVal Column As String, ByVal DataType As SqlDbType)
        AddColumn(Column, DataType, False, "", True, "")
    End Sub
    Private strPK As String
    ''' <summary>
    ''' Builds a clustered primary-key clause and appends it to the column list. Columns "Id,Code"
    ''' gives " PRIMARY KEY CLUSTERED ([Id] ASC ,[Code] ASC )WITH (PAD_INDEX  = OFF, ...) ON
    ''' [PRIMARY]".
    ''' </summary>
    Public Sub SetPrimaryKey(ByVal Columns As String, ByVal PAD_INDEX As Boolean, ByVal STATISTICS_NORECOMPUTE As Boolean, ByVal IGNORE_DUP_KEY As Boolean, ByVal ALLOW_ROW_LOCKS As Boolean, ByVal ALLOW_PAGE_LOCKS As Boolean)
        Dim pkValue() As String = {"OFF", "ON"}
        Dim PK As String = ""
        Dim pkfields() As String = Split(Columns, ",")
        Dim First As String = " PRIMARY KEY CLUSTERED ("

        ' PK is empty for the first column and "," afterwards, so commas appear only between
        ' columns.
        For Each pkVal As String In pkfields
            First = First & PK & "[" & pkVal & "] ASC "
            PK = ","
        Next
        ' CInt(True) is -1 in VB, so -CInt maps True to index 1 ("ON") and False to index 0
        ' ("OFF").
        First = First & ")WITH (PAD_INDEX  = " & pkValue(-CInt(PAD_INDEX))
        First = First & ", STATISTICS_NORECOMPUTE  = " & pkValue(-CInt(STATISTICS_NORECOMPUTE))
        First = First & ", IGNORE_DUP_KEY = " & pkValue(-CInt(IGNORE_DUP_KEY))
        First = First & ", ALLOW_ROW_LOCKS  = " & pkValue(-CInt(ALLOW_ROW_LOCKS))
        First = First & ", ALLOW_PAGE_LOCKS  = " & pkValue(-CInt(ALLOW_PAGE_LOCKS)) & ") ON [PRIMARY]"
        ' Keeps the last clause built; each call also adds another entry to AllColumns.
        strPK = First
        AllColumns.Add(First)


    End Sub
    ''' <summary>
    ''' The shorter overloads default the options they omit to ALLOW_PAGE_LOCKS and ALLOW_ROW_LOCKS
    ''' ON, and IGNORE_DUP_KEY, STATISTICS_NORECOMPUTE and PAD_INDEX OFF.
    ''' </summary>
    Public Sub SetPrimaryKey(ByVal Column As String, ByVal PAD_INDEX As Boolean, ByVal STATISTICS_NORECOMPUTE As Boolean, ByVal IGNORE_DUP_KEY As Boolean, ByVal ALLOW_ROW_LOCKS As Boolean)
        SetPrimaryKey(Column, PAD_INDEX, STATISTICS_NORECOMPUTE, IGNORE_DUP_KEY, ALLOW_ROW_LOCKS, True)
    End Sub
    Public Sub SetPrimaryKey(ByVal Column As String, ByVal PAD_INDEX As Boolean, ByVal STATISTICS_NORECOMPUTE As Boolean, ByVal IGNORE_DUP_KEY As Boolean)
        SetPrimaryKey(Column, PAD_INDEX, STATISTICS_NORECOMPUTE, IGNORE_DUP_KEY, True, True)
    End Sub
    Public Sub SetPrimaryKey(ByVal Column As String, ByVal PAD_INDEX As Boolean, ByVal STATISTICS_NORECOMPUTE As Boolean)
        SetPrimaryKey(Column, PAD_INDEX, STATISTICS_NORECOMPUTE, False, True, True)
    End Sub
    Public Sub SetPrimaryKey(ByVal Column As String, ByVal PAD_INDEX As Boolean)
        SetPrimaryKey(Column, PAD_INDEX, False, False, True, True)
    End Sub
    Public Sub SetPrimaryKey(ByVal Column As String)
        SetPrimaryKey(Column, False, False, False, True, True)
    End Sub
    Public Function Getlist() As Collections.ArrayList
        Return AllColumns
    End Function
    Private PK As String
End Class
Public Class Myrecordset
    Private IsUpdateable As Boolean = True
    Dim Bind As New BindingSource
    Dim tblName As String
    ''' <summary>
    ''' Set by AddNew from Mdb.GetLastID after a successful insert.
    ''' </summary>
    Dim RecID As Integer
    Private Mdb As Mydb
    Sub New(ByVal MydbCLS As Mydb)
        Mdb = MydbCLS
    End Sub
    Public Function Count() As Integer
        Return Bind.Count

    End Function
    Public Property Position() As Integer
        Get
            Return Bind.Position
        End Get
        Set(ByVal value As Integer)
            ' Values above Count are ignored and keep the current position.
            If value <= Bind.Count Then Bind.Position = value
        End Set
    End Property
    Public Property [DataSource]() As Data.DataTable
        Get

            Return CType(Bind.DataSource, DataTable)
        End Get
        Set(ByVal value As Data.DataTable)
            ' A table name that contains "er Join" (as in "Inner Join" or "Outer Join") turns off
            ' Delete, Update and AddNew for this source.
            IsUpdateable = (InStr(value.TableName, "er Join") = 0)
            tblName = value.TableName
            Bind.DataSource = value

        End Set
    End Property
    Public ReadOnly Property [DataBind]() As BindingSource
        Get
            Return Bind
        End Get
    End Property
    ''' <summary>
    ''' Reads from the current row; an empty source gives "" rather than an error.
    ''' </summary>
    Public Function Field(ByVal colName As String) As String

        If Bind.Count > 0 Then
            Dim dr As DataRowView
            dr = CType(Bind.Current, DataRowView)
            Return dr.Item(colName).ToString
        Else
            Return ""
        End If
    End Function
    Public Function Field(ByVal ColIndex As Integer) As String
        If Bind.Count > 0 Then
            Dim dr As DataRowView
            dr = CType(Bind.Current, DataRowView)
            Return dr.Item(ColIndex).ToString
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Reads row pos directly and leaves the current position unchanged.
    ''' </summary>
    Public Function Field(ByVal colname As String, ByVal pos As Integer) As String
        If Bind.Count > 0 Then
            Dim dr As DataRowView
            dr = CType(Bind.Item(pos), DataRowView)
            Return dr.Item(colname).ToString
        Else
            Return ""
        End If
    End Function

    Public Function MoveFirst() As Boolean
        Bind.MoveFirst()
        Return Bind.Count > 0

    End Function
    Public Function MovePrevious() As Boolean
        ' Returns False when already on the first row or when the source is empty (Position -1).
        If Bind.Position <= 0 Then
            Return False
        Else
            Bind.MovePrevious()
            Return True

        End If
    End Function
    Public Function MoveNext() As Boolean
        ' Returns False on the last row; on an empty source Count-1 and Position are both -1, so
        ' it returns False there too.
        If Bind.Position = Bind.Count - 1 Then
            Return False
        Else
            Bind.MoveNext()
            Return True
        End If
    End Function
    Public Function MoveLast() As Boolean
        Bind.MoveLast()
        Return Bind.Count > 0

    End Function

    Public Function Delete() As Boolean
        ' The position is converted to text and passed to the group overload. With no rows the
        ' function ends with its default False.
        If Bind.Count > 0 Then Return Delete(Bind.Position)

    End Function
    ''' <summary>
    ''' Group is a comma-separated list of row indexes such as "3,0,7". Returns False when there are
    ''' more indexes than rows, when the source is read-only, or when an exception is thrown.
    ''' </summary>
    Public Function Delete(ByVal Group As String) As Boolean
        Dim dt As DataTable = CType(Bind.DataSource, DataTable)
        Dim MyFid, currVal As String
        Dim found As Boolean
        found = False
        currVal = ""
        Dim groups() As String = Split(Group, ",")
        Dim MyNum As Integer = groups.Length
        If Bind.Count < MyNum Then Exit Function
        If IsUpdateable = False Then Exit Function
        ' Sorts the indexes numerically ("3,0,7" becomes 0,3,7) so the loop below can remove the
        ' highest index first. Removing a row then never shifts the indexes still waiting.
        Array.Sort(groups, Function(a, b) CInt(a).CompareTo(CInt(b)))
        Try

            For i As Integer = MyNum - 1 To 0 Step -1
                MyFid = ""
                currVal = ""

                ' Builds a match condition from every non-empty column, e.g. Id=5, Name=O'Neil,
                ' Note empty gives "Id=N'5' AND Name=N'O''Neil'". Quotes are doubled and empty or
                ' DBNull values are left out.
                For j As Integer = 0 To dt.Columns.Count - 1
                    If Bind(Int(groups(i)))(j).ToString <> "" Then
                        currVal = currVal & MyFid & dt.Columns(j).ColumnName & "=N'" & Replace(Bind(Int(groups(i)))(j).ToString, "'", "''") & "'"
                        MyFid = " AND "
                    End If
                Next
                ' The row is removed from the binding only when Mdb reports success; the returned
                ' value reflects the last row tried.
                found = Mdb.DeleteFrom(tblName, currVal)
                If found = True Then
                    Bind.RemoveAt(Int(groups(i)))
                End If

            Next i
        Catch ex As Exception
            found = False
        End Try
        Return found
    End Function
    Public Function Delete(ByVal Rows As DataGridViewSelectedRowCollection) As Boolean
        Dim dt As DataTable = CType(Bind.DataSource, DataTable)
        Dim MyFid, currVal As String
        Dim found As Boolean
        found = False
        currVal = ""
        ' Exit Function here returns False.
        If IsUpdateable = False Then Exit Function

        For i As Integer = 0 To Rows.Count - 1
            MyFid = ""
            currVal = ""

            For j As Integer = 0 To dt.Columns.Count - 1
                ' Cells are read by position, so the grid's column order must match the
                ' DataTable's.
                If Rows(i).Cells(j).Value.ToString <> "" Then
                    currVal = currVal & MyFid & dt.Columns(j).ColumnName & "=N'" & Replace(Rows(i).Cells(j).Value.ToString, "'", "''") & "'"
                    MyFid = " AND "

                End If
            Next
            Debug.Print(currVal)
            Debug.Print(Rows(i).Index)
            found = Mdb.DeleteFrom(tblName, currVal)
            If found = True Then
                ' Removes by each selected row's grid index, in the order the selection collection
                ' gives them.
                Bind.RemoveAt(Rows(i).Index)
            End If

        Next i
        Return found
    End Function
    Public Function Update(ByVal myData As MyFields) As Boolean
        Dim dt As DataTable = CType(Bind.DataSource, DataTable)
        Dim MyFid, currVal As String
        currVal = ""
        Dim found As Boolean = False
        Dim rv As DataRowView
        rv = Bind.Current
        MyFid = ""
        currVal = ""
        If IsUpdateable = False Then Exit Function
        ' With no current row (empty source) nothing is sent and False is returned.
        If rv Is Nothing Then Exit Function

        For i As Integer = 0 To dt.Columns.Count - 1

            ' Same condition building as Delete, taken from the current row's values before any
            ' change.
            If rv(i).ToString <> "" Then
                currVal = currVal & MyFid & dt.Columns(i).ColumnName.ToString & "=N'" & Replace(rv(i).ToString, "'", "''") & "'"
                MyFid = " AND "
            End If
        Next
        Debug.Print(currVal)
        found = Mdb.Update(tblName, myData, currVal)
        If found = True Then
            ' Copies the new values into the row view only after Mdb accepts the update, so the
            ' grid shows what was written.
            For Each item As MyFields.Mystruct In myData.Getlist()

                rv(item.MyField) = item.MyValue


            Next
        End If
        Return found
    End Function
    ''' <summary>
    ''' Wraps a single field/value pair in a MyFields and follows the same path as the MyFields
    ''' overload.
    ''' </summary>
    Public Function Update(ByVal Field As String, ByVal Value As String) As Boolean
        Dim Mf As New MyFields
        Dim dt As DataTable = CType(Bind.DataSource, DataTable)
        Dim MyFid, currVal As String
        currVal = ""
        Dim found As Boolean = False
        Mf.Add(Field, Value)
        Dim rv As DataRowView
        rv = Bind.Current
        MyFid = ""
        currVal = ""
        If IsUpdateable = False Then Exit Function
        If rv Is Nothing Then Exit Function

        For i As Integer = 0 To dt.Columns.Count - 1
            If rv(i).ToString <> "" Then
                currVal = currVal & MyFid & dt.Columns(i).ColumnName.ToString & "=N'" & Replace(rv(i).ToString, "'", "''") & "'"
                MyFid = " AND "
            End If
        Next
        found = Mdb.Update(tblName, Mf, currVal)
        If found = True Then
            For Each item As MyFields.Mystruct In Mf.Getlist()

                rv(item.MyField) = item.MyValue


            Next
        End If
        Return found

    End Function
    Public Function AddNew(ByVal myData As MyFields, ByVal GetID As Boolean) As Boolean
        Dim found As Boolean = False
        If IsUpdateable = False Then Exit Function
        Dim dt As DataTable = CType(Bind.DataSource, DataTable)
        ' Always asks Mdb to insert with True as the third argument; the local row is added only
        ' when that call succeeds.
        found = Mdb.InsertINTO(tblName, myData, True)
        If found = True Then
            Bind.AddNew()
            Dim rw As DataRowView
            ' The new row is taken as the last item, where Bind.AddNew placed it.
            rw = CType(Bind.Item(Bind.Count - 1), DataRowView)
            For Each mycol As DataColumn In dt.Columns
                ' Placeholder values come first: "[Refresh]" for String columns, DBNull for
                ' DateTime, 0 for everything else. Matching fields then overwrite them.
                rw(mycol.ColumnName) = (IIf(mycol.DataType.Name = "String", "[Refresh]", IIf(mycol.DataType.Name = "DateTime", DBNull.Value, 0)))
                For Each getField As MyFields.Mystruct In myData.Getlist
                    ' Names are compared case-insensitively, and the first matching field wins.
                    If getField.MyField.ToUpper = mycol.ColumnName.ToUpper Then
                        rw(getField.MyField) = getField.MyValue
                        Exit For
                    End If
                Next
            Next
            ' Kept for the GetLastID property.
            RecID = Mdb.GetLastID
        End If
        Return found
    End Function
    Public Function AddNew(ByVal myData As MyFields) As Boolean
        Return AddNew(myData, False)
    End Function
    Public ReadOnly Property GetLastID() As Object
        Get
            Return RecID
        End Get
    End Property
    ''' <summary>
    ''' Swapping the Mydb here redirects every later Delete, Update and AddNew call to the new
    ''' object.
    ''' </summary>
    Public Property MydbCLS() As Mydb
        Get
            Return Mdb
        End Get
        Set(ByVal value As Mydb)
            Mdb = value
        End Set
    End Property
End Class
