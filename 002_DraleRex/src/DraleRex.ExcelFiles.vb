Imports System.Net
Imports System.IO
Imports System.Web

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
#Region "Excel C/W DataX"

    ''' <summary>
    ''' Reads one worksheet into DX text, where the cells of a row are joined by "~_" and the rows
    ''' are joined by "~|". With no sheet name, the first worksheet is used. Any failure inside the
    ''' Try, such as a missing named sheet or an unreadable file, returns "!" plus the error message
    ''' instead of raising.
    ''' </summary>
    Function readExcelFileDX(ByVal fileName As String, Optional ByVal sheetName As String = "") As String

        ' The license is set on every call, before the library is asked to load or create a
        ' workbook.
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")

        ' open spreadsheet file
        Dim xlFile As GemBox.Spreadsheet.ExcelFile
        Dim retStr As String = ""
        Dim rowStr As String = ""

        Try
            '** read selected sheet or 1st one if not passed
            xlFile = GemBox.Spreadsheet.ExcelFile.Load(fileName)
            Dim xlWksht As GemBox.Spreadsheet.ExcelWorksheet

            If sheetName = "" Then
                xlWksht = xlFile.Worksheets.Item(0)
            Else
                xlWksht = xlFile.Worksheets.Item(sheetName)
            End If

            '** get each row
            Dim firstRow As Boolean = True
            For Each xlRow As GemBox.Spreadsheet.ExcelRow In xlWksht.Rows
                rowStr = ""
                Dim firstCell As Boolean = True
                ' Only allocated cells are visited, so the field count of a row follows the extent
                ' the library has allocated for it.
                For Each cell As GemBox.Spreadsheet.ExcelCell In xlRow.AllocatedCells
                    If Not firstCell Then
                        rowStr &= "~_"
                    End If
                    firstCell = False

                    ' Null cells still add an empty field. For example, cells "A", empty and "C"
                    ' give "A~_~_C", which keeps column positions aligned with other rows.
                    If (cell.ValueType) <> GemBox.Spreadsheet.CellValueType.Null Then
                        rowStr &= cell.Value
                    Else
                        rowStr &= "" ' set to empty string to preserve col count of non-empty rows
                    End If

                Next

                ' The separator goes before every row except the first. Rows "A~_B" and "C~_D"
                ' give "A~_B~|C~_D" with no trailing marker.
                If Not firstRow Then
                    retStr &= "~|"
                End If
                firstRow = False
                retStr &= rowStr
            Next

            readExcelFileDX = retStr
            Exit Function

        Catch ex As Exception
            readExcelFileDX = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Does the reverse of readExcelFileDX: writes DX text into a new single-sheet workbook, one DX
    ''' row per sheet row and one field per cell from A1. It returns "Success", or "!" plus the
    ''' error message. The sheet name defaults to "Sheet1".
    ''' </summary>
    Function saveExcelFileDX(ByVal dx As String, ByVal fileName As String, Optional ByVal sheetName As String = "") As String

        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")

        ' save data x as spreadsheet 
        Dim xlFile As GemBox.Spreadsheet.ExcelFile = Nothing
        Dim row() As String, flds() As String
        Dim i As Integer, j As Integer
        Dim FM1 As String, FM2 As String

        FM1 = Chr(151)
        FM2 = Chr(155)

        ' substitute reserved pervasive markers for Excel line breaks
        dx = dx.Replace("~~", PBS.splitTables)
        ' "~~" is replaced first so its tildes cannot be read as the start of a "~_" or "~|"
        ' marker. The two-character markers then become single characters, so Split with one Char
        ' works.
        dx = dx.Replace("~_", FM1)
        dx = dx.Replace("~|", FM2)

        ' split DX into lines/rows using Excel Newline
        row = dx.Split(CChar(FM2))

        Try
            ' write text to  spreadsheet file
            xlFile = New GemBox.Spreadsheet.ExcelFile()
            Dim xlWksht As GemBox.Spreadsheet.ExcelWorksheet

            ' add one worksheet
            If sheetName = "" Then sheetName = "Sheet1"

            xlWksht = xlFile.Worksheets.Add(sheetName)

            ' Create cells.
            For i = 0 To row.Length - 1
                ' An empty DX string still gives one row holding one empty field, so A1 is written
                ' as an empty string.
                flds = row(i).Split(CChar(FM1))

                ' convert each field to row,col cell
                For j = 0 To flds.Length - 1
                    Dim cell As GemBox.Spreadsheet.ExcelCell = xlWksht.Cells(i, j)
                    ' Each field is stored as a String, so numbers written here come back as text.
                    cell.Value = flds(j)
                Next
            Next

            xlFile.Save(fileName)
            saveExcelFileDX = "Success"
            Exit Function

        Catch ex As Exception
            saveExcelFileDX = "!" & ex.Message
        End Try

    End Function

#End Region


#Region "Web Client"

    ''' <summary>
    ''' WebClient whose requests all share one CookieContainer, so cookies set by one response are
    ''' sent on later requests from the same instance. Each HTTP request also carries the previous
    ''' request's address as its Referer.
    ''' </summary>
    Private Class CookieAwareWebClient
        Inherits WebClient
        Private cc As CookieContainer
        Private lastPage As String


        Public Sub New()
            cc = New CookieContainer()
        End Sub

        '** this part just to keep cookies that are set by web app
        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim request As WebRequest = MyBase.GetWebRequest(address)

            If TypeOf request Is HttpWebRequest Then
                Dim webRequest As HttpWebRequest = DirectCast(request, HttpWebRequest)
                webRequest.CookieContainer = Me.cc

                If Not lastPage Is Nothing Then
                    webRequest.Referer = lastPage
                End If
                ' Clearing the local variable leaves the settings in place, because the request
                ' returned below is the same object.
                webRequest = Nothing
            End If

            ' The address is recorded for every request, including non-HTTP ones, so the next HTTP
            ' request's Referer is always the last address requested.
            lastPage = address.ToString()
            Return request
        End Function
    End Class
    Private Class keyvaluepair
#Disable Warning IDE0044 ' Add readonly modifier
        Private tkey As String
        Private tvalue As String
#Enable Warning IDE0044 ' Add readonly modifier

    End Class

#End Region

End Class
