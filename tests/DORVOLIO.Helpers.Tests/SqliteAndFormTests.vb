Imports DORVOLIO

Public Class SqliteAndFormTests
    <Fact>
    Public Sub B11_InitThenQuery()
        Dim db = Path.Combine(Desktop, Guid.NewGuid().ToString("N") & ".db3")
        ' Initializing a new file creates a config table with three names.
        ClassSqlite.SQLite_init(db)
        Assert.Equal("ConnectionString,ddns,remark", ClassSqlite.SQLite_quiry("select group_concat(name) from config", db))
        ' The update names DDNS and the select names ddns, yet the value comes back, so the name
        ' match is expected to ignore case.
        Assert.Equal("", ClassSqlite.SQLite_quiry("update config set value='1.2.3.4' where name='DDNS'", db))
        Assert.Equal("1.2.3.4", ClassSqlite.SQLite_quiry("select value from config where name='ddns'", db))
        ClassSqlite.SQLite_init(db)
        ' A second init on the same file is expected to leave three rows, not add duplicates.
        Assert.Equal("3", ClassSqlite.SQLite_quiry("select count(*) from config", db))
    End Sub

    <Fact>
    Public Sub B11_FailuresAnswerEmptyOrFalse()
        Dim db = Path.Combine(Desktop, Guid.NewGuid().ToString("N") & ".db3")
        ' Empty SQL answers false, whereas a failing query or a NULL value answers the empty
        ' string.
        Assert.Equal("false", ClassSqlite.SQLite_quiry("", db))
        Assert.Equal("", ClassSqlite.SQLite_quiry("select nothing from nowhere", db))
        Assert.Equal("", ClassSqlite.SQLite_quiry("select null", db))
    End Sub

    <Fact>
    Public Sub B12_GridTitlesTranslated()
        Dim t As New DataTable()
        For Each c In {"OrderID", "RequiredDate", "Remark", "Other"}
            t.Columns.Add(c)
        Next
        Dim g = winformCtrl.MethodTransGridViewTitle(Grid(t))
        ' Known column names become Chinese headers, including the trailing space after the
        ' RequiredDate title, and unknown names stay as they are.
        Assert.Equal({"流水号", "日期 ", "备注", "Other"}, g.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
    End Sub

    <Fact>
    Public Sub B12_TableTitlesTranslatedFirstNameWins()
        Dim t As New DataTable()
        For Each c In {"UserName", "Password", "dbpassword", "Value"}
            t.Columns.Add(c)
        Next
        ' The names are matched whole, so dbpassword is not translated although Password is.
        Assert.Equal({"用户名", "密码", "dbpassword", "费用"}, winformCtrl.MethodTransTitle(t).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
    End Sub

    <Fact>
    Public Sub B12_InitBindsTheViewer()
        Dim bs As New BindingSource() With {.DataSource = New DataTable()}
        ' init is expected to bind the BindingSource itself as the only data source under the
        ' given name and keep the report resource name.
        Dim v = winformCtrl.init("DataSet1", bs, New ComponentModel.ComponentResourceManager(GetType(SqliteAndFormTests)), "DORVOLIO.Report1.rdlc")
        Assert.Equal({"ReportViewer", "Ventas"}, {v.Name, v.Text})
        Assert.Same(bs, v.LocalReport.DataSources.Single().Value)
        Assert.Equal("DataSet1", v.LocalReport.DataSources.Single().Name)
        Assert.Equal("DORVOLIO.Report1.rdlc", v.LocalReport.ReportEmbeddedResource)
    End Sub
End Class
