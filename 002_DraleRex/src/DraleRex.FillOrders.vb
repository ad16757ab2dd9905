Imports System
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Linq

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds a "~|"-separated list of purchase lines, one "~_"-separated record per product that
    ''' still needs stock, from customer, back and job orders in PBS.Mdb. Returns that text or "!"
    ''' plus the message. Every option comes from orderO through getO.
    ''' </summary>
    Private Function GenerateFillOrders(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim fnR As String
        Dim PBSdb As New DAO.DBEngine
        Dim infoT, pbsinfoT, businfoT, prodT As DAO.Recordset
        Dim soT, csgnoT, altT As DAO.Recordset
        Dim prodTlocal As DAO.Database
        Dim SQL As String
        Dim outputString As String = ""
        Dim oldPath As String = ""
        Try
            Dim picRoot As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' "." means the application base directory, and "./sub/dir" becomes the base directory
            ' plus "sub\dir".
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash follows the same rule as UpdatePartListDX: no dot adds
            ' a leading "\", then every dot becomes "\".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' A trailing "\" is ensured, so "c:\pbsvb" becomes "c:\pbsvb\".
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' ChDir and ChDrive change the current directory for the whole process, so the old
            ' path is kept and put back both after the work and in the Catch.
            oldPath = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            ' The database is opened read-only (third argument), and this method only reads from
            ' it.
            prodTlocal = PBSdb.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            infoT = prodTlocal.OpenRecordset("Info")
            pbsinfoT = prodTlocal.OpenRecordset("PBSInfo")
            businfoT = prodTlocal.OpenRecordset("BusInfo")
            prodT = prodTlocal.OpenRecordset("Product")
            ' The Seek calls below pass part alone for Product, part and area for ProdCsgn, and
            ' part and supplier for ProdAlt. Each index set here must cover those columns in that
            ' order.
            prodT.Index = "Part"
            csgnoT = prodTlocal.OpenRecordset("ProdCsgn")
            csgnoT.Index = "Part"
            altT = prodTlocal.OpenRecordset("ProdAlt")
            altT.Index = "ProdSupp"

            ' Slot 0 holds the header and slots 1 to 999 hold data rows. The loop stops before a
            ' 1000th row, so the last slot is never filled.
            Dim records(1000) As Object
            ' These 54 names fix the position of every value written into fields below; for
            ' example, index 42 is orderqty and 46 is areaqtyavailable. A new column needs a name
            ' here and a matching assignment there.
            Dim fields() As Object = {"recordcount", "part", "refpart", "descr", "grpcode", "prefsupp", "location", "instkqty", "available", "localinstkqty", "localavailable", "weight", "packsize", "volume", "picturefile", "notes", "markup", "minlvlqty", "maxlvlqty", "suppordqty", "custordqty", "bkordqty", "price1", "price2", "price3", "price4", "price5", "price6", "avecost", "lastcost", "currcost", "taxcode", "pricelvl", "salqtymtd", "salqtyytd", "salqtyly", "avesale", "lpurdate", "supppart", "suppfob", "suppcost", "unitqty", "orderqty", "uid", "barcode", "subgroup", "areaqtyavailable", "areadetails", "deposit", "useqtymtd", "useqtyytd", "useqtyly", "fixprice", "duty"}
            records(0) = String.Join("~_", fields)

            ' recOrder collects one row per order line (part, unit quantity) from each source that
            ' is switched on.
            Dim recOrder As New System.Data.DataTable
            recOrder.Columns.Add("Part", Type.GetType("System.String"))
            recOrder.Columns.Add("UnitOrders", Type.GetType("System.Single"))

            Dim filterSupp As String = ""
            ' The supplier option is used only to pick the ProdAlt row that supplies the supplier
            ' part, FOB and cost.
            filterSupp = getO(orderO, 1, "SuppCode")

            ' Each source is read only when its option is true. Its query from GenerateOrderFilter
            ' must return Part and UnitOrders. The RecordCount test keeps MoveFirst off an empty
            ' result.
            If fnTrue(getO(orderO, 1, "FillCO")) Then
                'Customer Orders
                SQL = GenerateOrderFilter(orderO, WHArea, "CO")
                soT = prodTlocal.OpenRecordset(SQL)
                If soT.RecordCount > 0 Then
                    soT.MoveFirst()
                    Do While soT.EOF = False
                        ' A Null part becomes "" and a Null or non-numeric quantity becomes 0.
                        recOrder.Rows.Add(Trim(soT.Fields("Part").Value & ""), Val(soT.Fields("UnitOrders").Value & ""))
                        soT.MoveNext()
                    Loop
                End If
                soT.Close()
            End If

            If fnTrue(getO(orderO, 1, "FillBO")) Then
                'Back Orders
                SQL = GenerateOrderFilter(orderO, WHArea, "BO")
                soT = prodTlocal.OpenRecordset(SQL)
                If soT.RecordCount > 0 Then
                    soT.MoveFirst()
                    Do While soT.EOF = False
                        recOrder.Rows.Add(Trim(soT.Fields("Part").Value & ""), Val(soT.Fields("UnitOrders").Value & ""))
                        soT.MoveNext()
                    Loop
                End If
                soT.Close()
            End If

            If fnTrue(getO(orderO, 1, "FillJC")) Then
                'Job Costing
                SQL = GenerateOrderFilter(orderO, WHArea, "JC")
                soT = prodTlocal.OpenRecordset(SQL)
                If soT.RecordCount > 0 Then
                    soT.MoveFirst()
                    Do While soT.EOF = False
                        recOrder.Rows.Add(Trim(soT.Fields("Part").Value & ""), Val(soT.Fields("UnitOrders").Value & ""))
                        soT.MoveNext()
                    Loop
                End If
                soT.Close()
            End If

            ' Sorting by part puts every line of one part together, which the grouping loop below
            ' relies on.
            Dim recOrderView As System.Data.DataView = recOrder.DefaultView
            recOrderView.Sort = "Part"

            Dim recOrderTot As New System.Data.DataTable
            Dim stockTot As Single = 0

            Dim consolidateOrders As Boolean = fnTrue(getO(orderO, 1, "ConsolidateOrders"))
            Dim adjustStock As Boolean = fnTrue(getO(orderO, 1, "AdjustStock"))

            recOrderTot.Columns.Add("Part", Type.GetType("System.String"))
            recOrderTot.Columns.Add("UnitOrders", Type.GetType("System.Single"))
            recOrderTot.Columns.Add("AppliedQty", Type.GetType("System.Single"))
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim oldPart As String = ""
            ' The first line of each part starts a recOrderTot row with AppliedQty 0. With
            ' ConsolidateOrders set, later lines of that part are added into that row. Otherwise
            ' each later line becomes its own row, whose AppliedQty is the sum of the earlier
            ' lines. Orders 5, 3 and 2 give (5,0), (3,5), (2,8) unconsolidated, or one row (10,0)
            ' consolidated.
            For i = 0 To recOrderView.Count - 1
                If recOrderView(i)("Part") <> oldPart Then
                    stockTot = 0
                    recOrderTot.Rows.Add(recOrderView(i)("Part"), recOrderView(i)("UnitOrders"), stockTot)
                    j = j + 1
                Else
                    If consolidateOrders = True Then
                        ' j counts the rows added, so Rows(j - 1) is always the row added last,
                        ' which belongs to the current part.
                        recOrderTot.Rows(j - 1)("UnitOrders") += recOrderView(i)("UnitOrders")
                    Else
                        stockTot += recOrderTot.Rows(j - 1)("UnitOrders")
                        recOrderTot.Rows.Add(recOrderView(i)("Part"), recOrderView(i)("UnitOrders"), stockTot)
                        j = j + 1
                    End If
                End If
                oldPart = recOrderView(i)("Part")
            Next
            Dim recOrderTotView As System.Data.DataView = recOrderTot.DefaultView

            Dim sw As New System.Diagnostics.Stopwatch()

            sw.Start()

            Dim ExQty As Double = 0
            Dim tPart As Integer = 0
            Dim instktot As Double = 0
            Dim appliedStock As Integer = 0

            If recOrderTotView.Count > 0 Then
                For i = 0 To recOrderTotView.Count - 1

                    ' A part not found in Product produces no line and no error.
                    prodT.Seek("=", recOrderTotView(i)("Part"))
                    ExQty = recOrderTotView(i)("UnitOrders")
                    If prodT.NoMatch = False Then
                        ' A named area takes stock from that area's ProdCsgn row, or 0 when it has
                        ' none. A blank area, CONSOLIDATED or ALL uses the product's total stock.
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            csgnoT.Seek("=", prodT.Fields("Part").Value & "", WHArea)
                            If csgnoT.NoMatch = False Then
                                instktot = Val(csgnoT.Fields("InStkQty").Value & "")
                            Else
                                instktot = 0
                            End If
                        Else
                            instktot = Val(prodT.Fields("InStkQty").Value & "")
                        End If
                        ' Negative stock counts as 0 unless AdjustNegStk is set.
                        If fnTrue(getO(orderO, 1, "AdjustNegStk")) = False Then
                            If instktot < 0 Then instktot = 0
                        End If
                        ' With AdjustStock, each row is reduced by the stock left after earlier
                        ' lines of the same part. With 6 in stock and rows (5,0), (3,5), (2,8):
                        ' 5-6 is -1, giving no line; 3-(6-5) is 2; and 2-0 is 2, because 6-8 is
                        ' floored at 0. The total, 4, equals 10 ordered less 6 held. appliedStock
                        ' is an Integer, so fractional stock is rounded here.
                        If fnTrue(getO(orderO, 1, "AdjustStock")) = True Then
                            appliedStock = instktot - recOrderTotView(i)("appliedQty")
                            If appliedStock < 0 Then appliedStock = 0
                            ExQty = recOrderTotView(i)("UnitOrders") - appliedStock
                        End If
                        ' OnlyMinLvl drops parts whose Product MinLvlQty is 0, even when an area
                        ' is named.
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) = True Then
                            If Val(prodT.Fields("MinLvlQty").Value & "") = 0 Then
                                ExQty = 0
                            End If
                        End If

                        ' Only a positive remaining quantity produces an output line.
                        If ExQty > 0 Then
                            ' Output stops at 999 lines; any further products are not listed.
                            If tPart >= 999 Then Exit For
                            tPart = tPart + 1
                            ' Every index from 0 to 53 is assigned again for each product, so no
                            ' value carries over from the previous line in the shared fields
                            ' array.
                            fields(0) = tPart
                            fields(1) = Trim(prodT.Fields("Part").Value & "")
                            fields(2) = Trim(prodT.Fields("OEM").Value & "")
                            fields(3) = fnPad(prodT.Fields("Descr").Value & "")
                            fields(4) = fnPad(prodT.Fields("GrpCode").Value & "")
                            fields(5) = fnPad(prodT.Fields("PrefSupp").Value & "")
                            fields(6) = fnPad(prodT.Fields("Location").Value & "")
                            fields(7) = formatN1(Val(prodT.Fields("InStkQty").Value & ""))
                            ' Available is stock on hand less customer-ordered and job-ordered
                            ' quantities.
                            fields(8) = formatN1(Val(prodT.Fields("InStkQty").Value & "") - Val(prodT.Fields("CustOrdQty").Value & "") - Val(prodT.Fields("JCOrdQty").Value & ""))
                            ' For a named area, the area columns come from ProdCsgn, or are 0 when
                            ' the part has no row there. For other areas, they come from the
                            ' product's totals.
                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                csgnoT.Seek("=", prodT.Fields("Part").Value & "", WHArea)
                                If csgnoT.NoMatch = False Then
                                    fields(9) = formatN1(Val(csgnoT.Fields("Instkqty").Value & ""))
                                    fields(10) = formatN1(Val(csgnoT.Fields("Instkqty").Value & "") - Val(csgnoT.Fields("CustOrdQty").Value & "") - Val(csgnoT.Fields("JCOrdQty").Value & ""))
                                    fields(17) = Val(csgnoT.Fields("MinLvlQty").Value & "")
                                    fields(18) = Val(csgnoT.Fields("MaxLvlQty").Value & "")
                                    fields(19) = Val(csgnoT.Fields("SuppOrdQty").Value & "")
                                    fields(20) = Val(csgnoT.Fields("CustOrdQty").Value & "")
                                    fields(21) = Val(csgnoT.Fields("BkOrdQty").Value & "")
                                    fields(33) = Format(Val(csgnoT.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    fields(34) = Format(Val(csgnoT.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    fields(35) = Format(Val(csgnoT.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    fields(49) = Format(Val(csgnoT.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    fields(50) = Format(Val(csgnoT.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    fields(51) = Format(Val(csgnoT.Fields("UseQtyLY").Value & ""), "#####.#0")
                                    fields(36) = Format(Val(csgnoT.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    fields(9) = 0
                                    fields(10) = 0
                                    fields(17) = 0
                                    fields(18) = 0
                                    fields(19) = 0
                                    fields(20) = 0
                                    fields(21) = 0
                                    fields(33) = 0
                                    fields(34) = 0
                                    fields(35) = 0
                                    fields(36) = 0
                                    fields(49) = 0
                                    fields(50) = 0
                                    fields(51) = 0
                                End If
                            Else
                                fields(9) = formatN1(Val(prodT.Fields("InStkQty").Value & ""))
                                fields(10) = formatN1(Val(prodT.Fields("InStkQty").Value & "") - Val(prodT.Fields("CustOrdQty").Value & "") - Val(prodT.Fields("JCOrdQty").Value & ""))
                                fields(17) = Val(prodT.Fields("MinLvlQty").Value & "")
                                fields(18) = Val(prodT.Fields("MaxLvlQty").Value & "")
                                fields(19) = Val(prodT.Fields("SuppOrdQty").Value & "")
                                fields(20) = Val(prodT.Fields("CustOrdQty").Value & "")
                                fields(21) = Val(prodT.Fields("BkOrdQty").Value & "")
                                fields(33) = Format(Val(prodT.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                fields(34) = Format(Val(prodT.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                fields(35) = Format(Val(prodT.Fields("SalQtyLY").Value & ""), "#####.#0")
                                fields(49) = Format(Val(prodT.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                fields(50) = Format(Val(prodT.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                fields(51) = Format(Val(prodT.Fields("UseQtyLY").Value & ""), "#####.#0")
                                fields(36) = Format(Val(prodT.Fields("AveSale").Value & ""), "#####.#0")
                            End If
                            fields(11) = prodT.Fields("Weight").Value & ""
                            fields(12) = prodT.Fields("PackSize").Value & ""
                            fields(13) = prodT.Fields("Volume").Value & ""
                            ' Only the file name is returned, and only when "<part>.jpg" exists in
                            ' the pics folder under the base directory.
                            If System.IO.File.Exists(picRoot & Trim(prodT.Fields("Part").Value & "") & ".jpg") Then
                                fields(14) = Trim(prodT.Fields("Part").Value & "") & ".jpg"
                            Else
                                fields(14) = ""
                            End If
                            fields(15) = ""
                            fields(16) = Trim(prodT.Fields("Markup").Value & "")
                            fields(22) = Val(prodT.Fields("Price1").Value & "")
                            fields(23) = Val(prodT.Fields("Price2").Value & "")
                            fields(24) = Val(prodT.Fields("Price3").Value & "")
                            fields(25) = Val(prodT.Fields("Price4").Value & "")
                            fields(26) = Val(prodT.Fields("Price5").Value & "")
                            fields(27) = Val(prodT.Fields("Price6").Value & "")
                            fields(28) = Val(prodT.Fields("AveCost").Value & "")
                            fields(29) = Val(prodT.Fields("LastCost").Value & "")
                            fields(30) = Val(prodT.Fields("CurrCost").Value & "")
                            fields(31) = prodT.Fields("TaxCode").Value & ""
                            fields(32) = prodT.Fields("PriceLvl").Value & ""
                            fields(37) = prodT.Fields("LPurDate").Value & ""
                            ' When the chosen supplier has no ProdAlt row, the supplier part falls
                            ' back to the product's own part and FOB and cost are left blank.
                            altT.Seek("=", Trim(prodT.Fields("Part").Value & ""), filterSupp)
                            If altT.NoMatch = False Then
                                fields(38) = Trim(altT.Fields("SuppPart").Value & "")
                                fields(39) = Val(altT.Fields("SuppFOB").Value & "")
                                fields(40) = Val(altT.Fields("SuppCost").Value & "")
                            Else
                                fields(38) = Trim(prodT.Fields("Part").Value & "")
                                fields(39) = ""
                                fields(40) = ""
                            End If
                            fields(41) = Trim(prodT.Fields("UnitQty").Value & "")
                            fields(42) = ExQty
                            fields(43) = Val(prodT.Fields("UID").Value & "")
                            fields(44) = Trim(prodT.Fields("Barcode").Value & "")
                            fields(45) = Trim(prodT.Fields("SubGroup").Value & "")
                            fields(48) = Trim(prodT.Fields("Deposit").Value & "")
                            fields(52) = prodT.Fields("FixPrice").Value
                            fields(53) = Trim(prodT.Fields("Duty").Value & "")

                            fields(46) = createAreaQty(WHArea, prodT, csgnoT)
                            fields(47) = createAreaDetails(WHArea, prodT, csgnoT)

                            records(tPart) = String.Join("~_", fields)
                        End If
                    End If

                Next
            End If

            sw.Stop()

            ' ReDim Preserve trims records to the header plus tPart rows, so the join leaves no
            ' empty entries at the end. With 3 lines, the result has 4 "~|"-separated parts.
            ReDim Preserve records(tPart)

            outputString = String.Join("~|", records)

            infoT.Close()
            pbsinfoT.Close()
            businfoT.Close()
            prodT.Close()
            csgnoT.Close()
            altT.Close()
            prodTlocal.Close()
            ' The working directory saved before ChDir is restored now that the database is
            ' closed.
            ChDir(oldPath)
            If Mid(oldPath, 2, 1) = ":" Then ChDrive(Mid(oldPath, 1, 1))

            fnR = outputString
        Catch ex As Exception
            ' On error, the message comes back behind "!". The directory is restored only if it
            ' was captured before the failure.
            fnR = "!" & ex.Message
            PBS.CloseAll(prodTlocal)
            If oldPath > "" Then
                ChDir(oldPath)
                If Mid(oldPath, 2, 1) = ":" Then ChDrive(Mid(oldPath, 1, 1))
            End If
        End Try
        Return fnR
    End Function

End Class
