' Posts a customer sales order, quote or back order by building one SQL Server script and running
' it as a single batch. UpdateCustomerOrderSQL reads settings from Info, PbsInfo and BusInfo and
' the header row of pbsO, then queues statements through writeD between SET XACT_ABORT ON and
' BEGIN/COMMIT TRAN. For orders and quotes, InfoUpdateSQL must run first because it sets
' PackSlipNo and trnID. CreateTrnList then uses trnID to rebuild TrnList through the GenTrnList
' stored procedure, executing directly rather than through the script. OpenRecordsets,
' CloseRecordsets and InfoUpdateDAO do comparable work through DAO recordsets on Access databases.
Imports System.Data.SqlClient

Partial Public Class UpdateCustomerOrder

    'Datasets


    Private Sub UpdateCustomerOrderSQL()
        ' Results are reported through Status, not an exception: "Completed..." on success, or "!"
        ' plus the message when any step throws. On failure the queued script is never sent,
        ' though TrnList changes already made by CreateTrnList have run.
        Try
            ' Each settings table is read at Rows(0) below, so an empty Info, PbsInfo or BusInfo
            ' table makes those reads throw and the catch reports it.
            InfoDS = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info")
            PbsinfoDS = PBS.getD("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle," &
                                          "KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from PbsInfo")
            BusinfoDS = PBS.getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo")
            ' Header values come from row 1 of pbsO, and stkO lines are likewise read from index 1
            ' upward.
            CustomerCode = Trim(PBS.getO(pbsO, 1, "CustCode"))

            ' Doubling single quotes keeps a code such as AB'C inside the string literal. The
            ' customer must exist before anything is queued.
            CustomerDS = PBS.getD("Select CustCode,GSTExempt,Phone,Fax,ID,ABN,Terms from Customer where CustCode ='" & Replace(CustomerCode, "'", "''") & "'")
            If CustomerDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer " & CustomerCode & " not found...")

            ' Appending "" turns a DBNull field into a string before Trim or Val, so null settings
            ' become "" or 0.
            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate") & "")
            CsgnYN = InfoDS.Tables(0).Rows(0).Item("CsgnYN")

            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH") & "")
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo") & "")

            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
            ' Any nonzero GSTIncPrice setting, for example 1 or -1, makes the flag True.
            GSTIncPrice = IIf(Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice") & "") = 0, False, True)


            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PBSDateDT = InfoDS.Tables(0).Rows(0).Item("PbsDate")


            CsgnList = Trim(PBS.getO(pbsO, 1, "CsgnList"))
            CsgnFrom = CsgnList
            CsgnTo = ""
            PBSUser = Trim(PBS.getO(pbsO, 1, "UserID"))

            Recall = Trim(PBS.getO(pbsO, 1, "Recall"))

            Account = Val(PBS.getO(pbsO, 1, "Account"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            RetrievedFromQuote = 0
            RetrievedFromOrder = 0

            ' The two-letter prefix of a non-empty ID records where the document came from.
            ' "QT1050" sets RetrievedFromQuote and "CO1050" sets RetrievedFromOrder, and
            ' InfoUpdateSQL uses these to decide whether a recalled document keeps its number.
            If Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                If Mid(Trim(PBS.getO(pbsO, 1, "ID")), 1, 2) = "QT" Then
                    RetrievedFromQuote = 1
                End If
                If Mid(Trim(PBS.getO(pbsO, 1, "ID")), 1, 2) = "CO" Then
                    RetrievedFromOrder = 1
                End If
            End If

            PackSlipNo = Trim(PBS.getO(pbsO, 1, "PackSlipNo"))

            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))

            StockOrder = Val(PBS.getO(pbsO, 1, "StockOrder"))
            QOType = Trim(PBS.getO(pbsO, 1, "QOType"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))

            OrderNo = Trim(PBS.getO(pbsO, 1, "OrderNo"))
            RefNote = Trim(PBS.getO(pbsO, 1, "RefNote"))
            OrderStatus = Trim(PBS.getO(pbsO, 1, "OrderStatus"))
            SalesMan = Trim(PBS.getO(pbsO, 1, "SalesMan"))

            DueDate = Trim(PBS.getO(pbsO, 1, "DueDate"))

            w = New IO.StringWriter()                                                               'Create a new instance of StringWriter for generating SQL code
            ' With XACT_ABORT on, a runtime error in any queued statement rolls back the whole T1
            ' transaction, so the script's updates apply together or not at all.
            writeD("SET XACT_ABORT ON")
            writeD("BEGIN TRAN T1")                                                       'Begin SQL transaction 
            writeD("SET ANSI_WARNINGS OFF")                                                                  'Set to off to allow recordset to update with a null value in the fields

            DBBeginTrans = -1

            ' Back orders skip number allocation, TrnList generation and the line and header
            ' updates. They queue only CreateBOSQL's statements before the shared LastPostingUID
            ' increment.
            If Trim(PBS.getO(pbsO, 1, "TransactionType")) = "BO" Then                               'if TransactionType is BO
                If CreateBOSQL() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

            Else                                                                                    'TransactionType is Sales Order/Quote
                Status = "Updating Info..."
                ' The order matters: InfoUpdateSQL sets PackSlipNo and trnID, and CreateTrnList
                ' needs trnID to replace the TrnList rows.
                If InfoUpdateSQL() = False Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
                Status = "Create Transaction"
                If Not CreateTrnList() Then Throw New Exception("Error Creating TrnList...")
                Status = "Updating Products..."
                If OrderUpdateSQL() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                Status = "Updating Line Deletion"
                If StkDeleteRowsSQL() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)


                Status = "Updating PBS Transaction..."
                If PbsupdateSQL() = False Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
                'The following code is used to delete the pbs transaction with no stk transaction attached
                Status = "Deleting PBS Transaction..."
                ' Because it is queued after the line deletions, this removes the customer's CO
                ' headers in pbstrans that no longer have any stktrans line with the same ID, such
                ' as an order whose every line was deleted.
                sqlUpdate = "Delete pbstrans from pbstrans left join stktrans on pbstrans.id=stktrans.id where pbstrans.custcode = '" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "' and pbstrans.id like 'CO%' and stktrans.id is null"
                If Not writeD(sqlUpdate) Then Throw New Exception("Order Deletion:" & PBS.errorMessage)


            End If
            ' This runs on both branches inside the transaction, so the counter advances once per
            ' posting and only if the batch commits.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")


            writeD("COMMIT TRAN T1")                                                      'Commit SQL transaction

            Dim r As New IO.StringReader(w.ToString)            'Create a new instance of StringReader to store the SQL code in a string format
            ' s is a shared field that CreateTrnList has already overwritten. Here it is reset and
            ' rebuilt with each queued statement prefixed by CRLF, giving one multi-line batch.
            s = ""
            Dim LineNo As Integer = 0
            Do While r.Peek() >= 0                              'Read the string line by line
                s += vbCrLf & r.ReadLine()
                LineNo += 1

            Loop
            r.Close()                                           'Close the stringreader
            w.Close()                                           'Close the stringwriter

            ' A return of -1 signals failure, with the reason in PBS.errorMessage.
            UpdatedRecords = PBS.UpdateD(s)                    'update the database and return the no of records updated after executing the SQL update code.
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & PBS.errorMessage)

            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then
            End If
            Status = "!" & ex.Message
        End Try

    End Sub

    Function CreateTrnList() As Boolean
        Dim dt As New DataTable
        Try
            ' The STKTRANS query supplies dt's column layout and the added columns extend it. A
            ' DataTable sent as a table-valued parameter is matched by column position, so this
            ' order must stay in step with the table type GenTrnList expects.
            s = "SELECT "
            s += "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s += "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s += " from STKTRANS where ID ='Z1'"
            dt = PBS.getD(s).Tables(0)

            dt.Columns.Add("RefPart", Type.GetType("System.String"))
            dt.Columns.Add("DutyRate", Type.GetType("System.Double"))
            dt.Columns.Add("Markup", Type.GetType("System.String"))
            dt.Columns.Add("Price1", Type.GetType("System.Double"))
            dt.Columns.Add("Price2", Type.GetType("System.Double"))
            dt.Columns.Add("Price3", Type.GetType("System.Double"))
            dt.Columns.Add("Price4", Type.GetType("System.Double"))
            dt.Columns.Add("Price5", Type.GetType("System.Double"))
            dt.Columns.Add("Price6", Type.GetType("System.Double"))
            dt.Columns.Add("StktransUID", Type.GetType("System.Double"))
            dt.Columns.Add("ProductUID", Type.GetType("System.Double"))
            dt.Columns.Add("ProdGrphUID", Type.GetType("System.Double"))
            dt.Columns.Add("ProdAltUID", Type.GetType("System.Double"))
            dt.Columns.Add("ProdCsgnUID", Type.GetType("System.Double"))
            dt.Columns.Add("ProdLcnUID", Type.GetType("System.Double"))
            dt.Columns.Add("CsgnGrphUID", Type.GetType("System.Double"))
            dt.Columns.Add("KitCost", Type.GetType("System.Double"))
            dt.Columns.Add("PkSize", Type.GetType("System.String"))

            Dim newSuppQty As Single
            Dim OldUnitCost, OldPrice, OldNett As Double
            Dim newProfit, newTaxPrice, newNett, newPreTaxPrice As Double
            Dim TaxRate As Double
            Dim NewTaxAmount As Double

            Dim TrnListRow As DataRow
            Dim SuppSign As Integer = 1
            ' For InvType "C", the quantity and nett are negated before the calculations below.
            If InvType = "C" Then SuppSign = -1
            Dim RowsAffected As Integer

            ' Index 0 of stkO is not read, so lines start at 1.
            For I = 1 To stkO.Length - 1
                newSuppQty = Val(PBS.getO(stkO, I, "Supp")) * SuppSign
                OldUnitCost = Val(PBS.getO(stkO, I, "UnitCost"))
                OldPrice = Val(PBS.getO(stkO, I, "Price"))
                OldNett = Val(PBS.getO(stkO, I, "Nett")) * SuppSign
                TaxRate = TaxPCSQL(PBS.getO(stkO, I, "TaxCode"))
                ' Exclusive example: Supp 2, Price 10, UnitCost 6, Nett 20 and TaxRate 10 give
                ' SalesTax 2, Profit 2*(10-6)=8, PreTaxPrice 10, TaxPrice 11 and Nett 20. For a
                ' credit, the negated Supp -2 is multiplied by SuppSign again, so Profit is still
                ' 8.
                If GSTInvPrice = False Then
                    NewTaxAmount = OldNett * TaxRate / 100
                    newProfit = newSuppQty * (OldPrice - OldUnitCost) * SuppSign

                    newPreTaxPrice = OldPrice
                    newTaxPrice = OldPrice * (100 + TaxRate) / 100
                    newNett = OldNett
                Else      'Tax Incl Price
                    NewTaxAmount = OldNett / ((100 + TaxRate) / 100) * TaxRate / 100
                    newProfit = (newSuppQty * (OldPrice - OldUnitCost) - NewTaxAmount) * SuppSign
                    newPreTaxPrice = OldPrice / ((100 + TaxRate) / 100)
                    newTaxPrice = OldPrice
                    newNett = OldNett - NewTaxAmount
                End If
                TrnListRow = dt.NewRow
                TrnListRow.Item("ID") = trnID
                TrnListRow.Item("Lne") = Val(PBS.getO(stkO, I, "Lne") & "")
                TrnListRow.Item("Part") = Trim(PBS.getO(stkO, I, "Part") & "")
                TrnListRow.Item("Desc") = Trim(PBS.getO(stkO, I, "Desc") & "")
                TrnListRow.Item("Ord") = Val(PBS.getO(stkO, I, "Ord") & "")
                ' Supp is stored as entered, without the credit sign, while Nett, Profit and
                ' SalesTax carry it.
                TrnListRow.Item("Supp") = Val(PBS.getO(stkO, I, "Supp") & "")
                TrnListRow.Item("BkOrd") = Val(PBS.getO(stkO, I, "BOrd") & "")
                TrnListRow.Item("TaxCode") = Trim(PBS.getO(stkO, I, "TaxCode") & "")
                TrnListRow.Item("RefPrice") = Val(PBS.getO(stkO, I, "RefPrice") & "")
                TrnListRow.Item("Disc") = Trim(PBS.getO(stkO, I, "Disc") & "")
                TrnListRow.Item("Price") = OldPrice
                TrnListRow.Item("Nett") = newNett
                TrnListRow.Item("Cost") = OldUnitCost
                TrnListRow.Item("Profit") = newProfit
                TrnListRow.Item("SerialNo") = Trim(PBS.getO(stkO, I, "SerialNo") & "")
                ' RefNote and RefPart are both filled from the CustomerPart field.
                TrnListRow.Item("RefNote") = Trim(PBS.getO(stkO, I, "CustomerPart") & "")
                TrnListRow.Item("RefPart") = Trim(PBS.getO(stkO, I, "CustomerPart") & "")
                TrnListRow.Item("PartsLabour") = Trim(PBS.getO(stkO, I, "PartsLabour") & "")
                TrnListRow.Item("FOB") = Val(PBS.getO(stkO, I, "FOB") & "")

                TrnListRow.Item("PreTaxPrice") = newPreTaxPrice
                TrnListRow.Item("TaxPrice") = newTaxPrice

                TrnListRow.Item("Freight") = Val(PBS.getO(stkO, I, "Freight") & "")
                TrnListRow.Item("SalesTax") = NewTaxAmount
                TrnListRow.Item("StktransUID") = Val(PBS.getO(stkO, I, "UID") & "")
                ' Every row gets 0 in the UID columns and -1 in KitCost, and GenTrnList receives
                ' these values as they are.
                TrnListRow.Item("ProductUID") = 0
                TrnListRow.Item("ProdGrphUID") = 0
                TrnListRow.Item("ProdAltUID") = 0
                TrnListRow.Item("ProdCsgnUID") = 0
                TrnListRow.Item("ProdLcnUID") = 0
                TrnListRow.Item("CsgnGrphUID") = 0
                TrnListRow.Item("KitCost") = -1
                TrnListRow.Item("PkSize") = Trim(PBS.getO(stkO, I, "PkSize") & "")

                dt.Rows.Add(TrnListRow)
            Next

            'Delete the existing rows in the database
            s = "Delete  TrnList where ID = '" & Replace(trnID, "'", "''") & "'"
            ' The existing rows for trnID are cleared before GenTrnList receives the new set, so
            ' no rows from an earlier pass for this ID remain.
            UpdatedRecords = PBS.UpdateD(s)
            If UpdatedRecords = -1 Then Throw New Exception("Error Deleting TRNList ")

            'Update local information
            Using sqlConn As New SqlConnection(PBS.SQLConnectionString)
                Using sqlComm As New SqlCommand("GenTrnList", sqlConn)
                    sqlConn.Open()

                    sqlComm.CommandType = CommandType.StoredProcedure
                    ' SqlClient sends a DataTable value as a structured, table-valued parameter.
                    Dim param = sqlComm.Parameters.AddWithValue("@trn", dt)
                    RowsAffected = sqlComm.ExecuteNonQuery
                End Using
            End Using
            Return True

        Catch ex As Exception
            PBS.logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens the PBS and PBO Access databases under dbLocation with the shared password through DAO
    ''' and keeps recordsets on the tables the DAO path uses. Index names are assigned so Seek can
    ''' find records, as InfoUpdateDAO does on StkTrans by UID. The three settings recordsets are
    ''' then positioned on their first row.
    ''' </summary>
    Private Sub OpenRecordsets()
        '**************************************************************************************
        'Open Recordsets
        '**************************************************************************************
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", Options:=False, ReadOnly:=False,
                 Connect:=";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", Options:=False, ReadOnly:=False,
                 Connect:=";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")

        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")

        CsgnAreaSet.Index = "Area"
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        COInvSet.Index = "COPart"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        Custset.Index = "CustCode"
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Closes every recordset and then both databases. The first Close that throws stops the
    ''' remaining closes, stores its message in PBS.errorMessage and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Custset.Close()
            Prodset.Close()
            CsgnSet.Close()
            COInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            CsgnAreaSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function


    ''' <summary>
    ''' DAO counterpart of InfoUpdateSQL. Unlike InfoUpdateSQL, it does not set trnID.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            Infoset.MoveFirst()

            'if backorder ,quotetoorder,ordertoquote
            If Trim(PBS.getO(pbsO, 1, "Recall")) > "" And
                ((QOType = "O" And RetrievedFromQuote = 0) Or (QOType = "Q" And RetrievedFromOrder = 0)) Then
                ' The recall branch is taken when Recall is set and the document keeps its type.
                ' For example, QOType "O" with a "CO" ID keeps its PackSlipNo and takes recBatchNo
                ' from the first line, while a "QT" ID falls through to a new number.
                If stkO.Length > 1 Then         'Only when there is a product line
                    Dim TempUID As Double = Val(PBS.getO(stkO, 1, "uid"))
                    If TempUID > 0 Then
                        ' Seek relies on StkOrderSet.Index being "UID", as set in OpenRecordsets.
                        ' When there is no match, recBatchNo is left unchanged.
                        StkOrderSet.Seek("=", TempUID)
                        If StkOrderSet.NoMatch = False Then
                            recBatchNo = Val(StkOrderSet.Fields("BatchNo").Value & "")
                        End If
                    End If

                End If

                Return True
            End If

            'this is only for new order
            '-----------------------------
            If QOType <> "Q" Then
                PackSlipNo = NextNumberSeriesDAO("O", -1)
            Else
                PackSlipNo = NextNumberSeriesDAO("Q", -1)
            End If


            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Decides the document number and trnID for an order or quote. A recall that keeps its type,
    ''' such as QOType "O" with a "CO" ID, keeps the incoming PackSlipNo. A new document, or a quote
    ''' turned into an order or the reverse, gets a fresh number from NextNumberSeriesSQL.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        Try
            'if backorder ,quotetoorder,ordertoquote
            If Trim(PBS.getO(pbsO, 1, "Recall")) > "" And
                ((QOType = "O" And RetrievedFromQuote = 0) Or (QOType = "Q" And RetrievedFromOrder = 0)) Then

            Else
                'this is only for new order
                '-----------------------------
                If QOType <> "Q" Then
                    PackSlipNo = NextNumberSeriesSQL("O", -1)
                Else
                    PackSlipNo = NextNumberSeriesSQL("Q", -1)
                End If
            End If

            ' trnID joins the prefix to the trimmed number: QOType "O" with PackSlipNo "1050"
            ' gives "CO1050". This is the ID CreateTrnList writes and the one the pbstrans cleanup
            ' matches with 'CO%'.
            If QOType = "O" Then
                trnID = "CO" & Trim(PackSlipNo)
            Else
                trnID = "QT" & Trim(PackSlipNo)

            End If

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
End Class
