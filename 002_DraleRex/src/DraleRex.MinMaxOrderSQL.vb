' Builds a suggested purchase order for one supplier from min/max stock levels and returns it as
' one delimited text block. Order options come from orderO through getO, reorder switches come
' from the first row of a BusInfo query, and product rows come from a SQL statement assembled from
' those options. Each product whose projected stock falls short of its level gets a suggested
' quantity and a 54-field record. Records are joined with "~|" and fields with "~_". The first
' record is a header of field names whose slot 0 holds the fetched row count. Any failure inside
' the Try returns "!" followed by the exception message.
Imports System.IO
Imports System.Web
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib
Imports System.Data.Odbc
Imports System.Web.SessionState
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports M4USMS

Partial Public Class DraleRex
  Inherits System.Web.UI.Page

      ''' <summary>
      ''' WHArea chooses consolidated mode (empty, "CONSOLIDATED" or "ALL", in any case and ignoring
      ''' spaces) or area mode, where quantities come from the ProdCsgn row for that area.
      ''' DBLocation is used only for the reorder-switch query.
      ''' </summary>
      Private Function GenerateMinMaxOrderSQL(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
          Dim ds, dsB, ds2 As DataSet
          Dim dc As DataView
          Dim sql, reply As String
          Dim reply1, sx As String
          Dim Path As String

          ds = New DataSet
          dsB = New DataSet
          ds2 = New DataSet
          dc = New DataView
          reply = ""
          sql = ""
          reply1 = ""
          sx = ""

          ' Only row 0 of this result is read later, for the ROBkOrd, ROCustOrd, RONegative and
          ' ROBelow switches. An empty result makes those reads throw inside the Try, so the
          ' caller gets the "!" error reply.
          sql = "Select Name,ROBkOrd,ROCustOrd,RONegative,ROBelow,ROMinLvlRequired from Info,PbsInfo,Businfo"
          dsB = GetPBSData(sql, "BusInfo", DBLocation)

          Try

              ' Folder checked for <Part>.jpg pictures when each record's picturefile slot is
              ' filled.
              Path = AppDomain.CurrentDomain.BaseDirectory & "pics\"

              ' Slot 0 is the header and slots 1 to 1000 hold product records, matching the
              ' 1000-record cap in the loop.
              Dim objectsT(1000) As Object

              ' Slot positions are the record layout. The header uses these names, and each
              ' product record later overwrites the same positions with values, so index numbers
              ' must stay in step between the two.
              Dim objects(53) As Object
              objects(0) = "recordcount"
              objects(1) = "part"
              objects(2) = "refpart"
              objects(3) = "descr"
              objects(4) = "grpcode"
              objects(5) = "prefsupp"
              objects(6) = "location"
              objects(7) = "instkqty"
              objects(8) = "available"
              objects(9) = "localinstkqty"
              objects(10) = "localavailable"
              objects(11) = "weight"
              objects(12) = "packsize"
              objects(13) = "volume"
              objects(14) = "picturefile"
              objects(15) = "notes"
              objects(16) = "markup"
              objects(17) = "minlvlqty"
              objects(18) = "maxlvlqty"
              objects(19) = "suppordqty"
              objects(20) = "custordqty"
              objects(21) = "bkordqty"
              objects(22) = "price1"
              objects(23) = "price2"
              objects(24) = "price3"
              objects(25) = "price4"
              objects(26) = "price5"
              objects(27) = "price6"
              objects(28) = "avecost"
              objects(29) = "lastcost"
              objects(30) = "currcost"
              objects(31) = "taxcode"
              objects(32) = "pricelvl"
              objects(33) = "salqtymtd"
              objects(34) = "salqtyytd"
              objects(35) = "salqtyly"
              objects(36) = "avesale"
              objects(37) = "lpurdate"
              objects(38) = "supppart"
              objects(39) = "suppfob"
              objects(40) = "suppcost"
              objects(41) = "unitqty"
              objects(42) = "orderqty"
              objects(43) = "uid"
              objects(44) = "barcode"
              objects(45) = "subgroup"
              objects(46) = "areaqtyavailable"
              objects(47) = "areadetails"

              objects(48) = "deposit"
              objects(49) = "useqtymtd"
              objects(50) = "useqtyytd"
              objects(51) = "useqtyly"
              objects(52) = "fixprice"
              objects(53) = "duty"

              ' Provisional header. It is rebuilt once the row count is known.
              objectsT(0) = String.Join("~_", objects)
              Dim SuppCode As String = ""
              SuppCode = getO(orderO, 1, "SuppCode")


              ' The supplier columns SuppPart, SuppProd, SuppCost and SuppFob come from the
              ' ProdAlt join below. They are empty when the product has no ProdAlt row for this
              ' supplier.
              reply1 = "Product.UID,Product.Part,Product.OEM,Product.Descr, Product.BarCode, PrefSupp,PrefSupp2,GrpCode,SubGroup,Category,Product.Location,Product.Active,Air,Sea,TaxCode, PriceLvl,Duty,Deposit"
              reply1 = reply1 & " ,Weight, PackSize, Volume,Notes,Markup,FixPrice,Price1,Price2,Price3,Price4,Price5,Price6,Product.AveCost,Product.LastCost,Product.CurrCost,Product.LPurDate,UnitQty"

              reply1 = reply1 & " ,Product.InStkQty, Product.MinLvlQty, Product.MaxLvlQty, Product.CustOrdQty, Product.SuppOrdQty,Product.JCOrdQty, Product.BkOrdQty"

              reply1 = reply1 & " ,Product.SalQtyMtd, Product.SalQtyYtd, Product.SalQtyLY, Product.UseQtyMtd, Product.UseQtyYtd,Product.UseQtyLY, Product.AveSale"

              reply1 = reply1 & " ,SuppPart, SuppProd, SuppCost, SuppFob"

              ' In area mode the ProdCsgn columns are aliased with a ProdCsgn prefix so they do
              ' not collide with the same-named Product columns in the row.
              If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then

              Else
                  reply1 = reply1 & " ,ProdCsgn.InStkQty as ProdCsgnInStkQty, ProdCsgn.MinLvlQty as ProdCsgnMinLvlQty, ProdCsgn.MaxLvlQty as ProdCsgnMaxLvlQty"
                  reply1 = reply1 & " ,ProdCsgn.CustOrdQty as ProdCsgnCustOrdQty, ProdCsgn.SuppOrdQty as ProdCsgnSuppOrdQty,ProdCsgn.JCOrdQty as ProdCsgnJCOrdQty, ProdCsgn.BkOrdQty as ProdCsgnBkOrdQty"
                  reply1 = reply1 & " ,ProdCsgn.SalQtyMtd as ProdCsgnSalQtyMtd, ProdCsgn.SalQtyYtd as ProdCsgnSalQtyYtd, ProdCsgn.SalQtyLY as ProdCsgnSalQtyLY"
                  reply1 = reply1 & " ,ProdCsgn.UseQtyMtd as ProdCsgnUseQtyMtd, ProdCsgn.UseQtyYtd as ProdCsgnUseQtyYtd,ProdCsgn.UseQtyLY as ProdCsgnUseQtyLY, ProdCsgn.AveSale as ProdCsgnAveSale"
              End If

              sql = "Select " & reply1
              If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                  ' Single quotes are doubled so the supplier code stays inside its SQL string
                  ' literal. The same replacement is applied to every option value placed in the
                  ' query.
                  sql = sql & " from ( Product left join ProdAlt on (ProdAlt.SuppProd=Product.Part and ProdAlt.SuppCode ='" & Replace(SuppCode, "'", "''") & "' ) )"
              Else
                  sql = sql & " from ( Product left join ProdAlt on (ProdAlt.SuppProd=Product.Part and ProdAlt.SuppCode ='" & Replace(SuppCode, "'", "''") & "' ) )"
                  ' This is a left join, so a product with no row for this area still appears and
                  ' its ProdCsgn fields read as 0 through Val.
                  sql = sql & " left join ProdCsgn on (ProdCsgn.Part = Product.Part and ProdCsgn.Area = '" & Replace(WHArea, "'", "''") & "') "
              End If

              ' The WHERE clause is kept separate so the area query can reuse exactly the same
              ' filters.
              Dim additionalsql As String = ""

              ' SecondarySupplier switches the supplier match from PrefSupp to PrefSupp2. Every
              ' query therefore starts with a supplier condition, and each later filter is
              ' appended with "and".
              If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                  additionalsql = additionalsql & " where PrefSupp='" & Replace(SuppCode, "'", "''") & "'"
              Else
                  additionalsql = additionalsql & " where PrefSupp2='" & Replace(SuppCode, "'", "''") & "'"
              End If

              ' Each of the GrpCode, SubGroup and Category filters applies only when its option is
              ' non-blank. Its Exclude flag turns the equality into an inequality.
              If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                  If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                      additionalsql = additionalsql & " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                  Else
                      additionalsql = additionalsql & " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                  End If
              End If

              If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then
                  additionalsql = additionalsql & " and (grpcode <>'ZZ' or isnull(grpcode)=true) "
              End If

              If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                  If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                      additionalsql = additionalsql & " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                  Else
                      additionalsql = additionalsql & " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                  End If
              End If

              If Trim(getO(orderO, 1, "Category")) > "" Then
                  If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                      additionalsql = additionalsql & " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                  Else
                      additionalsql = additionalsql & " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                  End If
              End If


              ' With only Location set, the match is exact. With ToLocation also set, both bounds
              ' are inclusive string comparisons: "A" to "C" keeps "B7" but drops "C1", because
              ' "C1" sorts after "C".
              If Trim(getO(orderO, 1, "Location")) > "" Then
                  If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                      additionalsql = additionalsql & " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                  Else
                      additionalsql = additionalsql & " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                      additionalsql = additionalsql & " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                  End If
              End If

              ' The ActiveOnly, Air and Sea flags each add a required-true condition and never an
              ' exclusion.
              If fnTrue(getO(orderO, 1, "ActiveOnly")) Then
                  additionalsql = additionalsql & " and active = true  "
              End If

              If fnTrue(getO(orderO, 1, "Air")) Then
                  additionalsql = additionalsql & " and Air = true  "
              End If

              If fnTrue(getO(orderO, 1, "Sea")) Then
                  additionalsql = additionalsql & " and Sea = true  "
              End If

              ' Sorting by part is what lets the loop skip repeated part rows by comparing with
              ' the previous row only.
              sql = sql & additionalsql & " Order by Product.Part"


              ds = getD(sql)

              If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then

              Else
                  ' Area query: it fetches every ProdCsgn row for the filtered products, across
                  ' all areas, to build the per-area availability field.
                  sx = "Select ProdCsgn.Part, ProdCsgn.Area,ProdCsgn.InStkQty, ProdCsgn.CustOrdQty, ProdCsgn.SuppOrdQty, ProdCsgn.BKordQty, ProdCsgn.JCOrdQty, ProdCsgn.InStkQty"
                  sx = sx & " from ProdCsgn inner Join Product on ProdCsgn.Part = Product.Part"
                  sx = sx & additionalsql & " Order by ProdCsgn.Part"

                  ds2 = getD(sx)

                  ' The view is sorted on Part so FindRows can return all area rows for one part.
                  dc = New DataView(ds2.Tables(0), "", "Part", DataViewRowState.CurrentRows)
              End If

              ' minO holds stock on hand, maxO the minimum level and volO the maximum level, each
              ' taken from Product or from the chosen area's ProdCsgn row.
              Dim I1 As Integer = 0
              Dim minO As Double = 0
              Dim maxO As Double = 0
              Dim SuppOrdQtyO As Double = 0
              Dim BKOrdQtyO As Double = 0
              Dim CustOrdQtyO As Double = 0
              Dim JCOrdQtyO As Double = 0
              Dim volO As Double = 0
              Dim suggOrderQty As Double = 0
              Dim C As Integer = 0
              Dim PartO As String = ""

              Dim watch As New Stopwatch()
              watch.Start()

              ' The header count is the number of rows fetched, not the number of suggested lines
              ' returned.
              objects(0) = ds.Tables(0).Rows.Count
              objectsT(0) = String.Join("~_", objects)

              If ds.Tables(0).Rows.Count > 0 Then
                  For I1 = 0 To ds.Tables(0).Rows.Count - 1
                      With ds.Tables(0).Rows(I1)
                          ' Only the first of consecutive rows sharing a part number is used. A
                          ' part can repeat when several ProdAlt rows match the left join.
                          If .Item("Part") <> PartO Then
                              PartO = .Item("Part") & ""
                              If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                                  minO = Val(.Item("InStkQty") & "")
                                  maxO = Val(.Item("MinLvlQty") & "")
                                  volO = Val(.Item("MaxLvlQty") & "")
                                  ' Job-card orders are counted together with customer orders, so
                                  ' both are zeroed together when ROCustOrd is off.
                                  CustOrdQtyO = Val(.Item("CustOrdQty") & "") + Val(.Item("JCOrdQty") & "")
                                  BKOrdQtyO = Val(.Item("BkOrdQty") & "")
                                  SuppOrdQtyO = Val(.Item("SuppOrdQty") & "")
                              Else
                                  minO = Val(.Item("ProdCsgnInStkQty") & "")
                                  maxO = Val(.Item("ProdCsgnMinLvlQty") & "")
                                  volO = Val(.Item("ProdCsgnMaxLvlQty") & "")
                                  CustOrdQtyO = Val(.Item("ProdCsgnCustOrdQty") & "") + Val(.Item("ProdCsgnJCOrdQty") & "")
                                  BKOrdQtyO = Val(.Item("ProdCsgnBkOrdQty") & "")
                                  SuppOrdQtyO = Val(.Item("ProdCsgnSuppOrdQty") & "")
                              End If

                              ' Negative backorder, customer and supplier quantities are treated
                              ' as 0. Backorders and customer orders are also ignored entirely
                              ' when their reorder switch is false.
                              If BKOrdQtyO < 0 Or dsB.Tables(0).Rows(0).Item("ROBkOrd") = False Then BKOrdQtyO = 0
                              If CustOrdQtyO < 0 Or dsB.Tables(0).Rows(0).Item("ROCustOrd") = False Then CustOrdQtyO = 0
                              If SuppOrdQtyO < 0 Then SuppOrdQtyO = 0
                              ' Negative stock is clamped to 0 only when RONegative is false. With
                              ' it true, a stock of -3 lowers the projection and raises the
                              ' suggestion by 3.
                              If minO < 0 And dsB.Tables(0).Rows(0).Item("RONegative") = False Then minO = 0
                              ' AllCsgnAreas replaces the area stock with the company-wide Product
                              ' stock. It runs after the clamp, so a negative total is used as is.
                              If fnTrue(getO(orderO, 1, "AllCsgnAreas")) Then minO = Val(.Item("InStkQty") & "")        ' consider all areas


                              Dim below As Single = 0
                              ' With ROBelow true, the type 1 test becomes projected < min + 1.
                              ' For whole quantities, a part sitting exactly at its minimum then
                              ' also qualifies.
                              If dsB.Tables(0).Rows(0).Item("ROBelow") = True Then below = 1 Else below = 0

                              suggOrderQty = 0

                              ' Projected stock is stock plus customer orders plus backorders
                              ' minus supplier orders. Example: stock 4, customer 1, backorder 0,
                              ' on order 2 gives 3. With min 10 and max 20, type 1 qualifies
                              ' because 3 < 10, and UpToMin suggests 7 while UpToMax suggests 17.
                              ' If both flags are set, UpToMax wins because it is assigned last.
                              If fnVal(getO(orderO, 1, "GenerateType")) = 1 Then
                                  If maxO > 0 And (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO) < (maxO + below) Then
                                      If fnTrue(getO(orderO, 1, "UpToMin")) Then suggOrderQty = maxO - (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO)
                                      If fnTrue(getO(orderO, 1, "UpToMax")) Then suggOrderQty = volO - (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO)
                                  End If
                              End If

                              ' Type 2 triggers on the maximum level instead. The part must have a
                              ' positive maximum and a projection below it, and the same
                              ' UpToMin/UpToMax choice then sets the quantity. Any other
                              ' GenerateType leaves the suggestion at 0, so nothing is listed.
                              If fnVal(getO(orderO, 1, "GenerateType")) = 2 Then
                                  If volO > 0 And (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO) < (volO) Then
                                      If fnTrue(getO(orderO, 1, "UpToMin")) Then suggOrderQty = maxO - (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO)
                                      If fnTrue(getO(orderO, 1, "UpToMax")) Then suggOrderQty = volO - (minO + CustOrdQtyO + BKOrdQtyO - SuppOrdQtyO)
                                  End If
                              End If

                              ' Only a positive suggestion produces a record. UpToMin can yield 0
                              ' or less when the projection already meets the minimum.
                              If suggOrderQty > 0 Then
                                  C += 1
                                  ' The 1001st qualifying part stops the loop with C held at 1000,
                                  ' so later parts are not examined.
                                  If C > 1000 Then
                                      C = 1000
                                      Exit For
                                  End If      ' up to 1000


                                  objects(0) = C
                                  ' Text fields are trimmed, and the padded ones go through fnPad.
                                  ' The objects array is reused across records, so each slot is
                                  ' overwritten here before the record is joined.
                                  objects(1) = Trim(.Item("Part") & "")
                                  objects(2) = Trim(.Item("OEM") & "")
                                  objects(3) = fnPad(.Item("Descr") & "")
                                  objects(4) = fnPad(.Item("GrpCode") & "")
                                  objects(5) = fnPad(.Item("PrefSupp") & "")
                                  objects(6) = fnPad(.Item("Location") & "")
                                  objects(7) = Format(Val(.Item("InStkQty") & ""), "#####0")
                                  ' Company-wide available is stock minus customer and job-card
                                  ' orders, rounded to a whole number. For example, 12 - 3 - 1
                                  ' gives "8". This slot always uses Product values, even in area
                                  ' mode.
                                  objects(8) = Format(Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & ""), "#####0")
                                  ' In area mode, the local, level, order and sales/usage slots
                                  ' come from the aliased ProdCsgn columns. Otherwise they repeat
                                  ' the Product values, so slots 9 and 10 equal slots 7 and 8.
                                  If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                      objects(9) = Format(Val(.Item("ProdCsgnInstkqty") & ""), "#####0")
                                      objects(10) = Format(Val(.Item("ProdCsgnInstkqty") & "") - Val(.Item("ProdCsgnCustOrdQty") & "") - Val(.Item("ProdCsgnJCOrdQty") & ""), "#####0")
                                      objects(17) = Val(.Item("ProdCsgnMinLvlQty") & "")
                                      objects(18) = Val(.Item("ProdCsgnMaxLvlQty") & "")
                                      objects(19) = Val(.Item("ProdCsgnSuppOrdQty") & "")
                                      objects(20) = Val(.Item("ProdCsgnCustOrdQty") & "")
                                      objects(21) = Val(.Item("ProdCsgnBkOrdQty") & "")

                                      objects(33) = Format(Val(.Item("ProdCsgnSalQtyMtd") & ""), "#####.#0")
                                      objects(34) = Format(Val(.Item("ProdCsgnSalQtyYtd") & ""), "#####.#0")
                                      objects(35) = Format(Val(.Item("ProdCsgnSalQtyLY") & ""), "#####.#0")
                                      objects(49) = Format(Val(.Item("ProdCsgnUseQtyMtd") & ""), "#####.#0")
                                      objects(50) = Format(Val(.Item("ProdCsgnUseQtyYtd") & ""), "#####.#0")
                                      objects(51) = Format(Val(.Item("ProdCsgnUseQtyLY") & ""), "#####.#0")
                                      objects(36) = Format(Val(.Item("ProdCsgnAveSale") & ""), "#####.#0")
                                  Else
                                      objects(9) = Format(Val(.Item("InStkQty") & ""), "#####0")
                                      objects(10) = Format(Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & ""), "#####0")
                                      objects(17) = Val(.Item("MinLvlQty") & "")
                                      objects(18) = Val(.Item("MaxLvlQty") & "")
                                      objects(19) = Val(.Item("SuppOrdQty") & "")
                                      objects(20) = Val(.Item("CustOrdQty") & "")
                                      objects(21) = Val(.Item("BkOrdQty") & "")
                                      objects(33) = Format(Val(.Item("SalQtyMtd") & ""), "#####.#0")
                                      objects(34) = Format(Val(.Item("SalQtyYtd") & ""), "#####.#0")
                                      objects(35) = Format(Val(.Item("SalQtyLY") & ""), "#####.#0")
                                      objects(49) = Format(Val(.Item("UseQtyMtd") & ""), "#####.#0")
                                      objects(50) = Format(Val(.Item("UseQtyYtd") & ""), "#####.#0")
                                      objects(51) = Format(Val(.Item("UseQtyLY") & ""), "#####.#0")
                                      objects(36) = Format(Val(.Item("AveSale") & ""), "#####.#0")
                                  End If
                                  objects(11) = .Item("Weight") & ""
                                  objects(12) = .Item("PackSize") & ""
                                  objects(13) = .Item("Volume") & ""

                                  ' The bare file name is stored, not the full path. The slot is
                                  ' empty when no picture file exists.
                                  If File.Exists(Path & Trim(.Item("Part") & "") & ".jpg") Then
                                      objects(14) = Trim(.Item("Part") & "") & ".jpg"
                                  Else
                                      objects(14) = ""
                                  End If
                                  objects(15) = Trim(.Item("Notes") & "")
                                  objects(16) = Trim(.Item("Markup") & "")

                                  objects(52) = .Item("FixPrice")

                                  objects(22) = Val(.Item("Price1") & "")
                                  objects(23) = Val(.Item("Price2") & "")
                                  objects(24) = Val(.Item("Price3") & "")
                                  objects(25) = Val(.Item("Price4") & "")
                                  objects(26) = Val(.Item("Price5") & "")
                                  objects(27) = Val(.Item("Price6") & "")
                                  objects(28) = Val(.Item("AveCost") & "")
                                  objects(29) = Val(.Item("LastCost") & "")
                                  objects(30) = Val(.Item("CurrCost") & "")
                                  objects(31) = .Item("TaxCode") & ""
                                  objects(32) = .Item("PriceLvl") & ""

                                  objects(37) = .Item("LPurDate") & ""
                                  objects(38) = Trim(.Item("SuppPart") & "")
                                  objects(39) = Val(.Item("SuppFOB") & "")
                                  objects(40) = Val(.Item("SuppCost") & "")
                                  objects(41) = Trim(.Item("UnitQty") & "")

                                  ' The suggestion is stored unrounded as a Double, exactly as
                                  ' computed from the projection.
                                  objects(42) = suggOrderQty
                                  objects(43) = Val(.Item("UID") & "")
                                  objects(44) = Trim(.Item("Barcode") & "")
                                  objects(45) = Trim(.Item("SubGroup") & "")
                                  objects(48) = Trim(.Item("Deposit") & "")
                                  objects(53) = Trim(.Item("Duty") & "")

                                  ' sx is set only in area mode, so it acts as the mode test here.
                                  ' In consolidated mode the area field is built from the product
                                  ' row alone, with an empty area and no area rows.
                                  If sx > "" Then
                                      Dim dr As DataRowView() = dc.FindRows(.Item("Part"))
                                      objects(46) = createAreaQtyDRV(WHArea, ds.Tables(0).Rows(I1), dr)
                                  Else
                                      Dim dr As DataRowView() = Nothing
                                      objects(46) = createAreaQtyDRV("", ds.Tables(0).Rows(I1), dr)
                                  End If

                                  ' Records fill slots 1 upward in step with C, keeping slot 0 for
                                  ' the header.
                                  objectsT(C) = String.Join("~_", objects)

                              End If

                          End If
                      End With

                  Next
              End If
              watch.Stop()
              ' Trims the array to the header plus C records, so no empty records are joined. With
              ' no qualifying parts, only the header is returned.
              ReDim Preserve objectsT(C)
              ' Records are separated by "~|" while fields within a record are separated by "~_",
              ' so field values must not contain these pairs.
              reply = String.Join("~|", objectsT)
              Return reply

          Catch ex As Exception
              ' The leading "!" lets callers tell an error message apart from a result, which
              ' always begins with the header's row count.
              Return "!" + ex.Message
          End Try

      End Function

  End Class
