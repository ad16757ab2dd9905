' Rounds doubles to cents or nickels, wraps strings as quoted JSON keys and values, and trims
' fields to at least one space. UpdateCustomerOrderDS may first merge XML from a fixed file into
' the dataset, then always hands it to UpdateCustomerOrder.
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.IO

Partial Public Class PeachDB

    Private Function Rounding(ByVal Temp As Double, ByVal RoundTo As Double) As Double
        ' Any RoundTo other than exactly 0.01 or 0.05 returns Temp unchanged.
        Rounding = Temp
        If RoundTo = 0.01 Then
            ' Adds half a cent, then truncates: 1.234 gives 123.9, Int 123, result 1.23.
            Rounding = Int((Temp + 0.005) * 100) / 100
        End If
        If RoundTo = 0.05 Then
            ' Nickel rounding works the same way: 1.26 gives 25.7, Int 25, result 1.25.
            Rounding = Int((Temp + 0.025) * 20) / 20
        End If
    End Function


    Private Function JsonKey(ByVal s As String) As String
        JsonKey = Chr(34) & s & Chr(34) & ":"
    End Function
    Private Function JsonValue(ByVal s As String) As String
        JsonValue = Chr(34) & s & Chr(34)
    End Function
    ''' <summary>
    ''' Empty or blank input yields a single space; other input comes back trimmed.
    ''' </summary>
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then fld = ""
        fnPad = Trim(fld)
        If fnPad = "" Then fnPad = " "
    End Function

    Public Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String) As String
        If File.Exists("c:\pbsvb\peachordertest4.xml") Then
            Dim dt As DataTable
            Dim Info As StreamReader = File.OpenText("c:\pbsvb\co.xml")
            Dim s As String = Info.ReadToEnd
            Info.Close()
            Dim sr As StringReader
            dt = New DataTable

            sr = New StringReader(s)
            ' InferSchema lets the XML add tables and columns to the caller's dataset.
            ds.ReadXml(sr, XmlReadMode.InferSchema)
        End If

        UpdateCustomerOrderDS = UpdateCustomerOrder(ds, DBLocation)
    End Function

End Class
