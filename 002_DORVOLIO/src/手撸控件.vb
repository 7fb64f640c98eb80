Imports System.Data.SqlClient
Imports System.IO
Imports DORVOLIO.vb
Imports Microsoft.Reporting.WinForms
Imports Newtonsoft.Json

''' <summary>
''' The print module. A configuration is a JSON object, e.g.
''' {"ConnectionString": "Server=127.0.0.1\\SQLEXPRESS,14330;Database=shop;user id=sa;pwd=x", "OrderID": 12, "PDF": true}
''' (OrderID: the order that a start or a reprint prints; PDF: to Desktop\EXP_PDF rather than the printer).
''' </summary>
Public Module 手撸控件
    Public Class 设置类
        Public Property ConnectionString As String = ""
        Public Property OrderID As Integer
        Public Property PDF As Boolean
    End Class

    Public 设置项 As New 设置类

    ''' <summary>
    ''' Reads a configuration into 设置项 and points vb.MsSQL at its connection string. Text that is no
    ''' JSON object (empty, or other command-line words) leaves the current configuration as it is. A
    ''' command line whose one argument has spaces comes quoted, so the outer quotes are dropped.
    ''' </summary>
    Public Sub 获取设置(cfg As String)
        Dim text = If(cfg, "").Trim().Trim(""""c)
        If Not text.StartsWith("{") Then Exit Sub
        设置项 = JsonConvert.DeserializeObject(Of 设置类)(text)
        MsSQL.ConnectionString = 设置项.ConnectionString
    End Sub

    ''' <summary>
    ''' Prints one order A4: with Nothing the configuration's order and PDF flag, else arg is
    ''' {OrderID, PDF flag (Boolean or "True"/"False"), ...}. With the flag the report goes to
    ''' Desktop\EXP_PDF\OrderID.pdf, else to the default printer. An order that is not stored prints nothing.
    ''' </summary>
    Public Sub 打印(arg As Object)
        Dim OrderID As Integer = 设置项.OrderID, PDF As Boolean = 设置项.PDF
        If arg IsNot Nothing Then
            OrderID = CInt(arg(0))
            PDF = CBool(arg(1))
        End If
        If OrderID = 0 Then Exit Sub
        Dim 单据 = 查询("select o.OrderID, o.OrderDate, c.CompanyName, c.Address, c.City, c.TaxNumber, o.Status, o.PayMode, o.SubTotal, o.Receivd, o.Remark " &
                      "from Orders o left join Customers c on c.CustomerID = o.CustomerID where o.OrderID = @OrderID", OrderID)
        If 单据.Rows.Count = 0 Then
            Console.WriteLine("单号 {0} 不存在", OrderID)
            Exit Sub
        End If
        Dim 店名 = MsSQL.GetSettings("ShopName", "TransString")
        单据.Columns.Add("Shop").SetOrdinal(0)
        单据.Rows(0)("Shop") = If(店名 = "XXXX", "", 店名)
        Dim 明细 = 查询("select ProductName, BarCode, Quantity, UnitPrice, Discount, UnitPrice * Quantity * (100 - Discount) / 100 as Amount " &
                      "from [Order Details] where OrderID = @OrderID order by ID", OrderID)

        Dim 报表 = winformCtrl.init("Lines", New BindingSource(明细, ""), New ComponentModel.ComponentResourceManager(GetType(FormExtFuns)), "DORVOLIO.OrderA4.rdlc")
        报表.LocalReport.DataSources.Insert(0, New ReportDataSource("Order", 单据))
        报表.LocalReport.DisplayName = "Order " & OrderID
        If PDF Then
            Dim folder = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "EXP_PDF")
            Directory.CreateDirectory(folder)
            File.WriteAllBytes(Path.Combine(folder, OrderID & ".pdf"), 报表.LocalReport.Render("PDF"))
        Else
            报表.PrintDialog()
        End If
    End Sub

    Private Function 查询(sql As String, OrderID As Integer) As DataTable
        Dim table As New DataTable()
        Using cn As New SqlConnection(MsSQL.ConnectionString), cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@OrderID", OrderID)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(table)
            End Using
        End Using
        Return table
    End Function
End Module
