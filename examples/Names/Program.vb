''' <summary>
''' Tiger's example: adds the names given on the command line to table names through Mydata, with
''' their new identities written back, and prints the table.
''' Usage: Names.exe CONNECTION-STRING NAME [NAME ...]
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Mydata.M_DefaultAdocon = Enm_Db.SqlServer
        Mydata.M_DefaultConnectionString = args(0)
        Dim db As New Mydata()
        db.ExecuteNonQuery("create table if not exists names (id integer primary key autoincrement, name varchar(50))")

        Dim ds As New DataSet
        db.CreateAdapter("select id, name from names order by id", "names")
        db.GetDataset(ds, "names", True)
        Dim table As DataTable = ds.Tables("names")
        For Each name As String In args.Skip(1)
            Dim row As DataRow = table.NewRow()
            row("name") = name
            table.Rows.Add(row)
        Next
        db.Update(ds, "names", False, table.Columns("id"))

        For Each row As DataRow In table.Rows
            Console.WriteLine(row("id") & vbTab & row("name"))
        Next
    End Sub
End Module
