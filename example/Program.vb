' Makes a database in a folder (the argument, else a new temp folder), a table in it, adds two rows and prints them.
Module Program
    ''' <summary>
    ''' Only name is set for each row; id is left for the table to fill.
    ''' </summary>
    Sub Main(args As String())
        ' Without an argument, a new folder with a random name under the temp path holds the
        ' database file.
        Dim folder = If(args.Length > 0, args(0), IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName)
        Dim db As New Mydb
        db.SetConnectionInfo("localhost", "sa", "example")
        ' OrElse skips Connect when creation fails, and either failure ends the program with exit
        ' code 1.
        If Not db.CreateDatabase("phonebook", folder, Mydb.Collation.English) OrElse Not db.Connect("phonebook") Then
            Console.WriteLine("No database phonebook in " & folder)
            Environment.Exit(1)
        End If

        Dim table As New MyTable
        table.AddColumn("id", SqlDbType.Int, True)
        table.AddColumn("name", SqlDbType.NVarChar, False, "50", False)
        table.SetPrimaryKey("id")
        db.CreateTable("phonebook", "person", table.Getlist)

        For Each name In {"Ann", "Bob"}
            Dim fields As New MyFields
            fields.Add("name", name)
            db.InsertINTO("person", fields)
        Next

        For Each row As DataRow In db.SelectFrom("person").Rows
            Console.WriteLine(row("id") & " " & row("name"))
        Next
        Console.WriteLine("Last id: " & db.GetLastID())
        db.Disconnect()
    End Sub
End Module
