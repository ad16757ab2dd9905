Imports DAO
Partial Public Class PeachDB

    ''' <summary>
    ''' Posts one goods-received line from ps. It updates Product totals, dates and cost, then the
    ''' store row and cost if consignment is on, then both monthly graphs. It returns "Success" or
    ''' "!" plus the error text and never throws to the caller.
    ''' </summary>
    Private Function UpdateProductGIStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim dbprodcsgn As DAO.Recordset
        Dim dbcsgngrph As DAO.Recordset
        Dim CsgnWh As String = ""
        Dim HasCsgn As Boolean
        Dim dbinfo As DAO.Recordset
        Dim WHQty As Double
        Dim currCost As Double
        Dim dbprod, dbprodgrph As DAO.Recordset
        Dim Status As String
        Dim ProdPart As String
        Dim curryear As Integer
        Dim currmonth As Integer
        Dim nCost As Double
        Dim currStock As Single
        Dim nQty As Single
        Dim allocQty As Single
        'Update product
        'if csgn product was lost before we lost the product file it has been mapped from the ProdCsgn during bde to mssql conversion
        'so dont use /over right ... need to add to x/x csgn store
        Try

            dbinfo = pbsdb.OpenRecordset("Info")
            dbprod = pbsdb.OpenRecordset("Product")
            dbprod.Index = "Part"
            dbprodgrph = pbsdb.OpenRecordset("ProdGrph")
            dbprodgrph.Index = "Part"
            dbcsgngrph = pbsdb.OpenRecordset("CsgnGrph")
            dbcsgngrph.Index = "Part"
            ' The consignment setting is read from the current (first) Info row.
            If dbinfo.Fields("CsgnYN").Value = True Then
                HasCsgn = True
                CsgnWh = Trim(dbinfo.Fields("CsgnWH").Value & "")
            Else
                HasCsgn = False
                CsgnWh = ""
            End If
            ProdPart = Trim(ps.Fields("Part").Value & "")

            dbprod.Seek("=", ProdPart)
            If Not dbprod.NoMatch Then
                'edit
                If EditRec(dbprod) = False Then Throw New System.Exception("Error-Edit " & dbprod.Name & "-" & errorMessage)
            Else
                'add 3.11 now always add to x/x store
                If AddNewRec(dbprod) = False Then Throw New System.Exception("Error-AddNew " & dbprod.Name & "-" & errorMessage)
                dbprod.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    ' The description is cut to the column size so the new row can be saved. It is
                    ' set only when ps has a non-blank description.
                    dbprod.Fields("Descr").Value = Microsoft.VisualBasic.Left(Trim(ps.Fields("Desc").Value & ""), dbprod.Fields("Descr").Size)
                End If
                ' New products take StoreCode as CodeField and group "PX".
                dbprod.Fields("CodeField").Value = StoreCode
                dbprod.Fields("GrpCode").Value = "PX"

            End If

            ' Val of a field joined with "" turns a Null into 0, so missing quantities or values
            ' add nothing.
            dbprod.Fields("PurQtyMtd").Value = Val(dbprod.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            dbprod.Fields("PurQtyYtd").Value = Val(dbprod.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' Product purchase values add the full Nett, including sales tax, unlike the graphs
            ' below.
            dbprod.Fields("PurValMtd").Value = Val(dbprod.Fields("PurValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            dbprod.Fields("PurValYtd").Value = Val(dbprod.Fields("PurValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")
            dbprod.Fields("LPurDate").Value = ps.Fields("duedate").Value  ' purchase date
            ' FPurDate is only set while it holds no date, so it keeps the first purchase.
            If Not IsDate(dbprod.Fields("FPurDate").Value & "") Then dbprod.Fields("FPurDate").Value = ps.Fields("duedate").Value
            ' The date comes from Info.PbsDate rather than the system clock.
            dbprod.Fields("LastModified").Value = dbinfo.Fields("PbsDate").Value ' today

            If HasCsgn = True Then
                ' we have to add the quantities to csgn store if prod has a csgn location
                ' this also happens when we screwed up on the csgnwarehouse setting and prod has quantities at a wh other than the one set
                dbprodcsgn = pbsdb.OpenRecordset("ProdCsgn")
                dbprodcsgn.Index = "Part"
                ' ProdCsgn rows are keyed by part and store (Area), one row per product per store.
                dbprodcsgn.Seek("=", ProdPart, StoreCode)
                If Not dbprodcsgn.NoMatch Then
                    'edit
                    If EditRec(dbprodcsgn) = False Then Throw New System.Exception("Error-Edit " & dbprodcsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(dbprodcsgn) = False Then Throw New System.Exception("Error-AddNew " & dbprodcsgn.Name & "-" & errorMessage)
                    dbprodcsgn.Fields("Part").Value = ProdPart
                    dbprodcsgn.Fields("Area").Value = StoreCode
                End If
                dbprodcsgn.Fields("InStkQty").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                dbprodcsgn.Fields("PurQtyMtd").Value = Val(dbprodcsgn.Fields("PurQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                dbprodcsgn.Fields("PurQtyYtd").Value = Val(dbprodcsgn.Fields("PurQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ' The store value uses the store row's own AveCost, which this function does not
                ' write.
                dbprodcsgn.Fields("InStkVal").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") * Val(dbprodcsgn.Fields("AveCost").Value & "")
                ' Free quantity is stock less customer orders, e.g. 12 - 3 = 9.
                dbprodcsgn.Fields("LocalQty").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") - Val(dbprodcsgn.Fields("CustOrdQty").Value & "")
                dbprodcsgn.Fields("LocalVal").Value = Val(dbprodcsgn.Fields("LocalQty").Value & "") * Val(dbprodcsgn.Fields("AveCost").Value & "")
                dbprodcsgn.Fields("LPurDate").Value = ps.Fields("duedate").Value  ' add to csgn store purchase date
                If Not IsDate(dbprodcsgn.Fields("FPurDate").Value & "") Then dbprodcsgn.Fields("FPurDate").Value = ps.Fields("duedate").Value ' use first purchase date in x/x for csgn store
                If UpdateRec(dbprodcsgn) = False Then Throw New System.Exception("Error-Update " & dbprodcsgn.Name & "-" & errorMessage)

                ' get current whqty from prodcsgn instkqty in old x/x csgn store only else instkqty in prod if prod has no old csgn store
                dbprodcsgn.Seek("=", ProdPart, CsgnWh)
                ' WHQty is the quantity at the configured consignment warehouse CsgnWh, not at
                ' StoreCode, and is 0 when that row does not exist. The StoreCode row is already
                ' saved above, so seeking again on the same recordset loses nothing.
                If Not dbprodcsgn.NoMatch Then
                    WHQty = Val(dbprodcsgn.Fields("InstkQty").Value & "")
                Else
                    WHQty = 0
                End If

                'avecost for csgn - we must if costs dont managed here (integrated) track average cost at each store
                nQty = Val(ps.Fields("Supp").Value & "")
                nCost = Val(ps.Fields("Price").Value & "")
                currCost = Val(dbprod.Fields("AveCost").Value & "")
                currStock = Val(dbprod.Fields("InStkQty").Value & "") - nQty
                allocQty = Val(dbprod.Fields("InStkQty").Value & "")
                ' A zero-quantity line leaves AveCost untouched but still sets LastCost.
                If nQty <> 0 Then
                    ' Weighted average example: InStkQty 10, nQty 4, currCost 5, nCost 8 gives
                    ' currStock 6 and a cost of (6*5 + 4*8)/10 = 6.2. With no prior cost, or under
                    ' one unit of old or total stock, the new price is taken as is.
                    If currCost = 0 Or currStock < 1 Or allocQty < 1 Then
                        dbprod.Fields("AveCost").Value = nCost
                    Else
                        dbprod.Fields("AveCost").Value = (((currStock * currCost) + (nQty * nCost)) / allocQty)
                    End If
                End If
                If nQty > 0 Then dbprod.Fields("AllocQty").Value = Val(dbprod.Fields("LastCost").Value & "")
                dbprod.Fields("LastCost").Value = nCost ' costprice

                ' at this point the prod item still thinks it has all those phantom quantities so
                ' we have to take from the prod qty level all the normal quantities at each store as they are phantom
                ' this is the trick done in initial bde to mssql upsize conversion - which will also normalise the item quantities
                ' along with a complete fresh begining btd .bgt from which those quantities were upsized
                ' the prod quantities are now only available for csgn allocation at multiple stores
                dbprod.Fields("LocalQty").Value = WHQty - Val(dbprod.Fields("CustOrdQty").Value & "")

                'our prod csgn sql custom code (in sql engine only) maintains this instkqty value from (qty at at all csgn stores) for now
                'if executes set the instkqty to the total value of qty at csgn stores for that prod
                'ie the sum of instkqty from prodcsgn for that prod at all csgn stores - now already done
                dbprod.Fields("InStkQty").Value = addCsgn(ProdPart, pbsdb)


                ' at this point the prod item does not have all those normalised quantities
                ' because as we get purchased or receive them at each store we normally add them to prod csgn store and to prod levels
                ' as phantom quantities. So at csgn store level they are real quantities that exist. But at prod total level they are phantom/ non existant.
                ' Please note it is only a trick to allow pbs to manage locations without mucking about with the guts of the programs.
                ' it really supports an item existing at only one location/warehouse

                ' this is what we are trying to avoid  and is sufficient to fool pbs to let go
                ' obviously it never allows an item at other none-csgn warehouses in parallel - it just moves the phantom quantities between them (as happens naturally anyway)

                dbprod.Fields("LocalVal").Value = Val(dbprod.Fields("LocalQty").Value & "") * Val(dbprod.Fields("AveCost").Value & "")
                ' Both values must be worked out after addCsgn has replaced InStkQty and after
                ' AveCost is set, or they would use stale figures.
                dbprod.Fields("InStkVal").Value = Val(dbprod.Fields("InStkQty").Value & "") * Val(dbprod.Fields("AveCost").Value & "")

                ' The resulting total and warehouse quantities are written back onto the posted
                ' line.
                ps.Fields("InStkQty").Value = Val(dbprod.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = WHQty

                dbprodcsgn.Close()

            End If


            ' Runs for both settings. With consignment off, only the purchase totals, dates and
            ' LastModified are saved.
            If UpdateRec(dbprod) = False Then Throw New System.Exception("Error-Update " & dbprod.Name & "-" & errorMessage)

            'update graph
            ' this is for a historical year totals summary by x/x,csgn,inst stores
            curryear = Year(ps.Fields("duedate").Value & "")
            currmonth = Month(ps.Fields("duedate").Value)
            ' x/x graph
            dbprodgrph.Seek("=", ProdPart, curryear, currmonth)
            If Not dbprodgrph.NoMatch Then
                'edit
                If EditRec(dbprodgrph) = False Then Throw New System.Exception("Error-Edit " & dbprodgrph.Name & "-" & errorMessage)
            Else
                If AddNewRec(dbprodgrph) = False Then Throw New System.Exception("Error-Edit " & dbprodgrph.Name & "-" & errorMessage)
                dbprodgrph.Fields("Part").Value = ProdPart
                dbprodgrph.Fields("Year").Value = curryear
                dbprodgrph.Fields("Month").Value = currmonth
            End If
            dbprodgrph.Fields("PurchQty").Value = Val(dbprodgrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' Graph values exclude sales tax: Nett 115 less SalesTax 15 adds 100.
            dbprodgrph.Fields("PurchVal").Value = Val(dbprodgrph.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(dbprodgrph) = False Then Throw New System.Exception("Error-Edit " & dbprodgrph.Name & "-" & errorMessage)

            ' csgn instore(gis) graph
            curryear = Year(ps.Fields("duedate").Value & "")
            currmonth = Month(ps.Fields("duedate").Value)
            ' The per-store graph is written even when consignment is off.
            dbcsgngrph.Seek("=", ProdPart, StoreCode, curryear, currmonth)
            If Not dbcsgngrph.NoMatch Then
                'edit
                If EditRec(dbcsgngrph) = False Then Throw New System.Exception("Error-Edit " & dbcsgngrph.Name & "-" & errorMessage)
            Else
                If AddNewRec(dbcsgngrph) = False Then Throw New System.Exception("Error-AddNew" & dbcsgngrph.Name & "-" & errorMessage)
                dbcsgngrph.Fields("Part").Value = ProdPart
                dbcsgngrph.Fields("Area").Value = StoreCode
                dbcsgngrph.Fields("Year").Value = curryear
                dbcsgngrph.Fields("Month").Value = currmonth
            End If
            dbcsgngrph.Fields("PurchQty").Value = Val(dbcsgngrph.Fields("PurchQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            dbcsgngrph.Fields("PurchVal").Value = Val(dbcsgngrph.Fields("PurchVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            If UpdateRec(dbcsgngrph) = False Then Throw New System.Exception("Error-Edit " & dbcsgngrph.Name & "-" & errorMessage)

            dbinfo.Close()
            dbprod.Close()
            dbprodgrph.Close()
            dbcsgngrph.Close()

            Status = "Success"
        Catch ex As Exception
            ' A leading "!" marks failure. Any record already saved before the error stays saved.
            Status = "!" & ex.Message
            CloseQuietly(dbprodcsgn, dbcsgngrph, dbprodgrph, dbprod, dbinfo)
        End Try

        Return Status
    End Function

    ''' <summary>
    ''' Posts one stocktake line. It creates the product if missing and, with consignment on,
    ''' adjusts the store row and recomputes the product totals. Purchase totals, dates, costs and
    ''' graphs are not changed.
    ''' </summary>
    Private Function UpdateStocktake(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String

        Dim dbprodcsgn As DAO.Recordset
        Dim CsgnWh As String = ""
        Dim HasCsgn As Boolean
        Dim dbinfo As DAO.Recordset
        Dim WHQty As Double
        Dim dbprod, dbprodgrph As DAO.Recordset
        Dim Status As String
        Dim ProdPart As String
        'Update product
        'if csgn product was lost before we lost the product file it has been mapped from the ProdCsgn during bde to mssql conversion
        'so dont use /over right ... need to add to x/x csgn store
        Try

            dbinfo = pbsdb.OpenRecordset("Info")
            dbprod = pbsdb.OpenRecordset("Product")
            dbprod.Index = "Part"
            dbprodgrph = pbsdb.OpenRecordset("ProdGrph")
            dbprodgrph.Index = "Part"

            If dbinfo.Fields("CsgnYN").Value = True Then
                HasCsgn = True
                CsgnWh = Trim(dbinfo.Fields("CsgnWH").Value & "")
            Else
                HasCsgn = False
                CsgnWh = ""
            End If
            ProdPart = Trim(ps.Fields("Part").Value & "")

            dbprod.Seek("=", ProdPart)
            If Not dbprod.NoMatch Then
                'edit
                If EditRec(dbprod) = False Then Throw New System.Exception("Error-Edit " & dbprod.Name & "-" & errorMessage)
            Else
                'add 3.11 now always add to x/x store
                If AddNewRec(dbprod) = False Then Throw New System.Exception("Error-AddNew " & dbprod.Name & "-" & errorMessage)
                dbprod.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                If Trim(ps.Fields("Desc").Value & "") > "" Then
                    dbprod.Fields("Descr").Value = Microsoft.VisualBasic.Left(Trim(ps.Fields("Desc").Value & ""), dbprod.Fields("Descr").Size)
                End If

                dbprod.Fields("CodeField").Value = StoreCode
                dbprod.Fields("GrpCode").Value = "PX"


            End If

            If HasCsgn = True Then
                ' we have to add the quantities to csgn store if prod has a csgn location
                ' this also happens when we screwed up on the csgnwarehouse setting and prod has quantities at a wh other than the one set
                dbprodcsgn = pbsdb.OpenRecordset("ProdCsgn")
                dbprodcsgn.Index = "Part"
                dbprodcsgn.Seek("=", ProdPart, StoreCode)
                If Not dbprodcsgn.NoMatch Then
                    'edit
                    If EditRec(dbprodcsgn) = False Then Throw New System.Exception("Error-Edit " & dbprodcsgn.Name & "-" & errorMessage)
                Else
                    If AddNewRec(dbprodcsgn) = False Then Throw New System.Exception("Error-AddNew " & dbprodcsgn.Name & "-" & errorMessage)
                    dbprodcsgn.Fields("Part").Value = ProdPart
                    dbprodcsgn.Fields("Area").Value = StoreCode
                End If
                ' Supp is added to the store quantity, not written over it.
                dbprodcsgn.Fields("InStkQty").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                dbprodcsgn.Fields("LocalQty").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") - Val(dbprodcsgn.Fields("CustOrdQty").Value & "")
                dbprodcsgn.Fields("LocalVal").Value = Val(dbprodcsgn.Fields("LocalQty").Value & "") * Val(dbprodcsgn.Fields("AveCost").Value & "")
                dbprodcsgn.Fields("InStkVal").Value = Val(dbprodcsgn.Fields("InStkQty").Value & "") * Val(dbprodcsgn.Fields("AveCost").Value & "")
                If UpdateRec(dbprodcsgn) = False Then Throw New System.Exception("Error-Update " & dbprodcsgn.Name & "-" & errorMessage)

                ' get current whqty from prodcsgn instkqty in old x/x csgn store only else instkqty in prod if prod has no old csgn store
                dbprodcsgn.Seek("=", ProdPart, CsgnWh)
                If Not dbprodcsgn.NoMatch Then
                    WHQty = Val(dbprodcsgn.Fields("InstkQty").Value & "")
                Else
                    WHQty = 0
                End If

                ' As with goods received, product free stock follows the consignment warehouse
                ' quantity, not the total.
                dbprod.Fields("LocalQty").Value = WHQty - Val(dbprod.Fields("CustOrdQty").Value & "")

                'our prod csgn sql custom code (in sql engine only) maintains this instkqty value from (qty at at all csgn stores) for now
                'if executes set the instkqty to the total value of qty at csgn stores for that prod
                'ie the sum of instkqty from prodcsgn for that prod at all csgn stores - now already done
                dbprod.Fields("InStkQty").Value = addCsgn(ProdPart, pbsdb)

                ' at this point the prod item does not have all those normalised quantities
                ' because as we sell or send them out of each store we normally remove them from prod csgn store and from the prod
                ' they are phantom quantities. So at csgn store level they are real quantities that exist. But at prod total level they are phantom/ non existant.
                ' Please note it is only a trick to allow pbs to manage locations without mucking about with the guts of the programs.
                ' it really supports an item existing at only one location/warehouse

                ' this is what we are trying to avoid  and is sufficient to fool pbs to let go
                ' obviously it never allows an item at other none-csgn warehouses in parallel - it just moves the phantom quantities between them (as happens naturally anyway)

                dbprod.Fields("LocalVal").Value = Val(dbprod.Fields("LocalQty").Value & "") * Val(dbprod.Fields("AveCost").Value & "")
                ' Values use the unchanged product AveCost with the quantities just set.
                dbprod.Fields("InStkVal").Value = Val(dbprod.Fields("InStkQty").Value & "") * Val(dbprod.Fields("AveCost").Value & "")

                ps.Fields("InStkQty").Value = Val(dbprod.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = WHQty

                dbprodcsgn.Close()

            End If


            ' LastModified is set on both paths just before the single save.
            dbprod.Fields("LastModified").Value = dbinfo.Fields("PbsDate").Value
            If UpdateRec(dbprod) = False Then Throw New System.Exception("Error-Update " & dbprod.Name & "-" & errorMessage)


            dbinfo.Close()
            dbprod.Close()
            dbprodgrph.Close()

            Status = "Success"
        Catch ex As Exception
            Status = "!" & ex.Message
            CloseQuietly(dbprodcsgn, dbprodgrph, dbprod, dbinfo)
        End Try

        Return Status
    End Function

End Class
