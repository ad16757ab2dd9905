' Stand-in for the report rendering engine behind Microsoft.Reporting's LocalReport: a plain
' renderer of the data sources it is given. Only the page size and margins are read from the
' report definition (.rdl/.rdlc, when the file is there) or the deviceInfo; the layout is its own:
'   PDF   - title (report file name), then each data source as a table: a line of column names
'           and one line per data row (wrapped when wider than the page), Helvetica, new pages as needed.
'   Excel - each data source as CSV text (UTF-8).
'   Image - one EMF page per data row, laid out as a label: one line per field, Byte() fields drawn
'           as pictures. The page is drawn with System.Drawing and stored as filled rectangles
'           (EMR_POLYPOLYGON16), a form libgdiplus's Metafile plays.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Friend Module ReportRenderer
    Private Const PtPerMm As Double = 72 / 25.4
    Private Const ImageDpi As Integer = 200

    Private Class PageSetup
        Public Title As String
        ' all in points
        Public Width As Double = 210 * PtPerMm
        Public Height As Double = 297 * PtPerMm
        Public Left As Double = 10 * PtPerMm
        Public Top As Double = 10 * PtPerMm
        Public Right As Double = 10 * PtPerMm
        Public Bottom As Double = 10 * PtPerMm
    End Class

    Private Class TextLine
        Public X, Y, Size As Double
        Public Text As String
    End Class

    Friend Function Render(ByVal format As String, ByVal deviceInfo As String, ByVal reportPath As String,
                           ByVal tables As List(Of KeyValuePair(Of String, DataTable)),
                           ByRef mimeType As String, ByRef encoding As String, ByRef extension As String) As Byte()
        ' Every format except PDF and Excel throws here, including Image and Word, which
        ' LocalReport.Render accepts; in this stub, label pages come only from RenderImages.
        Select Case UCase(format & "")
            Case "PDF"
                mimeType = "application/pdf"
                encoding = Nothing
                extension = "pdf"
                Dim setup As PageSetup = ReadSetup(deviceInfo, reportPath)
                ' Each data row becomes a line of text joined with " | ", and the report body's
                ' text boxes, tables and expressions are never read. LocalReport lays out pages
                ' from that report design.
                Return WritePdf(setup, TablePages(setup, tables))
            ' Excel output here is comma-separated UTF-8 text with the csv extension and text/csv
            ' type. LocalReport's Excel rendering instead produces a workbook with the xls
            ' extension and the application/vnd.ms-excel type.
            Case "EXCEL"
                mimeType = "text/csv"
                encoding = "utf-8"
                extension = "csv"
                Return WriteCsv(tables)
            Case Else
                Throw New NotSupportedException("Rendering format '" & format & "' is not supported.")
        End Select
    End Function

    Friend Function RenderImages(ByVal deviceInfo As String, ByVal reportPath As String,
                                 ByVal tables As List(Of KeyValuePair(Of String, DataTable))) As List(Of Byte())
        ' Only the page size and margins are taken from deviceInfo here. OutputFormat and
        ' DpiX/DpiY are ignored, so pages are always EMF drawn at ImageDpi. LocalReport's image
        ' rendering honours those settings and defaults to TIFF.
        Dim setup As PageSetup = ReadSetup(deviceInfo, reportPath)
        Dim pages As New List(Of Byte())
        ' This stub makes one page per data row of every table, whatever the report design says.
        ' LocalReport paginates by the report's own layout.
        For Each t As KeyValuePair(Of String, DataTable) In tables
            If t.Value Is Nothing Then Continue For
            For Each row As DataRow In t.Value.Rows
                Using bmp As Bitmap = LabelBitmap(setup, row)
                    pages.Add(WriteEmf(setup, bmp))
                End Using
            Next
        Next
        Return pages
    End Function

    ' ---- page setup ---------------------------------------------------------------------------

    Private Function ReadSetup(ByVal deviceInfo As String, ByVal reportPath As String) As PageSetup
        Dim setup As New PageSetup()
        Dim path As String = reportPath & ""
        setup.Title = IO.Path.GetFileNameWithoutExtension(path.Replace("\"c, "/"c))
        If Not File.Exists(path) Then path = path.Replace("\"c, "/"c)
        If path <> "" AndAlso File.Exists(path) Then
            Dim rdl As New XmlDocument()
            rdl.XmlResolver = Nothing
            rdl.Load(path)
            ApplySizes(rdl, setup)
        End If
        If Not String.IsNullOrEmpty(deviceInfo) Then
            Dim dev As New XmlDocument()
            dev.XmlResolver = Nothing
            dev.LoadXml(deviceInfo)
            ApplySizes(dev, setup)
        End If
        Return setup
    End Function

    ' The report definition names margins LeftMargin..., deviceInfo MarginLeft...
    Private Sub ApplySizes(ByVal doc As XmlDocument, ByVal setup As PageSetup)
        setup.Width = SizeOf(doc, "PageWidth", setup.Width)
        setup.Height = SizeOf(doc, "PageHeight", setup.Height)
        setup.Left = SizeOf(doc, "MarginLeft", SizeOf(doc, "LeftMargin", setup.Left))
        setup.Top = SizeOf(doc, "MarginTop", SizeOf(doc, "TopMargin", setup.Top))
        setup.Right = SizeOf(doc, "MarginRight", SizeOf(doc, "RightMargin", setup.Right))
        setup.Bottom = SizeOf(doc, "MarginBottom", SizeOf(doc, "BottomMargin", setup.Bottom))
    End Sub

    ' The last element of that name, as a size such as "50mm", "8.5in", "2cm" or "12pt", in points.
    Private Function SizeOf(ByVal doc As XmlDocument, ByVal name As String, ByVal current As Double) As Double
        Dim nodes As XmlNodeList = doc.GetElementsByTagName(name)
        If nodes.Count = 0 Then Return current
        Dim m As Match = Regex.Match(nodes(nodes.Count - 1).InnerText, "^\s*([0-9]*\.?[0-9]+)\s*(in|cm|mm|pt|pc)?\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return current
        Dim value As Double = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
        Select Case LCase(m.Groups(2).Value)
            Case "cm" : Return value * 10 * PtPerMm
            Case "mm" : Return value * PtPerMm
            Case "pt" : Return value
            Case "pc" : Return value * 12
            Case Else : Return value * 72
        End Select
    End Function

    Private Function FormatValue(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Byte() Then Return "[picture]"
        If TypeOf v Is Date AndAlso CDate(v).TimeOfDay = TimeSpan.Zero Then Return CDate(v).ToShortDateString()
        Return Convert.ToString(v, CultureInfo.CurrentCulture)
    End Function

    ' ---- PDF: tables ----------------------------------------------------------------------------

    Private Function TablePages(ByVal setup As PageSetup, ByVal tables As List(Of KeyValuePair(Of String, DataTable))) As List(Of List(Of TextLine))
        Const BodySize As Double = 9
        Dim pages As New List(Of List(Of TextLine)) From {New List(Of TextLine)}
        Dim y As Double = setup.Top
        Dim usable As Double = Math.Max(1, setup.Width - setup.Left - setup.Right)

        Dim addLine = Sub(text As String, size As Double, indent As Double)
                          Dim lineH As Double = size * 1.25
                          If y + lineH > setup.Height - setup.Bottom AndAlso pages(pages.Count - 1).Count > 0 Then
                              pages.Add(New List(Of TextLine))
                              y = setup.Top
                          End If
                          pages(pages.Count - 1).Add(New TextLine With {.X = setup.Left + indent, .Y = y + size, .Size = size, .Text = text})
                          y += lineH
                      End Sub
        ' Helvetica averages well under 0.6 em a character, so a line of this many fits the width.
        Dim addWrapped = Sub(text As String, size As Double)
                             Dim indent As Double = 0
                             Do
                                 Dim fit As Integer = Math.Max(8, CInt(Math.Floor((usable - indent) / (size * 0.6))))
                                 If text.Length <= fit Then
                                     addLine(text, size, indent)
                                     Exit Do
                                 End If
                                 Dim cut As Integer = text.LastIndexOf(" "c, fit)
                                 If cut < fit \ 2 Then cut = fit
                                 addLine(text.Substring(0, cut), size, indent)
                                 text = text.Substring(cut).TrimStart()
                                 indent = size * 2
                             Loop
                         End Sub

        addWrapped(setup.Title, 14)
        For Each t As KeyValuePair(Of String, DataTable) In tables
            If t.Value Is Nothing Then Continue For
            addLine("", BodySize, 0)
            addWrapped(t.Key, 11)
            addWrapped(String.Join(" | ", t.Value.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)), BodySize)
            For Each row As DataRow In t.Value.Rows
                addWrapped(String.Join(" | ", row.ItemArray.Select(Function(v) FormatValue(v))), BodySize)
            Next
        Next
        Return pages
    End Function

    Private Function WritePdf(ByVal setup As PageSetup, ByVal pages As List(Of List(Of TextLine))) As Byte()
        Dim latin1 As Encoding = Encoding.GetEncoding(28591)
        Dim ms As New MemoryStream()
        Dim offsets As New List(Of Long)
        Dim put = Sub(s As String)
                      Dim b() As Byte = latin1.GetBytes(s)
                      ms.Write(b, 0, b.Length)
                  End Sub
        Dim obj = Sub(body As String)
                      offsets.Add(ms.Position)
                      put(offsets.Count & " 0 obj" & vbLf & body & vbLf & "endobj" & vbLf)
                  End Sub
        Dim num = Function(d As Double) d.ToString("0.##", CultureInfo.InvariantCulture)

        ' 1 catalog, 2 page tree, 3 font, 4 info, then a page and its content for each page
        put("%PDF-1.4" & vbLf)
        Dim kids As New StringBuilder()
        For i As Integer = 0 To pages.Count - 1
            kids.Append(5 + 2 * i & " 0 R ")
        Next
        obj("<< /Type /Catalog /Pages 2 0 R >>")
        obj("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & pages.Count & " >>")
        obj("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
        obj("<< /Title (" & PdfString(setup.Title) & ") >>")
        For i As Integer = 0 To pages.Count - 1
            Dim content As New StringBuilder()
            For Each line As TextLine In pages(i)
                content.Append("BT /F1 " & num(line.Size) & " Tf " & num(line.X) & " " & num(setup.Height - line.Y) &
                               " Td (" & PdfString(line.Text) & ") Tj ET" & vbLf)
            Next
            obj("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & num(setup.Width) & " " & num(setup.Height) &
                "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (6 + 2 * i) & " 0 R >>")
            obj("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & "endstream")
        Next
        Dim xref As Long = ms.Position
        put("xref" & vbLf & "0 " & (offsets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o As Long In offsets
            put(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        put("trailer" & vbLf & "<< /Size " & (offsets.Count + 1) & " /Root 1 0 R /Info 4 0 R >>" & vbLf &
            "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return ms.ToArray()
    End Function

    ' Text for a PDF literal string in WinAnsi: ( ) \ escaped, characters it lacks as "?".
    Private Function PdfString(ByVal s As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In s & ""
            Dim code As Integer = AscW(c)
            If c = "("c OrElse c = ")"c OrElse c = "\"c Then
                sb.Append("\"c).Append(c)
            ElseIf code < 32 Then
                sb.Append(" "c)
            ElseIf code > 255 OrElse (code >= 127 AndAlso code < 160) Then
                sb.Append("?"c)
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ' ---- Excel: CSV ---------------------------------------------------------------------------

    Private Function WriteCsv(ByVal tables As List(Of KeyValuePair(Of String, DataTable))) As Byte()
        Dim sb As New StringBuilder()
        Dim field = Function(s As String) If(s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & s.Replace("""", """""") & """", s)
        For Each t As KeyValuePair(Of String, DataTable) In tables
            If t.Value Is Nothing Then Continue For
            If sb.Length > 0 Then sb.Append(vbCrLf)
            sb.Append(String.Join(",", t.Value.Columns.Cast(Of DataColumn).Select(Function(c) field(c.ColumnName)))).Append(vbCrLf)
            For Each row As DataRow In t.Value.Rows
                sb.Append(String.Join(",", row.ItemArray.Select(Function(v) field(If(TypeOf v Is Byte(), "", FormatValue(v)))))).Append(vbCrLf)
            Next
        Next
        Return Encoding.UTF8.GetBytes(sb.ToString())
    End Function

    ' ---- Image: label pages as EMF ------------------------------------------------------------

    ' One row on one page: each text field on a line, each Byte() field as a picture three lines high.
    Private Function LabelBitmap(ByVal setup As PageSetup, ByVal row As DataRow) As Bitmap
        Dim px = Function(pt As Double) CInt(Math.Round(pt / 72 * ImageDpi))
        Dim bmp As New Bitmap(Math.Max(1, px(setup.Width)), Math.Max(1, px(setup.Height)))
        bmp.SetResolution(ImageDpi, ImageDpi)
        Dim texts As Integer = 0, pictures As Integer = 0
        For Each v As Object In row.ItemArray
            If TypeOf v Is Byte() Then
                pictures += 1
            ElseIf FormatValue(v) <> "" Then
                texts += 1
            End If
        Next
        Dim x0 As Single = px(setup.Left), y As Single = px(setup.Top)
        Dim areaW As Single = Math.Max(1, bmp.Width - x0 - px(setup.Right))
        Dim areaH As Single = Math.Max(1, bmp.Height - y - px(setup.Bottom))
        Dim lineH As Single = Math.Min(areaH / Math.Max(1, texts + 3 * pictures), px(12))
        Dim picH As Single = If(pictures = 0, 0, (areaH - texts * lineH) / pictures)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            Using font As New Font(FontFamily.GenericSansSerif, Math.Max(1, lineH * 0.8F), GraphicsUnit.Pixel),
                  fmt As New StringFormat(StringFormatFlags.NoWrap)
                fmt.Trimming = StringTrimming.Character
                For Each v As Object In row.ItemArray
                    If TypeOf v Is Byte() Then
                        Using pic As Image = Image.FromStream(New MemoryStream(CType(v, Byte())))
                            ' whole-pixel enlargement keeps bars even
                            Dim s As Single = Math.Min(areaW / pic.Width, picH / pic.Height)
                            If s >= 1 Then s = CSng(Math.Floor(s))
                            g.DrawImage(pic, x0 + (areaW - pic.Width * s) / 2, y, pic.Width * s, pic.Height * s)
                        End Using
                        y += picH
                    Else
                        Dim text As String = FormatValue(v)
                        If text = "" Then Continue For
                        g.DrawString(text, font, Brushes.Black, New RectangleF(x0, y, areaW, lineH), fmt)
                        y += lineH
                    End If
                Next
            End Using
        End Using
        Return bmp
    End Function

    ' The dark pixels of the page as black rectangles in an enhanced metafile.
    Private Function WriteEmf(ByVal setup As PageSetup, ByVal bmp As Bitmap) As Byte()
        Dim w As Integer = bmp.Width, h As Integer = bmp.Height
        Dim px(w * h - 1) As Integer
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        For yy As Integer = 0 To h - 1
            Marshal.Copy(data.Scan0 + yy * data.Stride, px, yy * w, w)
        Next
        bmp.UnlockBits(data)

        ' horizontal runs of dark pixels, merged downwards while a run repeats on the next row
        Dim rects As New List(Of Rectangle)
        Dim open As New Dictionary(Of Long, Integer)
        For yy As Integer = 0 To h - 1
            Dim still As New Dictionary(Of Long, Integer)
            Dim xx As Integer = 0
            While xx < w
                If Dark(px(yy * w + xx)) Then
                    Dim start As Integer = xx
                    While xx < w AndAlso Dark(px(yy * w + xx))
                        xx += 1
                    End While
                    Dim key As Long = CLng(start) << 32 Or xx
                    Dim i As Integer
                    If open.TryGetValue(key, i) Then
                        Dim r As Rectangle = rects(i)
                        r.Height += 1
                        rects(i) = r
                    Else
                        rects.Add(New Rectangle(start, yy, xx - start, 1))
                        i = rects.Count - 1
                    End If
                    still(key) = i
                Else
                    xx += 1
                End If
            End While
            open = still
        Next

        Dim body As New MemoryStream()
        Dim bw As New BinaryWriter(body)
        Dim records As Integer = 0
        bw.Write(39) : bw.Write(24) : bw.Write(1) : bw.Write(0) : bw.Write(0) : bw.Write(0)  ' EMR_CREATEBRUSHINDIRECT 1: solid black
        bw.Write(37) : bw.Write(12) : bw.Write(1)                                           ' EMR_SELECTOBJECT brush 1
        bw.Write(37) : bw.Write(12) : bw.Write(&H80000008)                                  ' EMR_SELECTOBJECT NULL_PEN
        records += 3
        For first As Integer = 0 To rects.Count - 1 Step 1000
            Dim n As Integer = Math.Min(1000, rects.Count - first)
            bw.Write(91) : bw.Write(32 + 20 * n)                                            ' EMR_POLYPOLYGON16
            bw.Write(0) : bw.Write(0) : bw.Write(w - 1) : bw.Write(h - 1)
            bw.Write(n) : bw.Write(4 * n)
            For i As Integer = 1 To n
                bw.Write(4)
            Next
            For i As Integer = first To first + n - 1
                Dim r As Rectangle = rects(i)
                bw.Write(CShort(r.Left)) : bw.Write(CShort(r.Top))
                bw.Write(CShort(r.Right)) : bw.Write(CShort(r.Top))
                bw.Write(CShort(r.Right)) : bw.Write(CShort(r.Bottom))
                bw.Write(CShort(r.Left)) : bw.Write(CShort(r.Bottom))
            Next
            records += 1
        Next
        bw.Write(14) : bw.Write(20) : bw.Write(0) : bw.Write(16) : bw.Write(20)             ' EMR_EOF
        records += 1
        bw.Flush()

        Dim wMm As Integer = CInt(setup.Width / PtPerMm), hMm As Integer = CInt(setup.Height / PtPerMm)
        Dim result As New MemoryStream()
        Dim hw As New BinaryWriter(result)
        hw.Write(1) : hw.Write(88)                                                          ' EMR_HEADER
        hw.Write(0) : hw.Write(0) : hw.Write(w - 1) : hw.Write(h - 1)                       ' bounds, pixels
        hw.Write(0) : hw.Write(0) : hw.Write(wMm * 100 - 1) : hw.Write(hMm * 100 - 1)       ' frame, 0.01 mm
        hw.Write(&H464D4520) : hw.Write(&H10000) : hw.Write(CInt(88 + body.Length)) : hw.Write(records + 1)
        hw.Write(CShort(2)) : hw.Write(CShort(0))                                           ' handles, reserved
        hw.Write(0) : hw.Write(0) : hw.Write(0)                                             ' description, palette
        hw.Write(w) : hw.Write(h) : hw.Write(Math.Max(1, wMm)) : hw.Write(Math.Max(1, hMm)) ' reference device
        hw.Write(body.ToArray())
        hw.Flush()
        Return result.ToArray()
    End Function

    Private Function Dark(ByVal argb As Integer) As Boolean
        Dim r As Integer = (argb >> 16) And &HFF, g As Integer = (argb >> 8) And &HFF, b As Integer = argb And &HFF
        Return r * 299 + g * 587 + b * 114 < 128000
    End Function
End Module
