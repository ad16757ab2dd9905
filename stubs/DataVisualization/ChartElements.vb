' Stand-in for the ASP.NET Chart control's parts (System.Web.UI.DataVisualization.Charting is not in Mono):
' titles, series with their data points, chart areas and axes, as the ChartDetails pages and their markup use them.

Public Class Title
    Public Property Name As String = ""
    Public Property Text As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        Me.Text = text
    End Sub
End Class

Public Class TitleCollection
    Inherits System.Collections.ObjectModel.Collection(Of Title)

    Public Overloads Function Add(ByVal text As String) As Title
        Dim t As New Title(text)
        Add(t)
        Return t
    End Function

    Default Public Overloads ReadOnly Property Item(ByVal name As String) As Title
        Get
            Return Find(Me, name, Function(t) t.Name)
        End Get
    End Property

    Friend Shared Function Find(Of T)(ByVal items As IEnumerable(Of T), ByVal name As String, ByVal getName As Func(Of T, String)) As T
        For Each item As T In items
            If getName(item) = name Then Return item
        Next
        Throw New ArgumentException("No element named '" & name & "'.")
    End Function
End Class

Public Enum SeriesChartType
    Column
    Line
End Enum

Public Class Series
    Private ReadOnly pointList As New DataPointCollection()

    Public Property Name As String = ""
    Public Property ChartType As SeriesChartType = SeriesChartType.Column
    ''' <summary>Name of the chart area the series is drawn in; empty means the first one.</summary>
    Public Property ChartArea As String = ""
    ''' <summary>Tooltip of each point; #VALX and #VALY stand for the point's X and Y values.</summary>
    Public Property ToolTip As String = ""

    Public ReadOnly Property Points As DataPointCollection
        Get
            Return pointList
        End Get
    End Property
End Class

Public Class SeriesCollection
    Inherits System.Collections.ObjectModel.Collection(Of Series)

    Default Public Overloads ReadOnly Property Item(ByVal name As String) As Series
        Get
            Return TitleCollection.Find(Me, name, Function(s) s.Name)
        End Get
    End Property
End Class

Public Class DataPoint
    Public Property XValue As Double
    Public Property YValues As Double() = {0}
    ''' <summary>The X value when it is not a number, shown as the point's label.</summary>
    Public Property AxisLabel As String = ""
    Public Property IsEmpty As Boolean

    Friend ReadOnly Property XText As String
        Get
            If AxisLabel <> "" Then Return AxisLabel
            Return XValue.ToString()
        End Get
    End Property
End Class

Public Class DataPointCollection
    Inherits System.Collections.ObjectModel.Collection(Of DataPoint)

    ''' <summary>Replaces the points with one for each pair of items: X from xField of xValue's items, the Y values
    ''' from the comma-separated yFields of yValue's items. Items may be DataRowViews, DataRows or other objects.</summary>
    Public Sub DataBindXY(ByVal xValue As IEnumerable, ByVal xField As String, ByVal yValue As IEnumerable, ByVal yFields As String)
        Clear()
        Dim fields() As String = yFields.Split(","c)
        Dim ys As IEnumerator = yValue.GetEnumerator()
        For Each xItem As Object In xValue
            If Not ys.MoveNext() Then Exit For
            Dim p As New DataPoint()
            Dim x As Object = FieldValue(xItem, xField)
            If IsNumber(x) Then
                p.XValue = Convert.ToDouble(x)
            ElseIf x IsNot Nothing AndAlso x IsNot DBNull.Value Then
                p.AxisLabel = x.ToString()
            End If
            Dim values(fields.Length - 1) As Double
            For i As Integer = 0 To fields.Length - 1
                Dim y As Object = FieldValue(ys.Current, fields(i).Trim())
                If y Is Nothing OrElse y Is DBNull.Value Then
                    p.IsEmpty = True
                Else
                    values(i) = Convert.ToDouble(y)
                End If
            Next
            p.YValues = values
            Add(p)
        Next
    End Sub

    Private Shared Function FieldValue(ByVal item As Object, ByVal field As String) As Object
        If field = "" Then Return item
        If TypeOf item Is DataRowView Then Return DirectCast(item, DataRowView).Row(field)
        If TypeOf item Is DataRow Then Return DirectCast(item, DataRow)(field)
        If TypeOf item Is IDataRecord Then Return DirectCast(item, IDataRecord)(field)
        Dim prop As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(item).Find(field, True)
        If prop Is Nothing Then Throw New ArgumentException("Field '" & field & "' not found.")
        Return prop.GetValue(item)
    End Function

    Private Shared Function IsNumber(ByVal value As Object) As Boolean
        If value Is Nothing Then Return False
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
        End Select
        Return False
    End Function
End Class

Public Class ChartArea
    Private ReadOnly x As New Axis()
    Private ReadOnly y As New Axis()

    Public Property Name As String = ""

    Public ReadOnly Property AxisX As Axis
        Get
            Return x
        End Get
    End Property

    Public ReadOnly Property AxisY As Axis
        Get
            Return y
        End Get
    End Property
End Class

Public Class ChartAreaCollection
    Inherits System.Collections.ObjectModel.Collection(Of ChartArea)

    Default Public Overloads ReadOnly Property Item(ByVal name As String) As ChartArea
        Get
            Return TitleCollection.Find(Me, name, Function(a) a.Name)
        End Get
    End Property
End Class

Public Class Axis
    Private ReadOnly gridPart As New Grid()
    Private ReadOnly labelPart As New LabelStyle()

    Public Property Title As String = ""

    Public ReadOnly Property MajorGrid As Grid
        Get
            Return gridPart
        End Get
    End Property

    Public ReadOnly Property LabelStyle As LabelStyle
        Get
            Return labelPart
        End Get
    End Property
End Class

Public Class Grid
    Public Property Enabled As Boolean = True
End Class

Public Class LabelStyle
    ''' <summary>Label every Interval-th point; 0 chooses a step that keeps labels from overlapping.</summary>
    Public Property Interval As Double
End Class
