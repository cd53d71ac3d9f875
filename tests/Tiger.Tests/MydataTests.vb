<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MydataTests
    <Theory, InlineData(Enm_Db.Sybase)>
    Public Sub D2_GetDataset_numbers_rows_in_P_ID(ByVal kind As Enm_Db)
        Dim m As Mydata = Db.WithEmp(kind)
        Dim ds As New DataSet
        m.CreateAdapter("select id, name from emp order by id", "Emp")
        m.GetDataset(ds, "emp", True)
        Assert.Equal({1L, 2L, 3L}, ds.Tables("emp").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("P_ID"))).ToArray())
        Assert.Equal("bob", ds.Tables("emp").Rows(1)("name"))
        Assert.True(m.ContainsKey("EMP"))
        Assert.Equal("select id, name from emp order by id", m.SelectCommandText("emp"))
        Assert.NotNull(m.IAdapter("emp"))
    End Sub
End Class
