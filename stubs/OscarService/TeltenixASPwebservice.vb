' Stand-in for the Oscar parts catalogue SOAP service (namespace http://teltenix.com.au/), a server that is
' not reachable here: the five operations DraleRex calls, each answering from the catalogue in oscar.xml,
' which ships inside this library. The user id, authorisation code and caller fields are taken and not checked.
' DraleRex's web host serves it as TeltenixASPwebservice.asmx.

<WebService(Namespace:="http://teltenix.com.au/")>
<WebServiceBinding(Name:="TeltenixASPwebserviceSoap", ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class TeltenixASPwebservice
    Inherits WebService

    Private Shared ReadOnly catalogue As New Lazy(Of DataSet)(AddressOf LoadCatalogue)

    ''' <summary>The values of ReturnField (make, model, year, series, engine) over the vehicles that fit the given
    ''' make, model, year, series and engine, an empty one fitting all; for "details", each fitting vehicle's id
    ''' and "years, details".</summary>
    <WebMethod>
    Public Function VehicleQueryC(UserId As Integer, AuthCode As String, ReturnField As String, make As String, Model As String, Year As String, SeriesChassis As String, Engine As String, AU As Boolean, NZ As Boolean, JD As Boolean, US As Boolean, PA As Boolean, LC As Boolean, MC As Boolean, HC As Boolean, ChassisCheck As Boolean, SeriesCheck As Boolean, UseFiller As Boolean, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Dim field As String = LCase(Trim(ReturnField))
        Dim vehicles = Rows("Vehicle").Where(Function(v) Fits(v("make"), make) AndAlso Fits(v("model"), Model) AndAlso
            Fits(v("series"), SeriesChassis) AndAlso Fits(v("engine"), Engine) AndAlso
            (Trim(Year) = "" OrElse (Val(Year) >= Val(v("yearfrom")) AndAlso Val(Year) <= Val(v("yearto"))))).ToList()
        Dim t As New DataTable("Vehicle")
        If field = "details" Then
            t.Columns.Add("vehicleid")
            t.Columns.Add("details")
            For Each v As DataRow In vehicles
                t.Rows.Add(v("vehicleid"), YearRange(v) & ", " & v("details"))
            Next
        Else
            Dim values As IEnumerable(Of String)
            If field = "year" Then
                values = vehicles.SelectMany(Function(v) Enumerable.Range(CInt(v("yearfrom")), CInt(v("yearto")) - CInt(v("yearfrom")) + 1)).Distinct().OrderBy(Function(y) y).Select(Function(y) CStr(y))
            Else
                If Not {"make", "model", "series", "engine"}.Contains(field) Then Throw New ArgumentException("Unknown return field '" & ReturnField & "'.")
                values = vehicles.Select(Function(v) CStr(v(field))).Distinct().OrderBy(Function(s) s)
            End If
            t.Columns.Add(field)
            For Each s As String In values
                t.Rows.Add(s)
            Next
        End If
        Return Answer(t)
    End Function

    ''' <summary>The part groups (description, partgroup) and their sub-groups (partgroup, subgroup, description).</summary>
    <WebMethod>
    Public Function PartGroupsSubGroupsC(UserId As Integer, AuthCode As String, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Return Answer(catalogue.Value.Tables("PartGroup").Copy(), catalogue.Value.Tables("SubGroup").Copy())
    End Function

    ''' <summary>The vehicle whose VIN pattern the VIN fits: id, make, model, series, engine, details and years; no row if none fits.</summary>
    <WebMethod>
    Public Function AdvancedVinC(UserId As Integer, AuthCode As String, VinString As String, Make As String, Model As String, SubModel As String, year As String, cc As String, engineCode As String, Chassis As String, Series As String, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Dim t As New DataTable("Vehicle")
        For Each c As String In {"vehicleid", "make", "model", "series", "engine", "details", "yearrange"}
            t.Columns.Add(c)
        Next
        Dim vin = Rows("Vin").FirstOrDefault(Function(p) UCase(Trim(VinString)) Like CStr(p("pattern")))
        Dim v = If(vin Is Nothing, Nothing, Rows("Vehicle").FirstOrDefault(Function(r) CStr(r("vehicleid")) = CStr(vin("vehicleid"))))
        If v IsNot Nothing Then t.Rows.Add(v("vehicleid"), v("make"), v("model"), v("series"), v("engine"), v("details"), YearRange(v))
        Return Answer(t)
    End Function

    ''' <summary>The part's pictures (partid, picture) and its dimensions (partid, dimension, value).</summary>
    <WebMethod>
    Public Function GetPicDimC(UserId As Integer, AuthCode As String, PartId As Integer, CallingIp As String, UserCookie As String, UserAccount As String) As DataSet
        Return Answer(OfPart("Picture", PartId), OfPart("Dimension", PartId))
    End Function

    ''' <summary>The parts fitted to the vehicle in the group and sub-group, with the sub-group's description.</summary>
    <WebMethod>
    Public Function PartsListC(UserId As Integer, AuthCode As String, VehicleID As Integer, PartGroup As Integer, SubGroup As Integer, Layout As Integer, CallingIP As String, UserCookie As String, UserAccount As String) As DataSet
        Dim t As DataTable = catalogue.Value.Tables("Part").Clone()
        t.Columns.Add("subcatdescription")
        Dim subcat = Rows("SubGroup").FirstOrDefault(Function(s) Val(s("partgroup")) = PartGroup AndAlso Val(s("subgroup")) = SubGroup)
        For Each p As DataRow In Rows("Part").Where(Function(r) Val(r("vehicleid")) = VehicleID AndAlso Val(r("partgroup")) = PartGroup AndAlso Val(r("subgroup")) = SubGroup)
            Dim n As DataRow = t.Rows.Add(p.ItemArray)
            n("subcatdescription") = subcat("description")
        Next
        Return Answer(t)
    End Function

    Private Shared Function LoadCatalogue() As DataSet
        Dim ds As New DataSet("Oscar")
        Using s = GetType(TeltenixASPwebservice).Assembly.GetManifestResourceStream("oscar.xml")
            ds.ReadXml(s)
        End Using
        Return ds
    End Function

    Private Shared Function Rows(table As String) As IEnumerable(Of DataRow)
        Return catalogue.Value.Tables(table).Rows.Cast(Of DataRow)()
    End Function

    Private Shared Function OfPart(table As String, partId As Integer) As DataTable
        Dim t As DataTable = catalogue.Value.Tables(table).Clone()
        For Each r As DataRow In Rows(table).Where(Function(x) Val(x("partid")) = partId)
            t.ImportRow(r)
        Next
        Return t
    End Function

    Private Shared Function Fits(value As Object, wanted As String) As Boolean
        Return Trim(wanted) = "" OrElse String.Equals(Trim(CStr(value)), Trim(wanted), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function YearRange(v As DataRow) As String
        Return v("yearfrom") & "-" & v("yearto")
    End Function

    Private Shared Function Answer(ParamArray tables() As DataTable) As DataSet
        Dim ds As New DataSet("Oscar")
        ds.Tables.AddRange(tables)
        Return ds
    End Function
End Class
