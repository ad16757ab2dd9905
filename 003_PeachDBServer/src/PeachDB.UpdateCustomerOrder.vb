Partial Public Class PeachDB

    ''' <summary>
    ''' Writes one customer order from ds into the PBS, PBO and Online databases under a single
    ''' DBEngine transaction. Row 0 of the "Pbstrans" table gives the header, and each row of
    ''' "Stktrans" gives a line. It returns the packing slip number as text on success, such as
    ''' "42". A missing customer, packing slip or line UID rolls back and returns text starting
    ''' "Error - ". Any thrown exception returns "!" followed by its message.
    ''' </summary>
    Private Function UpdateCustomerOrder(ByVal ds As DataSet, ByVal DBLocation As String) As String
        Dim AutoNo As Long
        Dim InvNo As Long
        Dim i, counter As Integer
        Dim ctr As Integer
        Dim ws As DAO.DBEngine
        Dim ErrorString As String
        Dim Reference As String
        Dim rstPBSTrans As DAO.Recordset
        Dim rstProdCsgn As DAO.Recordset
        Dim rstCOInv As DAO.Recordset
        Dim rstINfo As DAO.Recordset
        Dim Csgn As String
        Dim rstCustomer As DAO.Recordset
        Dim Area As String
        Dim dtmDueDate As Date
        Dim PackSlip As String
        Dim curFreight, curTaxTotal As Double
        Dim varPartsA, varPartsB, varPartsC, varPartsD, varPartsE, varPartsF, varPartsG, varPartsH As Double
        Dim TaxRateG As Single
        Dim varSupp As Single
        Dim varProfit As Double
        Dim strStkSelect As String
        Dim varitem As String
        Dim linitems As Integer
        Dim TotalParts As Double
        Dim pbslineTotal As Double
        Dim dbPBO As DAO.Database, dbPBS As DAO.Database
        Dim dbOrders As DAO.Database
        Dim OrderNo As String
        Dim VATCode As String
        Dim VATIncPrice As Short
        Dim Status As String
        Dim EdiPartnerAdd As Boolean
        Dim InError As Integer
        Dim xmlStore As String
        Dim ItemUID As String
        Dim rstProduct As DAO.Recordset
        Dim rstProdgrph As DAO.Recordset
        Dim ProdPart As String
        Dim rstStkTrans As DAO.Recordset
        Dim rstStkTrans2 As DAO.Recordset
        Dim rstStkTabs As DAO.Recordset
        Dim rstPBSInfo As DAO.Recordset
        Dim rstCustgrph As DAO.Recordset
        Dim strSQL As String
        Dim qdfStk As DAO.QueryDef
        Dim PbsTransNo As Long
        Dim pbsdate As Date

        Dim rstOrders As DAO.Recordset
        Dim strCoNo As String

        Dim webNettExGST As Double
        Dim pickItemGST As Single
        Dim rstStkTemp As DAO.Recordset
        Dim priceinc As Double

        ' All three databases are opened through this engine, so its BeginTrans, CommitTrans and
        ' Rollback cover writes to all of them together.
        ws = New DAO.DBEngine
        EdiPartnerAdd = False
        ' InError is set only once BeginTrans has run, so the Catch block rolls back only a
        ' transaction that was actually started.
        InError = False

        Try

            ' A path starting "./" is resolved against the application base directory and its
            ' slashes become backslashes, so "./data/shop" becomes BaseDirectory & "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location without a backslash is read as dotted: each "." becomes "\", so
            ' "data.shop" gives "data\shop". A name with no dot gets a leading "\", so "shop"
            ' gives "\shop". The Mid statement swaps one character in place, so the length stays
            ' the same and the loop bound holds.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            ' An empty location falls back to the fixed default folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            'Get Info we need when updating orders  

            Dim dsStktrans As New DataTable
            ' The new DataTable is replaced at once by the table from ds. Both "Stktrans" and
            ' "Pbstrans" must exist, and Pbstrans needs at least one row.
            dsStktrans = ds.Tables("Stktrans")
            Dim dsPbsTrans As New DataTable
            dsPbsTrans = ds.Tables("Pbstrans")
            ' The column name is matched case-insensitively. When it is present, the EDIPartnerAdd
            ' header field and each line's StoreID are copied later. Without it, those columns are
            ' never read.
            For ctr = 0 To dsPbsTrans.Columns.Count - 1
                If LCase(dsPbsTrans.Columns(ctr).ColumnName) = "edipartneradd" Then
                    EdiPartnerAdd = True
                End If
            Next
            ' The whole dataset is saved as XML to Store\<CustCode>.XCO, with "\" and "/" in the
            ' code changed to "_". This runs before BeginTrans, so the file stays even when the
            ' database work later rolls back.
            xmlStore = ds.GetXml
            StoreOrder(xmlStore, DBLocation & "\Store\" & Replace(Replace(dsPbsTrans.Rows(0)("CustCode") & "", "\", "_"), "/", "_") & ".XCO")
            dbPBS = ws.OpenDatabase(DBLocation & "\PBS.Mdb", False, False)
            dbPBO = ws.OpenDatabase(DBLocation & "\PBO.Mdb", False, False)
            rstPBSInfo = dbPBS.OpenRecordset("PBSInfo")
            rstINfo = dbPBS.OpenRecordset("Info")
            rstCustomer = dbPBS.OpenRecordset("customer")
            rstProduct = dbPBS.OpenRecordset("Product")
            rstPBSTrans = dbPBO.OpenRecordset("PbsTrans")
            rstStkTrans = dbPBO.OpenRecordset("StkTrans")
            rstCustgrph = dbPBS.OpenRecordset("CustGrph")
            rstProdgrph = dbPBS.OpenRecordset("ProdGrph")
            rstProdCsgn = dbPBS.OpenRecordset("ProdCsgn")
            rstCOInv = dbPBS.OpenRecordset("COInv")
            rstStkTrans2 = dbPBO.OpenRecordset("StkTrans")
            ' Each Seek below depends on these indexes. ProdCsgn's "Part" index takes (Part,
            ' Area), and COInv's "COPart" takes (CustCode, PackSlip, Part).
            rstProdCsgn.Index = "Part"
            rstCustomer.Index = "CustCode"
            rstProduct.Index = "Part"
            rstPBSTrans.Index = "ID"
            rstStkTrans.Index = "UID"
            rstStkTrans2.Index = "UID"
            rstCustgrph.Index = "CustCode"
            rstProdgrph.Index = "Part"
            rstCOInv.Index = "COPart"
            dbOrders = ws.OpenDatabase(DBLocation & "\Online.Mdb", False, False)
            rstOrders = dbOrders.OpenRecordset("Orders")

            ' The transaction starts only after every recordset is open. The counters, the
            ' customer lookup and all record writes from here on commit or roll back as one unit.
            ws.BeginTrans()
            InError = True

            'Get PBS Info - Taxrate, GST pricing
            rstPBSInfo.MoveFirst()
            ' TaxRateG is a percentage. A value of 10 gives the factor (100 + 10) / 100 = 1.1 used
            ' in the price conversions below.
            TaxRateG = Val(rstPBSInfo.Fields("TaxRateG").Value & "")
            ' GSTIncPrice says whether incoming prices already include tax. Zero means they
            ' exclude it, and this choice drives the tax and profit formulas in the line loop.
            VATIncPrice = rstPBSInfo.Fields("GSTIncPrice").Value
            '===================================
            ' get PBS Trans Record
            '==================================
            Reference = dsPbsTrans.Rows(0)("CustCode")
            OrderNo = dsPbsTrans.Rows(0)("OrderNo") & ""
            PackSlip = dsPbsTrans.Rows(0)("PackSlip")
            Status = dsPbsTrans.Rows(0)("Status")
            dtmDueDate = dsPbsTrans.Rows(0)("DueDate")
            Area = dsPbsTrans.Rows(0)("Area")

            rstINfo.MoveFirst()
            pbsdate = rstINfo.Fields("Pbsdate").Value
            Csgn = Trim(rstINfo.Fields("CsgnWH").Value & "")
            ' When consignment is off, Csgn is left empty. Every ProdCsgn update later in the
            ' method is gated on Csgn > "".
            If rstINfo.Fields("CsgnYN").Value = False Then Csgn = ""
            ' A PackSlip that is empty, zero or not numeric means a new order. Info's PackSlipNo
            ' and RecBatchNo are each raised by one: "41" and "7" give slip 42 and batch 8.
            ' Otherwise the given slip number is reused, and AutoNo is read later from the
            ' existing PbsTrans record.
            If Val(PackSlip) = 0 Then
                If EditRec(rstINfo) = False Then Throw New Exception("Error-Edit " & rstINfo.Name & "-" & errorMessage)
                PbsTransNo = Val(rstINfo.Fields!PackSlipNo.Value & "") + 1
                rstINfo.Fields("PackSlipNo").Value = Trim(Str(PbsTransNo))
                AutoNo = Val(rstINfo.Fields!RecBatchNo.Value & "") + 1
                rstINfo.Fields("RecBatchNo").Value = Trim(Str(AutoNo))
                If UpdateRec(rstINfo) = False Then Throw New Exception("Error-Update" & rstINfo.Name & "-" & errorMessage)
            Else
                PbsTransNo = Val(PackSlip)
            End If

            ' When the customer is missing, the rollback also undoes the counter increments made
            ' just above. Nothing but the XCO file remains.
            rstCustomer.Seek("=", Reference)
            If rstCustomer.NoMatch = True Then
                ws.Rollback()
                ErrorString = "Error - No Matching Customer - " & Reference
                CloseQuietly(dbPBS, dbPBO, dbOrders)
                Return ErrorString
            End If
            ' An existing order is found by ID "CO" plus the slip number and edited in place. A
            ' new order gets a fresh PbsTrans record, which is filled in below and saved near the
            ' end.
            If Val(PackSlip) > 0 Then
                ItemUID = "CO" & Trim(PackSlip)
                rstPBSTrans.Seek("=", ItemUID)
                If rstPBSTrans.NoMatch = True Then
                    ws.Rollback()
                    ErrorString = "Error - No Matching Packing Slip - " & Trim(PackSlip)
                    CloseQuietly(dbPBS, dbPBO, dbOrders)
                    Return ErrorString
                End If
                AutoNo = Val(rstPBSTrans.Fields("BatchNo").Value & "")
                If EditRec(rstPBSTrans) = False Then Throw New Exception("Error-Edit " & rstPBSTrans.Name & "-" & errorMessage)
            Else
                If AddNewRec(rstPBSTrans) = False Then Throw New Exception("Error-AddNew " & rstPBSTrans.Name & "-" & errorMessage)
            End If

            'Get orginal invoice to update stktrans recs to start merge
            If Val(PackSlip) > 0 Then
                ' This reverses the order's old lines before the new ones are applied. Each old
                ' line's Supp, valued at its old Price, is taken off the Product and consignment
                ' committed figures. For example, CustOrdQty 10 and CustOrdVal 50 with Supp 3 at
                ' Price 5 become 7 and 35.
                strStkSelect = "PARAMETERS pID Text; Select * from Stktrans where  ID=[pID]"
                qdfStk = dbPBO.CreateQueryDef("", strStkSelect)
                qdfStk.Parameters("pID").Value = "CO" & Trim(PackSlip)
                rstStkTabs = qdfStk.OpenRecordset()
                If rstStkTabs.RecordCount > 0 Then
                    rstStkTabs.MoveFirst()
                    Do Until rstStkTabs.EOF
                        varitem = Trim(rstStkTabs.Fields("Part").Value & "")
                        varSupp = Val(rstStkTabs.Fields("Supp").Value & "")
                        If varitem > "" Then
                            rstProduct.Seek("=", varitem)
                            If rstProduct.NoMatch = False Then
                                If EditRec(rstProduct) = False Then Throw New Exception("Error-Edit " & rstProduct.Name & "-" & errorMessage)
                                rstProduct.Fields("CustOrdQty").Value = Val(rstProduct.Fields("CustOrdQty").Value & "") - varSupp
                                rstProduct.Fields("CustOrdVal").Value = Val(rstProduct.Fields("CustOrdVal").Value & "") - (varSupp * Val(rstStkTabs.Fields("Price").Value & ""))
                                ' LocalQty is calcLocalQty minus the reduced CustOrdQty. LocalVal
                                ' is priced from InStkQty, not from LocalQty.
                                rstProduct.Fields("LocalQty").Value = (calcLocalQty(varitem, rstProduct, rstINfo, rstProdCsgn)) - (Val(rstProduct.Fields("CustOrdQty").Value & ""))
                                rstProduct.Fields("LocalVal").Value = Val(rstProduct.Fields("InStkQty").Value & "") * Val(rstProduct.Fields("AveCost").Value & "")
                                If UpdateRec(rstProduct) = False Then Throw New Exception("Error-Update " & rstProduct.Name & "-" & errorMessage)
                                If Csgn > "" Then
                                    ' An empty Area takes the consignment warehouse code. This
                                    ' reassignment lasts for the rest of the method, so the new
                                    ' lines below also use that area.
                                    If Trim(Area) = "" Then Area = Csgn
                                    rstProdCsgn.Seek("=", varitem, Area)
                                    If rstProdCsgn.NoMatch = False Then
                                        If EditRec(rstProdCsgn) = False Then Throw New Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                    Else
                                        If AddNewRec(rstProdCsgn) = False Then Throw New Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                        rstProdCsgn.Fields("Part").Value = varitem
                                        rstProdCsgn.Fields("Area").Value = Area
                                    End If
                                    ' The consignment row copies the Product's average and last
                                    ' cost only when its own cost is zero and the product's is
                                    ' positive. Existing costs are kept.
                                    If Val(rstProdCsgn.Fields("AveCost").Value & "") = 0 And Val(rstProduct.Fields("AveCost").Value & "") > 0 Then rstProdCsgn.Fields("AveCost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                                    If Val(rstProdCsgn.Fields("LastCost").Value & "") = 0 And Val(rstProduct.Fields("LastCost").Value & "") > 0 Then rstProdCsgn.Fields("LastCost").Value = Val(rstProduct.Fields("LastCost").Value & "")
                                    rstProdCsgn.Fields("CustOrdQty").Value = Val(rstProdCsgn.Fields("CustOrdQty").Value & "") - varSupp
                                    rstProdCsgn.Fields("CustOrdVal").Value = Val(rstProdCsgn.Fields("CustOrdVal").Value & "") - (varSupp * Val(rstStkTabs.Fields("Price").Value & ""))
                                    rstProdCsgn.Fields("LocalQty").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") - (Val(rstProdCsgn.Fields("CustOrdQty").Value & ""))
                                    rstProdCsgn.Fields("LocalVal").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") * Val(rstProdCsgn.Fields("AveCost").Value & "")
                                    If UpdateRec(rstProdCsgn) = False Then Throw New Exception("Error-Update " & rstProdCsgn.Name & "-" & errorMessage)
                                End If
                            End If
                        End If

                        ' Each old line is marked with BatchNo 0. Lines the main loop rewrites get
                        ' the order's batch number, and any line still at 0 afterwards is deleted
                        ' further down.
                        If EditRec(rstStkTabs) = False Then Throw New Exception("Error-Edit " & rstStkTabs.Name & "-" & errorMessage)
                        rstStkTabs.Fields("BatchNo").Value = 0
                        If UpdateRec(rstStkTabs) = False Then Throw New Exception("Error-Update " & rstStkTabs.Name & "-" & errorMessage)
                        rstStkTabs.MoveNext()
                    Loop
                End If
                rstStkTabs.Close()
                qdfStk.Close()

            End If
            ' The header fields come from row 0 of Pbstrans. Most of them are copied only when
            ' non-empty, so an edited order keeps its stored values for fields sent blank.
            rstPBSTrans.Fields("CustCode").Value = Reference
            ' An empty BillTo falls back to the customer code.
            If Trim(dsPbsTrans.Rows(0)("BillTo")) > "" Then
                rstPBSTrans.Fields("Billto").Value = dsPbsTrans.Rows(0)("BillTo")
            Else
                rstPBSTrans.Fields("Billto").Value = dsPbsTrans.Rows(0)("CustCode")
            End If
            If dsPbsTrans.Rows(0)("Name") > "" Then rstPBSTrans.Fields("Name").Value = dsPbsTrans.Rows(0)("Name")
            If dsPbsTrans.Rows(0)("Address1") > "" Then rstPBSTrans.Fields("Address1").Value = dsPbsTrans.Rows(0)("Address1")
            If dsPbsTrans.Rows(0)("Address2") > "" Then rstPBSTrans.Fields("Address2").Value = dsPbsTrans.Rows(0)("Address2")
            If dsPbsTrans.Rows(0)("Address3") > "" Then rstPBSTrans.Fields("Address3").Value = dsPbsTrans.Rows(0)("Address3")
            ' A blank delivery name falls back to the customer record's Name.
            If dsPbsTrans.Rows(0)("DelName") > "" Then
                rstPBSTrans.Fields("DelNme").Value = dsPbsTrans.Rows(0)("DelName")
            Else
                If Trim(rstCustomer.Fields("Name").Value & " ") > "" Then rstPBSTrans.Fields("DelNme").Value = Trim(rstCustomer.Fields("Name").Value & "")
            End If
            ' The whole delivery address is chosen from DelAd1 alone. When it is blank, all three
            ' lines come from the customer record, and the postcode is appended to the third line.
            If dsPbsTrans.Rows(0)("DelAd1") > "" Then
                If dsPbsTrans.Rows(0)("DelAd1") > "" Then rstPBSTrans.Fields("DelAd1").Value = dsPbsTrans.Rows(0)("DelAd1")
                If dsPbsTrans.Rows(0)("DelAd2") > "" Then rstPBSTrans.Fields("DelAd2").Value = dsPbsTrans.Rows(0)("DelAd2")
                If dsPbsTrans.Rows(0)("DelAd3") > "" Then rstPBSTrans.Fields("DelAd3").Value = dsPbsTrans.Rows(0)("DelAd3")
            Else
                If Trim(rstCustomer.Fields("Address1").Value & "") > "" Then rstPBSTrans.Fields("DelAd1").Value = Trim(rstCustomer.Fields("Address1").Value & "")
                If Trim(rstCustomer.Fields("Address2").Value & "") > "" Then rstPBSTrans.Fields("DelAd2").Value = Trim(rstCustomer.Fields("Address2").Value & "")
                If Trim(rstCustomer.Fields("Address3").Value & "") > "" Then rstPBSTrans.Fields("DelAd3").Value = Trim(rstCustomer.Fields("Address3").Value & "") & " " & Trim(rstCustomer.Fields("PCode").Value & " ")
            End If
            ' Left with the field's Size cuts longer text to fit the column rather than letting
            ' the write fail.
            If dsPbsTrans.Rows(0)("OrderNo") > "" Then rstPBSTrans.Fields("OrderNo").Value = Left(dsPbsTrans.Rows(0)("OrderNo"), rstPBSTrans.Fields("OrderNo").Size)
            If Trim(rstCustomer.Fields("ABN").Value & "") > "" Then
                rstPBSTrans.Fields("ABN").Value = Left(Trim(rstCustomer.Fields("ABN").Value), rstCustomer.Fields("ABN").Size)
            End If
            rstPBSTrans.Fields("PackSlip").Value = Trim(Str(PbsTransNo))
            rstPBSTrans.Fields("ID").Value = "CO" & Trim(Str(PbsTransNo))
            rstPBSTrans.Fields("TrnType").Value = "CO"
            rstPBSTrans.Fields("InvNo").Value = Trim(Str(InvNo))
            ' The string compare against "0" skips an empty MktCode and a MktCode of exactly "0".
            If Trim(rstCustomer.Fields("MktCode").Value & "") > "0" Then rstPBSTrans.Fields("EnterBy").Value = Left(Trim(rstCustomer.Fields("MktCode").Value), rstPBSTrans.Fields("EnterBy").Size)
            If Trim(dsPbsTrans.Rows(0)("SalesMan")) > "" Then rstPBSTrans.Fields("SalesMan").Value = Left(dsPbsTrans.Rows(0)("SalesMan"), rstPBSTrans.Fields("SalesMan").Size)
            If IsDate(dsPbsTrans.Rows(0)("DueDate")) Then rstPBSTrans.Fields("DueDate").Value = dsPbsTrans.Rows(0)("DueDate")
            rstPBSTrans.Fields("Date").Value = pbsdate
            If dsPbsTrans.Rows(0)("DueDate") > "" Then rstPBSTrans.Fields("ShipDate").Value = dsPbsTrans.Rows(0)("DueDate")
            rstPBSTrans.Fields("Source").Value = "ONLINE"
            ' New orders use the RecBatchNo just raised, and edited orders reuse the BatchNo read
            ' from their existing PbsTrans record.
            rstPBSTrans.Fields("BatchNo").Value = Trim(Str(AutoNo))
            rstPBSTrans.Fields("PbsTime").Value = Now
            rstPBSTrans.Fields("UserID").Value = Left(dsPbsTrans.Rows(0)("UserID"), 10)
            rstPBSTrans.Fields("Status").Value = Left(dsPbsTrans.Rows(0)("Status"), 1)
            ' Any status starting "O" gives Reference "OPEN". The Orders check below instead needs
            ' the full word "open" in any case, so a status of "O" is marked OPEN here but still
            ' writes Orders rows.
            If Left(Status, 1) = "O" Then
                rstPBSTrans.Fields("Reference").Value = "OPEN"
            Else
                rstPBSTrans.Fields("Reference").Value = "FINAL"
            End If
            If dsPbsTrans.Rows(0)("Area") > "" Then rstPBSTrans.Fields("Area").Value = dsPbsTrans.Rows(0)("Area")
            If dsPbsTrans.Rows(0)("Courier") > "" Then rstPBSTrans.Fields("Courier").Value = Left(dsPbsTrans.Rows(0)("Courier"), rstPBSTrans.Fields("Courier").Size)
            If dsPbsTrans.Rows(0)("ConNote") > "" Then rstPBSTrans.Fields("ConNote").Value = Left(dsPbsTrans.Rows(0)("ConNote"), rstPBSTrans.Fields("ConNote").Size)
            If dsPbsTrans.Rows(0)("Cartons") > "" Then rstPBSTrans.Fields("Cartons").Value = Left(dsPbsTrans.Rows(0)("Cartons"), rstPBSTrans.Fields("Cartons").Size)
            If dsPbsTrans.Rows(0)("Weight") > "" Then rstPBSTrans.Fields("Weight").Value = Left(dsPbsTrans.Rows(0)("Weight"), rstPBSTrans.Fields("Weight").Size)
            If dsPbsTrans.Rows(0)("Message") > "" Then rstPBSTrans.Fields("Message").Value = Left(dsPbsTrans.Rows(0)("Message"), rstPBSTrans.Fields("Message").Size)
            curFreight = Val(dsPbsTrans.Rows(0)("Freight"))
            If EdiPartnerAdd = True Then
                rstPBSTrans.Fields("EDIPartnerAdd").Value = Left(dsPbsTrans.Rows(0)("EDIPartnerAdd"), rstPBSTrans.Fields("EDIPartnerAdd").Size)
            End If
            ' These accumulators collect totals over counted lines only. The eight tax buckets, A
            ' to H, hold ex-tax nett amounts per tax code.
            varPartsA = 0
            varPartsB = 0
            varPartsC = 0
            varPartsD = 0
            varPartsE = 0
            varPartsF = 0
            varPartsG = 0
            varPartsH = 0
            pbslineTotal = 0
            TotalParts = 0
            curTaxTotal = 0
            priceinc = 0
            varProfit = 0
            linitems = 0
            For counter = 0 To dsStkTrans.Rows.Count - 1


                ProdPart = Trim(dsStkTrans.Rows(counter)("Part") & "")

                ' A row with both Ord and Supp at zero is skipped entirely: no StkTrans, Orders or
                ' COInv write, and no count in linitems. On an edited order, such a line keeps
                ' BatchNo 0 and is deleted later.
                If Val(dsStkTrans.Rows(counter)("Ord") & "") <> 0 Or Val(dsStkTrans.Rows(counter)("Supp") & "") <> 0 Then
                    linitems = linitems + 1
                    ' UID 0 means a new line. Any other UID must already exist in StkTrans, or the
                    ' whole order rolls back with an error.
                    If Val(dsStkTrans.Rows(counter)("UID")) = 0 Then
                        If AddNewRec(rstStkTrans) = False Then Throw New Exception("Error-AddNew " & rstStkTrans.Name & "-" & errorMessage)
                    Else
                        rstStkTrans.Seek("=", Val(dsStkTrans.Rows(counter)("UID")))
                        If rstStkTrans.NoMatch = True Then
                            ws.Rollback()
                            ErrorString = "Error - No Matching Packing Slip UID - " & Trim(Val(dsStkTrans.Rows(counter)("UID")))
                            CloseQuietly(dbPBS, dbPBO, dbOrders)
                            Return ErrorString
                        Else
                            If EditRec(rstStkTrans) = False Then Throw New Exception("Error-EditRec " & rstStkTrans.Name & "-" & errorMessage)
                        End If
                    End If

                    If dsPbsTrans.Rows(0)("OrderNo") > "" Then rstStkTrans.Fields("OrderNo").Value = dsPbsTrans.Rows(0)("OrderNo")
                    rstStkTrans.Fields("Reference").Value = Reference
                    rstStkTrans.Fields("Source").Value = "ONLINE"
                    rstStkTrans.Fields("Status").Value = Left(Status, 1)
                    ' lne is the row's 1-based position in the dataset, skipped rows included.
                    ' COInv's Lne further down uses the 0-based counter.
                    rstStkTrans.Fields("lne").Value = counter + 1
                    rstStkTrans.Fields("Part").Value = ProdPart
                    rstStkTrans.Fields("Ord").Value = Val(dsStkTrans.Rows(counter)("Ord"))
                    rstStkTrans.Fields("Supp").Value = Val(dsStkTrans.Rows(counter)("Supp"))
                    ' These string compares skip values that sort at or below "0", including empty
                    ' text.
                    If dsStkTrans.Rows(counter)("Description") > "0" Then rstStkTrans.Fields("Desc").Value = Left(dsStkTrans.Rows(counter)("Description"), rstStkTrans.Fields("Desc").Size)
                    If dsStkTrans.Rows(counter)("RefPart") > "0" Then rstStkTrans.Fields("AltPart").Value = Left(dsStkTrans.Rows(counter)("RefPart"), rstStkTrans.Fields("AltPart").Size)
                    If EdiPartnerAdd = True Then
                        If dsStkTrans.Rows(counter)("StoreID") > "0" Then rstStkTrans.Fields("StoreID").Value = Left(dsStkTrans.Rows(counter)("StoreID"), rstStkTrans.Fields("StoreID").Size)
                    End If
                    rstStkTrans.Fields("Price").Value = Val(dsStkTrans.Rows(counter)("Price"))
                    rstStkTrans.Fields("RefPrice").Value = Val(dsStkTrans.Rows(counter)("RefPrice"))
                    ' Nett is Supp times Price, so a line that is ordered but not supplied has a
                    ' Nett of 0.
                    rstStkTrans.Fields("Nett").Value = Val(dsStkTrans.Rows(counter)("Supp")) * Val(dsStkTrans.Rows(counter)("Price"))
                    If Trim(dsStkTrans.Rows(counter)("Disc") & "") > "0" Then rstStkTrans.Fields("Disc").Value = Trim(dsStkTrans.Rows(counter)("Disc") & "")
                    pickItemGST = TaxRateG
                    ' Here the conversion always uses TaxRateG, whatever the line's tax code. With
                    ' exclusive prices, Price 20 at rate 10 gives TaxPrice 22, PreTaxPrice 20, and
                    ' an ex-tax nett equal to Nett. With inclusive prices, Price 22 gives
                    ' PreTaxPrice 20, and a Nett of 44 counts as 40 ex-tax. pbslineTotal sums the
                    ' ex-tax netts.
                    If rstPBSInfo.Fields("GSTIncPrice").Value = False Then
                        rstStkTrans.Fields("TaxPrice").Value = (Val(dsStkTrans.Rows(counter)("Price"))) * ((100 + TaxRateG) / 100)
                        rstStkTrans.Fields("PreTaxPrice").Value = Val(dsStkTrans.Rows(counter)("Price"))
                        webNettExGST = rstStkTrans.Fields("Nett").Value
                        pbslineTotal = pbslineTotal + Val(rstStkTrans.Fields("Nett").Value & "")
                    Else
                        rstStkTrans.Fields("TaxPrice").Value = Val(dsStkTrans.Rows(counter)("Price"))
                        rstStkTrans.Fields("PreTaxPrice").Value = (Val(dsStkTrans.Rows(counter)("Price"))) / ((100 + TaxRateG) / 100)
                        webNettExGST = rstStkTrans.Fields("Nett").Value / ((100 + TaxRateG) / 100)
                        pbslineTotal = pbslineTotal + rstStkTrans.Fields("Nett").Value / ((100 + TaxRateG) / 100)
                    End If
                    rstStkTrans.Fields("DueDate").Value = dsPbsTrans.Rows(0)("DueDate")
                    rstStkTrans.Fields("ShipDate").Value = dsPbsTrans.Rows(0)("DueDate")
                    rstStkTrans.Fields("BatchNo").Value = Trim(Str(AutoNo))
                    ' The tax code defaults to G, is taken from the Product when it has one, and
                    ' code F switches this line's rate to TaxRateF.
                    rstStkTrans.Fields("TaxCode").Value = "G"
                    If Trim(ProdPart) > "" Then
                        rstProduct.Seek("=", ProdPart)
                        If rstProduct.NoMatch = False Then
                            If rstProduct.Fields("TaxCode").Value > "" Then rstStkTrans.Fields("TaxCode").Value = Trim(rstProduct.Fields("TaxCode").Value & "")
                            If rstStkTrans.Fields("TaxCode").Value = "F" Then pickItemGST = Val(rstPBSInfo.Fields("TaxRateF").Value & "")
                            rstStkTrans.Fields("Cost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                            If Trim(rstProduct.Fields("Location").Value & "") > "" Then rstStkTrans.Fields("Location").Value = Left(rstProduct.Fields("Location").Value & "", rstStkTrans.Fields("Location").Size)
                            If Trim(rstProduct.Fields("GrpCode").Value & "") > "" Then rstStkTrans.Fields("GrpCode").Value = Left(rstProduct.Fields("GrpCode").Value & "", rstStkTrans.Fields("GrpCode").Size)
                            If Trim(rstProduct.Fields("SubGroup").Value & "") > "" Then rstStkTrans.Fields("SubGroup").Value = Left(rstProduct.Fields("SubGroup").Value & "", rstStkTrans.Fields("SubGroup").Size)
                            ' Exclusive prices: SalesTax is Nett × rate / 100, so Nett 40 at 10
                            ' gives 4, and Profit is Supp × (Price − Cost). Inclusive prices: Nett
                            ' 44 gives 44 / 1.1 × 0.1 = 4. Supp 2, Price 22 and Cost 15 then give
                            ' a profit of 14 − 4 = 10.
                            If VATIncPrice = 0 Then
                                rstStkTrans.Fields("SalesTax").Value = rstStkTrans.Fields("Nett").Value * pickItemGST / 100
                                rstStkTrans.Fields("Profit").Value = rstStkTrans.Fields("Supp").Value * (rstStkTrans.Fields("Price").Value - rstStkTrans.Fields("Cost").Value)
                            Else
                                rstStkTrans.Fields("SalesTax").Value = rstStkTrans.Fields("Nett").Value / ((100 + pickItemGST) / 100) * pickItemGST / 100
                                rstStkTrans.Fields("Profit").Value = rstStkTrans.Fields("Supp").Value * (rstStkTrans.Fields("Price").Value - rstStkTrans.Fields("Cost").Value) - rstStkTrans.Fields("SalesTax").Value

                            End If
                            'UPDATE PBSPRODUCT                                    
                            If EditRec(rstProduct) = False Then Throw New Exception("Error-Edi " & rstProduct.Name & "-" & errorMessage)
                            ' These apply the new line's Supp and value to the product's committed
                            ' figures, the reverse of the subtraction in the old-line pass. The
                            ' StkTrans InStkQty stores the product's resulting LocalQty.
                            rstProduct.Fields("CustOrdQty").Value = Val(rstProduct.Fields("CustOrdQty").Value & "") + Val(rstStkTrans.Fields("supp").Value & "")
                            rstProduct.Fields("CustOrdVal").Value = Val(rstProduct.Fields("CustOrdVal").Value & "") + (Val(rstStkTrans.Fields("Supp").Value & "") * Val(rstStkTrans.Fields("Price").Value & ""))
                            rstProduct.Fields("LocalQty").Value = (calcLocalQty(ProdPart, rstProduct, rstINfo, rstProdCsgn)) - (Val(rstProduct.Fields("CustOrdQty").Value & ""))
                            rstProduct.Fields("LocalVal").Value = Val(rstProduct.Fields("InStkQty").Value & "") * Val(rstProduct.Fields("AveCost").Value & "")
                            rstStkTrans.Fields("InStkQty").Value = Val(rstProduct.Fields("LocalQty").Value & "")
                            If UpdateRec(rstProduct) = False Then Throw New Exception("Error-Update " & rstProduct.Name & "-" & errorMessage)
                            ' Consignment figures for this part and Area get the same addition. A
                            ' missing row is created first and seeded with costs from the Product.
                            If Csgn > "" Then
                                If Trim(Area) = "" Then Area = Csgn
                                rstProdCsgn.Seek("=", ProdPart, Area)
                                If rstProdCsgn.NoMatch = False Then
                                    If EditRec(rstProdCsgn) = False Then Throw New Exception("Error-Edit " & rstProdCsgn.Name & "-" & errorMessage)
                                Else
                                    If AddNewRec(rstProdCsgn) = False Then Throw New Exception("Error-AddNew " & rstProdCsgn.Name & "-" & errorMessage)
                                    rstProdCsgn.Fields("Part").Value = ProdPart
                                    rstProdCsgn.Fields("Area").Value = Area
                                End If
                                If Val(rstProdCsgn.Fields("AveCost").Value & "") = 0 And Val(rstProduct.Fields("AveCost").Value & "") > 0 Then rstProdCsgn.Fields("AveCost").Value = Val(rstProduct.Fields("AveCost").Value & "")
                                If Val(rstProdCsgn.Fields("LastCost").Value & "") = 0 And Val(rstProduct.Fields("LastCost").Value & "") > 0 Then rstProdCsgn.Fields("LastCost").Value = Val(rstProduct.Fields("LastCost").Value & "")
                                rstProdCsgn.Fields("CustOrdQty").Value = Val(rstProdCsgn.Fields("CustOrdQty").Value & "") + Val(rstStkTrans.Fields("supp").Value & "")
                                rstProdCsgn.Fields("CustOrdVal").Value = Val(rstProdCsgn.Fields("CustOrdVal").Value & "") + (Val(rstStkTrans.Fields("Supp").Value & "") * Val(rstStkTrans.Fields("Price").Value & ""))
                                rstProdCsgn.Fields("LocalQty").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") - Val(rstProdCsgn.Fields("CustOrdQty").Value & "")
                                rstProdCsgn.Fields("LocalVal").Value = Val(rstProdCsgn.Fields("InStkQty").Value & "") * Val(rstProdCsgn.Fields("AveCost").Value & "")
                                If UpdateRec(rstProdCsgn) = False Then Throw New Exception("Error-Update" & rstProdCsgn.Name & "-" & errorMessage)
                            End If
                        End If
                    End If
                    ' Tax is totalled at each line's own rate. A line whose part is not in Product
                    ' still adds tax at the default TaxRateG, but its Cost, SalesTax and Profit
                    ' stay unset.
                    If rstPBSInfo.Fields("GSTIncPrice").Value = False Then
                        curTaxTotal = curTaxTotal + rstStkTrans.Fields("Nett").Value * pickItemGST / 100
                    Else
                        curTaxTotal = curTaxTotal + rstStkTrans.Fields("Nett").Value / ((100 + pickItemGST) / 100) * pickItemGST / 100
                    End If
                    VATCode = Trim(rstStkTrans.Fields("TaxCode").Value)
                    ' A code sorting below "A" or above "H", including empty, is treated as G. A
                    ' code such as "GX" sorts inside the range, matches no bucket, and is still
                    ' added to TotalParts.
                    If VATCode < "A" Or VATCode > "H" Then VATCode = "G"
                    If VATCode = "A" Then varPartsA = varPartsA + webNettExGST
                    If VATCode = "B" Then varPartsB = varPartsB + webNettExGST
                    If VATCode = "C" Then varPartsC = varPartsC + webNettExGST
                    If VATCode = "D" Then varPartsD = varPartsD + webNettExGST
                    If VATCode = "E" Then varPartsE = varPartsE + webNettExGST
                    If VATCode = "F" Then varPartsF = varPartsF + webNettExGST
                    If VATCode = "G" Then varPartsG = varPartsG + webNettExGST
                    If VATCode = "H" Then varPartsH = varPartsH + webNettExGST
                    TotalParts = TotalParts + webNettExGST

                    rstStkTrans.Fields("PartsLabour").Value = "P"
                    varProfit = varProfit + Val(rstStkTrans.Fields("Profit").Value & "")
                    ' Freight tax is added once, on the first counted line, at that line's rate:
                    ' freight 10 at 10% adds 1.
                    If linitems = 1 Then
                        If rstPBSInfo.Fields("GSTIncPrice").Value = False Then
                            curTaxTotal = curTaxTotal + curFreight * pickItemGST / 100
                        Else
                            curTaxTotal = curTaxTotal + curFreight / ((100 + pickItemGST) / 100) * pickItemGST / 100
                        End If
                    End If
                    ' priceinc is rebuilt after each line, so its last value is the ex-tax line
                    ' total plus all tax plus freight. Freight is added once, here, not per line.
                    priceinc = pbslineTotal + curTaxTotal + curFreight
                    rstStkTrans.Fields("ID").Value = "CO" & Trim(Str(PbsTransNo))
                    rstStkTrans.Fields("PackSlip").Value = Trim(Str(PbsTransNo))
                    rstStkTrans.Fields("TrnType").Value = "CO"
                    rstStkTrans.Fields("Hour").Value = Hour(Now)
                    If Trim(dsPbsTrans.Rows(0)("UserID")) > "" Then rstStkTrans.Fields("UserID").Value = Left(dsPbsTrans.Rows(0)("UserID"), rstStkTrans.Fields("UserID").Size)
                    If Trim(dsPbsTrans.Rows(0)("SalesMan")) > "" Then rstStkTrans.Fields("Salesman").Value = Left(dsPbsTrans.Rows(0)("Salesman"), 10)
                    rstStkTrans.Fields("EnteredFrom").Value = "CO"
                    If dsPbsTrans.Rows(0)("Area") > "" Then rstStkTrans.Fields("FromArea").Value = Left(dsPbsTrans.Rows(0)("Area"), rstStkTrans.Fields("FromArea").Size)
                    ' Unless the status is "open", each counted line also gets an Orders row in
                    ' Online.Mdb. Its date is the system date, while PbsTrans uses the Info date.
                    If LCase(Status) <> "open" Then
                        If AddNewRec(rstOrders) = False Then Throw New Exception("Error-Update " & rstOrders.Name & "-" & errorMessage)
                        rstOrders.Fields("CustCode").Value = Reference
                        If OrderNo > "" Then rstOrders.Fields("OrderNo").Value = Trim(OrderNo)
                        strCoNo = Trim(Str(PbsTransNo))
                        rstOrders.Fields("PackSlip").Value = strCoNo
                        rstOrders.Fields("Date").Value = Now.Date
                        If ProdPart > "" Then rstOrders.Fields("Part").Value = ProdPart
                        ' The trimmed description is copied only when it is non-empty and its
                        ' first character sorts at or after "!".
                        If Trim(rstStkTrans.Fields("Desc").Value & " ") >= "!" Then rstOrders.Fields("Description").Value = Left(Trim(rstStkTrans.Fields("Desc").Value & " "), 120)
                        rstOrders.Fields("Ord").Value = Val(rstStkTrans.Fields("Ord").Value & "")
                        rstOrders.Fields("Price").Value = Val(rstStkTrans.Fields("Price").Value & "")
                        rstOrders.Fields("Nett").Value = Val(rstStkTrans.Fields("Nett").Value & "")
                        If UpdateRec(rstOrders) = False Then Throw New Exception("Error-Update " & rstOrders.Name & "-" & errorMessage)
                    End If
                    ' StkTrans is saved only after the Orders row has been filled, because that
                    ' row reads fields still pending in this edit buffer.
                    If UpdateRec(rstStkTrans) = False Then Throw New Exception("Error-Update " & rstStkTrans.Name & "-" & errorMessage)
                    ' Only an existing line on an existing slip looks for its old COInv row by
                    ' customer, slip and part. Any other line, or a failed lookup, adds a new
                    ' COInv row.
                    If Val(dsStkTrans.Rows(counter)("UID")) > 0 And Val(dsPbsTrans.Rows(0)("PackSlip")) > 0 Then
                        rstCOInv.Seek("=", Reference, Val(dsPbsTrans.Rows(0)("PackSlip")), ProdPart)
                        If rstCOInv.NoMatch = True Then
                            If AddNewRec(rstCOInv) = False Then Throw New Exception("Error-AddNew " & rstCOInv.Name & "-" & errorMessage)
                        Else
                            If EditRec(rstCOInv) = False Then Throw New Exception("Error-Edit " & rstCOInv.Name & "-" & errorMessage)
                        End If
                    Else
                        If AddNewRec(rstCOInv) = False Then Throw New Exception("Error-AddNew " & rstCOInv.Name & "-" & errorMessage)
                    End If
                    If dsPbsTrans.Rows(0)("CustCode") > "" Then rstCOInv.Fields("CustCode").Value = dsPbsTrans.Rows(0)("CustCode")
                    rstCOInv.Fields("PackSlip").Value = Trim(Str(PbsTransNo))
                    If dsPbsTrans.Rows(0)("OrderNo") > "" Then rstCOInv.Fields("OrderNumber").Value = dsPbsTrans.Rows(0)("OrderNo")
                    If Trim(Str(InvNo)) > "" Then rstCOInv.Fields("InvoiceNumber").Value = Trim(Str(InvNo))
                    If dsStkTrans.Rows(counter)("Part") > "" Then rstCOInv.Fields("Part").Value = Trim(dsStkTrans.Rows(counter)("Part"))
                    ' The description is stored with "*" appended before it is cut to the field
                    ' size.
                    If dsStkTrans.Rows(counter)("Description") > "" Then rstCOInv.Fields("Description").Value = Left(Trim(dsStkTrans.Rows(counter)("Description")) & "*", rstCOInv.Fields("Description").Size)
                    If dsStkTrans.Rows(counter)("RefPart") > "" Then rstCOInv.Fields("CustomerPart").Value = dsStkTrans.Rows(counter)("RefPart")
                    If IsDate(dtmDueDate) Then rstCOInv.Fields("DateOrdered").Value = dtmDueDate
                    rstCOInv.Fields("QtyOrdered").Value = Val(dsStkTrans.Rows(counter)("Supp") & "")
                    rstCOInv.Fields("PriceOrdered").Value = Val(dsStkTrans.Rows(counter)("Price") & "")
                    rstCOInv.Fields("Lne").Value = counter
                    If UpdateRec(rstCOInv) = False Then Throw New Exception("Error-Update " & rstCOInv.Name & "-" & errorMessage)
                End If
            Next

            If Val(PackSlip) > 0 Then
                ' This removes the old lines this call did not rewrite: those still at BatchNo 0
                ' from the reversal pass. Their quantities were already taken off the product
                ' totals, so deleting them keeps those totals matching the saved lines.
                strSQL = "PARAMETERS pID Text; Select * from Stktrans where  ID=[pID] and BatchNo=0 "
                qdfStk = dbPBO.CreateQueryDef("", strSQL)
                qdfStk.Parameters("pID").Value = "CO" & Trim(PackSlip)
                rstStkTemp = qdfStk.OpenRecordset()
                If rstStkTemp.RecordCount > 0 Then
                    rstStkTemp.MoveFirst()
                    Do Until rstStkTemp.EOF
                        DeleteRec(rstStkTemp)
                        rstStkTemp.MoveNext()
                    Loop
                End If
                rstStkTemp.Close()
                qdfStk.Close()

            End If

            ' Period and year come from Info, so the order is booked to the system's current
            ' period, not by its dates.
            rstPBSTrans.Fields("Period").Value = Val(rstINfo.Fields("PeriodNo").Value & "")
            rstPBSTrans.Fields("Year").Value = Val(rstINfo.Fields("YearNo").Value & "")
            rstPBSTrans.Fields("EnteredFrom").Value = "CO"
            rstPBSTrans.Fields("TaxA").Value = varPartsA
            rstPBSTrans.Fields("TaxB").Value = varPartsB
            rstPBSTrans.Fields("TaxC").Value = varPartsC
            rstPBSTrans.Fields("TaxD").Value = varPartsD
            rstPBSTrans.Fields("TaxE").Value = varPartsE
            rstPBSTrans.Fields("TaxF").Value = varPartsF
            rstPBSTrans.Fields("TaxG").Value = varPartsG
            rstPBSTrans.Fields("TaxH").Value = varPartsH
            rstPBSTrans.Fields("Parts").Value = TotalParts
            rstPBSTrans.Fields("Items").Value = linitems
            ' When the client sends a non-zero Total, its SubTotal, Freight, GST and Total are
            ' stored as given. Profit still comes from the line sums, and COGS is SubTotal minus
            ' that profit. Otherwise all of these come from the totals computed in the loop.
            If Val(dsPbsTrans.Rows(0)("Total")) <> 0 Then
                rstPBSTrans.Fields("SubTotal").Value = Val(dsPbsTrans.Rows(0)("SubTotal"))
                rstPBSTrans.Fields("Profit").Value = varProfit
                rstPBSTrans.Fields("COGS").Value = (Val(dsPbsTrans.Rows(0)("SubTotal"))) - varProfit
                rstPBSTrans.Fields("Freight").Value = Val(dsPbsTrans.Rows(0)("Freight"))
                rstPBSTrans.Fields("GST").Value = Val(dsPbsTrans.Rows(0)("GST"))
                rstPBSTrans.Fields("SalesTax").Value = Val(dsPbsTrans.Rows(0)("GST"))
                rstPBSTrans.Fields("Total").Value = Val(dsPbsTrans.Rows(0)("Total"))
            Else
                rstPBSTrans.Fields("SubTotal").Value = pbslineTotal
                rstPBSTrans.Fields("Profit").Value = varProfit
                rstPBSTrans.Fields("COGS").Value = pbslineTotal - varProfit
                rstPBSTrans.Fields("Freight").Value = curFreight
                rstPBSTrans.Fields("GST").Value = curTaxTotal
                rstPBSTrans.Fields("SalesTax").Value = curTaxTotal
                rstPBSTrans.Fields("Total").Value = priceinc
            End If
            rstPBSTrans.Fields("Paid").Value = Val(dsPbsTrans.Rows(0)("Paid"))
            rstPBSTrans.Fields("Tendered").Value = Val(dsPbsTrans.Rows(0)("Tendered"))
            rstPBSTrans.Fields("Change").Value = Val(dsPbsTrans.Rows(0)("Change"))
            ' Unpaid is Total minus Paid. A Total of 110 with 50 paid leaves 60.
            rstPBSTrans.Fields("Unpaid").Value = rstPBSTrans.Fields("Total").Value - rstPBSTrans.Fields("Paid").Value
            If dsPbsTrans.Rows(0)("InvoicedBy") > "" Then rstPBSTrans.Fields("InvoicedBy").Value = Left(dsPbsTrans.Rows(0)("InvoicedBy"), rstPBSTrans.Fields("InvoicedBy").Size)
            If dsPbsTrans.Rows(0)("PackedBy") > "" Then rstPBSTrans.Fields("PackedBy").Value = Left(dsPbsTrans.Rows(0)("PackedBy"), rstPBSTrans.Fields("PackedBy").Size)
            If dsPbsTrans.Rows(0)("CheckedBy") > "" Then rstPBSTrans.Fields("CheckedBy").Value = Left(dsPbsTrans.Rows(0)("CheckedBy"), rstPBSTrans.Fields("CheckedBy").Size)
            If dsPbsTrans.Rows(0)("GLCode") > "" Then rstPBSTrans.Fields("GLCode").Value = dsPbsTrans.Rows(0)("GLCode")
            If dsPbsTrans.Rows(0)("DeptCode") > "" Then rstPBSTrans.Fields("DeptCode").Value = dsPbsTrans.Rows(0)("DeptCode")
            If dsPbsTrans.Rows(0)("PayDays") > "" Then rstPBSTrans.Fields("PayDays").Value = dsPbsTrans.Rows(0)("PayDays")
            If IsDate(dsPbsTrans.Rows(0)("PayDate")) Then rstPBSTrans.Fields("PayDate").Value = dsPbsTrans.Rows(0)("PayDate")
            If Val(dsPbsTrans.Rows(0)("CommRate")) > 0 Then rstPBSTrans.Fields("CommRate").Value = dsPbsTrans.Rows(0)("CommRate")
            If Val(dsPbsTrans.Rows(0)("CommAmount")) > 0 Then rstPBSTrans.Fields("CommAmount").Value = dsPbsTrans.Rows(0)("CommAmount")
            If Val(dsPbsTrans.Rows(0)("CashDiscRate")) > 0 Then rstPBSTrans.Fields("CashDiscRate").Value = dsPbsTrans.Rows(0)("CashDiscRate")
            If Val(dsPbsTrans.Rows(0)("CashDiscAmount")) > 0 Then rstPBSTrans.Fields("CashDiscAmount").Value = dsPbsTrans.Rows(0)("CashDiscAmount")
            ' The header is saved last, after every line, delete and counter change, and just
            ' before the commit.
            If UpdateRec(rstPBSTrans) = False Then Throw New Exception("Error-Update " & rstPBSTrans.Name & "-" & errorMessage)

            ' The commit makes all the changes above durable together. The recordsets and
            ' databases are closed only after it.
            ws.CommitTrans()

            rstPBSInfo.Close()
            rstINfo.Close()
            rstCustomer.Close()
            rstProduct.Close()
            rstPBSTrans.Close()
            rstStkTrans.Close()
            rstCustgrph.Close()
            rstProdgrph.Close()
            rstProdCsgn.Close()
            rstCOInv.Close()
            rstStkTrans2.Close()
            dbPBS.Close()
            dbPBO.Close()
            rstOrders.Close()
            dbOrders.Close()

            ' A success result is the bare slip number. Callers tell it apart from failures by the
            ' "!" or "Error - " prefix those carry.
            ErrorString = Trim(Str(PbsTransNo))
            Return ErrorString

        Catch ex As Exception

            ' Any exception after BeginTrans undoes every write in all three databases. The XCO
            ' file saved earlier is not removed.
            If InError = True Then ws.Rollback()
            CloseQuietly(dbPBS, dbPBO, dbOrders)
            ErrorString = "!" & ex.Message
        End Try

        Return ErrorString

    End Function


End Class
