' Moves each invoice line's supplied quantity from one consignment area (CsgnFrom) to another
' (CsgnTo). It keeps each area's stock, value and free-to-sell figures in step with the product's
' total stock. For each line whose product is found, the source area record is debited and any
' linked suspended customer order may be released. Bin locations are then adjusted if location
' sync is on, the destination record is credited and the product total is recomputed from all
' areas. Every line, matched or not, is then passed to TrnUpdateDAO as a "CG" transaction, and any
' failed record operation ends in a False return with errorMessage set.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Returns True once every line is processed; on False, errorMessage holds the reason, already
    ''' prefixed with context text.
    ''' </summary>
    Private Function CsgnStkUpdateDAO() As Boolean
        Dim Price As Double
        Dim pSgn As Integer
        Dim InstkQ As Single
        Try
            InvProfit = 0
            Dim Part As String, Qty As Double, L, K As Integer
            Dim UpdateProd As Boolean, TmpQty As Single, CTmpQty As Single
            ' pSgn stays 1 here, so location moves use the supplied quantity as is: negated for
            ' the source area, positive for the destination.
            pSgn = 1
            ' The index must be set before Seek, so that the Prodset.Seek below looks up by part
            ' code.
            Prodset.Index = "Part"
            Items = 0
            ' The loop starts at 1, so the element at index 0 of stkO is never processed as a
            ' line.
            L = stkO.Length - 1
            For K = 1 To L
                Part = getO(stkO, K, "Part")
                UpdateProd = False
                ' Cost and profit of a transfer line are zeroed, so no sale margin is booked.
                putO(stkO, K, "UnitCost", "0")
                putO(stkO, K, "Profit", "0")
                ' Items counts lines with a supplied quantity above 0.01, including lines whose
                ' part is blank or not found.
                If Val(getO(stkO, K, "Supp")) > 0.01 Then Items += 1
                ' This is a string comparison: a blank or all-space part code does not sort above
                ' twenty spaces, so such lines skip all stock updates but still reach
                ' TrnUpdateDAO.
                If Part > Space(20) Then
                    Prodset.Seek("=", Part)
                    If Not Prodset.NoMatch Then
                        UpdateProd = True
                        ' The source area record is keyed by part and area. A missing one is
                        ' created with no stock, so the debit below makes its quantity negative
                        ' rather than failing.
                        CsgnSet.Seek("=", Part, CsgnFrom)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then
                                Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                        Else
                            If AddNewRec(CsgnSet) = False Then
                                Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                            CsgnSet.Fields("Part").Value = Part
                            CsgnSet.Fields("Area").Value = CsgnFrom
                        End If
                        ' Example: InStkQty 12, Supp 5 and AveCost 3.5 give 7 and InstkVal 24.5;
                        ' with CustOrdQty 2 and JCOrdQty 1, LocalQty is 4 and LocalVal 14.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(getO(stkO, K, "Supp"))
                        ' CsgnQty holds the source area's new quantity until the end of this
                        ' iteration, including while TrnUpdateDAO runs.
                        CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        InstkQ = Val(CsgnSet.Fields("InStkqty").Value & "")
                        ' An order's commitment is released only when the business setting allows
                        ' it and the line carries a customer order UID above zero.
                        If Businfoset.Fields("CsgnTfrCO").Value = True And Val(getO(stkO, K, "UID")) > 0 Then
                            COrderSet.Seek("=", Val(getO(stkO, K, "UID")))
                            If Not COrderSet.NoMatch Then
                                Price = Val(COrderSet.Fields("Price").Value & "")
                                EditRec(Prodset)
                                ' The order's quantity and value are taken off the product totals
                                ' and clamped at zero. Example: CustOrdQty 3 and Ord 5 give -2,
                                ' then 0; CustOrdVal 30 minus 5 times a Price of 10 gives -20,
                                ' then 0.
                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("Ord").Value & "") * Price
                                If Val(Prodset.Fields("CustOrdQty").Value & "") < 0 Then Prodset.Fields("CustOrdQty").Value = 0
                                If Val(Prodset.Fields("CustOrdVal").Value & "") < 0 Then Prodset.Fields("CustOrdVal").Value = 0
                                UpdateRec(Prodset)
                                ' The same release and clamping is applied to the source area's
                                ' commitments.
                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(COrderSet.Fields("Ord").Value & "") * Price
                                If Val(CsgnSet.Fields("CustOrdQty").Value & "") < 0 Then CsgnSet.Fields("CustOrdQty").Value = 0
                                If Val(CsgnSet.Fields("CustOrdVal").Value & "") < 0 Then CsgnSet.Fields("CustOrdVal").Value = 0

                                ' This recalculation is valued at the
                                ' product's AveCost.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                ' LocalQty must be recomputed because CustOrdQty has just changed.
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If Not EditRec(COrderSet) Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                                ' Overwriting ID and TrnType with "XX" keeps the order record but
                                ' marks it as no longer a live suspended order.
                                COrderSet.Fields("ID").Value = "XX"
                                COrderSet.Fields("TrnType").Value = "XX" 'No longer needed - suspended order has been invoiced
                                If Not UpdateRec(COrderSet) Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If
                        End If
                        ' With location sync on, blank locations default to "TBA", so updateLcnDAO
                        ' always gets a location name.
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If Not EditRec(Prodset) Then
                                    Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                                Prodset.Fields("Location").Value = "TBA"
                                If Not UpdateRec(Prodset) Then
                                    Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                            End If
                            ' The main warehouse area uses the product's own location; other areas
                            ' use their consignment record's location.
                            If CsgnFrom = CsgnWH Then
                                rc = CInt(updateLcnDAO(Part, CsgnFrom, Trim(Prodset.Fields("Location").Value & ""), -(Val(getO(stkO, K, "Supp")) * pSgn)))
                            Else
                                rc = CInt(updateLcnDAO(Part, CsgnFrom, Trim(CsgnSet.Fields("Location").Value & ""), -(Val(getO(stkO, K, "Supp")) * pSgn)))
                            End If
                        End If
                        ' The source record must be saved here, before the next Seek moves CsgnSet
                        ' to the destination record.
                        If UpdateRec(CsgnSet) = False Then
                            Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                        End If
                        CsgnSet.Seek("=", Part, CsgnTo)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then
                                Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                        Else
                            If AddNewRec(CsgnSet) = False Then
                                Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                            End If
                            CsgnSet.Fields("Part").Value = Part
                            CsgnSet.Fields("Area").Value = CsgnTo
                        End If
                        ' The destination is credited with the same Supp that was debited from the
                        ' source, so the quantity moves between areas.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Val(getO(stkO, K, "Supp"))
                        CTmpQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                        CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                        ' As in the source, InstkVal uses the area record's AveCost while LocalVal
                        ' uses the product's AveCost.
                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                CsgnSet.Fields("Location").Value = "TBA"
                            End If
                            If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                If Not EditRec(Prodset) Then
                                    Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                                Prodset.Fields("Location").Value = "TBA"
                                If Not UpdateRec(Prodset) Then
                                    Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                                End If
                            End If
                            If CsgnTo = CsgnWH Then
                                ' Mirrors the source move, with a positive quantity into the
                                ' destination location.
                                rc = CInt(updateLcnDAO(Part, CsgnTo, Trim(Prodset.Fields("Location").Value & ""), Val(getO(stkO, K, "Supp")) * pSgn))
                            Else
                                rc = CInt(updateLcnDAO(Part, CsgnTo, Trim(CsgnSet.Fields("Location").Value & ""), Val(getO(stkO, K, "Supp")) * pSgn))
                            End If
                        End If

                        If UpdateRec(CsgnSet) = False Then
                            Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                        End If
                        If EditRec(Prodset) = False Then
                            Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                        End If
                        ' Product stock is recomputed from all areas through getInStkQtyDAO rather
                        ' than adjusted, so it reflects both area changes above.
                        Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                        If UpdateRec(Prodset) = False Then
                            Throw New System.Exception("Error CsgnStkUpdate " & errorMessage)
                        End If
                    End If
                    InvProfit = 0
                End If
                ' UpdateProd tells TrnUpdateDAO whether a product was found for this line.
                If TrnUpdateDAO(StkSet, K, "CG", UpdateProd) = False Then
                    Throw New System.Exception("Error-TrnUpdate " & errorMessage)
                End If
                ' CTmpQty is not reset per line, so for a line without a matched product CsgnQty
                ' takes the destination quantity of the last matched line, or 0 if none.
                CsgnQty = CTmpQty
            Next
            Return True
        Catch ex As Exception
            ' The exception message, which already includes the earlier errorMessage text,
            ' replaces it before False is returned.
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
