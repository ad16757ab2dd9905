' Test helper for the posting tests: a trading company with a supplier, two branches and a kit,
' dx text built from "Name=Value;Name=Value" rows, and single values read back from a company file.
Imports System.IO

' Posting changes the process's current folder (ChDir to the company), so tests must not post at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module PostingData
    Public ReadOnly TodayText As String = Format(Today, "dd/MM/yyyy")

    Public Function MakePostingCompany() As String
        Dim dir = MakeTradingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"),
            "UPDATE Info SET Recbatchno = 200, PackSlipNo = 300, QuoteNo = 400, SuppOrdNo = 600, TransferNo = 700, JobNo = 800, RfcNo = 900;" &
            "INSERT INTO Supplier (SuppCode, BillTo, Name) VALUES ('S1', 'S1', 'First Supplier');" &
            "INSERT INTO Customer (CustCode, BillTo, Name) VALUES ('A2', 'A2', 'Branch two');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, Price1, Active) VALUES ('P2', 'Disc rotor', 20, 10, 25, -1), ('K1', 'Brake kit', 0, 0, 60, -1);" &
            "INSERT INTO Kit (KitCode, KitPart, KitQty) VALUES ('K1', 'P1', 2), ('K1', 'P2', 1);" &
            "INSERT INTO CsgnArea (Area, Name) VALUES ('A1', 'Branch one'), ('A2', 'Branch two');" &
            "INSERT INTO ProdCsgn (Part, Area, InStkQty, AveCost) VALUES ('P1', 'A1', 6, 4), ('P1', 'A2', 4, 4);")
        Return dir
    End Function

    ''' <summary>dx text: the header row, then (when given) the line rows; each row is "Name=Value;Name=Value".</summary>
    Public Function Dx(header As String, ParamArray lines() As String) As String
        Dim s = Table({header})
        If lines.Length > 0 Then s &= "~~" & Table(lines)
        Return s
    End Function

    Private Function Table(rows() As String) As String
        Dim out = String.Join("~_", rows(0).Split(";"c).Select(Function(p) p.Split("="c)(0)))
        For Each r In rows
            out &= "~|" & String.Join("~_", r.Split(";"c).Select(Function(p) p.Substring(p.IndexOf("="c) + 1)))
        Next
        Return out
    End Function

    Public Function Post(dx As String, trnType As String, dir As String) As String
        Return New DraleRex.DraleRex().UpdateTransactionDX(dx, trnType, dir)
    End Function

    ''' <summary>The first field of the first row of sql on dir\db, Nothing when there is no row or it is Null.</summary>
    Public Function Cell(dir As String, db As String, sql As String) As Object
        Dim odb = New DAO.DBEngine().OpenDatabase(Path.Combine(dir, db))
        Dim rs = odb.OpenRecordset(sql)
        Dim v As Object = Nothing
        If Not rs.EOF AndAlso Not IsDBNull(rs.Fields(0).Value) Then v = rs.Fields(0).Value
        odb.Close()
        Return v
    End Function

    Public Function LogText(dir As String) As String
        Return File.ReadAllText(Path.Combine(dir, "PBSPost.LOG"))
    End Function

    Public Function GoodsInDX(Optional extra As String = "") As String
        Return Dx("SuppCode=S1;BillTo=S1;Name=First Supplier;InvNo=INV77;DueDate=" & TodayText & ";PbsDate=" & TodayText & ";BatchID=0;PBSUser=tester;SubTotal=50;SalesTax=5;Total=55" & extra,
                  "Lne=1;UID=0;Part=P1;StoredPart=P1;Desc=Brake pad;Ord=10;Supp=10;BOrd=0;TaxCode=G;PreTax=5;Nett=50")
    End Function

    Public Function OrderDX(qoType As String) As String
        Return Dx("ID=;CustCode=C1;BillTo=C1;Name=First Customer;QOType=" & qoType & ";UserID=tester;PbsDate=" & TodayText & ";DueDate=" & TodayText & ";BatchID=0;UID=0;SubTotal=50;SalesTax=5;Total=55;OrderNo=PO1;Account=1",
                  "UID=0;Lne=1;Part=P2;Desc=Disc rotor;Ord=2;Supp=0;BOrd=0;Price=25;RefPrice=25;Disc=0;Nett=50;UnitCost=10;TaxCode=G")
    End Function

    Public Function SupplierOrderDX() As String
        Return Dx("ID=;SuppCode=S1;BillTo=S1;Name=First Supplier;PBSUser=tester;UserID=tester;PbsDate=" & TodayText & ";ShipDate=" & TodayText & ";BatchID=0;UID=0;Reference=R1;SubTotal=40;SalesTax=4;Total=44",
                  "UID=0;Lne=1;Part=P1;StoredPart=P1;Desc=Brake pad;Ord=8;Supp=0;BOrd=0;Price=5;RefPrice=5;Nett=40;UnitCost=5;TaxCode=G")
    End Function

    Public Function TransferDX(kind As String) As String
        Return Dx("UID=0;FromArea=A1;ToArea=A2;Status=" & kind & ";OrderNo=T1;DueDate=" & TodayText & ";Reference=move;UserID=tester;DeletedRows=;BatchID=0",
                  "UID=0;Lne=1;Part=P1;Qty=2;Desc=Brake pad")
    End Function
End Module
