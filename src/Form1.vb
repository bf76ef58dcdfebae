' Reads a tab-separated layout script from a Shift-JIS text file, turns each non-empty line into a
' record in the shared PrintData list, and shows a print preview that replays those records page
' by page. btnPrint_Click reads and parses the file, then calls PrintMain, which sets up the
' PrintDocument, the paper size and the float edges. pd_PrintPage then runs once per page, walking
' the records from printRunPosition and drawing text, lines, boxes and images until a BREAK or the
' last record. DirectPrintString wraps and draws the text for STRING, PAGE, FLOATBOX and
' FLOATSTRING records. Font, brush, pen and position state live in shared fields and locals that
' carry from one record to the next, so the order of commands in the script matters.
Imports System.Drawing.Printing
Imports System.Text
Imports System.IO.Stream
Imports System.IO
Imports System.Drawing

Public Class Form1
    ''' <summary>
    ''' One record per non-empty script line. Fields are shared between commands, and only the ones
    ''' a command uses are filled. red, green and blue start at -1 to mean "not given"; a STRING
    ''' takes 0 for a missing green or blue.
    ''' </summary>
    Private Class PrintDataClass
        ''' <summary>
        ''' Command keyword copied from the first field. pd_PrintPage picks its branch from it. A
        ''' record with an unknown keyword keeps Nothing here, matches no branch and is skipped when
        ''' drawing.
        ''' </summary>
        Public PrintType As String
        Public x As Integer
        Public y As Integer
        Public PrintString As String

        ''' <summary>
        ''' Second corner or end point, used by FLOATBOX, LINE, LINELOOP, DRAWBOX and IMG.
        ''' </summary>
        Public x2 As Integer
        Public y2 As Integer

        ''' <summary>
        ''' x3 and y3 are the offset added per repetition, and count is the number of repetitions;
        ''' only LINELOOP fills them.
        ''' </summary>
        Public x3 As Integer
        Public y3 As Integer
        Public count As Integer

        ''' <summary>
        ''' FONT fills all three of these fields, while LINE and LINELOOP use only Style, for the
        ''' dash pattern. Size stays a string until the Font is built.
        ''' </summary>
        Public Style As String
        Public Font As String
        Public Size As String

        Public red As Integer
        Public green As Integer
        Public blue As Integer
    End Class
    'レイアウト記述をもとに書かれる行データ
    Private Shared PrintData As New ArrayList

    ''' <summary>
    ''' The current text font. PrintMain resets it to a 10-point default on each print, and FONT
    ''' records replace it, so the new font also holds on later pages of the same run.
    ''' </summary>
    Private Shared printFont As Font
    ''' <summary>
    ''' Page counter. It is raised at the start of each PrintPage call, printed by PAGE, and cleared
    ''' once the last record has been drawn.
    ''' </summary>
    Private Shared PrintPages As Integer
    Private Shared PrintStartPos As Integer
    Private Shared printingPosition As Integer 'その行のどこまで印刷したか
    Private Shared printRunPosition As Integer '何行目を処理中か
    ''' <summary>
    ''' Text colour and DRAWBOX fill. Each COLOR record replaces it.
    ''' </summary>
    Private Shared printBrush As New SolidBrush(Color.Black)

    ''' <summary>
    ''' Fill drawn behind a STRING that gave a red value. It is rebuilt from that record's colour
    ''' each time.
    ''' </summary>
    Private Shared backgroundBrush As New SolidBrush(Color.Black)
    ''' <summary>
    ''' One-pixel pen for LINE and LINELOOP. COLOR replaces it, and each line command sets its dash
    ''' style before drawing.
    ''' </summary>
    Private Shared DrawPen As New Pen(Color.Black, 1)

    '直接指定印刷（全体）
    Private Shared filename As String
    Private Shared FloatTop As Integer
    ''' <summary>
    ''' Of the float fields, pd_PrintPage reads only FloatRight and FloatBottom, as the right and
    ''' bottom limits for STRING text.
    ''' </summary>
    Private Shared FloatRight As Integer
    Private Shared FloatBottom As Integer
    Private Shared FloatLeft As Integer
    Private Shared FloatPitch As Double

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Selects the first paper size so that PrintMain always finds a selected item.
        cmbPaperSize.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Parses the whole script into PrintData, then previews it. The file dialog appears only when
    ''' no file was chosen earlier. Because filename is shared and kept, later prints reuse the same
    ''' file without asking.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Dim contents As String = ""
        ' In VB, a String that is still Nothing compares equal to "", so the first click also
        ' prompts.
        If filename = "" Then
            filename = SelectFileWindow("原稿のファイルを選択してください", "テキスト ファイル (*.txt)|*.txt|すべてのファイル (*.*)|*.*")
        End If

        If filename = "" Then
            Return
        Else
            ' A path that no longer exists ends the click silently.
            If Not System.IO.File.Exists(filename) Then
                Return
            End If
        End If
        ' The script is decoded as Shift-JIS, so text in other encodings will come out garbled.
        Dim sr As New System.IO.StreamReader(filename, _
        System.Text.Encoding.GetEncoding("shift_jis"))
        Dim line As String
        '１行ずつ読み込む
        While True
            ' ReadLine accepts CR, LF or CRLF endings. Rejoining with vbNewLine gives the parse
            ' loop below one uniform form.
            line = sr.ReadLine()
            If line Is Nothing Then
                Exit While
            End If
            contents = contents & line & vbNewLine
        End While

        sr.Close()

        '一行の中に書かれている文字を解釈して、PrintDataに代入
        Dim sr2 As New System.IO.StringReader(contents)
        ' Records are rebuilt from scratch on every print, so an edited script is picked up on the
        ' next click.
        PrintData.Clear()
        Dim NextLine As String
        Dim LineData As PrintDataClass

        While sr2.Peek() > -1
            NextLine = sr2.ReadLine
            '空行のときは飛ばす
            If NextLine = "" Then
                Continue While
            End If

            ' Fields are positional and tab-separated. For example,
            ' "STRING<tab>100<tab>200<tab>Hi<tab>255" gives x=100, y=200, text "Hi" and red 255,
            ' with green and blue defaulting to 0, which produces a red background.
            Dim LineParam() As String = NextLine.Split(ControlChars.Tab)

            LineData = New PrintDataClass
            ' -1 marks a colour as not given. For STRING, a red of -1 means no background fill.
            LineData.red = -1
            LineData.green = -1
            LineData.blue = -1

            ' STRING takes x, y, the text and an optional background R, G, B. A non-numeric or
            ' missing coordinate becomes 0.
            If LineParam(0) = "STRING" Then
                LineData.PrintType = "STRING"
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    ' The numeric string is converted to Integer implicitly, so a decimal such as
                    ' 12.6 is rounded to 13.
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 Then
                    LineData.PrintString = LineParam(3)
                Else
                    LineData.PrintString = ""
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    ' Only red decides whether a background is drawn. Once red is given, a missing
                    ' green or blue counts as 0.
                    LineData.red = LineParam(4)
                Else
                    LineData.red = -1
                End If
                If LineParam.Length > 5 AndAlso IsNumeric(LineParam(5)) Then
                    LineData.green = CInt(LineParam(5))
                Else
                    LineData.green = 0
                End If
                If LineParam.Length > 6 AndAlso IsNumeric(LineParam(6)) Then
                    LineData.blue = CInt(LineParam(6))
                Else
                    LineData.blue = 0
                End If
            ElseIf LineParam(0) = "PAGE" Then
                ' PAGE takes only the x and y where the current page number is printed.
                LineData.PrintType = "PAGE"
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
            ElseIf LineParam(0) = "BREAK" Then
                ' BREAK has no fields and ends the current page.
                LineData.PrintType = "BREAK"
            ElseIf LineParam(0) = "FONT" Then
                ',フォント名、大きさ、太字
                LineData.PrintType = "FONT"
                ' FONT takes size, style and font name in that order. The size defaults to 12 when
                ' it is not numeric.
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.Size = LineParam(1)
                Else
                    LineData.Size = "12"
                End If
                If LineParam.Length > 2 Then
                    LineData.Style = LineParam(2)
                Else
                    LineData.Style = ""
                End If
                If LineParam.Length > 3 Then
                    LineData.Font = LineParam(3)
                Else
                    LineData.Font = ""
                End If
            ElseIf LineParam(0) = "COLOR" Then
                ' COLOR takes R, G and B, each defaulting to 0, so a bare COLOR means black.
                ' Values outside 0 to 255 make Color.FromArgb throw when the page is drawn.
                LineData.PrintType = "COLOR"
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.red = LineParam(1)
                Else
                    LineData.red = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.green = CInt(LineParam(2))
                Else
                    LineData.green = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.blue = CInt(LineParam(3))
                Else
                    LineData.blue = 0
                End If
            ElseIf LineParam(0) = "FLOATBOX" Then
                'フロート印刷ボックスを設定
                LineData.PrintType = "FLOATBOX"
                ' FLOATBOX takes a box from x,y to x2,y2 plus text. The text wraps inside the box,
                ' and later FLOATSTRING records continue in the same box.
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.x2 = CInt(LineParam(3))
                Else
                    LineData.x2 = 0
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    LineData.y2 = CInt(LineParam(4))
                Else
                    LineData.y2 = 0
                End If
                If LineParam.Length > 5 Then
                    LineData.PrintString = LineParam(5)
                Else
                    LineData.PrintString = ""
                End If
            ElseIf LineParam(0) = "FLOATSTRING" Then
                ' FLOATSTRING carries only text. Its position and limits come from the drawing
                ' state left by earlier records on the same page.
                LineData.PrintType = "FLOATSTRING"
                If LineParam.Length > 1 Then
                    LineData.PrintString = LineParam(1)
                Else
                    LineData.PrintString = ""
                End If
            ElseIf LineParam(0) = "PITCH" Then
                LineData.PrintType = "PITCH"
                'フロートピッチ行数の設定
                'フロートピッチ変更の場合、１行分を消費する
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    ' The pitch is stored as text and converted to Double only when the page is
                    ' drawn.
                    LineData.PrintString = LineParam(1)
                Else
                    LineData.PrintString = "1.2"
                End If
            ElseIf LineParam(0) = "LINE" Then
                'ラインの描画
                LineData.PrintType = "LINE"
                ' LINE takes start x,y, end x2,y2, and a style of DASH or DOT; any other style
                ' draws a solid line.
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.x2 = CInt(LineParam(3))
                Else
                    LineData.x2 = 0
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    LineData.y2 = CInt(LineParam(4))
                Else
                    LineData.y2 = 0
                End If
                If LineParam.Length > 5 Then
                    LineData.Style = LineParam(5)
                Else
                    LineData.Style = ""
                End If
            ElseIf LineParam(0) = "LINELOOP" Then
                ' LINELOOP is a LINE repeated count times, each copy shifted by x3,y3.
                LineData.PrintType = "LINELOOP"
                'ラインの描画
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.x2 = CInt(LineParam(3))
                Else
                    LineData.x2 = 0
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    LineData.y2 = CInt(LineParam(4))
                Else
                    LineData.y2 = 0
                End If
                If LineParam.Length > 5 Then
                    LineData.Style = LineParam(5)
                Else
                    LineData.Style = ""
                End If
                If LineParam.Length > 6 AndAlso IsNumeric(LineParam(6)) Then
                    LineData.x3 = CInt(LineParam(6))
                Else
                    LineData.x3 = 0
                End If
                If LineParam.Length > 7 AndAlso IsNumeric(LineParam(7)) Then
                    LineData.y3 = CInt(LineParam(7))
                Else
                    LineData.y3 = 0
                End If
                If LineParam.Length > 8 AndAlso IsNumeric(LineParam(8)) Then
                    LineData.count = CInt(LineParam(8))
                Else
                    LineData.count = 0
                End If
            ElseIf LineParam(0) = "DRAWBOX" Then
                ',x,y,x2,y2,塗りつぶし色(R,G,B)
                LineData.PrintType = "DRAWBOX"
                ' DRAWBOX reads four coordinates only. Its fill comes from the brush set by the
                ' most recent COLOR.
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = LineParam(1)
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.x2 = CInt(LineParam(3))
                Else
                    LineData.x2 = 0
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    LineData.y2 = CInt(LineParam(4))
                Else
                    LineData.y2 = 0
                End If
            ElseIf LineParam(0) = "IMG" Then
                'x,y,x2,y2,ファイル名
                LineData.PrintType = "IMG"
                ' IMG takes x, y, x2, y2 and a file path. When x2 or y2 is 0, the image keeps its
                ' own width or height.
                If LineParam.Length > 1 AndAlso IsNumeric(LineParam(1)) Then
                    LineData.x = CInt(LineParam(1))
                Else
                    LineData.x = 0
                End If
                If LineParam.Length > 2 AndAlso IsNumeric(LineParam(2)) Then
                    LineData.y = CInt(LineParam(2))
                Else
                    LineData.y = 0
                End If
                If LineParam.Length > 3 AndAlso IsNumeric(LineParam(3)) Then
                    LineData.x2 = CInt(LineParam(3))
                Else
                    LineData.x2 = 0
                End If
                If LineParam.Length > 4 AndAlso IsNumeric(LineParam(4)) Then
                    LineData.y2 = CInt(LineParam(4))
                Else
                    LineData.y2 = 0
                End If
                If LineParam.Length > 5 Then
                    ' When the path is omitted, PrintString stays Nothing, File.Exists returns
                    ' False for it, and nothing is drawn.
                    LineData.PrintString = LineParam(5)
                End If
            End If
            PrintData.Add(LineData)
        End While
        ' Records are complete at this point. Everything that draws reads them through the shared
        ' list.
        PrintMain()
    End Sub

    ''' <summary>
    ''' Prepares a PrintDocument with zero margins and the chosen paper, resets the walk state, and
    ''' previews the output only when the printer offers that paper.
    ''' </summary>
    Private Sub PrintMain()
        Dim pps As String = cmbPaperSize.SelectedItem
        ' The font is reset here so that a FONT from a previous print does not carry into this
        ' one.
        printFont = New Font("ＭＳ Ｐゴシック", 10)

        Dim pd As New PrintDocument
        AddHandler pd.PrintPage, AddressOf pd_PrintPage
        ' With all margins at 0, MarginBounds equals the page bounds, so y_max in pd_PrintPage
        ' becomes the bottom edge of the paper.
        pd.DefaultPageSettings.Margins.Top = 0
        pd.DefaultPageSettings.Margins.Bottom = 0
        pd.DefaultPageSettings.Margins.Left = 0
        pd.DefaultPageSettings.Margins.Right = 0
        ' Starts the record walk at the first record for this print.
        printRunPosition = 0
        '印刷する用紙サイズの設定
        FloatTop = 0
        FloatLeft = 0
        ' The float edges are reset on each print; only the right and bottom edges are set from
        ' the paper below.
        FloatPitch = 1.2


        Dim ppk As Printing.PaperKind
        ' Any item not listed here falls back to A4.
        If pps = "A4" Then
            ppk = Printing.PaperKind.A4
        ElseIf pps = "B4" Then
            ppk = Printing.PaperKind.B4
        ElseIf pps = "B5" Then
            ppk = Printing.PaperKind.B5
        ElseIf pps = "A5" Then
            ppk = Printing.PaperKind.A5
        ElseIf pps = "A6" Then
            ppk = Printing.PaperKind.A6
        ElseIf pps = "はがき" Then
            ppk = Printing.PaperKind.JapanesePostcard
        ElseIf pps = "A3" Then
            ppk = Printing.PaperKind.A3
        ElseIf pps = "A2" Then
            ppk = Printing.PaperKind.A2
        Else
            ppk = Printing.PaperKind.A4
        End If

        'プリンタがppkの用紙に対応しているか調べる
        Dim f As Boolean = False
        ' Every size the printer reports is checked. If several match, the last one wins.
        Dim ps As System.Drawing.Printing.PaperSize
        For Each ps In pd.PrinterSettings.PaperSizes
            If ps.Kind = ppk Then
                pd.DefaultPageSettings.PaperSize = ps
                f = True
            End If
        Next
        ' FloatRight and FloatBottom are the edges of the chosen paper, or of the printer's
        ' default paper when it lacks the chosen one.
        FloatRight = pd.DefaultPageSettings.Bounds.Right
        ' Both edges are in the page's hundredths-of-an-inch units, the same units the records'
        ' coordinates use.
        FloatBottom = pd.DefaultPageSettings.Bounds.Bottom

        ' If the printer lacks the chosen paper, nothing is shown and nothing prints.
        If f Then
            Dim ppd As New PrintPreviewDialog
            ppd.Document = pd
            ppd.Size = New Drawing.Size(600, 800)
            ' The preview raises PrintPage once per page until HasMorePages is False. Printing
            ' from the dialog runs a fresh pass, which works because the walk state is reset at
            ' the end of each pass.
            ppd.ShowDialog()
            ppd.Dispose()
        End If
        pd.Dispose()
    End Sub

    ''' <summary>
    ''' Draws one page by walking records from printRunPosition. It stops at a BREAK or at the end
    ''' of the list, and its last step decides whether another page follows.
    ''' </summary>
    Private Shared Sub pd_PrintPage(ByVal sender As Object, _
    ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        'マージンを考慮して印字可能サイズを求める
        Dim x_max As Integer
        Dim y_max As Integer
        ' float_y_max is local, so it is 0 at the start of each page. A FLOATSTRING that runs
        ' before any FLOATBOX on that page has a bottom limit of 0, and it draws nothing unless y
        ' is negative.
        Dim float_y_max As Integer
        Dim line_max As Integer
        Dim CR_margin As Double
        Dim x As Integer
        Dim y As Integer = 30 '初期印字Ｙ座標
        Dim PrintStr As String = ""

        line_max = 999 '行制限 現在は無制限
        ' CR_margin is also local, so a PITCH lasts only until the end of its page.
        CR_margin = 1.2 '通常１．２の行間

        y_max = e.MarginBounds.Bottom

        e.HasMorePages = False

        ' The first call of a pass makes this 1, so the first page prints as "1".
        PrintPages += 1

        ' PrintData holds plain Objects, so members are reached by late binding, which matches
        ' names regardless of case. That is why printtype and style still find PrintType and
        ' Style.
        For I As Integer = printRunPosition To PrintData.Count - 1
            ' printRunPosition is advanced before each record is handled. When a BREAK leaves the
            ' loop, the next page therefore resumes at the record after it.
            printingPosition = 0 'その行の何文字目まで印刷済みかのカウンタを初期化
            'この行の処理に移った合図だから、あらかじめ１行分進める
            printRunPosition += 1

            '実際に印刷するデータオブジェクトから印刷内容やフォントを解釈して印刷
            If PrintData(I).printtype = "STRING" Then
                'X座標は指定行に出力されたデータにある
                x = PrintData(I).x
                'Ｘ座標の計算・・ページの横幅から右より少し内側
                x_max = e.PageSettings.PrintableArea.Width - e.PageSettings.Margins.Left - e.PageSettings.Margins.Right
                'フロート調整
                If x_max > FloatRight Then
                    ' This keeps STRING text inside FloatRight, the right edge of the chosen paper
                    ' taken in PrintMain.
                    x_max = FloatRight
                End If

                ' The y from the record fixes the start of each STRING. Because DirectPrintString
                ' takes y by reference, y ends up below the last drawn line, where a following
                ' FLOATSTRING would continue.
                y = PrintData(I).y
                PrintStr = PrintData(I).PrintString
                'フロートで印刷したデータが書かれていたら消臭をしなおす
                y_max = FloatBottom

                ' A non-negative red means a background was requested. The previous brush is
                ' disposed before the new one is built from this record's colour.
                If PrintData(I).red >= 0 Then
                    backgroundBrush.Dispose()
                    backgroundBrush = New SolidBrush(Color.FromArgb(255, _
                        PrintData(I).red, _
                        PrintData(I).green, _
                        PrintData(I).blue))
                    DirectPrintString(e, x_max, y_max, line_max, _
                    PrintStr, printFont, x, y, True, CR_margin, True)
                Else
                    DirectPrintString(e, x_max, y_max, line_max, _
                    PrintStr, printFont, x, y, True, CR_margin, False)
                End If

                ' Restores the page-bottom limit so that a later PAGE is not held to FloatBottom.
                y_max = e.MarginBounds.Bottom
            ElseIf PrintData(I).printtype = "PAGE" Then
                '20090728
                x = PrintData(I).x
                'Ｘ座標の計算・・ページの横幅から右より少し内側
                x_max = e.PageSettings.PrintableArea.Width - e.PageSettings.Margins.Left - _
                e.PageSettings.Margins.Right - x
                ' For PAGE, x_max is also reduced by x, so the number has less room than a STRING
                ' at the same x.
                y = PrintData(I).y
                PrintStr = PrintPages.ToString
                DirectPrintString(e, x_max, y_max, line_max, _
                PrintStr, printFont, x, y, True, CR_margin, False)
            ElseIf PrintData(I).printtype = "FONT" Then
                '20090708 strStyleは"BOLD"か""
                Dim ff As FontStyle = FontStyle.Regular
                ' Any style other than BOLD or ITALIC leaves the font Regular.
                If PrintData(I).Style = "" Then
                    ff = FontStyle.Regular
                ElseIf PrintData(I).Style = "BOLD" Then
                    ff = FontStyle.Bold
                ElseIf PrintData(I).Style = "ITALIC" Then
                    ff = FontStyle.Italic
                End If
                ' Size is converted from its stored string. The new font applies to all following
                ' text, including on later pages.
                printFont = New Font(PrintData(I).Font.ToString, PrintData(I).Size, ff)

            ElseIf PrintData(I).printtype = "COLOR" Then
                '色を変える場合の処理
                printBrush.Dispose()
                ' The brush and the pen are replaced together, so one COLOR sets the text, box
                ' fill and line colour at once.
                printBrush = New SolidBrush(Color.FromArgb(255, _
                PrintData(I).red, _
                PrintData(I).green, _
                PrintData(I).blue))

                DrawPen.Dispose()
                DrawPen = New Pen(Color.FromArgb(255, _
                PrintData(I).red, _
                PrintData(I).green, _
                PrintData(I).blue), 1)

            ElseIf PrintData(I).printtype = "BREAK" Then
                ' The check after the loop decides HasMorePages in the end. If the BREAK is the
                ' last record, printRunPosition equals Count and no further page is requested.
                e.HasMorePages = True
                Exit For
            ElseIf PrintData(I).printtype = "FLOATBOX" Then
                ' x_max is capped at the box's right edge x2, and the text stops before y2.
                ' float_y_max keeps y2 so that FLOATSTRING can reuse the limit.
                x = PrintData(I).x
                'Ｘ座標の計算・・ページの横幅から右より少し内側
                x_max = e.PageSettings.PrintableArea.Width - e.PageSettings.Margins.Left - _
                e.PageSettings.Margins.Right
                'フロートBOX調整
                If x_max > PrintData(I).x2 Then
                    x_max = PrintData(I).x2
                End If

                y = PrintData(I).y
                float_y_max = PrintData(I).y2
                PrintStr = PrintData(I).PrintString
                DirectPrintString(e, x_max, PrintData(I).y2, line_max, _
                PrintStr, printFont, x, y, True, CR_margin, False)
            ElseIf PrintData(I).printtype = "FLOATSTRING" Then
                ' Reuses x, x_max, y and float_y_max as the last text command left them. After a
                ' FLOATBOX, the text therefore continues just below the box's earlier lines.
                PrintStr = PrintData(I).PrintString
                DirectPrintString(e, x_max, float_y_max, line_max, _
                PrintStr, printFont, x, y, True, CR_margin, False)
            ElseIf PrintData(I).printtype = "PITCH" Then
                ' The stored pitch string is converted to Double here. For example, "1.5" makes
                ' each following line advance by 1.5 times the font height.
                CR_margin = PrintData(I).PrintString
            ElseIf PrintData(I).printtype = "LINE" Then
                'ライン色も選択できるようにする・・１ピクセル点線のみ
                If PrintData(I).style = "DASH" Then
                    ' The dash style is set on every LINE because the shared pen keeps whatever
                    ' style the last line command gave it.
                    DrawPen.DashStyle = Drawing2D.DashStyle.Dash
                ElseIf PrintData(I).style = "DOT" Then
                    DrawPen.DashStyle = Drawing2D.DashStyle.Dot
                Else
                    DrawPen.DashStyle = Drawing2D.DashStyle.Solid
                End If
                e.Graphics.DrawLine(DrawPen, _
                PrintData(I).x, _
                PrintData(I).y, _
                PrintData(I).x2, _
                PrintData(I).y2)
            ElseIf PrintData(I).printtype = "LINELOOP" Then
                If PrintData(I).style = "DASH" Then
                    DrawPen.DashStyle = Drawing2D.DashStyle.Dash
                ElseIf PrintData(I).style = "DOT" Then
                    DrawPen.DashStyle = Drawing2D.DashStyle.Dot
                Else
                    DrawPen.DashStyle = Drawing2D.DashStyle.Solid
                End If
                ' The i-th copy is shifted by i times x3,y3. For example, with count 3, y=100 and
                ' y3=20, lines are drawn at y 100, 120 and 140. A count of 0 draws nothing.
                For II As Integer = 0 To PrintData(I).Count - 1
                    e.Graphics.DrawLine(DrawPen, _
                    PrintData(I).x + PrintData(I).x3 * II, _
                    PrintData(I).y + PrintData(I).y3 * II, _
                    PrintData(I).x2 + PrintData(I).x3 * II, _
                    PrintData(I).y2 + PrintData(I).y3 * II)
                Next II
            ElseIf PrintData(I).printtype = "DRAWBOX" Then
                ' The size is taken from the two corners. For example, x=10 and x2=110 give a
                ' width of 100.
                e.Graphics.FillRectangle(printBrush, PrintData(I).x, PrintData(I).y, _
                PrintData(I).x2 - PrintData(I).x, PrintData(I).y2 - PrintData(I).y)
            ElseIf PrintData(I).printtype = "IMG" Then
                '画像印刷
                If System.IO.File.Exists(PrintData(I).PrintString) Then
                    Dim imgp As Image
                    ' The image is loaded from disk for each IMG record and disposed right after
                    ' drawing, which releases the file.
                    imgp = Image.FromFile(PrintData(I).PrintString)

                    x = PrintData(I).x
                    y = PrintData(I).y

                    Dim width As Integer, height As Integer
                    ' A zero x2 keeps the image's own width. Otherwise the width runs to x2; for
                    ' example, x=50 and x2=250 give 200.
                    If PrintData(I).x2 = 0 Then
                        width = imgp.Width
                    Else
                        width = PrintData(I).x2 - PrintData(I).x
                    End If
                    If PrintData(I).y2 = 0 Then
                        height = imgp.Height
                    Else
                        height = PrintData(I).y2 - PrintData(I).y
                    End If

                    e.Graphics.DrawImage(imgp, x, y, width, height)
                    imgp.Dispose()

                End If
            End If
        Next

        ' When every record has been handled, the counters are reset. The next pass, such as
        ' printing from the preview, can then start again at record 0 and page 1.
        If PrintData.Count <= printRunPosition Then
            e.HasMorePages = False
            printRunPosition = 0
            PrintPages = 0
        Else
            e.HasMorePages = True
        End If
    End Sub

    ''' <summary>
    ''' Wraps PrintStr into lines that fit between x and x_max, starting a new line at each vbLf,
    ''' and draws lines until the next one would pass y_max. y advances by the font height times
    ''' CR_margin for each line, and the caller sees the new y.
    ''' </summary>
    Public Shared Sub DirectPrintString(ByVal e As PrintPageEventArgs, _
    ByVal x_max As Integer, ByVal y_max As Integer, ByVal line_max As Integer, _
     ByVal PrintStr As String, ByVal printFont As Font, _
     ByVal x As Integer, ByRef y As Integer, ByVal isCR As Boolean, ByVal CR_margin As Double, _
     ByVal isBackground As Boolean)
        ' Counts wrapped lines against line_max. A line_max of 999 caps the text at 1000 wrapped
        ' lines.
        Dim NowPline As Integer = 0
        Dim straji As Integer = 0
        Dim NowString As String

        ' The widest right edge measured so far. It is not reset per line, so each background
        ' rectangle is as wide as the widest line drawn before it.
        Dim x_max_max As Integer = 0

        Dim y_tmp As Integer = y

        NowString = ""

        ' A line is started only if a whole font height fits above y_max. For example, with y=30,
        ' a height of 13 and y_max 40, nothing is drawn.
        While (y_max > (y + printFont.Height)) AndAlso straji < PrintStr.Length
            '行を選択
            NowString = ""
            While True
                '１文字タスク
                '１文字だけ調べて文字列の最後の場合はBREAK
                If straji >= PrintStr.Length Then
                    ' Moving past the end makes the outer check fail, so the last partial line is
                    ' drawn and the loop ends.
                    straji += 1
                    Exit While
                End If
                If PrintStr(straji) = vbLf Then
                    ' The line break character itself is consumed and not drawn.
                    straji += 1
                    Exit While
                End If
                '文字を繋げていく
                NowString = NowString & PrintStr(straji)
                '文字列の判定
                If e.Graphics.MeasureString(NowString, _
                 printFont).Width + x > x_max Then
                    ' The character that overflowed is dropped here. Because this path exits
                    ' before straji advances, that same character starts the next line.
                    NowString = NowString.Substring(0, NowString.Length - 1)
                    'CR処理
                    NowPline += 1
                    '指定した長さに達しているかどうか
                    If NowPline > line_max Then
                        '行制限を超えている
                        '改行次の印字のために印字データを１行分だけずらす
                        While (straji < PrintStr.Length)
                            ' Past line_max, the rest of the string is skipped by moving straji to
                            ' its end.
                            straji += 1
                        End While
                        NowPline = 0
                        Exit While
                    Else
                        Exit While
                    End If

                End If

                ' MeasureString is called again here only to widen the background area.
                If (e.Graphics.MeasureString(NowString, printFont).Width + x) > x_max_max Then
                    x_max_max = e.Graphics.MeasureString(NowString, printFont).Width + x
                End If

                straji += 1
            End While

            ' The background is filled before the text so that the text stays visible on top.
            If isBackground Then
                e.Graphics.FillRectangle(backgroundBrush, x, y _
               , x_max_max - x, printFont.GetHeight(e.Graphics))
                e.Graphics.DrawString(NowString, printFont, printBrush, x, y)
            Else
                e.Graphics.DrawString(NowString, printFont, printBrush, x, y)
            End If
            ' y is an Integer, so the step is rounded. For example, a height of 13.3 at pitch 1.2
            ' moves y from 30 to 46.
            y = y + printFont.GetHeight(e.Graphics) * CR_margin

        End While
        ' y の値は引数に渡されるので、その値を書き換えると


        If Not isCR Then
            ' With isCR False the caller's y is restored, so later output does not move. The
            ' calls in this class pass True.
            y = y_tmp
        End If

    End Sub

    ''' <summary>
    ''' Shows an open-file dialog that starts in the application folder and returns the chosen path,
    ''' or "" on cancel.
    ''' </summary>
    Private Function SelectFileWindow(ByVal title As String, ByVal filetype As String) As String
        Dim ofd As New OpenFileDialog()

        ofd.InitialDirectory = My.Application.Info.DirectoryPath & "\"
        ofd.Filter = filetype
        ofd.FilterIndex = 0
        ofd.Title = title
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True

        ' On cancel, the file name is cleared so that callers can test for "".
        If ofd.ShowDialog() <> DialogResult.OK Then
            ofd.FileName = ""
        End If

        Return ofd.FileName
    End Function
    ''' <summary>
    ''' Stores the chosen script in the shared filename for the next print. Cancelling keeps the
    ''' earlier choice.
    ''' </summary>
    Private Sub btnFileSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileSelect.Click
        Dim filename2 As String = ""

        filename2 = SelectFileWindow("ファイルを選択してください", "テキスト ファイル (*.txt)|*.csv;*.txt|すべてのファイル (*.*)|*.*")
        If filename2 = "" Then
            Return
        Else
            filename = filename2
        End If

    End Sub
End Class
