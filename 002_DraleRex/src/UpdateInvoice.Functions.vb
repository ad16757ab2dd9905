' Helpers for an invoice update that read tax rates and stock levels, remove pending customer
' orders or quotes, keep stock-by-location totals, and decide whether a transfer goes through a
' transit area. Most work goes through open DAO recordsets shared across the class (PboSet,
' Prodset, CsgnSet, CsgnAreaSet, LcnSet) and the stkO/pbsO line arrays read with getO and written
' with putO. Functions that can fail catch the exception, put its message in errorMessage and
' return False, so callers must check the result.
Imports DAO

Partial Public Class UpdateInvoice

    Function TaxPCSQL(ByVal Cde As String) As String
        Dim result As Single = 0
        ' Only codes A to H are mapped; any other code, or a blank rate, returns 0.
        If Cde = "A" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        If Cde = "B" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        If Cde = "C" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        If Cde = "D" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        If Cde = "E" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        If Cde = "F" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        If Cde = "G" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        If Cde = "H" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        Return result
    End Function

    Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Try
            Dim i As Integer
            Dim strSQL As String
            Dim rst As DAO.Recordset

            ' Clears every line's UID so the matching below starts over; slot 0 is skipped.
            For i = 1 To stkO.Length - 1
                putO(stkO, i, "UID", "0")
            Next

            strSQL = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            rst = Pbodb.OpenRecordset(strSQL)

            If rst.RecordCount > 0 Then
                rst.MoveFirst()
                Do While Not rst.EOF()
                    For i = 1 To stkO.Length - 1
                        ' Each stored transaction line, taken in lne order, goes to the first
                        ' unmatched order line with the same part, so repeated parts pair up in
                        ' order. For example, two rows for part X with UIDs 7 and 9 fill the first
                        ' and second X lines with 7 and 9.
                        If Trim(getO(stkO, i, "StoredPart")) = Trim(rst.Fields("Part").Value & "") And Val(getO(stkO, i, "UID")) = 0 Then
                            putO(stkO, i, "UID", Trim(Val(rst.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    rst.MoveNext()
                Loop
            End If
            rst.Close()

            MatchOrdersDAO = True
        Catch ex As Exception
            errorMessage = ex.Message
            MatchOrdersDAO = False
        End Try
    End Function


    Function isTransitAreaDAO(ByVal FromTArea As String, ByVal ToTArea As String) As Integer
        ' An area with no CsgnArea row counts as not using a transit area.
        Dim result1 As Boolean = 0
        Dim result2 As Boolean = 0

        CsgnAreaSet.Seek("=", FromTArea)
        If Not CsgnAreaSet.NoMatch Then result1 = CsgnAreaSet.Fields("UseTransitArea").Value
        CsgnAreaSet.Seek("=", ToTArea)
        If Not CsgnAreaSet.NoMatch Then result2 = CsgnAreaSet.Fields("UseTransitArea").Value
        ' Both areas must be flagged; as an Integer result, True comes back as -1.
        If result1 And result2 Then
            Return True
        End If
        Return 0
    End Function


    Function isTransitAreaSQL(ByVal FromTArea As String, ByVal ToTArea As String) As Integer
        Dim result1 As Boolean = 0
        Dim result2 As Boolean = 0

        If PBS.getD("Select UseTransitArea from CsgnArea where Area='" & Replace(FromTArea, "'", "''") & "'").Tables(0).Rows.Count > 0 Then
            result1 = PBS.getD("Select UseTransitArea from CsgnArea where Area='" & Replace(FromTArea, "'", "''") & "'").Tables(0).Rows(0).Item("UseTransitArea")
        End If
        If PBS.getD("Select UseTransitArea from CsgnArea where Area='" & Replace(ToTArea, "'", "''") & "'").Tables(0).Rows.Count > 0 Then
            result2 = PBS.getD("Select UseTransitArea from CsgnArea where Area='" & Replace(ToTArea, "'", "''") & "'").Tables(0).Rows(0).Item("UseTransitArea")
        End If
        ' Unlike the DAO version, this also needs a CsgnArea row with code TRNST to exist.
        If result1 And result2 And PBS.getD("Select Area From CsgnArea where Area='TRNST'").Tables(0).Rows.Count > 0 Then
            Return True
        End If
        Return 0
    End Function


    Private Function PbsDeleteDAO() As Boolean
        Try
            Dim strSQL As String
            Dim rst As DAO.Recordset

            ' A header with no stored UID has no record to delete, so this counts as success.
            If Val(getO(pbsO, 1, "UID")) < 1 Then Return True

            ' Changes PboSet's current index, which later Seek calls on PboSet will also use.
            PboSet.Index = "UID"
            PboSet.Seek("=", Val(getO(pbsO, 1, "UID")))
            If Not PboSet.NoMatch Then
                ' Deletes only a customer order (CO) or quote (QT) that belongs to the same
                ' customer.
                If Trim(PboSet.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) And
                    (Trim(PboSet.Fields("TrnType").Value & "") = "CO" Or Trim(PboSet.Fields("TrnType").Value & "") = "QT") Then
                    If Infoset.Fields("BOSystem").Value = False Then
                        strSQL = "Select * from stktrans where ID = '" & Replace(Trim(PboSet.Fields("ID").Value & ""), "'", "''") & "'"
                        rst = Pbodb.OpenRecordset(strSQL)
                        ' Without the BOSystem setting, the header is kept while any stktrans line
                        ' still uses its ID.
                        If rst.RecordCount = 0 Then
                            If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsDelete " & errorMessage)
                        End If
                        rst.Close()
                    Else
                        If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsDelete " & errorMessage)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function DeleteCustOrdersDAO() As Boolean
        Try
            Dim strSQL As String
            Dim rst As DAO.Recordset
            Dim qty As Single

            ' Order lines are found under the ID "CO" plus the pack slip number; only lines that
            ' still have an ordered quantity are reversed.
            If Val(getO(pbsO, 1, "PackSlip")) > 0 Then
                strSQL = "SELECT * FROM stktrans WHERE ID = 'CO" & Replace(Trim(getO(pbsO, 1, "PackSlip")), "'", "''") & "' and Ord > 0 "
                rst = Pbodb.OpenRecordset(strSQL)
                If rst.RecordCount > 0 Then
                    rst.MoveFirst()
                    Do While Not rst.EOF()
                        ' The quantity is read before Ord is set to zero, because the product
                        ' totals below are adjusted by it.
                        qty = Val(rst.Fields("Ord").Value & "")
                        EditRec(rst)
                        rst.Fields("Ord").Value = 0
                        rst.Fields("Nett").Value = 0
                        rst.Fields("Supp").Value = 0
                        UpdateRec(rst)

                        Prodset.Seek("=", rst.Fields("Part").Value & "")
                        If Not Prodset.NoMatch Then
                            EditRec(Prodset)
                            ' Takes the order back out of the product's on-order figures and adds
                            ' it back to local stock. For example, qty 5 at price 2 lowers
                            ' CustOrdQty by 5 and CustOrdVal by 10, and raises LocalQty by 5.
                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - qty
                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (qty * Val(rst.Fields("Price").Value & ""))
                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("LocalQty").Value & "") + qty
                            ' LocalVal is recalculated from the LocalQty just updated, times
                            ' AveCost, rather than adjusted by a difference.
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            UpdateRec(Prodset)
                        End If
                        rst.MoveNext()
                    Loop
                End If
                rst.Close()
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Function getInStkQtyDAO(ByVal CGPart As String,
                            ByVal Area As String,
                            ByVal CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking with a null area puts the cursor on the part's first consignment row,
                ' and the loop then runs until the part changes.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Skips areas whose code contains "#", areas with no CsgnArea row, and
                        ' areas marked Exclude.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then
                                If CsgnAreaSet.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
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

    Function updateLcnDAO(ByVal Part As String,
                          ByVal Area As String,
                          ByVal lcn As String,
                          ByVal qty As Single) As Boolean
        Try
            ' A blank location means nothing is tracked, so the call succeeds without any change.
            If Trim(lcn) = "" Then Return True

            LcnSet.Seek("=", Part, Area, lcn)
            If Not LcnSet.NoMatch Then
                EditRec(LcnSet)
            Else
                ' Creates the part/area/location row the first time stock is placed there; its
                ' InStkQty then starts from the blank field, which Val reads as 0.
                AddNewRec(LcnSet)
                LcnSet.Fields("Part").Value = Part
                LcnSet.Fields("CsgnArea").Value = Area
                LcnSet.Fields("Location").Value = lcn
            End If
            ' qty is added, so a negative value takes stock out.
            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") + qty
            ' The date is saved as text in dd/MMM/yyyy form, so the month part depends on the
            ' current culture.
            LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            UpdateRec(LcnSet)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Function generateIntercoIE(ByVal ID As String, ByVal fromFolder As String, ByVal ToFolder As String) As Boolean
        Return True
    End Function

End Class
