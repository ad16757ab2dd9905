' Tests whether a string has at least seven characters, each a digit 0 to 9.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI.WebControls.TextBox

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    Private Function isBarcode(ByVal s As String) As Boolean
        Dim rtnVal As Boolean = False
        ' Len of Nothing is 0, so null input also fails; "123456" fails, "1234567" can pass.
        If Len(s) < 7 Then Return False
        Dim n As Integer
        For n = 1 To Len(s)
            ' Any single non-digit, such as a space or minus sign, rejects the whole string.
            If Mid(s, n, 1) < "0" Or Mid(s, n, 1) > "9" Then Return False
            rtnVal = True
        Next
        Return rtnVal
    End Function

End Class
