Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip
Imports GemBox.Spreadsheet
Imports System.Net.Mail
Imports System.Web.UI
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Xml.XPath
Imports System.Xml.Serialization

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds a suggested supplier order as text: a header row, then one row for each product whose
    ''' order quantity comes out positive. Fields are joined by "~_" and rows by "~|". A message
    ''' starting with "!" is returned when the database is locked or an error occurs.
    ''' </summary>
    Private Function GenerateMinMaxOrder(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim dbe = New DAO.DBEngine : Dim rsProduct, rsProdCsgn, rsProdAlt, rsInfo, rsPBSInfo, rsBusInfo As DAO.Recordset
        Dim prxPath As String, retS As String = ""
        Dim db As DAO.Database = Nothing, oldDir As String = ""
        Try
            Dim s0 As String = getLockStatus(DBLocation, "READ")
            ' A lock status beginning with "!" is returned as is, before anything is opened.
            If Mid(s0, 1, 1) = "!" Then Return s0

            ' Product pictures are looked for in the pics folder under the application base
            ' folder, named by part number with a .jpg extension.
            prxPath = System.AppDomain.CurrentDomain.BaseDirectory + "pics\"
            ' The location is resolved by the same rules as in GenerateMinMaxLevels. The current
            ' folder is then switched to it and the old folder is kept in oldDir.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            oldDir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            ' Opened read-only, since this method only reads and builds text.
            db = dbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rsInfo = db.OpenRecordset("Info") : rsPBSInfo = db.OpenRecordset("PBSInfo") : rsBusInfo = db.OpenRecordset("BusInfo")
            rsProdCsgn = db.OpenRecordset("ProdCsgn") : rsProdCsgn.Index = "Part"
            rsProdAlt = db.OpenRecordset("ProdAlt") : rsProdAlt.Index = "ProdSupp"

            ' Slot 0 holds the header, and slots 1 to 999 hold product rows. The array is trimmed
            ' to the rows actually used before it is joined.
            Dim retO(1000) As Object
            ' These names also fix the column order of every data row: position N of a product row
            ' holds the value named at position N here. All 54 positions are rewritten for each
            ' qualifying product, so no value carries over from the one before.
            Dim rowO() As Object = {"recordcount", "part", "refpart", "descr", "grpcode", "prefsupp", "location", _
            "instkqty", "available", "localinstkqty", "localavailable", "weight", "packsize", "volume", "picturefile", "notes", "markup", _
            "minlvlqty", "maxlvlqty", "suppordqty", "custordqty", "bkordqty", "price1", "price2", "price3", "price4", "price5", "price6", _
            "avecost", "lastcost", "currcost", "taxcode", "pricelvl", "salqtymtd", "salqtyytd", "salqtyly", "avesale", "lpurdate", _
            "supppart", "suppfob", "suppcost", "unitqty", "orderqty", "uid", "barcode", "subgroup", "areaqtyavailable", "areadetails", "deposit", _
            "useqtymtd", "useqtyytd", "useqtyly", "fixprice", "duty"}
            retO(0) = String.Join("~_", rowO)
            Dim primarySupp As String = ""
            ' The supplier code both selects the products and is used later to find this
            ' supplier's own part number and costs in ProdAlt.
            primarySupp = getO(orderO, 1, "SuppCode")
            Dim qry2 As String = ""
            ' SecondarySupplier matches the code against PrefSupp2 instead of PrefSupp. Each
            ' Exclude flag below turns its filter from = into <>.
            If fnTrue(getO(orderO, 1, "SecondarySupplier")) Then qry2 = "Select * from Product where PrefSupp2='" & Replace(primarySupp, "'", "''") & "'" _
            Else qry2 = "Select * from Product where PrefSupp='" & Replace(primarySupp, "'", "''") & "'"
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then qry2 = qry2 & " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'" Else qry2 = qry2 & " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
            End If
            ' The isnull test keeps products with no group code, which a plain <> comparison would
            ' leave out.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then qry2 = qry2 & " and (grpcode <>'ZZ' or isnull(grpcode)=true) "
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then qry2 = qry2 & " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'" Else qry2 = qry2 & " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then qry2 = qry2 & " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'" Else qry2 = qry2 & " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Location")) > "" Then
                ' With ToLocation set, the two values form an inclusive text range of locations
                ' instead of a single match.
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    qry2 = qry2 & " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    qry2 = qry2 & " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    qry2 = qry2 & " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then qry2 = qry2 & " and active = true  "
            If fnTrue(getO(orderO, 1, "Air")) Then qry2 = qry2 & " and Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) Then qry2 = qry2 & " and Sea = true  "
            qry2 = qry2 & " Order by Part"

            rsProduct = db.OpenRecordset(qry2)
            Dim inStkQty, minQty, maxQty, bkQty, ordQty, suppOrdQty, legOrdQty As Double
            Dim recordcount As Integer = 0
            Dim sw As New Stopwatch : sw.Start()
            ' MoveLast fills in the full count. The header's first field therefore carries the
            ' number of products the query matched, not the number that end up in the order.
            If rsProduct.RecordCount > 0 Then rsProduct.MoveLast(0) : rsProduct.MoveFirst()
            rowO(0) = rsProduct.RecordCount
            retO(0) = String.Join("~_", rowO)
            If rsProduct.RecordCount > 0 Then
                Do While Not rsProduct.EOF
                    ' A blank WHArea, CONSOLIDATED or ALL uses the company-wide figures on
                    ' Product. Any other area reads the part's ProdCsgn row, and a part with no
                    ' row for that area gets all zero quantities.
                    If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                        inStkQty = Val(rsProduct!InStkQty & "")
                        minQty = Val(rsProduct!MinLvlQty & "")
                        maxQty = Val(rsProduct!MaxLvlQty & "")
                        ordQty = Val(rsProduct!CustOrdQty & "") + Val(rsProduct!JCOrdQty & "")
                        bkQty = Val(rsProduct!BkOrdQty & "")
                        suppOrdQty = Val(rsProduct!SuppOrdQty & "")
                    Else
                        rsProdCsgn.Seek("=", Trim(rsProduct!Part & ""), WHArea)
                        If Not rsProdCsgn.NoMatch Then
                            inStkQty = Val(rsProdCsgn!InStkQty & "")
                            minQty = Val(rsProdCsgn!MinLvlQty & "")
                            maxQty = Val(rsProdCsgn!MaxLvlQty & "")
                            ordQty = Val(rsProdCsgn!CustOrdQty & "") + Val(rsProdCsgn!JCOrdQty & "")
                            bkQty = Val(rsProdCsgn!BkOrdQty & "")
                            suppOrdQty = Val(rsProdCsgn!SuppOrdQty & "")
                        Else
                            inStkQty = 0 : minQty = 0 : maxQty = 0 : ordQty = 0 : bkQty = 0 : suppOrdQty = 0
                        End If
                    End If
                    ' Back orders and customer orders count only when Info enables them, and
                    ' negative values are dropped. Negative stock is kept only when
                    ' PBSInfo.RONegative allows it.
                    If bkQty < 0 Or rsInfo!ROBkOrd = False Then bkQty = 0
                    If ordQty < 0 Or rsInfo!ROCustOrd = False Then ordQty = 0
                    If suppOrdQty < 0 Then suppOrdQty = 0
                    If inStkQty < 0 And rsPBSInfo!RONegative = False Then inStkQty = 0
                    ' AllCsgnAreas uses total Product stock even when the other figures come from
                    ' an area row.
                    If fnTrue(getO(orderO, 1, "AllCsgnAreas")) Then inStkQty = Val(rsProduct!InStkQty & "")
                    ' Worked example: a minimum of 10, stock 4, customer orders 2, back orders 1
                    ' and supplier orders already placed 3 gives 10 - 4 + 2 + 1 - 3 = 6, or 7 when
                    ' ROBelow is set. When UpToMax is also set, the maximum-based figure replaces
                    ' this one.
                    If fnTrue(getO(orderO, 1, "UpToMin")) Then
                        legOrdQty = minQty - inStkQty + ordQty + bkQty - suppOrdQty 'Allow for Bkorders
                        If rsInfo!ROBelow = True Then legOrdQty = legOrdQty + 1 'Round up
                    End If
                    If fnTrue(getO(orderO, 1, "UpToMax")) Then legOrdQty = maxQty - inStkQty + ordQty + bkQty - suppOrdQty 'Allow for Bkorders
                    ' With ROMinLvlRequired set, a product whose Product minimum is zero is never
                    ' ordered, even if its area minimum is set.
                    If rsBusInfo!ROMinLvlRequired = True And Val(rsProduct!MinLvlQty & "") = 0 Then legOrdQty = 0
                    If legOrdQty > 0 Then
                        recordcount = recordcount + 1
                        ' The 1000th qualifying product is not stored: the counter steps back and
                        ' the loop ends, leaving at most 999 rows.
                        If recordcount > 999 Then recordcount = recordcount - 1 : Exit Do
                        rowO(0) = recordcount
                        rowO(1) = Trim(rsProduct!Part & "")
                        rowO(2) = Trim(rsProduct!OEM & "")
                        rowO(3) = fnPad(rsProduct!Descr & "")
                        rowO(4) = fnPad(rsProduct!GrpCode & "")
                        rowO(5) = fnPad(rsProduct!PrefSupp & "")
                        rowO(6) = fnPad(rsProduct!Location & "")
                        rowO(7) = Format(Val(rsProduct!InStkQty & ""), "#####0")
                        ' Available is stock less customer orders and job orders.
                        rowO(8) = Format(Val(rsProduct!InStkQty & "") - Val(rsProduct!CustOrdQty & "") - Val(rsProduct!JCOrdQty & ""), "#####0")
                        ' For a named area, the local stock, levels, orders, sales and usage come
                        ' from that part's area row, or are zeros when it has none there.
                        ' Otherwise the same columns repeat the Product figures.
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            rsProdCsgn.Seek("=", rsProduct!Part & "", WHArea)
                            If Not rsProdCsgn.NoMatch Then
                                rowO(9) = Format(Val(rsProdCsgn!Instkqty & ""), "#####0")
                                rowO(10) = Format(Val(rsProdCsgn!Instkqty & "") - Val(rsProdCsgn!CustOrdQty & "") - Val(rsProdCsgn!JCOrdQty & ""), "#####0")
                                rowO(17) = Val(rsProdCsgn!MinLvlQty & "")
                                rowO(18) = Val(rsProdCsgn!MaxLvlQty & "")
                                rowO(19) = Val(rsProdCsgn!SuppOrdQty & "")
                                rowO(20) = Val(rsProdCsgn!CustOrdQty & "")
                                rowO(21) = Val(rsProdCsgn!BkOrdQty & "")
                                rowO(33) = Format(Val(rsProdCsgn!SalQtyMtd & ""), "#####.#0")
                                rowO(34) = Format(Val(rsProdCsgn!SalQtyYtd & ""), "#####.#0")
                                rowO(35) = Format(Val(rsProdCsgn!SalQtyLY & ""), "#####.#0")
                                rowO(49) = Format(Val(rsProdCsgn!UseQtyMtd & ""), "#####.#0")
                                rowO(50) = Format(Val(rsProdCsgn!UseQtyYtd & ""), "#####.#0")
                                rowO(51) = Format(Val(rsProdCsgn!UseQtyLY & ""), "#####.#0")
                                rowO(36) = Format(Val(rsProdCsgn!AveSale & ""), "#####.#0")
                            Else
                                rowO(9) = 0
                                rowO(10) = 0
                                rowO(17) = 0
                                rowO(18) = 0
                                rowO(19) = 0
                                rowO(20) = 0
                                rowO(21) = 0
                                rowO(33) = 0
                                rowO(34) = 0
                                rowO(35) = 0
                                rowO(49) = 0
                                rowO(50) = 0
                                rowO(51) = 0
                                rowO(36) = 0
                            End If
                        Else
                            rowO(9) = Format(Val(rsProduct!InStkQty & ""), "#####0")
                            rowO(10) = Format(Val(rsProduct!InStkQty & "") - Val(rsProduct!CustOrdQty & "") - Val(rsProduct!JCOrdQty & ""), "#####0")
                            rowO(17) = Val(rsProduct!MinLvlQty & "")
                            rowO(18) = Val(rsProduct!MaxLvlQty & "")
                            rowO(19) = Val(rsProduct!SuppOrdQty & "")
                            rowO(20) = Val(rsProduct!CustOrdQty & "")
                            rowO(21) = Val(rsProduct!BkOrdQty & "")
                            rowO(33) = Format(Val(rsProduct!SalQtyMtd & ""), "#####.#0")
                            rowO(34) = Format(Val(rsProduct!SalQtyYtd & ""), "#####.#0")
                            rowO(35) = Format(Val(rsProduct!SalQtyLY & ""), "#####.#0")
                            rowO(49) = Format(Val(rsProduct!UseQtyMtd & ""), "#####.#0")
                            rowO(50) = Format(Val(rsProduct!UseQtyYtd & ""), "#####.#0")
                            rowO(51) = Format(Val(rsProduct!UseQtyLY & ""), "#####.#0")
                            rowO(36) = Format(Val(rsProduct!AveSale & ""), "#####.#0")
                        End If
                        rowO(11) = rsProduct!Weight & ""
                        rowO(12) = rsProduct!PackSize & ""
                        rowO(13) = rsProduct!Volume & ""
                        ' The picture column holds the file name only when the picture file
                        ' exists.
                        If System.IO.File.Exists(prxPath & Trim(rsProduct!Part & "") & ".jpg") Then rowO(14) = Trim(rsProduct!Part & "") & ".jpg" Else rowO(14) = ""
                        rowO(15) = Trim(rsProduct!Notes & "")
                        rowO(16) = Trim(rsProduct!Markup & "")
                        rowO(52) = rsProduct!FixPrice
                        rowO(22) = Val(rsProduct!Price1 & "")
                        rowO(23) = Val(rsProduct!Price2 & "")
                        rowO(24) = Val(rsProduct!Price3 & "")
                        rowO(25) = Val(rsProduct!Price4 & "")
                        rowO(26) = Val(rsProduct!Price5 & "")
                        rowO(27) = Val(rsProduct!Price6 & "")
                        rowO(28) = Val(rsProduct!AveCost & "")
                        rowO(29) = Val(rsProduct!LastCost & "")
                        rowO(30) = Val(rsProduct!CurrCost & "")
                        rowO(31) = rsProduct!TaxCode & ""
                        rowO(32) = rsProduct!PriceLvl & ""
                        rowO(37) = rsProduct!LPurDate & ""

                        ' Supplier part, FOB and cost come from the ProdAlt entry for this part
                        ' and supplier. Without such an entry, the product's own part number is
                        ' used and both costs are left blank.
                        rsProdAlt.Seek("=", Trim(rsProduct!Part & ""), primarySupp)
                        If Not rsProdAlt.NoMatch Then rowO(38) = Trim(rsProdAlt!SuppPart & "") : rowO(39) = Val(rsProdAlt!SuppFOB & "") : rowO(40) = Val(rsProdAlt!SuppCost & "") _
                        Else rowO(38) = Trim(rsProduct!Part & "") : rowO(39) = "" : rowO(40) = "" 'Default to product Table
                        rowO(41) = Trim(rsProduct!UnitQty & "")
                        rowO(42) = legOrdQty
                        rowO(43) = Val(rsProduct!UID & "")
                        rowO(44) = Trim(rsProduct!Barcode & "")
                        rowO(45) = Trim(rsProduct!SubGroup & "")
                        rowO(48) = Trim(rsProduct!Deposit & "")
                        rowO(53) = Trim(rsProduct!Duty & "")
                        rowO(46) = createAreaQty(WHArea, rsProduct, rsProdCsgn)
                        rowO(47) = createAreaDetails(WHArea, rsProduct, rsProdCsgn)
                        retO(recordcount) = String.Join("~_", rowO)
                    End If
                    rsProduct.MoveNext()
                Loop
            End If
            sw.Stop()
            ' Trims the unused slots so the joined text has no trailing empty rows. For example,
            ' three qualifying products leave four entries: the header plus three rows.
            ReDim Preserve retO(recordcount)
            retS = String.Join("~|", retO)
            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfo.Close()
            rsProdCsgn.Close()
            rsProdAlt.Close()
            rsProduct.Close() : db.Close() : ChDir(oldDir) : If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Return retS
        Catch e As Exception
            ' Everything opened is closed. The folder restore has its own Try so that a failure
            ' there cannot replace the original error message.
            PBS.CloseAll(rsInfo, rsPBSInfo, rsBusInfo, rsProdCsgn, rsProdAlt, rsProduct, db)
            Try
                If oldDir > "" Then ChDir(oldDir) : If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Catch
            End Try
            Return "!" & e.Message
        End Try
    End Function

End Class
