' Print orders from the print window: the ticked orders are printed to PDF and marked printed,
' whatever order the list is sorted in.
Imports System.ComponentModel
Imports System.IO

Public Class PrintOrdersTests
    <Fact>
    Public Sub PrintSelected_SortedListMarksTheTickedOrderPrinted()
        Dim dir = MakeShop()
        RunSqlite(Path.Combine(dir, "PBO.Mdb"),
            "INSERT INTO PbsTrans (UID, ID, TrnType, CustCode, Name, PackSlip) VALUES (1, 'CO201', 'CO', 'AAA', 'Ann', '201'), (2, 'CO202', 'CO', 'BBB', 'Bob', '202');
            INSERT INTO StkTrans (ID, Lne, Part, Ord, Supp) VALUES ('CO201', 1, 'BP100', 1, 1), ('CO202', 1, 'BP100', 1, 1);")
        OpenMainWindow(dir)
        Using p As New Global.qualenia.PrintOrders
            Check(p, "radOrder", True)
            p.Show()
            Dim grid = CType(Find(p, "DataGridOrders"), DataGridView)
            grid.Sort(grid.Columns(2), ListSortDirection.Descending)
            grid.Rows(0).Cells("Picked").Value = True
            Press(p, "btnPrintSelected")
        End Using

        Dim printed = Rows(Path.Combine(dir, "PBO.Mdb"), "Select ID from PbsTrans where Printed <> 0")
        Assert.Equal({"CO202"}, printed.Cast(Of DataRow).Select(Function(r) r("ID")))
    End Sub
End Class
