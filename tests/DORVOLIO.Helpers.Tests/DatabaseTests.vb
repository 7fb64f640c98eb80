Imports System.Drawing
Imports System.Xml
Imports DORVOLIO
Imports DORVOLIO.vb

''' <summary>Jobs on the SQL Server stand-in; each test makes its own database.</summary>
Public Class DatabaseTests
    ''' <summary>
    ''' Checks each case of SQL_quiry1 on a new database, so the identity and row counts start from
    ''' nothing.
    ''' </summary>
    <Fact>
    Public Sub MsSQL_QueryAnswersTheFirstValueAsText()
        MsSQL.ConnectionString = NewDatabase()
        ' scope_identity() in the same batch answers the ID of the row just inserted. On a new
        ' database that is 1, and ExecuteScalar's value comes back as its text.
        Assert.Equal("1", MsSQL.SQL_quiry1("insert into TaskList (Task) values (N'print=1') select scope_identity()", False, False))
        Assert.Equal("0", MsSQL.SQL_quiry1("select count(*) from [Order Details] where OrderID=1", False, False))
        ' An update returns no result set, so ExecuteScalar gives Nothing and the answer is the
        ' empty string.
        Assert.Equal("", MsSQL.SQL_quiry1("update TaskList set Code='done' where ID=1", False, False))
        ' Only row 1 exists, so ID=2 finds no row and the answer is empty again. The optional
        ' flags default to off.
        Assert.Equal("", MsSQL.SQL_quiry1("select Code from TaskList where ID=2"))
        ' The unknown table makes the batch fail. Without ThrowErr the error only goes to the
        ' console and the answer is empty.
        Assert.Equal("", MsSQL.SQL_quiry1("select nothing from nowhere"))
        ' The same failing batch with ThrowErr set rethrows from the Catch instead of answering.
        Assert.ThrowsAny(Of Exception)(Function() MsSQL.SQL_quiry1("select nothing from nowhere", False, True))
    End Sub

    <Fact>
    Public Sub B3_Sql2csvWritesTheRows()
        ' The target has no extension because the .csv and .txt exports share the same random base
        ' name in the test desktop.
        Dim cs = NewDatabase(), target = Path.Combine(Desktop, Guid.NewGuid().ToString("N"))
        ' The second product has a NULL name and a fractional stock, so the expected text shows
        ' how NULL and decimals are written.
        Exec(cs, "insert into Products (BarCode, ProductName, UnitsInStock) values (N'840001', N'Pan, 1kg', 12), (N'840002', NULL, 3.5)")
        Dim query = "select BarCode, ProductName, UnitsInStock from Products order by ProductID"
        Dim boxes = Answering(Sub() ClassExpToFile.Sql2csv(query, target & ".csv", cs, True, True))
        ' With both flags set, fields are comma-separated and text is prefixed with an apostrophe.
        ' A field holding a comma is quoted, NULL becomes a lone apostrophe and every row ends
        ' with a trailing separator and LF.
        Assert.Equal("'840001,""'Pan, 1kg"",12," & vbLf & "'840002,',3.5," & vbLf, File.ReadAllText(target & ".csv"))
        ' Exactly one message box is expected, and its text after the bar is ok.
        Assert.Equal("ok", boxes.Single().Split("|"c)(1))
        Answering(Sub() ClassExpToFile.Sql2csv(query, target & ".txt", cs, False, False))
        ' With both flags cleared, fields are tab-separated with no apostrophe and no quoting, and
        ' NULL becomes an empty field.
        Assert.Equal("840001" & vbTab & "Pan, 1kg" & vbTab & "12" & vbTab & vbLf & "840002" & vbTab & vbTab & "3.5" & vbTab & vbLf, File.ReadAllText(target & ".txt"))
    End Sub

    ''' <summary>
    ''' The seller fields are passed by position. The expected file name is IT plus element 1 plus
    ''' the invoice number, and the Denominazione is element 0.
    ''' </summary>
    Private Shared ReadOnly Company As String() = {"Mia & Figli Srl", "01234567890", "", "Via Po 1", "00100", "Roma", "RM", "IT", "06123456", "info@mia.it", "", ""}

    ''' <summary>An order of two lines (one with 10% discount) for a customer with the given province, second tax number and SDI code.</summary>
    Private Shared Function StoreOrder(cs As String, region As String, Optional taxNumber2 As String = "", Optional sdi As String = "abc1234") As String
        ' The values are concatenated into the SQL, so the refused-customer cases can store an
        ' invalid province, tax number or SDI code exactly as given.
        Exec(cs, "insert into Customers (CompanyName, TaxNumber, TaxNumber2, TaxNumberAtt, Address, PostalCode, City, Region, Country) " &
                 "values (N'Bar Sole', N'09876543210', N'" & taxNumber2 & "', N'" & sdi & "', N'Via Lago 2', N'20100', N'Milano', N'" & region & "', N'it')")
        Exec(cs, "insert into Orders (OrderDate, CustomerID, FacturaID, SubTotal, PayMode) values ('2025-03-04', 1, N'F7', 32.00, N'VISA.')")
        Exec(cs, "insert into [Order Details] (OrderID, ProductName, Quantity, PriceBase, Discount, Tax) values (1, N'Pane 面包', 1, 18, 10, 0.1), (1, N'Vino & Co', 3, 10, 0, 0.22)")
        ' A new database numbers its first order 1, which the export is then asked for.
        Return "1"
    End Function

    <Fact>
    Public Sub B4_ItalianInvoiceXml()
        Dim cs = NewDatabase(), file = ""
        Dim boxes = Answering(Sub() file = ClassExpToFile.意大利导出XML(StoreOrder(cs, "mi"), cs, False, Company))
        ' A valid order is expected to raise no message box at all.
        Assert.Empty(boxes)
        Assert.Equal(Path.Combine(Desktop, "XML", "IT01234567890_F7.xml"), file.Replace("\", "/"))
        Dim doc As New XmlDocument()
        doc.Load(file)
        Dim text = Function(xpath As String) doc.SelectSingleNode(xpath).InnerText
        ' The lower-case SDI code, province and country stored above are expected in upper case.
        Assert.Equal({"ABC1234", "Mia & Figli Srl", "09876543210", "MI", "IT"},
                     {text("//CodiceDestinatario"), text("//CedentePrestatore//Denominazione"), text("//CessionarioCommittente//IdCodice"),
                      text("//CessionarioCommittente//Provincia"), text("//CessionarioCommittente//Nazione")})
        Assert.Equal({"2025-03-04", "F7", "32.00"}, {text("//DatiGeneraliDocumento/Data"), text("//DatiGeneraliDocumento/Numero"), text("//ImportoTotaleDocumento")})
        Dim lines = doc.SelectNodes("//DettaglioLinee").Cast(Of XmlNode)().Select(
            Function(l) String.Join(";", l.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.Name & "=" & n.InnerText)))
        Assert.Equal({"NumeroLinea=1;Descrizione=Pane ;Quantita=1.00;PrezzoUnitario=20.00;ScontoMaggiorazione=SC10.00;PrezzoTotale=18.00;AliquotaIVA=10.00",
                      "NumeroLinea=2;Descrizione=Vino & Co;Quantita=3.00;PrezzoUnitario=3.33;PrezzoTotale=9.99;AliquotaIVA=22.00"}, lines)
        ' The summaries are sorted before comparing, so their order in the file does not matter.
        ' The tax 2.20 is 9.99 × 0.22 = 2.1978 rounded.
        Assert.Equal({"10.00 18.00 1.80", "22.00 9.99 2.20"},
                     doc.SelectNodes("//DatiRiepilogo").Cast(Of XmlNode)().Select(Function(n) n("AliquotaIVA").InnerText & " " & n("ImponibileImporto").InnerText & " " & n("Imposta").InnerText).OrderBy(Function(s) s))
        ' The pay mode VISA. is expected as MP02, due on the order date for the stored subtotal.
        Assert.Equal({"TP02", "MP02", "2025-03-04", "32.00"},
                     {text("//CondizioniPagamento"), text("//ModalitaPagamento"), text("//DataScadenzaPagamento"), text("//ImportoPagamento")})
        ' Forced two-decimal tax: the amount due is rebuilt from the rounded totals per rate.
        doc.Load(ClassExpToFile.意大利导出XML("1", cs, True, Company))
        ' 18.00 + 1.80 + 9.99 + 2.20 = 31.99, which replaces the stored 32.00 both as the document
        ' total and as the payment.
        Assert.Equal({"31.99", "31.99"}, {text("//ImportoTotaleDocumento"), text("//ImportoPagamento")})
        ' An order whose customer is gone is refused, not invoiced to a made-up customer.
        Exec(cs, "update Orders set CustomerID = 2")
        boxes = Answering(Sub() file = ClassExpToFile.意大利导出XML("1", cs, False, Company))
        Assert.Equal("", file)
        ' The one message box names the customer data, and the returned path is empty.
        Assert.Contains("客户资料", boxes.Single())
    End Sub

    ''' <summary>
    ''' Each row stores one invalid customer field with the complaint expected for it. The cases are
    ''' a province that is not two capitals, a 12-digit second tax number, an empty SDI code, and an
    ''' SDI value that looks like a PEC address.
    ''' </summary>
    <Theory>
    <InlineData("Roma", "", "abc1234", "客户省份代码应为两位大写字母")>
    <InlineData("RM", "123456789012", "abc1234", "客户税号2 应该为11或者16位")>
    <InlineData("RM", "", "", "客户SDI交换编号 和 客户PEC邮箱 都为空")>
    <InlineData("RM", "", "bar@pec.it", "疑是PEC邮箱地址")>
    Public Sub B4_RefusedCustomer(region As String, taxNumber2 As String, sdi As String, complaint As String)
        ' file starts as x, so the empty result proves the export answered empty rather than
        ' leaving the variable untouched.
        Dim cs = NewDatabase(), file = "x"
        Dim boxes = Answering(Sub() file = ClassExpToFile.意大利导出XML(StoreOrder(cs, region, taxNumber2, sdi), cs, False, Company))
        Assert.Equal("", file)
        ' The box title carries the order serial 1 and invoice F7, and the complaint follows the
        ' bar.
        Assert.StartsWith("导出XML 流水号：1 发票号 ：F7|", boxes.Single())
        Assert.Contains(complaint, boxes.Single())
    End Sub

    <Fact>
    Public Sub B12_BackColorFromTheSettings()
        ' setBackColor reads through the shared MsSQL.ConnectionString, so that string is pointed
        ' at the new database first.
        MsSQL.ConnectionString = NewDatabase()
        Dim f As New Form() With {.BackColor = Color.White}
        ' Without a ConfigBG row, GetSettings answers XXXX and the form keeps its colour.
        winformCtrl.setBackColor(f, "")
        Assert.Equal(Color.White, f.BackColor)
        Exec(MsSQL.ConnectionString, "insert into Settings (Name, TransString) values (N'ConfigBG', N'LightBlue')")
        winformCtrl.setBackColor(f, "")
        Assert.Equal(Color.LightBlue, f.BackColor)
        Exec(MsSQL.ConnectionString, "update Settings set TransString = N'Transparent'")
        winformCtrl.setBackColor(f, "")
        ' Transparent is not applied; the previous LightBlue stays.
        Assert.Equal(Color.LightBlue, f.BackColor)
    End Sub
End Class
