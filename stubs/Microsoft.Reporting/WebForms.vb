' Stand-in for Microsoft.Reporting.WebForms (LocalReport, ReportDataSource, Warning): the members
' DraleRex's Reports page and getBytePDF call. Rendering is done by ReportRenderer in this library.
Imports System.Collections.ObjectModel

Namespace WebForms

    Public Class LocalReport
        Public Property ReportPath As String
        Public ReadOnly Property DataSources As New ReportDataSourceCollection()

        ' "PDF" gives a PDF of the data sources as tables; "Excel" gives them as CSV text.
        Public Function Render(ByVal format As String, ByVal deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                               ByRef fileNameExtension As String, ByRef streams() As String, ByRef warnings() As Warning) As Byte()
            streams = New String() {}
            warnings = New Warning() {}
            Return ReportRenderer.Render(format, deviceInfo, ReportPath, DataSources.Select(Function(d) d.Pair).ToList(), mimeType, encoding, fileNameExtension)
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
