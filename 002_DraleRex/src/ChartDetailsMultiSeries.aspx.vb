' Binds one chart of stock value per Part, ordered by Part, for the folder chosen in cmbMonths,
' titled from Info's Name plus the month.
Imports System.Web.UI.DataVisualization.Charting

Public Class ChartDetailsMultiSeries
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


        If cmbMonths.Text = "Current" Then
            filesPath = "\PbsVb"
        Else
            filesPath = "\PbsVb" & "\" & cmbMonths.Text
        End If

        strSQL = "Select Name, PbsDate from Info"
        dtinf = p2.GetPBSData(strSQL, "Info", filesPath).Tables(0)

        ' Total is AveCost times InStkQty, and DefaultView keeps the query's Part order on the X
        ' axis.
        strSQL = "Select GrpCode, Part, Descr, BarCode,CurrCost, LastCost, AveCost,InStkQty, AveCost * InStkQty as Total,SalQtyYtd, SalQtyLY, CreateDate from Product Order By part"

        dt = p2.GetPBSData(strSQL, "Xls", filesPath).Tables(0)
        chartProduct.Series(0).Points.DataBindXY(dt.DefaultView, "Part", dt.DefaultView, "Total")

        ' Titles(0) is indexed rather than added, so the chart must already have a title.
        ' cmbReport changes only the title wording, not the bound data.
        If cmbReport.Text = "Sold" Then
            chartProduct.Titles(0).Text = dtinf.Rows(0)("Name") & " Most Sold Products by Costs " & cmbMonths.Text
        Else
            chartProduct.Titles(0).Text = dtinf.Rows(0)("Name") & " Most Sold Products by Total " & cmbMonths.Text
        End If
    End Sub

End Class
