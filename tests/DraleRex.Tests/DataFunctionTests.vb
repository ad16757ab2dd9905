' The data and database-maintenance codes of dralerex.aspx, called the way the page calls them: getFunction with the
' positional values of the posted form (rp(0) = function code).
Imports System.IO

Public Class DataFunctionTests
    ''' <summary>
    ''' Pads the values into the page's 13 positional slots, so unsent positions stay Nothing; more
    ''' than 13 values make CopyTo throw. The first value is the function code.
    ''' </summary>
    Private Shared Function Post(ParamArray values() As String) As String
        Dim rp(12) As String
        values.CopyTo(rp, 0)
        Return New DraleRex.DraleRex().getFunction(rp)
    End Function

    ''' <summary>
    ''' Adds P2 (5 in stock, price 7) and P3 (none in stock, price 5) and a second customer, C2. It
    ''' also sets a LastDate and Activated999 0, which tests that need it turn back to -1.
    ''' </summary>
    Private Shared Function Company() As String
        Dim dir = MakeTradingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"),
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, Price1, Active) VALUES ('P2', 'Oil filter', 5, 3, 7, -1), ('P3', 'Air filter', 0, 2, 5, -1);" &
            "INSERT INTO Customer (CustCode, BillTo, Name) VALUES ('C2', 'C2', 'Second Customer');" &
            "UPDATE Info SET LastDate = '2024-01-01 00:00:00'; UPDATE BusInfo SET Activated999 = 0;")
        Return dir
    End Function

    ''' <summary>
    ''' Reads the first field of the first row of PBS.Mdb through DAO; an empty result has no
    ''' current row, so reading it fails rather than returning Nothing.
    ''' </summary>
    Private Shared Function Scalar(dir As String, sql As String) As Object
        Return New DAO.DBEngine().OpenDatabase(dir & "\PBS.Mdb").OpenRecordset(sql).Fields(0).Value
    End Function

    <Fact>
    Public Sub GetPbsDataDX_ReadsRows_TypedAndLimited()
        Dim dir = Company()
        ' The header's first field is the row count and each row starts with its 0-based index.
        ' With the extra "1" and "true" the count still reports all 3 rows, but only the first row
        ' comes back, after a DataType row.
        Assert.Equal("3~_Part~_Price1~|0~_P1~_9~|1~_P2~_7~|2~_P3~_5", Post("getpbsdatadx", "Select Part, Price1 from Product order by Part", dir, "p"))
        Assert.Equal("3~_Part~_Price1~|DataType~_10~_7~|0~_P1~_9", Post("getpbsdatadx", "Select Part, Price1 from Product order by Part", dir, "p", "1", "true"))
    End Sub

    <Theory>
    <InlineData("updatepbsdatadx")>
    <InlineData("updatecdx")>
    Public Sub DXWriters_AddEditAndDeleteByUID(code As String)
        Dim dir = Company()
        ' UID 0 adds a row, a UID on file edits that row, and a negative UID deletes the row with
        ' that UID. C2, inserted after C1, has UID 2, so -2 removes it, as the Count of 0 below
        ' confirms.
        Assert.Equal("Success", Post(code, "UID~_CustCode~_Name~|0~_C4~_Fourth~|1~_C1~_First Renamed~|-2~_~_", "Customer", dir, "pbs.mdb"))
        Assert.Equal("Fourth", Scalar(dir, "Select Name from Customer where CustCode = 'C4'"))
        Assert.Equal("First Renamed", Scalar(dir, "Select Name from Customer where UID = 1"))
        Assert.Equal(0, CInt(Scalar(dir, "Select Count(*) from Customer where CustCode = 'C2'")))
    End Sub

    <Fact>
    Public Sub UpdateTablesDX_OnTheUIDIndex_AddsEditsAndDeletes()
        Dim dir = Company()
        ' Same add, edit and delete as above, with the key field named explicitly as the fourth
        ' value.
        Assert.Equal("Success", Post("updatetablesdx", "UID~_CustCode~_Name~|0~_C4~_Fourth~|1~_C1~_First Renamed~|-2~_~_", "Customer", "UID", dir, "pbs.mdb"))
        Assert.Equal("Fourth", Scalar(dir, "Select Name from Customer where CustCode = 'C4'"))
        Assert.Equal("First Renamed", Scalar(dir, "Select Name from Customer where UID = 1"))
        Assert.Equal(0, CInt(Scalar(dir, "Select Count(*) from Customer where CustCode = 'C2'")))
    End Sub

    <Fact>
    Public Sub ChangePartNumber_RenamesThenMerges()
        Dim dir = Company()
        ' Gives PBSTRN.Mdb the PBO.sql tables as well, so every company file the rename may touch
        ' exists.
        RunSqlite(Path.Combine(dir, "PBSTRN.Mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBO.sql")))
        ' An order line in PBO for P2; the last assert expects the merge to repoint it to P1.
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO StkTrans (ID, Part, Ord, trntype) VALUES ('CO2001', 'P2', 1, 'CO');")
        Assert.Equal("Success", Post("changepartnumber", "P3", "P30", "false", dir))
        Assert.Equal("Air filter", Scalar(dir, "Select Descr from Product where Part = 'P30'"))
        ' Without the merge flag, a rename onto a part that exists is refused with a "!" message.
        Assert.StartsWith("!Part: P1 already exists", Post("changepartnumber", "P30", "P1", "false", dir))
        ' Merging P2 into P1 adds the stock, 10 + 5 = 15, and removes the P2 row.
        Assert.Equal("Success", Post("changepartnumber", "P2", "P1", "true", dir))
        Assert.Equal(15.0, Scalar(dir, "Select InStkQty from Product where Part = 'P1'"))
        Assert.Equal(0, CInt(Scalar(dir, "Select Count(*) from Product where Part = 'P2'")))
        ' A self-merge is refused, and the recheck of 15 shows nothing was added twice.
        Assert.StartsWith("!Part: P1 cannot be merged into itself", Post("changepartnumber", "P1", "P1", "true", dir))
        Assert.Equal(15.0, Scalar(dir, "Select InStkQty from Product where Part = 'P1'"))
        ' Access SQL "in 'file'" reads a table from another database without opening it
        ' separately.
        Assert.Equal("P1", Scalar(dir, "Select Part from StkTrans in '" & dir & "\PBO.Mdb' where ID = 'CO2001'"))
    End Sub

    <Fact>
    Public Sub LockDatabase_RefusesWritesUntilUnlocked()
        Dim dir = Company()
        ' While the write lock is held, both the plain SQL update and the dx writer are refused
        ' with the lock's reason, and the data is left as it was.
        Assert.Equal("Success", Post("lockdatabase", dir, "LOCKWRITE", "Stocktake", "600"))
        Assert.StartsWith("!Server Lock: Stocktake", Post("updatesql", "Update Product set Descr = 'x'", dir, "p"))
        Assert.StartsWith("!Server Lock: Stocktake", Post("updatepbsdatacdx", "UID~_CustCode~_Name~|0~_C5~_Five", "Customer", dir, "pbs.mdb"))
        Assert.Equal("Brake pad", Scalar(dir, "Select Descr from Product where Part = 'P1'"))
        ' A read lock also refuses writes; after unlockdatabase the same writes succeed.
        Assert.Equal("Success", Post("lockdatabase", dir, "LOCKREAD", "Backup", "600"))
        Assert.StartsWith("!Server Lock: Backup", Post("updatesql", "Update Product set Descr = 'x'", dir, "p"))
        Assert.Equal("Success", Post("unlockdatabase", dir))
        Assert.Equal("Success", Post("updatesql", "Update Product set Descr = 'x' where Part = 'P1'", dir, "p"))
        Assert.Equal("x", Scalar(dir, "Select Descr from Product where Part = 'P1'"))
        Assert.Equal("Success", Post("updatepbsdatacdx", "UID~_CustCode~_Name~|0~_C5~_Five", "Customer", dir, "pbs.mdb"))
        Assert.Equal("Five", Scalar(dir, "Select Name from Customer where CustCode = 'C5'"))
    End Sub

    <Fact>
    Public Sub UpdatePBSDataCDX_DeletesAnOrderLineFromTheOrdersFile()
        Dim dir = Company()
        ' Both files hold a StkTrans row with UID 1. The test expects the delete of CO9 to remove
        ' only the row in PBO.Mdb, so the counts come out 0 there and 1 in PBS.Mdb.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET Activated999 = -1; INSERT INTO StkTrans (UID, ID, Part) VALUES (1, 'IE9', 'P2');")
        RunSqlite(Path.Combine(dir, "PBO.Mdb"), "INSERT INTO StkTrans (UID, ID, Part) VALUES (1, 'CO9', 'P2');")
        Assert.Equal("Success", Post("updatepbsdatacdx", "UID~_ID~|-1~_CO9", "StkTrans", dir, "pbs.mdb"))
        Assert.Equal({0, 1}, {CInt(Scalar(dir, "Select Count(*) from StkTrans in '" & dir & "\PBO.Mdb'")), CInt(Scalar(dir, "Select Count(*) from StkTrans"))})
    End Sub

    <Fact>
    Public Sub UpdatePBSDataDX_OnAnotherServer_KeepsAccentsAndTheOwnersLock()
        Dim dir = Company()
        ' The lock is taken first, so the write forwarded to the served page must still succeed
        ' while this process holds LOCKWRITE.
        Assert.Equal("Success", Post("lockdatabase", dir, "LOCKWRITE", "Stocktake", "600"))
        ServeDraleRexPage(1, Sub(serverIP) Assert.Equal("Success", DraleRex.DataAccess.UpdatePBSDataDX("UID~_CustCode~_Name~|0~_C4~_Café Müller", "Customer", dir, "pbs.mdb", serverIP, True)))
        Assert.Equal("Café Müller", Scalar(dir, "Select Name from Customer where CustCode = 'C4'"))
        ' The query string is posted through the served page, and the reply must end with row 0
        ' holding the accented name unchanged.
        ServeDraleRexPage(1, Sub(serverIP) Assert.EndsWith("~|0~_Café Müller", New DraleRex.DraleRex().getServerDataDX(serverIP, "f=getpbsdatadx&sql=Select Name from Customer where CustCode = 'C4'&lcn=" & dir & "&db=pbs.mdb")))
    End Sub

    <Fact>
    Public Sub RefreshDB_AddsMissingTableFieldAndIndex()
        ' A bare template company gives refreshdb the full PBS design to compare against.
        Dim template = MakeCompany("PBS")
        RunSqlite(Path.Combine(template, "PBS.Mdb"), "INSERT INTO Info (Name, LastDate) VALUES ('Template', '2024-02-01 00:00:00');")
        Dim dir = Company()
        Dim pbs = Path.Combine(dir, "PBS.Mdb")
        ' Removes a whole table, an index and one column from the live file, so refreshdb has one
        ' of each kind to restore.
        RunSqlite(pbs, "DROP TABLE Brand; DROP INDEX ""Product.Part""; ALTER TABLE Supplier DROP COLUMN KitMfg;")
        Assert.Equal("Success", Post("refreshdb", Path.Combine(template, "PBS.Mdb"), pbs))
        Dim db = New DAO.DBEngine().OpenDatabase(pbs)
        Assert.Equal("Brand", db.TableDefs("Brand").Name)
        Assert.Equal("Part", db.TableDefs("Product").Indexes("Part").Name)
        ' KitMfg must come back with the field type the template holds.
        Assert.Equal(1, CInt(db.TableDefs("Supplier").Fields("KitMfg").Type))
    End Sub

    <Fact>
    Public Sub UpdateInfoFields_StoresTextAndClearsADate()
        Dim dir = Company()
        ' The dx starts with its row count, 2; each row names a field, its value and its table. An
        ' empty value for a date field is expected to store Null rather than text.
        Assert.Equal("Success", Post("updateinfofields", dir, "2~_FieldName~_FieldValue~_TableName~|0~_Name~_New Name~_Info~|1~_LastDate~_~_Info", ""))
        Assert.Equal("New Name", Scalar(dir, "Select Name from Info"))
        Assert.True(IsDBNull(Scalar(dir, "Select LastDate from Info")))
    End Sub

    <Fact>
    Public Sub UnknownCode_RepliesFunctionNotFound()
        ' Unknown codes answer with a "!" message naming the code rather than throwing.
        Assert.Equal("!DraleRex:( Version 14 March 2017.) - Function not found: nosuchcode", Post("nosuchcode"))
    End Sub

    <Fact>
    Public Sub ChangeCustCode_MovesPriceAsOnRenameAndMerge()
        Dim dir = Company()
        RunSqlite(Path.Combine(dir, "PBSTRN.Mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBO.sql")))
        ' C1 prices as C2, so renaming C2 must carry the PriceAs reference across.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET PriceAs = 'C2' WHERE CustCode = 'C1'; INSERT INTO Customer (CustCode, BillTo, Name) VALUES ('C3', 'C3', 'Third Customer');")
        Assert.Equal("Success", Post("changecustcode", "C2", "C20", "false", dir))
        Assert.Equal("C20", Scalar(dir, "Select PriceAs from Customer where CustCode = 'C1'"))
        ' A merge adds the balances up and keeps the merged account's special prices.
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Customer SET [Current] = 100, total = 100 WHERE CustCode = 'C20'; UPDATE Customer SET [Current] = 10, total = 10 WHERE CustCode = 'C3'; INSERT INTO CustPrce (CustCode, Part, Price) VALUES ('C20', 'P2', 6);")
        ' After the merge: 100 + 10 = 110 for both balances, C1's PriceAs follows to C3, and C20's
        ' special price row becomes C3's.
        Assert.Equal("Success", Post("changecustcode", "C20", "C3", "true", dir))
        Assert.Equal("C3", Scalar(dir, "Select PriceAs from Customer where CustCode = 'C1'"))
        Assert.Equal({110.0, 110.0}, {Scalar(dir, "Select [Current] from Customer where CustCode = 'C3'"), Scalar(dir, "Select total from Customer where CustCode = 'C3'")})
        Assert.Equal("C3", Scalar(dir, "Select CustCode from CustPrce where Part = 'P2'"))
        ' A self-merge is refused and C3's own row is left intact.
        Assert.StartsWith("!CustCode: C3 cannot be merged into itself", Post("changecustcode", "C3", "C3", "true", dir))
        Assert.Equal("Third Customer", Scalar(dir, "Select Name from Customer where CustCode = 'C3'"))
    End Sub

    <Fact>
    Public Sub InitialiseDatabases_RunTwice_ThenResetRestoresPBSAndPBO()
        ' PBS.MDB and PBO.MDB spelt as initialisedatabases/resetdatabases test them on the file system
        Dim dir = MakeCompany()
        RunSqlite(Path.Combine(dir, "PBS.MDB"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBS.sql")) & "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Brake pad');")
        RunSqlite(Path.Combine(dir, "PBO.MDB"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBO.sql")))
        ' Initialise then reset, twice over; at the end P1's row must have survived and PBO.MDB
        ' must still exist.
        Assert.Equal("Success", Post("initialisedatabases", dir))
        Assert.Equal("Success", Post("resetdatabases", dir))
        ' the second run replaces the PBSNEW/PBONEW files the first one left
        Assert.Equal("Success", Post("initialisedatabases", dir))
        Assert.Equal("Success", Post("resetdatabases", dir))
        Assert.Equal("Brake pad", Scalar(dir, "Select Descr from Product where Part = 'P1'"))
        Assert.True(File.Exists(Path.Combine(dir, "PBO.MDB")))
    End Sub
End Class
