' Pricing, search, ordering and period statistics jobs of dralerex.aspx, posted as the page does: positional values to getFunction.
Imports System.IO

''' <summary>
''' Each test builds a fresh company folder with MakePricingCompany, posts positional values through
''' Rpc exactly as the page would, and reads results back either from the returned "~|"/"~_" grid
''' via Cell or straight from PBS.Mdb.
''' </summary>
Public Class PricingTests
    <Fact>
    Public Sub CustomerSpecialPrice_BeatsPriceLevel_AndShowsCustomerPart()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PBSInfo SET CustomerPart = -1;")
        ' C1 is on price level B, so the reference price is Price2 (36) while the customer special
        ' of 25 is the price charged.
        Dim dx = Rpc("getspecificproductpricedx", "P1", "MAIN", Loc(dir), "C1", "S1", "false", "1")
        Assert.Equal("36", Cell(dx, 1, "refprice"))
        Assert.Equal("25", Cell(dx, 1, "price"))
        Assert.Equal("B", Cell(dx, 1, "customerpricelevel"))
        Assert.Equal("BOB-PAD", Cell(dx, 1, "customerpart"))
        ' The first "~|" row is a header, and each later row carries a part in its second column.
        ' A part with no product row, here NOPE, still gets a row, priced 0.
        Dim priced = Rpc("getcustomerpricingdx", "1~_Part~|1~_P1~|2~_NOPE", Loc(dir), "C1", "false", "false")
        Assert.Equal({"25", "0"}, {Cell(priced, 1, "F8Price"), Cell(priced, 2, "F8Price")})
        ' An unknown customer code returns the "!" error text in place of a grid.
        Assert.Equal("! Customer not found", Rpc("getcustomerpricingdx", "1~_Part~|1~_P1", Loc(dir), "NOPE", "false", "false"))
        ' A cost-based group special shows Price1 as the reference price.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO CustPrce (CustCode, [Group], Disc) VALUES ('C1', 'BRK', 'X25');")
        ' P1's Price1 is 40, so the reference price comes back as "40.00" rather than the level-B
        ' 36.
        Assert.Equal("40.00", Cell(Rpc("getproductpricealtdx", "Part = 'P1'", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "10", "C1", "false", "1"), 1, "RefPrice"))
        ' The special's own reference price replaces the one shown.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE CustPrce SET RefPrice = '45';")
        Assert.Equal("45", Cell(Rpc("getspecificproductpricedx", "P1", "MAIN", Loc(dir), "C1", "S1", "false", "1"), 1, "refprice"))
        Assert.Equal("45.00", Cell(Rpc("getproductpricealtdx", "Part = 'P1'", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "10", "C1", "false", "1"), 1, "RefPrice"))
    End Sub

    <Fact>
    Public Sub QuantityBreak_TakesTheLowerTierPrice()
        Dim dir = MakePricingCompany()
        ' C2 is on level A. At quantity 1 the price is Price1, 40.
        Assert.Equal("40.00", Cell(Rpc("getproductpricedx", "Part = 'P1'", "MAIN", Loc(dir), "10", "C2", "false", "1"), 1, "PriceExGst"))
        ' At quantity 10 the price falls to Price5, 28, whose break quantity PQty5 is 10.
        Assert.Equal("28.00", Cell(Rpc("getproductpricedx", "Part = 'P1'", "MAIN", Loc(dir), "10", "C2", "false", "10"), 1, "PriceExGst"))
        ' A customer break price of 1,000 or more stays one "qty:price" entry.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO CustPrce (CustCode, Part, Price, QtyPrice) VALUES ('C2', 'P1', 1500, 5);")
        ' If the price were formatted with a group separator, 1500 would appear as "1,500.00", and
        ' its comma would split one entry in the comma-separated tier list.
        Assert.StartsWith("5:1500.00,", Cell(Rpc("getproductpricealtdx", "Part = 'P1'", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "10", "C2", "false", "1"), 1, "QtyPriceLevels"))
        Assert.StartsWith("5:1500.00,", Cell(Rpc("getproductpricedx", "Part = 'P1'", "MAIN", Loc(dir), "10", "C2", "false", "1"), 1, "QtyPriceLevels"))
    End Sub

    <Fact>
    Public Sub Markup_RoundsTheMarkedUpPriceByItsCode()
        Dim dir = MakePricingCompany()
        ' Repricing every product, as "(ALL)", applies each part's markup code.
        Assert.Equal("Success", Rpc("repriceproducts", Loc(dir), "", "", "(ALL)"))
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        ' Price1 = highest cost * 2 (Pc1 100): A gives .95, B .50 or .90, C .99.
        Assert.Equal(36.95, db.OpenRecordset("Select Price1 from Product where Part = 'P1'").Fields(0).Value)
        ' For P2, 5.1 × 2 = 10.2, and code B gives 10.5.
        Assert.Equal(10.5, db.OpenRecordset("Select Price1 from Product where Part = 'P2'").Fields(0).Value)
        ' For P3, 3.3 × 2 = 6.6, and code C gives 6.99.
        Assert.Equal(6.99, db.OpenRecordset("Select Price1 from Product where Part = 'P3'").Fields(0).Value)
        ' The replaced Price1 of 40 is kept in OldPrice1.
        Assert.Equal(40.0, db.OpenRecordset("Select OldPrice1 from Product where Part = 'P1'").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub PercentPriceChange_RoundsUpToFiveCents()
        Dim dir = MakePricingCompany()
        ' The grid asks for Price A at 110 percent, and the last option value, 0.05, is the
        ' rounding step.
        Assert.Equal("Success", Rpc("updatepercpricechangedx", Loc(dir), "Select * from Product where Part = 'P2'", "Price A~_110~_Price A~_0", "options~|0~_0~_0~_0~_0~_0~_0~_0~_0.05"))
        ' 12.34 × 1.10 = 13.574, which rounds up to the next 0.05 as 13.60.
        Assert.Equal(13.6, PostingData.Cell(dir, "PBS.Mdb", "Select Price1 from Product where Part = 'P2'"), 6)
    End Sub

    <Fact>
    Public Sub ProductSearch_FindsByDescription()
        Dim dir = MakePricingCompany()
        ' JCOrdQty 1 against 3 in stock in MAIN is what the areaavailable check of "2" below
        ' expects.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET Notes = 'fits V8', PackSize = 6 WHERE Part = 'P2'; UPDATE ProdCsgn SET JCOrdQty = 1 WHERE Part = 'P2';")
        ' The product filter and the supplier-alternate filter both target P2: its description
        ' contains "filter", and its alternate part starts with S2.
        Dim dx = Rpc("getproductsearchdx", "Descr like '*filter*'", "ProdAlt.SuppPart like 'S2*'", "MAIN", Loc(dir), "10")
        Assert.Equal("P2", Cell(dx, 1, "part"))
        ' P3 is also described as a filter ("Spark plug" is in group FLT, but its Descr does not
        ' contain "filter"), so it must not appear in the result.
        Assert.DoesNotContain("~_P3~_", dx)
        Assert.Equal("6", Cell(dx, 1, "packsize"))
        Assert.Equal("fits V8", Cell(dx, 1, "notes"))
        Assert.Equal("12.34", Cell(dx, 1, "price1"))
        Assert.Equal("2", Cell(dx, 1, "areaavailable"))
        ' A search size of 0 takes the default of ten.
        Assert.Equal("P2", Cell(Rpc("getproductsearchdx", "Descr like '*filter*'", "ProdAlt.SuppPart like 'S2*'", "MAIN", Loc(dir), "0"), 1, "part"))
    End Sub

    <Fact>
    Public Sub MinMaxOrder_OrdersUpToMaximum()
        Dim dir = MakePricingCompany()
        ' The header row names the options and the second row gives their values. The MinMax type,
        ' for supplier S2, orders up to the maximum.
        Dim dx = Rpc("generateorderdx", "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~|1. MinMax~_S2~_false~_false~_true", "MAIN", Loc(dir))
        Assert.Equal("P2", Cell(dx, 1, "part"))
        ' P2 in MAIN has 3 in stock against a maximum of 20, so the order is 20 − 3 = 17.
        Assert.Equal("17", Cell(dx, 1, "orderqty"))
    End Sub

    <Fact>
    Public Sub ProdStat24_InBatchesUntilDone_KeepsEveryMonth()
        Dim dir = MakePricingCompany()
        ' last carries the key returned by one batch into the next call.
        Dim last = "", n = 0
        Do
            ' Each call handles a batch of 2 products starting after last, and returns an empty
            ' string once nothing follows.
            last = Rpc("generateprodstat24", Loc(dir), "false", last, "", "2")
            Assert.DoesNotContain("!", last)
            n += 1
        Loop Until last = "" OrElse n > 5
        ' With three products and a batch size of 2, the job finishes on the second call.
        Assert.Equal(2, n)
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        Dim rs = db.OpenRecordset("Select part, u22, u23 from ProdStat order by part")
        Assert.Equal({"P1", 2.0, 3.0}, {rs.Fields(0).Value, rs.Fields(1).Value, rs.Fields(2).Value})
        rs.MoveNext()
        ' P2 has October sales only, so its u23 column is 0.
        Assert.Equal({"P2", 2.0, 0.0}, {rs.Fields(0).Value, rs.Fields(1).Value, rs.Fields(2).Value})
    End Sub

    <Fact>
    Public Sub Stat24SQL_AddsMissingAreaRows_AndKeepsEveryMonth()
        Dim dir = MakePricingCompany()
        ' The SQL-side statistics need pbzsql.mdb to carry the schema from pbssql.sql.
        RunSqlite(Path.Combine(dir, "pbzsql.mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "pbssql.sql")))
        ' The NTH area gets its own graph rows, so CsgnStat must gain a P1/NTH row that did not
        ' exist before.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO CsgnGrph (Part, Area, year, month, salesqty) VALUES ('P1', 'NTH', 2026, 10, 2), ('P1', 'NTH', 2026, 11, 3);")
        Dim stats As New DraleRex.GenerateStatistics()
        ' An empty return means the job ran through every row in one batch of 10.
        Assert.Equal("", stats.GenerateCsgnStat24SQL(Loc(dir), False, "", "", 10))
        Assert.Equal({2.0, 3.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select u23 from CsgnStat where Part = 'P1' and Area = 'NTH'"), PostingData.Cell(dir, "PBS.Mdb", "Select u24 from CsgnStat where Part = 'P1' and Area = 'NTH'")})
        Assert.Equal("", stats.GenerateProdStat24SQL(Loc(dir), False, "", "", 10))
        Assert.Equal({2.0, 3.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select u23 from ProdStat where Part = 'P1'"), PostingData.Cell(dir, "PBS.Mdb", "Select u24 from ProdStat where Part = 'P1'")})
    End Sub

    <Fact>
    Public Sub SetNewPeriod_RollsToTheFirstOfNextMonth()
        Dim dir = MakePricingCompany()
        ' The company date is 15/12/2026 in period 12.
        Assert.Equal("Success", Rpc("setnewperiod", Loc(dir)))
        Dim rs = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select PbsDate, PeriodNo, YearNo from Info")
        ' Rolling forward from period 12 wraps to period 1 and moves the year to 2027.
        Assert.Equal(#1/1/2027#, rs.Fields(0).Value)
        Assert.Equal(1, CInt(rs.Fields(1).Value))
        Assert.Equal(2027, CInt(rs.Fields(2).Value))
    End Sub

    <Fact>
    Public Sub CostPlusCustomer_PricesFromCurrentCost()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET PriceLvl = 'X25' WHERE CustCode = 'C2';")
        ' X25 as a price level prices from the current cost: 18 × 1.25 = 22.5.
        Assert.Equal("22.5", Cell(Rpc("getcustomerpricingdx", "1~_Part~|1~_P1", Loc(dir), "C2", "false", "false"), 1, "CustomerPrice"))
    End Sub

    <Fact>
    Public Sub GoodsInAndNewPartPrices_CarryTheProductUID()
        Dim dir = MakePricingCompany()
        ' P1 was the first product inserted, so its UID is expected to be 1.
        Assert.Equal("1", Cell(Rpc("getgipricesdx", "P1", "20", "", "false", "false", "true", "S1", "", Loc(dir)), 1, "uid"))
        ' This call needs 14 values, one more than the 13-slot array in Rpc can take, so
        ' getFunction is called directly.
        Dim rp = {"getcalculatedpricesdx", "P1", "20", "", "false", "false", "false", "0", "", "", "", "S1", "", Loc(dir)}
        Assert.Equal("1", Cell(New DraleRex.DraleRex().getFunction(rp), 1, "uid"))
        ' With prices including tax, the markup takes the tax of the part priced: P2 is tax free, P1 (first) is not.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PBSInfo SET GSTIncPrice = -1; UPDATE Product SET TaxCode = 'F' WHERE Part = 'P2';")
        rp = {"getcalculatedpricesdx", "P2", "10", "MA", "true", "false", "false", "0", "", "", "", "S1", "", Loc(dir)}
        ' P2 is on markup MA (100 percent, rounding A), so 10 × 2 = 20 gives 20.95. Because P2's
        ' tax code is F, no tax is added before rounding.
        Assert.Equal("20.95", Cell(New DraleRex.DraleRex().getFunction(rp), 1, "price1"))
    End Sub

    <Fact>
    Public Sub ProductDetails_FindsTheProductBySupplierPart()
        Dim dir = MakePricingCompany()
        ' The header row is "h"; the row after it holds the code to look up, here the supplier
        ' alternate part S2-OF5.
        Dim dx = Rpc("getproductdetailsdx", "h~|S2-OF5~_~_1", "", "C1", "", Loc(dir), "false")
        Assert.Equal("P2", Cell(dx, 1, "part"))
        Assert.Equal("Oil filter", Cell(dx, 1, "descr"))
        ' Customer C9 does not exist, yet the product is still found.
        Assert.Equal("Brake pad set", Cell(Rpc("getproductdetailsdx", "h~|P1~_~_1", "", "C9", "", Loc(dir), "false"), 1, "descr"))
        ' An unknown part returns a row with "Not Found" in its descr column rather than an error.
        Assert.Equal("Not Found", Cell(Rpc("getproductdetailsdx", "h~|P9~_~_1", "", "C1", "", Loc(dir), "false", "InStkQty"), 1, "descr"))
    End Sub

    <Fact>
    Public Sub FillOrders_ActiveOnly_LeavesOutInactiveProduct()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET Active = 0 WHERE Part = 'P3';")
        ' Both customer orders are open (Status 'O'), so only P3's inactive flag can keep it out.
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO StkTrans (ID, Part, Ord, TrnType, Status) VALUES ('CO1', 'P1', 3, 'CO', 'O'), ('CO2', 'P3', 2, 'CO', 'O');")
        ' The FillCO and ActiveOnly options are both set to true for the Fill Orders type.
        Dim dx = Rpc("generateorderdx", "GenerateType~_SuppCode~_FillCO~_ActiveOnly~|4. Fill Orders~_S1~_true~_true", "", Loc(dir))
        Assert.Equal("P1", Cell(dx, 1, "part"))
        Assert.DoesNotContain("~_P3~_", dx)
    End Sub

    <Fact>
    Public Sub CustomerAndSupplierStatistics_InBatchesOfOne_ReachDone()
        Dim dir = MakePricingCompany()
        ' C2's December 2026 sales of 50 fall in the company's current period, 12 of 2026.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO Supplier (SuppCode, BillTo, Name) VALUES ('S1', 'S1', 'One'), ('S2', 'S2', 'Two');" &
            "INSERT INTO CustGrph (CustCode, year, month, SalesVal) VALUES ('C2', 2026, 12, 50);")
        ' With a batch size of 1, the job returns the last code it handled, which is the starting
        ' key for the next call.
        Assert.Equal("C1", Rpc("generatecustomerstatistics", Loc(dir), "false", "", "", "1"))
        ' Restarting after C1 reaches the end, so the return is empty.
        Assert.Equal("", Rpc("generatecustomerstatistics", Loc(dir), "false", "C1", "", "1"))
        Assert.Equal("S1", Rpc("generatesupplierstatistics", Loc(dir), "false", "", "", "1"))
        Assert.Equal("", Rpc("generatesupplierstatistics", Loc(dir), "false", "S1", "", "1"))
        ' The month-to-date sales value comes from the current period's graph row.
        Assert.Equal(50.0, New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select SalValMtd from Customer where CustCode = 'C2'").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub ProdCsgnEOMSQL_WritesTheMonthRowOfEachArea()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "pbzsql.mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "pbssql.sql")))
        ' One batch of 10 covers every product, so the return is empty.
        Assert.Equal("", Rpc("generateprodcsgneomsql", Loc(dir), "false", "", "", "10"))
        Dim rs = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select InStkQty from CsgnGrph where Part = 'P1' and Area = 'NTH' and year = 2026 and month = 12")
        ' P1 holds 4 in NTH, and that figure is written as the December 2026 graph row for the
        ' area.
        Assert.Equal(4.0, rs.Fields(0).Value)
    End Sub

    <Fact>
    Public Sub ProductAreaJobs_WithNoBatchSize_DoAll_AndLeaveAPartWithoutAreas()
        Dim dir = MakePricingCompany()
        ' P1's product total is zeroed so that the job must rebuild it. P4 has no area rows at
        ' all.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET InStkQty = 0 WHERE Part = 'P1'; INSERT INTO Product (Part, Descr, InStkQty) VALUES ('P4', 'Wiper', 7);")
        ' A batch size of 0 handles every row in a single call.
        Assert.Equal("", Rpc("generateproductareaqty", Loc(dir), "false", "", "", "0"))
        ' P1 becomes 8 + 4 = 12 from its two areas. P4 keeps its 7 because no area rows replace
        ' it.
        Assert.Equal({12.0, 7.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select InStkQty from Product where Part = 'P1'"), PostingData.Cell(dir, "PBS.Mdb", "Select InStkQty from Product where Part = 'P4'")})
        Assert.Equal("", Rpc("generateproductareastatistics", Loc(dir), "false", "", "", "0"))
    End Sub

    <Fact>
    Public Sub SupplierEOM_WithNoBatchSize_OpensEverySupplier()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO Supplier (SuppCode, BillTo, Name, Total) VALUES ('S1', 'S1', 'One', 10), ('S2', 'S2', 'Two', 20);")
        ' With a batch size of 0, every supplier is handled in the one call.
        Assert.Equal("", Rpc("generatesuppliereom", Loc(dir), "false", "", "", "0"))
        ' At month end the opening balance takes the supplier's Total, 20 for S2.
        Assert.Equal(20.0, PostingData.Cell(dir, "PBS.Mdb", "Select OpenBal from Supplier where SuppCode = 'S2'"))
    End Sub

    <Fact>
    Public Sub ProductStatistics_LeaveAPartWithoutGraphRows()
        Dim dir = MakePricingCompany()
        ' P3 has no ProdGrph rows, so the 5 set here can only survive if such a part is left
        ' alone.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET SalQtyYTD = 5 WHERE Part = 'P3';")
        Assert.Equal("", Rpc("generateproductstatistics", Loc(dir), "false", "", "", "10"))
        ' P1's year to date comes to 2 + 3 = 5 from its two graph months.
        Assert.Equal({5.0, 5.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select SalQtyYTD from Product where Part = 'P3'"), PostingData.Cell(dir, "PBS.Mdb", "Select SalQtyYTD from Product where Part = 'P1'")})
    End Sub

    <Fact>
    Public Sub CustomerAndSupplierBalances_ClearAnAccountWithNothingOpen_AndGoBackToTheFolderOnAnError()
        Dim dir = MakePricingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET [Current] = 50, Total = 50;" &
            "INSERT INTO Supplier (SuppCode, BillTo, Name, [Current], Total) VALUES ('S1', 'S1', 'One', 40, 40), ('S2', 'S2', 'Two', 0, 0);" &
            "INSERT INTO PbsTrans (ID, CustCode, BillTo, DueDate, Total, Unpaid, Suspended, DontPost) VALUES" &
            " ('IE1', 'C2', 'C2', '2026-12-10 00:00:00', 30, 30, 0, 0), ('GI1', 'S2', 'S2', '2026-12-10 00:00:00', 25, 25, 0, 0);")
        Assert.Equal("", Rpc("generatecustomerbalances", Loc(dir), "false", "", "", "10"))
        Assert.Equal("", Rpc("generatesupplierbalances", Loc(dir), "false", "", "", "10"))
        ' C1 drops from 50 to 0, and C2 becomes its 30 unpaid.
        Assert.Equal({0.0, 30.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select Total from Customer where CustCode = 'C1'"), PostingData.Cell(dir, "PBS.Mdb", "Select Total from Customer where CustCode = 'C2'")})
        ' S1 drops from 40 to 0, and S2 becomes its 25 unpaid.
        Assert.Equal({0.0, 25.0}, {PostingData.Cell(dir, "PBS.Mdb", "Select Total from Supplier where SuppCode = 'S1'"), PostingData.Cell(dir, "PBS.Mdb", "Select Total from Supplier where SuppCode = 'S2'")})
        ' A due date missing fails the batch, which hands back the working folder it found.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PbsTrans SET DueDate = NULL WHERE ID = 'GI1';")
        ' The current directory is recorded before the failing run so that it can be compared
        ' after it.
        Dim here = Directory.GetCurrentDirectory()
        Assert.StartsWith("!", Rpc("generatesupplierbalances", Loc(dir), "false", "", "", "10"))
        ' The job changes the working folder while it runs, and must restore it even when it
        ' fails.
        Assert.Equal(here, Directory.GetCurrentDirectory())
    End Sub

    <Fact>
    Public Sub EOMSummary_MarksTheMonthFromAStocktake_AndLeavesEarlierMonths()
        Dim dir = MakePricingCompany()
        ' LastPostingUID 9 is the company's current position, and November's summary row holds 5.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET LastPostingUID = 9;" &
            "INSERT INTO Summary ([month], [year], lastpostinguid) VALUES (11, 2026, '5');" &
            "INSERT INTO StkTrans (ID, Part, TrnType, Supp, Price, DueDate) VALUES ('ST1', 'P1', 'ST', 3, 10, '2026-12-10 00:00:00'), ('IE7', 'P1', 'IE', 2, 40, '2026-12-11 00:00:00');")
        ' The IE7 line is 2 at 40, which gives the 80 of December sales expected below.
        Assert.Equal("Success", Rpc("generateeomsummary", Loc(dir)))
        Assert.Equal(80.0, PostingData.Cell(dir, "PBS.Mdb", "Select salesgenmtd from Summary where [month] = 12"))
        ' An earlier month's summary row must not be rewritten.
        Assert.Equal("5", PostingData.Cell(dir, "PBS.Mdb", "Select lastpostinguid from Summary where [month] = 11"))
    End Sub

    <Fact>
    Public Sub RebalanceProducts_ClearsStaleForwardFigures_WhenNothingIsDue()
        Dim dir = MakePricingCompany()
        ' Forward IE figures are set with no IE transaction dated after 31/12/2026 to back them.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET FwdIEQty = 5, FwdIEVal = 50 WHERE Part = 'P1';")
        ' The date is passed as day/month/year.
        Assert.Equal("Success", Rpc("rebalanceproducts", "31/12/2026", Loc(dir)))
        Assert.Equal(0.0, New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select FwdIEQty from Product where Part = 'P1'").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub ProductReconciliation_StartsAtAStocktakeWithNoOtherTransaction()
        Dim dir = MakePricingCompany()
        ' ST1 is the only transaction, a stocktake of 3 (the quantity sits in Supp).
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO StkTrans (ID, Part, TrnType, Supp, Nett, DueDate) VALUES ('ST1', 'P1', 'ST', 3, 30, '2026-12-10 00:00:00');")
        Assert.Equal("Success", Rpc("calcproductreconciliation", "31/12/2026", Loc(dir)))
        ' The stocktake quantity of 3 becomes STQty, the point where the reconciliation starts.
        Assert.Equal(3.0, New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select STQty from Product where Part = 'P1'").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub MinMaxLevels_SeaProductKeepsSupplierWeeks_AndAveragesAtMost24Months()
        Dim dir = MakePricingCompany()
        ' S1 asks for 36 months of averaging, but only 24 months of ProdGrph are held. ProdGrph
        ' holds two P1 rows, so setting each to 48 gives 96 sold.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Info SET AirSea = -1; UPDATE Product SET Sea = -1 WHERE Part = 'P1';" &
            "UPDATE ProdGrph SET salesqty = 48 WHERE Part = 'P1';" &
            "INSERT INTO Supplier (SuppCode, BillTo, Name, MinStk, MaxStk, Averaging) VALUES ('S1', 'S1', 'One', 6, 10, 36);")
        ' The options ask to use S1's settings from the preferred supplier and to count sales
        ' only.
        Assert.Equal("", Rpc("generateminmaxlevelsdx", "PrefSupp~_UsePrefSuppSettings~_SalesOnly~|S1~_true~_true", "", Loc(dir)))
        ' 96 sold over the 24 months held is 4 a month: 6 and 10 weeks give 6 and 10.
        Dim rs = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select MinLvlQty, MaxLvlQty from Product where Part = 'P1'")
        Assert.Equal({6.0, 10.0}, {rs.Fields(0).Value, rs.Fields(1).Value})
    End Sub

    <Fact>
    Public Sub ProductSearches_WithNoRecordLimit_ReturnUpToTen()
        Dim dir = MakePricingCompany()
        ' PBSRef.Mdb needs the reference schema before a RefPart row can be added.
        RunSqlite(Path.Combine(dir, "PBSRef.Mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBSRef.sql")) & "INSERT INTO RefPart (Part, [Desc], PriceA) VALUES ('R100', 'Wiper', 9.5);")
        ' A record limit of "0" must still return rows: the first match, P1, in each search.
        Assert.Equal("P1", Cell(Rpc("getproductpricealtdx", "Part Like 'P*'", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "0", "C2", "false", "1"), 1, "Part"))
        Assert.Equal("R100", Cell(Rpc("getproductpricerefdx", "Part Like 'R*'", "", Loc(dir), "0", "C2", "false", "1"), 1, "Part"))
        Assert.Equal("P1", Cell(Rpc("getcatproductpricedx", "P", "", "", "", "", "MAIN", Loc(dir), "0", "C2", "false", "1"), 1, "Part"))
        Assert.Equal("P1", Cell(Rpc("getproductpricedx", "Part >= 'P' and Brand Is Null", "MAIN", Loc(dir), "0", "C2", "false", "1"), 1, "Part"))
    End Sub

    <Fact>
    Public Sub CatalogueSearch_TakesTheRebate_AndShowsEachPartsOrderQuantities()
        Dim dir = MakePricingCompany()
        ' CsgnYN 0 turns consignment areas off, which is why an empty area code is passed below.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET Rebate = 10 WHERE CustCode = 'C2'; UPDATE Product SET CustOrdQty = 3, BkOrdQty = 1 WHERE Part = 'P1'; UPDATE Info SET CsgnYN = 0;")
        Dim dx = Rpc("getcatproductpricedx", "P1", "", "", "", "", "", Loc(dir), "0", "C2", "true", "1")
        ' C2 is on level A at 40, and its rebate of 10 percent gives 36.00.
        Assert.Equal("36.00", Cell(Rpc("getproductpricedx", "Part = 'P1'", "", Loc(dir), "0", "C2", "true", "1"), 1, "PriceExGst"))
        ' The catalogue search must agree with the plain price search, and must carry P1's
        ' customer and back order quantities.
        Assert.Equal({"36.00", "3", "1"}, {Cell(dx, 1, "PriceExGst"), Cell(dx, 1, "CustOrdQty"), Cell(dx, 1, "BkOrdQty")})
    End Sub

    <Fact>
    Public Sub ProductSearches_WithASpecsTable_ShowAPartsOwnNotesWhenItHasNoSpecs()
        Dim dir = MakePricingCompany()
        ' The specs table is read once it holds more than 100 rows.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET Notes = 'filter notes' WHERE Part = 'P2';" &
            "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 100) INSERT INTO ProdSpec (Part, Specs) SELECT 'X' || i, 'spec' FROM n;" &
            "INSERT INTO ProdSpec (Part, Specs) VALUES ('P1', 'pad specs');")
        Dim found = Rpc("getproductpricedx", "Part In ('P1', 'P2')", "MAIN", Loc(dir), "10", "C2", "false", "1")
        ' P1 shows its specs, while P2, which has no spec row, falls back to its own Notes.
        Assert.Equal({"pad specs", "filter notes"}, {Cell(found, 1, "Notes"), Cell(found, 2, "Notes")})
        found = Rpc("getproductpricealtdx", "Part In ('P1', 'P2')", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "10", "C2", "false", "1")
        Assert.Equal({"pad specs", "filter notes"}, {Cell(found, 1, "Notes"), Cell(found, 2, "Notes")})
    End Sub

    <Fact>
    Public Sub PartWithAnApostrophe_IsFoundAndPriced()
        Dim dir = MakePricingCompany()
        ' The doubled quote stores the part code as O'RING.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET Part = 'O''RING' WHERE Part = 'P3';")
        ' This call takes the part code raw.
        Assert.Equal("O'RING", Cell(Rpc("getspecificproductdx", "O'RING", "MAIN", Loc(dir), "C2", "", "false", "1"), 1, "part"))
        ' This call takes a where clause, so the quote is doubled inside the literal.
        Assert.Equal("O'RING", Cell(Rpc("getproductpricealtdx", "Part = 'O''RING'", "ProdAlt.SuppPart Like 'S9*'", "MAIN", Loc(dir), "10", "C2", "false", "1"), 1, "Part"))
    End Sub

    ''' <summary>Positional values as the page hands them to getFunction (13, the rest Nothing).</summary>
    Private Function Rpc(ParamArray a() As String) As String
        Dim rp(12) As String
        Array.Copy(a, rp, a.Length)
        Return New DraleRex.DraleRex().getFunction(rp)
    End Function

    ''' <summary>The company folder as clients send it: a path with backslashes.</summary>
    Private Function Loc(dir As String) As String
        ' Only forward slashes are replaced, so a path already in backslash form passes through
        ' unchanged.
        Return dir.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Reads one field from a "~|"-separated grid whose row 0 holds column names. Row 1 is the
    ''' first data row, and the column is matched ignoring case. An unknown column gives index −1
    ''' and throws, as does a row past the end.
    ''' </summary>
    Private Function Cell(dx As String, row As Integer, col As String) As String
        Dim rows = dx.Split({"~|"}, StringSplitOptions.None)
        Dim names = rows(0).Split({"~_"}, StringSplitOptions.None)
        Return rows(row).Split({"~_"}, StringSplitOptions.None)(Array.FindIndex(names, Function(x) String.Equals(x, col, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>Products with prices 1-6 and quantity tiers, a price level customer with a special price, markups A/B/C, two areas, sales history.</summary>
    Private Function MakePricingCompany() As String
        ' The SQL below fills only PBS.Mdb, while PBO.Mdb is left with what MakeCompany gives it.
        Dim dir = MakeCompany("PBS", "PBO")
        Dim pbs = Path.Combine(dir, "PBS.Mdb")
        RunSqlite(pbs,
            "INSERT INTO Info (Name, PbsDate, CsgnYN, CsgnWH, QtyPrice, PeriodNo, YearNo) VALUES ('Alpha Motors', '2026-12-15 00:00:00', -1, 'MAIN', -1, 12, 2026);" &
            "INSERT INTO PBSInfo (TaxRateG) VALUES (10); INSERT INTO BusInfo (LastPostingUID) VALUES (0);" &
            "INSERT INTO CsgnArea (Area, Name) VALUES ('MAIN', 'Main'), ('NTH', 'North');" &
            "INSERT INTO Markup (Code, Pc1, Roundto) VALUES ('MA', 100, 'A'), ('MB', 100, 'B'), ('MC', 100, 'C');" &
            "INSERT INTO Product (Part, Descr, GrpCode, Markup, PrefSupp, Price1, Price2, Price3, Price4, Price5, Price6, PQty1, PQty4, PQty5, CurrCost, LastCost, AveCost, InStkQty, MinLvlQty, MaxLvlQty, TaxCode, Active) VALUES" &
            " ('P1', 'Brake pad set', 'BRK', 'MA', 'S1', 40, 36, 32, 30, 28, 26, 1, 5, 10, 18, 17, 17.5, 12, 4, 20, 'G', -1)," &
            " ('P2', 'Oil filter', 'FLT', 'MB', 'S2', 12.34, 11, 10, 9, 8, 7, 0, 0, 0, 5.1, 5, 5.05, 3, 5, 20, 'G', -1)," &
            " ('P3', 'Spark plug', 'FLT', 'MC', 'S1', 8.2, 7.5, 7, 6.5, 6, 5.5, 0, 0, 0, 3.3, 3.2, 3.25, 40, 10, 60, 'G', -1);" &
            "INSERT INTO ProdCsgn (Part, Area, InStkQty, MinLvlQty, MaxLvlQty) VALUES ('P1', 'MAIN', 8, 2, 10), ('P1', 'NTH', 4, 2, 8), ('P2', 'MAIN', 3, 5, 20), ('P3', 'MAIN', 40, 6, 40);" &
            "INSERT INTO ProdAlt (SuppProd, SuppCode, SuppPart) VALUES ('P2', 'S2', 'S2-OF5');" &
            "INSERT INTO Customer (custcode, Billto, Name, PriceLvl) VALUES ('C1', 'C1', 'Bob Garage', 'B'), ('C2', 'C2', 'Retail Cash', 'A');" &
            "INSERT INTO CustPrce (CustCode, Part, Price, CustPart) VALUES ('C1', 'P1', 25, 'BOB-PAD');" &
            "INSERT INTO ProdGrph (Part, year, month, salesqty) VALUES ('P1', 2026, 10, 2), ('P1', 2026, 11, 3), ('P2', 2026, 10, 2);")
        ' Jet keeps Yes/No and number fields at 0, never Null.
        Dim db = New DAO.DBEngine().OpenDatabase(pbs)
        ' The list covers every table filled by the SQL above.
        For Each t In {"Info", "PBSInfo", "BusInfo", "CsgnArea", "Markup", "Product", "ProdCsgn", "ProdAlt", "Customer", "CustPrce", "ProdGrph"}
            For Each f As DAO.Field In db.OpenRecordset(t).Fields
                ' DAO field types 1 to 7 are Boolean, Byte, Integer, Long, Currency, Single and
                ' Double. UID is skipped because it is not to be overwritten.
                If f.Type >= 1 AndAlso f.Type <= 7 AndAlso f.Name <> "UID" Then db.Execute("UPDATE [" & t & "] SET [" & f.Name & "] = 0 WHERE [" & f.Name & "] Is Null")
            Next
        Next
        ' The database is closed before the folder is handed to the jobs, which open their own
        ' connections.
        db.Close()
        Return dir
    End Function

    <Fact>
    Public Sub MultiSearch_FindsAProductByItsSupplierAlternate()
        ' The search text matches the start of P2's supplier alternate part, S2-OF5.
        Dim dx = Rpc("getproductmultisearchdx", "S2-OF", "", "false", "true", "false", "MAIN", Loc(MakePricingCompany()), "10", "", "", "false", "1")
        ' The match is read from data row 2. Its refpart and suppcode come from ProdAlt, and
        ' areadetails is empty.
        Assert.Equal({"P2", "S2-OF5", "S2", ""}, {Cell(dx, 2, "part"), Cell(dx, 2, "refpart"), Cell(dx, 2, "suppcode"), Cell(dx, 2, "areadetails")})
    End Sub
End Class
