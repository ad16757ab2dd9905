' Import web orders in the eBay, FSWeb, NetoMan and ChannelAdvisor formats from the main
' window: the file a shop exports, dropped in the import folder, ends in its customer orders or
' invoices.
Imports System.IO

Partial Public Class ImportOrdersTests
    ''' <summary>
    ''' Two NetoMan orders, N100 and N101, each with one BP100 line and a note in the twentieth
    ''' column; the header names three columns and Quoted pads each row to 25 fields.
    ''' </summary>
    Private Shared ReadOnly NetoManFile As String =
        Quoted({"Order ID", "Ship First Name", "Ship Last Name"}, 25) & vbCrLf &
        Quoted({"N100", "John", "Smith", "", "12 Beach Rd", "", "Bondi", "NSW", "2026", "Australia", "Courier", "BP100", "2", "True", "49.50", "0", "PayPal", "", "Web", "Leave at back door", "", "", "john"}, 25) & vbCrLf &
        Quoted({"N101", "Mary", "Jones", "", "9 Bay Rd", "", "Manly", "NSW", "2095", "Australia", "Courier", "BP100", "1", "True", "49.50", "0", "PayPal", "", "Web", "Ring first", "", "", "mary"}, 25) & vbCrLf

    <Fact>
    Public Sub ImportEbay_FullyQuotedFileEndsInTwoOrdersWithTheirLines()
        ' Each import runs on a fresh company folder, so counts of orders and products start from
        ' MakeShop's seed.
        Dim dir = MakeShop()
        ' Sales record 1001 spans two rows, so they must be grouped into one order; the address
        ' holds a comma, which only the quotes keep in one field.
        ImportFile(dir, "eBay", False, True, "FileExchange_Response_77.csv",
            Quoted({"Sales Record Number", "User Id", "Buyer Fullname"}, 33) & vbCrLf &
            Quoted({"1001", "jsmith", "John Smith", "", "", "Unit 3, 12 Beach Rd", "", "Bondi", "NSW", "2026", "Australia", "", "BP100", "", "Brake pad, front", "2", "AU $49.50"}, 33) & vbCrLf &
            Quoted({"1001", "jsmith", "John Smith", "", "", "Unit 3, 12 Beach Rd", "", "Bondi", "NSW", "2026", "Australia", "", "NEW7", "", "New part", "1", "AU $10.00"}, 33) & vbCrLf &
            Quoted({"1002", "mjones", "Mary Jones", "", "", "9 Bay Rd", "", "Manly", "NSW", "2095", "Australia", "", "BP100", "", "Brake pad, front", "1", "AU $49.50"}, 33) & vbCrLf)

        ' Joining on ID and sorting by OrderNo then Lne gives one string per order line in a fixed
        ' order.
        Dim lines = Rows(Path.Combine(dir, "PBO.Mdb"), "Select p.OrderNo, s.Part, s.Ord from PbsTrans p, StkTrans s where s.ID = p.ID and p.TrnType = 'CO' order by p.OrderNo, s.Lne")
        ' Record numbers come back prefixed EB, so record 1001 is order EB1001.
        Assert.Equal({"EB1001 BP100 2", "EB1001 NEW7 1", "EB1002 BP100 1"}, lines.Cast(Of DataRow).Select(Function(r) r("OrderNo") & " " & r("Part") & " " & r("Ord")))
    End Sub

    <Fact>
    Public Sub ImportFSWeb_ByDXMethodSavesTheOrderTotals()
        Dim dir = MakeShop()
        ImportFile(dir, "FSWeb", False, True, "W200.csv",
            Quoted({"OrderID", "Address1", "Address2"}, 29) & vbCrLf &
            Quoted({"W200", "12 Beach Rd", "", "", "Bondi", "NSW", "2026", "jsmith", "John Smith", "2024/05/15", "web", "BP100", "Brake pad", "", "1", "49.50"}, 29) & vbCrLf &
            Quoted({"W200", "12 Beach Rd", "", "", "Bondi", "NSW", "2026", "jsmith", "John Smith", "2024/05/15", "web", "NEW7", "New part", "", "3", "10.00"}, 29) & vbCrLf)

        ' The totals are checked here, not the lines: 1 × 49.50 + 3 × 10.00 = 79.50.
        Dim co = Rows(Path.Combine(dir, "PBO.Mdb"), "Select SalesTax, Total from PbsTrans where TrnType = 'CO' and OrderNo = 'W200'")
        ' 79.50 / 11 = 7.227, so the tax asserted is the tax held inside a tax-inclusive total,
        ' rounded to cents.
        Assert.Equal(7.23, co(0)("SalesTax"))
        Assert.Equal(79.5, co(0)("Total"))
        ' Without the DX method, a fixed customer code that is not on file ends the import: the order is not filed as imported.
        dir = MakeShop()
        ' The last argument is the fixed customer code, which is not on file in the new shop.
        ImportFile(dir, "FSWeb", False, False, "W300.csv",
            Quoted({"W300", "12 Beach Rd", "", "", "Bondi", "NSW", "2026", "jsmith", "John Smith", "2024/05/15", "web", "BP100", "Brake pad", "", "1", "49.50"}, 29) & vbCrLf, "NOPE")
        ' A filed order lands in History under a lower-cased name; its absence shows the import
        ' stopped before filing.
        Assert.False(File.Exists(Path.Combine(dir, "Orders", "History", "w300.csv")))
    End Sub

    <Fact>
    Public Sub ImportNetoMan_DeliveryInstructionLineByNonDXMethodEndsInTwoOrders()
        Dim dir = MakeShop()
        ImportFile(dir, "NetoMan", False, False, "peach_order_5.csv", NetoManFile)

        Dim lines = Rows(Path.Combine(dir, "PBO.Mdb"), "Select p.OrderNo, s.Part, s.Ord from PbsTrans p, StkTrans s where s.ID = p.ID and p.TrnType = 'CO' order by p.OrderNo, s.Lne")
        Assert.Equal({"N100 BP100 2", "N101 BP100 1"}, lines.Cast(Of DataRow).Select(Function(r) r("OrderNo") & " " & r("Part") & " " & r("Ord")))
    End Sub

    <Fact>
    Public Sub ImportNetoManInvoice_DeliveryInstructionLineCreatesNoBlankProduct()
        Dim dir = MakeShop()
        ' The same file is imported as invoices, which go to pbs.mdb as type IE rather than to
        ' PBO.
        ImportFile(dir, "NetoMan", True, True, "peach_order_5.csv", NetoManFile)

        Assert.Equal(2, Rows(Path.Combine(dir, "pbs.mdb"), "Select ID from PbsTrans where TrnType = 'IE'").Count)
        ' A Product row with a null or blank Part would come from a line that carries no part.
        Assert.Equal(0, Rows(Path.Combine(dir, "pbs.mdb"), "Select UID from Product where Part Is Null or Trim(Part) = ''").Count)
    End Sub

    <Fact>
    Public Sub ImportNetoMan_OverseasOrderTotalHoldsTheFreightOnce()
        Dim dir = MakeShop()
        ' Column 15 holds freight 11 and the state is empty for a New Zealand address.
        ImportFile(dir, "NetoMan", False, True, "peach_order_6.csv",
            Quoted({"Order ID", "Ship First Name", "Ship Last Name"}, 25) & vbCrLf &
            Quoted({"N102", "Ann", "Lee", "", "3 Quay St", "", "Auckland", "", "1010", "New Zealand", "Courier", "BP100", "2", "True", "49.50", "11", "PayPal", "", "Web", "", "", "", "ann"}, 25) & vbCrLf)

        Dim co = Rows(Path.Combine(dir, "PBO.Mdb"), "Select SalesTax, Total from PbsTrans where TrnType = 'CO' and OrderNo = 'N102'")
        Assert.Equal(0.0, co(0)("SalesTax"))
        ' 2 × 49.50 + 11 freight = 110, with no tax added; freight counted twice would give 121.
        Assert.Equal(110.0, co(0)("Total"))
    End Sub

    <Fact>
    Public Sub ImportChannelAdvisor_TaxInclusiveShopAddsTheTaxOnce()
        Dim dir = MakeShop()
        ' GSTIncPrice = -1 makes the shop's prices tax-inclusive, which changes how the import
        ' works out tax.
        RunSqlite(Path.Combine(dir, "PBS.MDB"), "UPDATE PBSInfo SET GSTIncPrice = -1;")
        ' A pipe-separated row of 33 empty fields, with only the columns the test needs filled in.
        Dim line = Enumerable.Repeat("", 33).ToArray()
        line(0) = "C300" : line(1) = "2024/05/15" : line(16) = "ann@example.com" : line(17) = "Ann" : line(18) = "Lee"
        line(28) = "Brake pad" : line(29) = "BP100" : line(30) = "22.00" : line(31) = "3"
        ImportFile(dir, "ChannelAdvisor", False, True, "C300.csv", "ChannelAdvisor Order ID|Date" & vbCrLf & String.Join("|", line) & vbCrLf)

        Dim co = Rows(Path.Combine(dir, "PBO.Mdb"), "Select SalesTax, Total from PbsTrans where TrnType = 'CO' and OrderNo = 'C300'")
        Assert.Equal(6.0, co(0)("SalesTax"))
        ' 3 × 22.00 = 66 already includes tax of 66 / 11 = 6; tax added on top would give 72.60.
        Assert.Equal(66.0, co(0)("Total"))
    End Sub

    ''' <summary>The values, each in quotes, then empty quoted fields up to count, comma separated.</summary>
    Private Shared Function Quoted(values As String(), count As Integer) As String
        ' For example, Quoted({"a", "b"}, 4) gives "a","b","","". A count smaller than the number
        ' of values makes Enumerable.Repeat throw.
        Return String.Join(",", values.Concat(Enumerable.Repeat("", count - values.Length)).Select(Function(v) """" & v & """"))
    End Function

    ''' <summary>Logs in, drops the file in the import folder, ticks or clears the DX method and the fixed customer code, and presses Import Orders.</summary>
    Private Shared Sub ImportFile(dir As String, def As String, invoice As Boolean, dx As Boolean, name As String, content As String, Optional fixedCustomer As String = "")
        Dim f = OpenMainWindow(dir)
        ' Any non-empty code compares greater than "", so the box is ticked only when a code is
        ' passed.
        Check(f, "chkCustCode", fixedCustomer > "")
        Find(f, "txtCustCode").Text = fixedCustomer
        CType(Find(f, "cboOrderDef"), ComboBox).SelectedItem = def
        ' The VB date literal reads month first, so this is 1 January 2020, earlier than every
        ' order date in these files.
        CType(Find(f, "dateOnlyAfter"), DateTimePicker).Value = #1/1/2020#
        Check(f, If(invoice, "radInvoice", "radOrder"), True)
        Check(f, "chkDXMethod", dx)
        File.WriteAllText(Path.Combine(dir, "Orders", name), content)
        ' Runs just before the click, so the file is already in place when the import starts.
        WaitUntilOnlyHost()
        Press(f, "btnImportOrders")
    End Sub
End Class
