Imports System.IO
Imports System.Data.Common
Imports System.Data.SQLite

''' <summary>
''' Helper around one SQLite file: each public call opens a new connection, does its work, then
''' closes it, and keeps that connection in the shared conn field in between.
''' </summary>
Public Class ClassSqlite
    Private Shared AppPath As String = Application.StartupPath
    ''' <summary>
    ''' Strips the startup folder from the executable path, e.g. C:\App\Tool.exe becomes Tool.exe,
    ''' so the default database below is C:\App\Tool.exe.db3.
    ''' </summary>
    Private Shared AppName As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName.Replace(AppPath & "\", "")
    ''' <summary>
    ''' Both methods replace this on every call, so it only ever refers to the connection of the
    ''' most recent call.
    ''' </summary>
    Private Shared conn As SQLiteConnection
    ''' <summary>
    ''' Runs one statement and returns the first column of the first row as text, "" when no row
    ''' comes back or execution throws, and "false" for empty SQL or when creating or opening the
    ''' file throws.
    ''' </summary>
    Public Shared Function SQLite_quiry(ByVal Sql_str As String, Optional ByVal sqlitedbpath As String = "") As String

        ' Empty SQL returns before any file is created or opened.
        If Sql_str.Length = 0 Then Return "false"
        Try
            Dim sql_result As Object = ""
            ' Uses the same default path as SQLite_init, so both methods reach the same file when
            ' no path is given.
            If sqlitedbpath.Length = 0 Then sqlitedbpath = AppPath & "\" & AppName & ".db3"
            ' A query against a missing file creates an empty database, so a query run before
            ' SQLite_init finds no config table and yields "".
            If Not File.Exists(sqlitedbpath) Then
                SQLiteConnection.CreateFile(sqlitedbpath)
            End If
            conn = New SQLiteConnection("Data Source=" & sqlitedbpath & ";Version=3;")
            If Not conn.State = ConnectionState.Open Then
                conn.Open()
            End If
            Dim cmd As SQLiteCommand = New SQLiteCommand(conn)
            cmd.CommandText = Sql_str
            Try ''正常结果赋值
                ' Statements without a result set, such as INSERT or UPDATE, still execute here,
                ' and their Nothing result becomes "".
                sql_result = cmd.ExecuteScalar()
                If sql_result IsNot Nothing Then
                    sql_result = sql_result.ToString
                Else
                    ' Execution errors are swallowed just below, leaving sql_result as "" rather
                    ' than "false".
                    sql_result = ""
                End If
            Catch ex As Exception
            End Try
            ' Logs the statement to debug output after it has run, whether it succeeded or not.
            Debug.Write(cmd.CommandText + vbCrLf)

            cmd.Dispose()
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Empties the provider's connection pools so that no pooled connection keeps the db3
            ' file open between calls.
            SQLiteConnection.ClearAllPools()

            Return sql_result.ToString
        Catch
            Return "false"
        End Try
    End Function
    ''' <summary>
    ''' Creates and seeds the config table only when the file did not exist; an existing file is
    ''' left as it is, even one without that table.
    ''' </summary>
    Public Shared Sub SQLite_init(Optional ByVal sqlitedbpath As String = "")
        Try
            Dim NewDB As Boolean = False
            If sqlitedbpath.Length = 0 Then sqlitedbpath = AppPath & "\" & AppName & ".db3"
            If Not File.Exists(sqlitedbpath) Then
                SQLiteConnection.CreateFile(sqlitedbpath)
                NewDB = True
            End If
            conn = New SQLiteConnection("Data Source=" & sqlitedbpath & ";Version=3;")
            If Not conn.State = ConnectionState.Open Then
                conn.Open()
            End If
            Dim cmd As SQLiteCommand = New SQLiteCommand(conn)
            ''创建表
            If NewDB = True Then
                ' The config table is a name/value store; NOCASE makes comparisons on both columns
                ' case-insensitive, and value is NOT NULL, so the seed rows below store ''.
                cmd.CommandText = "create table if not exists [config] (ID  integer PRIMARY KEY AUTOINCREMENT NOT NULL,	name varchar(128) COLLATE NOCASE,value nvarchar(300) NOT NULL COLLATE NOCASE);"
                cmd.ExecuteNonQuery()
                Debug.Write(cmd.CommandText + vbCrLf)
                ' Three seed rows, ConnectionString, ddns and remark, all with empty values.
                cmd.CommandText = "insert into config  (name,value)  values ('ConnectionString','')"
                cmd.ExecuteNonQuery()
                Debug.Write(cmd.CommandText + vbCrLf)
                cmd.CommandText = "insert into config  (name,value)  values ('ddns','')"
                cmd.ExecuteNonQuery()
                Debug.Write(cmd.CommandText + vbCrLf)
                cmd.CommandText = "insert into config  (name,value)  values ('remark','')"
                cmd.ExecuteNonQuery()
            End If
            ' If any step above throws, this Dispose is skipped and the error is swallowed; the
            ' Finally block still closes the connection.
            cmd.Dispose()
        Catch
        Finally
            ' Closed on both paths, as SQLite_quiry does, so no handle on the db3 file stays open.
            If conn IsNot Nothing Then conn.Close()
        End Try
    End Sub

End Class

''' <summary>
''' Shared WinForms helpers for form colour, report viewer setup, barcode font checks and column
''' title translation.
''' </summary>
Public Class winformCtrl

    Private Shared AppPath As String = Application.StartupPath
    ''' <summary>
    ''' Each entry is "source|display": the part before | is matched exactly against a column name,
    ''' and the part after replaces it.
    ''' </summary>
    Public Shared names() As String = New String() {"OrderID|流水号", "OrderDate|日期", "CompanyName|客户", "FacturaID|Factura", "AlbaranID|Albaran", "SubTotal|合计", "QuantityTotal|商品数量", "Remark|备注", "Receivd|已付款", "Cash|现金", "VISA|VISA", "PayOthers|其他", "Profits|利润", "CustomerID|客户号", "Bank|银行", "PayOthersCount|代金券数量", "Status|状态", "RequiredDate|日期 ", "PayMode|付款方式", "Discount|折扣", "Order Record|单据数量", "TaxNumber|税号", "PriceBase|不含税", "TaxC|税", "AttachTax|附加税", "TaxInclude|含税", "ProductName|商品", "Bultos2nd|箱数", "StockAvailable|可用", "Bultos|包数", "Quantity|数量", "UnitsInStock|库存", "UserCode|编号", "BarCode|条码", "参考号|参考号", "总数量|总数量", "Phone|电话", "UserName|用户名", "Password|密码", "admin|管理员", "usertype|类型", "dbname|数据库", "dbpassword|密码", "dbddns|DDNS", "dnservername|服务器", "dbport|端口", "token|登录令牌", "ShipName|运输公司", "ShipSN|运输单号", "PacketStatus|包裹状态", "Weight|重量", "Dimensions|体积", "Freight|运费", "Insurance|保险", "Insurance|保险", "Cost|打包费用", "Cost1|打包费用1", "Cost2|打包费用2", "Cost3|打包费用3", "AttCost|附加费用", "AttCost1|附加费用1", "AttCost2|附加费用2", "AttCost3|附加费用3", "ColumnPOK|对货", "QuantityOrg|原数量", "Value|费用", "project|项目"}
    ''****************************************************************
    '' ***通过设置颜色
    Public Shared Sub setBackColor(FormA As Object, ByVal BGcfg As String)
        Try
            Dim colorName = DORVOLIO.vb.MsSQL.GetSettings("ConfigBG", "TransString")
            ' "XXXX", empty and "Transparent" leave the colour unchanged; an unknown name makes
            ' Color.FromName return a zero-ARGB colour instead of throwing, and any error is
            ' swallowed.
            If colorName <> "XXXX" AndAlso colorName <> "" AndAlso colorName <> "Transparent" Then FormA.BackColor = Color.FromName(colorName)
        Catch : End Try
    End Sub
    ''' <summary>
    ''' ReportDataSourceName must match the dataset name inside the report, and rdlcFileName is the
    ''' report's embedded resource name; the caller must place the returned viewer on a form.
    ''' </summary>
    Public Shared Function init(ByVal ReportDataSourceName As String, ByVal ReportDataSourceDIYValueBindingSource As BindingSource, ByVal Resources As ComponentModel.ComponentResourceManager, ByVal rdlcFileName As String) As Microsoft.Reporting.WinForms.ReportViewer
        Dim ReportViewerDIY As New Microsoft.Reporting.WinForms.ReportViewer()
        Dim ReportDataSourceDIY As New Microsoft.Reporting.WinForms.ReportDataSource()
        '
        'ReportViewerDIY
        '
        ReportViewerDIY.SetDisplayMode(Microsoft.Reporting.WinForms.DisplayMode.PrintLayout)
        ReportViewerDIY.ZoomMode = Microsoft.Reporting.WinForms.ZoomMode.Percent
        ReportViewerDIY.DocumentMapWidth = 48
        '
        'ReportDataSourceDIY
        '
        ReportDataSourceDIY.Name = ReportDataSourceName
        ReportDataSourceDIY.Value = ReportDataSourceDIYValueBindingSource
        ReportViewerDIY.LocalReport.DataSources.Add(ReportDataSourceDIY)
        ReportViewerDIY.LocalReport.ReportEmbeddedResource = rdlcFileName

        ' Resource keys are looked up with the "ReportViewerDIY" prefix, not with the Name that is
        ' set on the next line.
        Resources.ApplyResources(ReportViewerDIY, "ReportViewerDIY")
        ReportViewerDIY.Name = "ReportViewer"
        ReportViewerDIY.BringToFront()
        Return ReportViewerDIY
    End Function

    ''****************************************************************
    '' ***检查和复制条码字体
    Public Shared Sub CopyBarcodeFont()
        Try
            ' Any exception from Chkfonts, such as a missing installer, is reported and the Fonts
            ' folder and application folder are opened for manual installation.
            Chkfonts()
        Catch ex As Exception
            MsgBox("错误：" + vbCrLf + ex.Message + vbCrLf + "系统将打开字体文件夹，手工复制安装字体。")

            ' Derives the Fonts folder by text replacement, e.g. C:\Windows\system32 becomes
            ' C:\Windows\Fonts; String.Replace here matches case.
            Process.Start(System.Environment.GetFolderPath(Environment.SpecialFolder.System).Replace("system32", "Fonts"))
            Process.Start(AppPath)
        End Try

    End Sub
    Public Shared Sub Chkfonts()
        Dim txmInstalled = False, text128Installed As Boolean = False
        Dim installedFonts As System.Drawing.Text.InstalledFontCollection = New System.Drawing.Text.InstalledFontCollection
        ' Compares family names exactly; both flags must end True to skip the repair.
        For Each fontfamily As System.Drawing.FontFamily In installedFonts.Families

            If fontfamily.Name = "C39HrP24DmTt" Then
                txmInstalled = True
            ElseIf fontfamily.Name = "Code 128" Then
                text128Installed = True

            End If
            ''======调试用这个输出所有已安装字体
            Console.WriteLine(fontfamily.Name)
        Next
        If text128Installed = False Or txmInstalled = False Then
            MsgBox("需要安装或修复条码字体,修复后请重启本程序再次检测。")
            Try
                ' Removes the old font files first so the installer writes fresh copies; a missing
                ' or locked file is ignored.
                My.Computer.FileSystem.DeleteFile(System.Environment.GetFolderPath(Environment.SpecialFolder.System).Replace("system32", "Fonts") + "\C39HrP24DmTt.TTF")
                My.Computer.FileSystem.DeleteFile(System.Environment.GetFolderPath(Environment.SpecialFolder.System).Replace("system32", "Fonts") + "\code128.ttf")
            Catch ex As Exception


            End Try
            Dim info As ProcessStartInfo = New ProcessStartInfo()
            info.FileName = AppPath & "\Fonts\SetupFonts.msi"
            ' Blocks the calling thread until the font installer exits; the user is told to
            ' restart afterwards, since the font list is only read at the start.
            Dim proc As Process = System.Diagnostics.Process.Start(info)
            proc.WaitForInputIdle()
            proc.WaitForExit()
        End If

    End Sub
    ''****************************************************************
    '' ***翻译GridView标题
    Public Shared Function MethodTransGridViewTitle(ByVal GridViewA As DataGridView) As DataGridView
        ' For each column, scans names and stops at the first exact header match; headers with no
        ' entry stay unchanged.
        For i = 0 To GridViewA.Columns.Count - 1 '' 遍历列头，暴力翻译
            Dim t1 As String = GridViewA.Columns(i).HeaderText
            For Each Str_ As String In names
                Try
                    Dim sstr = Str_.Split("|")
                    If t1 = sstr(0) Then
                        GridViewA.Columns(i).HeaderText = IIf(sstr.Length > 1, sstr(1), sstr(0))
                        Exit For
                    End If
                Catch : End Try
            Next
        Next
        ' Returns the same grid it received, changed in place.
        Return GridViewA
    End Function

    ''****************************************************************
    '' ***翻译DATATABLE
    Public Shared Function MethodTransTitle(ByVal Table As DataTable) As DataTable
        ' Loops over names rather than over the table's columns, so only columns that exist are
        ' renamed and no columns are added.
        For Each Str_ As String In names '' 多余的列不需要，只改变现有的
            Try
                Dim sstr = Str_.Split("|")
                If Not Table.Columns(sstr(0)) Is Nothing Then
                    ' A later entry with the same source name finds nothing, because this column
                    ' already has its new name; a rename clash throws and is skipped by the Catch.
                    Table.Columns(sstr(0)).ColumnName = IIf(sstr.Length > 1, sstr(1), sstr(0))
                End If
            Catch : End Try
        Next
        ' Returns the same table, changed in place.
        Return Table
    End Function
    ''****************************************************************
    Public Class DGV
    ''****************************************************************
    '' ***设置数值列标题带单位
    Public Shared Sub 预设单位(ByVal ColumnOne As DataGridViewTextBoxColumn, ByVal decimalDigits As Integer)
        ' Builds a numeric format, e.g. decimalDigits 2 gives "N2", so 1234.5 is shown as
        ' 1,234.50, with separators taken from the current culture.
        ColumnOne.DefaultCellStyle.Format = "N" & decimalDigits
    End Sub
    End Class
End Class
