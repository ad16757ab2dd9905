' Import web orders from the main window: an order file of each parser family (quoted CSV,
' pipe separated) ends in a customer order in PBO with its lines and the file in History; an invoice
' file ends in an invoice in PBS with the stock moved; an order imported before is filed away.
Imports System.IO

Public Class ImportOrdersTests
    Private Const FoxWebOrder As String =
        """OrderID"",""Address1"",""Address2"",""Address3"",""City"",""State"",""Country"",""BuyerID"",""Name"",""OrderDate"",""Store"",""Part"",""Description"",""Qty"",""Spare"",""Price"",""Spare2"",""Spare3"",""Created"",""Payment""" & vbCrLf &
        """W100"",""12 Beach Rd"","""","""",""Bondi"",""NSW"",""Australia"",""jsmith"",""John Smith"",""2024/05/01"",""web"",""BP100"",""Brake pad"",""2"","""",""49.50"","""","""",""2024/05/01 10:00"",""PayPal""" & vbCrLf &
        """W100"",""12 Beach Rd"","""","""",""Bondi"",""NSW"",""Australia"",""jsmith"",""John Smith"",""2024/05/01"",""web"",""NEW7"",""New part"",""1"","""",""10.00"","""","""",""2024/05/01 10:00"",""PayPal""" & vbCrLf
    Private Const OAPWebOrder As String =
        "ORDERID|ADDRESS1|ADDRESS2|ADDRESS3|STATE|POSTCODE|CITY|BUYERID|NAME|ORDERDATE|STORE|PART|DESCRIPTION|QTY|EMAIL|PRICE|SPARE|SPARE2|CREATED|PAYMENT|SHIP1|SHIP2|SHIP3|SHIPSTATE|SHIPPOSTCODE|SHIPCITY|FREIGHT|RESELLER|AREA" & vbCrLf &
        "W100|9 Bay Rd|||QLD|4000|Brisbane|jsmith|John Smith|2024/05/01|web|BP100|Brake pad|2|js@example.com|49.50|||2024/05/01 09:00|PayPal|9 Bay Rd|||QLD|4000|Brisbane|0|0|" & vbCrLf &
        "W100|9 Bay Rd|||QLD|4000|Brisbane|jsmith|John Smith|2024/05/01|web|NEW7|New part|1|js@example.com|10.00|||2024/05/01 09:00|PayPal|9 Bay Rd|||QLD|4000|Brisbane|0|0|" & vbCrLf

    <Theory>
    <InlineData("FoxWeb", FoxWebOrder)>
    <InlineData("OAPWeb", OAPWebOrder)>
    Public Sub ImportOrder_EndsInCustomerOrderWithItsLines(def As String, order As String)
        Dim dir = MakeShop()
        Import(dir, def, False, order)

        Dim co = Rows(Path.Combine(dir, "PBO.Mdb"), "Select ID, CustCode from PbsTrans where TrnType = 'CO' and OrderNo = 'W100'")
        Assert.Equal(1, co.Count)
        Assert.Equal("JSMITH", co(0)("CustCode"))
        Dim lines = Rows(Path.Combine(dir, "PBO.Mdb"), "Select Part, Ord from StkTrans where ID = '" & co(0)("ID") & "' order by Lne")
        Assert.Equal({"BP100 2", "NEW7 1"}, lines.Cast(Of DataRow).Select(Function(r) r("Part") & " " & r("Ord")))
        Assert.Equal(1, Rows(Path.Combine(dir, "pbs.mdb"), "Select Part from Product where Part = 'NEW7'").Count)
        Assert.True(File.Exists(Path.Combine(dir, "Orders", "History", "w100.csv")))
    End Sub

    <Fact>
    Public Sub ImportInvoice_EndsInInvoiceWithStockMoved()
        Dim dir = MakeShop()
        Import(dir, "OAPWeb", True, OAPWebOrder)

        Assert.Equal(1, Rows(Path.Combine(dir, "pbs.mdb"), "Select ID from PbsTrans where TrnType = 'IE' and OrderNo = 'W100'").Count)
        Assert.Equal(148.0, Rows(Path.Combine(dir, "pbs.mdb"), "Select InStkQty from Product where Part = 'BP100'")(0)("InStkQty"))
    End Sub

    <Fact>
    Public Sub ImportOrder_AlreadyImportedIsFiledAsDuplicate()
        Dim dir = MakeShop()
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO PbsTrans (ID, TrnType, OrderNo) VALUES ('CO150', 'CO', 'W100');")
        Import(dir, "FoxWeb", False, FoxWebOrder)

        Assert.True(File.Exists(Path.Combine(dir, "Orders", "Error", "Duplicate", "w100.csv")))
        Assert.False(File.Exists(Path.Combine(dir, "Orders", "W100.csv")))
        Assert.Equal(1, Rows(Path.Combine(dir, "PBO.Mdb"), "Select ID from PbsTrans where OrderNo = 'W100'").Count)
    End Sub

    ''' <summary>Logs in, drops the order file W100.csv in the import folder and presses Import Orders.</summary>
    Private Shared Sub Import(dir As String, def As String, invoice As Boolean, order As String)
        Dim f = OpenMainWindow(dir)
        CType(Find(f, "cboOrderDef"), ComboBox).SelectedItem = def
        CType(Find(f, "dateOnlyAfter"), DateTimePicker).Value = #1/1/2020#
        Check(f, If(invoice, "radInvoice", "radOrder"), True)
        File.WriteAllText(Path.Combine(dir, "Orders", "W100.csv"), order)
        WaitUntilOnlyHost()
        Press(f, "btnImportOrders")
    End Sub

    ''' <summary>
    ''' The import refuses to run while another process has the program's name (DetectApp), and every
    ''' test host on the machine has the same name, so the import waits for other test runs to end.
    ''' </summary>
    Private Shared Sub WaitUntilOnlyHost()
        Dim name = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.ModuleName)
        Dim giveUp = Now.AddMinutes(10)
        While Process.GetProcessesByName(name).Length > 1 AndAlso Now < giveUp
            Threading.Thread.Sleep(500)
        End While
    End Sub
End Class
