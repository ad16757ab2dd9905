' Stand-in for the ASP.NET Chart web control (System.Web.UI.DataVisualization.Charting is not in Mono).
' A plain renderer: it draws its titles and series (columns or lines) with System.Drawing into a PNG and
' writes an <img> tag with the picture inline as a data: URI, plus an image map for the point tooltips.

<ParseChildren(True), PersistChildren(False)>
Public Class Chart
    Inherits WebControl

    Private ReadOnly titleList As New TitleCollection()
    Private ReadOnly seriesList As New SeriesCollection()
    Private ReadOnly areaList As New ChartAreaCollection()

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Titles As TitleCollection
        Get
            Return titleList
        End Get
    End Property

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Series As SeriesCollection
        Get
            Return seriesList
        End Get
    End Property

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property ChartAreas As ChartAreaCollection
        Get
            Return areaList
        End Get
    End Property

    ''' <summary>Width and height in pixels; 300 each when the markup sets none.</summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim w As Integer = If(Width.IsEmpty, 300, CInt(Width.Value))
        Dim h As Integer = If(Height.IsEmpty, 300, CInt(Height.Value))
        Dim spots As New List(Of ChartPainter.HotSpot)
        Dim png() As Byte = ChartPainter.Paint(Me, w, h, spots)
        Dim id As String = If(ClientID, "")
        Dim mapName As String = If(id = "", "chart", id) & "ImageMap"

        If id <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Id, id)
        writer.AddAttribute(HtmlTextWriterAttribute.Src, "data:image/png;base64," & Convert.ToBase64String(png))
        writer.AddAttribute(HtmlTextWriterAttribute.Width, w.ToString())
        writer.AddAttribute(HtmlTextWriterAttribute.Height, h.ToString())
        writer.AddAttribute(HtmlTextWriterAttribute.Alt, If(titleList.Count > 0, titleList(0).Text, ""))
        If CssClass <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass)
        If spots.Count > 0 Then writer.AddAttribute("usemap", "#" & mapName)
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag()

        If spots.Count > 0 Then
            writer.AddAttribute(HtmlTextWriterAttribute.Name, mapName)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, mapName)
            writer.RenderBeginTag(HtmlTextWriterTag.Map)
            For Each s As ChartPainter.HotSpot In spots
                writer.WriteBeginTag("area")
                writer.WriteAttribute("shape", "rect")
                writer.WriteAttribute("coords", s.Box.Left & "," & s.Box.Top & "," & s.Box.Right & "," & s.Box.Bottom)
                writer.WriteAttribute("title", s.Text, True)
                writer.WriteAttribute("alt", s.Text, True)
                writer.Write(HtmlTextWriter.SelfClosingTagEnd)
            Next
            writer.RenderEndTag()
        End If
    End Sub
End Class

''' <summary>Draws a chart: titles on top, then the chart areas one under another, each with its series.</summary>
Friend NotInheritable Class ChartPainter
    Friend Class HotSpot
        Public Box As Rectangle
        Public Text As String
    End Class

    Private Shared ReadOnly Palette() As Color = {Color.SteelBlue, Color.DarkOrange, Color.SeaGreen, Color.Firebrick, Color.MediumPurple, Color.Goldenrod}

    Private Sub New()
    End Sub

    Friend Shared Function Paint(ByVal chart As Chart, ByVal w As Integer, ByVal h As Integer, ByVal spots As List(Of HotSpot)) As Byte()
        Using bmp As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bmp),
              titleFont As New System.Drawing.Font(FontFamily.GenericSansSerif, 13, FontStyle.Bold, GraphicsUnit.Pixel),
              textFont As New System.Drawing.Font(FontFamily.GenericSansSerif, 11, FontStyle.Regular, GraphicsUnit.Pixel)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.White)
            Dim top As Single = 4
            For Each t As Title In chart.Titles
                Dim size As SizeF = g.MeasureString(t.Text, titleFont, w - 8)
                g.DrawString(t.Text, titleFont, Brushes.Black, New RectangleF(4, top, w - 8, size.Height), New StringFormat() With {.Alignment = StringAlignment.Center})
                top += size.Height + 2
            Next

            Dim areas As New List(Of ChartArea)(chart.ChartAreas)
            If areas.Count = 0 Then areas.Add(New ChartArea())
            Dim band As Single = (h - top) / areas.Count
            For i As Integer = 0 To areas.Count - 1
                ' A series goes to the area it names, or to the first one.
                Dim inArea As New List(Of Series)
                For Each s As Series In chart.Series
                    ' A series whose area name matches no chart area also falls back to the first
                    ' area in this stub, whereas Chart raises an error for an unknown area name.
                    If Math.Max(areas.FindIndex(Function(a) s.ChartArea <> "" AndAlso a.Name = s.ChartArea), 0) = i Then inArea.Add(s)
                Next
                PaintArea(g, textFont, areas(i), inArea, New RectangleF(0, top + i * band, w, band), chart.Series, spots)
            Next

            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    Private Shared Sub PaintArea(ByVal g As Graphics, ByVal font As System.Drawing.Font, ByVal area As ChartArea, ByVal seriesIn As List(Of Series),
                                 ByVal r As RectangleF, ByVal allSeries As SeriesCollection, ByVal spots As List(Of HotSpot))
        ' Y scale: from the lowest to the highest value, always taking in 0, in round steps.
        Dim count As Integer = 0
        Dim minY As Double = 0, maxY As Double = 0
        For Each s As Series In seriesIn
            count = Math.Max(count, s.Points.Count)
            For Each p As DataPoint In s.Points
                If p.IsEmpty Then Continue For
                minY = Math.Min(minY, p.YValues(0))
                maxY = Math.Max(maxY, p.YValues(0))
            Next
        Next
        If maxY = minY Then maxY = minY + 1
        Dim stepY As Double = NiceStep(maxY - minY)
        minY = Math.Floor(minY / stepY) * stepY
        maxY = Math.Ceiling(maxY / stepY) * stepY
        Dim ticks As New List(Of Double)
        For k As Integer = 0 To CInt(Math.Round((maxY - minY) / stepY))
            ticks.Add(Math.Round(minY + k * stepY, 10))
        Next

        Dim lineH As Single = font.GetHeight(g)
        Dim yLabelW As Single = 0
        For Each v As Double In ticks
            yLabelW = Math.Max(yLabelW, g.MeasureString(v.ToString("G"), font).Width)
        Next
        Dim left As Single = r.Left + 6 + yLabelW + If(area.AxisY.Title <> "", lineH + 4, 0)
        Dim right As Single = r.Right - 10
        Dim slot As Single = (right - left) / Math.Max(count, 1)

        ' X labels are turned upright when they are wider than a point's slot.
        Dim xLabelW As Single = 0
        If seriesIn.Count > 0 Then
            For Each p As DataPoint In seriesIn(0).Points
                xLabelW = Math.Max(xLabelW, g.MeasureString(p.XText, font).Width)
            Next
        End If
        Dim upright As Boolean = xLabelW > slot
        Dim labelBand As Single = If(upright, Math.Min(xLabelW, r.Height / 3), lineH) + 4
        Dim interval As Integer = CInt(area.AxisX.LabelStyle.Interval)
        If interval <= 0 Then interval = If(upright, CInt(Math.Ceiling(lineH / slot)), 1)

        Dim topY As Single = r.Top + 8
        Dim bottom As Single = r.Bottom - labelBand - If(area.AxisX.Title <> "", lineH + 4, 0) - 4
        If bottom <= topY + 10 Then Return
        Dim toPixel As Func(Of Double, Single) = Function(v) CSng(bottom - (v - minY) / (maxY - minY) * (bottom - topY))

        ' Grid, axis labels and axis titles.
        For Each v As Double In ticks
            Dim y As Single = toPixel(v)
            If area.AxisY.MajorGrid.Enabled Then g.DrawLine(Pens.LightGray, left, y, right, y)
            Dim text As String = v.ToString("G")
            g.DrawString(text, font, Brushes.Black, left - 4 - g.MeasureString(text, font).Width, y - lineH / 2)
        Next
        For i As Integer = 0 To count - 1 Step interval
            Dim x As Single = left + (i + 0.5F) * slot
            If area.AxisX.MajorGrid.Enabled Then g.DrawLine(Pens.LightGray, x, topY, x, bottom)
            If seriesIn.Count = 0 OrElse i >= seriesIn(0).Points.Count Then Continue For
            Dim text As String = seriesIn(0).Points(i).XText
            If upright Then
                Dim state As Drawing2D.GraphicsState = g.Save()
                g.TranslateTransform(x + lineH / 2, bottom + 4)
                g.RotateTransform(90)
                g.DrawString(text, font, Brushes.Black, New RectangleF(0, 0, labelBand - 4, lineH))
                g.Restore(state)
            Else
                g.DrawString(text, font, Brushes.Black, x - g.MeasureString(text, font).Width / 2, bottom + 4)
            End If
        Next
        g.DrawLine(Pens.Black, left, topY, left, bottom)
        g.DrawLine(Pens.Black, left, toPixel(0), right, toPixel(0))
        If area.AxisX.Title <> "" Then
            Dim size As SizeF = g.MeasureString(area.AxisX.Title, font)
            g.DrawString(area.AxisX.Title, font, Brushes.Black, left + (right - left - size.Width) / 2, r.Bottom - lineH - 4)
        End If
        If area.AxisY.Title <> "" Then
            Dim size As SizeF = g.MeasureString(area.AxisY.Title, font)
            Dim state As Drawing2D.GraphicsState = g.Save()
            g.TranslateTransform(r.Left + 2, topY + (bottom - topY + size.Width) / 2)
            g.RotateTransform(-90)
            g.DrawString(area.AxisY.Title, font, Brushes.Black, 0, 0)
            g.Restore(state)
        End If

        ' Series: columns side by side within each slot, lines through the slot centres.
        Dim columns As List(Of Series) = seriesIn.FindAll(Function(s) s.ChartType = SeriesChartType.Column)
        For Each s As Series In seriesIn
            Dim colour As Color = Palette(allSeries.IndexOf(s) Mod Palette.Length)
            Dim previous As PointF = PointF.Empty
            For i As Integer = 0 To s.Points.Count - 1
                Dim p As DataPoint = s.Points(i)
                If p.IsEmpty Then
                    previous = PointF.Empty
                    Continue For
                End If
                Dim y As Single = toPixel(p.YValues(0))
                Dim box As RectangleF
                ' Every chart type other than Column, Pie and Bar included, is drawn as a line in
                ' this stub, unlike Chart, which draws each type in its own way.
                If s.ChartType = SeriesChartType.Column Then
                    Dim barW As Single = slot * 0.8F / columns.Count
                    Dim x As Single = left + i * slot + slot * 0.1F + columns.IndexOf(s) * barW
                    box = RectangleF.FromLTRB(x, Math.Min(y, toPixel(0)), x + Math.Max(barW, 1), Math.Max(y, toPixel(0)))
                    Using b As New SolidBrush(colour)
                        g.FillRectangle(b, box)
                    End Using
                Else
                    Dim here As New PointF(left + (i + 0.5F) * slot, y)
                    Using pen As New Pen(colour, 2)
                        If Not previous.IsEmpty Then g.DrawLine(pen, previous, here)
                    End Using
                    previous = here
                    box = New RectangleF(here.X - 4, here.Y - 4, 8, 8)
                End If
                If s.ToolTip <> "" Then
                    ' Only #VALX and #VALY are replaced, with no format, whereas Chart also knows
                    ' keywords such as #SERIESNAME and format specifiers such as #VALY{N2}.
                    spots.Add(New HotSpot With {.Box = Rectangle.Round(box), .Text = s.ToolTip.Replace("#VALX", p.XText).Replace("#VALY", p.YValues(0).ToString())})
                End If
            Next
        Next
    End Sub

    ''' <summary>A step of 1, 2 or 5 times a power of ten that cuts the range into at most about five parts.</summary>
    Private Shared Function NiceStep(ByVal range As Double) As Double
        Dim raw As Double = range / 5
        Dim magnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(raw)))
        Dim f As Double = raw / magnitude
        If f <= 1 Then Return magnitude
        If f <= 2 Then Return 2 * magnitude
        If f <= 5 Then Return 5 * magnitude
        Return 10 * magnitude
    End Function
End Class
