' The Jet behaviours the jobs rest on, as the DAO stand-in gives them over a company folder made from data/.
Imports System.IO

Public Class JetEngineTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so MakeCompany runs once per test and each test
    ''' works in the folder it returns.
    ''' </summary>
    Private ReadOnly dir As String = MakeCompany("PBS", "PBO")

    ''' <summary>
    ''' Seeds rows through RunSqlite, not through the DAO layer under test; the file is PBS.Mdb
    ''' unless another is named.
    ''' </summary>
    Private Sub RunSql(sql As String, Optional file As String = "PBS.Mdb")
        RunSqlite(Path.Combine(dir, file), sql)
    End Sub

    <Fact>
    Public Sub Seek_FindsKeysInIndexOrderAndWalksOn()
        ' The keys differ in case ('P1' and 'p1') and one Area is NULL, so Seek's ordering and
        ' matching of such keys can be checked.
        RunSql("INSERT INTO ProdCsgn (Part, Area, InStkQty) VALUES ('P1','B',2),('P2','A',5),('P1',NULL,1),('p1','A',3);" &
             "INSERT INTO ProdGrph (Part, Year, Month, SalesQty) VALUES ('P1',2024,2,7),('P1',2024,1,4);")
        ' Both the lower-case file name and the password connect string must still open the file.
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\pbs.mdb", False, False, ";pwd=x")
        Dim rs = db.OpenRecordset("ProdCsgn")
        rs.Index = "Part"
        ' The row found holds 3, which is the 'p1' row, so Seek matches key text without regard to
        ' case.
        rs.Seek("=", "P1", "A")
        Assert.False(rs.NoMatch)
        Assert.Equal(3.0, rs!InStkQty)
        ' The walk yields "", "A", "B": the null area sorts first, and the P1 and p1 rows fall
        ' together in area order.
        rs.Seek(">=", "P1", DBNull.Value)
        Dim areas As New List(Of String)
        Do While Trim(rs.Fields("Part").Value & "") = "P1" OrElse Trim(rs.Fields("Part").Value & "") = "p1"
            areas.Add(rs("Area").Value & "")
            rs.MoveNext()
            If rs.EOF Then Exit Do
        Loop
        Assert.Equal({"", "A", "B"}, areas.ToArray())
        rs.Seek("=", "P9", "A")
        Assert.True(rs.NoMatch)
        ' Given only the first key field, '>' passes every P1 and p1 row and lands on P2.
        rs.Seek(">", "P1")
        Assert.Equal("P2", rs("Part").Value)
        ' '<' P2 lands on the P1/B row, the last key before it, so three MovePrevious calls pass A
        ' and the null row and then step off the front, setting BOF.
        rs.Seek("<", "P2")
        Assert.Equal("B", rs("Area").Value)
        rs.MovePrevious()
        rs.MovePrevious()
        rs.MovePrevious()
        Assert.True(rs.BOF)
        Dim g = db.OpenRecordset("ProdGrph")
        g.Index = "Part"
        ' ProdGrph's Part index has three key fields, so a seek on part, year 2024 and month 1
        ' finds the row with SalesQty 4.
        g.Seek("=", "P1", 2024, 1)
        Assert.Equal(4.0, g!SalesQty)
        Assert.Equal(3, g.Indexes("Part").Fields.Count)
        ' A recordset that has never been sought reports NoMatch as False.
        Dim dynaset = db.OpenRecordset("Select * from Product")
        Assert.False(dynaset.NoMatch)
    End Sub

    <Fact>
    Public Sub AddNewEditDelete_WriteRowsAndShowTheAutoNumberBeforeUpdate()
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        Dim rs = db.OpenRecordset("Product")
        rs.AddNew()
        ' The AutoNumber can be read straight after AddNew, before Update, and it is 1 for the
        ' first row.
        Dim uid = rs.Fields("UID").Value
        rs.Fields("Part").Value = "X1"
        rs!Descr = "Widget"
        ' The text "05/Jan/2021" is stored as the date 5 January 2021, as checked below.
        rs.Fields("LPurDate").Value = "05/Jan/2021"
        rs.Update()
        Assert.Equal(1, uid)
        ' A new row whose InStkQty was never set reads 0, not Null.
        Assert.Equal(0.0, db.OpenRecordset("Select InStkQty from Product").Fields(0).Value)
        rs.Index = "Part"
        ' Seeking "x1" finds the "X1" row, and Active, which was never set, reads False.
        rs.Seek("=", "x1")
        Assert.Equal(False, rs("Active").Value)
        Assert.Equal(New Date(2021, 1, 5), rs("LPurDate").Value)
        rs.Edit()
        ' 0 + 4 gives 4, and that value is read back through a separate SQL recordset.
        rs.Fields("InStkQty").Value = rs.Fields("InStkQty").Value + 4
        rs.Fields("Active").Value = True
        rs.Update()
        Dim q = db.OpenRecordset("Select * from Product where Part = 'X1'")
        Assert.Equal(4.0, q("InStkQty").Value)
        Assert.Equal(True, q("Active").Value)
        ' A recordset opened from SQL can also be edited and deleted; afterwards its fields still
        ' report Type 10, which the OleDb adapter maps to String, and Size 60.
        q.Edit()
        q("Descr").Value = "Gadget"
        q.Update()
        q.Delete()
        Assert.Equal(0, db.OpenRecordset("Product").RecordCount)
        Assert.Equal(10, q.Fields("Part").Type)
        Assert.Equal(60, q.Fields("Descr").Size)
    End Sub

    <Fact>
    Public Sub Transactions_CoverBothFilesOfTheEngine()
        ' One engine holds both files, so the rollback undoes the inserts in each file and the
        ' update PBS made in PBO through IN PBO.MDB.
        Dim eng As New DAO.DBEngine
        Dim pbs = eng.OpenDatabase(dir & "\PBS.Mdb")
        Dim pbo = eng.OpenDatabase(dir & "\PBO.Mdb")
        eng.BeginTrans()
        pbs.Execute("Insert into Customer (CustCode) Values ('C1')")
        pbo.Execute("Insert into PbsTrans (ID, TrnType) Values ('CO1', 'CO')")
        pbs.Execute("UPDATE PbsTrans in PBO.MDB Set CustCode = 'C1' WHERE ID = 'CO1'")
        eng.Rollback()
        Assert.Equal(0, pbs.OpenRecordset("Customer").RecordCount)
        Assert.Equal(0, pbo.OpenRecordset("PbsTrans").RecordCount)
        eng.BeginTrans()
        pbs.Execute("Insert into Customer (CustCode) Values ('C1')")
        pbo.Execute("Insert into PbsTrans (ID, TrnType) Values ('CO1', 'CO')")
        pbs.Execute("UPDATE pbo.PbsTrans Set CustCode = 'C1' WHERE ID = 'CO1'")
        ' A fresh engine then reads C1, which shows the commit reached the PBO file; this time the
        ' update used the pbo.PbsTrans form.
        eng.CommitTrans(0)
        Dim other = New DAO.DBEngine().OpenDatabase(dir & "\PBO.Mdb")
        Assert.Equal("C1", other.OpenRecordset("Select CustCode from PbsTrans").Fields(0).Value)
    End Sub

    <Fact>
    Public Sub JetSql_IsTranslated()
        RunSql("INSERT INTO Product (Part, Descr, Price1, Active, LPurDate, GrpCode) VALUES ('A1','Red cap',2,-1,'2021-01-05 00:00:00','G1'),('B2','Blue cap',3,0,'2021-02-01 00:00:00',NULL),('C3','Bolt',4,-1,'2020-12-01 00:00:00','G2');")
        RunSql("INSERT INTO StkTrans (ID, Part, Supp, TrnType) VALUES ('CO1','A1',2,'CO'),('IE1','A1',5,'IE');", "PBO.Mdb")
        ' The relative name pbs.mdb and the IN PBO.MDB reference both resolve against this folder.
        Directory.SetCurrentDirectory(dir)
        Dim db = New DAO.DBEngine().OpenDatabase("pbs.mdb")
        Dim one = Function(sql As String) db.OpenRecordset(sql).Fields(0).Value
        ' A1 and B2 are dated on or after 1 January 2021, and of those only A1 is Active (stored
        ' as -1), which gives 1.
        Assert.Equal(1, one("Select count(*) from Product where LPurDate >= #01/Jan/2021# and Active = True"))
        Assert.Equal("A1-Red cap", one("Select Part & '-' & Descr from Product where Descr Like '*cap' and Part like 'A?'"))
        Assert.Equal(1, one("Select count (*) from Product where isnull(GrpCode) = true"))
        ' Only B2 is inactive, with Price1 3, and val('2x') gives 2, so the sum is 3 + 2 = 5.
        Assert.Equal(5.0, one("Select sum(iif(Active = false, Price1, 0)) + val('2x' & '') from Product"))
        Assert.Equal("C3", one("Select top 1 Part from Product order by Price1 DESC"))
        ' A1's LPurDate is in 2021, and 2021 - 2019 = 2.
        Assert.Equal(2, one("Select year(LPurDate) - 2019 from Product where Part = 'A1'"))
        ' The Supp values 2 and 5 add up to 7.
        Assert.Equal(7.0, one("Select sum(Supp) from pbo.StkTrans"))
        Assert.Equal(2.0, one("Select Supp from StkTrans in PBO.MDB where ID like 'CO*'"))
        ' The join takes the IE row, so A1's InStkQty becomes its Supp of 5.
        db.Execute("UPDATE Product INNER JOIN pbo.StkTrans ON Product.Part = StkTrans.Part SET Product.InStkQty = StkTrans.Supp WHERE StkTrans.TrnType = 'IE'")
        Assert.Equal(5.0, one("Select InStkQty from Product where Part = 'A1'"))
        db.Execute("Delete * from Product where Part = 'C3'")
        ' C3 has already been deleted; the left-join delete removes B2, which has no StkTrans row,
        ' so only A1 is left.
        db.Execute("delete product.* from product left join pbo.stktrans on product.part = stktrans.part where isnull(stktrans.part)")
        Assert.Equal(1, one("Select count(*) from Product"))
        ' The query def has an empty name, and [pCode] is bound by name through Parameters.
        Dim qd = db.CreateQueryDef("", "PARAMETERS pCode Text (255); SELECT * FROM Product Where Part = [pCode]")
        qd.Parameters("pCode").Value = "A1"
        Assert.Equal("Red cap", qd.OpenRecordset()("Descr").Value)
    End Sub

    <Fact>
    Public Sub UpdateLeftToRight_AggregateRecordCount_AddedCounter_AndDamagedFile()
        RunSql("INSERT INTO Product (Part, InStkQty, AveCost) VALUES ('A1', 4, 84.2), ('B2', NULL, 1);" &
             "CREATE TABLE Notes (Code TEXT(20)); INSERT INTO Notes VALUES ('N1'), ('N2');")
        Dim db = New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb")
        ' A later SET item reads the value an earlier one has just set.
        db.Execute("update product set openqty= iif(isnull(instkqty),0,instkqty), openval = openqty * iif(isnull(avecost),0,avecost)")
        ' For A1, openqty becomes 4 and openval 4 × 84.2 = 336.8, checked to 6 decimal places;
        ' B2's null stock gives 0.
        Assert.Equal(336.8, CDbl(db.OpenRecordset("Select OpenVal from Product where Part = 'A1'").Fields(0).Value), 6)
        Assert.Equal(0.0, db.OpenRecordset("Select OpenVal from Product where Part = 'B2'").Fields(0).Value)
        ' An aggregate query returns one row, so RecordCount is 1.
        Assert.Equal(1, db.OpenRecordset("Select max(AveCost) as m from Product").RecordCount)
        ' A COUNTER added to a table numbers the rows there and each row added after it.
        db.Execute("ALTER TABLE [Notes] ADD COLUMN UID COUNTER ")
        Dim rs = db.OpenRecordset("Notes")
        rs.AddNew()
        rs!Code = "N3"
        rs.Update()
        db.Execute("Insert into Notes (Code) Values ('N4')")
        ' N1 and N2 were already present and are numbered 1 and 2; N3, added through AddNew, gets
        ' 3, and N4, inserted through SQL, gets 4.
        Assert.Equal({1, 2, 3, 4}, Enumerable.Range(1, 4).Select(Function(n) CInt(db.OpenRecordset("Select UID from Notes where Code = 'N" & n & "'").Fields(0).Value)).ToArray())
        ' The stored definition of index Product.Part is rewritten to cover Descr, so
        ' RepairDatabase must raise DAOException.
        RunSql("PRAGMA writable_schema = ON; UPDATE sqlite_master SET sql = 'CREATE INDEX ""Product.Part"" ON ""Product"" (""Descr"")' WHERE name = 'Product.Part';")
        Assert.Throws(Of DAO.DAOException)(Sub() Call New DAO.DBEngine().RepairDatabase(dir & "\PBS.Mdb"))
    End Sub
End Class
