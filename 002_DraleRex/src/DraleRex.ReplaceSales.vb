Imports System.IO.StringReader
Imports Microsoft.Reporting.WebForms
Imports System.Web.Mail
Imports System.IO
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Net.Mail

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "Start Generation Functions"

    ''' <summary>
    ''' Lists products to reorder from one supplier, based on invoiced sales in a chosen period.
    ''' Every option is read from orderO through getO with index 1. The result is a DX string: a
    ''' header row of 54 field names, then one "~_"-joined row per product with a positive order
    ''' quantity, rows joined by "~|", at most 999 rows.
    ''' </summary>
    Private Function GenerateReplaceSales(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String

        Dim DBEng As New DAO.DBEngine
        Dim Product, ProdCsgn, prodsupp, Info, PBSInfo, BusInfo As DAO.Recordset
        Dim results, PicturesFolder As String
        results = ""
        Dim PBSdb As DAO.Database = Nothing
        Dim rs2 As DAO.Recordset = Nothing
        Dim PrevPath As String = Nothing

        Try
            'check for record lock on output file
            Dim lockstatus As String
            ' A "!" result from the lock check is returned unchanged.
            lockstatus = getLockStatus(DBLocation, "READ")
            If Mid(lockstatus, 1, 1) = "!" Then Return lockstatus

            PicturesFolder = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' The folder is normalised as in RebalanceProducts: ".", "./sub/dir", bare names with
            ' dots, empty meaning "c:\pbsvb", and a trailing backslash.
            If (DBLocation = ".") Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If (DBLocation = "") Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            ' The current directory is saved and then changed to the database folder and drive. It
            ' is restored at the end, or by RestoreDirQuiet when an error occurs.
            PrevPath = CurDir()
            ChDir(DBLocation)

            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))

            PBSdb = DBEng.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, True, ";pwd=" & dbPwd)
            Info = PBSdb.OpenRecordset("Info")
            PBSInfo = PBSdb.OpenRecordset("PBSInfo")
            BusInfo = PBSdb.OpenRecordset("BusInfo")

            ' Product is sought by part alone. ProdCsgn is sought by part plus warehouse area, and
            ' ProdAlt by part plus supplier, so those two indexes have two fields.
            Product = PBSdb.OpenRecordset("Product")
            Product.Index = "Part"
            ProdCsgn = PBSdb.OpenRecordset("ProdCsgn")
            ProdCsgn.Index = "Part"
            prodsupp = PBSdb.OpenRecordset("ProdAlt")
            prodsupp.Index = "ProdSupp"

            ' col has room for the header plus 999 rows and is trimmed at the end. line holds the
            ' 54 fields in the order of the header names set below.
            Dim col(1000) As Object
            Dim line(53) As Object

            line(0) = "recordcount"
            line(1) = "part"
            line(2) = "refpart"
            line(3) = "descr"
            line(4) = "grpcode"
            line(5) = "prefsupp"
            line(6) = "location"
            line(7) = "instkqty"
            line(8) = "available"
            line(9) = "localinstkqty"
            line(10) = "localavailable"
            line(11) = "weight"
            line(12) = "packsize"
            line(13) = "volume"
            line(14) = "picturefile"
            line(15) = "notes"
            line(16) = "markup"
            line(17) = "minlvlqty"
            line(18) = "maxlvlqty"
            line(19) = "suppordqty"
            line(20) = "custordqty"
            line(21) = "bkordqty"
            line(22) = "price1"
            line(23) = "price2"
            line(24) = "price3"
            line(25) = "price4"
            line(26) = "price5"
            line(27) = "price6"
            line(28) = "avecost"
            line(29) = "lastcost"
            line(30) = "currcost"
            line(31) = "taxcode"
            line(32) = "pricelvl"
            line(33) = "salqtymtd"
            line(34) = "salqtyytd"
            line(35) = "salqtyly"
            line(36) = "avesale"
            line(37) = "lpurdate"
            line(38) = "supppart"
            line(39) = "suppfob"
            line(40) = "suppcost"
            line(41) = "unitqty"
            line(42) = "orderqty"
            line(43) = "uid"
            line(44) = "barcode"
            line(45) = "subgroup"
            line(46) = "areaqtyavailable"
            line(47) = "areadetails"
            line(48) = "deposit"
            line(49) = "useqtymtd"
            line(50) = "useqtyytd"
            line(51) = "useqtyly"
            line(52) = "fixprice"
            line(53) = "duty"

            col(0) = String.Join("~_", line)

            Dim salesSQL As String
            Dim ctr As Integer
            Dim SupAvailable As Double
            Dim SupplierID As String

            SupplierID = ""
            SupplierID = getO(orderO, 1, "SuppCode")


            salesSQL = ""
            ' Sums Supp per part for products joined from Product. Only the FromDate clause adds
            ' WHERE, and every later clause begins with "and". Dates go between # marks as
            ' received.
            salesSQL = "Select stktrans.part, sum(stktrans.supp) as unitSales from stktrans " &
                 "inner join product on product.part = stktrans.part "

            If IsDate(getO(orderO, 1, "FromDate")) Then salesSQL = salesSQL & " where  stktrans.duedate >= #" & getO(orderO, 1, "FromDate") & "#"
            If IsDate(getO(orderO, 1, "ToDate")) Then salesSQL = salesSQL & " and stktrans.duedate <= #" & getO(orderO, 1, "ToDate") & "#"
            ' The invoice limits are compared as text with "IE" in front, so "IE100" sorts before
            ' "IE99". Single quotes are doubled in every value taken from the options.
            If Trim(getO(orderO, 1, "FromInvoice")) > "" Then salesSQL = salesSQL & " and stktrans.id >= 'IE" & Replace(getO(orderO, 1, "FromInvoice"), "'", "''") & "'"
            If Trim(getO(orderO, 1, "ToInvoice")) > "" Then salesSQL = salesSQL & " and stktrans.id <= 'IE" & Replace(getO(orderO, 1, "ToInvoice"), "'", "''") & "'"
            ' In Jet, * is the wildcard, so only transactions whose ID starts with IE are summed.
            salesSQL = salesSQL & " and stktrans.ID Like 'IE*' "

            ' SecondarySupplier switches the supplier match from PrefSupp to PrefSupp2.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                salesSQL = salesSQL & " and Product.PrefSupp='" & Replace(SupplierID, "'", "''") & "'"
            Else
                salesSQL = salesSQL & " and Product.PrefSupp2='" & Replace(SupplierID, "'", "''") & "'"
            End If

            ' Each Exclude flag turns its equality test into <>.
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    salesSQL = salesSQL & " and Product.GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    salesSQL = salesSQL & " and Product.GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If



            ' The isnull test keeps products with no group code, which a plain <> 'ZZ' would drop
            ' because comparing Null yields Null.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then
                salesSQL = salesSQL & " and (product.grpcode <>'ZZ' or isnull(grpcode)=true) "
            End If

            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    salesSQL = salesSQL & " and Product.SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    salesSQL = salesSQL & " and  Product.SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    salesSQL = salesSQL & " and  Product.Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    salesSQL = salesSQL & " and  Product.Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If


            ' A Location on its own matches exactly. Adding ToLocation turns it into an inclusive
            ' text range.
            If Trim(getO(orderO, 1, "Location")) > "" Then
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    salesSQL = salesSQL & " and  Product.Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    salesSQL = salesSQL & " and  Product.Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    salesSQL = salesSQL & " and Product. Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If


            ' A blank area, CONSOLIDATED or ALL (ignoring case) means every area. The same test
            ' chooses between the area figures and the overall figures below.
            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                salesSQL = salesSQL & " and  Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"
            End If

            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then salesSQL = salesSQL & " and  Product.Active = true  "
            If fnTrue(getO(orderO, 1, "Air")) Then salesSQL = salesSQL & " and Product.Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) Then salesSQL = salesSQL & " and Product.Sea = true  "


            salesSQL = salesSQL & " GROUP BY Stktrans.Part"


            rs2 = PBSdb.OpenRecordset(salesSQL)

            Dim sw As New Stopwatch
            Dim productqty As Double

            sw.Start()
            productqty = 0
            ctr = 0
            SupAvailable = 0


            ' MoveLast makes DAO fetch the whole result before the walk restarts at the first
            ' record.
            If rs2.RecordCount > 0 Then
                rs2.MoveLast(0)
                rs2.MoveFirst()
                While Not rs2.EOF

                    Product.Seek("=", rs2.Fields("Part").Value & "")


                    If Not Product.NoMatch Then

                        ' The order quantity starts as the summed sales for the part.
                        productqty = Val(rs2.Fields("unitSales").Value & "")

                        ' In area mode, the available stock is that area's ProdCsgn InStkQty, or 0
                        ' if the area has no row. Otherwise it is the product's overall InStkQty.
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then

                            ProdCsgn.Seek("=", Product.Fields("Part").Value & "", WHArea)

                            If Not ProdCsgn.NoMatch Then
                                SupAvailable = Val(ProdCsgn.Fields("InStkQty").Value & "")
                            Else
                                SupAvailable = 0
                            End If
                        Else
                            SupAvailable = Val(Product.Fields("InStkQty").Value & "")
                        End If

                        ' Unless AdjustNegStk is set, negative stock is treated as 0.
                        If Not fnTrue(getO(orderO, 1, "AdjustNegStk")) Then
                            If SupAvailable < 0 Then SupAvailable = 0
                        End If


                        ' With AdjustStock, the quantity becomes sales minus stock. Sales 12 and
                        ' stock 5 give 7. Stock of -3 gives 12 when clamped to 0, or 15 with
                        ' AdjustNegStk on.
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then productqty = Val(rs2.Fields("unitSales").Value & "") - SupAvailable


                        ' OnlyMinLvl drops products whose Product MinLvlQty is 0, even in area
                        ' mode.
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then
                            If Val(Product.Fields("MinLvlQty").Value & "") = 0 Then productqty = 0
                        End If


                        ' Only a positive quantity produces a row.
                        If productqty > 0 Then

                            ' The 1000th qualifying product ends the walk, and ctr steps back to
                            ' 999 so the final trim of col keeps only filled slots.
                            ctr = ctr + 1
                            If ctr > 999 Then
                                ctr = ctr - 1
                                Exit While
                            End If
                            ' All 54 slots are rewritten for every row, so nothing carries over
                            ' from the previous product.
                            line(0) = ctr
                            line(1) = Trim(Product.Fields("Part").Value & "")
                            line(2) = Trim(Product.Fields("OEM").Value & "")
                            line(3) = fnPad(Product.Fields("Descr").Value & "")
                            line(4) = fnPad(Product.Fields("GrpCode").Value & "")
                            line(5) = fnPad(Product.Fields("PrefSupp").Value & "")
                            line(6) = fnPad(Product.Fields("Location").Value & "")
                            line(7) = formatN1(Val(Product.Fields("InStkQty").Value & ""))
                            ' Available means stock less customer and job orders: 20 − 6 − 4 gives
                            ' 10.
                            line(8) = formatN1(Val(Product.Fields("InStkQty").Value & "") - Val(Product.Fields("CustOrdQty").Value & "") - Val(Product.Fields("JCOrdQty").Value & ""))

                            ' In area mode the local figures come from the area's ProdCsgn row, or
                            ' are 0 if that row is missing. Otherwise they repeat the Product
                            ' figures, so localinstkqty then equals instkqty.
                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then

                                ProdCsgn.Seek("=", Product.Fields("Part").Value & "", WHArea)

                                If Not ProdCsgn.NoMatch Then
                                    line(9) = formatN1(Val(ProdCsgn.Fields("Instkqty").Value & ""))
                                    line(10) = formatN1(Val(ProdCsgn.Fields("Instkqty").Value & "") - Val(ProdCsgn.Fields("CustOrdQty").Value & "") - Val(ProdCsgn.Fields("JCOrdQty").Value & ""))
                                    line(17) = Val(ProdCsgn.Fields("MinLvlQty").Value & "")
                                    line(18) = Val(ProdCsgn.Fields("MaxLvlQty").Value & "")
                                    line(19) = Val(ProdCsgn.Fields("SuppOrdQty").Value & "")
                                    line(20) = Val(ProdCsgn.Fields("CustOrdQty").Value & "")
                                    line(21) = Val(ProdCsgn.Fields("BkOrdQty").Value & "")

                                    line(33) = Format(Val(ProdCsgn.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    line(34) = Format(Val(ProdCsgn.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    line(35) = Format(Val(ProdCsgn.Fields("SalQtyLY").Value & ""), "#####.#0")

                                    line(49) = Format(Val(ProdCsgn.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    line(50) = Format(Val(ProdCsgn.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    line(51) = Format(Val(ProdCsgn.Fields("UseQtyLY").Value & ""), "#####.#0")

                                    line(36) = Format(Val(ProdCsgn.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    line(9) = 0
                                    line(10) = 0
                                    line(17) = 0
                                    line(18) = 0
                                    line(19) = 0
                                    line(20) = 0
                                    line(21) = 0
                                    line(33) = 0
                                    line(34) = 0
                                    line(35) = 0
                                    line(49) = 0
                                    line(50) = 0
                                    line(51) = 0
                                    line(36) = 0
                                End If
                            Else
                                line(9) = formatN1(Val(Product.Fields("InStkQty").Value & ""))
                                line(10) = formatN1(Val(Product.Fields("InStkQty").Value & "") - Val(Product.Fields("CustOrdQty").Value & "") - Val(Product.Fields("JCOrdQty").Value & ""))
                                line(17) = Val(Product.Fields("MinLvlQty").Value & "")
                                line(18) = Val(Product.Fields("MaxLvlQty").Value & "")
                                line(19) = Val(Product.Fields("SuppOrdQty").Value & "")
                                line(20) = Val(Product.Fields("CustOrdQty").Value & "")
                                line(21) = Val(Product.Fields("BkOrdQty").Value & "")

                                line(33) = Format(Val(Product.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                line(34) = Format(Val(Product.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                line(35) = Format(Val(Product.Fields("SalQtyLY").Value & ""), "#####.#0")

                                line(49) = Format(Val(Product.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                line(50) = Format(Val(Product.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                line(51) = Format(Val(Product.Fields("UseQtyLY").Value & ""), "#####.#0")

                                line(36) = Format(Val(Product.Fields("AveSale").Value & ""), "#####.#0")

                            End If

                            line(11) = Product.Fields("Weight").Value & ""
                            line(12) = Product.Fields("PackSize").Value & ""
                            line(13) = Product.Fields("Volume").Value & ""
                            ' The picture name is filled only when pics\<part>.jpg exists in the
                            ' application folder.
                            If File.Exists(PicturesFolder & Trim(Product.Fields("Part").Value & "") & ".jpg") Then
                                line(14) = Trim(Product.Fields("Part").Value & "") & ".jpg"
                            Else
                                line(14) = ""
                            End If
                            line(15) = ""
                            line(16) = Trim(Product.Fields("Markup").Value & "")

                            line(52) = Product.Fields("FixPrice").Value

                            line(22) = Val(Product.Fields("Price1").Value & "")
                            line(23) = Val(Product.Fields("Price2").Value & "")
                            line(24) = Val(Product.Fields("Price3").Value & "")
                            line(25) = Val(Product.Fields("Price4").Value & "")
                            line(26) = Val(Product.Fields("Price5").Value & "")
                            line(27) = Val(Product.Fields("Price6").Value & "")
                            line(28) = Val(Product.Fields("AveCost").Value & "")
                            line(29) = Val(Product.Fields("LastCost").Value & "")
                            line(30) = Val(Product.Fields("CurrCost").Value & "")
                            line(31) = Product.Fields("TaxCode").Value & ""
                            line(32) = Product.Fields("PriceLvl").Value & ""

                            line(37) = Product.Fields("LPurDate").Value & ""

                            ' The supplier's own part number, FOB and cost come from ProdAlt.
                            ' Without a ProdAlt row, the product's part is used and the two prices
                            ' are left blank.
                            prodsupp.Seek("=", Trim(Product.Fields("Part").Value & ""), SupplierID)

                            If Not prodsupp.NoMatch Then
                                line(38) = Trim(prodsupp.Fields("SuppPart").Value & "")
                                line(39) = Val(prodsupp.Fields("SuppFOB").Value & "")
                                line(40) = Val(prodsupp.Fields("SuppCost").Value & "")
                            Else
                                line(38) = Trim(Product.Fields("Part").Value & "")
                                line(39) = ""
                                line(40) = ""
                            End If

                            line(41) = Trim(Product.Fields("UnitQty").Value & "")
                            line(42) = productqty
                            line(43) = Val(Product.Fields("UID").Value & "")
                            line(44) = Trim(Product.Fields("Barcode").Value & "")

                            line(45) = Trim(Product.Fields("SubGroup").Value & "")

                            line(48) = Trim(Product.Fields("Deposit").Value & "")
                            line(53) = Trim(Product.Fields("Duty").Value & "")

                            ' Both helpers receive the area and the recordsets, which are
                            ' positioned on the current product.
                            line(46) = createAreaQty(WHArea, Product, ProdCsgn)
                            line(47) = createAreaDetails(WHArea, Product, ProdCsgn)


                            ' Row ctr sits below the header in slot 0.
                            col(ctr) = String.Join("~_", line)

                        End If

                    End If

                    rs2.MoveNext()

                End While

            End If

            sw.Stop()

            ' The trim keeps the header plus ctr rows. With no qualifying products the result is
            ' the header line alone.
            ReDim Preserve col(ctr)
            results = String.Join("~|", col)

            Info.Close()
            PBSInfo.Close()
            BusInfo.Close()

            Product.Close()
            ProdCsgn.Close()
            prodsupp.Close()
            rs2.Close()

            PBSdb.Close()
            ' Puts back the directory and drive that were current before the call.
            ChDir(PrevPath)
            If Mid(PrevPath, 2, 1) = ":" Then ChDrive(Mid(PrevPath, 1, 1))

            GenerateReplaceSales = results
        Catch e As Exception
            ' On failure the message is returned with a "!" prefix, every recordset and the
            ' database are closed, and the earlier directory is restored.
            GenerateReplaceSales = "!" & e.Message
            PBS.CloseAll(Info, PBSInfo, BusInfo, Product, ProdCsgn, prodsupp, rs2, PBSdb)
            PBS.RestoreDirQuiet(PrevPath)
        End Try

    End Function


#End Region



End Class
