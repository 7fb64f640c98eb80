Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Xml


''' <summary>
''' All members are Shared and no instance state exists; of the fields, only AppTempPath is read by
''' the methods below, as the silent-export root of the two HTML exporters.
''' </summary>
Public Class ClassExpToFile

    ''' <summary>
    ''' Resolved once from the current user's temp directory; the HTML exporters create an EXP_SUP
    ''' folder beneath it on demand.
    ''' </summary>
    Public Shared AppTempPath As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\RennonoPOS"
    Public Shared AutoExpPDFFilename As String = ""
    Public Shared AutoExpXLSFilename As String = ""
    '导出EXCEL
    Public Shared Function ExpExcel(ByVal Exp2Excel2007Plus As Boolean, ByVal ExpExcelCfg1 As Boolean, ByVal F2_Txt As String, ByVal DataGridViewEXP As DataGridView, Optional ByVal FileName As String = "", Optional ByVal miniRow As Integer = 1, Optional ByVal slient As Boolean = False, Optional ByVal slient2 As Boolean = False, Optional ByVal slient_buy As Boolean = False, Optional ByVal slient2_buy As Boolean = False, Optional ByVal addtxt As String = "") As String
        ' Returns the written path, or "" when nothing is written. A grid with fewer rows than
        ' miniRow stops here with a message. With the default of 1 an empty grid is refused;
        ' passing 0 allows a header-only file.
        If DataGridViewEXP.RowCount < miniRow Then
            MessageBox.Show("没有记录不能导出数据", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If
        ' Silent modes skip the dialog. The given name goes under a Desktop folder that is created
        ' on first use, with slashes and colons turned into dashes so it is a legal file name
        ' ("A/B:C" becomes "A-B-C"). .xls is always appended, so silent calls always take the
        ' spreadsheet branch.
        If slient Then
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP") Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP")
            FileName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP\" & FileName.Replace("/", "-").Replace(":", "-") & ".xls"
        ElseIf slient2 Then
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2") Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2")
            FileName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2\" & FileName.Replace("/", "-").Replace(":", "-") & ".xls"
        Else
            ' In interactive mode a passed name only pre-fills the dialog. If the dialog is
            ' cancelled, FileName keeps its original value, so an empty name ends at the extension
            ' check below.
            Dim f As New SaveFileDialog
            If FileName.Length > 0 Then f.FileName = FileName.Replace("/", "-").Replace(":", "-")
            With f
                .AddExtension = True
                ' The filter offered depends on the 2007 flag. Picking the CSV entry in either
                ' filter leads to the .csv branch.
                If Exp2Excel2007Plus Then
                    .DefaultExt = "xlsx"
                    .Filter = "Excel2007文件(*.xlsx)|*.xlsx|CSV文件(*.csv)|*.csv"
                Else
                    .DefaultExt = "xls"
                    .Filter = "Excel文件(*.xls)|*.xls|CSV文件(*.csv)|*.csv"
                End If
                .Title = "文件保存到"
                If .ShowDialog = Windows.Forms.DialogResult.OK Then FileName = .FileName
            End With
        End If
        ' The branch is chosen from the last four characters, matched only in the spellings
        ' listed. "a.xlsx" gives "xlsx", "a.xls" gives ".xls", and "a.Csv" matches nothing, so it
        ' returns "" without writing.
        Dim Ext As String = Right(FileName, 4)
        If Ext = "" Then Return ""
        Dim slientdata As String = ""
        If Ext = ".xls" Or Ext = ".XLS" Or Ext = "xlsx" Or Ext = "XLSX" Then
            If Exp2Excel2007Plus Then

                ' With the 2007 flag an .xls name becomes .xlsx so the name fits the workbook the
                ' provider writes. The returned path carries the new extension.
                If Ext = ".xls" Or Ext = ".XLS" Then FileName &= "x"

                Try
                    ' The grid's source may be a DataTable, or a BindingSource over a DataTable or
                    ' over a named table of a DataSet. The underlying table is passed whole, so
                    ' every one of its columns and rows is written, whatever the grid shows.
                    If TypeOf DataGridViewEXP.DataSource Is DataTable Then

                        Dim ds As DataTable = DataGridViewEXP.DataSource
                        slientdata = ExpExcel2007(ds, FileName, F2_Txt)

                    Else
                        ' A source that is not a BindingSource fails this conversion. A Nothing
                        ' source fails on the next line. Both land in the Catch below, which shows
                        ' the exception message.
                        Dim bs As BindingSource = DataGridViewEXP.DataSource

                        If TypeOf bs.DataSource Is DataTable Then
                            Dim ds As DataTable = bs.DataSource
                            slientdata = ExpExcel2007(ds, FileName, F2_Txt)
                        ElseIf TypeOf bs.DataSource Is DataSet Then
                            ' DataMember names the table inside the DataSet. An unknown name
                            ' yields Nothing, and ExpExcel2007 then returns an Err0: message,
                            ' which is reported below.
                            Dim ds As DataTable = bs.DataSource.Tables(bs.DataMember)
                            slientdata = ExpExcel2007(ds, FileName, F2_Txt)
                        Else
                            MsgBox("数据格式未知，不能处理。请联系 +34 000000000")
                            Return ""
                        End If


                    End If

                    ' ExpExcel2007 returns a path or text starting with Err0:, Err: or Err1:, so
                    ' a result starting with "Err" is treated as a failure.
                    If slientdata.Length > 0 Then
                        If slientdata.StartsWith("Err") Then
                            MsgBox("导出Excel文件出错。请联系 +34 000000000。 CODE：" & slientdata)
                            Return ""
                        End If
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message)
                    Return ""
                Finally
                End Try
            Else

                ' Without the 2007 flag the .xls file is tab-separated UTF-16 text.
                ' FileMode.Create truncates any existing file. The first line holds addtxt, a tab
                ' and the current time.
                Dim fs As New FileStream(FileName, FileMode.Create)
                Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
                sw.WriteLine(addtxt & vbTab & Date.Now)
                Dim i As Integer
                Dim j As Integer
                Dim temp As String = ""
                ' The header row lists visible columns in column index order, which is not
                ' necessarily their on-screen display order, each followed by a tab.
                For i = 0 To DataGridViewEXP.Columns.Count - 1
                    If DataGridViewEXP.Columns(i).Visible Then
                        temp = DataGridViewEXP.Columns(i).HeaderText
                        sw.Write(temp & vbTab)
                    End If
                Next
                ' The header line ends with CRLF, while the data rows below end with a bare LF.
                sw.Write(vbCrLf)

                For j = 0 To DataGridViewEXP.Rows.Count - 1
                    For i = 0 To DataGridViewEXP.Columns.Count - 1
                        If DataGridViewEXP.Columns(i).Visible Then
                            Dim clsval As String = IIf(DataGridViewEXP(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP(i, j).Value).ToString
                            ' When ExpExcelCfg1 is set, cells whose value type is String get a
                            ' leading apostrophe. Numbers and dates are written as ToString gives
                            ' them in the current culture. DBNull has already become a single
                            ' space.
                            If DataGridViewEXP(i, j).ValueType.ToString = "System.String" Then clsval = IIf(ExpExcelCfg1, "'", "") & clsval
                            sw.Write(clsval & vbTab)
                        End If
                    Next
                    sw.Write(vbLf)
                Next
                sw.Close()
                fs.Close()
            End If
            ' Only interactive exports confirm and then open the file's folder in the shell.
            ' Silent exports return the path with no UI.
            If Not slient And Not slient2 Then
                MessageBox.Show("数据导出成功！", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Process.Start(IO.Path.GetDirectoryName(FileName))
            End If

        ElseIf Ext = ".csv" Or Ext = ".CSV" Then
            ' The CSV branch has the same layout as the text export, but with commas, no timestamp
            ' line and no apostrophe prefix. Each cell goes through CsvField so embedded commas,
            ' quotes or breaks stay in one field. Header captions are written unquoted, and every
            ' line keeps a trailing comma.
            Dim fs As New FileStream(FileName, FileMode.Create)
            Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
            Dim i As Integer
            Dim j As Integer
            Dim temp As String = ""
            For i = 0 To DataGridViewEXP.Columns.Count - 1
                If DataGridViewEXP.Columns(i).Visible Then
                    temp = DataGridViewEXP.Columns(i).HeaderText
                    sw.Write(temp & ",")
                End If
            Next
            sw.Write(vbCrLf)

            For j = 0 To DataGridViewEXP.Rows.Count - 1
                For i = 0 To DataGridViewEXP.Columns.Count - 1
                    If DataGridViewEXP.Columns(i).Visible Then
                        Dim clsval As String = IIf(DataGridViewEXP(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP(i, j).Value).ToString
                        sw.Write(CsvField(clsval) & ",")
                    End If
                Next
                sw.Write(vbLf)
            Next
            sw.Close()
            fs.Close()
            If Not slient And Not slient2 Then
                MessageBox.Show("数据导出成功！", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Process.Start(IO.Path.GetDirectoryName(FileName))
            End If
        Else
            Return ""
        End If
        ' This is reached only after a file was written, so a non-empty result means success to
        ' callers.
        Return FileName
    End Function

    ''' <summary>
    ''' Writes every row and column of dt into Sheet1 of an .xlsx through the ACE OLE DB provider.
    ''' Returns the path on success, or fullFileName unchanged when dt has no rows (no file is
    ''' written). On failure it returns a string starting with Err0:, Err: or Err1:; exceptions do
    ''' not escape.
    ''' </summary>
    Public Shared Function ExpExcel2007(ByVal dt As DataTable, Optional ByVal fullFileName As String = "", Optional ByVal F2_Txt As String = "") As String
        Try
            If dt.Rows.Count = 0 Then Return fullFileName

            ' The EXP_PDF\F2_Txt folder is created whatever path is used. A generated name is
            ' placed in EXP_PDF itself, not in that subfolder.
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\" & F2_Txt) Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\" & F2_Txt)

            If fullFileName.Length = 0 Then
                ' The current tick count makes each generated name distinct, as ds_ followed by
                ' the ticks and .xlsx.
                fullFileName = String.Format("{0}\ds_{1}.xlsx", My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\", Now.Ticks.ToString())
            End If
            ' The provider cannot delete rows from a sheet, so a workbook chosen to be replaced is
            ' removed first and written anew.
            If File.Exists(fullFileName) Then File.Delete(fullFileName)

            'Excel 8.0 是excel2003版  
            'Excel 12.0是excel2007版
            'Xml Excel 12.0 用于处理Excel07  
            Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fullFileName & ";Extended Properties=""Excel 12.0 Xml; HDR=YES;"""
            ' HDR=YES treats the first sheet row as column names, which is what lets the INSERT
            ' below name its columns.
            Dim conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(connStr)
            conn.Open()

            Try
                Dim sqlCreate As String = ""
                Dim sqlInsert As String = ""

                ' A DataColumn formats as its ColumnName, so one pass builds both lists. Columns
                ' Name and Qty give "[Name] ntext ,[Qty] ntext ," and "[Name],[Qty],", and the
                ' trailing commas are trimmed below.
                For i As Integer = 0 To dt.Columns.Count - 1
                    sqlCreate += String.Format("[{0}] ntext ,", dt.Columns(i)).TrimEnd(New Char() {"."})
                    sqlInsert += String.Format("[{0}],", dt.Columns(i)).TrimEnd(New Char() {"."})
                Next

                ' A table with no columns skips all SQL and still returns the path.
                If sqlCreate.Length > 0 Then
                    sqlCreate = sqlCreate.TrimEnd(New Char() {","})
                    sqlInsert = sqlInsert.TrimEnd(New Char() {","})

                    Dim objCmd As New OleDb.OleDbCommand(sqlCreate, conn)
                    ' The file is new here, so DELETE throws and the sheet is created, with the
                    ' header row from HDR=YES.
                    Try
                        Dim sQuery As String = "DELETE FROM [Sheet1$];"
                        objCmd.CommandText = sQuery
                        objCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        'create table
                        sqlCreate = "CREATE TABLE [" & "Sheet1" & "] (" & sqlCreate & ")"
                        objCmd.CommandText = sqlCreate
                        objCmd.ExecuteNonQuery()
                    End Try

                    ' Each row's ItemArray replaces this array, so its initial size is never
                    ' relied on.
                    Dim objValue(dt.Columns.Count - 1) As Object
                    For Each row As DataRow In dt.Rows
                        Try
                            Dim insertValue As String = ""
                            objValue = row.ItemArray
                            For j As Integer = 0 To dt.Columns.Count - 1
                                ' Every value, including numbers and dates, is sent as a quoted
                                ' literal from ToString in the current culture, with CRLF pairs
                                ' flattened to one space. Since all columns were created as ntext,
                                ' the sheet holds text only.
                                insertValue += String.Format("'{0}',", vb.MsSQL.ReplaceStringSQL(objValue(j).ToString.Replace(vbCrLf, " ")))
                            Next

                            If insertValue.Length > 0 Then
                                insertValue = insertValue.TrimEnd(New Char() {","})

                                'Insert into Excel
                                objCmd.CommandText = "INSERT INTO [Sheet1] (" & sqlInsert & ") VALUES ( " & insertValue & ")"
                                objCmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            ' The first failing row ends the export. Rows already inserted stay in
                            ' the file, and the Finally still closes the connection, so the caller
                            ' gets Err1: alongside a partly written workbook.
                            Return "Err1:" & ex.Message
                        End Try
                    Next
                End If

            Catch ex As Exception
                ' Err: covers failures while building or creating the sheet. Err0: below covers
                ' folder creation, file deletion and opening the connection.
                Return "Err:" & ex.Message
            Finally
                conn.Close()
                conn = Nothing
            End Try
        Catch ex As Exception
            Return "Err0:" & ex.Message
        Finally
        End Try
        Return fullFileName
    End Function
    ''' <summary>
    ''' Works like ExpExcel2007, but always writes a fresh ds_&lt;ticks&gt;.xlsx under the Desktop
    ''' EXP_PDF folder, with text columns. Failures are appended to logUpload.txt rather than
    ''' returned. Only an outer failure returns Err0:. A failure creating the sheet (Err1:) or a row
    ''' (Err2:) is logged, and the path is still returned.
    ''' </summary>
    Public Shared Function ToExcel2007(ByVal dt As DataTable, Optional ByVal F2_Txt As String = "") As String
        Dim fullFileName As String = ""
        Try
            ' An empty table returns "" because fullFileName has not been assigned yet at this
            ' point.
            If dt.Rows.Count = 0 Then Return fullFileName

            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\" & F2_Txt) Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\" & F2_Txt)

            fullFileName = String.Format("{0}\ds_{1}.xlsx", My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_PDF\", Now.Ticks.ToString())
            'Excel 8.0 是excel2003版  
            'Excel 12.0是excel2007版
            'Xml Excel 12.0 用于处理Excel07  
            Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & fullFileName & ";Extended Properties=""Excel 12.0 Xml;HDR=YES"""

            Dim conn As OleDb.OleDbConnection = New OleDb.OleDbConnection(connStr)
            conn.Open()

            Try
                Dim sqlCreate As String = ""
                Dim sqlInsert As String = ""

                For i As Integer = 0 To dt.Columns.Count - 1
                    sqlCreate += String.Format("[{0}] text ,", dt.Columns(i))
                    sqlInsert += String.Format("[{0}],", dt.Columns(i))
                Next

                If sqlCreate.Length > 0 Then
                    sqlCreate = sqlCreate.TrimEnd(New Char() {","})
                    sqlInsert = sqlInsert.TrimEnd(New Char() {","})

                    Dim objCmd As New OleDb.OleDbCommand(sqlCreate, conn)
                    ' The file name is new, so DELETE on Sheet1$ fails and the Catch creates the
                    ' sheet with its header row.
                    Try
                        Dim sQuery As String = "DELETE FROM [Sheet1$];"
                        objCmd.CommandText = sQuery
                        objCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        'create table
                        sqlCreate = "CREATE TABLE [" & "Sheet1" & "] (" & sqlCreate & ")"
                        objCmd.CommandText = sqlCreate
                        objCmd.ExecuteNonQuery()
                    End Try

                    Dim objValue(dt.Columns.Count - 1) As Object
                    For Each row As DataRow In dt.Rows
                        Try
                            Dim insertValue As String = ""
                            objValue = row.ItemArray
                            For j As Integer = 0 To dt.Columns.Count - 1
                                insertValue += String.Format("'{0}',", vb.MsSQL.ReplaceStringSQL(objValue(j).ToString.Replace(vbCrLf, " ")))
                            Next

                            If insertValue.Length > 0 Then
                                insertValue = insertValue.TrimEnd(New Char() {","})

                                'Insert into Excel
                                objCmd.CommandText = "INSERT INTO [Sheet1] (" & sqlInsert & ") VALUES ( " & insertValue & ")"
                                objCmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            Dim errtxt As String = "Err2:" & ex.Message
                            ' Appending a timestamped entry to a relative path writes to the
                            ' process's current working directory, not the Desktop.
                            My.Computer.FileSystem.WriteAllText("logUpload.txt", Now.ToString() & vbCrLf & errtxt & vbCrLf, True)
                        End Try


                    Next
                End If

            Catch ex As Exception
                Dim errtxt As String = "Err1:" & ex.Message
                My.Computer.FileSystem.WriteAllText("logUpload.txt", Now.ToString() & vbCrLf & errtxt & vbCrLf, True)

            Finally
                conn.Close()
                conn = Nothing
            End Try
        Catch ex As Exception
            Dim errtxt As String = "Err0:" & ex.Message
            My.Computer.FileSystem.WriteAllText("logUpload.txt", Now.ToString() & vbCrLf & errtxt & vbCrLf, True)
            Return "Err0:" & ex.Message
        Finally
        End Try
        Return fullFileName
    End Function
    '导出EXCEL jx
    Public Shared Sub ExpExceljx(ByVal DataGridViewEXP As DataGridView, Optional ByVal FileName As String = "", Optional ByVal miniRow As Integer = 1, Optional ByVal slient As Boolean = False, Optional ByVal slient2 As Boolean = False)
        If DataGridViewEXP.RowCount < miniRow Then
            MessageBox.Show("没有记录不能导出数据", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If slient Then
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP") Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP")
            FileName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP\" & FileName.Replace("/", "-").Replace(":", "-") & ".txt"
        ElseIf slient2 Then
            If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2") Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2")
            FileName = My.Computer.FileSystem.SpecialDirectories.Desktop & "\EXP_SUP_2\" & FileName.Replace("/", "-").Replace(":", "-") & ".txt"
        Else
            Dim f As New SaveFileDialog
            If FileName.Length > 0 Then f.FileName = FileName.Replace("/", "-").Replace(":", "-")
            With f
                .AddExtension = True
                .DefaultExt = "txt"
                .Filter = "txt文件(*.txt)|*.txt"
                .Title = "文件保存到"
                If .ShowDialog = Windows.Forms.DialogResult.OK Then FileName = .FileName
            End With
        End If
        Dim Ext As String = Right(FileName, 4)
        If Ext = "" Then Exit Sub
        If Ext = ".txt" Or Ext = ".TXT" Then
            Dim fs As New FileStream(FileName, FileMode.Create)
            Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
            ' The first line is a tab followed by the current time, with no caption before it.
            sw.WriteLine(vbTab & Date.Now)
            Dim i As Integer
            Dim j As Integer
            Dim temp As String = ""
            For i = 0 To DataGridViewEXP.Columns.Count - 1
                If DataGridViewEXP.Columns(i).Visible Then
                    temp = DataGridViewEXP.Columns(i).HeaderText
                    sw.Write(temp & vbTab)
                End If
            Next
            sw.Write(vbCrLf)

            For j = 0 To DataGridViewEXP.Rows.Count - 1
                For i = 0 To DataGridViewEXP.Columns.Count - 1
                    If DataGridViewEXP.Columns(i).Visible Then
                        Try
                            ' Columns with either quantity caption are converted by CInt, which
                            ' rounds halves to even (2.5 gives 2, 3.5 gives 4). The result is
                            ' stored back into the grid cell, so the grid on screen changes too.
                            ' Values that cannot be converted are left as they are.
                            If DataGridViewEXP.Columns(i).HeaderText = "Cantidad de ventas" Or DataGridViewEXP.Columns(i).HeaderText = "销售数量" Then
                                DataGridViewEXP(i, j).Value = CInt(DataGridViewEXP(i, j).Value)
                            End If
                        Catch ex As Exception

                        End Try
                        ' The cell value converts to String implicitly. String-typed cells always
                        ' get a leading apostrophe here, unlike ExpExcel, where a flag controls
                        ' it.
                        Dim clsval As String = IIf(DataGridViewEXP(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP(i, j).Value)
                        If DataGridViewEXP(i, j).ValueType.ToString = "System.String" Then clsval = "'" & clsval
                        ' The product column breaks the tab layout. For visible columns Code,
                        ' Product and Qty, a row is written as the code and a tab, a line break,
                        ' the product, another break, then the quantity, a tab and the row's CRLF.
                        If DataGridViewEXP.Columns(i).HeaderText = "商品" Or DataGridViewEXP.Columns(i).HeaderText = "Producto" Then
                            sw.Write(vbCrLf & clsval & vbCrLf)
                        Else
                            sw.Write(clsval & vbTab)
                        End If
                    End If
                Next
                sw.Write(vbCrLf)
            Next
            sw.Close()
            fs.Close()
            If Not slient And Not slient2 Then MessageBox.Show("数据导出成功！", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Writes the grid as an HTML table saved under an .xls name; the dialog offers only .xls. When
    ''' DataGridViewEXP1 is given, that grid fills the first table (id a1) and the main grid a
    ''' second table (id a2); otherwise the main grid is the only table. atttext is inserted as-is
    ''' after &lt;body&gt;. Header captions are written as they are, while cell values pass through
    ''' HtmlEncode. Returns the path, or "" when there are too few rows or the name is not .xls.
    ''' </summary>
    Public Shared Function ExpExcelHtml(ByVal DataGridViewEXP As DataGridView, Optional ByVal FileName As String = "", Optional ByVal miniRow As Integer = 1, Optional ByVal slient As Boolean = False, Optional ByVal atttext As String = "", Optional ByVal DataGridViewEXP1 As DataGridView = Nothing) As String
        If DataGridViewEXP.RowCount < miniRow Then
            MessageBox.Show("没有记录不能导出数据", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If
        ' Silent mode writes under AppTempPath\EXP_SUP and afterwards opens the file with its
        ' associated program, while interactive mode only confirms. This is the reverse of
        ' ExpExcel, where silent exports show and open nothing.
        If slient Then
            If Not My.Computer.FileSystem.DirectoryExists(AppTempPath & "\EXP_SUP") Then My.Computer.FileSystem.CreateDirectory(AppTempPath & "\EXP_SUP")
            FileName = AppTempPath & "\EXP_SUP\" & FileName.Replace("/", "-").Replace(":", "-") & ".xls"
        Else
            Dim f As New SaveFileDialog
            If FileName.Length > 0 Then f.FileName = FileName.Replace("/", "-").Replace(":", "-")
            With f
                .AddExtension = True
                .DefaultExt = "htm"
                .Filter = "Html文件(*.xls)|*.xls"
                .Title = "文件保存到"
                If .ShowDialog = Windows.Forms.DialogResult.OK Then FileName = .FileName
            End With
        End If
        Dim Ext As String = Right(FileName, 4)
        If Ext = "" Then Return ""
        If Ext = ".xls" Or Ext = ".XLS" Then
            Dim fs As New FileStream(FileName, FileMode.Create)
            Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
            Dim i As Integer
            Dim j As Integer
            Dim temp As String = ""
            sw.Write("
                    <html>
                    <head>
                    <meta http-equiv=""content-type"" content=""application/ms-excel; charset=UTF-8""/>
                    <meta charset='UTF-8'>
                    <title>" & FileName & "</title>
                    </head>

                    <body>" & atttext & "
                    <table width='90%' border='1' id='a1' cellpadding='2' cellspacing='0'>
                    <tbody>")
            ' This <tr> opens the header row of whichever grid is written first. When a second
            ' grid follows, a new <tr> is opened for it after the first table closes.
            sw.Write("<tr>")
            If Not DataGridViewEXP1 Is Nothing Then
                For i = 0 To DataGridViewEXP1.Columns.Count - 1
                    If DataGridViewEXP1.Columns(i).Visible Then
                        temp = DataGridViewEXP1.Columns(i).HeaderText
                        sw.Write("<td>" & temp & "</td>")
                    End If
                Next
                sw.Write("</tr>")

                For j = 0 To DataGridViewEXP1.Rows.Count - 1
                    sw.Write("<tr>")
                    For i = 0 To DataGridViewEXP1.Columns.Count - 1
                        If DataGridViewEXP1.Columns(i).Visible Then
                            ' The cell value converts to String implicitly. DBNull becomes a
                            ' single space, which HtmlEncode leaves as it is.
                            Dim clsval As String = IIf(DataGridViewEXP1(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP1(i, j).Value)
                            sw.Write("<td>" & Net.WebUtility.HtmlEncode(clsval) & "</td>")
                        End If
                    Next
                    sw.Write("</tr>")
                Next
                sw.Write("</tbody>
                    </table>                 
                    ")
                sw.Write("   
                    <table width='90%' border='1'  id='a2' cellpadding='2' cellspacing='0'>
                    <tbody>")
                sw.Write("<tr>")
            End If
            For i = 0 To DataGridViewEXP.Columns.Count - 1
                If DataGridViewEXP.Columns(i).Visible Then
                    temp = DataGridViewEXP.Columns(i).HeaderText
                    sw.Write("<td>" & temp & "</td>")
                End If
            Next
            sw.Write("</tr>")

            For j = 0 To DataGridViewEXP.Rows.Count - 1
                sw.Write("<tr>")
                For i = 0 To DataGridViewEXP.Columns.Count - 1
                    If DataGridViewEXP.Columns(i).Visible Then
                        Dim clsval As String = IIf(DataGridViewEXP(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP(i, j).Value)
                        sw.Write("<td>" & Net.WebUtility.HtmlEncode(clsval) & "</td>")
                    End If
                Next
                sw.Write("</tr>")
            Next
            sw.Write("</tbody>
                    </table>
                    </body>
                    </html>
                    ")
            sw.Close()
            fs.Close()
            If Not slient Then
                MessageBox.Show("数据导出成功！", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Try
                    ' A failure to open the file, such as no program registered for the extension,
                    ' is ignored and the path is still returned.
                    Process.Start(FileName)
                Catch ex As Exception

                End Try
            End If
            Return FileName
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same layout as ExpExcelHtml but saves as .htm and omits the spreadsheet
    ''' content-type meta tag. It shares the silent folder, the optional second-grid table and the
    ''' open-after-silent-export behaviour.
    ''' </summary>
    Public Shared Function ExpHtml(ByVal DataGridViewEXP As DataGridView, Optional ByVal FileName As String = "", Optional ByVal miniRow As Integer = 1, Optional ByVal slient As Boolean = False, Optional ByVal atttext As String = "", Optional ByVal DataGridViewEXP1 As DataGridView = Nothing) As String
        If DataGridViewEXP.RowCount < miniRow Then
            MessageBox.Show("没有记录不能导出数据", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If
        If slient Then
            If Not My.Computer.FileSystem.DirectoryExists(AppTempPath & "\EXP_SUP") Then My.Computer.FileSystem.CreateDirectory(AppTempPath & "\EXP_SUP")
            FileName = AppTempPath & "\EXP_SUP\" & FileName.Replace("/", "-").Replace(":", "-") & ".htm"
        Else
            Dim f As New SaveFileDialog
            If FileName.Length > 0 Then f.FileName = FileName.Replace("/", "-").Replace(":", "-")
            With f
                .AddExtension = True
                .DefaultExt = "htm"
                .Filter = "Html文件(*.htm)|*.htm"
                .Title = "文件保存到"
                If .ShowDialog = Windows.Forms.DialogResult.OK Then FileName = .FileName
            End With
        End If
        Dim Ext As String = Right(FileName, 4)
        If Ext = "" Then Return ""
        ' Only .htm in these two spellings matches. A name typed as report.html has last four
        ' characters "html", so it returns "" and writes no file.
        If Ext = ".htm" Or Ext = ".HTM" Then
            Dim fs As New FileStream(FileName, FileMode.Create)
            Dim sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
            Dim i As Integer
            Dim j As Integer
            Dim temp As String = ""
            sw.Write("
                    <html>
                    <head>
                    <meta charset='UTF-8'>
                    <title>" & FileName & "</title>
                    </head>

                    <body>" & atttext & "
                    <table width='90%' border='1' id='a1' cellpadding='2' cellspacing='0'>
                    <tbody>")
            sw.Write("<tr>")
            If Not DataGridViewEXP1 Is Nothing Then
                For i = 0 To DataGridViewEXP1.Columns.Count - 1
                    If DataGridViewEXP1.Columns(i).Visible Then
                        temp = DataGridViewEXP1.Columns(i).HeaderText
                        sw.Write("<td>" & temp & "</td>")
                    End If
                Next
                sw.Write("</tr>")

                For j = 0 To DataGridViewEXP1.Rows.Count - 1
                    sw.Write("<tr>")
                    For i = 0 To DataGridViewEXP1.Columns.Count - 1
                        If DataGridViewEXP1.Columns(i).Visible Then
                            Dim clsval As String = IIf(DataGridViewEXP1(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP1(i, j).Value)
                            sw.Write("<td>" & Net.WebUtility.HtmlEncode(clsval) & "</td>")
                        End If
                    Next
                    sw.Write("</tr>")
                Next
                sw.Write("</tbody>
                    </table>                 
                    ")
                sw.Write("   
                    <table width='90%' border='1'  id='a2' cellpadding='2' cellspacing='0'>
                    <tbody>")
                sw.Write("<tr>")
            End If
            For i = 0 To DataGridViewEXP.Columns.Count - 1
                If DataGridViewEXP.Columns(i).Visible Then
                    temp = DataGridViewEXP.Columns(i).HeaderText
                    sw.Write("<td>" & temp & "</td>")
                End If
            Next
            sw.Write("</tr>")

            For j = 0 To DataGridViewEXP.Rows.Count - 1
                sw.Write("<tr>")
                For i = 0 To DataGridViewEXP.Columns.Count - 1
                    If DataGridViewEXP.Columns(i).Visible Then
                        Dim clsval As String = IIf(DataGridViewEXP(i, j).Value Is System.DBNull.Value, " ", DataGridViewEXP(i, j).Value)
                        sw.Write("<td>" & Net.WebUtility.HtmlEncode(clsval) & "</td>")
                    End If
                Next
                sw.Write("</tr>")
            Next
            sw.Write("</tbody>
                    </table>
                    </body>
                    </html>
                    ")
            sw.Close()
            fs.Close()
            If Not slient Then
                MessageBox.Show("数据导出成功！", "CysaLia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Try
                    Process.Start(FileName)
                Catch ex As Exception

                End Try
            End If
            Return FileName
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Runs sqlstr and saves every row to filename. Fields are separated by commas with CsvField
    ''' quoting when csv is set, or by tabs otherwise. Each field, including the last, is followed
    ''' by its separator, each row ends with a bare LF, and no header row is written. An error in a
    ''' field skips that field and is swallowed; only connection, query or file errors reach the
    ''' message box.
    ''' </summary>
    Public Shared Sub Sql2csv(ByVal sqlstr As String, ByVal filename As String, ByVal ConnectionString As String, ByVal csv As Boolean, ByVal ExpExcelCfg1 As Boolean)
        Try
            Dim sb As New StringBuilder

            Dim cmd As SqlCommand
            Dim dr As SqlDataReader
            Dim cn As New SqlConnection(ConnectionString)
            cn.Open()
            cmd = New SqlCommand(sqlstr, cn)
            dr = cmd.ExecuteReader
            While dr.Read
                Try
                    For i As Integer = 0 To dr.FieldCount - 1
                        Try
                            ' The CLR type name selects the case, but only the String case changes
                            ' output. With ExpExcelCfg1 set, the value gets a leading apostrophe
                            ' before CSV quoting, so a,b is written as "'a,b" with the quotes.
                            Dim fieldtype As Object = dr.GetFieldType(i).Name
                            Dim fieldvalue As Object = Nothing
                            Dim fieldname As Object = ""
                            ' A DBNull leaves fieldvalue as Nothing, which concatenates as an
                            ' empty string, so a null field is written as just its separator.
                            If Not dr.IsDBNull(i) Then fieldvalue = dr.GetValue(i)
                            fieldname = dr.GetName(i)

                            Select Case fieldtype
                                Case "String"
                                    fieldtype = DbType.String
                                    If ExpExcelCfg1 Then fieldvalue = "'" & fieldvalue
                                Case "Int16"
                                    fieldtype = DbType.Int16
                                Case "Int32"
                                    fieldtype = DbType.Int32
                                Case "Int64"
                                    fieldtype = DbType.Int64
                                Case "UInt16"
                                    fieldtype = DbType.UInt16
                                Case "UInt32"
                                    fieldtype = DbType.UInt32
                                Case "UInt64"
                                    fieldtype = DbType.UInt64
                                Case "Double"
                                    fieldtype = DbType.Double
                                Case "Decimal"
                                    fieldtype = DbType.Decimal
                                Case "DateTime"
                                    fieldtype = DbType.DateTime
                                Case "Boolean"
                                    fieldtype = DbType.Boolean
                                Case "Single"
                                    fieldtype = DbType.Single
                                Case Else
                                    fieldtype = DbType.Object
                            End Select
                            ' Appending "" turns Nothing into an empty string before CsvField.
                            ' Non-string values use their current-culture ToString.
                            If csv Then fieldvalue = CsvField(fieldvalue & "")
                            sb.Append(fieldvalue & IIf(csv, ",", vbTab))
                        Catch ex As Exception
                        End Try
                    Next
                    sb.Append(vbLf)
                Catch ex As Exception
                End Try
            End While

            ' The file is emptied first, then written and read back until its text equals the
            ' built content. With no rows the content is empty, and the truncated file already
            ' matches.
            My.Computer.FileSystem.WriteAllText(filename, "", False)
            While My.Computer.FileSystem.ReadAllText(filename) <> sb.ToString
                My.Computer.FileSystem.WriteAllText(filename, sb.ToString, False)
            End While

            cn.Close()
            cn.Dispose()
            MsgBox("ok")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an Italian FatturaElettronica (version FPR12) for one order and saves it as
    ''' Desktop\XML\&lt;company country&gt;&lt;company tax number&gt;_&lt;FacturaID&gt;.xml,
    ''' returning that path. It returns "" after showing a message when customer data is missing, a
    ''' check fails, a calculation query fails, or the text does not parse as XML. 公司信息 must hold at
    ''' least twelve entries, indexes 0 to 11, in the order read below; a shorter array throws and
    ''' is reported by the outer Catch.
    ''' </summary>
    Public Shared Function 意大利导出XML(ByVal OrderID As String, ByVal ConnectionString As String, ByVal MyTaxCalcForce2Dits As Boolean, ByVal 公司信息() As String) As String
        'TD01   发票
        'TD04   NC 如果交易金额为负值（见意大利官方文件）
        'TD05   借项单 当销售发票需要贷记已知公司时（意大利官方文件：“借项通知“TD05
        'TD06   贷项通知 费用转担通知
        Try

            Dim ds As New DataSet

            Dim stemp As String = ""
            Dim s0 As String = vbCrLf & "<q1:FatturaElettronica versione=""FPR12"" xmlns:q1=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"">" & vbCrLf
            Dim s1 As String = vbCrLf & "  <FatturaElettronicaHeader>"
            Dim 公司名 As String = 公司信息(0)
            Dim 公司税号 As String = 公司信息(1)
            Dim 公司Vat号 As String = 公司信息(2)
            Dim 公司地址 As String = 公司信息(3)
            Dim 公司邮编 As String = 公司信息(4)
            Dim 公司城市 As String = 公司信息(5)
            Dim 公司省 As String = 公司信息(6)
            Dim 公司国家编号 As String = 公司信息(7)
            Dim 公司Tel As String = 公司信息(8)
            Dim 公司Email As String = 公司信息(9)
            Dim 公司向政府的编号 As String = 公司信息(10)
            Dim 公司私人编号 As String = 公司信息(11)
            ' Fallbacks: the transmitter code defaults to the company tax number, the e-mail
            ' contact defaults to the phone, and the company country defaults to IT.
            If 公司向政府的编号.Length = 0 Then 公司向政府的编号 = 公司税号
            If 公司Email.Length = 0 Then 公司Email = 公司Tel
            If 公司国家编号.Length = 0 Then 公司国家编号 = "IT"
            Dim 交换的国家编号 As String = "IT"
            ' FacturaID is used as ProgressivoInvio, as the invoice Numero and in the file name. A
            ' missing value yields "", and the file name then ends in an underscore.
            Dim 交换编号 As String = QueryOrderValue("SELECT FacturaID FROM Orders WHERE OrderID = @OrderID", OrderID, ConnectionString)
            Dim FormatoTrasmissione As String = "FPR12"
            Dim 公司PaeseRegime As String = "RF01"

            ' These are only starting values: when the customer query finds no row or throws, the
            ' export stops below.
            Dim 客户已读 As Boolean = False
            Dim 客户姓名 As String = "ESEMPIO S.R.L."
            Dim 客户税号 As String = "00000000000"
            Dim 客户税号2 As String = ""
            Dim CodiceDestinatario As String = "XXXXXXX"
            Dim 客户地址 As String = "VIA ESEMPIO 1"
            Dim 客户邮编 As String = "00100"
            Dim 客户城市 As String = "ROMA"
            Dim 客户省 As String = "RM"
            Dim 客户国家编号 As String = "IT"
            Dim PECDestinatario As String = ""
            Dim qry As String
            ' The subquery finds the order's customer, and TOP 1 limits the loop to one row. A
            ' non-null field1 replaces Region as the province. TaxNumberAtt supplies the recipient
            ' code and emailAtt the PEC address that are checked below.
            qry = "SELECT top 1 CompanyName,TaxNumber,TaxNumber2,TaxNumberAtt,emailAtt,Address,PostalCode,City, case when  field1 is null then Region else field1 end as Region, Country,Phone FROM Customers where CustomerID=(SELECT CustomerID FROM Orders where OrderID=@OrderID)"
            Dim MyCommand5 As New SqlCommand
            Dim Conn5 = New SqlConnection(ConnectionString)
            Try

                Conn5.Open()
                MyCommand5.Connection = Conn5
                MyCommand5.CommandText = qry
                MyCommand5.Parameters.AddWithValue("@OrderID", OrderID)
                Dim reader As SqlDataReader
                reader = MyCommand5.ExecuteReader()

                While (reader.Read())
                    客户已读 = True
                    客户姓名 = reader("CompanyName").ToString
                    客户税号 = reader("TaxNumber").ToString
                    客户税号2 = reader("TaxNumber2").ToString
                    CodiceDestinatario = reader("TaxNumberAtt").ToString.ToUpper
                    PECDestinatario = reader("emailAtt").ToString
                    客户地址 = reader("Address").ToString
                    客户邮编 = reader("PostalCode").ToString
                    客户城市 = reader("City").ToString.ToUpper
                    客户省 = reader("Region").ToString.ToUpper
                    客户国家编号 = reader("Country").ToString.ToUpper
                End While
                reader.Close()
                Conn5.Close()
            Catch
            End Try
            ' An exception while reading is swallowed above, so it produces this same message as a
            ' customer that was not found.
            If Not 客户已读 Then
                MsgBox("导出XML出现错误： 找不到单据的客户资料,请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If

            If 客户国家编号.Length = 0 Then 客户国家编号 = "IT"

            Dim 发票类型 As String = "TD01"
            Dim 开票日期 As String = QueryOrderValue("SELECT CONVERT(VARCHAR(10), OrderDate, 121) FROM Orders WHERE OrderID = @OrderID", OrderID, ConnectionString)
            Dim 商品品目数 As String = QueryOrderValue("SELECT count(*) FROM [Order Details] WHERE OrderID = @OrderID", OrderID, ConnectionString)
            Dim 商品合计数量 As String = QueryOrderValue("SELECT cast(sum(Quantity) as int) FROM [Order Details] WHERE OrderID = @OrderID", OrderID, ConnectionString)
            Dim 支付条件 As String = "TP02"
            Dim 支付方式 As String = "MP01"
            支付方式 = QueryOrderValue("SELECT PayMode FROM Orders WHERE OrderID = @OrderID", OrderID, ConnectionString)
            ' PayMode is matched by substring and the first match wins. Text containing Dinero.
            ' gives MP01, Prepago. gives MP05, VISA. gives MP02, and anything else, including an
            ' empty value, gives MP01. So "Dinero.VISA." gives MP01.
            If 支付方式.IndexOf("Dinero.") >= 0 Then
                支付方式 = "MP01"
            ElseIf 支付方式.IndexOf("Prepago.") >= 0 Then
                支付方式 = "MP05"
            ElseIf 支付方式.IndexOf("VISA.") >= 0 Then
                支付方式 = "MP02"
            Else
                支付方式 = "MP01"
            End If
            '如果客户税号或者税号2长度不对，则提示错误
            If 客户税号.Length > 28 OrElse 客户税号2.Length > 28 Then
                ' The checks run in this order and stop at the first failure. Each message title
                ' names the order and the invoice number.
                MsgBox("导出XML出现错误： 客户税号 或 客户税号2 长度大于28,请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If
            '如果客户省份不是2位，则提示错误
            If 客户省.Length <> 2 Then
                MsgBox("导出XML出现错误： 客户省份代码应为两位大写字母,请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If
            '如果客户CodiceDestinatario 和 PECDestinatario 都是空白信息，则提示错误
            If CodiceDestinatario.Length = 0 AndAlso PECDestinatario.Length = 0 Then
                MsgBox("导出XML出现错误： 客户SDI交换编号 和 客户PEC邮箱 都为空,请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return "" '如果客户没有E-invoice编号，则返回空！！！！否则导出XML错误！
            End If

            '如果客户CodiceDestinatario 疑是PEC邮箱地址或长度不对，则提示错误
            If CodiceDestinatario.IndexOf(".") >= 0 OrElse CodiceDestinatario.Length > 7 Then
                MsgBox("导出XML出现错误： 客户SDI交换编号检测到疑是PEC邮箱地址 或 SDI交换编号长度不对，请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If
            '如果客户税号2 长度不对，则提示错误
            If 客户税号2.Length > 0 AndAlso 客户税号2.Length <> 11 AndAlso 客户税号2.Length <> 16 Then
                ' Length is measured before spaces are stripped for output, so eleven digits with
                ' one space inside (twelve characters) fail.
                MsgBox("导出XML出现错误： 客户税号2 应该为11或者16位请检查资料并更正！", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If


            ' The due date is the order date itself, so DataScadenzaPagamento always equals the
            ' invoice Data.
            Dim 截止付款日期 As String = QueryOrderValue("SELECT CONVERT(VARCHAR(10), OrderDate, 121) FROM Orders WHERE OrderID = @OrderID", OrderID, ConnectionString)
            ' Subtotal, cast to two decimals and formatted in the invariant culture, is used for
            ' both ImportoTotaleDocumento and ImportoPagamento unless the flag below replaces it.
            Dim 付款金额 As String = QueryOrderValue("SELECT cast(Subtotal as decimal(18,2)) FROM Orders WHERE OrderID = @OrderID", OrderID, ConnectionString)

            ' With MyTaxCalcForce2Dits the total is rebuilt like the DatiRiepilogo rows: for each
            ' tax rate, the rounded taxable sum plus its separately rounded tax. The header total
            ' then equals the sum of the summary lines; for example, taxable 100.00 at rate 0.22
            ' gives 100.00 + 22.00 = 122.00.
            If MyTaxCalcForce2Dits Then
                '相当负数税金的计算
                付款金额 = QueryOrderValue("select sum(Total)  from (" & vbCrLf & "SELECT   " & vbCrLf & " cast(sum(case when PriceBase=0 then 0 else cast(PriceBase/Quantity/(100-Discount)*100 as decimal(18,2)) end*Quantity*((100-Discount)/100) ) as decimal(18,2)) + " & vbCrLf & "cast(sum(case when PriceBase=0 then 0 else cast(PriceBase/Quantity/(100-Discount)*100 as decimal(18,2)) end*Quantity*((100-Discount)/100) )*Tax as decimal(18,2))  as Total" & vbCrLf & "FROM     [Order Details]" & vbCrLf & "WHERE   OrderID = @OrderID " & vbCrLf & "group by Tax" & vbCrLf & ") as a", OrderID, ConnectionString)
            End If

            ' When CodiceDestinatario is empty, the code 0000000 is written together with
            ' PECDestinatario; otherwise only the code is written. The earlier checks ensure that
            ' one of the two is present.
            Dim 发送者信息 As String = vbCrLf & "    <DatiTrasmissione>
      <IdTrasmittente>
        <IdPaese>" & 交换的国家编号.Replace(" ", "") & "</IdPaese>
        <IdCodice>" & 公司向政府的编号.Replace(" ", "") & "</IdCodice>
      </IdTrasmittente>
      <ProgressivoInvio>" & 交换编号 & "</ProgressivoInvio>
      <FormatoTrasmissione>" & FormatoTrasmissione & "</FormatoTrasmissione>
      " & IIf(CodiceDestinatario.Length = 0, "<CodiceDestinatario>0000000</CodiceDestinatario>
        <PECDestinatario>" & PECDestinatario.Replace(" ", "") & "</PECDestinatario>", "<CodiceDestinatario>" & CodiceDestinatario.Replace(" ", "") & "</CodiceDestinatario>") & "
    </DatiTrasmissione>"

            ' CodiceFiscale is the private number when one is given, else the tax number. Spaces
            ' are removed from country codes, tax numbers and province, and slashes in the address
            ' become commas.
            Dim 出票者信息 As String = vbCrLf & "    <CedentePrestatore>
      <DatiAnagrafici>
        <IdFiscaleIVA>
          <IdPaese>" & 公司国家编号.Replace(" ", "") & "</IdPaese>
          <IdCodice>" & 公司税号.Replace(" ", "") & "</IdCodice>
        </IdFiscaleIVA>
        <CodiceFiscale>" & IIf(公司私人编号.Length > 0, 公司私人编号.Replace(" ", ""), 公司税号.Replace(" ", "")) & "</CodiceFiscale>
        <Anagrafica>
          <Denominazione>" & 公司名 & "</Denominazione>
        </Anagrafica>
        <RegimeFiscale>" & 公司PaeseRegime & "</RegimeFiscale>
      </DatiAnagrafici>
      <Sede>
        <Indirizzo>" & 公司地址.Replace("/", ",") & "</Indirizzo>
        <CAP>" & 公司邮编 & "</CAP>
        <Comune>" & 公司城市 & "</Comune>
        <Provincia>" & 公司省.Replace(" ", "") & "</Provincia>
        <Nazione>" & 公司国家编号.Replace(" ", "") & "</Nazione>
      </Sede>
      <Contatti>
        <Email>" & 公司Email & "</Email>
      </Contatti>
    </CedentePrestatore>"

            ' The customer's CodiceFiscale element is emitted only when TaxNumber2 is non-empty.
            Dim 购买者信息 As String = vbCrLf & "    <CessionarioCommittente>
      <DatiAnagrafici>
        <IdFiscaleIVA>
          <IdPaese>" & 客户国家编号.Replace(" ", "") & "</IdPaese>
          <IdCodice>" & 客户税号.Replace(" ", "") & "</IdCodice>
        </IdFiscaleIVA>
          " & IIf(客户税号2.Length > 0, "<CodiceFiscale>" & 客户税号2.Replace(" ", "") & "</CodiceFiscale>", "") & "
        <Anagrafica>
          <Denominazione>" & 客户姓名 & "</Denominazione>
        </Anagrafica>
      </DatiAnagrafici>
      <Sede>
        <Indirizzo>" & 客户地址.Replace("/", ",") & "</Indirizzo>
        <CAP>" & 客户邮编 & "</CAP>
        <Comune>" & 客户城市 & "</Comune>
        <Provincia>" & 客户省.Replace(" ", "") & "</Provincia>
        <Nazione>" & 客户国家编号.Replace(" ", "") & "</Nazione>
      </Sede>
    </CessionarioCommittente>"

            Dim s0End As String = vbCrLf & "  </FatturaElettronicaHeader>"

            ' The header is assembled in element order: transmission data, then seller, then
            ' buyer.
            Dim s1End As String = s1 & 发送者信息 & 出票者信息 & 购买者信息 & s0End

            Dim s2 As String = vbCrLf & "  <FatturaElettronicaBody>"

            'DatiGenerali/DatiGeneraliDocumento
            Dim s3 As String = vbCrLf & "    <DatiGenerali>"
            Dim s4 As String = vbCrLf & "      <DatiGeneraliDocumento>
        <TipoDocumento>" & 发票类型 & "</TipoDocumento>
        <Divisa>EUR</Divisa>
        <Data>" & 开票日期 & "</Data>
        <Numero>" & 交换编号 & "</Numero>
        <ImportoTotaleDocumento>" & 付款金额 & "</ImportoTotaleDocumento>
      </DatiGeneraliDocumento>"
            Dim s4_1 As String = vbCrLf & "      <DatiOrdineAcquisto>
        <RiferimentoNumeroLinea>" & 商品品目数 & "</RiferimentoNumeroLinea>
        <IdDocumento>" & 交换编号 & "</IdDocumento>
        <NumItem>" & 商品合计数量 & "</NumItem>
      </DatiOrdineAcquisto>"
            Dim s4_2 As String = vbCrLf & "      <DatiContratto>
        <RiferimentoNumeroLinea>1</RiferimentoNumeroLinea>
        <IdDocumento>123</IdDocumento>
        <Data>2012-09-01</Data>
        <NumItem>5</NumItem>
        <CodiceCUP>123abc</CodiceCUP>
        <CodiceCIG>456def</CodiceCIG>
      </DatiContratto>"
            Dim s4_3 As String = vbCrLf & "      <DatiTrasporto>
        <DatiAnagraficiVettore>
          <IdFiscaleIVA>
            <IdPaese>IT</IdPaese>
            <IdCodice>24681012141</IdCodice>
          </IdFiscaleIVA>
          <Anagrafica>
            <Denominazione>Trasporto spa</Denominazione>
          </Anagrafica>
        </DatiAnagraficiVettore>
        <DataOraConsegna>2012-10-22T16:46:12.000+02:00</DataOraConsegna>
      </DatiTrasporto>"
            Dim s3_1 As String = vbCrLf & "    </DatiGenerali>"

            Dim s5 As String = vbCrLf & "    <DatiBeniServizi>"
            Dim s5_1 As String = vbCrLf & "    </DatiBeniServizi>"

            Dim s6 As String = vbCrLf & "    <DatiPagamento>"
            Dim s7 As String = vbCrLf & "      <CondizioniPagamento>" & 支付条件 & "</CondizioniPagamento>
      <DettaglioPagamento>
        <ModalitaPagamento>" & 支付方式 & "</ModalitaPagamento>
        <DataScadenzaPagamento>" & 截止付款日期 & "</DataScadenzaPagamento>
        <ImportoPagamento>" & 付款金额 & "</ImportoPagamento>
      </DettaglioPagamento>"
            Dim s6_1 As String = vbCrLf & "    </DatiPagamento>"

            Dim s2_2 As String = vbCrLf & "  </FatturaElettronicaBody>" 'FatturaElettronicaBody
            Dim s0_2 As String = vbCrLf & "</q1:FatturaElettronica>" & vbCrLf
            '---------------------------------------CabBody

            '5  DatiBeniServizi
            ds = New DataSet With {.DataSetName = "DatiBeniServizi"}
            ' The line query returns one row per order detail, numbered by ID, with the
            ' description passed through a database function and the quantity made positive. In
            ' decimal arithmetic the unit price is rebuilt as
            ' PriceBase/|Quantity|/(100-Discount)*100, rounded to two decimals, so PriceBase 90,
            ' Quantity 1 and Discount 10 gives 100.00. PrezzoTotale applies the discount to that
            ' price with the signed Quantity, giving 90.00 here. Lines with PriceBase 0 get zero
            ' price, discount and total.
            qry = "SELECT   row_number() over(order by [Order Details].ID) AS NumeroLinea, " & vbCrLf & "  dbo.fun_del_chinese(ProductName) AS Descrizione,  " & vbCrLf & "  cast(abs(Quantity) as decimal(18,2)) AS Quantita, " & vbCrLf & "  case when PriceBase=0 then 0 else cast(PriceBase/abs(Quantity)/(100-Discount)*100 as decimal(18,2)) end AS PrezzoUnitario, " & vbCrLf & "  case when PriceBase=0 then 0 else cast(Discount as decimal(18,2)) end as Percentuale, " & vbCrLf & "  case when PriceBase=0 then 0 else cast(case when PriceBase=0 then 0 else cast(PriceBase/Quantity/(100-Discount)*100 as decimal(18,2)) end*Quantity*((100-Discount)/100) as decimal(18,2)) end AS PrezzoTotale, " & vbCrLf & "  cast(Tax*100 as decimal(18,2)) AS AliquotaIVA    " & vbCrLf & "FROM      [Order Details]" & vbCrLf & "WHERE   OrderID = @OrderID"
            Dim dsTemp As DataSet = GetOrderDataSet(qry, OrderID, ConnectionString)
            If dsTemp Is Nothing Then
                MsgBox("导出XML出现错误： 发票内容计算有误", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If
            ' In WriteXml output the DataSet name DatiBeniServizi becomes the wrapping element and
            ' each table name becomes a row element, so each detail row turns into a
            ' DettaglioLinee element with one child per column.
            dsTemp.Tables(0).TableName = "DettaglioLinee"
            ds.Tables.Add(dsTemp.Tables(0).Copy())

            '8  DatiRiepilogo
            qry = "SELECT   " & vbCrLf & "cast(Tax*100 as decimal(18,2)) as AliquotaIVA," & vbCrLf & "cast(sum(case when PriceBase=0 then 0 else cast(PriceBase/Quantity/(100-Discount)*100 as decimal(18,2)) end*Quantity*((100-Discount)/100) ) as decimal(18,2)) as ImponibileImporto," & vbCrLf & "cast(sum(case when PriceBase=0 then 0 else cast(PriceBase/Quantity/(100-Discount)*100 as decimal(18,2)) end*Quantity*((100-Discount)/100) )*Tax as decimal(18,2)) as Imposta," & vbCrLf & "'I' as EsigibilitaIVA  " & vbCrLf & "FROM     [Order Details]" & vbCrLf & "WHERE   OrderID = @OrderID" & vbCrLf & "group by Tax"
            dsTemp = GetOrderDataSet(qry, OrderID, ConnectionString)
            If dsTemp Is Nothing Then
                MsgBox("导出XML出现错误： 发票合计计算有误", MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID & " 发票号 ：" & 交换编号)
                Return ""
            End If
            dsTemp.Tables(0).TableName = "DatiRiepilogo"
            ds.Tables.Add(dsTemp.Tables(0).Copy())

            Dim sw_xml As New StringWriter()
            ds.WriteXml(sw_xml)
            ' The serialized body is post-processed as plain text: a zero discount is removed
            ' entirely, and every remaining Percentuale is wrapped in a ScontoMaggiorazione
            ' element with Tipo SC.
            Dim bodyXmlStr As String = sw_xml.ToString.Replace("<Percentuale>0.00</Percentuale>", "").Replace("<Percentuale>", "<ScontoMaggiorazione><Tipo>SC</Tipo><Percentuale>").Replace("</Percentuale>", "</Percentuale></ScontoMaggiorazione>")
            sw_xml.Close()

            Dim s4S As String = s3 & s4 & s3_1
            Dim s6S As String = s6 & s7 & s6_1
            ' Ampersands in the concatenated text are escaped so LoadXml can parse it; the body
            ' from WriteXml is escaped already. Full-width commas become ASCII commas.
            Dim s2S As String = (s2 & s4S).Replace("&", "&amp;") & bodyXmlStr & s6S & s2_2
            stemp = (s0 & s1End).Replace("&", "&amp;") & s2S & s0_2
            stemp = stemp.Replace("，", ",")
            Dim doc As New XmlDocument()
            ' With no resolver set, loading never fetches external resources.
            doc.XmlResolver = Nothing
            Dim dec As XmlNode = doc.CreateXmlDeclaration("1.0", Nothing, Nothing)
            ' LoadXml rejects text that is not well-formed, such as a name containing <. This ends
            ' in the outer Catch before any file is written.
            doc.LoadXml(stemp)

            Dim WriteFullFileNameAndPath As String = 公司国家编号 & 公司税号 & "_" & 交换编号
            Try
                ' Folder creation errors are ignored here. A missing folder then makes Save fail,
                ' and the outer Catch reports it.
                If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Desktop & "\XML") Then My.Computer.FileSystem.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Desktop & "\XML")
            Catch

            End Try
            WriteFullFileNameAndPath = String.Format(My.Computer.FileSystem.SpecialDirectories.Desktop & "\XML\" & WriteFullFileNameAndPath & ".xml")
            ' Save overwrites an existing file with the same name, so exporting the same invoice
            ' number again replaces the earlier file.
            doc.Save(WriteFullFileNameAndPath)

            Return WriteFullFileNameAndPath

        Catch ex As Exception
            MsgBox("导出XML出现错误： " & ex.Message, MsgBoxStyle.Exclamation, "导出XML 流水号：" & OrderID)
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>A .csv field: a value holding a comma, quote or line break is quoted, its quotes doubled, so it stays one field.</summary>
    Private Shared Function CsvField(ByVal value As String) As String
        ' Comma, quote, CR and LF are each checked on their own. He said "hi", ok becomes "He said
        ' ""hi"", ok", while abc is returned unchanged.
        Return If(value.IndexOfAny(("," & """" & vbCrLf).ToCharArray) <> -1, """" & value.Replace("""", """""") & """", value)
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text, or "" when there is no row, the value is
    ''' NULL or anything fails, so callers cannot tell an error from a missing value. Each call
    ''' opens its own connection. The invariant culture keeps a decimal point, so a decimal(18,2)
    ''' value of 122.5 comes back as 122.50 on any locale.
    ''' </summary>
    Private Shared Function QueryOrderValue(ByVal sql As String, ByVal OrderID As String, ByVal ConnectionString As String) As String
        Try
            Using cn As New SqlConnection(ConnectionString)
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@OrderID", OrderID)
                    cn.Open()
                    Dim o As Object = cmd.ExecuteScalar()
                    If o Is Nothing OrElse o Is DBNull.Value Then Return ""
                    Return Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function GetOrderDataSet(ByVal sql As String, ByVal OrderID As String, ByVal ConnectionString As String) As DataSet
        Try
            Using cn As New SqlConnection(ConnectionString)
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@OrderID", OrderID)
                    Using da As New SqlDataAdapter(cmd)
                        Dim result As New DataSet
                        da.Fill(result)
                        Return result
                    End Using
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Class
