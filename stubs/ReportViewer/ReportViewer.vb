' Stand-in for Microsoft.Reporting.WinForms (assembly Microsoft.ReportViewer.WinForms, the ReportViewer
' control and its LocalReport), which no package registry here serves. It keeps the members the project
' calls. LocalReport.Render("PDF") draws the bound rows plainly with PDFsharp: a title, then for each data
' source its name, its column names and its rows. ReportViewer.PrintDialog sends the same to the default
' printer (no dialog is shown).
' The .rdlc layout is not read; its resource name is the title when no DisplayName is given.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Public Enum DisplayMode
    Normal
    PrintLayout
End Enum

Public Enum ZoomMode
    FullPage
    PageWidth
    Percent
End Enum

Public Class ReportDataSource
    Public Property Name As String = ""
    Public Property Value As Object

    Public Sub New()
    End Sub

    Public Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

Public Class ReportViewer
    Inherits Control

    Public ReadOnly Property LocalReport As New LocalReport()
    Public ReadOnly Property DisplayMode As DisplayMode = DisplayMode.Normal
    Public Property ZoomMode As ZoomMode = ZoomMode.FullPage
    Public Property DocumentMapWidth As Integer

    Public Sub SetDisplayMode(mode As DisplayMode)
        _DisplayMode = mode
    End Sub

    ''' <summary>Prints on the default printer: OK when printed, Cancel when there is no printer.</summary>
    Public Function PrintDialog() As DialogResult
        Dim message = LocalReport.Print()
        Console.WriteLine(message)
        Return If(message.StartsWith("Printed"), DialogResult.OK, DialogResult.Cancel)
    End Function
End Class

Public Class LocalReport
    Private Const LineHeight As Single = 16

    Public ReadOnly Property DataSources As New ObjectModel.Collection(Of ReportDataSource)
    Public Property ReportEmbeddedResource As String = ""
    Public Property DisplayName As String = ""

    Shared Sub New()
        GlobalFontSettings.FontResolver = New SystemFontResolver()
    End Sub

    ''' <summary>Only "PDF" is rendered.</summary>
    Public Function Render(format As String) As Byte()
        If Not String.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("The ReportViewer stand-in renders PDF only, not " & format)
        Dim lines = TextLines()
        Dim regular As New XFont("Sans", 9), bold As New XFont("Sans", 9, XFontStyleEx.Bold)
        Using doc As New PdfDocument()
            doc.Info.Title = Title()
            Dim index = 0
            Do
                Dim page = doc.AddPage()
                Using gfx = XGraphics.FromPdfPage(page)
                    index = DrawPage(lines, index, CSng(page.Width.Point - 80), CSng(page.Height.Point - 80),
                        Sub(text, isBold, r)
                            Dim box As New XRect(r.X + 40, r.Y + 40, r.Width - 4, r.Height)
                            Dim state = gfx.Save()
                            gfx.IntersectClip(box)
                            gfx.DrawString(text, If(isBold, bold, regular), XBrushes.Black, box, XStringFormats.CenterLeft)
                            gfx.Restore(state)
                        End Sub)
                End Using
            Loop While index < lines.Count
            Using ms As New MemoryStream()
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>Prints on the default printer; with none, prints nothing and returns a message saying so.</summary>
    Friend Function Print() As String
        Dim doc As New PrintDocument()
        If PrinterSettings.InstalledPrinters.Count = 0 OrElse Not doc.PrinterSettings.IsValid Then Return "No printer: nothing printed."
        Dim lines = TextLines(), index = 0
        Dim regular As New Font(FontFamily.GenericSansSerif, 8), bold As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Bold)
        doc.DocumentName = Title()
        AddHandler doc.PrintPage,
            Sub(sender, e)
                Dim m = e.MarginBounds
                index = DrawPage(lines, index, m.Width, m.Height,
                    Sub(text, isBold, r) e.Graphics.DrawString(text, If(isBold, bold, regular), Brushes.Black, New RectangleF(r.X + m.X, r.Y + m.Y, r.Width, r.Height)))
                e.HasMorePages = index < lines.Count
            End Sub
        doc.Print()
        Return "Printed on " & doc.PrinterSettings.PrinterName
    End Function

    Private Function Title() As String
        Return If(String.IsNullOrEmpty(DisplayName), ReportEmbeddedResource, DisplayName)
    End Function

    ''' <summary>The title, then per data source its name and column names (bold) and its rows.</summary>
    Private Function TextLines() As List(Of (Cells As String(), Bold As Boolean))
        Dim lines As New List(Of (Cells As String(), Bold As Boolean)) From {({Title()}, True)}
        For Each source In DataSources
            lines.Add(({source.Name}, True))
            If source.Value Is Nothing Then Continue For
            Dim columns = ListBindingHelper.GetListItemProperties(source.Value).Cast(Of PropertyDescriptor)().ToArray()
            lines.Add((columns.Select(Function(c) c.Name).ToArray(), True))
            For Each row In CType(ListBindingHelper.GetList(source.Value), IEnumerable)
                lines.Add((columns.Select(Function(c) Convert.ToString(c.GetValue(row))).ToArray(), False))
            Next
        Next
        Return lines
    End Function

    ''' <summary>Lays out lines from index on, in equal-width cells, until the page is full; returns the next index.</summary>
    Private Shared Function DrawPage(lines As List(Of (Cells As String(), Bold As Boolean)), index As Integer, width As Single, height As Single, drawCell As Action(Of String, Boolean, RectangleF)) As Integer
        Dim y As Single = 0
        Do While index < lines.Count AndAlso y + LineHeight <= height
            Dim cells = lines(index).Cells
            For c = 0 To cells.Length - 1
                drawCell(cells(c), lines(index).Bold, New RectangleF(c * width / cells.Length, y, width / cells.Length, LineHeight))
            Next
            y += LineHeight
            index += 1
        Loop
        Return index
    End Function
End Class

''' <summary>PDFsharp finds no fonts by itself on Linux: every family maps to DejaVu Sans, or Arial on Windows.</summary>
Friend Class SystemFontResolver
    Implements IFontResolver

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Return New FontResolverInfo(If(isBold, "bold", "regular"))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Dim bold = faceName = "bold"
        Dim dejavu = If(bold, "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf", "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf")
        If File.Exists(dejavu) Then Return File.ReadAllBytes(dejavu)
        Return File.ReadAllBytes(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), If(bold, "arialbd.ttf", "arial.ttf")))
    End Function
End Class
