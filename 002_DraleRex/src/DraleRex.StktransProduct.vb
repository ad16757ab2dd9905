Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Drawing.Printing
Imports System.IO
Imports System
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "Product Methods"


    ''' <summary>
    ''' Builds a text table of the stock-transaction lines for one transaction id, each line
    ''' enriched with its product, stock-area, customer-part and supplier details. Fields are joined
    ''' with "~_" and records with "~|". Record 0 is a header: the line count, then field names.
    ''' Records 1..n are data rows in "lne" order. If the id has no lines, the result is an empty
    ''' string, not a header. Any failure, including a lock-status failure, comes back as a string
    ''' starting with "!".
    ''' </summary>
    Public Function GetStktransProductDX(ByVal srchID As String, WHArea As String, DBLocation As String, Optional ByVal AreaDetailsYN As Boolean = False) As String
        ' The lock check runs before any path handling or locking. A status beginning with "!" is
        ' passed back to the caller unchanged, so callers can treat the first character as the
        ' error flag.
        Dim LockStatus As String = getLockStatus(DBLocation, "READ")
        If Mid(LockStatus, 1, 1) = "!" Then
            Return LockStatus
        End If
        Dim dbEngine As New DAO.DBEngine
        Dim db1 As DAO.Database
        Dim db2, dbz, db3, db4, dbTrans, dbo, pcsn, palt As DAO.Recordset
        Dim stkTrnSQL As String = ""
        Dim trnsdata As String = ""
        Dim recs As Integer = 0
        ' Pictures are looked up as "<part>.jpg" in this folder under the application base
        ' directory. Only the file name is returned, not the full path.
        Dim picPath As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim areaInfo As String = ""
        Dim smpart As String = ""
        Dim crnt As String = ""
        ' ChDir and ChDrive change the current directory of the whole process. The shared lock
        ' lets only one call at a time move it and put it back.
        SyncLock dirLockDX
        Try
            ' A "./" prefix is resolved against the application base directory, with forward
            ' slashes turned into backslashes, e.g. "./data/shop" becomes base & "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is read as a dotted path. With no dot at all, it gets a
            ' leading backslash ("shop" becomes "\shop"). Otherwise each dot becomes a backslash
            ' ("c:.pbsvb" becomes "c:\pbsvb").
            If (DBLocation > "" And InStr(DBLocation, "\") = 0) Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                Dim l1 As Integer
                For l1 = 1 To Len(DBLocation)
                    If Mid(DBLocation, l1, 1) = "." Then Mid(DBLocation, l1, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The directory is saved before it is changed. crnt stays empty until this point,
            ' which tells the Catch block whether there is anything to restore.
            crnt = CurDir()
            ChDir(DBLocation)
            ' The drive is switched only when the path starts with a drive letter such as "d:". A
            ' path like "\shop" keeps the current drive.
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            ' The database is opened non-exclusive and read-only, using the shared password.
            db1 = dbEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            db2 = db1.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice,PriceLvl2 from Info")
            ' From the settings recordset, only CustomerPart is read below. It decides whether
            ' customer part numbers are looked up.
            dbz = db1.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            ' Activated999 from this recordset decides which stktrans table is queried.
            db3 = db1.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl,Activated999 from BusInfo")
            ' These are table-type recordsets with an Index set so that Seek can be used. Product
            ' is keyed by part. ProdCsgn is keyed by part plus area. ProdAlt is keyed by part plus
            ' supplier.
            db4 = db1.OpenRecordset("Product")
            db4.Index = "Part"
            pcsn = db1.OpenRecordset("ProdCsgn")
            pcsn.Index = "Part"
            palt = db1.OpenRecordset("ProdAlt")
            palt.Index = "ProdSupp"
            Dim activated999YN As Boolean
            activated999YN = db3.Fields("Activated999").Value

            ' msec starts with only the header slot. It is grown to hold one slot per transaction
            ' line once the count is known.
            Dim msec As Object() = New Object(1) {}
            ' mrec has 75 slots. It is first loaded with field names to form the header row, and
            ' then reused for every data row at the same positions.
            Dim mrec As Object() = New Object(74) {}

            mrec(0) = "recordcount"
            mrec(1) = "part"
            mrec(2) = "refpart"
            mrec(3) = "descr"
            mrec(4) = "grpcode"
            mrec(5) = "prefsupp"
            mrec(6) = "location"
            mrec(7) = "instkqty"
            mrec(8) = "available"
            mrec(9) = "localinstkqty"
            mrec(10) = "localavailable"
            mrec(11) = "weight"
            mrec(12) = "packsize"
            mrec(13) = "volume"
            mrec(14) = "picturefile"
            mrec(15) = "notes"
            mrec(16) = "markup"
            mrec(17) = "minlvlqty"
            mrec(18) = "maxlvlqty"
            mrec(19) = "suppordqty"
            mrec(20) = "custordqty"
            mrec(21) = "bkordqty"
            mrec(22) = "price1"
            mrec(23) = "price2"
            mrec(24) = "price3"
            mrec(25) = "price4"
            mrec(26) = "price5"
            mrec(27) = "price6"
            mrec(28) = "avecost"
            mrec(29) = "lastcost"
            mrec(30) = "currcost"
            mrec(31) = "taxcode"
            mrec(32) = "pricelvl"
            mrec(33) = "salqtymtd"
            mrec(34) = "salqtyytd"
            mrec(35) = "salqtyly"
            mrec(36) = "avesale"
            mrec(37) = "lpurdate"
            mrec(38) = "supppart"
            mrec(39) = "suppfob"
            mrec(40) = "suppcost"
            mrec(41) = "unitqty"
            mrec(42) = "orderqty"
            mrec(43) = "refprice"
            mrec(44) = "price"
            mrec(45) = "disc"
            mrec(46) = "qtypricelevels"
            mrec(47) = "barcode"
            mrec(48) = "serialno"
            mrec(49) = "subgroup"
            mrec(50) = "fixprice"
            mrec(51) = "ord"
            mrec(52) = "supp"
            mrec(53) = "bkord"
            mrec(54) = "orderno"
            mrec(55) = "cost"
            mrec(56) = "nett"
            mrec(57) = "partslabour"
            mrec(58) = "status"
            mrec(59) = "id"
            mrec(60) = "profit"
            mrec(61) = "uid"
            mrec(62) = "serialnumbers"
            mrec(63) = "customerpricelevel"
            mrec(64) = "areaqtyavailable"
            mrec(65) = "areadetails"
            mrec(66) = "customerpart"
            mrec(67) = "tag"
            mrec(68) = "zerostock"
            mrec(69) = "deposit"
            mrec(70) = "useqtymtd"
            mrec(71) = "useqtyytd"
            mrec(72) = "useqtyly"
            mrec(73) = "duty"
            mrec(74) = "suspended"

            stkTrnSQL = "Select uid, id, trntype, lne, reference, part, ord,supp ,bkord, supppart, [desc], taxcode, refprice, disc, price, cost, nett, profit,"
            stkTrnSQL = stkTrnSQL & "partslabour, orderno, status, serialno,serialnumbers,suspended"
            ' The pbo table is used when Activated999 is on, or when the id starts with BO, CO, SO
            ' or QT in any case; e.g. "so1234" reads pbo.stktrans and "IN77" reads pbs.stktrans.
            If activated999YN = True Or UCase(Mid(srchID, 1, 2)) = "BO" Or UCase(Mid(srchID, 1, 2)) = "CO" Or UCase(Mid(srchID, 1, 2)) = "SO" Or UCase(Mid(srchID, 1, 2)) = "QT" Then
                stkTrnSQL = stkTrnSQL & " from pbo.stktrans"
            Else
                stkTrnSQL = stkTrnSQL & " from pbs.stktrans"
            End If
            ' Single quotes in the id are doubled so the value stays inside the SQL string
            ' literal.
            stkTrnSQL = stkTrnSQL & " where id = '" & Replace(srchID, "'", "''") & "' order by lne"
            dbTrans = db1.OpenRecordset(stkTrnSQL)

            ' DAO's RecordCount counts only the rows visited so far. Moving last and back first
            ' makes it the full count before it is used for the header and for sizing msec.
            If dbTrans.RecordCount > 0 Then
                dbTrans.MoveLast()
                dbTrans.MoveFirst()
                ' The header's first field is replaced with the line count, so record 0 starts
                ' with the count instead of "recordcount".
                mrec(0) = Trim(Str(dbTrans.RecordCount))
            Else
                mrec(0) = Trim(Str(0))
            End If
            msec(0) = String.Join("~_", mrec)

            If dbTrans.RecordCount > 0 Then
                ' ReDim Preserve keeps the header and gives indices 0..n for n lines. Data rows
                ' fill 1..n.
                ReDim Preserve msec(dbTrans.RecordCount)
                Do While Not dbTrans.EOF
                    Dim xy As Integer
                    ' Every slot is cleared so that product fields from the previous line cannot
                    ' carry over when this line's part is blank or not found.
                    For xy = 0 To mrec.Length - 1
                        mrec(xy) = ""
                    Next
                    ' Each data row also repeats the total line count in field 0.
                    mrec(0) = dbTrans.RecordCount
                    mrec(1) = Trim(dbTrans.Fields("Part").Value & "")
                    mrec(2) = Trim(dbTrans.Fields("SuppPart").Value & "")
                    mrec(3) = Trim(dbTrans.Fields("Desc").Value & "")
                    mrec(51) = Trim(dbTrans.Fields("Ord").Value & "")
                    mrec(52) = Trim(dbTrans.Fields("Supp").Value & "")
                    mrec(53) = Trim(dbTrans.Fields("BkOrd").Value & "")
                    mrec(54) = Trim(dbTrans.Fields("OrderNo").Value & "")
                    mrec(43) = Trim(dbTrans.Fields("RefPrice").Value & "")
                    mrec(44) = Trim(dbTrans.Fields("Price").Value & "")
                    mrec(45) = Trim(dbTrans.Fields("Disc").Value & "")
                    mrec(48) = Trim(dbTrans.Fields("SerialNo").Value & "")
                    mrec(62) = Trim(dbTrans.Fields("SerialNumbers").Value & "")
                    mrec(55) = Trim(dbTrans.Fields("Cost").Value & "")
                    mrec(56) = Trim(dbTrans.Fields("Nett").Value & "")
                    mrec(57) = Trim(dbTrans.Fields("partslabour").Value & "")
                    mrec(58) = Trim(dbTrans.Fields("Status").Value & "")
                    mrec(59) = Trim(dbTrans.Fields("ID").Value & "")
                    mrec(60) = Trim(dbTrans.Fields("Profit").Value & "")
                    mrec(61) = Val(dbTrans.Fields("UID").Value & "")
                    ' The customerpricelevel field is filled with the line's Disc value, the same
                    ' value as field 45.
                    mrec(63) = Trim(dbTrans.Fields("Disc").Value & "")
                    mrec(74) = Trim(dbTrans.Fields("Suspended").Value & "")
                    smpart = Trim(dbTrans.Fields("Part").Value & "")
                    ' Product, stock and supplier fields are filled only when the part is
                    ' non-blank and found in Product. Otherwise the row holds just the transaction
                    ' fields.
                    If smpart > "" Then
                        db4.Seek("=", smpart)
                        If db4.NoMatch = False Then
                            mrec(4) = fnPad(db4.Fields("GrpCode").Value & "")
                            mrec(5) = fnPad(db4.Fields("PrefSupp").Value & "")
                            mrec(6) = fnPad(db4.Fields("Location").Value & "")
                            mrec(7) = formatN1(Val(db4.Fields("InStkQty").Value & ""))
                            ' Available means in stock less customer-ordered less
                            ' job-card-ordered, e.g. 10 - 3 - 2 gives 5.
                            mrec(8) = formatN1(Val(db4.Fields("InStkQty").Value & "") - Val(db4.Fields("CustOrdQty").Value & "") - Val(db4.Fields("JCOrdQty").Value & ""))
                            ' With an area given, the local figures come from the ProdCsgn row for
                            ' this part and area. With no area, they repeat the product-wide
                            ' figures.
                            If WHArea > "" Then
                                pcsn.Seek("=", db4.Fields("Part").Value & "", WHArea)
                                If pcsn.NoMatch = False Then
                                    mrec(9) = formatN1(Val(pcsn.Fields("Instkqty").Value & ""))
                                    mrec(10) = formatN1(Val(pcsn.Fields("Instkqty").Value & "") - Val(pcsn.Fields("CustOrdQty").Value & "") - Val(pcsn.Fields("JCOrdQty").Value & ""))
                                    mrec(17) = formatN1(Val(pcsn.Fields("MinLvlQty").Value & ""))
                                    mrec(18) = formatN1(Val(pcsn.Fields("MaxLvlQty").Value & ""))
                                    mrec(19) = formatN1(Val(pcsn.Fields("SuppOrdQty").Value & ""))
                                    mrec(20) = formatN1(Val(pcsn.Fields("CustOrdQty").Value & ""))
                                    mrec(21) = formatN1(Val(pcsn.Fields("BkOrdQty").Value & ""))
                                    mrec(33) = formatN1(Val(pcsn.Fields("SalQtyMtd").Value & ""))
                                    mrec(34) = formatN1(Val(pcsn.Fields("SalQtyYtd").Value & ""))
                                    mrec(35) = formatN1(Val(pcsn.Fields("SalQtyLY").Value & ""))
                                    mrec(36) = formatN1(Val(pcsn.Fields("AveSale").Value & ""))
                                    mrec(70) = formatN1(Val(pcsn.Fields("UseQtyMtd").Value & ""))
                                    mrec(71) = formatN1(Val(pcsn.Fields("UseQtyYtd").Value & ""))
                                    mrec(72) = formatN1(Val(pcsn.Fields("UseQtyLY").Value & ""))
                                Else
                                    ' No stock row for the area: the quantity fields are set to
                                    ' unformatted 0, while the sales and usage fields (33 to 36,
                                    ' 70 to 72) stay empty.
                                    mrec(9) = 0
                                    mrec(10) = 0
                                    mrec(17) = 0
                                    mrec(18) = 0
                                    mrec(19) = 0
                                    mrec(20) = 0
                                    mrec(21) = 0
                                End If
                            Else
                                mrec(9) = formatN1(Val(db4.Fields("InStkQty").Value & ""))
                                mrec(10) = formatN1(Val(db4.Fields("InStkQty").Value & "") - Val(db4.Fields("CustOrdQty").Value & "") - Val(db4.Fields("JCOrdQty").Value & ""))
                                mrec(17) = formatN1(Val(db4.Fields("MinLvlQty").Value & ""))
                                mrec(18) = formatN1(Val(db4.Fields("MaxLvlQty").Value & ""))
                                mrec(19) = formatN1(Val(db4.Fields("SuppOrdQty").Value & ""))
                                mrec(20) = formatN1(Val(db4.Fields("CustOrdQty").Value & ""))
                                mrec(21) = formatN1(Val(db4.Fields("BkOrdQty").Value & ""))
                                mrec(33) = formatN1(Val(db4.Fields("SalQtyMtd").Value & ""))
                                mrec(34) = formatN1(Val(db4.Fields("SalQtyYtd").Value & ""))
                                mrec(35) = formatN1(Val(db4.Fields("SalQtyLY").Value & ""))
                                mrec(36) = formatN1(Val(db4.Fields("AveSale").Value & ""))
                                mrec(70) = formatN1(Val(db4.Fields("UseQtyMtd").Value & ""))
                                mrec(71) = formatN1(Val(db4.Fields("UseQtyYtd").Value & ""))
                                mrec(72) = formatN1(Val(db4.Fields("UseQtyLY").Value & ""))
                            End If
                            mrec(11) = db4.Fields("Weight").Value & ""
                            mrec(12) = db4.Fields("PackSize").Value & ""
                            mrec(13) = db4.Fields("Volume").Value & ""
                            ' The picture name is given only when the file really exists in the
                            ' pics folder.
                            If File.Exists(picPath & Trim(db4.Fields("Part").Value & "") & ".jpg") Then
                                mrec(14) = Trim(db4.Fields("Part").Value & "") & ".jpg"
                            Else
                                mrec(14) = ""
                            End If
                            mrec(15) = Trim(db4.Fields("Notes").Value & "")
                            mrec(16) = Trim(db4.Fields("Markup").Value & "")
                            mrec(22) = Val(db4.Fields("Price1").Value & "")
                            mrec(23) = Val(db4.Fields("Price2").Value & "")
                            mrec(24) = Val(db4.Fields("Price3").Value & "")
                            mrec(25) = Val(db4.Fields("Price4").Value & "")
                            mrec(26) = Val(db4.Fields("Price5").Value & "")
                            mrec(27) = Val(db4.Fields("Price6").Value & "")
                            mrec(28) = Val(db4.Fields("AveCost").Value & "")
                            mrec(29) = Val(db4.Fields("LastCost").Value & "")
                            mrec(30) = Val(db4.Fields("CurrCost").Value & "")
                            mrec(31) = db4.Fields("TaxCode").Value & ""
                            mrec(32) = db4.Fields("PriceLvl").Value & ""
                            mrec(37) = db4.Fields("LPurDate").Value & ""
                            ' The supplier part, FOB and cost fields start empty. They are filled
                            ' below only for SO and GI lines with a ProdAlt match.
                            mrec(38) = ""
                            mrec(39) = ""
                            mrec(40) = ""
                            mrec(41) = Trim(db4.Fields("UnitQty").Value & "")
                            mrec(42) = ""
                            mrec(46) = ""
                            mrec(47) = Trim(db4.Fields("BarCode").Value & "")
                            mrec(49) = Trim(db4.Fields("SubGroup").Value & "")
                            mrec(50) = Trim(db4.Fields("FixPrice").Value & "")
                            mrec(67) = Trim(db4.Fields("Tag").Value & "")
                            mrec(68) = db4.Fields("ZeroStock").Value & ""
                            mrec(69) = Trim(db4.Fields("Deposit").Value & "")
                            mrec(73) = Trim(db4.Fields("Duty").Value & "")

                            mrec(66) = ""
                            Dim src As String = ""
                            ' For CO, IE and QT lines the Reference is used as the customer code
                            ' when looking up a customer part number.
                            If Trim(dbTrans.Fields("Trntype").Value & "") = "CO" Or Trim(dbTrans.Fields("Trntype").Value & "") = "IE" Or Trim(dbTrans.Fields("Trntype").Value & "") = "QT" Then
                                src = Trim(dbTrans.Fields("Reference").Value & "")
                            End If
                            If src > "" Then
                                If dbz.Fields("CustomerPart").Value = True Then
                                    ' A short-lived recordset is opened for each qualifying line
                                    ' and closed right after. Only its first row is used when
                                    ' several match.
                                    dbo = db1.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(src, "'", "''") & "' and part ='" & Replace(Trim(db4.Fields("Part").Value & ""), "'", "''") & "'")
                                    If dbo.RecordCount > 0 Then
                                        dbo.MoveFirst()
                                        mrec(66) = Trim(dbo.Fields("CustPart").Value & "")

                                    End If
                                    dbo.Close()
                                End If
                            End If

                            Dim poRef As String = ""
                            ' For SO and GI lines the Reference is used as the supplier key when
                            ' seeking the part's ProdAlt row.
                            If Trim(dbTrans.Fields("Trntype").Value & "") = "SO" Or Trim(dbTrans.Fields("Trntype").Value & "") = "GI" Then
                                poRef = Trim(dbTrans.Fields("Reference").Value & "")
                            End If
                            If poRef > "" Then
                                palt.Seek("=", Trim(db4.Fields("Part").Value & ""), poRef)
                                If palt.NoMatch = False Then
                                    mrec(38) = Trim(palt.Fields("SuppPart").Value & "")
                                    mrec(39) = Val(palt.Fields("SuppFOB").Value & "")
                                    mrec(40) = Val(palt.Fields("SuppCost").Value & "")
                                End If
                            End If

                            ' Area details are built only on request. They use the current product
                            ' record and the ProdCsgn recordset, after the seeks above.
                            If AreaDetailsYN Then
                                mrec(64) = createAreaQty(WHArea, db4, pcsn)
                                mrec(65) = createAreaDetails(WHArea, db4, pcsn)
                            Else
                                mrec(64) = ""
                                mrec(65) = ""
                            End If

                        End If
                    End If
                    ' The data row goes at recs + 1 because slot 0 holds the header.
                    msec(recs + 1) = String.Join("~_", mrec)
                    recs = recs + 1
                    dbTrans.MoveNext()
                Loop
                ' areaInfo is set only inside the branch that has lines, so an id with no lines
                ' returns "".
                areaInfo = String.Join("~|", msec)
            End If
            ' On success each recordset and then the database is closed before the directory is
            ' restored.
            db2.Close()
            dbz.Close()
            db3.Close()
            pcsn.Close()
            db4.Close()
            palt.Close()
            dbTrans.Close()
            db1.Close()

            ' The saved directory and its drive are put back, so later calls that use relative
            ' paths start from where they began.
            ChDir(crnt)
            If Mid(crnt, 2, 1) = ":" Then ChDrive(Mid(crnt, 1, 1))
            Return areaInfo
        Catch ex As Exception
            ' On any exception, every handle is handed to CloseAll, including any that were never
            ' opened on this path.
            PBS.CloseAll(dbo, dbTrans, palt, pcsn, db4, db3, dbz, db2, db1)
            ' The directory is restored only if it was saved before the failure.
            If crnt > "" Then
                ChDir(crnt)
                If Mid(crnt, 2, 1) = ":" Then ChDrive(Mid(crnt, 1, 1))
            End If
            ' The error message is returned with a leading "!", the same convention used for
            ' lock-status failures.
            Return "!" & ex.Message
        End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Being Shared, this lock is one object for every page instance, so it serialises calls across
    ''' all requests in the process.
    ''' </summary>
    Private Shared ReadOnly dirLockDX As New Object

#End Region
End Class
