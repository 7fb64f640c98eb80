Imports DORVOLIO

Public Class ExportTests
    ''' <summary>
    ''' Row 8 has a NULL CompanyName, which every format below is expected to write as a single
    ''' space.
    ''' </summary>
    Private Shared Function Orders() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("OrderID", GetType(Integer))
        t.Columns.Add("CompanyName", GetType(String))
        t.Rows.Add(7, "Acme")
        t.Rows.Add(8, DBNull.Value)
        Return t
    End Function

    <Fact>
    Public Sub B1_SilentExportsWriteEachFormat()
        Dim g = Grid(Orders()), name = "B1 " & Guid.NewGuid().ToString("N")
        ' The slash in the name is expected as a dash in the file name under Desktop/EXP_SUP. The
        ' first line starts with the title Sales and a tab, and the header and rows follow.
        Dim xls = ClassExpToFile.ExpExcel(False, False, "", g, name & "/x", 1, True, False, False, False, "Sales")
        Assert.Equal(Path.Combine(Desktop, "EXP_SUP", name & "-x.xls"), xls.Replace("\", "/"))
        Dim lines = File.ReadAllText(xls).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.StartsWith("Sales" & vbTab, lines(0))
        Assert.Equal({"OrderID" & vbTab & "CompanyName" & vbTab, "7" & vbTab & "Acme" & vbTab, "8" & vbTab & " " & vbTab}, lines.Skip(1).Take(3))

        ' The other flag is expected to send the export to EXP_SUP_2 under the plain name.
        Dim xls2 = ClassExpToFile.ExpExcel(False, False, "", g, name, 1, False, True)
        Assert.Equal(Path.Combine(Desktop, "EXP_SUP_2", name & ".xls"), xls2.Replace("\", "/"))
        Assert.True(File.Exists(xls2))

        ClassExpToFile.ExpExceljx(g, name, 1, True)
        Assert.Contains("7" & vbTab & "Acme" & vbTab, File.ReadAllText(Path.Combine(Desktop, "EXP_SUP", name & ".txt")))

        ' Both HTML exports are expected under AppTempPath rather than the desktop, with the
        ' header as the first table row. Each file is deleted after the check.
        For Each html In {ClassExpToFile.ExpExcelHtml(g, name, 1, True, "<h1>Top</h1>"), ClassExpToFile.ExpHtml(g, name, 1, True)}
            Assert.StartsWith(ClassExpToFile.AppTempPath & "\EXP_SUP\" & name, html)
            Assert.Contains("<tr><td>OrderID</td><td>CompanyName</td></tr><tr><td>7</td><td>Acme</td></tr><tr><td>8</td><td> </td></tr>", File.ReadAllText(html))
            File.Delete(html)
        Next
    End Sub

    <Fact>
    Public Sub B1_CsvThroughTheSaveDialog()
        Dim target = Path.Combine(Desktop, Guid.NewGuid().ToString("N") & ".csv")
        Dim t = Orders()
        t.Rows.Add(9, "Pan, ""1 kg""")
        ' Answering types the target into the save dialog and presses Save. It returns the message
        ' boxes shown along the way.
        Dim boxes = Answering(
            Sub()
                Try
                    ClassExpToFile.ExpExcel(False, False, "", Grid(t), "orders", 1)
                Catch ex As ComponentModel.Win32Exception
                    ' Last the folder is opened: Mono here has no program for that and throws.
                End Try
            End Sub, target)
        ' The header line ends in CRLF while rows end in LF. A field with a comma or quote is
        ' quoted, its quotes are doubled, and each field is followed by a comma.
        Assert.Equal("OrderID,CompanyName," & vbCrLf & "7,Acme," & vbLf & "8, ," & vbLf & "9,""Pan, """"1 kg""""""," & vbLf, File.ReadAllText(target))
        Assert.Equal({"CysaLia|数据导出成功！"}, boxes)
    End Sub

    <Fact>
    Public Sub B1_EmptyGridIsRefused()
        ' Clone copies the columns without rows, so every export sees an empty grid.
        Dim g = Grid(Orders().Clone()), results As New List(Of String)
        Dim boxes = Answering(
            Sub()
                results.Add(ClassExpToFile.ExpExcel(False, False, "", g, "none", 1, True))
                ClassExpToFile.ExpExceljx(g, "none", 1, True)
                results.Add(ClassExpToFile.ExpExcelHtml(g, "none", 1, True))
                results.Add(ClassExpToFile.ExpHtml(g, "none", 1, True))
            End Sub)
        Assert.Equal({"", "", ""}, results)
        ' All four exports, including ExpExceljx whose result is not collected, show the same
        ' refusal box, and the other three return an empty string.
        Assert.Equal(Enumerable.Repeat("CysaLia|没有记录不能导出数据", 4), boxes)
        Assert.False(Directory.Exists(Path.Combine(Desktop, "EXP_SUP", "none.xls")))
    End Sub
End Class
