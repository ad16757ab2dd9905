' Reverses the stock totals of order lines the user removed, then deletes those lines. The row ids
' come from the comma-separated DeletedRows value read through PBS.getO, and each positive id is
' handled in turn by one of two routines: one works through seek-and-edit recordsets, the other
' through SQL statements sent by writeD. For each line, the product's customer-order, JC-order or
' back-order quantity drops by the line's quantity, and its value by quantity times price. When
' CsgnYN is set, the consignment record for the line's area drops too, and the SQL routine also
' marks matching COInv rows as DEL. Either routine stops at the first failed call, copies the
' message to PBS.errorMessage and returns False.
Imports System.Web
Imports System.Math
Imports System.Reflection.BindingFlags

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Recordset routine. It relies on StkOrderSet, Prodset and CsgnSet being open on indexes whose
    ''' keys match the Seek calls below: row id, part, and part plus area.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim dv() As String, dvI As Integer
        Dim ProdArea As String, Tpart As String
        ' ProdArea starts as CsgnList whatever CsgnFrom holds, and each line found below sets it
        ' again before use.
        If CsgnFrom = "" Then
            ProdArea = CsgnList
        Else
            ProdArea = CsgnList
        End If
        Try
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                ' For example, "12, ,0,7" splits into four items. Val gives 12, 0, 0 and 7, so
                ' only rows 12 and 7 are processed. Blank or non-numeric items are skipped by the
                ' Val test below.
                dv = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(New Char() {CChar(",")})
                If dv.Length > 0 Then
                    For dvI = 0 To dv.Length - 1
                        If Val(dv(dvI)) > 0 Then
                            ' NoMatch after this Seek decides whether the row still exists. An id
                            ' with no row is skipped silently, and nothing is deleted for it.
                            StkOrderSet.Seek("=", Val(dv(dvI)))
                            If StkOrderSet.NoMatch = False Then
                                ' Appending "" turns a null field into an empty string, so Trim
                                ' and Val never see Nothing. The same pattern is used for every
                                ' field read below.
                                Tpart = Trim(StkOrderSet.Fields("Part").Value & "")
                                Prodset.Seek("=", Tpart)
                                ' A line's FromArea replaces ProdArea. Lines with no FromArea
                                ' use CsgnList.
                                If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then
                                    ProdArea = Trim(StkOrderSet.Fields("FromArea").Value & "")
                                Else
                                    ProdArea = CsgnList
                                End If
                                If Prodset.NoMatch = False Then
                                    ' EditRec must succeed before any field is assigned. UpdateRec
                                    ' below then saves the changes to the product record.
                                    If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                        ' A suspended CO line is counted in the JC totals rather
                                        ' than the customer-order totals. Reversing it from JCOrd
                                        ' keeps each total matched to where the line was added.
                                        If StkOrderSet.Fields("Suspended").Value = True Then
                                            ' For example, Ord 5 at price 2.5 lowers the quantity
                                            ' by 5 and the value by 12.5.
                                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        Else
                                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        End If
                                    End If
                                    ' BO lines reverse BkOrd, not Ord. A Trntype other than CO or
                                    ' BO leaves the product totals unchanged, but the record is
                                    ' still edited and updated.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")
                                    End If
                                    If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    If CsgnYN = True Then
                                        ' The consignment key is part plus the area chosen above,
                                        ' so a line with its own FromArea adjusts that area's
                                        ' record rather than the CsgnList one.
                                        CsgnSet.Seek("=", Tpart, ProdArea)
                                        If CsgnSet.NoMatch = False Then
                                            If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            ' Each cost is copied from the product only when the
                                            ' consignment cost is zero and the product cost is
                                            ' positive, so an existing consignment cost is never
                                            ' overwritten.
                                            If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                            If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                            If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                            If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                            End If
                                            If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                                CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")
                                            End If
                                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        End If
                                    End If
                                End If
                                ' This delete sits outside the product-match test, so the line is
                                ' removed even when its part has no product record.
                                If PBS.DeleteRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' SQL routine. Each UPDATE joins to the Stktrans row by UID, so the line's own values feed the
    ''' arithmetic in one statement per table.
    ''' </summary>
    Private Function StkDeleteRowsSQL() As Boolean
        Dim dv() As String, dvI As Integer, uid As Double
        Dim ProdArea As String
        If CsgnFrom = "" Then
            ProdArea = CsgnList
        Else
            ProdArea = CsgnList
        End If
        Try
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                dv = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(New Char() {CChar(",")})
                If dv.Length > 0 Then
                    For dvI = 0 To dv.Length - 1
                        If Val(dv(dvI)) > 0 Then
                            uid = Val(dv(dvI))
                            ' sqlUpdate and sqlFields are shared with other code in the class, so
                            ' they are cleared for each row before being rebuilt.
                            sqlUpdate = "" : sqlFields = ""
                            ' These updates change the customer-order, JC or back-order totals
                            ' according to the line's Trntype. IsNull counts a null total as 0.
                            sqlFields &= "Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - (Case When Stktrans.Trntype='CO' and IsNull(Stktrans.Suspended,0)=0 Then Stktrans.Ord Else 0 End)"
                            sqlFields &= ",Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - (Case When Stktrans.Trntype='CO' and IsNull(Stktrans.Suspended,0)=0 Then Stktrans.Ord*Stktrans.Price Else 0 End)"
                            sqlFields &= ",Product.JCOrdQty = IsNull(Product.JCOrdQty,0) - (Case When Stktrans.Trntype='CO' and IsNull(Stktrans.Suspended,0)<>0 Then Stktrans.Ord Else 0 End)"
                            sqlFields &= ",Product.JCOrdVal = IsNull(Product.JCOrdVal,0) - (Case When Stktrans.Trntype='CO' and IsNull(Stktrans.Suspended,0)<>0 Then Stktrans.Ord*Stktrans.Price Else 0 End)"
                            sqlFields &= ",Product.BkOrdQty = IsNull(Product.BkOrdQty,0) - (Case When Stktrans.Trntype='BO' Then Stktrans.BkOrd Else 0 End)"
                            sqlFields &= ",Product.BkOrdVal = IsNull(Product.BkOrdVal,0) - (Case When Stktrans.Trntype='BO' Then Stktrans.BkOrd*Stktrans.Price Else 0 End)"
                            sqlUpdate = "Update Product set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
                            ' uid comes from Val, so only a number is placed in the statement.
                            sqlUpdate &= " where Stktrans.UID =" & uid

                            If writeD(sqlUpdate) = False Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)
                            If CsgnYN = True Then
                                sqlFields = ""
                                ' Unlike the product update, these CO terms do not split on
                                ' Suspended.
                                sqlFields &= "ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - (Case When Stktrans.Trntype='CO' Then Stktrans.Ord Else 0 End)"
                                sqlFields &= ",ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - (Case When Stktrans.Trntype='CO' Then Stktrans.Ord*Stktrans.Price Else 0 End)"
                                sqlFields &= ",ProdCsgn.BkOrdQty = IsNull(ProdCsgn.BkOrdQty,0) - (Case When Stktrans.Trntype='BO' Then Stktrans.BkOrd Else 0 End)"
                                sqlFields &= ",ProdCsgn.BkOrdVal = IsNull(ProdCsgn.BkOrdVal,0) - (Case When Stktrans.Trntype='BO' Then Stktrans.BkOrd*Stktrans.Price Else 0 End)"
                                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from ProdCsgn inner Join Stktrans on Stktrans.Part = ProdCsgn.Part"
                                ' Area follows the same rule as the recordset routine: the trimmed
                                ' FromArea when present, otherwise CsgnList. Doubling single
                                ' quotes keeps CsgnList valid inside the SQL string literal.
                                sqlUpdate &= " where Stktrans.UID =" & uid & " and Area = Case When LTrim(RTrim(IsNull(Stktrans.FromArea,''))) <> '' Then LTrim(RTrim(Stktrans.FromArea)) Else '" & Replace(CsgnList, "'", "''") & "' End"
                                If writeD(sqlUpdate) = False Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)
                            End If
                            sqlUpdate = ""
                            ' Invoice rows with the line's customer (Reference), pack slip and
                            ' part are flagged DEL rather than removed.
                            sqlUpdate &= " Update COInv set COInv.Status='DEL' from COInv inner Join Stktrans on COInv.CustCode = Stktrans.Reference"
                            sqlUpdate &= " where Stktrans.UID =" & uid & " and COInv.PackSlip=Stktrans.PackSlip and COInv.Part=Stktrans.Part"
                            If writeD(sqlUpdate) = False Then Throw New Exception("Order Delete:" & PBS.errorMessage)
                            sqlUpdate = ""
                            ' The Stktrans row is deleted last because every statement above finds
                            ' its values through a join on this row; deleting it first would make
                            ' those updates match nothing.
                            sqlUpdate &= " Delete Stktrans where Stktrans.UID = " & uid
                            If writeD(sqlUpdate) = False Then Throw New Exception("Order Line Delete:" & PBS.errorMessage)
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
