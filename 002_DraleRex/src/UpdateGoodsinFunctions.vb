' Holds goods-in helpers that remove sales-order transactions, flag CO and JC stock lines, read
' in-stock quantities, adjust location stock and look up tax rates. The DAO methods act at once on
' open databases and recordsets. The SQL methods run nothing: they build statements in sqlUpdate
' and pass them to writeD, which appends them to the writer w. All of them share class state such
' as pbsO, trnID, Prodset, CsgnSet, csgnareaset, Pbsinfoset and PbsinfoDS. Failing methods put the
' message in PBS.errorMessage and return False.
Imports System.Net.Mail
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Partial Public Class UpdateGoodsin
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

    Sub DeleteOrderDAO()
        ' Does nothing for a blank order number. Otherwise it removes the unallocated (ord=0)
        ' stock lines of order "SO" plus the number, with single quotes doubled for the SQL
        ' literal.
        If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
            Pbodb.Execute("Delete * from Stktrans where ID='SO" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "' and ord=0 ")
            Dim sql As String
            sql = "Select * from Stktrans where ID='SO" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "' and ord>0 "
            Dim rSet As DAO.Recordset = Pbodb.CreateSnapshot(sql)
            ' The Pbstrans header for the order is deleted only when no stock line with ord>0 is
            ' left, so headers of partly allocated orders stay.
            If rSet.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID='SO" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "'")
            End If
            rSet.Close()
        End If
    End Sub

    Function DeleteOrderSQL() As Boolean
        Try
            ' Deletes every SO header for this supplier that has no Stktrans row at all, found by
            ' the left join whose stktrans.id is null.
            sqlUpdate = "Delete pbstrans from pbstrans left join stktrans on pbstrans.id=stktrans.id where pbstrans.SuppCode = '" & Replace(Trim(PBS.getO(pbsO, 1, "SuppCode")), "'", "''") & "' and Pbstrans.id like 'SO%' and stktrans.id is null"
            If Not writeD(sqlUpdate) Then Throw New Exception("Order Deletion:" & PBS.errorMessage)

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Function UpdateCOJCStatusSQL() As Boolean
        Try
            ' Both updates are queued only when GIJCActiveTracking is set; otherwise the method
            ' returns True having written nothing.
            If Pbsinfoset.Fields("GIJCActiveTracking").Value = True Then
                sqlUpdate = "Update Stktrans set Stktrans.Status = 'R'"
                sqlUpdate = sqlUpdate & " from TrnList inner Join Stktrans on Stktrans.Part = TrnList.Part"
                ' The CO id takes ten characters from position 3 of PackSlip: PackSlip "XX12345"
                ' gives "CO12345". Only lines where the supplied quantity is positive and above
                ' the ordered quantity are marked 'R'.
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and Stktrans.ID = 'CO' + SUBSTRING(TrnList.PackSlip,3,10)"
                sqlUpdate = sqlUpdate & " and TrnList.Supp>0 and TrnList.Supp>TrnList.Ord and Stktrans.Ord>0 "
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Update:" & PBS.errorMessage)
                sqlUpdate = "Update Stktrans set Stktrans.Status = 'R'"
                sqlUpdate = sqlUpdate & " from TrnList inner Join Stktrans on Stktrans.Part = TrnList.Part"
                ' Same rule as above, but for job-card lines whose id starts with "JC".
                sqlUpdate = sqlUpdate & " where TrnList.id ='" & trnID & "' and Stktrans.ID = 'JC' + SUBSTRING(TrnList.PackSlip,3,10)"
                sqlUpdate = sqlUpdate & " and TrnList.Supp>0 and TrnList.Supp>TrnList.Ord and Stktrans.Ord>0 "
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Stktrans Update:" & PBS.errorMessage)
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A non-consignment part reads InStkQty from Prodset. Area "ALL" totals the consignment areas.
    ''' A named area reads its single row. A blank area, or a part that is not found, gives 0.
    ''' </summary>
    Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single

        getInStkQtyDAO = 0
        If Not CsgnYN Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking >= with a null area lands on the first row for the part. The loop then
                ' walks forward until the part changes or EOF is reached.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        'checking if it is a part level consignment
                        'part an area available
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        'end part and area available
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
            End If
        End If
    End Function

    Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean
        Dim rSet As DAO.Recordset = Nothing
        Try
            ' A blank location counts as success and changes nothing.
            If Trim(lcn) = "" Then Return True
            rSet = Pbsdb.OpenRecordset("ProdLcn")
            rSet.Index = "Part"
            ' Finds the row by part, area and location and creates it if it is missing, so the
            ' quantity is always added onto one row. A negative qty lowers stock.
            rSet.Seek("=", Part, Area, lcn)
            If Not rSet.NoMatch Then
                PBS.EditRec(rSet)
            Else
                PBS.AddNewRec(rSet)
                rSet.Fields("Part").Value = Part
                rSet.Fields("CsgnArea").Value = Area
                rSet.Fields("Location").Value = lcn
            End If
            ' On a new row the empty InStkQty becomes 0 through Val, so the row starts at qty.
            rSet.Fields("InStkQty").Value = Val(rSet.Fields("InStkQty").Value & "") + qty
            rSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            PBS.UpdateRec(rSet)
            rSet.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            If rSet IsNot Nothing Then rSet.Close()
            Return False
        End Try
    End Function

    Private Function writeD(ByVal sql As String) As Boolean
        Try
            ' Rejects any statement that contains "update" or "delete" but no "where", unless it
            ' contains "info". These are substring checks on the lowered text, so the words can
            ' appear anywhere in it.
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then Throw New Exception("Where statement missing in Update Command ...")
            ' The statement is only written out with a semicolon and is not executed here. Any
            ' exception, including the one above, returns False.
            w.WriteLine(sql & ";")

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Codes A to H map to the matching TaxRate field, and any other code gives 0. The Single
    ''' result is returned as text, so a rate of 15 comes back as "15".
    ''' </summary>
    Function TaxpcDAO(ByVal Cde As String) As String
        Dim Taxpc As Single = 0
        If Cde = "A" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return Taxpc
    End Function

    ''' <summary>
    ''' Same mapping as TaxpcDAO, but read from the first row of the first table in PbsinfoDS. An
    ''' empty field becomes 0.
    ''' </summary>
    Function TaxPCSQL(ByVal Cde As String) As String
        Dim Taxpc As Single = 0
        If Cde = "A" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateA") & "")
        If Cde = "B" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateB") & "")
        If Cde = "C" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateC") & "")
        If Cde = "D" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateD") & "")
        If Cde = "E" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateE") & "")
        If Cde = "F" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateF") & "")
        If Cde = "G" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG") & "")
        If Cde = "H" Then Taxpc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateH") & "")
        Return Taxpc
    End Function

End Class
