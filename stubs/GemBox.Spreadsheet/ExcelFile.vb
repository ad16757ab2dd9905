' Stand-in for the GemBox.Spreadsheet library (outside code, not available here): the workbook members
' DraleRex calls. Reading and writing .xls and .xlsx files is handed on to NPOI, writing .pdf to the report
' stand-in (NpoiBridge.vb).

''' <summary>Keeps the key the caller passes; the stand-in itself needs none.</summary>
Public NotInheritable Class SpreadsheetInfo
    Private Shared licenseKey As String

    Private Sub New()
    End Sub

    Public Shared Sub SetLicense(ByVal key As String)
        licenseKey = key
    End Sub
End Class

''' <summary>A workbook: its worksheets, loaded from and saved to .xls or .xlsx files.</summary>
Public Class ExcelFile
    Private ReadOnly sheets As New ExcelWorksheetCollection()

    Public ReadOnly Property Worksheets As ExcelWorksheetCollection
        Get
            Return sheets
        End Get
    End Property

    ''' <summary>Reads the cells and merged ranges of every sheet; the file's content decides xls or xlsx.</summary>
    Public Shared Function Load(ByVal fileName As String) As ExcelFile
        Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return NpoiBridge.Read(fs)
        End Using
    End Function

    ''' <summary>Writes the workbook in the format the extension names (.xls, .xlsx or .pdf).</summary>
    Public Sub Save(ByVal fileName As String)
        File.WriteAllBytes(fileName, NpoiBridge.Write(Me, fileName))
    End Sub

    ''' <summary>Writes the workbook to the response, in the format the extension of fileName names.</summary>
    Public Sub Save(ByVal response As System.Web.HttpResponse, ByVal fileName As String)
        response.BinaryWrite(NpoiBridge.Write(Me, fileName))
    End Sub
End Class

Public Class ExcelWorksheetCollection
    Friend ReadOnly List As New List(Of ExcelWorksheet)

    Public Function Add(ByVal name As String) As ExcelWorksheet
        Dim ws As New ExcelWorksheet(name)
        List.Add(ws)
        Return ws
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As ExcelWorksheet
        Get
            Return List(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As ExcelWorksheet
        Get
            For Each ws As ExcelWorksheet In List
                If String.Equals(ws.Name, name, StringComparison.OrdinalIgnoreCase) Then Return ws
            Next
            Throw New ArgumentException("Worksheet '" & name & "' not found.")
        End Get
    End Property
End Class
