Imports DORVOLIO

Public Class JobsTests
    ''' <summary>
    ''' This is the PDF text operator for the first order line, and its presence shows the detail
    ''' lines were printed.
    ''' </summary>
    Private Const Lines As String = "(Cafe molido) Tj"

    <Fact>
    Public Sub C1_StartWithAConfigurationPrintsThatOrder()
        Dim cs = NewDatabase(), id = StoreOrder(cs)
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(FormExtFuns).Assembly.Location), "FormExtFuns.exe")
        ' The configuration is passed as the executable's single argument, with its quotes escaped
        ' so the JSON survives the command line.
        Using p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & Cfg(cs, id).Replace("""", "\""") & """") With {.UseShellExecute = False})
            Try
                ' The process keeps running after it prints, so it is killed once the PDF holds
                ' the line text or the wait times out.
                WaitFor(Function() File.Exists(Pdf(id)) AndAlso PdfText(Pdf(id)).Contains(Lines), "the PDF")
            Finally
                p.Kill()
            End Try
        End Using
        Dim text = PdfText(Pdf(id))
        Assert.Contains("(Bar Pepe) Tj", text)
        Assert.Contains("(Te verde) Tj", text)
        Assert.Contains("(2.5) Tj", text)
    End Sub

    <Fact>
    Public Sub C2_PrintServerTakesTheOldestTask()
        Dim cs = NewDatabase(), id = StoreOrder(cs)
        ' The print task is stored before an unrelated one, and both must end up with Code 'done'.
        Scalar(cs, "insert into TaskList (Task) values ('print=" & id & "')")
        Scalar(cs, "insert into TaskList (Task) values ('hello')")
        Using f = Open(Cfg(cs))
            f.CheckBoxPDF.Checked = True
            ' The first click starts the server and the second stops it, and the status label
            ' shows each state.
            f.Button打印服务器.PerformClick()
            Assert.Equal("启动", f.Label服务状态.Text)
            WaitFor(Function() f.Label服务状态.Text = "收到请求", "the second task")
            f.Button打印服务器.PerformClick()
            Assert.Equal("停止", f.Label服务状态.Text)
            ' The PDF may still be written after the stop, so it is awaited separately. A single
            ' file in the folder shows the other task produced none.
            WaitFor(Function() File.Exists(Pdf(id)) AndAlso PdfText(Pdf(id)).Contains(Lines), "the PDF")
            Assert.Equal("2", Scalar(cs, "select count(*) from TaskList where Code = 'done'"))
            Assert.Single(Directory.GetFiles(PdfFolder))
        End Using
    End Sub

    <Fact>
    Public Sub C3_ReprintUsesTheCurrentConfiguration()
        Dim cs = NewDatabase(), id = StoreOrder(cs)
        Using f = Open("")
            ' Reprint reads the text box, not the saved configuration, which was opened empty.
            f.txtCFG.Text = Cfg(cs, id)
            f.btnReprint.PerformClick()
            Assert.Contains(Lines, PdfText(Pdf(id)))
        End Using
    End Sub

    <Fact>
    Public Sub C4_BatchOnThePoolEndsWithTheSummary()
        Dim cs = NewDatabase(), ids = {StoreOrder(cs), StoreOrder(cs)}
        Using f = Open(Cfg(cs))
            f.CheckBoxPDF.Checked = True
            f.btnTest102.PerformClick()
            ' The batch runs on pool threads, so the summary box is awaited rather than checked
            ' right after the click.
            WaitFor(Function() Boxes.Contains("系统提示|批量打印完成"), "the summary")
            ' The log ends with the summary and a clock time with milliseconds.
            Assert.Matches("批量打印完成:\d\d:\d\d:\d\d\.\d\d\d$", f.txtLog.Text)
            ' An absent order is logged without stopping the batch, and the bar counts only the
            ' two printed orders.
            Assert.Contains("单号 3 不存在", f.txtLog.Text)
            Assert.Equal(2, f.ProgressBar1.Value)
            Assert.All(ids, Sub(id) Assert.Contains(Lines, PdfText(Pdf(id))))
        End Using
    End Sub

    <Fact>
    Public Sub C4_OneByOneEndsWithTheSummaryWhenTheLastOrderIsMissing()
        Dim cs = NewDatabase(), id = StoreOrder(cs)
        Using f = Open(Cfg(cs))
            ' This run finishes within the click, so the summary box has already been answered
            ' when PerformClick returns.
            f.btnTest100.PerformClick()
            Assert.Equal({"系统提示|批量打印完成"}, Boxes)
            ' Even when the last order is absent, the summary still appears, and progress counts
            ' the one existing order.
            Assert.Contains("单号 50 不存在", f.txtLog.Text)
            Assert.Equal(1, f.ProgressBar1.Value)
        End Using
    End Sub

    <Fact>
    Public Sub C4_AnOrderThatCannotPrintIsRetriedOnceAndTheBatchEnds()
        Dim cs = NewDatabase(), id = StoreOrder(cs)
        Using f = Open(Cfg(cs))
            ' A plain file where the PDF folder belongs makes saving fail, which drives the retry
            ' path.
            File.WriteAllText(PdfFolder, "")
            f.CheckBoxPDF.Checked = True
            f.btnTest101.PerformClick()
            WaitFor(Function() Boxes.Contains("系统提示|批量打印完成"), "the summary")
            ' The failing order is retried once and counted as not printed, and the batch still
            ' ends.
            Assert.Contains("任务重试1/50", f.txtLog.Text)
            Assert.Equal(0, f.ProgressBar1.Value)
            File.Delete(PdfFolder)
        End Using
    End Sub

    <Fact>
    Public Sub C5_DebugSwitchIsKept()
        Using f = Open("")
            ' Each click flips the button text and stores the flag, and Reload reads it back from
            ' the settings file.
            Assert.Equal("生产", f.btnDebugMode.Text)
            f.btnDebugMode.PerformClick()
            Assert.Equal("调试", f.btnDebugMode.Text)
            DORVOLIO.My.MySettings.Default.Reload()
            Assert.True(DORVOLIO.My.MySettings.Default.debug)
            f.btnDebugMode.PerformClick()
            DORVOLIO.My.MySettings.Default.Reload()
            Assert.False(DORVOLIO.My.MySettings.Default.debug)
        End Using
    End Sub

    <Fact>
    Public Sub C6_TrayMenuAndPdfFolder()
        Using f = Open("")
            ' The tray menu hides and shows the form without disposing it.
            f.隐藏ToolStripMenuItem.PerformClick()
            Assert.False(f.Visible)
            f.显示界面ToolStripMenuItem.PerformClick()
            Assert.True(f.Visible)
            ' Mono here opens no folder (its shell-open never falls back to xdg-open) but runs an executable:
            ' one standing where the folder is records that it was opened.
            Dim opened = Path.Combine(Root, "opened.txt")
            ' The script writes its own path, so the read-back proves the folder path itself was
            ' launched.
            File.WriteAllText(PdfFolder, "#!/bin/sh" & vbLf & "echo ""$0"" > """ & opened & """" & vbLf)
            Process.Start("chmod", "+x " & PdfFolder).WaitForExit()
            f.ButtonPDF文件夹.PerformClick()
            WaitFor(Function() File.Exists(opened), "the PDF folder to open")
            Assert.Equal(PdfFolder, File.ReadAllText(opened).Trim())
            File.Delete(PdfFolder)
            ' Exit disposes the form before the Using block does.
            f.退出ToolStripMenuItem.PerformClick()
            Assert.True(f.IsDisposed)
        End Using
    End Sub
End Class
