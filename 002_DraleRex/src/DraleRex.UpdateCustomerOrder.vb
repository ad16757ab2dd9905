Imports System.Web.Services
Imports System.IO

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Posts a customer order from ds: row 0 of the "Pbstrans" table is the order header, and each
    ''' row of "Stktrans" is a line. All writes to PBS.Mdb and PBO.Mdb happen in one DAO transaction
    ''' that is rolled back on failure. A PackSlip of 0 creates a new order with new packing-slip
    ''' and batch numbers, while a positive PackSlip rewrites that existing order. Success returns
    ''' the packing-slip number as text; failures return a message beginning with "!".
    ''' </summary>
    Public Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String, ByVal dxTrn As String) As String
        Dim Wa As DAO.DBEngine
        Dim e As Integer

        Dim dbMain As DAO.Database
        Dim dbTrans As DAO.Database

        Dim rsPbs As DAO.Recordset
        Dim rsBus As DAO.Recordset
        Dim rsInf As DAO.Recordset
        Dim rsCust As DAO.Recordset
        Dim rsProd As DAO.Recordset
        Dim rsPbsTrn As DAO.Recordset
        Dim rsStkTrn As DAO.Recordset
        Dim rsCGph As DAO.Recordset
        Dim rsPGph As DAO.Recordset
        Dim rsCsgn As DAO.Recordset
        Dim rsCoInv As DAO.Recordset
        Dim rsStkTrnW As DAO.Recordset

        Dim TaxRateG As Single
        Dim TaxRate As Single
        Dim msg As String
        Dim OrderNo As String
        Dim PackSlip As String
        Dim Stat As String
        Dim DueDate, OrderDate As Date
        Dim CustCode As String
        Dim Area As String
        Dim pNo As Double
        Dim NewInvoiceNo As Long
        Dim NewPackSlipNo As Long
        Dim RecBatchNo As Long
        Dim CsgnWH As String
        Dim IncTaxPrice As Short

        Dim TaxRA As Double
        Dim TaxRB As Double
        Dim TaxRC As Double
        Dim TaxRD As Double
        Dim TaxRE As Double
        Dim TaxRF As Double
        Dim TaxRG As Double
        Dim TaxRH As Double
        Dim TaxAm As Double
        Dim SubTotal As Double
        Dim Freight As Double
        Dim TotalGST As Double
        Dim Total As Double
        Dim TotalProfit As Double
        Dim ItemCount As Integer
        Dim TaxEx As Double

        Dim tbs As DataTable
        Dim tbc As DataTable
        Dim xmlArray As String

        Wa = New DAO.DBEngine

        Dim m As Integer
        Dim DXORef As String
        Dim taxCode As String
        Dim Part As String
        Dim suppP As Single
        Dim UPq As String

        msg = ""
        e = 0
        Try
            ' Unlike the location rules in the other methods, "." is not handled here and no
            ' trailing backslash is added. The database names below are appended with their own
            ' leading backslash.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim icnt As Integer

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If

                ' The Mid statement overwrites each dot in place, so "c.data" becomes "c\data".
                For m = 1 To Len(DBLocation)
                    If Mid(DBLocation, m, 1) = "." Then
                        Mid(DBLocation, m, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            tbs = New DataTable

            tbs = ds.Tables("Stktrans")

            tbc = New DataTable

            tbc = ds.Tables("Pbstrans")

            ' Both databases are opened through the same DBEngine, so the single BeginTrans below
            ' covers changes in both files.
            dbMain = Wa.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            dbTrans = Wa.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            rsPbs = dbMain.OpenRecordset("PBSInfo")
            rsBus = dbMain.OpenRecordset("BusInfo")
            rsInf = dbMain.OpenRecordset("Info")
            rsCust = dbMain.OpenRecordset("customer")
            rsProd = dbMain.OpenRecordset("Product")
            rsPbsTrn = dbTrans.OpenRecordset("PbsTrans")
            rsStkTrn = dbTrans.OpenRecordset("StkTrans")
            rsCGph = dbMain.OpenRecordset("CustGrph")
            rsPGph = dbMain.OpenRecordset("ProdGrph")
            rsCsgn = dbMain.OpenRecordset("ProdCsgn")
            rsCoInv = dbMain.OpenRecordset("COInv")
            rsStkTrnW = dbTrans.OpenRecordset("StkTrans")

            ' Every Seek below depends on the index set here. ProdCsgn's Part index is sought with
            ' (Part, Area), and COInv's COPart index with (CustCode, PackSlip, Part).
            rsCsgn.Index = "Part"
            rsCust.Index = "CustCode"
            rsProd.Index = "Part"
            rsPbsTrn.Index = "ID"
            rsStkTrn.Index = "UID"
            rsStkTrnW.Index = "UID"
            rsCGph.Index = "CustCode"
            rsPGph.Index = "Part"
            rsCoInv.Index = "COPart"

            Wa.BeginTrans()


            ' From here on, the handler knows a transaction is open and rolls it back on failure.
            e = -1
            rsPbs.MoveFirst()
            TaxRateG = Val(rsPbs.Fields("TaxRateG").Value & "")
            ' GSTIncPrice says whether prices include tax. It picks between the two tax formulas
            ' used for every line and for freight.
            IncTaxPrice = rsPbs.Fields("GSTIncPrice").Value

            CustCode = tbc.Rows(0).Item("CustCode")
            OrderNo = Val(tbc.Rows(0).Item("OrderNo"))
            PackSlip = tbc.Rows(0).Item("PackSlip")
            Stat = tbc.Rows(0).Item("Status")

            ' A missing or invalid due date falls back to today. The due date also becomes the
            ' ship date and the COInv order date.
            If IsDate(tbc.Rows(0).Item("DueDate")) Then
                DueDate = tbc.Rows(0).Item("DueDate")
            Else
                DueDate = Now.Date
            End If

            Area = tbc.Rows(0).Item("Area")

            rsInf.MoveFirst()
            ' The order date comes from the business date stored in Info, not from the request.
            OrderDate = rsInf.Fields("Pbsdate").Value
            CsgnWH = Trim(rsInf.Fields("CsgnWH").Value & "")

            ' Consignment stock is tracked per area only when CsgnYN is set. An empty CsgnWH turns
            ' off every consignment branch below.
            If rsInf.Fields("CsgnYN").Value = False Then CsgnWH = ""

            ' A new order takes the next PackSlipNo and RecBatchNo from Info: stored values of
            ' 1234 and 88 give slip 1235 and batch 89. These are written back inside the
            ' transaction, so a rollback returns them.
            If Val(PackSlip) = 0 Then
                If EditRec(rsInf) = False Then Throw New Exception("Error-Edit " & rsInf.Name & "-" & errorMessage)
                NewPackSlipNo = Val(rsInf.Fields("PackSlipNo").Value & "") + 1
                rsInf.Fields("PackSlipNo").Value = Trim(Str(NewPackSlipNo))
                RecBatchNo = Val(rsInf.Fields("RecBatchNo").Value & "") + 1
                rsInf.Fields("RecBatchNo").Value = Trim(Str(RecBatchNo))
                If UpdateRec(rsInf) = False Then Throw New Exception("Error-Update" & rsInf.Name & "-" & errorMessage)
            Else
                NewPackSlipNo = Val(PackSlip)
            End If

            xmlArray = ds.GetXml
            ' The incoming DataSet is saved as XML under Store\<slip>.XCO, before any of the
            ' checks below.
            StoreOrder(xmlArray, DBLocation & "\Store\" & Trim(Str(NewPackSlipNo)) & ".XCO")

            rsCust.Seek("=", CustCode)

            ' An unknown customer ends the call without an exception. The transaction is therefore
            ' rolled back and the databases closed here directly.
            If rsCust.NoMatch = True Then
                Wa.Rollback()
                UpdateCustomerOrder = "!Error - No Matching Customer - " & CustCode
                PBS.CloseAll(dbMain, dbTrans)
                Exit Function

            End If

            UPq = ""

            ' An existing order is found by the ID "CO" plus the slip, such as "CO1235". It keeps
            ' its original batch number, and its header record is edited rather than added.
            If Val(PackSlip) > 0 Then

                UPq = "CO" & Trim(PackSlip)
                rsPbsTrn.Seek("=", UPq)

                If rsPbsTrn.NoMatch = True Then
                    Wa.Rollback()
                    UpdateCustomerOrder = "!Error - No Matching Packing Slip - " & Trim(PackSlip)
                    PBS.CloseAll(dbMain, dbTrans)
                    Exit Function
                End If

                RecBatchNo = Val(rsPbsTrn.Fields("BatchNo").Value & "")
                If EditRec(rsPbsTrn) = False Then Throw New Exception("Error-Edit " & rsPbsTrn.Name & "-" & errorMessage)
            Else
                If AddNewRec(rsPbsTrn) = False Then Throw New Exception("Error-AddNew " & rsPbsTrn.Name & "-" & errorMessage)
            End If

            Dim rsUPdt As DAO.Recordset
            Dim stkTrnSQL As String

            ' Before the new lines are written, the effect of the order's old lines is taken back.
            ' Each old line's Supp and Supp × Price are subtracted from the product's and the
            ' consignment area's ordered quantity and value, so Supp 5 at 10.00 removes 5 and
            ' 50.00.
            If Val(PackSlip) > 0 Then
                stkTrnSQL = "Select * from Stktrans where  ID='CO" & Replace(Trim(PackSlip), "'", "''") & "'"
                rsUPdt = dbTrans.OpenRecordset(stkTrnSQL)

                If rsUPdt.RecordCount > 0 Then
                    rsUPdt.MoveFirst()

                    While rsUPdt.EOF = False
                        Part = Trim(rsUPdt.Fields("Part").Value & "")
                        suppP = Val(rsUPdt.Fields("Supp").Value & "")

                        If Part > "" Then


                            rsProd.Seek("=", Part)

                            If rsProd.NoMatch = False Then
                                If EditRec(rsProd) = False Then Throw New Exception("Error-Edit " & rsProd.Name & "-" & errorMessage)

                                rsProd.Fields("CustOrdQty").Value = Val(rsProd.Fields("CustOrdQty").Value & "") - suppP
                                rsProd.Fields("CustOrdVal").Value = Val(rsProd.Fields("CustOrdVal").Value & "") - suppP * Val(rsUPdt.Fields("Price").Value & "")
                                ' LocalQty is recomputed as calcLocalQty minus the updated
                                ' CustOrdQty, and LocalVal is the in-stock quantity at average
                                ' cost.
                                rsProd.Fields("LocalQty").Value = calcLocalQty(Part, rsProd, rsInf, rsCsgn) - Val(rsProd.Fields("CustOrdQty").Value & "")

                                rsProd.Fields("LocalVal").Value = Val(rsProd.Fields("InStkQty").Value & "") * Val(rsProd.Fields("AveCost").Value & "")
                                If UpdateRec(rsProd) = False Then Throw New Exception("Error-Update " & rsProd.Name & "-" & errorMessage)

                                If CsgnWH > "" Then
                                    ' A blank Area is replaced by the consignment warehouse, and
                                    ' that change to Area carries over to every later line in this
                                    ' call.
                                    If Trim(Area) = "" Then Area = CsgnWH

                                    rsCsgn.Seek("=", Part, Area)
                                    If rsCsgn.NoMatch = False Then
                                        If EditRec(rsCsgn) = False Then Throw New Exception("Error-Edit " & rsCsgn.Name & "-" & errorMessage)
                                    Else
                                        ' A missing consignment record for this part and area is
                                        ' created with its key fields. Its counters are then read
                                        ' through Val, so empty values count as 0.
                                        If AddNewRec(rsCsgn) = False Then Throw New Exception("Error-AddNew " & rsCsgn.Name & "-" & errorMessage)
                                        rsCsgn.Fields("Part").Value = Part
                                        rsCsgn.Fields("Area").Value = Area
                                    End If

                                    ' Costs missing on the consignment record are seeded from the
                                    ' product, so LocalVal is not computed at zero cost.
                                    If Val(rsCsgn.Fields("AveCost").Value & "") = 0 And Val(rsProd.Fields("AveCost").Value & "") > 0 Then rsCsgn.Fields("AveCost").Value = Val(rsProd.Fields("AveCost").Value & "")
                                    If Val(rsCsgn.Fields("LastCost").Value & "") = 0 And Val(rsProd.Fields("LastCost").Value & "") > 0 Then rsCsgn.Fields("LastCost").Value = Val(rsProd.Fields("LastCost").Value & "")

                                    rsCsgn.Fields("CustOrdQty").Value = Val(rsCsgn.Fields("CustOrdQty").Value & "") - suppP
                                    rsCsgn.Fields("CustOrdVal").Value = Val(rsCsgn.Fields("CustOrdVal").Value & "") - suppP * Val(rsUPdt.Fields("Price").Value & "")
                                    rsCsgn.Fields("LocalQty").Value = Val(rsCsgn.Fields("InStkQty").Value & "") - Val(rsCsgn.Fields("CustOrdQty").Value & "")
                                    rsCsgn.Fields("LocalVal").Value = Val(rsCsgn.Fields("InStkQty").Value & "") * Val(rsCsgn.Fields("AveCost").Value & "")
                                    If UpdateRec(rsCsgn) = False Then Throw New Exception("Error-Update " & rsCsgn.Name & "-" & errorMessage)
                                End If

                            End If

                        End If


                        If EditRec(rsUPdt) = False Then Throw New Exception("Error-Edit " & rsUPdt.Name & "-" & errorMessage)
                        ' BatchNo 0 marks each old line as pending. Lines resent with their UID
                        ' are edited below and get the batch number back, and any still at 0 are
                        ' deleted after the line loop.
                        rsUPdt.Fields("BatchNo").Value = 0
                        If UpdateRec(rsUPdt) = False Then Throw New Exception("Error-Update " & rsUPdt.Name & "-" & errorMessage)

                        rsUPdt.MoveNext()
                    End While


                End If

                rsUPdt.Close()

            End If

            rsPbsTrn.Fields("CustCode").Value = CustCode

            ' A BillTo that is given and found supplies the name and address lines, with the
            ' postcode appended to the third line. A blank or unknown BillTo falls back to the
            ' ordering customer.
            If Trim(tbc.Rows(0).Item("BillTo")) > "" Then

                rsPbsTrn.Fields("Billto").Value = tbc.Rows(0).Item("BillTo")
                rsCust.Seek("=", tbc.Rows(0).Item("BillTo"))

                If rsCust.NoMatch = False Then
                    If Trim(rsCust.Fields("Name").Value & "") > "" Then rsPbsTrn.Fields("Name").Value = Trim(rsCust.Fields("Name").Value & "")
                    If Trim(rsCust.Fields("Address1").Value & "") > "" Then rsPbsTrn.Fields("Address1").Value = Trim(rsCust.Fields("Address1").Value & "")
                    If Trim(rsCust.Fields("Address2").Value & "") > "" Then rsPbsTrn.Fields("Address2").Value = Trim(rsCust.Fields("Address2").Value & "")
                    If Trim(rsCust.Fields("Address3").Value & "") > "" Then rsPbsTrn.Fields("Address3").Value = Trim(rsCust.Fields("Address3").Value & "") & " " & Trim(rsCust.Fields("PCode").Value & "")

                Else
                    rsPbsTrn.Fields("Billto").Value = tbc.Rows(0).Item("CustCode")
                End If

            Else
                rsPbsTrn.Fields("Billto").Value = tbc.Rows(0).Item("CustCode")
            End If

            ' The customer is sought again because the BillTo seek may have moved the current
            ' record. The delivery defaults, ABN, MktCode and Terms below all read this record.
            rsCust.Seek("=", tbc.Rows(0).Item("CustCode"))

            If tbc.Rows(0).Item("DelName") > "" Then
                rsPbsTrn.Fields("DelNme").Value = tbc.Rows(0).Item("DelName")
            Else
                If Trim(rsCust.Fields("Name").Value & " ") > "" Then rsPbsTrn.Fields("DelNme").Value = Trim(rsCust.Fields("Name").Value & "")
            End If

            ' When the first delivery line is given, only the supplied delivery lines are written.
            ' Otherwise all three come from the customer's address.
            If tbc.Rows(0).Item("DelAd1") > "" Then
                If tbc.Rows(0).Item("DelAd1") > "" Then rsPbsTrn.Fields("DelAd1").Value = tbc.Rows(0).Item("DelAd1")
                If tbc.Rows(0).Item("DelAd2") > "" Then rsPbsTrn.Fields("DelAd2").Value = tbc.Rows(0).Item("DelAd2")
                If tbc.Rows(0).Item("DelAd3") > "" Then rsPbsTrn.Fields("DelAd3").Value = tbc.Rows(0).Item("DelAd3")
            Else
                If Trim(rsCust.Fields("Address1").Value & "") > "" Then rsPbsTrn.Fields("DelAd1").Value = Trim(rsCust.Fields("Address1").Value & "")
                If Trim(rsCust.Fields("Address2").Value & "") > "" Then rsPbsTrn.Fields("DelAd2").Value = Trim(rsCust.Fields("Address2").Value & "")
                If Trim(rsCust.Fields("Address3").Value & "") > "" Then rsPbsTrn.Fields("DelAd3").Value = Trim(rsCust.Fields("Address3").Value & "") & " " & Trim(rsCust.Fields("PCode").Value & " ")
            End If

            If tbc.Rows(0).Item("OrderNo") > "" Then rsPbsTrn.Fields("OrderNo").Value = Left(tbc.Rows(0).Item("OrderNo"), rsPbsTrn.Fields("OrderNo").Size)
            If Trim(rsCust.Fields("ABN").Value & "") > "" Then rsPbsTrn.Fields("ABN").Value = Left(Trim(rsCust.Fields("ABN").Value), rsCust.Fields("ABN").Size)
            rsPbsTrn.Fields("PackSlip").Value = Trim(Str(NewPackSlipNo))
            rsPbsTrn.Fields("ID").Value = "CO" & Trim(Str(NewPackSlipNo))
            rsPbsTrn.Fields("TrnType").Value = "CO"
            rsPbsTrn.Fields("InvNo").Value = Trim(Str(NewInvoiceNo))
            ' These are string comparisons: MktCode is copied only when it sorts after "0", and
            ' Terms only when it sorts after ".", so empty values are skipped.
            If Trim(rsCust.Fields("MktCode").Value & "") > "0" Then rsPbsTrn.Fields("EnterBy").Value = Left(Trim(rsCust.Fields("MktCode").Value), rsPbsTrn.Fields("EnterBy").Size)
            If Trim(rsCust.Fields("Terms").Value & "") > "." Then rsPbsTrn.Fields("Terms").Value = Left(rsCust.Fields("Terms").Value & "", rsPbsTrn.Fields("Terms").Size)
            If Trim(tbc.Rows(0).Item("SalesMan")) > "" Then rsPbsTrn.Fields("SalesMan").Value = Left(tbc.Rows(0).Item("SalesMan"), rsPbsTrn.Fields("SalesMan").Size)
            rsPbsTrn.Fields("DueDate").Value = DueDate
            rsPbsTrn.Fields("Date").Value = OrderDate
            rsPbsTrn.Fields("ShipDate").Value = DueDate
            rsPbsTrn.Fields("Source").Value = "ONLINE"
            rsPbsTrn.Fields("BatchNo").Value = Trim(Str(RecBatchNo))
            rsPbsTrn.Fields("PbsTime").Value = Now
            ' The user ID is cut to 10 characters and the status to its first letter.
            rsPbsTrn.Fields("UserID").Value = Left(tbc.Rows(0).Item("UserID"), 10)
            rsPbsTrn.Fields("Status").Value = Left(tbc.Rows(0).Item("Status"), 1)

            If tbc.Rows(0).Item("Reference") > "" Then rsPbsTrn.Fields("Reference").Value = Left(tbc.Rows(0).Item("Reference"), rsPbsTrn.Fields("Reference").Size)

            If Left(Stat, 1) = "O" Then


            Else

            End If

            If tbc.Rows(0).Item("Area") > "" Then rsPbsTrn.Fields("Area").Value = tbc.Rows(0).Item("Area")
            If tbc.Rows(0).Item("Courier") > "" Then rsPbsTrn.Fields("Courier").Value = Left(tbc.Rows(0).Item("Courier"), rsPbsTrn.Fields("Courier").Size)
            If tbc.Rows(0).Item("ConNote") > "" Then rsPbsTrn.Fields("ConNote").Value = Left(tbc.Rows(0).Item("ConNote"), rsPbsTrn.Fields("ConNote").Size)
            If tbc.Rows(0).Item("Cartons") > "" Then rsPbsTrn.Fields("Cartons").Value = Left(tbc.Rows(0).Item("Cartons"), rsPbsTrn.Fields("Cartons").Size)
            If tbc.Rows(0).Item("Weight") > "" Then rsPbsTrn.Fields("Weight").Value = Left(tbc.Rows(0).Item("Weight"), rsPbsTrn.Fields("Weight").Size)
            If tbc.Rows(0).Item("Message") > "" Then rsPbsTrn.Fields("Message").Value = Left(tbc.Rows(0).Item("Message"), rsPbsTrn.Fields("Message").Size)

            ' Freight is read now but taxed only after the lines are processed.
            Freight = Val(tbc.Rows(0).Item("Freight"))

            ' The eight tax-code totals and the order totals start at zero and are summed over the
            ' lines below.
            TaxRA = 0
            TaxRB = 0
            TaxRC = 0
            TaxRD = 0
            TaxRE = 0
            TaxRF = 0
            TaxRG = 0
            TaxRH = 0

            SubTotal = 0
            TaxAm = 0
            TotalGST = 0
            Total = 0
            TotalProfit = 0
            ItemCount = 0

            Dim totalWght As Double

            totalWght = 0

            For icnt = 0 To tbs.Rows.Count - 1
                ' Part is trimmed, has any "&nbsp;" removed and is cut to 20 characters.
                Part = Mid(Trim(tbs.Rows(icnt).Item("Part") & "").Replace("&nbsp;", ""), 1, 20)

                ' A line is posted only when Ord or Supp is non-zero and its status is neither
                ' "DTS" nor "X". Lines left out of an existing order keep BatchNo 0 and are
                ' deleted afterwards.
                If (Val(tbs.Rows(icnt).Item("Ord")) <> 0 Or Val(tbs.Rows(icnt).Item("Supp")) <> 0) _
                And (tbs.Rows(icnt).Item("Status") <> "DTS" _
               And tbs.Rows(icnt).Item("Status") <> "X") Then

                    ItemCount += 1

                    ' A UID of 0 adds a new line. Any other UID must match an existing StkTrans
                    ' record, or the whole order is rolled back with an error naming that UID.
                    If Val(tbs.Rows(icnt).Item("UID")) = 0 Then
                        If AddNewRec(rsStkTrn) = False Then Throw New Exception("Error-AddNew " & rsStkTrn.Name & "-" & errorMessage)
                    Else
                        rsStkTrn.Seek("=", Val(tbs.Rows(icnt).Item("UID")))
                        If rsStkTrn.NoMatch = True Then
                            Wa.Rollback()
                            UpdateCustomerOrder = "!Error - No Matching Packing Slip UID - " & Trim(Val(tbs.Rows(icnt).Item("UID")))
                            PBS.CloseAll(dbMain, dbTrans)
                            Exit Function
                        Else
                            If EditRec(rsStkTrn) = False Then Throw New Exception("Error-EditRec " & rsStkTrn.Name & "-" & errorMessage)
                        End If
                    End If

                    If tbc.Rows(0).Item("OrderNo") > "" Then rsStkTrn.Fields("OrderNo").Value = tbc.Rows(0).Item("OrderNo")
                    rsStkTrn.Fields("Reference").Value = CustCode
                    rsStkTrn.Fields("Source").Value = "ONLINE"
                    rsStkTrn.Fields("Status").Value = Left(Stat, 1)
                    ' lne is 1-based here, while COInv's Lne below stores the 0-based row index.
                    rsStkTrn.Fields("lne").Value = icnt + 1
                    rsStkTrn.Fields("Part").Value = Part
                    rsStkTrn.Fields("Ord").Value = Val(tbs.Rows(icnt).Item("Ord"))
                    rsStkTrn.Fields("Supp").Value = Val(tbs.Rows(icnt).Item("Supp"))
                    ' Only text that sorts after "#" is copied, so an empty description or
                    ' reference leaves the field as it was.
                    If tbs.Rows(icnt).Item("Description") > "#" Then rsStkTrn.Fields("Desc").Value = Left(tbs.Rows(icnt).Item("Description"), rsStkTrn.Fields("Desc").Size)
                    If tbs.Rows(icnt).Item("RefPart") > "#" Then rsStkTrn.Fields("AltPart").Value = Left(tbs.Rows(icnt).Item("RefPart"), rsStkTrn.Fields("AltPart").Size)
                    rsStkTrn.Fields("Price").Value = Val(tbs.Rows(icnt).Item("Price"))
                    rsStkTrn.Fields("RefPrice").Value = Val(tbs.Rows(icnt).Item("RefPrice"))
                    ' Nett is Supp × Price, so 3 at 110.00 gives 330.00; Ord does not enter the
                    ' value.
                    rsStkTrn.Fields("Nett").Value = Val(tbs.Rows(icnt).Item("Supp")) * Val(tbs.Rows(icnt).Item("Price"))
                    If Trim(tbs.Rows(icnt).Item("Disc") & "") > "0" Then rsStkTrn.Fields("Disc").Value = Trim(tbs.Rows(icnt).Item("Disc") & "")
                    TaxRate = TaxRateG

                    ' Take a 10% general rate. With tax-exclusive prices, Price 100 gives TaxPrice
                    ' 110, and Nett is added to SubTotal as it is. With tax-inclusive prices,
                    ' Price 110 gives PreTaxPrice 100, and Nett 330 adds 300. Both branches use
                    ' TaxRateG, not the line's own rate.
                    If rsPbs.Fields("GSTIncPrice").Value = False Then
                        rsStkTrn.Fields("TaxPrice").Value = Val(tbs.Rows(icnt).Item("Price")) * ((100 + TaxRateG) / 100)
                        rsStkTrn.Fields("PreTaxPrice").Value = Val(tbs.Rows(icnt).Item("Price"))
                        TaxEx = rsStkTrn.Fields("Nett").Value

                        SubTotal += Val(rsStkTrn.Fields("Nett").Value & "")
                    Else
                        rsStkTrn.Fields("TaxPrice").Value = Val(tbs.Rows(icnt).Item("Price"))
                        rsStkTrn.Fields("PreTaxPrice").Value = Val(tbs.Rows(icnt).Item("Price")) / ((100 + TaxRateG) / 100)
                        TaxEx = rsStkTrn.Fields("Nett").Value / ((100 + TaxRateG) / 100)

                        SubTotal += rsStkTrn.Fields("Nett").Value / ((100 + TaxRateG) / 100)
                    End If

                    rsStkTrn.Fields("DueDate").Value = DueDate
                    rsStkTrn.Fields("ShipDate").Value = DueDate
                    rsStkTrn.Fields("BatchNo").Value = Trim(Str(RecBatchNo))
                    ' Each line defaults to tax code G. The product's code replaces it when the
                    ' part exists, and code F switches the line to TaxRateF.
                    rsStkTrn.Fields("TaxCode").Value = "G"

                    If Part > "" Then

                        rsProd.Seek("=", Part)

                        If rsProd.NoMatch = False Then
                            If rsProd.Fields("TaxCode").Value > "" Then rsStkTrn.Fields("TaxCode").Value = Trim(rsProd.Fields("TaxCode").Value & "")
                            If rsStkTrn.Fields("TaxCode").Value = "F" Then TaxRate = Val(rsPbs.Fields("TaxRateF").Value & "")
                            ' Cost is the product's average cost at the time of posting.
                            rsStkTrn.Fields("Cost").Value = Val(rsProd.Fields("AveCost").Value & "")

                            If Trim(rsProd.Fields("Location").Value & "") > "" Then rsStkTrn.Fields("Location").Value = Left(Trim(rsProd.Fields("Location").Value & ""), rsStkTrn.Fields("Location").Size)

                            ' The consignment area's location overrides the product's. The
                            ' exception is the consignment warehouse itself, where a blank or
                            ' "TBA" location falls back to the product's.
                            If CsgnWH > "" Then
                                If Trim(Area) = "" Then Area = CsgnWH

                                rsCsgn.Seek("=", Part, Area)

                                If rsCsgn.NoMatch = False Then
                                    If Trim(rsCsgn.Fields("Location").Value & "") > "" Then rsStkTrn.Fields("Location").Value = Left(Trim(rsCsgn.Fields("Location").Value & ""), rsStkTrn.Fields("Location").Size)
                                    If Area = CsgnWH And (Trim(rsCsgn.Fields("Location").Value & "") = "" Or Trim(rsCsgn.Fields("Location").Value & "") = "TBA") Then If Trim(rsProd.Fields("Location").Value & "") > "" Then rsStkTrn.Fields("Location").Value = Left(Trim(rsProd.Fields("Location").Value & ""), rsStkTrn.Fields("Location").Size)
                                End If
                            End If

                            ' Product weight × Supp is added to the order weight and also stored
                            ' on the line in DutyRate.
                            totalWght += (Val(rsProd.Fields("Weight").Value & "") * Val(tbs.Rows(icnt).Item("Supp")))

                            rsStkTrn.Fields("DutyRate").Value = Val(rsProd.Fields("Weight").Value & "") * Val(tbs.Rows(icnt).Item("Supp"))

                            If Trim(rsProd.Fields("GrpCode").Value & "") > "" Then rsStkTrn.Fields("GrpCode").Value = Left(rsProd.Fields("GrpCode").Value & "", rsStkTrn.Fields("GrpCode").Size)
                            If Trim(rsProd.Fields("SubGroup").Value & "") > "" Then rsStkTrn.Fields("SubGroup").Value = Left(rsProd.Fields("SubGroup").Value & "", rsStkTrn.Fields("SubGroup").Size)

                            ' With a 10% rate, tax-exclusive Nett 300 gives SalesTax 30 and Profit
                            ' = Supp × (Price − Cost). Tax-inclusive Nett 330 gives 330 / 1.1 ×
                            ' 0.1 = 30, and that tax is subtracted from profit because the price
                            ' contains it.
                            If IncTaxPrice = 0 Then
                                rsStkTrn.Fields("SalesTax").Value = rsStkTrn.Fields("Nett").Value * TaxRate / 100
                                rsStkTrn.Fields("Profit").Value = rsStkTrn.Fields("Supp").Value * (rsStkTrn.Fields("Price").Value - rsStkTrn.Fields("Cost").Value)
                            Else
                                rsStkTrn.Fields("SalesTax").Value = rsStkTrn.Fields("Nett").Value / ((100 + TaxRate) / 100) * TaxRate / 100

                                rsStkTrn.Fields("Profit").Value = rsStkTrn.Fields("Supp").Value * (rsStkTrn.Fields("Price").Value - rsStkTrn.Fields("Cost").Value) - rsStkTrn.Fields("SalesTax").Value

                            End If

                            ' The order's quantities are then added to the product, mirroring the
                            ' subtraction done for the old lines, so rewriting an unchanged order
                            ' leaves CustOrdQty as it was.
                            If EditRec(rsProd) = False Then Throw New Exception("Error-Edi " & rsProd.Name & "-" & errorMessage)

                            rsProd.Fields("CustOrdQty").Value = Val(rsProd.Fields("CustOrdQty").Value & "") + Val(rsStkTrn.Fields("supp").Value & "")
                            rsProd.Fields("CustOrdVal").Value = Val(rsProd.Fields("CustOrdVal").Value & "") + Val(rsStkTrn.Fields("Supp").Value & "") * Val(rsStkTrn.Fields("Price").Value & "")
                            rsProd.Fields("LocalQty").Value = calcLocalQty(Part, rsProd, rsInf, rsCsgn) - Val(rsProd.Fields("CustOrdQty").Value & "")
                            rsProd.Fields("LocalVal").Value = Val(rsProd.Fields("InStkQty").Value & "") * Val(rsProd.Fields("AveCost").Value & "")
                            ' The line records the product's local quantity after this order is
                            ' counted.
                            rsStkTrn.Fields("InStkQty").Value = Val(rsProd.Fields("LocalQty").Value & "")
                            If UpdateRec(rsProd) = False Then Throw New Exception("Error-Update " & rsProd.Name & "-" & errorMessage)

                            ' The same addition is made on the consignment record for the part and
                            ' area, creating that record when it is missing.
                            If CsgnWH > "" Then
                                If Trim(Area) = "" Then Area = CsgnWH

                                rsCsgn.Seek("=", Part, Area)
                                If rsCsgn.NoMatch = False Then
                                    If EditRec(rsCsgn) = False Then Throw New Exception("Error-Edit " & rsCsgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(rsCsgn) = False Then Throw New Exception("Error-AddNew " & rsCsgn.Name & "-" & errorMessage)
                                    rsCsgn.Fields("Part").Value = Part
                                    rsCsgn.Fields("Area").Value = Area
                                End If

                                If Val(rsCsgn.Fields("AveCost").Value & "") = 0 And Val(rsProd.Fields("AveCost").Value & "") > 0 Then rsCsgn.Fields("AveCost").Value = Val(rsProd.Fields("AveCost").Value & "")
                                If Val(rsCsgn.Fields("LastCost").Value & "") = 0 And Val(rsProd.Fields("LastCost").Value & "") > 0 Then rsCsgn.Fields("LastCost").Value = Val(rsProd.Fields("LastCost").Value & "")

                                rsCsgn.Fields("CustOrdQty").Value = Val(rsCsgn.Fields("CustOrdQty").Value & "") + Val(rsStkTrn.Fields("supp").Value & "")
                                rsCsgn.Fields("CustOrdVal").Value = Val(rsCsgn.Fields("CustOrdVal").Value & "") + Val(rsStkTrn.Fields("Supp").Value & "") * Val(rsStkTrn.Fields("Price").Value & "")

                                rsCsgn.Fields("LocalQty").Value = Val(rsCsgn.Fields("InStkQty").Value & "") - Val(rsCsgn.Fields("CustOrdQty").Value & "")
                                rsCsgn.Fields("LocalVal").Value = Val(rsCsgn.Fields("InStkQty").Value & "") * Val(rsCsgn.Fields("AveCost").Value & "")

                                If UpdateRec(rsCsgn) = False Then Throw New Exception("Error-Update" & rsCsgn.Name & "-" & errorMessage)
                            End If

                        End If
                    End If

                    ' Tax is summed with the line's own TaxRate. A line whose part is not in
                    ' Product keeps the rate left in TaxRate, set to TaxRateG at the start of the
                    ' line.
                    If rsPbs.Fields("GSTIncPrice").Value = False Then
                        TotalGST += rsStkTrn.Fields("Nett").Value * TaxRate / 100
                    Else
                        TotalGST += (rsStkTrn.Fields("Nett").Value / ((100 + TaxRate) / 100)) * TaxRate / 100
                    End If
                    taxCode = Trim(rsStkTrn.Fields("TaxCode").Value)
                    ' Codes outside the range A to H are counted under G. Each line's pre-tax
                    ' value goes into its code's bucket and into TaxAm, which becomes the Parts
                    ' total.
                    If taxCode < "A" Or taxCode > "H" Then taxCode = "G"
                    If taxCode = "A" Then TaxRA += TaxEx
                    If taxCode = "B" Then TaxRB += TaxEx
                    If taxCode = "C" Then TaxRC += TaxEx
                    If taxCode = "D" Then TaxRD += TaxEx
                    If taxCode = "E" Then TaxRE += TaxEx
                    If taxCode = "F" Then TaxRF += TaxEx
                    If taxCode = "G" Then TaxRG += TaxEx
                    If taxCode = "H" Then TaxRH += TaxEx
                    TaxAm += TaxEx

                    rsStkTrn.Fields("PartsLabour").Value = "P"
                    TotalProfit += Val(rsStkTrn.Fields("Profit").Value & "")

                    ' Each line gets the order's ID, slip number and "CO" type, which is how the
                    ' old-line query and the leftover delete find it.
                    rsStkTrn.Fields("ID").Value = "CO" & Trim(Str(NewPackSlipNo))
                    rsStkTrn.Fields("PackSlip").Value = Trim(Str(NewPackSlipNo))
                    rsStkTrn.Fields("TrnType").Value = "CO"
                    rsStkTrn.Fields("Hour").Value = Hour(Now())

                    If Trim(tbc.Rows(0).Item("UserID")) > "" Then rsStkTrn.Fields("UserID").Value = Left(tbc.Rows(0).Item("UserID"), rsStkTrn.Fields("UserID").Size)
                    If Trim(tbc.Rows(0).Item("SalesMan")) > "" Then rsStkTrn.Fields("Salesman").Value = Left(tbc.Rows(0).Item("Salesman"), 10)

                    rsStkTrn.Fields("EnteredFrom").Value = "CO"
                    If tbc.Rows(0).Item("Area") > "" Then rsStkTrn.Fields("FromArea").Value = Left(tbc.Rows(0).Item("Area"), rsStkTrn.Fields("FromArea").Size)

                    If UpdateRec(rsStkTrn) = False Then Throw New Exception("Error-Update " & rsStkTrn.Name & "-" & errorMessage)

                    ' COInv is looked up by customer, slip and part only for existing lines on an
                    ' existing order. Otherwise a new COInv record is added.
                    If Val(tbs.Rows(icnt).Item("UID")) > 0 And Val(tbc.Rows(0).Item("PackSlip")) > 0 Then

                        rsCoInv.Seek("=", CustCode, Trim(Str(NewPackSlipNo)), Part)
                        If rsCoInv.NoMatch = True Then
                            If AddNewRec(rsCoInv) = False Then Throw New Exception("Error-AddNew " & rsCoInv.Name & "-" & errorMessage)
                        Else
                            If EditRec(rsCoInv) = False Then Throw New Exception("Error-Edit " & rsCoInv.Name & "-" & errorMessage)
                        End If
                    Else
                        If AddNewRec(rsCoInv) = False Then Throw New Exception("Error-AddNew " & rsCoInv.Name & "-" & errorMessage)
                    End If

                    'write to coinvoice
                    If tbc.Rows(0).Item("CustCode") > "" Then rsCoInv.Fields("CustCode").Value = tbc.Rows(0).Item("CustCode")

                    rsCoInv.Fields("PackSlip").Value = Trim(Str(NewPackSlipNo))
                    If tbc.Rows(0).Item("OrderNo") > "" Then rsCoInv.Fields("OrderNumber").Value = tbc.Rows(0).Item("OrderNo")
                    If tbs.Rows(icnt).Item("Part") > "" Then rsCoInv.Fields("Part").Value = Trim(tbs.Rows(icnt).Item("Part"))
                    If tbs.Rows(icnt).Item("Description") > "" Then rsCoInv.Fields("Description").Value = Left(Trim(tbs.Rows(icnt).Item("Description")) & "*", rsCoInv.Fields("Description").Size)
                    If tbs.Rows(icnt).Item("RefPart") > "" Then rsCoInv.Fields("CustomerPart").Value = tbs.Rows(icnt).Item("RefPart")
                    rsCoInv.Fields("DateOrdered").Value = DueDate
                    rsCoInv.Fields("QtyOrdered").Value = Val(tbs.Rows(icnt).Item("Supp") & "")
                    rsCoInv.Fields("PriceOrdered").Value = Val(tbs.Rows(icnt).Item("Price") & "")
                    rsCoInv.Fields("Lne").Value = icnt
                    ' The status is the first 9 characters of the user ID followed by "*".
                    rsCoInv.Fields("Status").Value = Trim(Left(tbc.Rows(0).Item("UserID"), 9)) & "*"

                    If UpdateRec(rsCoInv) = False Then Throw New Exception("Error-Update " & rsCoInv.Name & "-" & errorMessage)

                End If


            Next

            ' Freight tax uses TaxRate as left by the last line processed: freight of 10.00 at 10%
            ' adds 1.00 when prices exclude tax.
            If rsPbs.Fields("GSTIncPrice").Value = False Then
                TotalGST += Freight * TaxRate / 100
            Else
                TotalGST += Freight / ((100 + TaxRate) / 100) * TaxRate / 100
            End If

            ' Total is SubTotal plus tax plus freight, so 300 + 31 + 10 = 341.
            Total = SubTotal + TotalGST + Freight

            If Val(PackSlip) > 0 Then
                Dim rsStkTrnCk As DAO.Recordset
                Dim sqlStkTrnCK As String

                ' Old lines still at BatchNo 0 were not resent, so they are deleted now, leaving
                ' only the order's current lines.
                sqlStkTrnCK = "Select * from Stktrans where  ID='CO" & Replace(Trim(PackSlip), "'", "''") & "' and BatchNo=0 "
                rsStkTrnCk = dbTrans.OpenRecordset(sqlStkTrnCK)

                If rsStkTrnCk.RecordCount > 0 Then
                    rsStkTrnCk.MoveFirst()

                    While rsStkTrnCk.EOF = False

                        DeleteRec(rsStkTrnCk)

                        rsStkTrnCk.MoveNext()
                    End While


                End If

                rsStkTrnCk.Close()

            End If

            ' The period and year come from the Info record rather than from the request.
            rsPbsTrn.Fields("Period").Value = Val(rsInf.Fields("PeriodNo").Value & "")
            rsPbsTrn.Fields("Year").Value = Val(rsInf.Fields("YearNo").Value & "")
            rsPbsTrn.Fields("EnteredFrom").Value = "CO"


            rsPbsTrn.Fields("TaxA").Value = TaxRA
            rsPbsTrn.Fields("TaxB").Value = TaxRB
            rsPbsTrn.Fields("TaxC").Value = TaxRC
            rsPbsTrn.Fields("TaxD").Value = TaxRD
            rsPbsTrn.Fields("TaxE").Value = TaxRE
            rsPbsTrn.Fields("TaxF").Value = TaxRF
            rsPbsTrn.Fields("TaxG").Value = TaxRG
            rsPbsTrn.Fields("TaxH").Value = TaxRH

            rsPbsTrn.Fields("Parts").Value = TaxAm
            rsPbsTrn.Fields("Items").Value = ItemCount

            rsPbsTrn.Fields("Profit").Value = TotalProfit
            rsPbsTrn.Fields("SubTotal").Value = SubTotal
            ' Cost of goods is derived as SubTotal minus profit, so 300 − 90 = 210.
            rsPbsTrn.Fields("COGS").Value = SubTotal - TotalProfit
            rsPbsTrn.Fields("Freight").Value = Freight
            rsPbsTrn.Fields("Weight").Value = totalWght
            rsPbsTrn.Fields("GST").Value = TotalGST
            rsPbsTrn.Fields("SalesTax").Value = TotalGST
            rsPbsTrn.Fields("Total").Value = Total
            rsPbsTrn.Fields("Paid").Value = Val(tbc.Rows(0).Item("Paid"))
            rsPbsTrn.Fields("Tendered").Value = Val(tbc.Rows(0).Item("Tendered"))
            rsPbsTrn.Fields("Change").Value = Val(tbc.Rows(0).Item("Change"))
            ' Unpaid is Total minus Paid, so 341 − 100 = 241.
            rsPbsTrn.Fields("Unpaid").Value = rsPbsTrn.Fields("Total").Value - rsPbsTrn.Fields("Paid").Value

            If tbc.Rows(0).Item("InvoicedBy") > "" Then rsPbsTrn.Fields("InvoicedBy").Value = Left(tbc.Rows(0).Item("InvoicedBy"), rsPbsTrn.Fields("InvoicedBy").Size)
            If tbc.Rows(0).Item("PackedBy") > "" Then rsPbsTrn.Fields("PackedBy").Value = Left(tbc.Rows(0).Item("PackedBy"), rsPbsTrn.Fields("PackedBy").Size)
            If tbc.Rows(0).Item("CheckedBy") > "" Then rsPbsTrn.Fields("CheckedBy").Value = Left(tbc.Rows(0).Item("CheckedBy"), rsPbsTrn.Fields("CheckedBy").Size)

            If tbc.Rows(0).Item("GLCode") > "" Then rsPbsTrn.Fields("GLCode").Value = tbc.Rows(0).Item("GLCode")
            If tbc.Rows(0).Item("DeptCode") > "" Then rsPbsTrn.Fields("DeptCode").Value = tbc.Rows(0).Item("DeptCode")
            If tbc.Rows(0).Item("PayDays") > "" Then rsPbsTrn.Fields("PayDays").Value = tbc.Rows(0).Item("PayDays")
            If IsDate(tbc.Rows(0).Item("PayDate")) Then rsPbsTrn.Fields("PayDate").Value = tbc.Rows(0).Item("PayDate")

            ' Commission and cash-discount values are copied only when positive, so a zero or
            ' blank value leaves the stored value unchanged.
            If Val(tbc.Rows(0).Item("CommRate")) > 0 Then rsPbsTrn.Fields("CommRate").Value = tbc.Rows(0).Item("CommRate")
            If Val(tbc.Rows(0).Item("CommAmount")) > 0 Then rsPbsTrn.Fields("CommAmount").Value = tbc.Rows(0).Item("CommAmount")
            If Val(tbc.Rows(0).Item("CashDiscRate")) > 0 Then rsPbsTrn.Fields("CashDiscRate").Value = tbc.Rows(0).Item("CashDiscRate")
            If Val(tbc.Rows(0).Item("CashDiscAmount")) > 0 Then rsPbsTrn.Fields("CashDiscAmount").Value = tbc.Rows(0).Item("CashDiscAmount")

            If UpdateRec(rsPbsTrn) = False Then Throw New Exception("Error-Update " & rsPbsTrn.Name & "-" & errorMessage)

            ' When dxTrn is given, the posting counter is raised and a log line is appended before
            ' CommitTrans. The counter change is part of the transaction, while the log is a plain
            ' file append outside it.
            If dxTrn > "" Then
                If EditRec(rsBus) = False Then Throw New Exception("Error-Edit " & rsBus.Name & "-" & errorMessage)
                rsBus.Fields("LastPostingUID").Value = Val(rsBus.Fields("LastPostingUID").Value & "") + 1
                pNo = rsBus.Fields("LastPostingUID").Value
                If UpdateRec(rsBus) = False Then Throw New Exception("Error-Update " & rsBus.Name & "-" & errorMessage)
                ' RSet right-aligns the posting number in 10 characters, and LSet left-aligns the
                ' order reference ("CO1235" followed by four spaces), so the log columns line up.
                Dim PostRef As String = RSet(pNo, 10)
                DXORef = LSet("CO" & NewPackSlipNo, 10)
                Using uwriter As New System.IO.FileStream(DBLocation & "\PBSPost.LOG", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    Dim uswriter As New StreamWriter(uwriter)
                    uswriter.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & PostRef & " " & DXORef & " " & dxTrn.Replace(vbCr, "").Replace(vbLf, ""))
                    uswriter.Flush()
                    uswriter.Close()
                End Using


            End If

            ' CommitTrans on the engine commits the changes to both databases together.
            Wa.CommitTrans(0)

            rsPbs.Close()
            rsBus.Close()
            rsInf.Close()
            rsCust.Close()
            rsProd.Close()
            rsPbsTrn.Close()
            rsStkTrn.Close()
            rsCGph.Close()
            rsPGph.Close()
            rsCsgn.Close()
            rsCoInv.Close()
            rsStkTrnW.Close()

            dbMain.Close()
            dbTrans.Close()

            ' The return value is the slip number alone, such as "1235", which callers can tell
            ' from an error by the missing "!".
            UpdateCustomerOrder = Trim(Str(NewPackSlipNo))

        Catch myerror As Exception
            ' The rollback runs only after BeginTrans has run. The message, with the database
            ' location appended, is logged through PBS.logError and returned with "!" in front.
            If e = -1 Then Wa.Rollback()
            PBS.CloseAll(dbMain, dbTrans)
            Dim errMsg As String = "!" & myerror.Message & "dbLocation=" & DBLocation
            PBS.logError("Function:UpdateCustomerOrder dbLocation=" & DBLocation, myerror.Message)
            'log err with my own err handler no popup panel
            Return errMsg

        End Try
    End Function

End Class
