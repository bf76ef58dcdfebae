' Tests of Form1 as the program joins it: the form is shown and its buttons are pressed; the print
' preview that 印刷 opens has its document rendered, and the pages are checked pixel by pixel.
' They need a display (Xvfb) and the stand-in printer in stubs/, which lists A4, A5 and B5 only.
Public Class Form1Tests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance
    Private ReadOnly form As New pdpd.Form1
    Private ReadOnly files As New List(Of String)

    Public Sub New()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        For Each name In files
            File.Delete(name)
        Next
    End Sub

    ' Writes a script saved as Shift_JIS, as the program reads it; "|" stands for a tab.
    Private Function Script(ParamArray lines() As String) As String
        Dim name = Path.GetTempFileName()
        files.Add(name)
        File.WriteAllText(name, String.Join(vbCrLf, lines).Replace("|", vbTab), Encoding.GetEncoding("shift_jis"))
        Return name
    End Function

    ' Stands for the file dialog's answer, as btnFileSelect_Click stores it.
    Private Shared Sub Choose(name As String)
        GetType(pdpd.Form1).GetField("filename", Hidden).SetValue(Nothing, name)
    End Sub

    Private Shared Function Records() As ArrayList
        Return GetType(pdpd.Form1).GetField("PrintData", Hidden).GetValue(Nothing)
    End Function

    ' Presses a button with a paper chosen. Its dialogs block, so a timer answers them: a print
    ' preview has its document rendered and is closed, any other modal dialog (the file dialog) is
    ' cancelled. Returns the preview's pages, or Nothing when no preview opened.
    Private Function Press(button As String, Optional paper As String = "A4") As Bitmap()
        Dim pages As Bitmap() = Nothing
        CType(form.Controls("cmbPaperSize"), ComboBox).SelectedItem = paper
        Using answer As New Timer With {.Interval = 50}
            AddHandler answer.Tick,
                Sub()
                    For Each dialog As Form In Application.OpenForms
                        If Not dialog.Modal Then Continue For
                        Dim preview = TryCast(dialog, PrintPreviewDialog)
                        If preview IsNot Nothing Then
                            Dim controller As New PreviewPrintController
                            preview.Document.PrintController = controller
                            preview.Document.Print()
                            pages = controller.GetPreviewPageInfo().Select(Function(p) CType(p.Image, Bitmap)).ToArray()
                        End If
                        dialog.Close()
                        Exit For
                    Next
                End Sub
            answer.Start()
            CType(form.Controls(button), Button).PerformClick()
        End Using
        Return pages
    End Function

    ' Draws the next page of the parsed script through pd_PrintPage on an A4 bitmap, with the zero
    ' margins PrintMain sets. Mono's PageSettings.PrintableArea is always empty, which lays text
    ' out to a width of 0, so the printable area a printer reports for A4 is put in its field.
    Private Shared Function DrawPage() As Bitmap
        Dim page As New Bitmap(827, 1169)
        Dim settings As New PageSettings With {.Margins = New Margins(0, 0, 0, 0)}
        GetType(PageSettings).GetField("printableArea", Hidden).SetValue(settings, New RectangleF(0, 0, 827, 1169))
        Using g = Graphics.FromImage(page)
            g.Clear(Color.White)
            Dim bounds As New Rectangle(0, 0, 827, 1169)
            GetType(pdpd.Form1).GetMethod("pd_PrintPage", Hidden).Invoke(Nothing, {Nothing, New PrintPageEventArgs(g, bounds, bounds, settings)})
        End Using
        Return page
    End Function

    ' The smallest rectangle inside area holding every pixel that is not white, or only those that
    ' match; empty when there is none.
    Private Shared Function Ink(page As Bitmap, area As Rectangle, Optional matches As Func(Of Color, Boolean) = Nothing) As Rectangle
        Dim found = Rectangle.Empty
        For y = area.Top To area.Bottom - 1
            For x = area.Left To area.Right - 1
                Dim c = page.GetPixel(x, y)
                If If(matches Is Nothing, c.ToArgb() <> Color.White.ToArgb(), matches(c)) Then
                    found = If(found.IsEmpty, New Rectangle(x, y, 1, 1), Rectangle.Union(found, New Rectangle(x, y, 1, 1)))
                End If
            Next
        Next
        Return found
    End Function

    ' The first eight pixels of a row: "#" where drawn, "." where white.
    Private Shared Function Row(page As Bitmap, y As Integer) As String
        Return String.Concat(Enumerable.Range(0, 8).Select(Function(x) If(page.GetPixel(x, y).ToArgb() = Color.White.ToArgb(), ".", "#")))
    End Function

    Private Shared Sub AssertColour(expected As Color, page As Bitmap, x As Integer, y As Integer)
        Assert.Equal(expected.ToArgb(), page.GetPixel(x, y).ToArgb())
    End Sub

    <Fact>
    Public Sub Start_ShowsPdpdWithA4Chosen()
        Assert.Equal("PDPD", form.Text)
        Assert.Equal("A4", CType(form.Controls("cmbPaperSize"), ComboBox).SelectedItem)
    End Sub

    <Fact>
    Public Sub Select_ChosenScriptIsPrintedEachTimeAndCancelKeepsIt()
        Choose(Script("COLOR|0|0|255", "DRAWBOX|10|10|20|20"))
        Press("btnFileSelect")
        For run = 1 To 2
            AssertColour(Color.Blue, Press("btnPrint")(0), 15, 15)
        Next
    End Sub

    <Fact>
    Public Sub Print_ReadsShiftJisScriptIntoRecordsAndPreviewsItsPages()
        Choose(Script("STRING|10|10|日本語の見出し", "", "COLOR|255|0|0", "LINE|0|100|800|100",
                      "LINELOOP|0|200|800|200||0|20|3", "UNKNOWN|1|2", "BREAK", "COLOR|0|0|255", "DRAWBOX|100|100|200|150", "LINE|0|300.4|799.6|300"))
        Dim pages = Press("btnPrint")

        Assert.Equal(9, Records().Count)
        Assert.Equal("日本語の見出し", Records()(0).PrintString)
        Assert.Null(Records()(4).PrintType)
        Assert.Equal(2, pages.Length)
        For Each y In {100, 200, 220, 240}
            AssertColour(Color.Red, pages(0), 400, y)
        Next
        AssertColour(Color.White, pages(0), 400, 260)
        AssertColour(Color.Blue, pages(1), 150, 125)
        AssertColour(Color.White, pages(1), 200, 125)
        AssertColour(Color.White, pages(1), 150, 150)
        ' Decimal fields are rounded.
        AssertColour(Color.Blue, pages(1), 799, 300)
        AssertColour(Color.White, pages(1), 400, 301)
    End Sub

    <Fact>
    Public Sub DrawingCommands_DrawLinesLoopsBoxesAndImagesInTheCommandsColour()
        Dim picture = Path.GetTempFileName()
        files.Add(picture)
        Using green As New Bitmap(10, 8)
            Using g = Graphics.FromImage(green)
                g.Clear(Color.Lime)
            End Using
            green.Save(picture, Imaging.ImageFormat.Png)
        End Using
        Choose(Script("COLOR|255", "LINE|0|10|100|10|DASH", "LINE|0|20|100|20|DOT", "LINE|0|30|100|30|OTHER",
                      "LINELOOP|0|100|50|100||100|20|2", "LINELOOP|0|200|50|200||0|0|0", "COLOR", "DRAWBOX|300|300|310|305",
                      "IMG|400|400|0|0|" & picture, "IMG|500|400|540|420|" & picture, "IMG|0|0|0|0|" & picture & ".missing", "BREAK"))
        Dim page = Assert.Single(Press("btnPrint"))

        Assert.Equal("###.###.", Row(page, 10))
        Assert.Equal("#.#.#.#.", Row(page, 20))
        Assert.Equal("########", Row(page, 30))
        AssertColour(Color.Red, page, 25, 100)
        AssertColour(Color.Red, page, 125, 120)
        AssertColour(Color.White, page, 125, 100)
        AssertColour(Color.White, page, 25, 200)
        Assert.Equal(New Rectangle(300, 300, 10, 5), Ink(page, New Rectangle(250, 250, 100, 100), Function(c) c.ToArgb() = Color.Black.ToArgb()))
        ' The stretched picture's edges are blended with the page, so a pixel counts when it is mostly green.
        Dim lime = Function(c As Color) c.G > 127 AndAlso c.R < 128 AndAlso c.B < 128
        Assert.Equal(New Rectangle(400, 400, 10, 8), Ink(page, New Rectangle(350, 350, 100, 100), lime))
        Assert.Equal(New Rectangle(500, 400, 40, 20), Ink(page, New Rectangle(450, 350, 150, 100), lime))
        AssertColour(Color.White, page, 0, 0)
    End Sub

    <Fact>
    Public Sub TextCommands_PlaceWrapAndStyleTheirText()
        Choose(Script("COLOR|0|0|0", "STRING|50|50|Hello pdpd|255|255|0", "PAGE|50|100", "STRING|100|100|1", "STRING|50|150|Hello pdpd|255",
                      "FLOATBOX|50|200|150|300|aaaa bbbb cccc dddd", "COLOR|255|0|0", "FLOATSTRING|eeee ffff gggg hhhh iiii jjjj kkkk llll mmmm nnnn oooo pppp",
                      "PITCH|3", "FLOATBOX|400|200|500|1000|aaaa bbbb cccc dddd", "FONT|24|BOLD|IPAGothic",
                      "BREAK", "PAGE|50|100", "STRING|100|100|2", "FONT|big|ITALIC|IPAGothic"))
        ' A paper the stand-in printer lacks: 印刷 reads the script and sets the job up, but opens no preview.
        Assert.Null(Press("btnPrint", "B4"))
        Dim printFont = Function() CType(GetType(pdpd.Form1).GetField("printFont", Hidden).GetValue(Nothing), Font)
        Dim black = Function(c As Color) c.R < 128 AndAlso c.G < 128
        Dim red = Function(c As Color) c.R > 127 AndAlso c.G < 128
        Dim yellow = Function(c As Color) c.ToArgb() = Color.Yellow.ToArgb()

        Dim page = DrawPage()
        Assert.Equal(New Point(50, 50), Ink(page, New Rectangle(0, 40, 400, 40), yellow).Location)
        Assert.True(Ink(page, New Rectangle(0, 90, 400, 40), yellow).IsEmpty)
        ' Green and blue left out are 0.
        Assert.Equal(New Point(50, 150), Ink(page, New Rectangle(0, 140, 400, 40), Function(c) c.ToArgb() = Color.Red.ToArgb()).Location)
        Dim box = Ink(page, New Rectangle(0, 190, 350, 200), black)
        Dim floated = Ink(page, New Rectangle(0, 190, 350, 200), red)
        Dim pitched = Ink(page, New Rectangle(350, 190, 300, 200))
        ' Antialiased text may reach a pixel or two past the width it measures.
        Assert.True(box.Left >= 50 AndAlso box.Right <= 152 AndAlso box.Height > 20 AndAlso box.Bottom <= 300)
        Assert.True(floated.Left = box.Left AndAlso floated.Top >= box.Bottom AndAlso floated.Bottom <= 300)
        Assert.True(pitched.Right <= 502 AndAlso pitched.Height > box.Height * 1.5)
        Dim font = printFont()
        Assert.Equal({24.0F, FontStyle.Bold, "IPAGothic"}, {font.Size, font.Style, font.Name})

        For Each numbered In {page, DrawPage()}
            ' PAGE prints the page number just as a STRING of it does.
            For y = 90 To 130
                For x = 0 To 40
                    Assert.Equal(numbered.GetPixel(100 + x, y), numbered.GetPixel(50 + x, y))
                Next
            Next
        Next
        font = printFont()
        Assert.Equal({12.0F, FontStyle.Italic}, {font.Size, font.Style})
    End Sub

    <Fact>
    Public Sub DirectPrintString_WrapsInsideTheBoxAndMovesYOnlyWithIsCR()
        Using page As New Bitmap(400, 300), g = Graphics.FromImage(page), font As New Font("IPAGothic", 12)
            g.Clear(Color.White)
            GetType(pdpd.Form1).GetField("backgroundBrush", Hidden).SetValue(Nothing, New SolidBrush(Color.Yellow))
            Dim e As New PrintPageEventArgs(g, Rectangle.Empty, Rectangle.Empty, New PageSettings)
            Dim y = 20
            pdpd.Form1.DirectPrintString(e, 150, 100, 999, "aaaa bbbb cccc dddd eeee ffff gggg hhhh", font, 50, y, True, 1.2, False)
            Dim text = Ink(page, New Rectangle(0, 0, 400, 300))
            Assert.True(text.Left >= 50 AndAlso text.Right <= 152 AndAlso text.Top >= 20 AndAlso text.Bottom <= 100)
            Assert.True(text.Height > font.Height AndAlso y >= text.Bottom)
            AssertColour(Color.White, page, 50, 20)

            Dim before = y
            pdpd.Form1.DirectPrintString(e, 400, 300, 999, "x", font, 200, y, False, 1.2, True)
            Assert.Equal(before, y)
            AssertColour(Color.Yellow, page, 200, before)
        End Using
    End Sub

    <Fact>
    Public Sub Script_MissingOrNonNumericFieldsTakeTheirDefaults()
        Choose(Script("STRING|x", "LINELOOP|1|2|3|4||x", "FONT|big", "PITCH", "COLOR|255", "IMG"))
        Assert.Null(Press("btnPrint", "B4"))
        Dim r = Records()
        Assert.Equal({0, 0, "", -1, 0, 0}, {r(0).x, r(0).y, r(0).PrintString, r(0).red, r(0).green, r(0).blue})
        Assert.Equal({"", 0, 0, 0}, {r(1).Style, r(1).x3, r(1).y3, r(1).count})
        Assert.Equal({"12", "", ""}, {r(2).Size, r(2).Style, r(2).Font})
        Assert.Equal("1.2", r(3).PrintString)
        Assert.Equal({255, 0, 0}, {r(4).red, r(4).green, r(4).blue})
        Assert.Null(r(5).PrintString)
    End Sub

    <Fact>
    Public Sub Print_WrapsStringsInsideTheChosenPaper()
        Choose(Script("STRING|0|700|" & New String("a"c, 4000)))
        Assert.NotNull(Press("btnPrint", "A5"))
        Dim text = Ink(DrawPage(), New Rectangle(0, 0, 827, 1169))
        Assert.True(text.Right <= 585 AndAlso text.Bottom <= 827)
    End Sub

    <Fact>
    Public Sub Print_OpensNoPreview_ForAMissingScriptOrAPaperThePrinterLacks()
        Dim name = Script("DRAWBOX|0|0|10|10")
        Choose(name)
        Assert.Null(Press("btnPrint", "B4"))
        Assert.NotNull(Press("btnPrint", "A5"))
        Choose(name & ".missing")
        Assert.Null(Press("btnPrint"))
    End Sub
End Class
