' Stand-in for the GemBox.Spreadsheet library (outside code, not available here): the page headers and
' footers DraleRex builds with chained Append calls, kept as Excel header/footer codes.

Public Class SheetHeaderFooter
    Private ReadOnly firstPart As New HeaderFooterPage()
    Private ReadOnly defaultPart As New HeaderFooterPage()

    Public ReadOnly Property FirstPage As HeaderFooterPage
        Get
            Return firstPart
        End Get
    End Property

    Public ReadOnly Property DefaultPage As HeaderFooterPage
        Get
            Return defaultPart
        End Get
    End Property
End Class

Public Class HeaderFooterPage
    Private ReadOnly headerPart As New HeaderFooterLine()
    Private ReadOnly footerPart As New HeaderFooterLine()

    Public ReadOnly Property Header As HeaderFooterLine
        Get
            Return headerPart
        End Get
    End Property

    Public ReadOnly Property Footer As HeaderFooterLine
        Get
            Return footerPart
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return headerPart.IsEmpty AndAlso footerPart.IsEmpty
        End Get
    End Property
End Class

Public Class HeaderFooterLine
    Private ReadOnly leftPart As New HeaderFooterSection()
    Private ReadOnly centerPart As New HeaderFooterSection()
    Private ReadOnly rightPart As New HeaderFooterSection()

    Public ReadOnly Property LeftSection As HeaderFooterSection
        Get
            Return leftPart
        End Get
    End Property

    Public ReadOnly Property CenterSection As HeaderFooterSection
        Get
            Return centerPart
        End Get
    End Property

    Public ReadOnly Property RightSection As HeaderFooterSection
        Get
            Return rightPart
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return leftPart.Code = "" AndAlso centerPart.Code = "" AndAlso rightPart.Code = ""
        End Get
    End Property
End Class

Public Class HeaderFooterSection
    Private ReadOnly sb As New System.Text.StringBuilder()

    ''' <summary>Adds text (any value, written as text) or a HeaderFooterFieldType field; returns the section for chaining.</summary>
    Public Function Append(ByVal value As Object) As HeaderFooterSection
        If TypeOf value Is HeaderFooterFieldType Then
            Select Case CType(value, HeaderFooterFieldType)
                Case HeaderFooterFieldType.PageNumber
                    sb.Append("&P")
                Case HeaderFooterFieldType.NumberOfPages, HeaderFooterFieldType.PageCount
                    sb.Append("&N")
                Case HeaderFooterFieldType.PrintDate, HeaderFooterFieldType.Date
                    sb.Append("&D")
            End Select
        ElseIf value IsNot Nothing AndAlso value IsNot DBNull.Value Then
            sb.Append(CStr(value).Replace("&", "&&"))
        End If
        Return Me
    End Function

    Friend ReadOnly Property Code As String
        Get
            Return sb.ToString()
        End Get
    End Property
End Class

Public Enum HeaderFooterFieldType
    PageNumber
    NumberOfPages
    PageCount
    PrintDate
    [Date]
End Enum
