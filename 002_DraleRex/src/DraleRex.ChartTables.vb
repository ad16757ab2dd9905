Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ' Tables the chart pages fill (ChartDetails, ChartDetailsMonthly); each view is the table's default view.
    Public Product, ProductCurrent, PpAdHoc As DataTable

    Public ReadOnly Property dvProduct As DataView
        Get
            Return Product.DefaultView
        End Get
    End Property

    Public ReadOnly Property dvProductCurrent As DataView
        Get
            Return ProductCurrent.DefaultView
        End Get
    End Property

    Public ReadOnly Property dvPpAdHoc As DataView
        Get
            Return PpAdHoc.DefaultView
        End Get
    End Property

End Class
