' Fills two product-value charts on postback from the folder chosen in cmbMonths, each titled with
' the Name from Info. chartProduct values stock at CurrCost times InStkQty and chartProductCurrent
' at AveCost times InStkQty, both sorted by that Total descending. Each table is assigned to a p2
' property before its dv view is bound.
Imports System.Web.UI.DataVisualization.Charting


Public Class ChartDetailsMonthly
    Inherits System.Web.UI.Page

    Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            GenerateReport()
        End If
    End Sub
    Private Sub GenerateReport()
        Dim p2 As New DraleRex
        Dim dt, dtinf As DataTable
        Dim ds As DataSet

        Dim strSQL As String
        Dim i As Integer
        Dim dr As DataRow
        Dim filesPath As String


        ' Current reads \PbsVb, and any other selection S reads \PbsVb\S.
        If cmbMonths.Text = "Current" Then
            filesPath = "\PbsVb"
        Else
            filesPath = "\PbsVb" & "\" & cmbMonths.Text
        End If

        strSQL = "Select Name, PbsDate from Info"
        ' Rows(0) of Info must exist, because both titles read its Name.
        dtinf = p2.GetPBSData(strSQL, "Info", filesPath).Tables(0)

        ' Here Total uses CurrCost, so CurrCost 3 with InStkQty 10 plots that Part at 30. The
        ' second query would use AveCost for the same row.
        strSQL = "Select GrpCode, Part, Descr, BarCode, CurrCost, LastCost, AveCost, InStkQty, CurrCost * InStkQty as Total, SalQtyYtd, SalQtyLY, CreateDate from Product Order By Total Desc"

        dt = p2.GetPBSData(strSQL, "Product", filesPath).Tables(0)
        p2.Product = dt

        chartProduct.Titles.Add("Most Expensive Products")
        chartProduct.Titles(0).Text = dtinf.Rows(0)("Name") & " Most Expensive Products "
        ' X comes from Part and Y from Total of the view read back from p2 after Product is set.
        chartProduct.Series(0).Points.DataBindXY(p2.dvProduct, "Part", p2.dvProduct, "Total")

        chartProduct.Series(0).ToolTip = "#VALX = #VALY"
        chartProduct.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        chartProduct.ChartAreas(0).AxisY.MajorGrid.Enabled = False


        If cmbMonths.Text = "Current" Then
            filesPath = "\PbsVb"
        Else
            filesPath = "\PbsVb" & "\" & cmbMonths.Text
        End If

        strSQL = "Select GrpCode, Part, Descr, BarCode, CurrCost, LastCost, AveCost, InStkQty, AveCost * InStkQty as Total, SalQtyYtd, SalQtyLY, CreateDate from Product Order By Total Desc"

        dt = p2.GetPBSData(strSQL, "Product", filesPath).Tables(0)

        p2.ProductCurrent = dt

        chartProductCurrent.Titles.Add("Most Expensive Products")

        chartProductCurrent.Titles(0).Text = dtinf.Rows(0)("Name") & " Most Expensive Products "
        chartProductCurrent.Series(0).Points.DataBindXY(p2.dvProductCurrent, "Part", p2.dvProductCurrent, "Total")

        chartProductCurrent.Series(0).ToolTip = "#VALX = #VALY"
        chartProductCurrent.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        chartProductCurrent.ChartAreas(0).AxisY.MajorGrid.Enabled = False

    End Sub

End Class
