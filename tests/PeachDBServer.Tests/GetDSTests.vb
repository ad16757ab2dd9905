''' <summary>
''' Checks that GetDS reads SQLite-held Product rows into a DataSet table with .NET types. The test
''' seeds two rows with the sqlite3 shell and reads them back through PeachDB. It asserts the Part
''' order, that Price1 becomes Double, that Active becomes Boolean, that LPurDate becomes Date, and
''' the values read.
''' </summary>
Public Class GetDSTests
    <Fact>
    Public Sub GetDS_ReadsRowsWithJetColumnTypes()
        Dim dir = MakeCompany("PBS")
        ' The -1 in Active comes back as True and the text date as a Date; A200 gets a NULL
        ' purchase date.
        RunSqlite(IO.Path.Combine(dir, "PBS.Mdb"), "INSERT INTO Product (Part, Descr, Price1, Active, LPurDate) VALUES ('B100', 'Brake pad', 12.5, -1, '2024-03-05 00:00:00'), ('A200', 'Air filter', 7, 0, NULL);")
        Dim ds = New PeachDBServer.PeachDB().GetDS("Select Part, Descr, Price1, Active, LPurDate from Product order by Part", dir & "\PBS.Mdb", "Product")
        Dim t = ds.Tables("Product")
        Assert.Equal(2, t.Rows.Count)
        ' Ordering by Part puts A200 first, although it was inserted second.
        Assert.Equal("A200", t.Rows(0)("Part"))
        Assert.Equal(GetType(Double), t.Columns("Price1").DataType)
        Assert.Equal(GetType(Boolean), t.Columns("Active").DataType)
        Assert.Equal(GetType(Date), t.Columns("LPurDate").DataType)
        Assert.Equal(12.5, t.Rows(1)("Price1"))
        Assert.Equal(True, t.Rows(1)("Active"))
        Assert.Equal(New Date(2024, 3, 5), t.Rows(1)("LPurDate"))
    End Sub
End Class
