' Runs a polling print service and a batch print test from one form. A timer reads the oldest
' unfinished row of TaskList, splits its Task text on "=", passes the parts to selectWebFun on the
' UI thread, then marks the row done. Load may start that timer, and a command-line argument is
' taken as a configuration and printed on a background thread. The test buttons print orders 1 to
' 50 in one of three threading modes. Each finished order is counted with Interlocked, and the
' last one stops the stopwatch and shows the summary.
Imports System.Data.SqlClient
Imports System.Threading
Imports DORVOLIO.vb

Public Class FormExtFuns
    ''' <summary>
    ''' Baseline color, captured at load, that the timer tick alternates with green as a heartbeat.
    ''' </summary>
    Dim lbStatus_BackColor As Color
    Private stopwatch1 As New Stopwatch
    Private Delegate Sub initDelegate()
    Private Delegate Sub 信息Delegate(txt)
    ''' <summary>
    ''' Size of the current test batch; it and the finished count are reset to 0 once the last order
    ''' is counted.
    ''' </summary>
    Dim ThreadRowCount As Integer = 0
    Dim ThreadRowCountCompleted As Integer = 0
    ''' <summary>
    ''' Raised by a worker after each successfully printed order; load wires it to ThreadCompletedQ.
    ''' </summary>
    Private Event Completed As EventHandler
    Dim LoadFinish As Boolean = False

    Private Sub Button打印服务器_Click(sender As Object, e As EventArgs) Handles Button打印服务器.Click
        打印服务器()
    End Sub
    ''' <summary>
    ''' The timer is the whole service, so toggling it starts or stops polling, and the label shows
    ''' the new state.
    ''' </summary>
    Private Sub 打印服务器()
        If TimerChkWebPrint.Enabled Then
            TimerChkWebPrint.Enabled = False
            Label服务状态.Text = "停止"
        Else
            TimerChkWebPrint.Enabled = True
            Label服务状态.Text = "启动"
        End If
    End Sub
    Delegate Sub selectWebFunGetBack(args1() As String)
    ''' <summary>
    ''' Runs itself again through Invoke when called off the UI thread. args1 holds the Task text
    ''' split on "=": one part only reports a request, otherwise part 0 is the command and part 1
    ''' its argument. Only "print" starts printing; the other commands only set the label. For
    ''' "print=10248", printArgs becomes {"10248", "True"} when the PDF box is checked.
    ''' </summary>
    Private Sub selectWebFun(args1() As String)
        If (Label服务状态.InvokeRequired) Then
            Dim d As New selectWebFunGetBack(AddressOf selectWebFun)
            Me.Invoke(d, New Object() {args1})
        Else
            If args1.Length = 1 Then
                Label服务状态.Text = "收到请求"
            Else
                Select Case args1(0)
                    Case "print"
                        Try
                            NotifyIcon1.Icon = My.Resources.Flower___Ice_24651
                            手撸控件.获取设置(My.Settings.cfgs)
                            Dim printArgs(1) As String
                            printArgs(0) = args1(1)
                            printArgs(1) = CheckBoxPDF.Checked
                            ' Printing runs on a background thread so the timer tick and the UI
                            ' are not held while it works.
                            Dim printThread As New Thread(AddressOf 手撸控件.打印)
                            printThread.IsBackground = True '设置为后台线程，主线程关闭则后台也跟着关闭
                            printThread.Start(printArgs)

                            txtLog.Text += vbCrLf & "打印" & args1(1)
                        Catch ex As Exception
                            Label服务状态.Text = "打开单据失败 "
                            Exit Sub
                        End Try
                        Label服务状态.Text = "打印申请" & args1(1)
                    Case "printTicket"
                        Label服务状态.Text = "打印小票申请" & args1(1)
                    Case "printTicketED"
                        Label服务状态.Text = "打印ED小票申请" & args1(1)
                    Case "tihuo"
                        Label服务状态.Text = "打印提货单" & args1(1)
                    Case "printCart"
                        Try
                            '推车
                        Catch ex As Exception

                        End Try
                        Label服务状态.Text = "打印推车" & args1(1)
                    Case "printStockName"
                        Try
                            '库位
                        Catch ex As Exception

                        End Try
                        Label服务状态.Text = "打印库位" & args1(1)
                End Select
            End If
        End If
    End Sub

    Private Sub TimerChkWebPrint_Tick(sender As Object, e As EventArgs) Handles TimerChkWebPrint.Tick
        ' The timer is stopped for the tick so a slow database call cannot overlap the next tick;
        ' every exit path below turns it back on.
        TimerChkWebPrint.Enabled = False
        If Label服务状态.BackColor = lbStatus_BackColor Then
            Label服务状态.BackColor = Color.Green
            NotifyIcon1.Icon = My.Resources.sun
        Else
            Label服务状态.BackColor = lbStatus_BackColor
            NotifyIcon1.Icon = My.Resources.cloud_sun
        End If
        ' With no configuration anywhere, the tick only blinks and waits for the next one.
        If My.Settings.cfgs = "" AndAlso txtCFG.Text = "" Then
            TimerChkWebPrint.Enabled = True
            Exit Sub
        End If
        Try
            手撸控件.获取设置(If(My.Settings.cfgs <> "", My.Settings.cfgs, txtCFG.Text))
            If 手撸控件.设置项.ConnectionString.Length = 0 Then
                TimerChkWebPrint.Enabled = True
                Exit Sub
            End If
            Dim connection As New SqlConnection(手撸控件.设置项.ConnectionString)
            connection.Open()
            Try
                ' "top 1 … order by ID" takes at most one task per tick, oldest first, and a
                ' non-null Code marks it handled.
                Dim SelectSQL As String = "select top 1 ID,Task  from TaskList where Code is null order by ID;"
                Dim command = New SqlCommand(SelectSQL, connection)
                Dim reader As SqlDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim ID = reader.GetInt32(0)
                    Dim TaskText = reader.GetString(1)
                    Dim TaskParts = TaskText.Split("=")
                    selectWebFun(TaskParts)
                    ' The row is marked done by ID after dispatch, whatever the dispatch reported.
                    MsSQL.SQL_quiry1("update TaskList set Code='done' where ID=" & ID, False, False)
                End While
            Finally
                ' The connection is closed in Finally even when reading fails; the outer Catch
                ' then writes the error to the log.
                connection.Close()
                connection.Dispose()
            End Try
        Catch ex As Exception
            txtLog.Text += vbCrLf & "错误 " & ex.Message
        End Try
        TimerChkWebPrint.Enabled = True
    End Sub

    Private Sub FormExtFuns_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        btnDebugMode.Text = If(My.Settings.debug, "调试", "生产")

        ' Must be wired before any test batch raises Completed.
        AddHandler Completed, AddressOf ThreadCompletedQ

        ' Captured before the timer can first change the color.
        lbStatus_BackColor = Label服务状态.BackColor
        If My.Settings.AutoStartPrintServer Then
            打印服务器()
        Else
            手撸控件.获取设置(If(txtCFG.Text = "", My.Settings.cfgs, txtCFG.Text))
        End If

        ' Any command-line text is taken as a configuration: it is shown in debug mode, put in
        ' txtCFG, printed on a background thread with no argument, and the form is minimized.
        Dim args As Object = Command()
        If args Is Nothing OrElse args.length = 0 Then Exit Sub
        If My.Settings.debug Then
            MsgBox(args)
        End If
        txtCFG.Text = args
        手撸控件.获取设置(args)
        Dim thread1 = New Thread(AddressOf 手撸控件.打印) With {.IsBackground = True}
        thread1.Start()
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub btnDebugMode_Click(sender As Object, e As EventArgs) Handles btnDebugMode.Click
        ' The flag is saved at once so the mode persists across runs.
        My.Settings.debug = Not My.Settings.debug
        My.Settings.Save()
        btnDebugMode.Text = If(My.Settings.debug, "调试", "生产")
    End Sub

    Private Sub btnReprint_Click(sender As Object, e As EventArgs) Handles btnReprint.Click
        ' Without a configuration this only turns the polling timer on; otherwise it prints once
        ' on the UI thread with no argument.
        If My.Settings.cfgs = "" AndAlso txtCFG.Text = "" Then
            TimerChkWebPrint.Enabled = True
            Exit Sub
        End If
        手撸控件.获取设置(If(txtCFG.Text = "", My.Settings.cfgs, txtCFG.Text))
        手撸控件.打印(Nothing)
    End Sub
    ''' <summary>
    ''' 测试异步进行多线程控制
    ''' </summary>
    Private Sub btnTest100_Click(sender As Object, e As EventArgs) Handles btnTest100.Click
        测试(0)
    End Sub

    Private Sub btnTest101_Click(sender As Object, e As EventArgs) Handles btnTest101.Click
        测试(1)
    End Sub

    ''' <summary>
    ''' 测试异步线程池6个
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnTest102_Click(sender As Object, e As EventArgs) Handles btnTest102.Click
        测试(2)
    End Sub

    ''' <summary>
    ''' Each task gets {order ID, PDF flag, task number, total, retried}, and i serves as both the
    ''' order ID and the task number. Mode 0 runs the orders one after another on the UI thread,
    ''' mode 1 starts one background thread per order, and mode 2 queues them to the thread pool,
    ''' limited here to 3 minimum and 6 maximum threads.
    ''' </summary>
    Sub 测试(mode As Integer)
        stopwatch1.Restart()
        ThreadPool.SetMinThreads(3, 3)
        ThreadPool.SetMaxThreads(6, 6)
        ThreadRowCount = 50
        ThreadRowCountCompleted = 0
        ProgressBar1.Value = 0
        ProgressBar1.Maximum = ThreadRowCount
        For i = 1 To ThreadRowCount
            Select Case mode
                Case 0
                    打印A4_输出PDF(New Object() {i, CheckBoxPDF.Checked, i, ThreadRowCount, False})
                Case 1
                    Dim t = New Thread(Sub(x) 打印A4_输出PDF(x)) With {.IsBackground = True}
                    t.Start(New Object() {i, CheckBoxPDF.Checked, i, ThreadRowCount, False})
                Case 2
                    ThreadPool.QueueUserWorkItem(Sub(x) 打印A4_输出PDF(x), New Object() {i, CheckBoxPDF.Checked, i, ThreadRowCount, False})
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Checks that the order has detail rows, prints it, raises Completed, then shows progress
    ''' through Invoke, because it may run on a worker thread.
    ''' </summary>
    Sub 打印A4_输出PDF(arr1() As Object)
        Try
            Dim msg As String
            ' An order with no detail rows is counted as finished but raises no Completed event,
            ' so the progress bar does not advance for it; when it is the last to finish, it shows the summary.
            If MsSQL.SQL_quiry1(String.Format("select count(*) from [Order Details] where OrderID={0}", arr1(0)), False, False) = 0 Then
                msg = String.Format("{0} , 单号 {1} 不存在 ", Now.ToString, arr1(0))
                Console.WriteLine(msg)
                Invoke(New 信息Delegate(AddressOf Thread信息Err), msg)
                ThreadCompletedCount()
                Exit Sub
            End If
            手撸控件.打印(arr1)
            RaiseEvent Completed(Nothing, Nothing)
            msg = String.Format("{0}完成/总{1}", arr1(2), arr1(3))
            ' For task 7 of 50 the label reads "7完成/总50" followed by the finished count.
            Invoke(New 信息Delegate(AddressOf Thread信息), msg)
        Catch ex As Exception
            Console.WriteLine(String.Format("{0}: Task {1} err : {2}", Now.ToString, arr1(2), ex.Message))
            Dim msg As String = String.Format("任务重试{0}/{1}", arr1(2), arr1(3))
            Invoke(New 信息Delegate(AddressOf Thread信息Err), msg)
            ' After a failure the same order is retried once after 300 ms (arr1(4) marks the retry); when
            ' the retry fails too, it is counted as finished, as a missing order is.
            If arr1(4) Then
                ThreadCompletedCount()
                Exit Sub
            End If
            arr1(4) = True
            Threading.Thread.Sleep(300)
            打印A4_输出PDF(arr1)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the progress bar on the UI thread before counting, so the summary follows the last
    ''' step of the bar.
    ''' </summary>
    Private Sub ThreadCompletedQ(sender As Object, e As EventArgs)
        Invoke(New initDelegate(AddressOf ThreadCompleted1))
        ThreadCompletedCount()
    End Sub
    ''' <summary>
    ''' Counts one finished order, also one that is missing or failed twice; the last one shows the summary.
    ''' </summary>
    Private Sub ThreadCompletedCount()
        ' Interlocked.Increment gives each finish its own count even with concurrent pool threads,
        ' so only the finish that returns exactly ThreadRowCount (the 50th) shows the summary.
        If Interlocked.Increment(ThreadRowCountCompleted) = ThreadRowCount Then
            ThreadRowCount = 0
            ThreadRowCountCompleted = 0
            Invoke(New initDelegate(AddressOf ThreadCompletedAll))
        End If
    End Sub
    Private Sub Thread信息(txt)
        ' The count is read when the UI runs the call, so it may already include later finishes.
        Label信息.Text = String.Format("{0}/已完成{1}", txt, ThreadRowCountCompleted)
    End Sub
    Private Sub Thread信息Err(txt)
        txtLog.Text &= vbCrLf & txt
    End Sub
    Private Sub ThreadCompletedAll()
        stopwatch1.Stop()
        ' Elapsed time covers the batch from Restart in 测试 to the last counted order.
        txtLog.Text += vbCrLf & "批量打印完成:" & Core.Tools.毫秒转日常时间格式(stopwatch1.ElapsedMilliseconds)
        MsgBox("批量打印完成", vbInformation, "系统提示")
    End Sub
    Private Sub ThreadCompleted1()
        ' The guard keeps Value from exceeding Maximum, which WinForms rejects with an exception.
        If ProgressBar1.Value >= ProgressBar1.Maximum Then Exit Sub
        ProgressBar1.Value += 1
    End Sub
    Private Sub 退出ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 退出ToolStripMenuItem.Click
        Me.Dispose(True)
    End Sub

    Private Sub FormExtFuns_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Dispose(True)
    End Sub

    Private Sub 显示界面ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 显示界面ToolStripMenuItem.Click
        ' Tray menu entry that brings a hidden form back to the screen.
        Me.Show()
        Me.Focus()
    End Sub

    Private Sub 隐藏ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 隐藏ToolStripMenuItem.Click
        Me.Hide()
    End Sub

    Private Sub ButtonPDF文件夹_Click(sender As Object, e As EventArgs) Handles ButtonPDF文件夹.Click
        Try
            ' Opens the desktop EXP_PDF folder; any error from Process.Start, such as a missing
            ' folder, is ignored.
            Process.Start(My.Computer.FileSystem.SpecialDirectories.Desktop + "\EXP_PDF")
        Catch ex As Exception

        End Try
    End Sub
End Class
