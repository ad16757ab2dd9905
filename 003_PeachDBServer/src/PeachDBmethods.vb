' Posts the build of a kit to stock. For the part in the current row of ps, each component listed
' under it in the Kit table is drawn down, and the kit itself is built up by the row's Supp
' quantity. Product holds the overall figures and ProdCsgn holds per-area rows when Info enables
' consignment. ProdGrph and CsgnGrph hold monthly usage, and Stktrans gets a KM movement per line
' unless PBSInfo suppresses it. Component costs are summed first because the kit's cost and
' average depend on that total, so the component loop must finish before the kit row is posted.
' Failures from the record helpers become exceptions that end in a result string starting with
' "!".
Imports System.Security.Cryptography
Partial Public Class PeachDB

    ''' <summary>
    ''' Returns "Success" when every step posts, or "!" followed by the message of the first
    ''' failure. ps must be positioned on the source row: its Part is the kit code and its Supp is
    ''' the number of kits built. StoreCode is the area whose store rows and monthly area rows are
    ''' changed. Nothing here rolls back rows already saved before a failure.
    ''' </summary>
    Private Function UpdateProductKits(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim CsgnWH As String
        Dim CsgnYN As Boolean
        Dim Info As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim PBSInfo As DAO.Recordset = pbsdb.OpenRecordset("PBSInfo")
        Dim Product As DAO.Recordset = pbsdb.OpenRecordset("Product")
        Dim Csgn As DAO.Recordset = pbsdb.OpenRecordset("ProdCsgn")
        Dim Stktrans As DAO.Recordset = pbsdb.OpenRecordset("Stktrans")
        ' Product, ProdGrph, CsgnGrph and ProdCsgn are given the Part index so that Seek can find
        ' rows by their part-based keys. The index must be set before any Seek on that recordset.
        Product.Index = "Part"
        Dim ProdGrph As DAO.Recordset = pbsdb.OpenRecordset("ProdGrph")
        ProdGrph.Index = "Part"
        Dim CsgnGrph As DAO.Recordset = pbsdb.OpenRecordset("CsgnGrph")
        CsgnGrph.Index = "Part"
        Dim KitQuery As DAO.QueryDef = Nothing
        Dim Kit As DAO.Recordset = Nothing
        Try
            Csgn.Index = "Part"
            ' Consignment mode decides where stock is held. When CsgnYN is set, quantities go to
            ' ProdCsgn rows per area, and CsgnWH names the area whose row supplies WHQty.
            ' Otherwise only the Product row is changed.
            If Info.Fields("CsgnYN").Value = True Then
                CsgnYN = True
                CsgnWH = Trim(Info.Fields("CsgnWH").Value & "")
            Else
                CsgnYN = False
                CsgnWH = ""
            End If
            ' pbsdate is fixed to dd/MM/yyyy so the later Mid calls can read the month from
            ' characters 4–5 and the year from characters 7–10.
            Dim pbsdate As String = Format(Info.Fields("Pbsdate").Value, "dd/MM/yyyy")
            Dim KitPart As String
            Dim KitQty As Single
            Dim Part As String = Trim(ps.Fields("Part").Value & "")
            Dim Supp As Single = Val(ps.Fields("Supp").Value & "")
            ' KitMult stays 1 here, so each component quantity below is KitQty × Supp and the kit
            ' quantity is Supp.
            Dim KitMult As Single = 1
            Dim WkQty2 As Single
            Dim KitCost As Single
            Dim Cost As Single
            Dim InStkQty As Single
            Dim WHQty As Double
            Dim WkCost1, WkVal2 As Double
            Dim WkQty1 As Single
            Dim Cost1 As Double
            ' A parameterised query selects the kit's component rows, passing Part as a value
            ' rather than splicing it into the SQL text.
            Dim sql As String = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = [pKitCode]"
            KitQuery = pbsdb.CreateQueryDef("", sql)
            KitQuery.Parameters("pKitCode").Value = Part
            Kit = KitQuery.OpenRecordset()
            KitCost = 0
            Cost = 0
            ' With no component rows nothing is posted, not even the kit row, and the method still
            ' returns Success.
            If Kit.RecordCount > 0 Then
                Kit.MoveFirst()
                Do Until Kit.EOF
                    KitPart = Trim(Kit.Fields("KitPart").Value & "")
                    KitQty = Val(Kit.Fields("KitQty").Value & "")
                    ' Each component uses KitQty × Supp × KitMult units; with KitQty 2 and Supp 3,
                    ' six units leave stock and six are added to usage. A component missing from
                    ' Product, or whose code does not compare above twenty spaces (such as an
                    ' empty code), is skipped entirely, including its usage and transaction rows.
                    Product.Seek("=", KitPart)
                    If Not Product.NoMatch And KitPart > Space(20) Then
                        ' EditRec, AddNewRec and UpdateRec report failure by returning False and
                        ' leave the detail in errorMessage, which is folded into the thrown
                        ' message.
                        If EditRec(Product) = False Then Throw New Exception("Error-Edit Kit " & Product.Name & "-" & errorMessage)
                        InStkQty = Val(Product.Fields("InStkQty").Value & "")
                        WHQty = 0
                        ' ZeroStock parts skip every stock, usage and cost change, so they add
                        ' nothing to KitCost. Their monthly usage and KM transaction below are
                        ' still written.
                        If Product.Fields("ZeroStock").Value = False Then
                            Product.Fields("InstkVal").Value = Val(Product.Fields("InStkqty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                            Product.Fields("UseQtyMtd").Value = Val(Product.Fields("UseQtyMtd").Value & "") + (KitQty * Supp * KitMult)
                            Product.Fields("UseQtyYtd").Value = Val(Product.Fields("UseQtyYtd").Value & "") + (KitQty * Supp * KitMult)
                            If CsgnYN Then
                                ' The store row for this component and area is created if absent.
                                ' Its usage then rises and its stock falls by the same quantity.
                                Csgn.Seek("=", KitPart, StoreCode)
                                If Not Csgn.NoMatch Then
                                    If EditRec(Csgn) = False Then Throw New Exception("Error-Edit Kit " & Csgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(Csgn) = False Then Throw New Exception("Error-AddNew Kit " & Csgn.Name & "-" & errorMessage)
                                    Csgn.Fields("Part").Value = KitPart
                                    Csgn.Fields("Area").Value = StoreCode
                                End If
                                Csgn.Fields("UseQtyMtd").Value = Val(Csgn.Fields("UseQtyMtd").Value & "") + (KitQty * Supp * KitMult)
                                Csgn.Fields("UseQtyYtd").Value = Val(Csgn.Fields("UseQtyYtd").Value & "") + (KitQty * Supp * KitMult)
                                Csgn.Fields("InStkQty").Value = Val(Csgn.Fields("InStkQty").Value & "") - (KitQty * Supp * KitMult)
                                ' A new or uncosted store row takes AveCost and LastCost from the
                                ' Product row, so its stock is not valued at zero.
                                If Val(Csgn.Fields("AveCost").Value & "") = 0 And Val(Product.Fields("AveCost").Value & "") > 0 Then
                                    Csgn.Fields("AveCost").Value = Val(Product.Fields("AveCost").Value & "")
                                End If
                                If Val(Csgn.Fields("LastCost").Value & "") = 0 And Val(Product.Fields("LastCost").Value & "") > 0 Then
                                    Csgn.Fields("LastCost").Value = Val(Product.Fields("LastCost").Value & "")
                                End If
                                Csgn.Fields("InStkVal").Value = Val(Csgn.Fields("InStkQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")
                                ' LocalQty is stock less the customer-ordered quantity, and
                                ' LocalVal prices it at AveCost.
                                Csgn.Fields("LocalQty").Value = Val(Csgn.Fields("InStkQty").Value & "") - Val(Csgn.Fields("CustOrdQty").Value & "")
                                Csgn.Fields("LocalVal").Value = Val(Csgn.Fields("LocalQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")
                                If UpdateRec(Csgn) = False Then Throw New Exception("Error-UpdateRec " & Csgn.Name & "-" & errorMessage)
                                ' The CsgnWH row supplies WHQty, which drives the Product's
                                ' LocalQty; a missing warehouse row counts as zero.
                                Csgn.Seek("=", KitPart, CsgnWH)
                                If Not Csgn.NoMatch Then
                                    WHQty = Val(Csgn.Fields("InStkqty").Value & "")
                                Else : WHQty = 0
                                End If
                                ' In consignment mode the Product total is replaced by the value
                                ' addCsgn returns for the part, rather than being reduced
                                ' directly.
                                Product.Fields("InStkQty").Value = addCsgn(KitPart, pbsdb)
                            Else
                                ' Without consignment the Product row is the only stock record, so
                                ' it is reduced directly, and its new stock also serves as the
                                ' warehouse quantity.
                                Product.Fields("Instkqty").Value = Val(Product.Fields("InStkqty").Value & "") - (KitQty * Supp * KitMult)
                                WHQty = Val(Product.Fields("InstkQty").Value & "")
                            End If
                            ' LocalQty uses WHQty rather than total stock, so in consignment mode
                            ' only the warehouse area's stock counts as locally available.
                            Product.Fields("LocalQty").Value = WHQty - Val(Product.Fields("CustOrdQty").Value & "")
                            Product.Fields("LocalVal").Value = Val(Product.Fields("LocalQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                            Product.Fields("InStkVal").Value = Val(Product.Fields("InStkQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                            ' KitCost accumulates cost: the sum of AveCost × KitQty over
                            ' components not flagged ZeroStock gives the cost of one kit. For
                            ' example, 2 × 3.50 plus 1 × 4.00 gives KitCost = 11.00, which becomes the
                            ' kit's LastCost and feeds its average cost.
                            Cost = Val(Product.Fields("AveCost").Value & "") * KitQty
                            KitCost = KitCost + Cost
                            ' InStkQty is captured after the change so that the KM transaction
                            ' records the resulting stock.
                            InStkQty = Val(Product.Fields("InStkQty").Value & "")
                            Product.Fields("LastModified").Value = Info.Fields("PbsDate").Value
                            If UpdateRec(Product) = False Then Throw New Exception("Error-UpdateRec Kit" & Product.Name & "-" & errorMessage)
                        End If
                        Dim Mm As Integer
                        Dim YY As Integer
                        ' The month and year are parsed from pbsdate for each component; the same
                        ' values feed both graph tables.
                        Mm = Val(Mid(pbsdate, 4, 2))
                        YY = Val(Mid(pbsdate, 7, 4))
                        ' ProdGrph holds one row per part, year and month. The first use in a
                        ' month creates the row and later uses add to its UsageQty.
                        ProdGrph.Seek("=", KitPart, YY, Mm)
                        If Not ProdGrph.NoMatch Then
                            If EditRec(ProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & ProdGrph.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(ProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & ProdGrph.Name & "-" & errorMessage)
                            ProdGrph.Fields("Part").Value = KitPart
                            ProdGrph.Fields("Year").Value = YY
                            ProdGrph.Fields("Month").Value = Mm
                        End If
                        ProdGrph.Fields("UsageQty").Value = Val(ProdGrph.Fields("UsageQty").Value & "") + (KitQty * Supp * KitMult)
                        If UpdateRec(ProdGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & ProdGrph.Name & "-" & errorMessage)
                        Mm = Val(Mid(pbsdate, 4, 2))
                        YY = Val(Mid(pbsdate, 7, 4))
                        ' CsgnGrph holds the same monthly usage split by area, keyed on part,
                        ' StoreCode, year and month.
                        CsgnGrph.Seek("=", KitPart, StoreCode, YY, Mm)
                        If Not CsgnGrph.NoMatch Then
                            If EditRec(CsgnGrph) = False Then Throw New Exception(" Error-UpdateRec Kit " & CsgnGrph.Name & "-" & errorMessage)
                        Else
                            If AddNewRec(CsgnGrph) = False Then Throw New Exception("Error-UpdateRec Kit " & CsgnGrph.Name & "-" & errorMessage)
                            CsgnGrph.Fields("Part").Value = KitPart
                            CsgnGrph.Fields("Area").Value = StoreCode
                            CsgnGrph.Fields("Year").Value = YY
                            CsgnGrph.Fields("Month").Value = Mm
                        End If
                        CsgnGrph.Fields("UsageQty").Value = Val(CsgnGrph.Fields("UsageQty").Value & "") + (KitQty * Supp * KitMult)
                        If UpdateRec(CsgnGrph) = False Then Throw New Exception("Error-UpdateRec " & CsgnGrph.Name & "-" & errorMessage)
                        ' Each component transaction is a KM row with a negative Supp, marking
                        ' stock taken out for the kit. Its ID is KM plus the invoice number, so
                        ' the kit and its components share one ID.
                        If PBSInfo.Fields("SupressKitTrn").Value = False Then
                            If AddNewRec(Stktrans) = False Then Throw New Exception("Error-AddNew Kit " & Stktrans.Name & "-" & errorMessage)
                            Stktrans.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                            Stktrans.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                            Stktrans.Fields("FromArea").Value = StoreCode
                            Stktrans.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                            Stktrans.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                            Stktrans.Fields("TrnType").Value = "KM"
                            Stktrans.Fields("Part").Value = KitPart
                            Stktrans.Fields("Supp").Value = -(KitQty * Supp * KitMult)
                            Stktrans.Fields("Cost").Value = Cost
                            Stktrans.Fields("InStkQty").Value = InStkQty
                            Stktrans.Fields("WHQty").Value = WHQty
                            Stktrans.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                            Stktrans.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                            If UpdateRec(Stktrans) = False Then Throw New Exception("Error-UpdateRec Kit " & Stktrans.Name & "-" & errorMessage)
                        End If
                    End If
                    Kit.MoveNext()
                Loop
                ' After all components are posted, the kit's own Product row is built up; KitCost
                ' now holds the full per-kit cost.
                Product.Seek("=", Part)
                If Not Product.NoMatch Then
                    WHQty = 0
                    InStkQty = Val(Product.Fields("InStkQty").Value & "")
                    If Product.Fields("ZeroStock").Value = False Then
                        If EditRec(Product) = False Then Throw New Exception("Error-EditRec Kit " & Product.Name & "-" & errorMessage)
                        ' WkCost1 keeps the old average cost before LastCost and AveCost are
                        ' overwritten.
                        WkCost1 = Val(Product.Fields("AveCost").Value & "")
                        ' WkQty1 is the kit's stock read before the increment, and WkQty2 adds
                        ' the quantity built.
                        WkQty1 = Val(Product.Fields("InStkQty").Value & "")
                        WkQty2 = WkQty1 + (Supp * KitMult)
                        WkVal2 = KitCost

                        Product.Fields("LastCost").Value = KitCost
                        ' With no prior cost, or with almost no prior stock, the kit takes KitCost
                        ' outright instead of a blend. For example, stock 1 at cost 10 building 2
                        ' at 12 gives AveCost 12.
                        If WkCost1 = 0 Or WkQty1 <= 1 Or WkQty2 < 1 Then
                            Product.Fields("AveCost").Value = KitCost
                        Else
                            ' This is a weighted average of old stock at the old cost and the
                            ' built quantity at KitCost. For example, with AveCost 10, stock 6 and
                            ' Supp 2: WkQty1 = 6, WkQty2 = 8, KitCost 12, so (6×10 + 2×12) / 8 = 10.5.
                            Product.Fields("AveCost").Value = ((WkQty1 * WkCost1) + (Supp * KitMult * KitCost)) / WkQty2
                        End If
                        ' This value uses the stock from before the increment below; InStkVal is
                        ' recalculated once the stock has changed.
                        Product.Fields("InstkVal").Value = Val(Product.Fields("InStkqty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                        If CsgnYN Then
                            Csgn.Seek("=", Part, StoreCode)
                            If Not Csgn.NoMatch Then
                                If EditRec(Csgn) = False Then Throw New Exception("Error-Edit Kit " & Csgn.Name & "-" & errorMessage)
                            Else
                                If AddNewRec(Csgn) = False Then Throw New Exception("Error-AddNew Kit " & Csgn.Name & "-" & errorMessage)
                                Csgn.Fields("Part").Value = Part
                                Csgn.Fields("Area").Value = StoreCode
                            End If
                            ' StoreCost and StoreQty are read before the row's stock and cost
                            ' change, so the average is built from prior values.
                            Dim StoreCost As Double = Val(Csgn.Fields("AveCost").Value & "")
                            Dim StoreQty As Single = Val(Csgn.Fields("InStkQty").Value & "")
                            Dim WkQtySt2 As Single
                            WkQtySt2 = StoreQty + (Supp * KitMult)
                            Csgn.Fields("InStkQty").Value = Val(Csgn.Fields("InStkQty").Value & "") + (Supp * KitMult)
                            Csgn.Fields("LastCost").Value = KitCost
                            ' The store row averages its own prior cost and quantity with the
                            ' built quantity at KitCost. It falls back to KitCost when the store has no
                            ' cost, holds 1 or fewer, or WkQtySt2 is below 1.
                            If StoreCost = 0 Or StoreQty <= 1 Or WkQtySt2 < 1 Then
                                Csgn.Fields("AveCost").Value = KitCost
                            Else
                                ' For example, store stock 4 at 5.00 plus Supp 4 at a KitCost of
                                ' 7.00 gives (20 + 28) / 8 = 6.00.
                                Csgn.Fields("AveCost").Value = ((StoreQty * StoreCost) + ((Supp * KitMult * KitCost))) / WkQtySt2
                            End If
                            Csgn.Fields("InStkVal").Value = Val(Csgn.Fields("InStkQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")

                            Csgn.Fields("LocalQty").Value = Val(Csgn.Fields("InStkQty").Value & "") - Val(Csgn.Fields("CustOrdQty").Value & "")
                            Csgn.Fields("LocalVal").Value = Val(Csgn.Fields("LocalQty").Value & "") * Val(Csgn.Fields("AveCost").Value & "")

                            If UpdateRec(Csgn) = False Then Throw New Exception("Error-UpdateRec Kit " & Csgn.Name & "-" & errorMessage)
                            Csgn.Seek("=", Part, CsgnWH)
                            If Not Csgn.NoMatch Then
                                WHQty = Val(Csgn.Fields("InStkqty").Value & "")
                            Else : WHQty = 0
                            End If
                            ' As with the components, the Product stock is set from addCsgn after
                            ' the store row has been saved.
                            Product.Fields("InStkQty").Value = addCsgn(Part, pbsdb)
                        Else
                            Product.Fields("Instkqty").Value = Val(Product.Fields("Instkqty").Value & "") + (Supp * KitMult)
                            WHQty = Val(Product.Fields("InstkQty").Value & "")
                        End If
                        Product.Fields("LocalQty").Value = WHQty - Val(Product.Fields("CustOrdQty").Value & "")
                        Product.Fields("LocalVal").Value = Val(Product.Fields("LocalQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                        Product.Fields("InStkVal").Value = Val(Product.Fields("InStkQty").Value & "") * Val(Product.Fields("AveCost").Value & "")
                        ' Cost1 and InStkQty capture the kit's new average cost and stock for its
                        ' transaction row.
                        Cost1 = Val(Product.Fields("AveCost").Value & "")
                        InStkQty = Val(Product.Fields("InStkQty").Value & "")
                        Product.Fields("LastModified").Value = Info.Fields("PbsDate").Value
                        If UpdateRec(Product) = False Then Throw New Exception("Error-UpdateRec Kit " & Product.Name & "-" & errorMessage)
                    End If

                    ' The kit's KM row has a positive Supp for the stock built. It is written
                    ' whenever the kit's Product row exists, even for a ZeroStock kit, in which
                    ' case it carries zero cost and WHQty with the unchanged stock.
                    If PBSInfo.Fields("SupressKitTrn").Value = False Then
                        If AddNewRec(Stktrans) = False Then Throw New Exception("Error-AddNew Kit " & Stktrans.Name & "-" & errorMessage)
                        Stktrans.Fields("ID").Value = "KM" & Trim(ps.Fields("InvNo").Value & "")
                        Stktrans.Fields("Reference").Value = Trim(ps.Fields("Reference").Value & "")
                        Stktrans.Fields("FromArea").Value = StoreCode
                        Stktrans.Fields("InvNo").Value = Trim(ps.Fields("InvNo").Value & "")
                        Stktrans.Fields("DueDate").Value = Trim(ps.Fields("DueDate").Value & "")
                        Stktrans.Fields("TrnType").Value = "KM"
                        Stktrans.Fields("Part").Value = Part
                        Stktrans.Fields("Supp").Value = Supp * KitMult
                        Stktrans.Fields("Cost").Value = Cost1
                        Stktrans.Fields("InStkQty").Value = InStkQty
                        Stktrans.Fields("WHQty").Value = WHQty
                        Stktrans.Fields("BatchNo").Value = Trim(ps.Fields("BatchNo").Value & "")
                        Stktrans.Fields("Source").Value = Trim(ps.Fields("Source").Value & "")
                        If UpdateRec(Stktrans) = False Then Throw New Exception("Error-UpdateRec Kit " & Stktrans.Name & "-" & errorMessage)
                    End If
                End If
            End If
            ' Every recordset and the temporary query are closed before the result is returned.
            Info.Close()
            PBSInfo.Close()
            Product.Close()
            ProdGrph.Close()
            CsgnGrph.Close()
            Csgn.Close()
            Stktrans.Close()
            Kit.Close()
            KitQuery.Close()
            Return "Success"
        Catch myerror As Exception
            ' On failure the same objects are closed. Kit and KitQuery are checked first because
            ' the failure may come before they are opened.
            Info.Close()
            PBSInfo.Close()
            Product.Close()
            ProdGrph.Close()
            CsgnGrph.Close()
            Csgn.Close()
            Stktrans.Close()
            If Not Kit Is Nothing Then Kit.Close()
            If Not KitQuery Is Nothing Then KitQuery.Close()
            ' The leading "!" lets callers tell a failure apart from the Success string.
            Return "!" & myerror.Message
        End Try
    End Function

End Class
