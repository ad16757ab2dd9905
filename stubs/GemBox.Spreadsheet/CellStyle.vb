' Stand-in for the GemBox.Spreadsheet library (outside code, not available here): the cell style members
' DraleRex sets (font, solid fill, borders, horizontal alignment). NpoiBridge.vb maps them onto the file.

Public Class CellStyle
    Private ReadOnly fontPart As New ExcelFont()
    Private ReadOnly fillPart As New ExcelFillPattern()
    Private ReadOnly borderPart As New CellBorders()

    Public ReadOnly Property Font As ExcelFont
        Get
            Return fontPart
        End Get
    End Property

    Public ReadOnly Property FillPattern As ExcelFillPattern
        Get
            Return fillPart
        End Get
    End Property

    Public ReadOnly Property Borders As CellBorders
        Get
            Return borderPart
        End Get
    End Property

    Public Property HorizontalAlignment As HorizontalAlignmentStyle = HorizontalAlignmentStyle.General

    ''' <summary>Equal for styles that look the same, so the file gets one style record for each look.</summary>
    Friend Function Key() As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(fontPart.Name).Append("|"c).Append(fontPart.Size).Append("|"c).Append(fontPart.Color.ToArgb())
        sb.Append("|"c).Append(fillPart.SolidColor.ToArgb()).Append("|"c).Append(HorizontalAlignment)
        For side As Integer = 0 To 3
            sb.Append("|"c).Append(borderPart.Styles(side)).Append(":"c).Append(borderPart.Colors(side).ToArgb())
        Next
        Return sb.ToString()
    End Function
End Class

Public Class ExcelFont
    ''' <summary>Nothing keeps the workbook's default font.</summary>
    Public Property Name As String
    ''' <summary>In twentieths of a point; 0 keeps the default size.</summary>
    Public Property Size As Integer
    ''' <summary>Color.Empty keeps the default colour.</summary>
    Public Property Color As Color = Color.Empty
End Class

Public Class ExcelFillPattern
    Friend SolidColor As Color = Color.Empty

    Public Sub SetSolid(ByVal fillColor As Color)
        SolidColor = fillColor
    End Sub
End Class

Public Class CellBorders
    ' Indexed by side: 0 top, 1 bottom, 2 left, 3 right.
    Friend ReadOnly Styles(3) As LineStyle
    Friend ReadOnly Colors() As Color = {Color.Empty, Color.Empty, Color.Empty, Color.Empty}

    Public Sub SetBorders(ByVal borders As MultipleBorders, ByVal lineColor As Color, ByVal lineStyle As LineStyle)
        Dim sides() As MultipleBorders = {MultipleBorders.Top, MultipleBorders.Bottom, MultipleBorders.Left, MultipleBorders.Right}
        For i As Integer = 0 To 3
            If (borders And sides(i)) <> 0 Then
                Styles(i) = lineStyle
                Colors(i) = lineColor
            End If
        Next
    End Sub
End Class

<Flags()>
Public Enum MultipleBorders
    Top = 1
    Bottom = 2
    Left = 4
    Right = 8
    Outside = Top Or Bottom Or Left Or Right
End Enum

Public Enum LineStyle
    None
    Thin
End Enum

Public Enum HorizontalAlignmentStyle
    General
    Center
End Enum
