<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Mydata as a caller uses it, on each kind of database.
''' </summary>
Public Class MydataTests
    ''' <summary>
    ''' Each theory runs once per database kind; tests set Mydata's shared defaults, and the
    ''' assembly attribute runs tests one at a time.
    ''' </summary>
    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Constructors_take_the_defaults_and_connect(ByVal kind As Enm_Db)
        Dim cs As String = Db.ConnectionString(kind)
        Mydata.M_DefaultAdocon = kind
        Mydata.M_DefaultConnectionString = cs
        Assert.Equal(kind, Mydata.M_DefaultAdocon)
        ' All four constructors take the shared kind and string when not given them, start closed,
        ' and can open.
        For Each m As Mydata In {New Mydata(), New Mydata(New DataSet), New Mydata(kind), New Mydata(kind, cs)}
            Assert.Equal(kind, m.AdoCon)
            Assert.Equal(ConnectionState.Closed, m.State)
            m.IConnection.Open()
            Assert.Equal(ConnectionState.Open, m.State)
            m.IConnection.Close()
        Next
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub GetDataset_numbers_rows_in_P_ID(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        ' Registered as "Emp", the adapter is later found by "emp" and "EMP", so adapter names
        ' ignore case.
        m.CreateAdapter("select id, name from emp order by id", "Emp")
        ' True adds a P_ID column numbering the rows; filling twice still leaves P_ID 1, 2, 3
        ' rather than six rows.
        m.GetDataset(ds, "emp", True)
        m.GetDataset(ds, "emp", True)
        Assert.Equal({1L, 2L, 3L}, ds.Tables("emp").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("P_ID"))).ToArray())
        Assert.Equal("bob", ds.Tables("emp").Rows(1)("name"))
        Assert.True(m.ContainsKey("EMP"))
        Assert.Equal("select id, name from emp order by id", m.SelectCommandText("emp"))
        Assert.NotNull(m.IAdapter("emp"))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub GetDataset_by_sql_keeps_no_adapter(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        ' Names fills table "check" from SQL text, and afterwards Mydata keeps no adapter under
        ' that name.
        Assert.Equal("ann,bob,cid", Db.Names(m))
        Assert.False(m.ContainsKey("check"))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub GetSchema_gives_key_and_types_without_rows(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        ' The result carries the primary key id and the column types, but no rows.
        Dim t As DataTable = m.GetSchema(ds, "emp", "select id, name from emp").Tables("emp")
        Assert.Equal(0, t.Rows.Count)
        Assert.Equal("id", t.PrimaryKey.Single().ColumnName)
        Assert.Equal(GetType(String), t.Columns("name").DataType)
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Parameters_select_then_change(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        ' Each ? becomes @pN, numbered left to right; in the second text @p2 and @p10 are already
        ' written, and the lone ? becomes @p11, one past the highest.
        Assert.Equal("select * from emp where id > @p1 and name <> @p2", m.sqlStrFormat("select * from emp where id > ? and name <> ?"))
        Assert.Equal("select * from emp where id = @p2 or id = @p10 or id = @p11", m.sqlStrFormat("select * from emp where id = @p2 or id = @p10 or id = ?"))
        Dim ds As New DataSet
        m.CreateAdapter("select name from emp where id >= ? order by id", "byid")
        ' Code "I" with value 2 selects bob and cid; EditParameter changes the same parameter to
        ' 3, leaving only cid, and m("BYID") reaches it whatever the case of the name.
        m.AddParameter("byid", "@p1", "I", 2)
        m.GetDataset(ds, "byid", False)
        Assert.Equal(2, ds.Tables("byid").Rows.Count)
        m.EditParameter("byid", "@p1", "I", 3)
        m.GetDataset(ds, "byid", False)
        Assert.Equal("cid", ds.Tables("byid").Rows.Cast(Of DataRow).Single()("name"))
        Assert.Equal(3, CType(m("BYID")("@p1"), IDataParameter).Value)
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Update_writes_identities_back_then_updates_and_deletes(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.GetDataset(ds, "emp", False, "select id, name from emp")
        Dim t As DataTable = ds.Tables("emp")
        ' The rows are added with id Nothing; Update, given the id column, writes the new
        ' identities 4 and 5 back as Long and leaves the connection closed.
        Dim dan As DataRow = t.Rows.Add(Nothing, "dan")
        Dim eve As DataRow = t.Rows.Add(Nothing, "eve")
        m.Update(ds, "emp", False, t.Columns("id"))
        Assert.Equal(4L, dan("id"))
        Assert.Equal(5L, eve("id"))
        Assert.Equal(ConnectionState.Closed, m.State)
        ' The second Update sends dan's rename to dee and ann's delete, leaving the DataSet with
        ' no changes.
        dan("name") = "dee"
        t.Rows(0).Delete()
        m.Update(ds, "emp", False)
        Assert.False(ds.HasChanges())
        Assert.Equal("bob,cid,dee,eve", Db.Names(m))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Rollback_drops_and_commit_keeps(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.GetDataset(ds, "emp", False, "select id, name from emp")
        m.CreateAdapter("update emp set name = 'bo' where id = 2", "rename")
        m.CreateAdapter("select count(*) from emp", "count")
        ' Inside the transaction the count already sees the uncommitted dan as the fourth row, and
        ' Rollback removes it from the table.
        m.BeginTransaction()
        ds.Tables("emp").Rows.Add(Nothing, "dan")
        m.Update(ds, "emp", True)
        Assert.Equal("4", m.ExecuteScalar("count", True))
        m.Rollback()
        m.BeginTransaction()
        ' The DataSet still holds the dan row at Rows(3); after it is renamed to eve and saved in
        ' the second transaction, together with the stored rename of id 2, Commit leaves eve and
        ' bo in the table.
        ds.Tables("emp").Rows(3)("name") = "eve"
        m.Update(ds, "emp", True)
        m.ExecuteNonQuery("rename", True)
        m.Commit()
        Assert.Equal("ann,bo,cid,eve", Db.Names(m))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Statements_and_one_value(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        ' With SQL text, ExecuteNonQuery returns the rows affected; given an adapter name and
        ' False, it runs that stored statement.
        Assert.Equal(1, m.ExecuteNonQuery("update emp set name = 'al' where id = 1"))
        m.CreateAdapter("delete from emp where id = 3", "drop3")
        m.ExecuteNonQuery("drop3", False)
        m.CreateAdapter("select name from emp where id = 1", "first")
        Assert.Equal("al", m.ExecuteScalar("first"))
        m.CreateAdapter("select photo from emp where id = 1", "nopic")
        ' A NULL photo comes back from ExecuteScalar as Nothing, not DBNull.
        Assert.Null(m.ExecuteScalar("nopic"))
        Assert.Equal("al,bob", Db.Names(m))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub GetSelectNoPic_leaves_the_picture_out(ByVal kind As Enm_Db)
        ' Columns come prefixed with the table name, and the image column photo is left out.
        Assert.Equal("emp.id,emp.name", Db.WithEmp(kind).GetSelectNoPic("emp"))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub GetDbDate_reads_the_server_clock(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        ' The server clock only has to be within a day of the local one, and the call leaves the
        ' connection closed.
        Assert.InRange(m.GetDbDate(), Now.AddDays(-1), Now.AddDays(1))
        Assert.Equal(ConnectionState.Closed, m.State)
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub AddRow_and_CopyRow(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.GetDataset(ds, "emp", False, "select id, name from emp order by id")
        Dim t As DataTable = ds.Tables("emp")
        Dim other As DataTable = t.Clone()
        ' AddRow puts bob into a table of the same schema as an Added row; CopyRow gives a
        ' Detached row holding cid's values.
        m.AddRow(t.Rows(1), other)
        Assert.Equal("bob", other.Rows(0)("name"))
        Assert.Equal(DataRowState.Added, other.Rows(0).RowState)
        Dim copy As DataRow = m.CopyRow(t.Rows(2))
        Assert.Equal(DataRowState.Detached, copy.RowState)
        Assert.Equal("cid", copy("name"))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub OrmData_fills_and_saves_with_and_without_a_transaction(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.Dataset = ds
        m.CreateAdapter("select id, name from emp where id < ?", "emp")
        Dim orm As OrmData = m.Item("emp")
        ' The ? in the select becomes @p1, which this parameter fills; "@P1" finds it, so lookup
        ' ignores case.
        orm.IParameters.Add("@p1", DbType.Int32, 3)
        Assert.Equal(DbType.Int32, orm.IParameters("@P1").ORMType)
        Assert.Equal(3, orm.IParameters(0).Value)
        ' Either indexer puts back the provider parameter that a wrapper views.
        Dim kept As OrmParameter = orm.IParameters(0)
        ' After each Clear and Add with value 1, assigning kept restores value 3; otherwise Fill
        ' with id < 1 would return no rows instead of two.
        orm.IParameters.Clear()
        orm.IParameters.Add("@p1", DbType.Int32, 1)
        orm.IParameters(0) = kept
        orm.IParameters.Clear()
        orm.IParameters.Add("@p1", DbType.Int32, 1)
        orm.IParameters("@P1") = kept
        orm.Fill()
        Assert.Equal(2, ds.Tables("emp").Rows.Count)

        Dim events As New List(Of OrmEventArgs)
        ' m_OnRowUpdated reports each saved row with its statement type and, for an insert, the
        ' new id as text.
        AddHandler m.m_OnRowUpdated, Sub(sender, e) events.Add(e)
        Dim tr As OrmTransection = Db.Begin(m)
        ds.Tables("emp").Rows.Add(Nothing, "dan")
        ds.Tables("emp").Rows(0)("name") = "al"
        ' False means the save went through: the modified row is saved before the added one
        ' (Update, then Insert), and the insert reports id "4".
        Assert.False(orm.Update(tr))
        tr.Transaction.Commit()
        ' Close is expected to drop the connection, leaving Connnection as Nothing.
        tr.Close()
        Assert.Null(tr.Connnection)
        Assert.Equal({StatementType.Update, StatementType.Insert}, events.Select(Function(e) e.m_StatementType).ToArray())
        Assert.Equal("4", events(1).m_NewID)
        Assert.Equal("al,bob,cid,dan", Db.Names(m))

        ds.AcceptChanges()
        events.Clear()
        ds.Tables("emp").Rows.Add(Nothing, "eve")
        ' With Nothing for the transaction, Update opens and closes the connection itself and
        ' inserts eve as id 5.
        Assert.False(orm.Update(ds, "emp", Nothing))
        Assert.Equal("5", events.Single().m_NewID)
        Assert.Equal(ConnectionState.Closed, m.State)
        Assert.Equal("al,bob,cid,dan,eve", Db.Names(m))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Errors_reach_the_caller(ByVal kind As Enm_Db)
        Assert.ThrowsAny(Of Exception)(Sub() Mydata.M_DefaultConnectionString = " ")
        Dim m As Mydata = Db.WithEmp(kind)
        ' Empty SQL throws exactly Exception, not a subtype.
        Assert.Throws(Of Exception)(Sub() m.ExecuteNonQuery(""))
        m.CreateAdapter("select id from emp", "emp")
        ' "EMP" with the same select is accepted after "emp", but "emp" with different SQL throws.
        m.CreateAdapter("select id from emp", "EMP")
        Assert.Throws(Of Exception)(Sub() m.CreateAdapter("select name from emp", "emp"))
        ' Provider errors keep their own type and a message naming the table: AsaException or
        ' SqlException, both DbException.
        Dim ex As Exception = Assert.ThrowsAny(Of Common.DbException)(Sub() m.ExecuteNonQuery("insert into nosuch values (1)"))
        Assert.Contains("nosuch", ex.Message)
        Assert.Equal(If(kind = Enm_Db.Sybase, "AsaException", "SqlException"), ex.GetType().Name)
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub Each_type_of_value_goes_in_and_comes_back(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        m.ExecuteNonQuery("create table kinds (id integer primary key autoincrement, d datetime, n decimal(10,2), b bit, f float, t text, pic image)")
        Dim ds As New DataSet
        m.GetDataset(ds, "kinds", False, "select * from kinds")
        ' Each byte is i * 7 mod 256, so i = 37 gives 3, and the 20000 bytes make an image much
        ' longer than a short text value.
        Dim pic As Byte() = Enumerable.Range(0, 20000).Select(Function(i) CByte(i * 7 Mod 256)).ToArray()
        ds.Tables("kinds").Rows.Add(Nothing, #2/3/2020 4:05:06 AM#, 12.34D, True, 1.5, "long text", pic)
        m.Update(ds, "kinds", False)

        ' The ten placeholders get @p1 to @p10 with the codes at the same index; the four text
        ' tests try C, NV, T and NT on one value, and DBNull under C must arrive as NULL for "? is
        ' null" to hold.
        m.CreateAdapter("select count(*) from kinds where d = ? and n = ? and b = ? and t = ? and t = ? and t = ? and t = ? and pic = ? and id = ? and ? is null", "match")
        Dim values As Object() = {#2/3/2020 4:05:06 AM#, 12.34D, True, "long text", "long text", "long text", "long text", pic, 1, DBNull.Value}
        Dim codes As String() = {"D", "NM", "B", "C", "NV", "T", "NT", "IM", "I", "C"}
        For i As Integer = 0 To codes.Length - 1
            m.AddParameter("match", "@p" & (i + 1), codes(i), values(i))
        Next
        Assert.Equal("1", m.ExecuteScalar("match"))

        m.Dataset = ds
        ' The first four placeholders are compared with constants, so the row comes back only if
        ' Byte 7, Int16 300, Int64 5000000000 (past Int32) and Single 2.5 all arrive intact.
        m.CreateAdapter("select * from kinds where ? = 7 and ? = 300 and ? = 5000000000 and ? = 2.5 and f = ? and n = ? and d = ? and b = ? and t = ? and t = ? and pic = ?", "orm")
        Dim parameters As OrmParameters = m.Item("orm").IParameters
        Dim types As DbType() = {DbType.Byte, DbType.Int16, DbType.Int64, DbType.Single, DbType.Double, DbType.Decimal, DbType.DateTime, DbType.Boolean, DbType.String, DbType.StringFixedLength, DbType.Binary}
        values = {CByte(7), 300S, 5000000000L, 2.5F, 1.5, 12.34D, #2/3/2020 4:05:06 AM#, True, "long text", "long text", pic}
        For i As Integer = 0 To types.Length - 1
            parameters.Add("@p" & (i + 1), types(i), values(i))
            Assert.Equal(types(i), parameters(i).ORMType)
        Next
        m.Item("orm").Fill()
        Dim back As DataRow = ds.Tables("orm").Rows.Cast(Of DataRow).Single()
        Assert.Equal(pic, CType(back("pic"), Byte()))
        Assert.Equal(12.34D, CDec(back("n")))
        Assert.Equal(#2/3/2020 4:05:06 AM#, CDate(back("d")))
        Assert.True(CBool(back("b")))
    End Sub

    <Theory, InlineData(Enm_Db.Sybase), InlineData(Enm_Db.SqlServer)>
    Public Sub OrmData_saves_through_other_sql_and_needs_an_open_transaction(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.Dataset = ds
        ' The adapter selects only name; the SQL given to Update supplies id, and dan is saved as
        ' id 4.
        m.CreateAdapter("select name from emp", "emp")
        Dim orm As OrmData = m.Item("emp")
        orm.Fill()
        Dim ids As New List(Of String)
        AddHandler m.m_OnRowUpdated, Sub(sender, e) ids.Add(e.m_NewID)
        Dim tr As OrmTransection = Db.Begin(m)
        ds.Tables("emp").Rows.Add("dan")
        Assert.False(orm.Update(ds, "EMP", tr, "select id, name from emp"))
        tr.Transaction.Commit()
        Assert.Equal({"4"}, ids.ToArray())

        ' With the transaction's connection closed, Update returns True, eve is not saved, and no
        ' event is raised.
        tr = New OrmTransection(m.IConnection, m.IConnection.BeginTransaction())
        m.IConnection.Close()
        ds.Tables("emp").Rows.Add("eve")
        Assert.True(orm.Update(tr))
        Assert.Equal("ann,bob,cid,dan", Db.Names(m))

        ' AcceptChanges marks the unsaved eve row unchanged, so it is never sent, and fay takes id
        ' 5.
        ds.AcceptChanges()
        ds.Tables("emp").Rows.Add("fay")
        Assert.False(orm.Update(ds, "emp", Nothing, "select id, name from emp"))
        Assert.Equal({"4", "5"}, ids.ToArray())
        Assert.Equal("ann,bob,cid,dan,fay", Db.Names(m))
    End Sub
End Class
