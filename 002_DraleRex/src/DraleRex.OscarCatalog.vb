Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Math
Imports System.Net.Mail
Imports System.Security
Imports System.Xml.Serialization

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    Private Shared ReadOnly owsLogLock As New Object

    Public Function getOscarUser(ByVal paramUser) As Boolean
        getOscarUser = False
        Dim strPath As String
        Dim oscarFile As String
        ' Server.MapPath(".") gives the page's own folder, so the ini file is always looked up
        ' next to the page and never in the application root.
        strPath = Server.MapPath(".")
        strPath = strPath.Replace("/", "\")
        ' Without an underscore the default OWS.ini is used, and the credentials can come only
        ' from that file.
        If paramUser.split("_").length > 1 Then
            oscarFile = "OWS_" & paramUser.split("_")(1) & ".ini"
            ' With five segments, segment 0 is the query value, 1 is the ini suffix and 2 to 4 are
            ' user, password and account. With six segments everything shifts by one, so segment 2
            ' is ignored. Example: "details_X_12_p_99" gives OWS_X.ini, user 12, password "p" and
            ' account "99".
            If paramUser.split("_").length = 5 Then
                ' Val turns a non-numeric user into 0. That leaves the user open for the ini file
                ' to supply below.
                oscarUser = Val(paramUser.Split("_")(2))
                oscarPwd = Trim(paramUser.Split("_")(3))
                oscarAccount = Trim(paramUser.Split("_")(4))
            End If
            If paramUser.split("_").length = 6 Then
                oscarUser = Val(paramUser.Split("_")(3))
                oscarPwd = Trim(paramUser.Split("_")(4))
                oscarAccount = Trim(paramUser.Split("_")(5))
            End If
        Else
            oscarFile = "OWS.ini"
        End If
        Dim strLine As String
        SyncLock owsLogLock
            ' FileMode.Create truncates the file on every call, so ows.txt only ever holds the
            ' last ini path tried. The shared lock keeps concurrent requests from clashing on the
            ' FileShare.None open.
            Dim fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "ows.txt", FileMode.Create, FileAccess.Write, FileShare.None)
            Dim strWriter As New StreamWriter(fs)
            strWriter.WriteLine(strPath & "\" & oscarFile)
            strWriter.Close()
        End SyncLock
        ' The folder check rejects a suffix such as "..\x" that resolves outside the page folder.
        ' In that case, or when the file is missing, the method returns False and callers stop
        ' with "!OWS User Details not found...".
        If File.Exists(strPath & "\" & oscarFile) AndAlso isInsideFolder(strPath, strPath & "\" & oscarFile) Then
            Dim objStreamReader As StreamReader
            objStreamReader = File.OpenText(strPath & "\" & oscarFile)
            Try
            Do Until objStreamReader.Peek() < 0
                strLine = objStreamReader.ReadLine()
                ' Matching is by substring on the lowercased line, so any line containing "user"
                ' counts. The = 0 and = "" guards keep credentials already taken from the
                ' parameter, so the file only fills in missing ones. A matching line without "="
                ' throws, and the exception reaches the caller's handler.
                If InStr(LCase(strLine), "user", CompareMethod.Binary) > 0 And oscarUser = 0 Then
                    oscarUser = Val(strLine.Split("=")(1))
                End If
                If InStr(LCase(strLine), "pwd", CompareMethod.Binary) > 0 And oscarPwd = "" Then
                    oscarPwd = Trim(strLine.Split("=")(1))
                End If
                If InStr(LCase(strLine), "account", CompareMethod.Binary) > 0 And oscarAccount = "" Then
                    oscarAccount = Trim(strLine.Split("=")(1))
                End If
                ' The reference settings have no guard, so when several lines match, the last one
                ' in the file wins.
                If InStr(LCase(strLine), "refip", CompareMethod.Binary) > 0 Then
                    oscarRefIP = Trim(strLine.Split("=")(1))
                End If
                If InStr(LCase(strLine), "reflcn", CompareMethod.Binary) > 0 Then
                    oscarRefLocation = Trim(strLine.Split("=")(1))
                End If
                If InStr(LCase(strLine), ".mdb", CompareMethod.Binary) > 0 Then
                    oscarRefDB = Trim(strLine.Split("=")(1))
                End If
            Loop
            ' A String compared with > "" means non-empty. When a reference IP is configured but
            ' no .mdb line is found, a default database file name is assumed.
            If oscarRefIP > "" And oscarRefDB = "" Then
                oscarRefDB = "PbsRef.mdb"
            End If
            Finally
                ' Finally closes the reader even when a malformed line throws; the exception still
                ' propagates to the calling method.
                objStreamReader.Close()
            End Try
            getOscarUser = True
        End If
    End Function

    ''' <summary>
    ''' Normalizes both paths with GetFullPath and appends a separator to the base, so a sibling
    ''' folder sharing a prefix does not count as inside. Example: base C:\site becomes "C:\site\";
    ''' C:\site\OWS.ini passes, while C:\site\..\OWS.ini resolves to C:\OWS.ini and fails. The
    ''' comparison ignores case, and any path exception yields False.
    ''' </summary>
    Private Function isInsideFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' returnField carries the query field followed by the underscore-packed credential segments,
    ''' and only segment 0 is kept after getOscarUser has run. For a "details" query, engine may
    ''' list several "|"-separated engines: each gets its own service call, its rows are tagged with
    ''' the query inputs, and they are merged into the first table. Other fields make a single call
    ''' with engine as given. All errors come back as text prefixed with "!".
    ''' </summary>
    Public Function getOscarVehiclesDX(ByVal returnField As String, ByVal make As String, ByVal model As String, ByVal year As String, ByVal series As String, ByVal engine As String) As String
        Try
            Dim msg As String = ""

            Dim oscarServices As New OscarWS.TeltenixASPwebservice

            ' Turns off the Expect: 100-Continue handshake for the whole application domain, so
            ' SOAP requests send their body immediately.
            System.Net.ServicePointManager.Expect100Continue = False

            Dim ds As New DataSet
            Dim i As Integer = 0
            Dim arg As Integer = 0
            Dim dt As New DataTable
            Dim ndt As DataTable
            Dim objNewRow As DataRow

            ' This must run first, because it fills the user, password and account fields passed
            ' to every service call below.
            If getOscarUser(returnField) = False Then
                Return "!OWS User Details not found..."
            End If

            returnField = returnField.Split("_")(0)

            If LCase(returnField) = "details" Then
                ' Example: "V6|V8" produces two service calls, and the V8 rows are appended after
                ' the V6 rows.
                Dim arrEngines() As String = engine.Split("|")
                For arg = 0 To arrEngines.Length - 1
                    If arg = 0 Then
                        dt = oscarServices.VehicleQueryC(oscarUser, oscarPwd, returnField, make, model, year, series, arrEngines(arg), True, False, False, False, True, True, True, True, False, True, False, "", "", oscarAccount).Tables(0)
                        dt.Columns.Add("Make", GetType(System.String))
                        dt.Columns.Add("Model", GetType(System.String))
                        dt.Columns.Add("Year", GetType(System.String))
                        dt.Columns.Add("Series", GetType(System.String))
                        dt.Columns.Add("Engine", GetType(System.String))
                        ' The extra columns repeat the query inputs on each row, so merged rows
                        ' from different engines remain distinguishable in the returned data.
                        dt.Columns.Add("YearRange", GetType(System.String))
                        For i = 0 To dt.Rows.Count - 1
                            Dim locDet As String
                            dt.Rows(i).Item("Make") = make
                            dt.Rows(i).Item("Model") = model
                            dt.Rows(i).Item("Year") = year
                            dt.Rows(i).Item("Series") = series
                            dt.Rows(i).Item("Engine") = arrEngines(arg)
                            ' The service's details text is expected to begin with a year range
                            ' before the first comma. Example: "1998-2002, 4 door" gives YearRange
                            ' "1998-2002" and Details "4 door". Without a comma, both columns hold
                            ' the whole text. "details" and "Details" reach the same column
                            ' because DataTable column lookup ignores case.
                            dt.Rows(i).Item("YearRange") = Trim(CStr(dt.Rows(i).Item("details").split(",")(0)))
                            locDet = Trim(CStr(dt.Rows(i).Item("details")))
                            Dim x As Integer = InStr(locDet, ",")
                            If x > 0 Then
                                ' Mid with the full length as count simply takes the rest of the
                                ' string after the comma.
                                locDet = Mid(locDet, x + 1, Len(locDet))
                            End If
                            dt.Rows(i).Item("Details") = locDet
                        Next
                    Else
                        ' Later engines fill a separate table that gets the same added columns, so
                        ' ImportRow below can copy values into dt by matching column names.
                        ndt = oscarServices.VehicleQueryC(oscarUser, oscarPwd, returnField, make, model, year, series, arrEngines(arg), True, False, False, False, True, True, True, True, False, True, False, "", "", oscarAccount).Tables(0)
                        ndt.Columns.Add("Make", GetType(System.String))
                        ndt.Columns.Add("Model", GetType(System.String))
                        ndt.Columns.Add("Year", GetType(System.String))
                        ndt.Columns.Add("Series", GetType(System.String))
                        ndt.Columns.Add("Engine", GetType(System.String))
                        ndt.Columns.Add("YearRange", GetType(System.String))
                        For i = 0 To ndt.Rows.Count - 1
                            Dim locDet As String
                            ndt.Rows(i).Item("Make") = make
                            ndt.Rows(i).Item("Model") = model
                            ndt.Rows(i).Item("Year") = year
                            ndt.Rows(i).Item("Series") = series
                            ndt.Rows(i).Item("Engine") = arrEngines(arg)
                            ndt.Rows(i).Item("YearRange") = Trim(CStr(ndt.Rows(i).Item("details").split(",")(0)))
                            locDet = Trim(CStr(ndt.Rows(i).Item("details")))
                            Dim x As Integer = InStr(locDet, ",")
                            If x > 0 Then
                                locDet = Mid(locDet, x + 1, Len(locDet))
                            End If
                            ndt.Rows(i).Item("Details") = locDet
                        Next
                        ' ImportRow copies each row's values into dt; a column that exists only in
                        ' ndt would be dropped.
                        For i = 0 To ndt.Rows.Count - 1
                            dt.ImportRow(ndt.Rows(i))
                        Next
                    End If
                Next
            Else
                dt = oscarServices.VehicleQueryC(oscarUser, oscarPwd, returnField, make, model, year, series, engine, True, False, False, False, True, True, True, True, False, True, False, "", "", oscarAccount).Tables(0)
            End If

            msg = CreateDXFromDataTable(dt, 0)

            Return msg
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' One service call returns groups in table 0 and subgroups in table 1. For each group, the
    ''' subgroups whose partgroup equals the group's second column are joined as "id:name" pairs
    ''' separated by commas into the added SubGroups column, e.g. "51:Pads,52:Discs". The scan is
    ''' nested, so the work grows with groups times subgroups.
    ''' </summary>
    Public Function getOscarGroupsDX(ByVal group As String) As String
        Try
            Dim msg As String = ""
            Dim oscarServices As New OscarWS.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim ds As New DataSet
            Dim i As Integer = 0
            Dim x As Integer = 0
            Dim groupID As Integer = 0
            Dim ds1 As DataSet
            Dim dt As New DataTable
            Dim dt1 As New DataTable
            Dim objNewRow As DataRow
            Dim subGroups As String = ""

            If getOscarUser(group) = False Then
                Return "!OWS User Details not found..."
            End If

            group = group.Split("_")(0)
            ds1 = oscarServices.PartGroupsSubGroupsC(oscarUser, oscarPwd, "", "", oscarAccount)
            dt = ds1.Tables(0)
            dt1 = ds1.Tables(1)
            dt.Columns.Add("SubGroups", GetType(System.String))
            For i = 0 To dt.Rows.Count - 1
                ' The group id is read by position, from the second column of the groups table.
                groupID = dt.Rows(i).Item(1)
                subGroups = ""
                For x = 0 To dt1.Rows.Count - 1
                    If dt1.Rows(x).Item("partgroup") = groupID Then
                        ' The comma goes in only before the second and later pairs, so the list
                        ' never starts with a separator.
                        If subGroups > "" Then
                            subGroups = subGroups & ","
                        End If
                        subGroups = subGroups & dt1.Rows(x).Item(1) & ":" & dt1.Rows(x).Item(2)
                    End If
                Next
                ' "subGroups" finds the "SubGroups" column because DataTable column names are
                ' looked up without regard to case.
                dt.Rows(i).Item("subGroups") = subGroups
            Next

            msg = CreateDXFromDataTable(dt, 0)

            Return msg
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Decodes a VIN through AdvancedVinC using only segment 0 of the parameter. When the result
    ''' carries a make column, six columns are renamed to capitalised names so the output matches
    ''' getOscarVehiclesDX. A VehicleDescription column is then built for the first row by joining
    ''' make, model, series, engine and details with spaces.
    ''' </summary>
    Public Function getOscarVINDX(ByVal vinID As String) As String
        Try
            Dim msg As String = ""
            Dim oscarServices As New OscarWS.TeltenixASPwebservice
            System.Net.ServicePointManager.Expect100Continue = False
            Dim dt As New DataTable

            If getOscarUser(vinID) = False Then
                Return "!OWS User Details not found..."
            End If

            vinID = vinID.Split("_")(0)
            dt = oscarServices.AdvancedVinC(oscarUser, oscarPwd, vinID, "", "", "", "", "", "", "", "", "", "", oscarAccount).Tables(0)
            If dt.Columns.Contains("make") Then
                dt.Columns("make").ColumnName = "Make"
                dt.Columns("model").ColumnName = "Model"
                dt.Columns("series").ColumnName = "Series"
                dt.Columns("engine").ColumnName = "Engine"
                dt.Columns("details").ColumnName = "Details"
                dt.Columns("yearrange").ColumnName = "YearRange"
                ' Only row 0 receives a description; any further rows keep DBNull in this column.
                dt.Columns.Add("VehicleDescription")
                If dt.Rows.Count > 0 Then
                    dt.Rows(0)("VehicleDescription") = dt.Rows(0)("Make") & " " & dt.Rows(0)("Model") & " " & dt.Rows(0)("Series") & " " & dt.Rows(0)("Engine") & " " & dt.Rows(0)("Details")
                End If
            Else
                If dt.Rows.Count > 0 Then
                    dt.Rows(0)("VehicleDescription") = dt.Rows(0)("VehicleDescription")
                End If
            End If

            msg = CreateDXFromDataTable(dt, 0)

            Return msg
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Segment 0 must be a numeric part id, because CInt throws otherwise and the message is
    ''' returned with "!". Only the result's second table (index 1) is converted; table 0 is not
    ''' returned.
    ''' </summary>
    Public Function getOscarPicDimDX(ByVal partID As String) As String
        Try
            Dim msg As String = ""

            Dim oscarServices As New OscarWS.TeltenixASPwebservice

            System.Net.ServicePointManager.Expect100Continue = False

            Dim dt As New DataTable

            If getOscarUser(partID) = False Then
                Return "!OWS User Details not found..."
            End If

            partID = partID.Split("_")(0)
            dt = oscarServices.GetPicDimC(oscarUser, oscarPwd, CInt(partID), "", "", oscarAccount).Tables(1)

            msg = CreateDXFromDataTable(dt, 0)

            Return msg

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
