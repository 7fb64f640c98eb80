Imports System.Text
Imports DORVOLIO

Public Class EscPosTests
    ''' <summary>
    ''' ESC (27) and GS (29) open ESC/POS commands. ESC @ initializes the printer and GS V cuts the
    ''' paper.
    ''' </summary>
    Private Shared ReadOnly Esc As String = ChrW(27), Gs As String = ChrW(29)
    Private Shared ReadOnly Printer As String = "127.0.0.1:" & If(Environment.GetEnvironmentVariable("PRINTER_PORT"), "9100")

    ''' <summary>The job that the printer stand-in (env PRINTER_OUT) kept with marker in it, as GB2312 text.</summary>
    Private Shared Function Job(marker As String) As String
        Dim folder = If(Environment.GetEnvironmentVariable("PRINTER_OUT"), "/tmp/printer-out")
        ' The method polls up to 50 times at 100 ms, about five seconds. Each time it decodes
        ' every job file and returns the first one holding the marker. The GUID marker keeps other
        ' tests' jobs from matching.
        For i = 1 To 50
            For Each f In Directory.GetFiles(folder, "job-*.bin")
                Dim text = Encoding.GetEncoding("GB2312").GetString(File.ReadAllBytes(f))
                If text.Contains(marker) Then Return text
            Next
            Threading.Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("no job with " & marker & " in " & folder)
    End Function

    <Fact>
    Public Sub B10_TestTicketText()
        Dim t = Class_ESC_POS.PrintTicketTest("Caña 2 x 1,50", #2/1/2025#, #2/3/2025#, False)
        Assert.StartsWith(Esc & "@" & Gs & "!*Shop name" & vbCrLf & Gs & "!" & vbNullChar & "nic name" & vbCrLf & "NIF B00000000", t)
        ' VB date literals are month/day, so #2/1/2025# is printed day-first as 1/2/2025. The
        ' machine name follows Imp.:.
        Assert.Contains("Date: 1/2/2025  -  3/2/2025  Imp.:" & My.Computer.Name, t)
        ' In Caña the ñ is expected as | between the switch to character set 7 and back to 0, the
        ' same mapping TransESpos uses.
        Assert.Contains("CHINESE 中文测试" & vbCrLf & "Ca" & Esc & "R" & ChrW(7) & "|" & Esc & "R" & ChrW(0) & "a 2 x 1,50", t)
        Assert.EndsWith(Gs & "V" & vbNullChar, t)
        Dim boxes = Answering(Sub() t = Class_ESC_POS.PrintTicketTest("x", Now, Now, False, "TM-T20"))
        ' An unknown printer type raises one box saying the default type is used, and the ticket
        ' is still built.
        Assert.Equal({"系统提示|未选择打印机类型,使用默认类型SRP350"}, boxes)
        Assert.Contains("Shop name", t)
        Assert.Equal(Esc & "@" & Esc & "a" & ChrW(1) & "Menu" & Esc & "d" & ChrW(1) & Esc & "@", New Class_ESC_POS().PosTitleStr(1, False, 0, "Menu"))
    End Sub

    <Fact>
    Public Sub B10_TicketReachesTheNetworkPrinter()
        Dim marker = Guid.NewGuid().ToString("N")
        ' The barcode set before the job is sent with GS k and is expected cleared afterwards, so
        ' it applies to one ticket only.
        Class_ESC_POS.barcodeNo = "778899"
        Assert.Equal("OK", Class_ESC_POS.PrintTicketEscpos(Printer, "No.ser " & marker & " 中文", Now, Now, False))
        Dim bytes = Job(marker)
        Assert.StartsWith(Esc & "@" & vbCrLf & "No.ser " & marker & " 中文" & vbCrLf & Gs & "H2" & Gs & "kI" & ChrW(8) & "{B778899", bytes)
        Assert.EndsWith(Gs & "V" & ChrW(1), bytes)
        Assert.Equal("", Class_ESC_POS.barcodeNo)
        ' Nothing listens on port 1, so the call answers anything but OK.
        Assert.NotEqual("OK", Class_ESC_POS.PrintTicketEscpos("127.0.0.1:1", "No answer", Now, Now, False))
    End Sub

    <Fact>
    Public Sub B10_ReceiptReachesTheNetworkPrinter()
        Dim marker = Guid.NewGuid().ToString("N")
        ' The literal \n in the lines argument is expected as CRLF. With beep3 the job starts with
        ' ESC B after initialization.
        Assert.Equal("Print sucess!", Class_ESC_POS.Prn_txt("BIG", marker, "1 x Pan\n2 x Café", "9,99", "Gracias", Printer, beep3:=True))
        Assert.Equal(Esc & "@" & Esc & "B" & ChrW(3) & ChrW(1) &
                     Esc & "!" & ChrW(8) & Gs & "!" & ChrW(1) & Esc & "a" & ChrW(1) & "BIG" & Esc & "a" & ChrW(0) &
                     Esc & "!" & ChrW(8) & Gs & "!" & ChrW(0) & Esc & "a" & ChrW(1) & marker & Esc & "!" & ChrW(0) & Esc & "a" & ChrW(0) &
                     vbCrLf & "1 x Pan" & vbCrLf & "2 x Café" & Esc & "!" & ChrW(0) &
                     Gs & "!" & ChrW(17) & Esc & "a" & ChrW(2) & vbCrLf & "9,99" & Esc & "a" & ChrW(0) &
                     Gs & "!" & ChrW(1) & vbCrLf & "Gracias" & Esc & "d" & ChrW(4) & Gs & "V" & "A" & ChrW(3), Job(marker))
        ' An unreachable printer yields a message with this prefix rather than an exception.
        Assert.StartsWith("Couldn't print to this printer: ", Class_ESC_POS.Prn_txt("", "No answer", "", "", "", "127.0.0.1:1"))
    End Sub

    <Fact>
    Public Sub B10_IpChecks()
        Assert.True(Class_ESC_POS.IsValidIP("192.168.1.20"))
        ' Every octet must be at most 255, and exactly four are required.
        Assert.False(Class_ESC_POS.IsValidIP("192.168.1.256"))
        Assert.False(Class_ESC_POS.IsValidIP("192.168.1"))
        Assert.True(Class_ESC_POS.IsCorrenctIP("127.0.0.1"))
        ' Host names are refused; only dotted addresses pass.
        Assert.False(Class_ESC_POS.IsCorrenctIP("printer.local"))
    End Sub

    <Fact>
    Public Sub B10_SpanishCharactersUseTheSpanishSet()
        Dim spanish = Function(c As String) Esc & "R" & ChrW(7) & c & Esc & "R" & ChrW(0)
        ' The expected text maps ¿ to ], ñ to |, ¡ to [ and Ñ to \. Each mapped character is
        ' wrapped in its own switch to set 7 and back.
        Assert.Equal(spanish("]") & "A" & spanish("|") & "o? " & spanish("[") & "ES" & spanish("\") & "!",
                     Class_ESC_POS.TransESpos("¿Año? ¡ESÑ!"))
    End Sub
End Class
