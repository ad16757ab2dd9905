' Fills three charts on postback from data returned by DraleRex.GetPBSData, reading from the
' folder chosen in cmbMonths and titling each chart with the Name from Info. The Product query
' runs twice, feeding chartProduct and chartProductCurrent, and PpAdHoc is filtered and bound to
' ChartAdHoc. Each table is assigned to a p2 property before the matching dv view is bound, so
' keep that order.
Imports System.Web.UI.DataVisualization.Charting


Public Class ChartDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Charts are filled only on postback, so the first request renders them without series data.
    ''' </summary>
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


        ' Current maps to the root folder \PbsVb, and any other selection S maps to \PbsVb\S.
        If cmbMonths.Text = "Current" Then
            filesPath = "\PbsVb"
        Else
            filesPath = "\PbsVb" & "\" & cmbMonths.Text
        End If

        strSQL = "Select Name, PbsDate from Info"
        ' Only Rows(0) of Info is read below, so Info must return at least one row or every title
        ' assignment fails.
        dtinf = p2.GetPBSData(strSQL, "Info", filesPath).Tables(0)

        ' Total is AveCost times InStkQty, sorted descending, so the largest stock values come
        ' first; AveCost 2.50 with InStkQty 40 plots that Part at 100.
        strSQL = "Select GrpCode, Part, Descr, BarCode, CurrCost, LastCost, AveCost, InStkQty, AveCost * InStkQty as Total, SalQtyYtd, SalQtyLY, CreateDate from Product Order By Total Desc"

        dt = p2.GetPBSData(strSQL, "Product", filesPath).Tables(0)
        p2.Product = dt

        chartProduct.Titles.Add("Most Expensive Products")
        chartProduct.Titles(0).Text = dtinf.Rows(0)("Name") & " Most Expensive Products "
        chartProduct.Series(0).Points.DataBindXY(p2.dvProduct, "Part", p2.dvProduct, "Total")

        chartProduct.Series(0).ToolTip = "#VALX = #VALY"
        chartProduct.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        chartProduct.ChartAreas(0).AxisY.MajorGrid.Enabled = False


        ' The folder is derived with the same rule as above, so both product charts read the same
        ' month.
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

        strSQL = "Select *,left(part, 12) as [Part] from PpAdHoc order by part"

        dt = p2.GetPBSData(strSQL, "PpAdHoc", filesPath).Tables(0)

        p2.PpAdHoc = dt
        ' DataView SUBSTRING is 1-based, so a row is kept if the fourth character of Part is not 1
        ' or if YYear is one of the listed years.
        p2.dvPpAdHoc.RowFilter = " (SUBSTRING(Part,4,1) <> '1' or YYear = '2006' Or YYear ='2007' Or YYear ='2008' Or YYear ='2009' Or YYear ='2010')"
        Dim Name As String
        ChartAdHoc.Titles.Add("Ad Hoc")

        ' Current plots SalAmt, while a month folder plots CurrBal and adds the month to the
        ' title. The Y axis title stays Sold Amount in both cases.
        If cmbMonths.Text = "Current" Then
            ChartAdHoc.Titles(0).Text = dtinf.Rows(0)("Name") & " Ad Hoc"
            chartAdHoc.Series(0).Points.DataBindXY(p2.dvPpAdHoc, "part", p2.dvPpAdHoc, "SalAmt")
            chartAdHoc.ChartAreas(0).AxisX.Title = "Part"
        Else
            ChartAdHoc.Titles(0).Text = dtinf.Rows(0)("Name") & " Ad Hoc " & cmbMonths.Text
            chartAdHoc.Series(0).Points.DataBindXY(p2.dvPpAdHoc, "part", p2.dvPpAdHoc, "CurrBal")
            chartAdHoc.ChartAreas(0).AxisX.Title = "Part"
        End If

        chartAdHoc.ChartAreas(0).AxisY.Title = "Sold Amount"
        chartAdHoc.ChartAreas(0).AxisY.MajorGrid.Enabled = False


        chartAdHoc.Series(0).ToolTip = "#VALX = #VALY"
        chartAdHoc.ChartAreas(0).AxisX.LabelStyle.Interval = 0
        chartAdHoc.ChartAreas(0).AxisX.MajorGrid.Enabled = False
        chartAdHoc.ChartAreas(0).AxisY.MajorGrid.Enabled = False



    End Sub

End Class
