' Copies a file to a new name in the same folder, overwriting any existing target, and reports the
' outcome as a string instead of throwing.
Imports Microsoft.VisualBasic
Imports System.Data.Odbc
Imports System.Math
Imports System.IO
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics

    Public Function copytmpFile(ByVal dbLocation As String, ByVal fromFile As String, ByVal ToFile As String) As String
        Try
            ' The third argument, True, lets an existing ToFile be replaced.
            File.Copy(dbLocation + "\" + fromFile, dbLocation + "\" + ToFile, True)
            Return "Success"
        Catch ex As Exception
            ' On failure the message is stored with a leading "!", and the bare message is
            ' returned.
            PBS.errorMessage = "!" + ex.Message
            Return ex.Message
        End Try
    End Function

End Class
