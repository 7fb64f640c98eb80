Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports DORVOLIO

' Message boxes are answered through Application.OpenForms and the print module's state is shared: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: their own desktop and settings, the stand-in, message boxes answered.</summary>
Friend Module TestEnv
    Public ReadOnly Root As String = MakeRoot()
    Public ReadOnly Desktop As String = Path.Combine(Root, "desk")
    Public ReadOnly PdfFolder As String = Path.Combine(Desktop, "EXP_PDF")
    ''' <summary>Each message box shown, as "title|text".</summary>
    Public ReadOnly Boxes As New List(Of String)

    ''' <summary>A fresh folder for this run: the desktop (XDG_DESKTOP_DIR) and the user settings (XDG_CONFIG_HOME, XDG_DATA_HOME).</summary>
    Private Function MakeRoot() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "formextfuns-tests-" & Guid.NewGuid().ToString("N"))
        For Each v In {"XDG_DESKTOP_DIR|desk", "XDG_CONFIG_HOME|config", "XDG_DATA_HOME|data"}
            Environment.SetEnvironmentVariable(v.Split("|"c)(0), Path.Combine(dir, v.Split("|"c)(1)))
        Next
        Directory.CreateDirectory(Path.Combine(dir, "desk"))
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Directory.Delete(dir, True)
        Return dir
    End Function

    Public Function NewDatabase() As String
        Return "Server=127.0.0.1\SQLEXPRESS," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") &
               ";Database=printsrv_" & Guid.NewGuid().ToString("N") & ";user id=sa;pwd=x"
    End Function

    Public Function Scalar(cs As String, sql As String) As String
        Using cn As New SqlConnection(cs), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Stores an order of a customer with two lines (Cafe molido 2 x 2.50, Te verde 5.00 at 50%); returns its ID.</summary>
    Public Function StoreOrder(cs As String) As Integer
        Scalar(cs, "insert into Customers (CompanyName) values ('Bar Pepe')")
        Scalar(cs, "insert into Orders (OrderDate, CustomerID, SubTotal, Receivd, PayMode) select '2025-02-01', max(CustomerID), 7.5, 10, 'Cash' from Customers")
        Dim id = CInt(Scalar(cs, "select max(OrderID) from Orders"))
        Scalar(cs, "insert into [Order Details] (OrderID, ProductName, UnitPrice, Quantity, Discount) values (" & id & ", 'Cafe molido', 2.5, 2, 0), (" & id & ", 'Te verde', 5, 1, 50)")
        Return id
    End Function

    ''' <summary>A configuration in the program's format.</summary>
    Public Function Cfg(cs As String, Optional orderID As Integer = 0, Optional pdf As Boolean = True) As String
        Return "{""ConnectionString"": """ & cs.Replace("\", "\\") & """, ""OrderID"": " & orderID & ", ""PDF"": " & pdf.ToString().ToLower() & "}"
    End Function

    Public Function Pdf(orderID As Integer) As String
        Return Path.Combine(PdfFolder, orderID & ".pdf")
    End Function

    ''' <summary>The text of a PDF's Flate-compressed streams (PDFsharp writes ASCII text as "(text) Tj").</summary>
    Public Function PdfText(file As String) As String
        Dim bytes = IO.File.ReadAllBytes(file), latin = Encoding.GetEncoding(28591), all = latin.GetString(bytes), text As New StringBuilder()
        Dim i = all.IndexOf("stream" & vbLf)
        Do While i >= 0
            Try
                Using z As New DeflateStream(New MemoryStream(bytes, i + 9, bytes.Length - i - 9), CompressionMode.Decompress), r As New StreamReader(z, latin)
                    text.Append(r.ReadToEnd())
                End Using
            Catch
            End Try
            i = all.IndexOf("stream" & vbLf, i + 1)
        Loop
        Return text.ToString()
    End Function

    ''' <summary>
    ''' The form as the program opens it, with cfgs as the saved configuration and no PDFs left over;
    ''' while it lives, its message boxes are answered as a user would, closing each.
    ''' </summary>
    Public Function Open(cfgs As String) As FormExtFuns
        If Directory.Exists(PdfFolder) Then Directory.Delete(PdfFolder, True)
        Boxes.Clear()
        DORVOLIO.My.MySettings.Default.cfgs = cfgs
        Dim f As New FormExtFuns(), t As New Timer() With {.Interval = 50}
        AddHandler t.Tick, Sub() AnswerBoxes()
        AddHandler f.Disposed, Sub() t.Dispose()
        t.Start()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Runs the form's messages until done holds; fails after 20 s.</summary>
    Public Sub WaitFor(done As Func(Of Boolean), what As String)
        Dim until = Now.AddSeconds(20)
        Do Until done()
            If Now > until Then Throw New Xunit.Sdk.XunitException("timed out waiting for " & what)
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub AnswerBoxes()
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Boxes.Add(f.Text & "|" & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub
End Module
