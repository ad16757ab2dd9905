Imports System.IO

Public Class TransactionTests
    <Fact>
    Public Sub Invoice_PostsRowsStockAndLog_AndReadsBack()
        Dim dir = MakeTradingCompany()
        Dim web As New DraleRex.DraleRex
        Dim id = web.UpdateTransactionDX(InvoiceDX("P1", 3, 9), "IE", dir)
        Assert.Equal("IE1001", id)
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        Assert.Equal(7.0, db.OpenRecordset("Select InStkQty from Product where Part = 'P1'").Fields(0).Value)
        Assert.Equal("C1", db.OpenRecordset("Select CustCode from PbsTrans where ID = 'IE1001'").Fields(0).Value)
        Assert.Equal(3.0, db.OpenRecordset("Select Supp from StkTrans where ID = 'IE1001' and Part = 'P1'").Fields(0).Value)
        Assert.Contains("IE1001", File.ReadAllText(Path.Combine(dir, "PBSPost.LOG")))
        Dim dx = web.GetPBSDataDX("Select ID, CustCode from Pbstrans", dir, "pbs.mdb", 0, False, "", "", False)
        Assert.Contains("IE1001", dx)
    End Sub
End Class
