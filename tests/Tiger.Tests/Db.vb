''' <summary>
''' A fresh SQLite file behind each kind of database (for SQL Server, the stand-in listening on a free port), and a Mydata pointed at it as a caller does.
''' </summary>
Friend Module Db
    Friend Function ConnectionString(ByVal kind As Enm_Db) As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "tiger" & Guid.NewGuid().ToString("N") & ".db")
        If kind = Enm_Db.Sybase Then Return "Data Source=" & file
        Dim port As Integer = New TdsServer.Server(file).Start(0)
        Return "Data Source=127.0.0.1," & port & ";User ID=sa;Password=sa"
    End Function

    ''' <summary>
    ''' Table emp with an identity, a name and a picture, holding ann, bob and cid (ids 1 to 3).
    ''' </summary>
    Friend Function WithEmp(ByVal kind As Enm_Db) As Mydata
        Mydata.M_DefaultAdocon = kind
        Mydata.M_DefaultConnectionString = ConnectionString(kind)
        Dim m As New Mydata()
        m.ExecuteNonQuery("create table emp (id integer primary key autoincrement, name varchar(50), photo image)")
        m.ExecuteNonQuery("insert into emp (name) values ('ann'), ('bob'), ('cid')")
        m.IConnection.Close()
        Return m
    End Function

    Friend Function Names(ByVal m As Mydata) As String
        Dim ds As New DataSet
        m.GetDataset(ds, "check", "select name from emp order by id")
        Return String.Join(",", ds.Tables("check").Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString()))
    End Function

    ''' <summary>
    ''' Opens the connection of m and begins a transaction on it, as a caller of OrmData does.
    ''' </summary>
    Friend Function Begin(ByVal m As Mydata) As OrmTransection
        Dim cn As IDbConnection = m.IConnection
        cn.Open()
        Return New OrmTransection(cn, cn.BeginTransaction())
    End Function
End Module
