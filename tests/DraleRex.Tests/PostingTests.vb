Imports System.IO

' Each transaction type posted the way the program joins it: DraleRex.UpdateTransactionDX(dx, type, folder).
Public Class PostingTests
    ''' <summary>
    ''' Cell gives Nothing for no row or Null; appending "" makes that an empty string, and Val("")
    ''' is 0. So a missing row reads as 0.
    ''' </summary>
    Private Shared Function Num(dir As String, sql As String, Optional db As String = "PBS.Mdb") As Double
        Return Val(Cell(dir, db, sql) & "")
    End Function

    ''' <summary>
    ''' CsgnYN -1 turns branch (consignment area) handling on for every later post in the test.
    ''' </summary>
    Private Shared Sub UseBranches(dir As String)
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Info SET CsgnYN = -1;")
    End Sub

    <Fact>
    Public Sub GoodsIn_AddsStockAndSupplierBalance()
        Dim dir = MakePostingCompany()
        ' Recbatchno 200 makes the first goods-in GI201. Receiving 10 on top of 10 gives 20, and
        ' the supplier's balance becomes the dx Total of 55.
        Assert.Equal("GI201", Post(GoodsInDX(), "GI", dir))
        Assert.Equal(20.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(55.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))
        Assert.Contains("GI201", LogText(dir))
        ' A bill-to code with no supplier row: the ageing goes to the receiving supplier.
        dir = MakePostingCompany()
        ' Points S1's bill-to at a code with no supplier row; the 55 must still age onto S1.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Supplier SET BillTo = 'S9';")
        Assert.Equal("GI201", Post(GoodsInDX(), "GI", dir))
        Assert.Equal(55.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))
    End Sub

    <Fact>
    Public Sub GoodsIn_DeliveryDocket_LeavesSupplierAlone()
        Dim dir = MakePostingCompany()
        ' With "DEL DKT" as the invoice number, the stock is received but the supplier's balance
        ' must stay 0.
        Assert.Equal("GI201", Post(GoodsInDX().Replace("INV77", "DEL DKT"), "GI", dir))
        Assert.Equal(20.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(0.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))
    End Sub

    <Fact>
    Public Sub GoodsIn_ConsignmentTransferReceipt_MovesTransitStockToBranch()
        Dim dir = MakePostingCompany()
        UseBranches(dir)
        ' CsgnFrom and CsgnList turn the receipt into a consignment transfer, CT201. It takes 10
        ' out of the TRNST area (0 − 10 = −10) and into A2 (4 + 10 = 14).
        Assert.Equal("CT201", Post(GoodsInDX(";CsgnFrom=A1;CsgnList=A2"), "GI", dir))
        Assert.Contains("CT201", LogText(dir))
        Assert.Equal(-10.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'TRNST'"))
        Assert.Equal(14.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A2'"))
        Assert.Equal("CT", Cell(dir, "PBS.Mdb", "Select TrnType from StkTrans where ID = 'CT201'"))
    End Sub

    <Fact>
    Public Sub GoodsImport_AddsStockAtLandedCost()
        Dim dir = MakePostingCompany()
        ' Landed cost: 20 in stock at 10 (200) plus 5 received at 16 (80) is 280 over 25 units, an
        ' average of 11.2. FOBTotal 70 goes to the supplier's FOBValMtd.
        Dim dx = PostingData.Dx("SuppCode=S1;BillTo=S1;Name=First Supplier;InvNo=IMP9;DueDate=" & TodayText & ";PbsDate=" & TodayText & ";BatchID=0;Total=80;Duty=5;FOBTotal=70;ExRate=1",
                               "UID=0;Part=P2;StoredPart=P2;Supp=5;Price=16;FOB=14;Duty=1;Nett=80;Desc=Disc rotor")
        Assert.Equal("GI201", Post(dx, "GIM", dir))
        Assert.Equal(25.0, Num(dir, "Select InStkQty from Product where Part = 'P2'"))
        Assert.Equal(11.2, Num(dir, "Select AveCost from Product where Part = 'P2'"), 6)
        Assert.Equal(70.0, Num(dir, "Select FOBValMtd from Supplier where SuppCode = 'S1'"))
    End Sub

    <Fact>
    Public Sub ReturnToSupplier_TakesStockAndCreditsSupplier()
        Dim dir = MakePostingCompany()
        ' Negative quantities return 4 of P1 (10 − 4 = 6) and credit the supplier −22. The ID
        ' comes from the goods-in counter, while RfcNo moves from 900 to 901.
        Dim dx = PostingData.Dx("SuppCode=S1;BillTo=S1;Name=First Supplier;InvNo=RET1;RFCNo=;DueDate=" & TodayText & ";BatchID=0;PBSUser=tester;SubTotal=-20;SalesTax=-2;Total=-22",
                               "UID=0;Part=P1;Desc=Brake pad;Ord=-4;Supp=-4;PreTax=5;Nett=-20")
        Assert.Equal("GI201", Post(dx, "RFC", dir))
        Assert.Equal(6.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(-22.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))
        Assert.Equal(901.0, Num(dir, "Select RfcNo from Info"))
    End Sub

    <Fact>
    Public Sub Invoice_CreditAndConsignmentTransfer()
        Dim dir = MakePostingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET RewardPointsperDollar = 1; UPDATE Customer SET Rewards = -1, LoyaltyPoints = 100;")
        Dim credit = InvoiceDX("P1", 2, 9).Replace("~_I~_", "~_C~_")
        Assert.Equal("IE501", Post(credit, "IE", dir))
        Assert.Equal(12.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(-19.8, Num(dir, "Select Total from Customer where CustCode = 'C1'"), 6)
        Assert.Equal(80.0, Num(dir, "Select LoyaltyPoints from Customer where CustCode = 'C1'"))

        UseBranches(dir)
        ' InvType X moves 3 of P1 between branches: A1 goes 6 − 3 = 3 and A2 goes 4 + 3 = 7. It is
        ' numbered from TransferNo 700.
        Dim transfer = PostingData.Dx("ID=IE;CustCode=A2;BillTo=A2;Name=Branch two;InvType=X;CsgnFrom=A1;CsgnIE=A1;CsgnList=A2;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";EntryDate=" & TodayText & ";Paymethod=0;Account=1;AdjustStock=1;BatchID=0;Total=0",
                                     "Lne=1;UID=0;ApplyUID=0;Part=P1;Desc=Brake pad;Ord=3;Supp=3;BOrd=0;RefPrice=9;Price=9;Nett=27;TaxCode=G;UnitCost=4")
        Assert.Equal("CG701", Post(transfer, "IE", dir))
        Assert.Equal(3.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Assert.Equal(7.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A2'"))

        ' A transfer that clears a linked order leaves the area's job-order quantity out of its free stock.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET CsgnTfrCO = -1; UPDATE ProdCsgn SET JCOrdQty = 1 WHERE Area = 'A1';")
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO StkTrans (UID, ID, TrnType, Part, Ord, Price) VALUES (7, 'CO5', 'CO', 'P1', 2, 9);")
        Assert.Equal("CG702", Post(transfer.Replace("~|1~_0~_", "~|1~_7~_"), "IE", dir))
        Assert.Equal(-1.0, Num(dir, "Select LocalQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))

        ' A sale in an area that holds no row for the part records no area stock.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "INSERT INTO CsgnArea (Area, Name) VALUES ('A15', 'Branch new');")
        Dim areaSale = PostingData.Dx("ID=IE;CustCode=C1;BillTo=C1;Name=First Customer;InvType=I;CsgnIE=A15;CsgnList=A15;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";EntryDate=" & TodayText & ";Paymethod=0;Account=1;AdjustStock=0;BatchID=0;Total=9.9",
                                     "Lne=1;UID=0;ApplyUID=0;Part=P1;Desc=Brake pad;Ord=1;Supp=1;BOrd=0;RefPrice=9;Price=9;Nett=9;TaxCode=G;UnitCost=4")
        Assert.Equal("IE1001", Post(areaSale, "IE", dir))
        Assert.Equal(0.0, Num(dir, "Select WHQty from StkTrans where ID = 'IE1001'"))
    End Sub

    <Fact>
    Public Sub Invoice_AutoKit_BuildsTheKitFromItsComponents()
        Dim dir = MakePostingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Info SET AutoKit = -1;")
        ' AdjustStock is set to 0 and AutoKit is on. Selling one K1 builds it from 2 P1 (10 − 2 =
        ' 8) and 1 P2 (20 − 1 = 19), giving K1 a stock value of 2 × 4 + 1 × 10 = 18.
        Assert.Equal("IE1001", Post(InvoiceDX("K1", 1, 60).Replace("~_0~_1~_1~_0~_", "~_0~_1~_0~_0~_"), "IE", dir))
        Assert.Equal(8.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(19.0, Num(dir, "Select InStkQty from Product where Part = 'P2'"))
        Assert.Equal(18.0, Num(dir, "Select InStkVal from Product where Part = 'K1'"))
    End Sub

    <Fact>
    Public Sub BatchCustomerInvoice_ChargesCustomer()
        Dim dir = MakePostingCompany()
        ' A header-only dx: the batch invoice has no line table and charges the customer the 165
        ' total.
        Dim dx = PostingData.Dx("CustCode=C1;BillTo=C1;Name=First Customer;Date=" & TodayText & ";DueDate=" & TodayText & ";PbsDate=" & TodayText & ";PBSUser=tester;Parts=100;Labour=50;SubTotal=150;GST=15;Total=165")
        Assert.Equal("IE1001", Post(dx, "CI", dir))
        Assert.Equal("BCI", Cell(dir, "PBS.Mdb", "Select EnteredFrom from PbsTrans where ID = 'IE1001'"))
        Assert.Equal(165.0, Num(dir, "Select Total from Customer where CustCode = 'C1'"))
        Assert.Contains("IE1001", LogText(dir))
        ' Per-area numbering with an area that is not on file takes no number 0.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET CsgnInvoiceNumbers = -1;")
        ' Adds a CsgnIE column holding an area that is not on file; with per-area numbering on,
        ' the post must be refused instead of taking number 0.
        Assert.StartsWith("!", Post(dx.Replace("~_Total", "~_CsgnIE~_Total").Replace("~_165", "~_ZZ~_165"), "CI", dir))
    End Sub

    <Fact>
    Public Sub PointOfSale_InvoiceSuspendAndQuote()
        Dim dir = MakePostingCompany()
        ' QOIType is the last header field, so appending I, S or Q chooses an invoice (IE1001), a
        ' suspended order (CO301 from PackSlipNo) or a quote (QT401 from QuoteNo).
        Dim head = "InvType=I;CustCode=C1;BillTo=C1;Name=First Customer;BatchID=0;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";EntryDate=" & TodayText & ";UserID=tester;SubTotal=25;SalesTax=2.5;Total=27.5;InvPaid=27.5;PayMethod=1;Deposit=0;QOIType="
        Dim line = "Part=P2;Desc=Disc rotor;Disc=0;Ord=1;Supp=1;UnitCost=10;Price=25;RefPrice=25;Nett=25;TaxCode=G"
        Assert.Equal("IE1001", Post(PostingData.Dx(head & "I", line), "POS", dir))
        Assert.Equal(19.0, Num(dir, "Select InStkQty from Product where Part = 'P2'"))
        Assert.Equal("CO301", Post(PostingData.Dx(head & "S", line), "POS", dir))
        Assert.Equal("QT401", Post(PostingData.Dx(head & "Q", line), "POS", dir))
        Assert.Equal(2.0, Num(dir, "Select Count(*) from StkTrans where ID in ('CO301', 'QT401')", "PBO.Mdb"))
    End Sub

    <Fact>
    Public Sub CustomerOrder_OrdersQuotesAndDropsAnEmptiedOrder()
        Dim dir = MakePostingCompany()
        ' Ordering 2 of P2 raises its CustOrdQty to 2; the quote takes the next number from
        ' QuoteNo.
        Assert.Equal("CO301", Post(OrderDX("O"), "CO", dir))
        Assert.Equal(2.0, Num(dir, "Select CustOrdQty from Product where Part = 'P2'"))
        Assert.Equal("QT401", Post(OrderDX("Q"), "CO", dir))

        Dim lineUID = Num(dir, "Select UID from StkTrans where ID = 'CO301'", "PBO.Mdb")
        ' A recall whose DeletedRows lists the only line, and whose line table has names but no
        ' rows. The test expects the order quantity back to 0 and the emptied order's header gone
        ' from PBO.
        Dim recall = PostingData.Dx("ID=CO301;PackSlipNo=301;Recall=R;QOType=O;CustCode=C1;BillTo=C1;UserID=tester;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";BatchID=0;DeletedRows=" & lineUID) & "~~UID~_Part"
        Assert.Equal("CO301", Post(recall, "CO", dir))
        Assert.Equal(0.0, Num(dir, "Select CustOrdQty from Product where Part = 'P2'"))
        Assert.Null(Cell(dir, "PBO.Mdb", "Select ID from PbsTrans where ID = 'CO301'"))
        ' A deleted line with no FromArea comes off the order's area, not the area of the line before it.
        UseBranches(dir)
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE ProdCsgn SET CustOrdQty = 3;")
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO PbsTrans (ID, CustCode) VALUES ('CO9', 'C1');" &
            "INSERT INTO StkTrans (UID, ID, TrnType, Part, Ord, Price, FromArea) VALUES (71, 'CO9', 'CO', 'P1', 1, 9, 'A1'), (72, 'CO9', 'CO', 'P1', 2, 9, '');")
        Post(PostingData.Dx("ID=CO9;PackSlipNo=9;Recall=R;QOType=O;CustCode=C1;BillTo=C1;UserID=tester;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";BatchID=0;CsgnList=A2;DeletedRows=71,72") & "~~UID~_Part", "CO", dir)
        Assert.Equal(1.0, Num(dir, "Select CustOrdQty from ProdCsgn where Part = 'P1' and Area = 'A2'"))
    End Sub

    <Fact>
    Public Sub DeleteCustomerOrder_ReversesOrderQuantityAndValue()
        Dim dir = MakePostingCompany()
        Assert.Equal("CO301", Post(OrderDX("O"), "CO", dir))
        ' For a delete the dx is just the order ID.
        Assert.Equal("CO301", Post("CO301", "COX", dir))
        Assert.Equal(0.0, Num(dir, "Select CustOrdQty from Product where Part = 'P2'"))
        Assert.Equal(0.0, Num(dir, "Select CustOrdVal from Product where Part = 'P2'"))
        ' The order's COInv row is kept but marked DEL.
        Assert.Equal("DEL", Cell(dir, "PBS.Mdb", "Select Status from COInv where PackSlip = '301' and Part = 'P2'"))
        Assert.Null(Cell(dir, "PBO.Mdb", "Select ID from PbsTrans where ID = 'CO301'"))
        ' A suspended order's line is counted in the JC totals, and comes off them.
        Assert.Equal("CO302", Post(OrderDX("O"), "CO", dir))
        ' Marks the new order suspended and moves its quantity and value into the JC totals.
        ' Deleting it must bring JCOrdQty from 2 to 0 and leave CustOrdQty at 0.
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "UPDATE StkTrans SET Suspended = -1 WHERE ID = 'CO302';")
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET CustOrdQty = 0, CustOrdVal = 0, JCOrdQty = 2, JCOrdVal = 50 WHERE Part = 'P2';")
        Assert.Equal("CO302", Post("CO302", "COX", dir))
        Assert.Equal({0.0, 0.0}, {Num(dir, "Select CustOrdQty from Product where Part = 'P2'"), Num(dir, "Select JCOrdQty from Product where Part = 'P2'")})
    End Sub

    <Fact>
    Public Sub SupplierOrder_OrdersAndDropsAnEmptiedOrder()
        Dim dir = MakePostingCompany()
        ' SuppOrdNo 600 makes the first supplier order SO601, and ordering 8 raises P1's
        ' SuppOrdQty to 8.
        Assert.Equal("SO601", Post(SupplierOrderDX(), "SO", dir))
        Assert.Equal(8.0, Num(dir, "Select SuppOrdQty from Product where Part = 'P1'"))

        Dim lineUID = Num(dir, "Select UID from StkTrans where ID = 'SO601'", "PBO.Mdb")
        ' Recalling with the only line deleted returns SuppOrdQty to 0 and removes the header.
        Dim recall = PostingData.Dx("ID=SO601;SupplierOrdNo=601;Recall=R;SuppCode=S1;BillTo=S1;PBSUser=tester;PbsDate=" & TodayText & ";ShipDate=" & TodayText & ";BatchID=0;DeletedRows=" & lineUID) & "~~UID~_Part"
        Assert.Equal("SO601", Post(recall, "SO", dir))
        Assert.Equal(0.0, Num(dir, "Select SuppOrdQty from Product where Part = 'P1'"))
        Assert.Null(Cell(dir, "PBO.Mdb", "Select ID from PbsTrans where ID = 'SO601'"))
        ' A part not on file and a misc line are ordered; a recalled misc line takes its new quantity.
        Dim head = "SuppCode=S1;BillTo=S1;PBSUser=tester;PbsDate=" & TodayText & ";ShipDate=" & TodayText & ";BatchID=0;"
        ' Both a part not in Product and a line with an empty part are stored as order lines.
        Assert.Equal("SO602", Post(PostingData.Dx(head & "ID=;UID=0", "UID=0;Part=P9;Desc=Not on file;Ord=3;Price=5;Nett=15", "UID=0;Part=;Desc=Courier;Ord=1;Price=5;Nett=5"), "SO", dir))
        Assert.Equal(3.0, Num(dir, "Select Ord from StkTrans where ID = 'SO602' and Part = 'P9'", "PBO.Mdb"))
        Dim misc = Num(dir, "Select UID from StkTrans where ID = 'SO602' and [Desc] = 'Courier'", "PBO.Mdb")
        ' The recall names the misc line by UID, so its Ord is rewritten to 2 rather than a new
        ' line being added.
        Assert.Equal("SO602", Post(PostingData.Dx(head & "ID=SO602;SupplierOrdNo=602;Recall=R", "UID=" & misc & ";Part=;Desc=Courier;Ord=2;Price=5;Nett=10"), "SO", dir))
        Assert.Equal(2.0, Num(dir, "Select Ord from StkTrans where UID = " & misc, "PBO.Mdb"))
    End Sub

    <Fact>
    Public Sub DeleteSupplierOrder_ReversesOrderAndMarksOrderLines()
        Dim dir = MakePostingCompany()
        Assert.Equal("SO601", Post(SupplierOrderDX(), "SO", dir))
        Assert.Equal("SO601", Post("SO601", "SOX", dir))
        Assert.Equal(0.0, Num(dir, "Select SuppOrdQty from Product where Part = 'P1'"))
        ' The order's SOInv row is kept and marked DEL.
        Assert.Equal("DEL", Cell(dir, "PBS.Mdb", "Select Status from SOInv where OrderNumber = '601' and Part = 'P1'"))
        Assert.Null(Cell(dir, "PBO.Mdb", "Select ID from PbsTrans where ID = 'SO601'"))
        ' A branch order whose part has since left Product is still deleted.
        UseBranches(dir)
        ' Inserts a CsgnList of A1 into the header; once P1 leaves Product, the delete must still
        ' take A1's SuppOrdQty back to 0.
        Assert.Equal("SO602", Post(SupplierOrderDX().Replace("~_Reference~_", "~_CsgnList~_Reference~_").Replace("~_R1~_", "~_A1~_R1~_"), "SO", dir))
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "DELETE FROM Product WHERE Part = 'P1';")
        Assert.Equal("SO602", Post("SO602", "SOX", dir))
        Assert.Equal(0.0, Num(dir, "Select SuppOrdQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
    End Sub

    <Fact>
    Public Sub CustomerReceipt_PaysTheInvoice()
        Dim dir = MakePostingCompany()
        ' The invoice is 3 at 9, 29.7 with tax. The receipt applies all of it, so the invoice's
        ' Unpaid and the customer's balance both reach 0.
        Post(InvoiceDX("P1", 3, 9), "IE", dir)
        Dim uid = Num(dir, "Select UID from PbsTrans where ID = 'IE1001'")
        Dim dx = PostingData.Dx("CustCode=C1;BillTo=C1;Name=First Customer;Date=" & TodayText & ";DueDate=" & TodayText & ";PbsDate=" & TodayText & ";PBSUser=tester;BatchID=0;Discount=0;Received=29.7;Reference=chq 5;PmtType=Q",
                               "UID=" & uid & ";Amount=29.7;Apply=29.7")
        Assert.Equal("CR202", Post(dx, "CR", dir))
        Assert.Equal(0.0, Num(dir, "Select Unpaid from PbsTrans where ID = 'IE1001'"))
        Assert.Equal(0.0, Num(dir, "Select Total from Customer where CustCode = 'C1'"), 6)
        Assert.Contains("CR202", LogText(dir))
        ' A credit line after an invoice line applies nothing more; an exempt customer's credit is tax free.
        Post(InvoiceDX("P1", 1, 9), "IE", dir)
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET GSTExempt = -1 WHERE CustCode = 'C1';")
        uid = Num(dir, "Select UID from PbsTrans where ID = 'IE1002'")
        Post(PostingData.Dx("CustCode=C1;BillTo=C1;Name=First Customer;Date=" & TodayText & ";DueDate=" & TodayText & ";PbsDate=" & TodayText & ";PBSUser=tester;BatchID=0;Discount=0;Received=9.9;Reference=chq 6;PmtType=Q",
                            "UID=" & uid & ";Amount=9.9;Apply=9.9", "UID=0;Amount=5;Apply=5"), "CR", dir)
        Assert.Equal(9.9, Num(dir, "Select Apply0 from PbsTrans where TrnType = 'CR' order by UID desc"), 6)
        Assert.Equal(5.0, Num(dir, "Select TaxF from PbsTrans where ID = 'IE501'"))
    End Sub

    <Fact>
    Public Sub SupplierPayment_PaysTheGoodsIn()
        Dim dir = MakePostingCompany()
        Post(GoodsInDX(), "GI", dir)
        ' The payment line names the goods-in by its PbsTrans UID and applies the full 55.
        Dim uid = Num(dir, "Select UID from PbsTrans where ID = 'GI201'")
        Dim pay = "SuppCode=S1;BillTo=S1;Name=First Supplier;Date=" & TodayText & ";PbsDate=" & TodayText & ";PbsUser=tester;BatchID=0;Discount=0;Received=55;Reference=chq 9;Presented=0"
        Dim dx = PostingData.Dx(pay, "UID=" & uid & ";Amount=55;InvNo=INV77;Apply=55")
        Assert.Equal("SP202", Post(dx, "SP", dir))
        Assert.Equal(0.0, Num(dir, "Select Unpaid from PbsTrans where ID = 'GI201'"))
        Assert.Equal(0.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))

        ' With the transactions kept in PBO, a payment sent again with the same batch is still refused.
        dir = MakePostingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET Activated999 = -1;")
        Post(GoodsInDX(), "GI", dir)
        dx = PostingData.Dx(pay.Replace("BatchID=0", "BatchID=9"), "UID=" & Num(dir, "Select UID from PbsTrans where ID = 'GI201'", "PBO.Mdb") & ";Amount=55;InvNo=INV77;Apply=55")
        Assert.Equal("SP202", Post(dx, "SP", dir))
        Assert.StartsWith("!Duplicate", Post(dx, "SP", dir))
    End Sub

    <Fact>
    Public Sub BatchSupplierInvoices_OneRowPerLine()
        Dim dir = MakePostingCompany()
        ' Each line becomes its own PbsTrans row under one ID: 110 + 55 puts 165 on the supplier.
        Dim dx = PostingData.Dx("SuppCode=S1;BillTo=S1;Name=First Supplier;PbsDate=" & TodayText & ";PbsUser=tester",
                               "UID=0;Amount=110;InvNo=B1;Date=" & TodayText & ";DueDate=" & TodayText & ";GST=10;Details=Rent",
                               "UID=0;Amount=55;InvNo=B2;Date=" & TodayText & ";DueDate=" & TodayText & ";GST=5;Details=Power")
        Assert.Equal("GI201", Post(dx, "SI", dir))
        Assert.Equal(2.0, Num(dir, "Select Count(*) from PbsTrans where ID = 'GI201'"))
        Assert.Equal(165.0, Num(dir, "Select Total from Supplier where SuppCode = 'S1'"))
        ' A line due four or more months back is aged with the ninety days and the 120 days.
        Dim old = Format(Today.AddMonths(-5), "dd/MM/yyyy")
        Assert.Equal("GI202", Post(PostingData.Dx("SuppCode=S1;BillTo=S1;Name=First Supplier;PbsDate=" & TodayText & ";PbsUser=tester",
                                                 "UID=0;Amount=22;InvNo=B3;Date=" & old & ";DueDate=" & old & ";GST=2;Details=Old"), "SI", dir))
        Assert.Equal(22.0, Num(dir, "Select NinetyDays from Supplier where SuppCode = 'S1'"))
        Assert.Equal(22.0, Num(dir, "Select [120Days] from Supplier where SuppCode = 'S1'"))
    End Sub

    <Fact>
    Public Sub Stocktake_SetsCountedQuantities()
        Dim dir = MakePostingCompany()
        ' A stocktake sets counted quantities and replies with the bare batch number. P1 becomes
        ' 7; P2 goes from 20 to 22, and its StkTrans row records Supp 2.
        Dim dx = PostingData.Dx("PbsDate=" & TodayText & ";Comment=Count;Status=;PbsUser=tester", "Part=P1;Qty=7", "Part=P2;Qty=22")
        Assert.Equal("201", Post(dx, "ST", dir))
        Assert.Equal(7.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(2.0, Num(dir, "Select Supp from StkTrans where TrnType = 'ST' and Part = 'P2'"))
        ' An add-to-stock batch with location syncing adds the counted qty to the location too.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET SyncLocationQty = -1; UPDATE Product SET Location = 'L1';" &
            "INSERT INTO ProdLcn (Part, CsgnArea, Location, InStkQty) VALUES ('P1', '', 'L1', 7);")
        Assert.Equal("202", Post(PostingData.Dx("PbsDate=" & TodayText & ";Comment=Count;Status=T;PbsUser=tester", "Part=P1;Qty=3"), "ST", dir))
        Assert.Equal(10.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(10.0, Num(dir, "Select Sum(InStkQty) from ProdLcn where Part = 'P1' and Location = 'L1'"))
    End Sub

    <Fact>
    Public Sub KitManufactureAndJobCosting()
        Dim dir = MakePostingCompany()
        ' Making 2 of K1 uses 2 × 2 = 4 P1 (10 → 6) and 2 P2 (20 → 18). The job card for 3 kits
        ' then commits 3 × 2 = 6 P1 to JCOrdQty without taking stock.
        Dim head = "KitPart=;JobNo=;DueDate=" & TodayText & ";PbsDate=" & TodayText & ";PBSUser=tester;CustCode=C1;TransactionType="
        Assert.Equal("KM201", Post(PostingData.Dx(head & "KM", "Part=K1;Qty=2;Lne=1"), "KM", dir))
        Assert.Equal(2.0, Num(dir, "Select InStkQty from Product where Part = 'K1'"))
        Assert.Equal(18.0, Num(dir, "Select InStkQty from Product where Part = 'P2'"))
        Assert.Equal("JC801", Post(PostingData.Dx(head & "JC", "Part=K1;Qty=3;Lne=1"), "JC", dir))
        Assert.Equal(6.0, Num(dir, "Select JCOrdQty from Product where Part = 'P1'"))
        Assert.Equal(6.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        ' A job card of one kit's components commits them without taking stock; reposting a line backs out its stored quantity.
        Dim jc = "KitPart=K1;KitQty=1;UID=0;DueDate=" & TodayText & ";PbsDate=" & TodayText & ";PBSUser=tester;CustCode=C1;TransactionType=JC"
        Assert.Equal("JC802", Post(PostingData.Dx(jc, "Part=P2;Qty=2;UID=0"), "JC", dir))
        Assert.Equal(18.0, Num(dir, "Select InStkQty from Product where Part = 'P2'"))
        Dim kitRow = Num(dir, "Select UID from StkTrans where ID = 'JC802' and Part = 'K1'")
        Dim line = Num(dir, "Select UID from StkTrans where ID = 'JC802' and Part = 'P2'")
        Assert.Equal("JC802", Post(PostingData.Dx(jc.Replace("UID=0", "UID=" & kitRow), "Part=P2;Qty=5;UID=" & line), "JC", dir))
        Assert.Equal(8.0, Num(dir, "Select JCOrdQty from Product where Part = 'P2'"))

        ' With branches the components come out of the branch, and each keeps its own all-branch total.
        dir = MakePostingCompany()
        UseBranches(dir)
        Assert.Equal("KM201", Post(PostingData.Dx("CsgnList=A1;" & head & "KM", "Part=K1;Qty=2;Lne=1"), "KM", dir))
        Assert.Equal(2.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Assert.Equal(6.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
        ' A deleted job card line is backed out of the branch it was committed in.
        Assert.Equal("JC801", Post(PostingData.Dx("CsgnList=A1;" & jc, "Part=P1;Qty=2;UID=0"), "JC", dir))
        Dim gone = Num(dir, "Select UID from StkTrans where ID = 'JC801' and Part = 'P1'")
        ' The new card is for A2, yet deleting JC801's line must release A1's commitment of 2,
        ' bringing it to 0.
        Assert.Equal("JC802", Post(PostingData.Dx("CsgnList=A2;DeletedRows=" & gone & ";" & jc, "Part=P2;Qty=1;UID=0"), "JC", dir))
        Assert.Equal(0.0, Num(dir, "Select JCOrdQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
    End Sub

    <Fact>
    Public Sub BranchTransfer_PickTransitAndDirect()
        Dim dir = MakePostingCompany()
        UseBranches(dir)
        ' R reserves stock without moving it: 2 committed at A1 and 2 on order at A2. T moves 2
        ' from A1 into TRNST. F moves 2 straight from A1 (4 → 2) to A2 (4 → 6). TransferNo 700
        ' numbers the transfers.
        Assert.Equal("BT701", Post(TransferDX("R"), "BT", dir))
        Assert.Equal(2.0, Num(dir, "Select JCOrdQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Assert.Equal(2.0, Num(dir, "Select SuppOrdQty from ProdCsgn where Part = 'P1' and Area = 'A2'"))
        Assert.Equal("BT702", Post(TransferDX("T"), "BT", dir))
        Assert.Equal(2.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'TRNST'"))
        Assert.Equal("BT703", Post(TransferDX("F"), "BT", dir))
        Assert.Equal(2.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Assert.Equal(6.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A2'"))
    End Sub

    <Fact>
    Public Sub DeleteBranchTransfer_PutsStockBack()
        Dim dir = MakePostingCompany()
        UseBranches(dir)
        ' Deleting the in-transit transfer puts A1 back to 6, clears TRNST and removes the header.
        Assert.Equal("BT701", Post(TransferDX("T"), "BT", dir))
        Assert.Equal("BT701", Post("BT701", "BTX", dir))
        Assert.Equal(6.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Assert.Equal(0.0, Num(dir, "Select InStkQty from ProdCsgn where Part = 'P1' and Area = 'TRNST'"))
        Assert.Null(Cell(dir, "PBS.Mdb", "Select ID from PbsTrans where ID = 'BT701'"))
    End Sub

    <Fact>
    Public Sub Refused_EmptyLockedDuplicateAndOutOfPeriod()
        Dim dir = MakePostingCompany()
        ' An empty dx and a header-only dx are both refused. The current folder must be what it
        ' was before, even though posting changes it.
        Assert.StartsWith("!", Post("", "IE", dir))
        Dim here = CurDir()
        Assert.StartsWith("!", Post(PostingData.Dx("ID=IE;CustCode=C1"), "IE", dir))
        Assert.Equal(here, CurDir())

        Dim web As New DraleRex.DraleRex
        Assert.Equal("Success", web.LockDatabase(dir, "LOCKWRITE", "EOM", 300))
        Assert.StartsWith("!Server Lock", Post(InvoiceDX("P1", 1, 9), "IE", dir))
        web.UnLockDatabase(dir)

        ' BatchID B7 makes the invoice a batch; sending the same batch again is refused as a
        ' duplicate.
        Dim batch = InvoiceDX("P1", 1, 9).Replace("~_0~_1~_1~_0~_", "~_0~_1~_1~_B7~_")
        Assert.Equal("IE1001", Post(batch, "IE", dir))
        Assert.StartsWith("!Duplicate", Post(batch, "IE", dir))

        ' A date two months back is refused by the server date check, and stock stays at 9 from
        ' IE1001's single sale.
        Dim past = Format(Today.AddMonths(-2), "dd/MM/yyyy")
        Assert.StartsWith("!Server Date", Post(InvoiceDX("P1", 1, 9).Replace(TodayText, past), "IE", dir))
        Assert.Equal(9.0, Num(dir, "Select InStkQty from Product where Part = 'P1'"))
    End Sub

    <Fact>
    Public Sub UpdateCustomerOrderDX_TaxesFreightOnceAndEachLineAtItsCodesRate_AndKeepsTheAreaOrderValue()
        Dim dir = MakePostingCompany()
        ' The A2 row with slip 99 is another order's invoice line, which the edit must leave
        ' untouched.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Info SET CsgnYN = -1, CsgnWH = 'A1'; UPDATE Product SET TaxCode = 'G'; INSERT INTO COInv (CustCode, PackSlip, Part) VALUES ('A2', '99', 'P9');")
        Dim head = "UID=0;CustCode=C1;BillTo=C1;PackSlip=;OrderNo=77;Status=O;UserID=tester;SalesMan=;Freight=5;Area=A1;DueDate=" & TodayText & ";Reference=;Courier=;ConNote=;Cartons=;Weight=;Message=;DelName=;DelAd1=;DelAd2=;DelAd3=;" &
            "Paid=0;Tendered=0;Change=0;InvoicedBy=;PackedBy=;CheckedBy=;CashDiscRate=;CashDiscAmount=;CommRate=;CommAmount=;PayDays=;PayDate=;DeptCode=;GLCode="
        ' P1 is 2 at 40 = 80. The Replaces make P2 8 at 10 = 80 (Ord and Supp both 8).
        Dim line = "RecordCount=0;Part=P1;RefPart=;Description=Brake pad;Status=ORD;Ord=2;Supp=2;RefPrice=40;Disc=;Price=40;UID="
        ' getFunction is given only three values here, not the page's 13 slots.
        Dim order = Function(slip As String, uid1 As String, uid2 As String) New DraleRex.DraleRex().getFunction({"updatecustomerorderdx",
            PostingData.Dx(head.Replace("PackSlip=", "PackSlip=" & slip), line & uid1, line.Replace("P1", "P2").Replace("=2", "=8").Replace("=40", "=10") & uid2), dir})
        ' The reply is the bare slip number: PackSlipNo 300 gives 301. Tax is (80 + 80 + freight
        ' 5) × 10% = 16.5, for a total of 181.5.
        Assert.Equal("301", order("", "", ""))
        Assert.Equal(16.5, Num(dir, "Select GST from PbsTrans where ID = 'CO301'", "PBO.Mdb"), 6)
        Assert.Equal(181.5, Num(dir, "Select Total from PbsTrans where ID = 'CO301'", "PBO.Mdb"), 6)
        Assert.Equal(80.0, Num(dir, "Select CustOrdVal from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        Dim uid = Function(p As String) Num(dir, "Select UID from StkTrans where ID = 'CO301' and Part = '" & p & "'", "PBO.Mdb").ToString()
        ' Editing with slip 301 and the stored line UIDs must leave A1's order value at 80, not
        ' add another 80.
        Assert.Equal("301", order("301", uid("P1"), uid("P2")))
        Assert.Equal(80.0, Num(dir, "Select CustOrdVal from ProdCsgn where Part = 'P1' and Area = 'A1'"))
        ' The edit rewrites the order's own invoice lines and no other.
        Dim coinv = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select CustCode & ' ' & PackSlip & ' ' & Part from COInv order by CustCode, Part")
        Dim lines As New List(Of String)
        While Not coinv.EOF
            lines.Add(coinv.Fields(0).Value)
            coinv.MoveNext()
        End While
        Assert.Equal({"A2 99 P9", "C1 301 P1", "C1 301 P2"}, lines)
        ' a line of tax code F is taxed at that code's rate: 80 at 5%, 80 at 10% and freight of 5 at 10%
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PBSInfo SET TaxRateF = 5; UPDATE Product SET TaxCode = 'F' WHERE Part = 'P1';")
        ' Now P1's 80 is taxed at F's 5% (4), P2's 80 at 10% (8) and the freight of 5 at 10%
        ' (0.5), for 12.5.
        Assert.Equal("302", order("", "", ""))
        Assert.Equal(12.5, Num(dir, "Select GST from PbsTrans where ID = 'CO302'", "PBO.Mdb"), 6)
    End Sub

    <Fact>
    Public Sub DeleteOrderLines_KeepsTheLineOfAPaidOrder()
        Dim dir = MakePostingCompany()
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO PbsTrans (ID, Paid, Total) VALUES ('CO5', 10, 88);" &
            "INSERT INTO StkTrans (UID, ID, TrnType, Part, Ord, Price) VALUES (7, 'CO5', 'CO', 'P1', 2, 40);")
        Assert.Equal("Success", New DraleRex.DraleRex().getFunction({"deleteorderlinesdx", "7", dir}))
        Assert.Equal(7.0, Num(dir, "Select UID from StkTrans where ID = 'CO5'", "PBO.Mdb"))
    End Sub
End Class
