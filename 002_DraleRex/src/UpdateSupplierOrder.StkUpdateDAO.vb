' Posts the rows of a supplier order held in the stkO grid to the stock tables through DAO
' recordsets. It returns True when every row is written, and False with errorMessage set
' otherwise. For each row with a part code it adjusts the on-order quantity and value: always on
' the product, and also on the consignment area record when CsgnYN is on. It then writes the
' order-line record in SOInvSet, the stock order record in StkOrderSet and the alternate supplier
' record in Altset, and links open CO, JC or BO stock transactions to this order. Rows with only a
' description become misc lines in StkOrderSet and leave stock totals alone. The shared recordsets
' are positioned by Seek and reused from step to step, so the order of the seeks decides which
' record each later field read refers to.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Data.Odbc

Partial Public Class UpdateSupplierOrder

    ''' <summary>
    ''' Processes rows 1 to stkO.Length - 1, so row 0 of stkO is never read. The first exception
    ''' ends the loop at that row, copies its message into errorMessage and makes the function
    ''' return False. Rows already processed are not revisited.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean

        Dim i As Integer 'Counters
        Dim Part, MPart, OrigPart, pSuppart As String
        Dim sqlStr As String
        Dim f1 As String

        ' Price and Nett are Double, while Qty and OrderUnit are Single, so the Val results stored
        ' in Qty are narrowed to Single precision.
        Dim Price, Nett As Double
        Dim Qty, OrderUnit As Single
        Dim xFromArea As String

        Try

            ' xFromArea starts as the current consignment area list. The recall branch may switch
            ' it to the original line's area while backing out the old quantity, and it resets it
            ' to CsgnList afterwards.
            xFromArea = CsgnList

            Dim FndStr As String
            Dim packstring As String

            ' THIS CAN BE A STOCK ITEM , MISC OR PO 

            Prodset.Index = "Part"
            ' Prodset.Index is set to "Part" just before this loop, so every Prodset.Seek below
            ' looks products up by part code.
            For i = 1 To stkO.Length - 1

                ' Part and the description are trimmed, but the supplier part is kept as entered.
                ' The later "> """ tests on pSuppart therefore treat a value made only of spaces
                ' as present.
                Part = Trim(getO(stkO, i, "Part"))
                MPart = Trim(getO(stkO, i, "Desc"))
                pSuppart = getO(stkO, i, "SuppPart")

                ' Val returns 0 for blank or non-numeric text, so a row with no quantity or price
                ' carries 0 through every update below.
                Qty = Val(getO(stkO, i, "Ord"))
                Price = Val(getO(stkO, i, "Price"))
                Nett = Val(getO(stkO, i, "Nett"))
                ' Trim turns a blank part into "", and "" never compares above twenty spaces.
                ' Blank part codes therefore fall through to the misc-line branch, while any part
                ' text starting with a character above a space is handled here.
                If Part > Space(20) Then

                    'Found part 

                    If Recall > "" And Val(getO(stkO, i, "UID")) > 0 Then

                        'find order if exists 
                        StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))
                        ' A recalled row must still have its stock order record. A missing UID
                        ' aborts the whole update rather than silently adding a new line.
                        If StkOrderSet.NoMatch = True Then Throw New Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))


                        ' The old quantity is only backed out when the part, quantity, price or
                        ' from area differ from the stored record. A recalled line that is
                        ' unchanged leaves SuppOrdQty, SuppOrdVal and the transaction counters as
                        ' they are. Appending "" turns a Null field into an empty string before
                        ' Trim or Val reads it.
                        If Part <> Trim(StkOrderSet.Fields("Part").Value & "") Or Qty <> Val(StkOrderSet.Fields("Ord").Value & "") Or Price <> Val(StkOrderSet.Fields("Price").Value & "") Or xFromArea <> Trim(StkOrderSet.Fields("FromArea").Value & "") Then

                            'order change part convert to take off original part and add on new part 
                            'take off original FRom Area  The Orifinal qty and the updated price 
                            'add on the New part original from area and new qty and updated price 


                            OrigPart = Trim(StkOrderSet.Fields("Part").Value & "")

                            ' The old quantity is removed from the area the line was originally
                            ' ordered from. CsgnList is used only when the stored FromArea is
                            ' blank.
                            xFromArea = CsgnList
                            If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then xFromArea = Trim(StkOrderSet.Fields("FromArea").Value & "")


                            ' take off Orig Suppord for stockmovement for stkorder

                            Prodset.Seek("=", OrigPart)

                            ' Example: SuppOrdQty 50, stored Ord 10 and LastCost 2.5 give
                            ' SuppOrdQty 40 and SuppOrdVal 40 * 2.5 = 100. The value is always
                            ' recomputed from the new quantity times LastCost, never adjusted by
                            ' the line's price.
                            If Prodset.NoMatch = False Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")

                                ' The month and year order counters drop by one here and rise by
                                ' one when the new part is added below. A changed line therefore
                                ' still counts once, or moves its count from the old part to the
                                ' new one.
                                Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") - 1
                                Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") - 1
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                            'take off from area original part / qty and prices 

                            If CsgnYN = True Then
                                ' The consignment record is keyed on part and area. If none exists
                                ' for the original part and area, there is nothing to back out and
                                ' this step is skipped.
                                ProdCsgnSet.Seek("=", OrigPart, xFromArea)
                                If ProdCsgnSet.NoMatch = False Then
                                    If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    ProdCsgnSet.Fields("SuppOrdQty").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                    ' LastCost is read from Prodset, which at this point is still
                                    ' positioned by the seek on the original part.
                                    ProdCsgnSet.Fields("SuppOrdVal").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                    If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                            End If

                            ' Resetting to CsgnList makes the new quantity land in the current
                            ' consignment area, whatever area the original line came from.
                            xFromArea = CsgnList


                            'now do new part 
                            '  add on stockmovement for stkorder

                            Prodset.Seek("=", Part)

                            If Prodset.NoMatch = False Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                ' Continuing the example for an unchanged part with the quantity
                                ' raised to 12, SuppOrdQty goes 50 to 40 to 52, and SuppOrdVal
                                ' becomes 52 * 2.5 = 130.
                                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") + Qty
                                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")

                                'add on new from area New Part and New qty and price 

                                If CsgnYN = True Then

                                    ProdCsgnSet.Seek("=", Part, xFromArea)

                                    If ProdCsgnSet.NoMatch = False Then
                                        If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        ' A new consignment record gets only its key fields here.
                                        ' Its blank SuppOrdQty reads as 0 through Val, so it
                                        ' starts at Qty.
                                        AddNewRec(ProdCsgnSet)
                                        ProdCsgnSet.Fields("Part").Value = Part
                                        ProdCsgnSet.Fields("Area").Value = xFromArea
                                    End If
                                    ProdCsgnSet.Fields("SuppOrdQty").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") + Qty
                                    ProdCsgnSet.Fields("SuppOrdVal").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                    If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If

                                Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") + 1
                                Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") + 1

                                ' With the CodefieldasPart setting on, the product's Codefield
                                ' takes the supplier part, cut to the field's size, and CurrCost
                                ' takes the order price, whoever the preferred supplier is.
                                If Pbsinfoset.Fields("CodefieldasPart").Value = True Then

                                    If pSuppart > "" Then Prodset.Fields("Codefield").Value = Left(pSuppart, Prodset.Fields("Codefield").Size)
                                    Prodset.Fields("CurrCost").Value = Price

                                End If

                                ' In this recall branch the preferred supplier is compared with
                                ' SupplierCode. CurrCost is also overwritten only when basecost is
                                ' off and UpdateCurrentCost on pbsO row 1 is 1.
                                If Trim(Prodset.Fields("PrefSupp").Value & "") = SupplierCode Then
                                    If Infoset.Fields("basecost").Value = False Then
                                        If Val(GetO(pbsO, 1, "UpdateCurrentCost")) = 1 Then Prodset.Fields("CurrCost").Value = Price
                                    End If
                                End If

                                ' One UpdateRec saves the quantity, value, counters, code field
                                ' and cost together. If it fails, none of those product changes
                                ' are written for this row.
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                        End If

                    Else

                        'find stock and update stock order 

                        xFromArea = CsgnList

                        ' A new row, or a row without a recall UID, always adds its full quantity.
                        ' There is nothing to back out because no earlier stock order record is
                        ' consulted.
                        Prodset.Seek("=", Part)

                        If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)


                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") + Qty
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")

                            'csgn
                            If CsgnYN = True Then
                                ProdCsgnSet.Seek("=", Part, xFromArea)
                                If ProdCsgnSet.NoMatch = False Then
                                    If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    AddNewRec(ProdCsgnSet)
                                    ProdCsgnSet.Fields("Part").Value = Part
                                    ProdCsgnSet.Fields("Area").Value = xFromArea
                                End If
                                ProdCsgnSet.Fields("SuppOrdQty").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") + Qty
                                ProdCsgnSet.Fields("SuppOrdVal").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                            Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") + 1
                            Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") + 1


                            ' if codefield as part code field 

                            If Pbsinfoset.Fields("CodefieldasPart").Value = True Then
                                If pSuppart > "" Then Prodset.Fields("Codefield").Value = Left(pSuppart, Prodset.Fields("Codefield").Size)
                                Prodset.Fields("CurrCost").Value = Price

                            End If


                            ' Here the preferred supplier is compared with the trimmed SuppCode
                            ' from pbsO row 1, while the recall branch compares it with
                            ' SupplierCode.
                            If Trim(Prodset.Fields("PrefSupp").Value & "") = Trim(GetO(pbsO, 1, "SuppCode")) Then
                                If Infoset.Fields("basecost").Value = False Then
                                    If Val(GetO(pbsO, 1, "UpdateCurrentCost")) = 1 Then Prodset.Fields("CurrCost").Value = Price
                                End If
                            End If

                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If


                    End If

                    'UpDate Orderlines
                    Prodset.Seek("=", Part)

                    ' The order-line record is keyed on supplier, order number and part. Two rows
                    ' with the same part on one order share one record, and the later row's
                    ' quantity, price and Lne are what remain.
                    SOInvSet.Seek("=", Trim(GetO(pbsO, 1, "SuppCode")), Trim(SupplierOrdNo), Part)

                    If SOInvSet.NoMatch = False Then
                        If EditRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    Else
                        If AddNewRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If

                    SOInvSet.Fields("SuppCode").Value = Trim(GetO(pbsO, 1, "SuppCode"))
                    SOInvSet.Fields("OrderNumber").Value = Trim(SupplierOrdNo)
                    SOInvSet.Fields("Part").Value = Part

                    If Trim(getO(stkO, i, "Desc")) > "" Then SOInvSet.Fields("Description").Value = Left(getO(stkO, i, "Desc"), SOInvSet.Fields("Description").Size)
                    If pSuppart > "" Then SOInvSet.Fields("SupplierPart").Value = pSuppart


                    ' DateOrdered is filled from the due date, formatted as day, abbreviated month
                    ' and four-digit year text.
                    SOInvSet.Fields("DateOrdered").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    SOInvSet.Fields("QtyOrdered").Value = Qty
                    SOInvSet.Fields("PriceOrdered").Value = Price
                    SOInvSet.Fields("Status").Value = "SO"
                    ' Lne records the stkO row index, so line order follows the grid rows.
                    SOInvSet.Fields("Lne").Value = i

                    If UpdateRec(SOInvSet) = False Then Throw New Exception("Error UpdateRec(SOInvSet) " & errorMessage)


                    ' A recalled line whose description is exactly "Deleted" has its stock order
                    ' record removed instead of rewritten. The stock totals and order line above
                    ' have already been processed for this row.
                    If getO(stkO, i, "Desc") = "Deleted" And Recall > "" And Val(getO(stkO, i, "UID")) > 0 Then
                        'find order if exists 

                        StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))
                        If StkOrderSet.NoMatch = True Then Throw New Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))

                        If DeleteRec(StkOrderSet) = False Then Throw New Exception("Error DeleteRec(StkOrderSet) " & errorMessage)

                    Else

                        If Recall > "" And Val(getO(stkO, i, "UID")) > 0 Then
                            'find order if exists 

                            StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))
                            If StkOrderSet.NoMatch = True Then Throw New Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))


                            If EditRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: EditRec(StkOrderSet) " & errorMessage)

                            ' FndStr keeps the stored ship date. A recalled line that already has
                            ' one skips the ship date and SuppordDate updates below.
                            FndStr = Trim(StkOrderSet.Fields("ShipDate").Value & "")

                        Else


                            If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: AddNewRec(StkOrderSet) " & errorMessage)
                            FndStr = ""

                        End If

                        ' The stock order ID is "SO" followed by the trimmed order number. For
                        ' example, order 1234 gives "SO1234".
                        StkOrderSet.Fields("ID").Value = "SO" & Trim(SupplierOrdNo)
                        StkOrderSet.Fields("Part").Value = Part
                        StkOrderSet.Fields("Reference").Value = Trim(GetO(pbsO, 1, "SuppCode"))



                        If Trim(GetO(pbsO, 1, "Reference")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(GetO(pbsO, 1, "Reference")), StkOrderSet.Fields("RefNote").Size)

                        StkOrderSet.Fields("OrderNo").Value = Trim(SupplierOrdNo)

                        ' DueDate is only filled when it is Null, so a due date already on a
                        ' recalled line is kept.
                        If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then
                            StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                        End If

                        ' New lines, and recalled lines with a blank ship date, get the due date
                        ' as ship date and may move the product's SuppordDate.
                        If FndStr = "" Then

                            StkOrderSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            If IsDate(Prodset.Fields("SuppordDate").Value) = False Then
                                Prodset.Fields("SuppordDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            Else

                                ' SuppordDate keeps the earliest due date across orders. For
                                ' example, a stored 20 Mar and a DueDate of 10 Mar give a DateDiff
                                ' of -10, so 10 Mar is written. A DueDate of 25 Mar gives +5 and
                                ' leaves 20 Mar.
                                If DateDiff("d", Prodset.Fields("SuppordDate").Value, DueDate) < 0 Then
                                    Prodset.Fields("SuppordDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                                End If
                            End If

                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                            If CsgnYN = True Then

                                ' Every path reaching here leaves xFromArea equal to CsgnList. The
                                ' consignment SuppordDate follows the same earliest-date rule in
                                ' the current area, but only if that area record already exists.
                                ProdCsgnSet.Seek("=", Part, xFromArea)

                                If ProdCsgnSet.NoMatch = False Then

                                    If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    If IsDate(ProdCsgnSet.Fields("SuppordDate").Value) = False Then
                                        ProdCsgnSet.Fields("SuppordDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    Else

                                        If DateDiff("d", ProdCsgnSet.Fields("SuppordDate").Value, DueDate) < 0 Then
                                            ProdCsgnSet.Fields("SuppordDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                                        End If
                                    End If


                                    If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error ProdCsgn StkUpdate " & errorMessage)
                                End If

                            End If

                        End If

                        ' LastModified and UserID are stamped on every write of the line,
                        ' including edits of recalled lines.
                        StkOrderSet.Fields("LastModified").Value = PbsDate

                        If PBSUser > "" Then StkOrderSet.Fields("UserID").Value = Left(PBSUser, StkOrderSet.Fields("Userid").Size)

                        StkOrderSet.Fields("TrnType").Value = "SO"
                        If pSuppart > "" Then StkOrderSet.Fields("SuppPart").Value = Left(pSuppart, StkOrderSet.Fields("SuppPart").Size)

                        If Trim(getO(stkO, i, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(getO(stkO, i, "Desc")), StkOrderSet.Fields("Desc").Size)


                        ' The single order price is stored as PreTaxPrice, Price and FOB alike.
                        ' Supp, SalesTax and Nett come straight from the row.
                        StkOrderSet.Fields("Ord").Value = Qty
                        StkOrderSet.Fields("Supp").Value = Val(getO(stkO, i, "supp"))
                        StkOrderSet.Fields("PreTaxPrice").Value = Price
                        StkOrderSet.Fields("SalesTax").Value = Val(getO(stkO, i, "SalesTax"))
                        StkOrderSet.Fields("Price").Value = Price
                        StkOrderSet.Fields("FOB").Value = Price
                        StkOrderSet.Fields("Nett").Value = Val(getO(stkO, i, "Nett"))

                        If Prodset.NoMatch = False Then
                        If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then StkOrderSet.Fields("GrpCode").Value = Left(Prodset.Fields("GrpCode").Value & "", StkOrderSet.Fields("GrpCode").Size)

                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", StkOrderSet.Fields("Location").Size)
                        End If


                        ' When a consignment area other than CsgnWH is in use, that area's
                        ' location replaces the product location copied just above, but only if
                        ' the area record has one.
                        If CsgnList > "" And CsgnList <> CsgnWH Then
                            ProdCsgnSet.Seek("=", Part, CsgnList)
                            If ProdCsgnSet.NoMatch = False Then
                                If Trim(ProdCsgnSet.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(ProdCsgnSet.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                            End If

                        End If

                        If Trim(getO(stkO, i, "PackSlip")) > "" Then StkOrderSet.Fields("PackSlip").Value = Left(Trim(getO(stkO, i, "PackSlip")), StkOrderSet.Fields("PackSlip").Size)

                        StkOrderSet.Fields("cutqty").Value = Qty
                        StkOrderSet.Fields("RefPrice").Value = Price


                        ' cutqty and RefPrice start as Qty and Price, and they change only when
                        ' the order unit exceeds 1. For example, Price 1.5, Qty 24 and PackSize 12
                        ' give RefPrice 18, cutqty 2 and packsize "(12)".
                        If Prodset.NoMatch = False Then
                        OrderUnit = Val(Prodset.Fields("PackSize").Value & "")

                        packstring = "(" & OrderUnit & ")"

                        ' With ROUnitQty on, the unit quantity replaces PackSize as the divisor.
                        ' The packsize text becomes the product's packsize value followed by that
                        ' unit quantity in brackets.
                        If Pbsinfoset.Fields("ROUnitQty").Value = True Then
                            OrderUnit = Val(Prodset.Fields("UnitQty").Value & "")
                            packstring = Trim(Prodset.Fields("packsize").Value & "") & " (" & OrderUnit & ")"
                        End If

                        If OrderUnit > 1 Then
                            StkOrderSet.Fields("RefPrice").Value = Price * OrderUnit   'Boxes/drums etc your price is the per Unit Price from the Supplier

                            If packstring > "" Then StkOrderSet.Fields("packsize").Value = Left(packstring, StkOrderSet.Fields("packsize").Size)

                            StkOrderSet.Fields("cutqty").Value = Qty / OrderUnit

                        End If
                        End If

                        ' The supplier's own code from the alternate supplier record for this
                        ' part, if any, is stored as AltPart on the line.
                        Altset.Seek("=", Part, SupplierCode)

                        If Altset.NoMatch = False Then  'Found Alt Code Part /Supplier 
                            If Trim(Altset.Fields("SuppBCode").Value & "") > "" Then StkOrderSet.Fields("AltPart").Value = Left(Altset.Fields("SuppBCode").Value & "", StkOrderSet.Fields("AltPart").Size)

                        End If
                        ' FromArea is only written when CsgnList is set. Otherwise a recalled line
                        ' keeps its stored area.
                        If CsgnList > "" Then
                            StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)
                        End If
                        StkOrderSet.Fields("EnteredFrom").Value = "SO"
                        StkOrderSet.Fields("Lne").Value = i
                        StkOrderSet.Fields("PartsLabour").Value = "P"
                        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: UpdateRec(StkOrderSet)" & errorMessage)
                    End If

                    ' The alternate supplier record is maintained for every found product whose
                    ' trimmed SubGroup, in any letter case, is not "XX".
                    If Prodset.NoMatch = False AndAlso UCase(Trim(Prodset.Fields("SubGroup").Value & "")) <> "XX" Then
                        'dont Change the alternate supplier cost and code if this is product that has its own subgroup 
                        Altset.Seek("=", Part, SupplierCode)
                        If Altset.NoMatch = False Then
                            If EditRec(Altset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            ' An existing alternate record takes the new price only when
                            ' UpdateCurrentCost is 1. A record created below always takes the
                            ' order price.
                            If Val(GetO(pbsO, 1, "UpdateCurrentCost")) = 1 Then Altset.Fields("SuppFob").Value = Price
                            If pSuppart > "" Then Altset.Fields("SuppPart").Value = Left(pSuppart, Altset.Fields("SuppPart").Size)
                            If UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        Else
                            If AddNewRec(Altset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Altset.Fields("SuppCode").Value = Left(SupplierCode, Altset.Fields("SuppCode").Size)
                            Altset.Fields("SuppProd").Value = Part
                            Altset.Fields("SuppFob").Value = Price
                            If pSuppart > "" Then Altset.Fields("SuppPart").Value = Left(pSuppart, Altset.Fields("SuppPart").Size)
                            If UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                    End If

                    ' Only rows with a positive quantity and a reference starting "CO" link stock
                    ' transactions to this supplier order.
                    If Qty > 0 And Left(Trim(getO(stkO, i, "Reference")), 2) = "CO" Then

                        ' With ConsolidateOrders at 0, only the transaction whose ID equals this
                        ' row's reference is linked. Otherwise every open CO transaction for the
                        ' part is linked at once.
                        If Val(GetO(pbsO, 1, "ConsolidateOrders")) = 0 Then
                            f1 = "Select * from Stktrans where Part = '" & Replace(Part, "'", "''") & "'"
                            ' Status is compared as text. "O*" sorts after "O", so transactions
                            ' already linked by an earlier order are not matched again.
                            f1 = f1 & " and (isnull(StkTrans.Status) or StkTrans.Status<='O') "
                            f1 = f1 & " and ID ='" & Replace(Trim(getO(stkO, i, "Reference")), "'", "''") & "'"

                            Dim Rs As DAO.Recordset

                            Rs = Pbodb.OpenRecordset(f1)
                            ' Only the first matching record is marked. An empty result leaves
                            ' nothing changed, and the recordset is closed either way.
                            If Rs.RecordCount > 0 Then
                                Rs.MoveFirst()

                                If EditRec(Rs) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Rs.Fields("Status").Value = "O*"
                                Rs.Fields("LaybyOrd").Value = SupplierOrdNo
                                Rs.Fields("LaybyRef").Value = SupplierCode
                                If UpdateRec(Rs) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            End If
                            Rs.Close()
                        Else
                            ' The bulk update uses the Jet "*" wildcard, so every ID starting "CO"
                            ' for this part with a null or open status is marked in one statement.
                            sqlStr = ""
                            sqlStr = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                            sqlStr = sqlStr & " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                            sqlStr = sqlStr & " and (isnull(status) or status <= 'O') and id like 'CO*'"
                            Pbodb.Execute(sqlStr)


                        End If
                    End If


                    ' JC references follow the same rules as CO, but query and update through
                    ' Pbsdb instead of Pbodb.
                    If Qty > 0 And Left(Trim(getO(stkO, i, "Reference")), 2) = "JC" Then
                        If Val(GetO(pbsO, 1, "ConsolidateOrders")) = 0 Then
                            f1 = "Select * from Stktrans where Part = '" & Replace(Part, "'", "''") & "'"
                            f1 = f1 & " and (isnull(StkTrans.Status) or StkTrans.Status <='O') "
                            f1 = f1 & " and ID ='" & Replace(Trim(getO(stkO, i, "Reference")), "'", "''") & "'"

                            Dim Rs As DAO.Recordset

                            Rs = Pbsdb.OpenRecordset(f1)
                            If Rs.RecordCount > 0 Then
                                Rs.MoveFirst()

                                If EditRec(Rs) = False Then Throw New Exception("Error StkUpdate: EditRec(SOJCSrch) " & errorMessage)
                                Rs.Fields("Status").Value = "O*"
                                Rs.Fields("LaybyOrd").Value = SupplierOrdNo
                                Rs.Fields("LaybyRef").Value = SupplierCode
                                If UpdateRec(Rs) = False Then Throw New Exception("Error StkUpdate: UpdateRec(SOJCSrch) " & errorMessage)
                            End If
                            Rs.Close()
                        Else
                            sqlStr = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                            sqlStr = sqlStr & " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                            sqlStr = sqlStr & " and (isnull(status) or status <= 'O') and id like 'JC*'"
                            Pbsdb.Execute(sqlStr)


                        End If
                    End If

                    ' BO references follow the same rules as CO, through Pbodb.
                    If Qty > 0 And Left(Trim(getO(stkO, i, "Reference")), 2) = "BO" Then
                        If Val(GetO(pbsO, 1, "ConsolidateOrders")) = 0 Then
                            f1 = "Select * from Stktrans where Part = '" & Replace(Part, "'", "''") & "'"
                            f1 = f1 & " and (isnull(StkTrans.Status) or StkTrans.Status <='O') "
                            f1 = f1 & " and ID ='" & Replace(Trim(getO(stkO, i, "Reference")), "'", "''") & "'"
                            Dim Rs As DAO.Recordset
                            Rs = Pbodb.OpenRecordset(f1)
                            If Rs.RecordCount > 0 Then
                                Rs.MoveFirst()

                                If EditRec(Rs) = False Then Throw New Exception("Error StkUpdate: EditRec(SOBOSrch) " & errorMessage)
                                Rs.Fields("Status").Value = "O*"
                                Rs.Fields("LaybyOrd").Value = SupplierOrdNo
                                Rs.Fields("LaybyRef").Value = SupplierCode
                                If UpdateRec(Rs) = False Then Throw New Exception("Error StkUpdate:UpdateRec(SOBOSrch) " & errorMessage)
                            End If
                            Rs.Close()
                        Else
                            sqlStr = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                            sqlStr = sqlStr & " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                            sqlStr = sqlStr & " and (isnull(status) or status <= 'O') and id like 'BO*'"
                            Pbodb.Execute(sqlStr)


                        End If
                    End If


                Else
                    'PART EMPTY

                    If MPart > Space(40) Then
                        ' Reached only when the part is blank and the trimmed description compares
                        ' above forty spaces. A row with neither a part nor a description is
                        ' skipped entirely.
                        If Val(getO(stkO, i, "UID")) > 0 Then
                            StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))

                            If StkOrderSet.NoMatch = False Then
                                If EditRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Else
                                ' Unlike part lines, a misc line whose UID is not found is added
                                ' as a new record instead of raising an error.
                                If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            End If

                        Else

                            If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        End If

                            ' A misc line gets the order header fields and prices, with Lne
                            ' set to its row number.
                            StkOrderSet.Fields("ID").Value = "SO" & Trim(SupplierOrdNo)
                            ' Part is the empty trimmed value here, so misc lines are stored with
                            ' a blank part.
                            StkOrderSet.Fields("Part").Value = Part
                            StkOrderSet.Fields("Reference").Value = Trim(GetO(pbsO, 1, "SuppCode"))

                            If Trim(GetO(pbsO, 1, "Reference")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(GetO(pbsO, 1, "Reference")), StkOrderSet.Fields("RefNote").Size)

                            StkOrderSet.Fields("OrderNo").Value = Trim(SupplierOrdNo)
                            If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then
                                StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            End If

                            StkOrderSet.Fields("TrnType").Value = "SO"
                            If Trim(getO(stkO, i, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(getO(stkO, i, "Desc")), StkOrderSet.Fields("Desc").Size)
                            StkOrderSet.Fields("Ord").Value = Qty
                            StkOrderSet.Fields("PreTaxPrice").Value = Price
                            StkOrderSet.Fields("SalesTax").Value = Val(getO(stkO, i, "SalesTax"))
                            StkOrderSet.Fields("Price").Value = Price
                            StkOrderSet.Fields("FOB").Value = Price

                            StkOrderSet.Fields("Nett").Value = Val(getO(stkO, i, "Nett"))

                            If CsgnList > "" Then
                                StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)

                            End If
                            StkOrderSet.Fields("EnteredFrom").Value = "SO"

                            StkOrderSet.Fields("Lne").Value = i
                            StkOrderSet.Fields("PartsLabour").Value = "P"

                        ' Misc lines touch only StkOrderSet. No product totals, order-line,
                        ' alternate supplier or stock transaction records change for them.
                        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                    End If
                End If


            Next i
            ' Reached only after every row has been processed without an exception.
            StkUpdateDAO = True

        Catch ex As Exception
            ' The exception text becomes errorMessage for the caller, which is how EditRec and
            ' UpdateRec failures raised above are reported.
            errorMessage = ex.Message
            StkUpdateDAO = False

        End Try

    End Function

End Class
