Imports System.Net
Imports System.Threading
Imports DORVOLIO

Public Class ToolsTests
    <Fact>
    Public Sub B5_PricesRoundToFiveCentSteps()
        ' Rounding to six places removes binary noise so that exact decimals compare. The cases
        ' show the default cutoffs: a last cent of 8 rises to the next ten, 7 and 3 become 5, 2
        ' drops to the ten below, and zero stays zero.
        Assert.Equal({12.4, 1.4, 12.35, 12.35, 12.3, 0}, {12.38, 1.38, 12.37, 12.33, 12.32, 0}.Select(Function(v) Math.Round(ClassTools.Calc_pricein(v), 6)))
        ' Calc_aus takes the same steps on the magnitude, so -1.23 moves away from zero to -1.25.
        Assert.Equal({12.4, 12.35, 12.3, -1.25, 0.2, 1.15, 2.1}, {12.38, 12.37, 12.32, -1.23, 0.18, 1.13, 2.08}.Select(Function(v) Math.Round(ClassTools.Calc_aus(v), 6)))
        ' A caller's own levels: 0.07 already rounds up, 0.02 already gives .05.
        Assert.Equal({12.4, 12.35}, {ClassTools.Calc_pricein(12.37, 0.07), ClassTools.Calc_pricein(12.32, mlevel:=0.02)}.Select(Function(v) Math.Round(v, 6)))
    End Sub

    <Fact>
    Public Sub B6_EmailRules()
        ' Leading and trailing spaces around the address are tolerated.
        Assert.True(ClassTools.IsEmail(" ana.li@shop.es "))
        ' Full-width at signs and full stops are accepted in place of their ASCII forms.
        Assert.True(ClassTools.IsEmail("ana＠shop．es"))
        ' Rejected: no at sign, a domain without a dot, a second at sign, and parentheses in the
        ' local part.
        Assert.False(ClassTools.IsEmail("ana.shop.es"))
        Assert.False(ClassTools.IsEmail("ana@shop"))
        Assert.False(ClassTools.IsEmail("ana@b@shop.es"))
        Assert.False(ClassTools.IsEmail("an(a)@shop.es"))
    End Sub

    ''' <summary>Serves body to requests on 127.0.0.1 until the test ends; chunked, without a length, if asked.</summary>
    Private Shared Function Serve(body As Byte(), Optional chunked As Boolean = False) As (Url As String, Listener As HttpListener)
        ' Port 0 lets the OS pick a free port, and the listener is stopped again so HttpListener
        ' can claim that port for its prefix.
        Dim port = New Sockets.TcpListener(IPAddress.Loopback, 0)
        port.Start()
        Dim url = "http://127.0.0.1:" & CType(port.LocalEndpoint, IPEndPoint).Port & "/"
        port.Stop()
        Dim l As New HttpListener()
        l.Prefixes.Add(url)
        l.Start()
        Call New Thread(
            Sub()
                ' Closing the listener makes GetContext throw, and the filter swallows only that
                ' exception, which ends the background thread quietly.
                Try
                    Do
                        Dim c = l.GetContext()
                        ' Chunked mode sends no Content-Length, so the client can only read until
                        ' the stream ends.
                        If chunked Then c.Response.SendChunked = True Else c.Response.ContentLength64 = body.Length
                        c.Response.OutputStream.Write(body, 0, body.Length)
                        c.Response.Close()
                    Loop
                Catch ex As Exception When Not l.IsListening
                End Try
            End Sub) With {.IsBackground = True}.Start()
        Return (url, l)
    End Function

    <Fact>
    Public Sub B8_GetRegPrivateReadsTheAnswer()
        Dim s = Serve(Text.Encoding.UTF8.GetBytes("REG-42"))
        Assert.Equal("REG-42", ClassTools.GetRegPrivate(s.Url & "reg"))
        s.Listener.Close()
        Dim empty = Serve({})
        ' An empty answer is reported as "F", and so is a request to a closed listener.
        Assert.Equal("F", ClassTools.GetRegPrivate(empty.Url))
        empty.Listener.Close()
        Assert.Equal("F", ClassTools.GetRegPrivate(empty.Url))
    End Sub

    <Fact>
    Public Sub B8_DownFileSavesWithProgress()
        ' The 300000 bytes cycle through 0 to 250, so a dropped or misplaced block changes the
        ' content.
        Dim data = Enumerable.Range(0, 300000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim s = Serve(data)
        Dim target = Path.Combine(Desktop, "down.bin")
        Dim bar As New ToolStripProgressBar(), label As New ToolStripLabel()
        ClassTools.DownFile(s.Url & "f", target, bar, label)
        s.Listener.Close()
        Assert.Equal(data, File.ReadAllBytes(target))
        ' With a known length, the bar's maximum and final value both equal the byte count, and
        ' the label shows 300000 bytes as 0.3.
        Assert.Equal({300000, 300000}, {bar.Maximum, bar.Value})
        Assert.Equal("下载更新 0.3/0.3MB", label.Text)
        ' This response carries no length, yet the file must still arrive whole.
        Dim unsized = Serve(data, True)
        ClassTools.DownFile(unsized.Url & "f", target & "2", bar, label)
        unsized.Listener.Close()
        Assert.Equal(data, File.ReadAllBytes(target & "2"))
    End Sub
End Class
