' Export products from the main window: Product.txt holds the header and a line for each product
' the filters let through, its stock capped by the quantity mask.
Imports System.IO

Public Class ExportProductsTests
    <Fact>
    Public Sub ExportProducts_ActiveOnlyLeavesOutInactiveProduct()
        Dim dir = MakeShop()
        Dim f = OpenMainWindow(dir)
        CType(Find(f, "TabControl1"), TabControl).SelectedTab = CType(Find(f, "TabPage2"), TabPage)
        CType(Find(f, "cboOrderDef"), ComboBox).SelectedIndex = 0
        Find(f, "txtGrpCode").Text = ""
        Find(f, "txtPrefSupp").Text = ""
        Find(f, "txtQtyMask").Text = "100"
        Check(f, "chkActiveOnly", True)
        Check(f, "chkPriceList", False)
        Check(f, "chkExportProdHeaders", True)

        Press(f, "btnExportProducts")

        Dim lines = File.ReadAllLines(Path.Combine(dir, "Product", "Product.txt"))
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("Part,Descr,", lines(0))
        Assert.Equal("BP100,Brake pad,,,BRK,,,,100+,49.50,0.00,0.00,0.00,0.00,0.00,20.00,1.5,", lines(1))
    End Sub
End Class
