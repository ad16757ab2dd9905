Imports System.IO

Public Class TransactionTests
    <Fact>
    Public Sub Invoice_PostsRowsStockAndLog_AndReadsBack()
        Dim dir = MakeTradingCompany()
        Dim web As New DraleRex.DraleRex
        ' The returned ID is the key the checks below use to find the posted header, stock line
        ' and log entry.
        Dim id = web.UpdateTransactionDX(InvoiceDX("P1", 3, 9), "IE", dir)
        Assert.Equal("IE1001", id)
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        ' 7 is the stock left after the 3 units on the invoice are taken off.
        Assert.Equal(7.0, db.OpenRecordset("Select InStkQty from Product where Part = 'P1'").Fields(0).Value)
        Assert.Equal("C1", db.OpenRecordset("Select CustCode from PbsTrans where ID = 'IE1001'").Fields(0).Value)
        Assert.Equal(3.0, db.OpenRecordset("Select Supp from StkTrans where ID = 'IE1001' and Part = 'P1'").Fields(0).Value)
        ' Posting also writes the transaction ID into PBSPost.LOG in the company folder.
        Assert.Contains("IE1001", File.ReadAllText(Path.Combine(dir, "PBSPost.LOG")))
        Dim dx = web.GetPBSDataDX("Select ID, CustCode from Pbstrans", dir, "pbs.mdb", 0, False, "", "", False)
        Assert.Contains("IE1001", dx)
    End Sub

    <Fact>
    Public Sub InterCompanyIE_PostsALocalInvoiceWithoutDepartmentToTheOtherCompany()
        Dim dir = MakeTradingCompany()
        Assert.Equal("IE1001", New DraleRex.DraleRex().UpdateTransactionDX(InvoiceDX("P1", 3, 9), "IE", dir))
        ' Setting FileStatus to Z lets the final assertion show that the inter-company run changed
        ' it.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE PbsTrans SET FileStatus = 'Z' WHERE ID = 'IE1001';")
        Dim other = MakeTradingCompany()
        ' Giving the other company a single price of 7 shows which company's prices the posted
        ' invoice used.
        RunSqlite(Path.Combine(other, "PBS.Mdb"), "UPDATE Product SET Price1 = 7;")
        ' the other company's page answers the customer's prices, then the invoice
        ServeDraleRexPage(2, Sub(serverIP)
                                 ' Only the first six of the thirteen slots are filled; the rest
                                 ' stay Nothing.
                                 Dim rpIE(12) As String
                                 Array.Copy({"updateintercompanyie", "", dir.Replace("/", "\"), serverIP, other.Replace("/", "\"), "C1"}, rpIE, 6)
                                 Assert.Equal("Success", New DraleRex.DraleRex().getFunction(rpIE))
                             End Sub)
        Dim posted = New DAO.DBEngine().OpenDatabase(other & "\PBS.Mdb").OpenRecordset("Select CustCode, SubTotal, Total from PbsTrans")
        ' SubTotal 21 is 3 units at the other company's 7. Total 23.1 is 21 plus a tenth, rounded
        ' to 2 places to drop floating-point error.
        Assert.Equal({"C1", 21.0, 23.1}, {posted.Fields(0).Value, posted.Fields(1).Value, Math.Round(CDbl(posted.Fields(2).Value), 2)})
        Assert.Equal("I", New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset("Select FileStatus from PbsTrans where ID = 'IE1001'").Fields(0).Value)
    End Sub
End Class
