' Stand-in for the Limilabs.Barcode library (BarcodeFactory, BaseBarcode, Symbology, ImageType):
' only the members WSPrinting's Form1 calls. ZXing.Net encodes the bars; they are drawn here with
' System.Drawing and returned as PNG bytes.

Public Enum Symbology
    Code39
    EAN8
    EAN13
End Enum

' Render gives PNG bytes whatever the type asked for: libgdiplus has no EMF encoder.
Public Enum ImageType
    Emf
End Enum

Public NotInheritable Class BarcodeFactory
    Private Sub New()
    End Sub

    Public Shared Function GetBarcode(ByVal symbology As Symbology) As BaseBarcode
        Return New BaseBarcode(symbology)
    End Function
End Class

Public Class BaseBarcode
    Private Const Code39Chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
    Private Const QuietModules As Integer = 10
    ' The picture is drawn Fine times finer than the sizes below say, so the number under the bars
    ' stays readable when a label page turns it to black and white.
    Private Const Fine As Integer = 4
    Private ReadOnly _symbology As Symbology

    Public Property Number As String = ""
    ' Code39: appends the modulo-43 check character. EAN8/EAN13 always carry a check digit: it is
    ' added to a 7/12-digit number and kept (ZXing checks it) on an 8/13-digit one.
    Public Property ChecksumAdd As Boolean
    Public Property IsNumberVisible As Boolean = True
    Public Property ForeColor As Color = Color.Black
    ' Bar height in pixels.
    Public Property Height As Integer = 30
    ' Height of the number text in centimetres (72 pixels to the inch).
    Public Property FontHeight As Double = 0.25
    ' Width of one narrow module in pixels.
    Public Property NarrowBarWidth As Integer = 1

    Friend Sub New(ByVal symbology As Symbology)
        _symbology = symbology
    End Sub

    ' dpiX and dpiY are not used: the picture is sized in pixels by Height, FontHeight and
    ' NarrowBarWidth (times Fine).
    Public Function Render(ByVal type As ImageType, ByVal dpiX As Single, ByVal dpiY As Single) As Byte()
        Dim text As String = Number & ""
        Dim modules() As Boolean
        Select Case _symbology
            Case Symbology.EAN8
                modules = New ZXing.OneD.EAN8Writer().encode(text)
                If text.Length = 7 Then text &= CheckDigit(text)
            Case Symbology.EAN13
                modules = New ZXing.OneD.EAN13Writer().encode(text)
                If text.Length = 12 Then text &= CheckDigit(text)
            Case Else
                If ChecksumAdd Then text &= Code39Check(text)
                modules = New ZXing.OneD.Code39Writer().encode(text)
        End Select

        Dim bar As Integer = Math.Max(1, NarrowBarWidth) * Fine
        Dim barH As Integer = Math.Max(1, Height) * Fine
        Dim fontPx As Single = CSng(FontHeight / 2.54 * 72) * Fine
        Dim textH As Integer = If(IsNumberVisible, CInt(Math.Ceiling(fontPx * 1.3)), 0)
        Dim width As Integer = (modules.Length + 2 * QuietModules) * bar

        Using bmp As New Bitmap(width, barH + textH)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Using brush As New SolidBrush(ForeColor)
                    For i As Integer = 0 To modules.Length - 1
                        If modules(i) Then g.FillRectangle(brush, (QuietModules + i) * bar, 0, bar, barH)
                    Next
                    If IsNumberVisible AndAlso fontPx > 0 Then
                        Using font As New Font(FontFamily.GenericSansSerif, fontPx, GraphicsUnit.Pixel)
                            Using fmt As New StringFormat()
                                fmt.Alignment = StringAlignment.Center
                                g.DrawString(text, font, brush, New RectangleF(0, barH, width, textH), fmt)
                            End Using
                        End Using
                    End If
                End Using
            End Using
            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' EAN check digit: weights 3 and 1 from the rightmost data digit.
    Private Shared Function CheckDigit(ByVal digits As String) As String
        Dim sum As Integer = 0
        For i As Integer = 0 To digits.Length - 1
            Dim d As Integer = AscW(digits(digits.Length - 1 - i)) - AscW("0"c)
            sum += If(i Mod 2 = 0, 3 * d, d)
        Next
        Return CStr((10 - sum Mod 10) Mod 10)
    End Function

    Private Shared Function Code39Check(ByVal text As String) As String
        Dim sum As Integer = 0
        For Each c As Char In text
            Dim v As Integer = Code39Chars.IndexOf(c)
            If v < 0 Then Throw New ArgumentException("Character '" & c & "' has no Code 39 check value.")
            sum += v
        Next
        Return Code39Chars(sum Mod 43)
    End Function
End Class
