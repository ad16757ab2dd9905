' Stand-in for Microsoft.Reporting.WinForms (ReportViewer, LocalReport, ReportDataSource, Warning,
' ProcessingMode, CreateStreamCallback): the members qualenia's PrintOrders and WSPrinting's Form1
' call. Rendering is done by ReportRenderer in this library.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms

Namespace WinForms

    Public Delegate Function CreateStreamCallback(ByVal name As String, ByVal extension As String, ByVal encoding As Encoding,
                                                  ByVal mimeType As String, ByVal willSeek As Boolean) As Stream

    Public Enum ProcessingMode
        Local
    End Enum

    ' Both forms keep the viewer hidden; it shows nothing and only holds its LocalReport.
    Public Class ReportViewer
        Inherits Control

        Public Property DocumentMapWidth As Integer
        Public Property ProcessingMode As ProcessingMode
        Public ReadOnly Property LocalReport As New LocalReport()

        Public Sub RefreshReport()
        End Sub
    End Class

    Public Class LocalReport
        Public Property ReportPath As String
        Public ReadOnly Property DataSources As New ReportDataSourceCollection()

        ' "PDF" gives a PDF of the data sources as tables; "Excel" gives them as CSV text.
        Public Function Render(ByVal format As String, ByVal deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                               ByRef fileNameExtension As String, ByRef streams() As String, ByRef warnings() As Warning) As Byte()
            streams = New String() {}
            warnings = New Warning() {}
            Return ReportRenderer.Render(format, deviceInfo, ReportPath, Tables(), mimeType, encoding, fileNameExtension)
        End Function

        ' "Image" writes one EMF page per data row (a label: one line per field, Byte() fields as
        ' pictures) to a stream from createStream; any other format writes Render's bytes to one stream.
        Public Sub Render(ByVal format As String, ByVal deviceInfo As String, ByVal createStream As CreateStreamCallback, ByRef warnings() As Warning)
            warnings = New Warning() {}
            Dim pages As List(Of Byte())
            Dim mimeType As String = Nothing, extension As String = Nothing, enc As String = Nothing
            If String.Equals(format, "Image", StringComparison.OrdinalIgnoreCase) Then
                pages = ReportRenderer.RenderImages(deviceInfo, ReportPath, Tables())
                mimeType = "image/x-emf"
                extension = "emf"
            Else
                pages = New List(Of Byte()) From {ReportRenderer.Render(format, deviceInfo, ReportPath, Tables(), mimeType, enc, extension)}
            End If
            For i As Integer = 0 To pages.Count - 1
                Dim s As Stream = createStream("page" & (i + 1), extension, Nothing, mimeType, True)
                s.Write(pages(i), 0, pages(i).Length)
            Next
        End Sub

        Private Function Tables() As List(Of KeyValuePair(Of String, DataTable))
            Return DataSources.Select(Function(d) d.Pair).ToList()
        End Function
    End Class

    Public Class ReportDataSource
        Friend ReadOnly Pair As KeyValuePair(Of String, DataTable)

        Public Sub New(ByVal name As String, ByVal dataSourceValue As DataTable)
            Pair = New KeyValuePair(Of String, DataTable)(name, dataSourceValue)
        End Sub
    End Class

    Public Class ReportDataSourceCollection
        Inherits Collection(Of ReportDataSource)
    End Class

    ' The stand-in raises no warnings; the type is there for the callers' Render arguments.
    Public NotInheritable Class Warning
        Private Sub New()
        End Sub
    End Class

End Namespace
