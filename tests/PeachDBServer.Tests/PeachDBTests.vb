Imports System.IO

Public Class PeachDBTests
    ''' <summary>A company folder with settings rows, customers C1 (special price 7.50 on P1) and C2 (level B), two products.</summary>
    Private Shared Function MakePricedCompany() As String
        ' The helper builds three databases from their SQL scripts: PBS, PBO and Online.
        Dim dir = MakeCompany("PBS", "PBO", "Online")
        ' The order test expects a C1.XCO file to be written into this Store folder.
        Directory.CreateDirectory(Path.Combine(dir, "Store"))
        RunSqlite(Path.Combine(dir, "PBS.Mdb"),
            "INSERT INTO Info (Name, PbsDate, PackSlipNo, RecBatchNo) VALUES ('Test Traders', '2024-01-31 00:00:00', 100, 50);" &
            "INSERT INTO PBSInfo (TaxRateG, GSTIncPrice) VALUES (10, 0);" &
            "INSERT INTO Customer (CustCode, Name, PriceLvl) VALUES ('C1', 'First Customer', 'A'), ('C2', 'Second Customer', 'B');" &
            "INSERT INTO CustPrce (CustCode, Part, Price) VALUES ('C1', 'P1', 7.5);" &
            "INSERT INTO Product (Part, Descr, BarCode, InStkQty, CustOrdQty, AveCost, Price1, Price2, TaxCode) VALUES" &
            " ('P1', 'Brake pad', '9300001', 10, 0, 4, 9, 8.5, 'G'), ('P2', 'Air filter', '9300002', 5, 1, 3, 12, 11, 'G');")
        Return dir
    End Function

    ''' <summary>The company folder as the code reads locations (backslashes; MONO_IOMAP maps them).</summary>
    Private Shared Function Location(dir As String) As String
        Return dir.Replace("/", "\")
    End Function

    Private Shared Function StatusRequest() As DataSet
        Dim ds As New DataSet
        Dim t = ds.Tables.Add("Items")
        For Each c In {"Barcode", "Part", "Ord", "Price", "Disc", "Description", "Available", "RefPrice", "InStkQty"}
            t.Columns.Add(c)
        Next
        ' Only Barcode, Part and Ord are given, so every later column of the request row starts as
        ' DBNull.
        t.Rows.Add("9300001", "", "1")
        Return ds
    End Function

    <Fact>
    Public Sub GetProductStatusDS_PricesBarcodeForCustomerWithAndWithoutSpecialPrice()
        Dim dir = MakePricedCompany()
        Dim withBlankRow = StatusRequest()
        ' The blank row follows a barcode that matches, so it checks that nothing carries over
        ' from the row before.
        withBlankRow.Tables(0).Rows.Add("", "", "1")
        Dim special = New PeachDBServer.PeachDB().GetProductStatusDS(withBlankRow, "", "C1", Location(dir))
        Dim level = New PeachDBServer.PeachDB().GetProductStatusDS(StatusRequest(), "", "C2", Location(dir))
        ' C1's special price of 7.5 from CustPrce is answered as text with two decimals, and the
        ' Part is filled in from the barcode.
        Assert.Equal("7.50", special.Tables(0).Rows(0)("Price"))
        Assert.Equal("P1", special.Tables(0).Rows(0)("Part"))
        ' C2 is on price level B, so it gets P1's Price2 of 8.5.
        Assert.Equal("8.50", level.Tables(0).Rows(0)("Price"))
        ' RefPrice is P1's Price1 of 9, whatever the customer's level.
        Assert.Equal("9.00", level.Tables(0).Rows(0)("RefPrice"))
        ' This is P1's InStkQty of 10, with nothing on customer order.
        Assert.Equal("10", level.Tables(0).Rows(0)("Available"))
        ' a row with neither barcode nor part is not the product sought on the row before
        Assert.Equal("Not Found", special.Tables(0).Rows(1)("Description"))
    End Sub

    <Fact>
    Public Sub GetProductStatusDS_UnknownCustomer_AnswersCustomerNotFound()
        Dim ds = New PeachDBServer.PeachDB().GetProductStatusDS(StatusRequest(), "", "NOPE", Location(MakePricedCompany()))
        Assert.Equal("!CustomerNotFound", ds.DataSetName)
        ' When the customer is not known, the answer carries the !CustomerNotFound name and no row
        ' is priced.
        Assert.True(IsDBNull(ds.Tables(0).Rows(0)("Price")))
    End Sub

    ''' <summary>An order for C1 as the importers hand it over (Total 0: the server works out GST and total).</summary>
    Private Shared Function OrderRequest(freight As String, ParamArray lines()() As String) As DataSet
        Dim ds As New DataSet
        Dim p = ds.Tables.Add("Pbstrans")
        For Each c In {"CustCode", "BillTo", "OrderNo", "PackSlip", "Status", "DueDate", "Area", "Name", "Address1", "Address2", "Address3", "DelName", "DelAd1", "DelAd2", "DelAd3",
                       "SalesMan", "UserID", "Courier", "ConNote", "Cartons", "Weight", "Message", "Freight", "Total", "SubTotal", "GST", "Paid", "Tendered", "Change",
                       "InvoicedBy", "PackedBy", "CheckedBy", "GLCode", "DeptCode", "PayDays", "PayDate", "CommRate", "CommAmount", "CashDiscRate", "CashDiscAmount"}
            ' With the empty-string default, every header field the test leaves unset is sent as
            ' "" rather than DBNull.
            p.Columns.Add(c).DefaultValue = ""
        Next
        Dim r = p.NewRow()
        r("CustCode") = "C1" : r("OrderNo") = "PO555" : r("PackSlip") = "0" : r("Status") = "F" : r("DueDate") = "31/01/2024" : r("Freight") = freight
        p.Rows.Add(r)
        Dim s = ds.Tables.Add("Stktrans")
        For Each c In {"UID", "Part", "Ord", "Supp", "Description", "RefPart", "Price", "RefPrice", "Disc"}
            s.Columns.Add(c)
        Next
        ' Each array fills UID, Part, Ord, Supp, Description, RefPart, Price, RefPrice and Disc in
        ' that order.
        For Each line In lines
            s.Rows.Add(line)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub UpdateCustomerOrderDS_WritesOrderWithTwoLines()
        Dim dir = MakePricedCompany()
        Dim ds = OrderRequest("", {"0", "P1", "2", "2", "Brake pad", "", "9", "9", ""}, {"0", "P2", "1", "1", "Air filter", "", "12", "12", ""})

        Dim pdb As New PeachDBServer.PeachDB
        ' The answer is the next packing slip number: Info.PackSlipNo 100 plus 1. It also names
        ' the order CO101.
        Assert.Equal("101", pdb.UpdateCustomerOrderDS(ds, Location(dir)))

        Dim trn = pdb.GetDS("Select ID, CustCode, SubTotal, GST, Total from PbsTrans", dir & "/PBO.Mdb", "T").Tables("T")
        Assert.Equal(1, trn.Rows.Count)
        Assert.Equal("CO101", trn.Rows(0)("ID"))
        ' 2 × 9 for P1 plus 1 × 12 for P2.
        Assert.Equal(30.0, trn.Rows(0)("SubTotal"))
        ' 30 plus GST at TaxRateG 10%, since both products have TaxCode G.
        Assert.Equal(33.0, trn.Rows(0)("Total"))
        Dim lines = pdb.GetDS("Select ID, Part, Supp, Nett from StkTrans order by Lne", dir & "/PBO.Mdb", "S").Tables("S")
        Assert.Equal({"CO101|P1|2|18", "CO101|P2|1|12"}, lines.Rows.Cast(Of DataRow).Select(Function(x) String.Join("|", x.ItemArray)).ToArray())
        Dim prod = pdb.GetDS("Select Part, CustOrdQty, LocalQty from Product order by Part", dir & "/PBS.Mdb", "P").Tables("P")
        ' CustOrdQty rises by each ordered quantity (P1 0→2, P2 1→2). LocalQty is InStkQty less
        ' the new CustOrdQty: 10−2 = 8 and 5−2 = 3.
        Assert.Equal({"P1|2|8", "P2|2|3"}, prod.Rows.Cast(Of DataRow).Select(Function(x) String.Join("|", x.ItemArray)).ToArray())
        Dim coinv = pdb.GetDS("Select PackSlip, Part, QtyOrdered from COInv order by Part", dir & "/PBS.Mdb", "C").Tables("C")
        ' Each line is also recorded in COInv under the packing slip number.
        Assert.Equal({"101|P1|2", "101|P2|1"}, coinv.Rows.Cast(Of DataRow).Select(Function(x) String.Join("|", x.ItemArray)).ToArray())
        Dim orders = pdb.GetDS("Select CustCode, OrderNo, PackSlip, Part, Nett from Orders order by Part", dir & "/Online.Mdb", "O").Tables("O")
        ' The Online database gets one Orders row per line, carrying the customer's order number
        ' and the line's Nett.
        Assert.Equal({"C1|PO555|101|P1|18", "C1|PO555|101|P2|12"}, orders.Rows.Cast(Of DataRow).Select(Function(x) String.Join("|", x.ItemArray)).ToArray())
        ' The packing slip counter in Info is left at the number just used, so the next order gets
        ' 102.
        Assert.Equal("101", pdb.GetDS("Select PackSlipNo from Info", dir & "/PBS.Mdb", "I").Tables("I").Rows(0)(0).ToString())
        Assert.True(File.Exists(Path.Combine(dir, "Store", "C1.XCO")))
    End Sub

    <Fact>
    Public Sub UpdateCustomerOrderDS_TaxesEachLineAtItsCodesRate_AndFreightOnce()
        Dim dir = MakePricedCompany()
        ' Code F's rate is 5%, so P2's line is taxed differently from P1's.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PBSInfo SET TaxRateF = 5; UPDATE Product SET TaxCode = 'F' WHERE Part = 'P2';")
        Dim ds = OrderRequest("5", {"0", "P1", "2", "2", "Brake pad", "", "9", "9", ""}, {"0", "P2", "1", "1", "Air filter", "", "12", "12", ""})

        Dim pdb As New PeachDBServer.PeachDB
        Assert.Equal("101", pdb.UpdateCustomerOrderDS(ds, Location(dir)))

        ' 18 at 10% and 12 at code F's 5%, and freight of 5 taxed once: 1.80 + 0.60 + 0.50
        Dim trn = pdb.GetDS("Select GST, Total from PbsTrans", dir & "/PBO.Mdb", "T").Tables("T").Rows(0)
        ' Comparing to 6 decimal places allows for floating-point error in the summed tax. The
        ' freight's 0.50 is 10% of 5.
        Assert.Equal(2.9, CDbl(trn("GST")), 6)
        ' 30 of lines plus 5 freight plus 2.9 GST.
        Assert.Equal(37.9, CDbl(trn("Total")), 6)
    End Sub
End Class
