' Looks up tax rates by code and links in-memory stock lines to stored stktrans rows, each through
' a DAO recordset or an ADO.NET DataSet twin, and appends guarded SQL statements to the writer w.
' The match routines share the stkO array: they first reset every UID to 0, then each stored row
' claims one line. Failures are reported through PBS.errorMessage and a False return.
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.IO
Imports System.Net.Mail

Partial Public Class UpdateSupplierOrder

    ''' <summary>
    ''' Codes A to H pick the matching TaxRate column; any other code, including lowercase, leaves
    ''' 0. Val reads the leading number, so "17.5%" gives 17.5, and the Single comes back as a
    ''' String.
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim rate As Single = 0
        If Cde = "A" Then rate = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then rate = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then rate = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then rate = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then rate = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then rate = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then rate = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then rate = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return rate
    End Function

    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim rate As Single = 0
        ' Appending "" turns a DBNull into an empty string, which Val reads as 0.
        If Cde = "A" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateA") & "")
        If Cde = "B" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateB") & "")
        If Cde = "C" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateC") & "")
        If Cde = "D" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateD") & "")
        If Cde = "E" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateE") & "")
        If Cde = "F" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateF") & "")
        If Cde = "G" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG") & "")
        If Cde = "H" Then rate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateH") & "")
        Return rate
    End Function

    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean

        Try
            Dim k As Integer, Lne As Integer, y As Integer
            Dim sql As String
            Dim rs As DAO.Recordset

            ' Loops start at 1, so index 0 of stkO is never touched.
            For k = 1 To stkO.Length - 1
                PBS.putO(stkO, k, "UID", "0")
            Next

            ' The order ID is taken from the first pbsO row, with single quotes doubled.
            sql = "SELECT * FROM stktrans WHERE ID = '" & Replace(Trim(PBS.getO(pbsO, 1, "ID")), "'", "''") & "' order by lne asc"
            rs = Pbodb.CreateDynaset(sql)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do While rs.EOF = False
                    For k = 1 To stkO.Length - 1
                        ' Each stktrans row, in lne order, claims the first unclaimed line with
                        ' the same trimmed part. Two lines and two rows for part X are paired in
                        ' order, and a third line stays 0.
                        If Trim(PBS.getO(stkO, k, "StoredPart")) = Trim(rs.Fields("Part").Value & "") And Val(PBS.getO(stkO, k, "UID")) = 0 Then
                            ' A stored UID of 0 leaves the line claimable by a later row.
                            PBS.putO(stkO, k, "UID", Trim(Val(rs.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    rs.MoveNext()
                Loop
            End If
            rs.Close()
            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    Public Function MatchOrdersSQL(ByVal ID As String) As Boolean

        Try
            Dim k As Integer, Lne As Integer, y As Integer
            Dim sql As String
            Dim ds As New System.Data.DataSet

            For k = 1 To stkO.Length - 1
                PBS.putO(stkO, k, "UID", "0")
            Next

            sql = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            ds = PBS.getD(sql)
            ' This loop applies the same first-unclaimed-line rule as the DAO version, over
            ' DataSet rows.
            If ds.Tables(0).Rows.Count > 0 Then
                For y = 0 To ds.Tables(0).Rows.Count - 1
                    For k = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, k, "StoredPart")) = Trim(ds.Tables(0).Rows(y)("Part") & "") And Val(PBS.getO(stkO, k, "UID")) = 0 Then
                            PBS.putO(stkO, k, "UID", Val(ds.Tables(0).Rows(y)("UID") & ""))
                            Exit For
                        End If
                    Next
                Next
            End If
            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    Private Function writeD(sql As String) As Boolean
        Try

            ' Substring checks: "UPDATE stock SET qty=0" throws and is caught, returning False
            ' with nothing written, but any text containing "info" passes.
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If

            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handlers receive a single status string.
    ''' </summary>
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

End Class
