' Writes back-order records for a customer order. For each delimited line in stkO whose part is
' found in the product table, it adds the back-ordered quantity and value to the product record,
' and to the part's consignment-area record when consignment is on. It then appends a "BO" row to
' StkOrderSet. All rows from one call share a pack-slip number drawn once from the "O" number
' series and are told apart by Lne. The method relies on class-level state that must be open and
' set before the call: stkO, pbsO, Prodset, CsgnSet, StkOrderSet, Custset, the consignment areas,
' and the date and user values. It leaves the summed line profit in InvProfit and reports failure
' by returning False with the message in PBS.errorMessage.
Imports DAO

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Returns True once the loop finishes. The first record call that fails, or any other
    ''' exception, ends the loop and returns False. Edits already made for earlier lines stay in
    ''' place, since nothing here undoes them.
    ''' </summary>
    Private Function CreateBODAO() As Boolean

        Dim Part, SOrdArea As String
        Dim BKOrd, Ord, Supp, InStkQty As Single, Lne As Integer
        Dim RefPrice, curPrice, NetAmount, Cost, Profit As Double
        Dim IgnoreKitting As Boolean

        ' InvProfit is rebuilt from the lines below, while COGS and NSCOGS are only zeroed here
        ' and not added to.
        InvProfit = 0
        COGS = 0
        NSCOGS = 0
        Try
            ' One number is drawn per call, so every BO row written in the loop carries the same
            ' pack slip and ID.
            PackSlipNo = NextNumberSeriesDAO("O", -1)

            If CsgnFrom = "" Then
                SOrdArea = CsgnList
            Else
                SOrdArea = CsgnList
            End If
            InvProfit = 0
            Dim myOrderProfiler As New Stopwatch()
            myOrderProfiler.Start()

            ' Element 0 of stkO is skipped and lines are read from index 1, so an array of length
            ' 1 or less writes nothing.
            For x = 1 To stkO.Length - 1
                'all lines must be sent to be saved correctly
                'all individual line data has a delimiter within it Ex: substring.substring.substring detail
                Part = Trim(PBS.getO(stkO, x, "Part")) ' - which entity of the delimited string is Part - a deliminted char - split, substring.substring.substring
                Ord = Val(PBS.getO(stkO, x, "Ord"))
                Supp = Val(PBS.getO(stkO, x, "Supp"))

                BKOrd = Val(PBS.getO(stkO, x, "BOrd"))
                RefPrice = Val(PBS.getO(stkO, x, "RefPrice"))
                curPrice = Val(PBS.getO(stkO, x, "Price"))
                Cost = Val(PBS.getO(stkO, x, "UnitCost"))
                NetAmount = Val(PBS.getO(stkO, x, "Nett"))
                ' Profit uses the supplied quantity, not the ordered or back-ordered one. For
                ' example, price 12.50, unit cost 10 and Supp 4 give a profit of 10.
                Profit = (curPrice - Cost) * Supp

                Lne = Val(PBS.getO(stkO, x, "Lne"))

                ' Part has been trimmed, so a blank part becomes an empty string, which sorts
                ' below twenty spaces. Only lines with a real part are counted in Items and
                ' processed further.
                If Part > Space(20) Then
                    Items = Items + 1

                    SOrdArea = CsgnList
                    ' A part with no product record is still counted in Items but gets no
                    ' back-order totals and no BO row.
                    Prodset.Seek("=", Part)
                    If Not Prodset.NoMatch Then
                        'get stock on hand
                        IgnoreKitting = True

                        InStkQty = Val(Prodset.Fields("InStkQty").Value & "")

                        If CsgnYN Then
                            CsgnSet.Seek("=", Part, SOrdArea)
                            If Not CsgnSet.NoMatch Then
                                InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                InStkQty = 0 'Part is a component or  errors in quantity in consignment area
                            End If
                        End If

                        If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        ' Joining the field with an empty string before Val turns a Null total
                        ' into 0. For example, BKOrd 3 at price 12.50 adds 3 to BkOrdQty and 37.50
                        ' to BkOrdVal.
                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") + BKOrd
                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") + BKOrd * curPrice
                        If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        If CsgnYN Then
                            ' The consignment record for this part and area is sought again and
                            ' created when missing, so the back-order totals have a row to land
                            ' on.
                            CsgnSet.Seek("=", Part, SOrdArea)
                            If Not CsgnSet.NoMatch Then
                                If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = SOrdArea
                            End If
                            CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") + BKOrd
                            CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") + curPrice * BKOrd
                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If ' Csgnyn

                        If PBS.AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        ' All rows from this call share this ID and PackSlip, and the Lne value
                        ' set below separates them.
                        StkOrderSet.Fields("ID").Value = "BO" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "BO"
                        StkOrderSet.Fields("SelectYN").Value = False
                        StkOrderSet.Fields("Reference").Value = CustomerCode
                        ' Text values are cut to the column's Size so that longer inputs fit the
                        ' column.
                        If OrderNo > "" Then StkOrderSet.Fields("OrderNo").Value = Left(OrderNo, StkOrderSet.Fields("OrderNo").Size)
                        StkOrderSet.Fields("PackSlip").Value = Left((PackSlipNo & ""), StkOrderSet.Fields("PackSlip").Size)
                        ' DueDate is filled only when the new row has no value for it, while
                        ' ShipDate is set from DueDateDT every time. Both are stored as
                        ' dd/MMM/yyyy text.
                        If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then  'Set 'first delivery' due date 
                            StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        End If
                        StkOrderSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBSUser > "" Then StkOrderSet.Fields("UserID").Value = Left(PBSUser, StkOrderSet.Fields("UserID").Size)
                        StkOrderSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        ' The salesman comes from the order header, record 1 of pbsO, not from the
                        ' line.
                        If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then StkOrderSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), StkOrderSet.Fields("SalesMan").Size)
                        If Part > "" Then StkOrderSet.Fields("Part").Value = Left(Part, StkOrderSet.Fields("Part").Size)
                        If Trim(PBS.getO(stkO, x, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(PBS.getO(stkO, x, "Desc")), StkOrderSet.Fields("Desc").Size)
                        If Trim(PBS.getO(stkO, x, "TaxCode")) > "" Then StkOrderSet.Fields("TaxCode").Value = Left(Trim(PBS.getO(stkO, x, "TaxCode")) & "", StkOrderSet.Fields("TaxCode").Size)
                        StkOrderSet.Fields("Ord").Value = Ord
                        StkOrderSet.Fields("Supp").Value = Supp
                        StkOrderSet.Fields("BkOrd").Value = BKOrd
                        StkOrderSet.Fields("BatchNo").Value = recBatchNo
                        StkOrderSet.Fields("RefPrice").Value = RefPrice
                        If Trim(PBS.getO(stkO, x, "Disc")) > "" Then StkOrderSet.Fields("Disc").Value = Left(Trim(PBS.getO(stkO, x, "Disc")), StkOrderSet.Fields("Disc").Size)
                        StkOrderSet.Fields("Price").Value = curPrice
                        StkOrderSet.Fields("InvPrice").Value = curPrice
                        StkOrderSet.Fields("Nett").Value = NetAmount
                        StkOrderSet.Fields("PartsLabour").Value = "P"
                        ' The order's RefNote is written first and is replaced below by the line's
                        ' customer part number when one is given.
                        If RefNote > "" Then StkOrderSet.Fields("RefNote").Value = Left(RefNote, StkOrderSet.Fields("RefNote").Size)
                        ' FOB holds the line net amount plus its sales tax.
                        StkOrderSet.Fields("FOB").Value = NetAmount + Val(PBS.getO(stkO, x, "SalesTax"))
                        StkOrderSet.Fields("Status").Value = "O"
                        StkOrderSet.Fields("Cost").Value = Val(PBS.getO(stkO, x, "UnitCost"))
                        If Trim(PBS.getO(stkO, x, "PromoNote")) > "" Then
                            StkOrderSet.Fields("PromoLine").Value = True
                            StkOrderSet.Fields("PromoNote").Value = Left(Trim(PBS.getO(stkO, x, "PromoNote")), StkOrderSet.Fields("PromoNote").Size)
                        End If
                        StkOrderSet.Fields("RetailTax").Value = Val(PBS.getO(stkO, x, "RetailTax"))
                        StkOrderSet.Fields("Profit").Value = Profit
                        InvProfit = InvProfit + Profit

                        If Trim(PBS.getO(stkO, x, "customerPart")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(PBS.getO(stkO, x, "customerPart")), StkOrderSet.Fields("RefNote").Size)

                        ' The line's Weight value is stored in the DutyRate column.
                        StkOrderSet.Fields("DutyRate").Value = Val(PBS.getO(stkO, x, "Weight"))

                        ' FromArea defaults to the order's area. For a transfer, where CsgnFrom is
                        ' set, FromArea becomes the source area and ToArea gets the order's area.
                        If CsgnList > "" Then StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)

                        If CsgnFrom > "" Then
                            StkOrderSet.Fields("FromArea").Value = Left(CsgnFrom, StkOrderSet.Fields("FromArea").Size)
                            StkOrderSet.Fields("ToArea").Value = Left(CsgnList, StkOrderSet.Fields("ToArea").Size)
                        End If
                        StkOrderSet.Fields("EnteredFrom").Value = "CO" ' enteredfrom is where the stock came from customer order or some other way
                        StkOrderSet.Fields("Lne").Value = Lne

                        ' calculate pre and post tax pricing
                        If GSTIncPrice = False Then
                            StkOrderSet.Fields("PreTaxPrice").Value = curPrice
                        Else
                            ' calculate pre and post tax pricing
                            StkOrderSet.Fields("PreTaxPrice").Value = curPrice
                            ' Sales tax is a line total, so it is spread per unit by dividing by
                            ' Ord, not Supp. With tax-inclusive prices, price 11.50, tax 6 and Ord
                            ' 4 give a pre-tax price of 10 and GST of 6. An exempt customer keeps
                            ' PreTaxPrice equal to the price and gets no GST.
                            If Ord <> 0 Then ' prevent divide by zero 
                                ' do not apply GST if customer is GST exempt
                                If Custset.Fields("GSTExempt").Value = False Then
                                    StkOrderSet.Fields("PreTaxPrice").Value = curPrice - (Val(PBS.getO(stkO, x, "SalesTax")) / Ord)
                                    StkOrderSet.Fields("GST").Value = Val(PBS.getO(stkO, x, "SalesTax"))
                                End If
                            End If
                        End If
                        'calculate pre and post tax pricing
                        If GSTIncPrice = False Then
                            ' With tax-exclusive prices, price 10, tax 6 and Ord 4 give a TaxPrice
                            ' of 11.50. When Ord is 0, TaxPrice is left unset.
                            If Ord <> 0 Then ' prevent divide by zero
                                StkOrderSet.Fields("TaxPrice").Value = curPrice + (Val(PBS.getO(stkO, x, "SalesTax")) / Ord)
                            End If
                        Else
                            StkOrderSet.Fields("TaxPrice").Value = curPrice
                        End If

                        ' TaxPerc is found by looking up the line's tax code through TaxpcDAO.
                        StkOrderSet.Fields("TaxPerc").Value = Left(TaxpcDAO(Trim(PBS.getO(stkO, x, "TaxCode"))), StkOrderSet.Fields("TaxPerc").Size)
                        ' The Status value packs three parts. Characters 1-2 override the default
                        ' status O, characters 3-12 give LaybyRef and characters 13-22 give
                        ' LaybyOrd. Each part is written only when it sorts above a single space,
                        ' so empty parts are skipped.
                        If Mid(Trim(PBS.getO(stkO, x, "Status")), 1, 2) > " " Then StkOrderSet.Fields("Status").Value = Mid(Trim(PBS.getO(stkO, x, "Status")), 1, 2)
                        If Mid(Trim(PBS.getO(stkO, x, "Status")), 3, 10) > " " Then StkOrderSet.Fields("LaybyRef").Value = Mid(Trim(PBS.getO(stkO, x, "Status")), 3, 10)
                        If Mid(Trim(PBS.getO(stkO, x, "Status")), 13, 10) > " " Then StkOrderSet.Fields("LaybyOrd").Value = Mid(Trim(PBS.getO(stkO, x, "Status")), 13, 10)

                        ' Location, group and subgroup are copied from the product record, and the
                        ' product's PackSize goes to AltPart. PackSize is rebuilt from up to 6
                        ' characters of UnitSale, a space, and up to 3 characters of UnitQty.
                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left((Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                        If Trim(Prodset.Fields("PackSize").Value & "") > "" Then StkOrderSet.Fields("AltPart").Value = Left((Prodset.Fields("PackSize").Value & ""), StkOrderSet.Fields("AltPart").Size)
                        If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then StkOrderSet.Fields("GrpCode").Value = Left((Prodset.Fields("GrpCode").Value & ""), StkOrderSet.Fields("GrpCode").Size)
                        If Trim(Prodset.Fields("SubGroup").Value & "") > "" Then StkOrderSet.Fields("SubGroup").Value = Left((Prodset.Fields("SubGroup").Value & ""), StkOrderSet.Fields("SubGroup").Size)
                        If Trim(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3)) > "" Then StkOrderSet.Fields("PackSize").Value = Left(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3), StkOrderSet.Fields("PackSize").Size)

                        ' The product location is written again in trimmed form, replacing the
                        ' untrimmed copy above.
                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)

                        If CsgnYN Then
                            ' With consignment on, the area record's location takes priority. In
                            ' the warehouse area CsgnWH, a blank or TBA location falls back to the
                            ' product location.
                            CsgnSet.Seek("=", Part, SOrdArea)
                            If Not CsgnSet.NoMatch Then
                                If Trim(CsgnSet.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(CsgnSet.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                If SOrdArea = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                                    If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                End If
                            End If
                        End If

                        ' Stock figures come from getInStkQtyDAO: InStkQty covers all areas and
                        ' WHQty covers this order's area.
                        StkOrderSet.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                        StkOrderSet.Fields("WHQty").Value = getInStkQtyDAO(Part, SOrdArea, CsgnYN)

                        If PBS.UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                    End If  'Not PartSet.no match do not add
                End If
            Next
            myOrderProfiler.Stop()

            Return True
        Catch ex As Exception
            ' The first failure's message is kept in PBS.errorMessage. For a failed record call,
            ' it already carries the Error StkUpdate prefix.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
