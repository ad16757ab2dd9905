' Posts one point-of-sale document, received as a single encoded string, into the PBS.Mdb and
' PBO.Mdb Jet databases through DAO, inside one database transaction. ProcessTransaction decodes
' the string into a header table (pbsO) and a stock-line table (stkO) kept in fields.
' UpdateTransaction then opens the recordsets, copies header values into class fields, and routes
' on the document letter in QOIType to the numbering, stock, customer, header, order, receipt and
' quote steps. Those steps share the open recordsets, the decoded arrays and fields such as
' QOIType, recBatchNo and Items, so they depend on the order UpdateTransaction calls them in. A
' failing step returns False with errorMessage set; UpdateTransaction turns that into an
' exception, a rollback and a Status text beginning with "!", and progress reaches listeners
' through Status and StatusChanged.
Partial Public Class UpdatePOS
    ''' <summary>
    ''' Read from BusInfo by OpenRecordsets. When True, invoice transactions, their stock lines and
    ''' deposit receipts go to PBO.Mdb instead of PBS.Mdb.
    ''' </summary>
    Private Activated999 As Boolean = False
    ''' <summary>
    ''' Database file name placed after IN in the duplicate-check query. It carries no folder and is
    ''' used while ProcessTransaction has made dbLocation the working directory.
    ''' </summary>
    Private trn999DB As String = ""

    ''' <summary>
    ''' Raised by the Status setter only when the text changes; failure texts start with "!".
    ''' </summary>
    Public Event StatusChanged(value As String)

    Private _dbLocation As String
    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb. OpenRecordsets appends "\PBS.Mdb" and "\PBO.Mdb" to it,
    ''' and ProcessTransaction makes it the current directory and drive for the length of the call.
    ''' </summary>
    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded input that ProcessTransaction reads once. "^", "~~", "~_" and "~|" inside it are
    ''' escapes, and it must hold at least two tables.
    ''' </summary>
    Public Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property
    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' A first assignment of "" raises nothing, because VB string comparison treats an
            ' unset (Nothing) string as equal to "". Assigning the same text twice raises the
            ' event only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    Private _TransactionID As String
    ''' <summary>
    ''' Filled by Pbsupdate with the ID of the header it last wrote, e.g. "IE" plus the invoice
    ''' number. When an invoice and then an order are both written, it ends holding the order's "CO"
    ''' ID.
    ''' </summary>
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property


    Private _PostingUID As Double
    ''' <summary>
    ''' Set by UpdateTransaction to the incremented LastPostingUID counter from BusInfo.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing is set up here. Callers assign dbLocation and dxTransaction, then call
    ''' ProcessTransaction.
    ''' </summary>
    Public Sub New()


    End Sub

    ''' <summary>
    ''' Rows of the decoded header table (pbsO) and stock-line table (stkO). Header values are read
    ''' by name from row 1 of pbsO. Stock lines are read from index 1 upward, so row 0 of stkO is
    ''' never treated as a line.
    ''' </summary>
    Private pbsO(), stkO() As String

    ''' <summary>
    ''' Decodes dxTransaction and hands off to UpdateTransaction. The working directory is switched
    ''' for the call and restored afterwards. Decoding errors and errors from ChDir are caught here
    ''' and reported as "!" plus the message in Status, not rethrown.
    ''' </summary>
    Public Sub ProcessTransaction()

        ' Saved so the Finally block can put back both the drive and the folder.
        Dim currentDir As String = CurDir()
        Try
            Dim dxTrans As String = _dxTransaction

            Dim dxParts() As String

            ' ChDir changes the folder but not the current drive, so a path such as "D:\Data" also
            ' needs ChDrive("D"). UNC paths have no ":" in position 2 and skip the drive change.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' An unset string compares equal to "", so both Nothing and "" take the Else branch
            ' and report an empty transaction instead of failing.
            If dxTrans > "" Then
                ' Escape decoding: "^" carries "&", and the three "~" pairs become the PBS table,
                ' column and row separators. For example, "x~_y~|z~~w" decodes to a first table
                ' with rows "x<col>y" and "z", and a second table "w".
                dxTrans = dxTrans.Replace("^", "&")
                dxTrans = dxTrans.Replace("~~", PBS.splitTables)
                dxTrans = dxTrans.Replace("~_", PBS.splitColumns)
                dxTrans = dxTrans.Replace("~|", PBS.splitRows)
                ' The first table holds the header and the second holds the stock lines. Fewer
                ' than two tables makes dxParts(1) throw, which ends up in Status as "!" plus the
                ' message.
                dxParts = dxTrans.Split(PBS.splitTables)
                ' Each element is one row string. Its columns stay joined by PBS.splitColumns and
                ' are picked out by name later through getO.
                pbsO = dxParts(0).Split(PBS.splitRows)
                stkO = dxParts(1).Split(PBS.splitRows)
                UpdateTransaction()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' The "!" prefix is how listeners tell a failure message from a progress message.
            Status = "!" + ex.Message

        Finally
            ' Drive first, then folder. For example, currentDir "C:\App" restores drive C before
            ' ChDir, mirroring the switch made at the start.
            If Mid(currentDir, 2, 1) = ":" Then ChDrive(Mid(currentDir, 1, 1))
            ChDir(currentDir)
        End Try
    End Sub


    ''' <summary>
    ''' Performs the whole posting. It opens recordsets, loads header fields, validates the date and
    ''' duplicates, starts a transaction, runs the steps for the document type, bumps
    ''' LastPostingUID, commits and closes. Any exception, including a step returning False, rolls
    ''' back if the transaction had started, closes the recordsets and sets Status to "!" plus the
    ''' message.
    ''' </summary>
    Private Sub UpdateTransaction()

        ' DBBeginTrans is cleared before anything opens, so the Catch block rolls back only once
        ' BeginTrans has actually run.
        Try
            '999

            DBBeginTrans = 0

            OpenRecordsets()
            ' The G rate is the primary tax rate. It is used for freight tax, labour and pre-tax
            ' prices where no line tax code applies. A Null field becomes 0 through Val("").
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")

            ' Header values are copied into class fields once. Later steps read these fields, and
            ' some steps change them (InfoUpdate replaces the numbers; UpdateOrder replaces
            ' QOIType).
            CsgnIE = getO(pbsO, 1, "CsgnIE")
            CsgnIEFrom = getO(pbsO, 1, "CsgnIE")
            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "UserID")
            Recall = getO(pbsO, 1, "Recall")
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            Scan = Val(getO(pbsO, 1, "Scan"))

            ' The document letter drives every branch below and in Pbsupdate and TrnUpdate: "I"
            ' invoice, "C" credit-number series, "O" order, "Q" quote, "S" suspended order.
            QOIType = Trim(getO(pbsO, 1, "QOIType"))
            ' Converted implicitly from text. An unparsable DueDate throws and ends the posting
            ' with "!" in Status.
            DueDateDT = getO(pbsO, 1, "DueDate")

            ' Server trading date from the Info table; it is compared with the client's date
            ' below.
            PbsDateDT = Infoset.Fields("PBSDate").Value

            InvoiceNo = Trim(getO(pbsO, 1, "InvoiceNo"))
            QuoteNo = Trim(getO(pbsO, 1, "QuoteNo"))
            PackSlipNo = Trim(getO(pbsO, 1, "PackSlipNo"))


            ' Appending "" turns a Null field into an empty string before Trim.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            ' When True, line prices already include tax, which changes the tax and profit
            ' formulas in TrnUpdate.
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value

            ' Val returns 0 for empty or non-numeric text, so missing money fields count as zero
            ' instead of failing.
            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(getO(pbsO, 1, "FreightSalesTax"))
            InvPaid = Val(getO(pbsO, 1, "InvPaid"))

            Tendered = Val(getO(pbsO, 1, "Tendered"))
            Change = Val(getO(pbsO, 1, "Change"))

            Note = Trim(getO(pbsO, 1, "Note"))
            EntryDate = Trim(getO(pbsO, 1, "EntryDate"))
            COReference = Trim(getO(pbsO, 1, "COReference"))
            InvType = Trim(getO(pbsO, 1, "InvType"))


            ' PayDateDT is set only when the header has a valid PayDate; otherwise it keeps
            ' whatever value it already had.
            If IsDate(getO(pbsO, 1, "PayDate")) Then PayDateDT = getO(pbsO, 1, "PayDate")

            RoundTo = Val(Infoset.Fields("RoundTo").Value & "")
            '   20/08/2001
            If IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                ' Posting is refused when the client's date falls in a different calendar month
                ' from the server's. Month 3 against month 4 of the same year throws, and so does
                ' the same month in different years. The check is skipped when either date is
                ' missing.
                Dim pbsdate1 As Date = getO(pbsO, 1, "PbsDate")
                If Month(PbsDateDT) <> Month(pbsdate1) Or Year(PbsDateDT) <> Year(pbsdate1) Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & " is in a different month to client date:" & pbsdate1.ToString("dd/MMM/yyyy"))
                End If
            End If

            '   15/08/2008
            Dim sql As String
            ' Duplicate check, run before the transaction starts. It finds the newest IE
            ' transaction (highest UID) for this customer and due date, in PBS or PBO according to
            ' trn999DB. Apostrophes in the customer code are doubled so they stay inside the
            ' quoted SQL literal.
            sql = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " & trn999DB & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            sql = sql & "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'IE' order By UID Desc"
            Dim DS1 As DAO.Recordset = Pbsdb.OpenRecordset(sql)
            If DS1.RecordCount > 0 Then
                If Trim(DS1.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                    ' BatchID is compared as text: "" and "0" skip the check, and any ID such as
                    ' "12" sorts above "0". A BatchID equal to the newest stored one stops the
                    ' posting with the Duplicate message before anything is written.
                    If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(DS1.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Northwind Systems...")
                    End If
                End If
            End If
            DS1.Close()


            ' Both databases were opened through this one DBEngine, so every later write joins
            ' this transaction. DBBeginTrans = True stores -1 in the Integer field, and -1 still
            ' compares equal to True in the Catch block.
            DBEngine.BeginTrans()
            DBBeginTrans = True


            ' Invoice and credit side. Its steps run in a fixed order: numbering, stock lines,
            ' customer totals, header, then kits.
            If QOIType = "I" Or QOIType = "C" Then  '"I"nvoice or id"C"? "O"rder "Q"uote "I"nvoice "S"usp)

                ' With an invoice subtotal of 0 and an OrderTotal of at least 0.05, the
                ' invoice-side updates are skipped and only the order steps below run. For
                ' example, SubTotal 0 and OrderTotal 50 writes an order but no invoice.
                If QOIType = "I" And Val(SubTotal) = 0 And Val(getO(pbsO, 1, "OrderTotal")) >= 0.05 Then
                    '  transaction was here - but wasn't being saved.
                Else

                    ' InfoUpdate runs first because it issues InvoiceNo and recBatchNo, which the
                    ' stock lines, customer record and header all store.
                    Status = "Updating Info..."
                    If Not InfoUpdate() Then Throw New Exception("Error-InfoUpdate " & errorMessage)

                    Status = "Updating Products..."
                    If Not StkUpdate(stkieset) Then Throw New Exception("Error-StkUpdate " & errorMessage)

                    Status = "Updating Customers..."
                    ' Runs before Pbsupdate. CustomerUpdate can leave Custset on the bill-to
                    ' account, which is why Pbsupdate seeks the customer again.
                    If Not CustomerUpdate() Then Throw New Exception("Error-CustUpdate " & errorMessage)

                    Status = "Updating Transactions..."
                    If Not Pbsupdate(pbsieset) Then Throw New Exception("Error-PBSUpdate " & errorMessage)

                    Status = "Updating Kits..."
                    ' Kit processing happens only when the Info table's AutoKit flag is set.
                    If Infoset.Fields("AutoKit").Value = True Then
                        If Not UpdateKits(stkieset) Then Throw New Exception("Error-UpdateKits " & errorMessage)
                    End If
                End If
            End If

            ' The order side runs for invoices and credits when POS orders are enabled or the
            ' document was recalled, and when either Recall is "E" or the absolute OrderTotal
            ' reaches 0.05. For example, OrderTotal -0.04 skips it and -0.05 runs it.
            If QOIType = "I" Or QOIType = "C" Then
                If Pbsinfoset.Fields("POSOrders").Value = True Or Recall > "" Then
                    ' Math.Abs lets a negative order total also qualify.
                    If Recall = "E" Or Math.Abs(Val(getO(pbsO, 1, "OrderTotal"))) >= 0.05 Then

                        '    Delete Quote ?

                        If Trim(getO(pbsO, 1, "QuoteNo")) > "" Then
                            ' A quote converted into this sale is deleted before the order is
                            ' written.
                            Status = "Deleting Quote..."
                            If Not DeleteQuote() Then Throw New Exception("Error DeleteQuote " & errorMessage)
                        End If


                        Status = "Updating Order ..."
                        ' UpdateOrder sets QOIType to "O" for the remainder of this call, so the S
                        ' and Q blocks below do not run after it.
                        If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & errorMessage)
                        ' A nonzero deposit payment also creates a customer receipt record.
                        If Val(getO(pbsO, 1, "DepositPayment")) <> 0 Then
                            If Not UpdateReceipt() Then Throw New Exception("Error UpdateReceipt " & errorMessage)

                        End If
                    End If
                End If

            End If

            '   Update Suspended Order

            If QOIType = "S" Then

                ' Recalled suspended order: the old CO header is deleted, then ProdReverse(-1)
                ' deletes its old lines without touching the ordered quantities. A new suspension
                ' instead gets a fresh pack-slip number from InfoUpdate. Either way, new lines and
                ' a new header follow.
                If Recall > "" Then
                    Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "'")
                    If Not ProdReverse(-1) Then Throw New Exception("Error ProdReverse " & errorMessage)
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)

                End If
                If Not StkUpdate(stkcoset) Then Throw New Exception("Error StkUpdate " & errorMessage)
                If Not Pbsupdate(pbscoset) Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If

            '   Update Quote

            If QOIType = "Q" Then
                ' Recalled quote: the old header and lines are deleted and QuoteNo is reused. A
                ' new quote gets a fresh number from InfoUpdate.
                If Recall > "" Then
                    Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                    Pbodb.Execute("Delete * from Stktrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)
                End If
                If Not StkUpdate(stkcoset) Then Throw New Exception("Error StkUpdate " & errorMessage)
                If Not Pbsupdate(pbscoset) Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If

            ' 18/08/07 Update Last Posting UID
            Status = "Finalising Update ..."
            ' The posting counter is bumped inside the transaction, e.g. 41 becomes 42, and
            ' PostingUID becomes 42. An empty counter starts at 1 because Val("") is 0.
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)

            ' The text matches the previous status, so the setter raises no second StatusChanged.
            Status = "Finalising Update ..."
            ' Clearing DBBeginTrans right after the commit means a failure in CloseRecordsets
            ' still reports "!" but leaves the committed posting in place.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0


            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            Status = "Completed..."

            Exit Sub

        Catch ex As Exception
            ' A rollback is attempted only when BeginTrans was reached; failures during opening or
            ' validation have nothing to undo.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try

    End Sub


#Region "Recordsets"
    ''' <summary>
    ''' Pbsdb is PBS.Mdb and Pbodb is PBO.Mdb, both opened in OpenRecordsets from dbLocation.
    ''' </summary>
    Private Pbsdb, Pbodb As DAO.Database

    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""

    Dim dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False
    ''' <summary>
    ''' The single engine owns both database connections and the one transaction that spans them.
    ''' </summary>
    Private DBEngine As New DAO.DBEngine

    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset
    Private PGrphSet As Object
    Private CsgnGrphSet As Object
    ''' <summary>
    ''' The ie sets receive invoice and credit records (PBS or PBO according to Activated999). The
    ''' co sets always point at PBO and receive orders, suspended orders and quotes.
    ''' </summary>
    Private pbsieset As DAO.Recordset
    Private stkieset As DAO.Recordset
    Private pbscoset As DAO.Recordset
    Private stkcoset As DAO.Recordset
    Private Custset As DAO.Recordset
    Private CGrphset As DAO.Recordset
    Private Altset As DAO.Recordset
    Private KitInvset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private Markupset As DAO.Recordset
    Private Grpset As DAO.Recordset
    Private InvPmtSet As DAO.Recordset
    Private PrceSet As DAO.Recordset
    Private COInvSet As DAO.Recordset
    Private BOSet As DAO.Recordset
    Private GLInfoset As DAO.Recordset
    Private GLSet As DAO.Recordset
    Private GLTrnset As DAO.Recordset
    Private GLGrphset As DAO.Recordset
    Private GLTypeSet As DAO.Recordset
    Private CsgnAreaSet As DAO.Recordset
    ''' <summary>
    ''' Nonzero (True, i.e. -1) only between BeginTrans and CommitTrans.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer

    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnIE, CsgnIEFrom As String
    Private CsgnList As String
    Private Recall As String
    Private PBSUser As String
    Private ProductLocation As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    ''' <summary>
    ''' Batch number stamped on customer, header and line records. It is set by NextNumberSeries or
    ''' NextBatchNo, or taken from a recalled order in UpdateOrder.
    ''' </summary>
    Private recBatchNo As Double
    Private InvoiceNo As String
    Private PackSlipNo As String
    Private QuoteNo As String
    Private SubTotal, Freight, SalesTax, PartSalesTax, LabourSalesTax, CalcSalesTax, Total As Decimal
    Private COGS, NSCOGS, Labour, FreightSalesTax, InvPaid As Decimal
    Private Invcost, InvProfit, Invlabour, InvParts As Decimal
    Private CashDiscRate, CashDiscAmount As Decimal
    Private Commrate, CommAmount As Decimal
    Private Tendered, Change As Decimal
    Private PrimaryGSTRate As Single
    Private PayDays As Integer
    Private PayDate As String
    Private PayDateDT As Date
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine As Integer
    ''' <summary>
    ''' Counts lines written by TrnUpdate; Pbsupdate stores the count on the header, so lines must
    ''' be written before the header.
    ''' </summary>
    Private Items As Integer
    Private Paymethod As Integer
    Private AllowCashDisc As Integer
    Private BackOrderYN As Integer
    Private DontJump As Integer
    Private Jobactivated As Integer
    Private GSTIncPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate As String
    Private COReference As String
    Private SalesTaxInc, RoundTo As Single
    Private Note As String
    ''' <summary>
    ''' Document letter from the header. UpdateOrder overwrites it with "O".
    ''' </summary>
    Private QOIType As String
    Private PostingID As String
    Private DueDateDT As Date
    Private PbsDateDT As Date

    ''' <summary>
    ''' Opens both databases writable and non-exclusive, appending the password to the connect
    ''' string. Tables are opened directly, so the Index and Seek calls elsewhere work on them.
    ''' </summary>
    Private Sub OpenRecordsets()

        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        ' This flag decides which database holds invoice transactions, both for the ie sets below
        ' and for the duplicate-check query's trn999DB.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"

        End If

        Custset = Pbsdb.OpenRecordset("Customer")

        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"

        If Not Activated999 Then
            pbsieset = Pbsdb.OpenRecordset("PbsTrans")
            stkieset = Pbsdb.OpenRecordset("Stktrans")
        Else
            pbsieset = Pbodb.OpenRecordset("PbsTrans")
            stkieset = Pbodb.OpenRecordset("Stktrans")
        End If
        ' Orders, suspended orders and quotes always use PBO, whatever Activated999 says.
        pbscoset = Pbodb.OpenRecordset("PbsTrans")
        stkcoset = Pbodb.OpenRecordset("Stktrans")

        ' Seek calls elsewhere depend on these index names and their key order. For example,
        ' CGrphset is sought by customer code, year and month, and CsgnSet by part then area.
        pbsieset.Index = "ID"
        stkieset.Index = "UID"
        pbscoset.Index = "ID"
        stkcoset.Index = "UID"

        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")

        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Markupset = Pbsdb.OpenRecordset("Markup")
        Grpset = Pbsdb.OpenRecordset("Group")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        BOSet = Pbodb.OpenRecordset("StkTrans")
        KitInvset = Pbsdb.OpenRecordset("Kit")

        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        Altset.Index = "ProdSupp"
        Markupset.Index = "Code"
        Grpset.Index = "Code"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"

        ' These tables are read through Fields without any Seek, so every later read uses the
        ' record positioned here.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"

        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"

        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"

        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"

    End Sub

    ''' <summary>
    ''' Closes every opened recordset and both databases. The first failing Close skips the rest,
    ''' hands both databases to PBS.CloseAll, and reports the message through errorMessage and a
    ''' False result.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            pbsieset.Close()
            stkieset.Close()
            pbscoset.Close()
            stkcoset.Close()

            Custset.Close()
            PGrphSet.Close()
            CsgnSet.Close()
            CsgnGrphSet.Close()
            CGrphset.Close()
            Altset.Close()
            Markupset.Close()
            PrceSet.Close()

            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()
            CsgnAreaSet.Close()
            Grpset.Close()
            InvPmtSet.Close()
            COInvSet.Close()
            BOSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True
        Catch ex As Exception
            PBS.CloseAll(Pbsdb, Pbodb)
            errorMessage = ex.Message
            Return False
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Issues and saves the next document number for the current QOIType through NextNumberSeries,
    ''' which also advances recBatchNo. "O" and "S" share the pack-slip series. Any other letter
    ''' issues nothing and still returns True.
    ''' </summary>
    Private Function InfoUpdate() As Boolean


        Try
            '999

            Infoset.MoveFirst()


            ' UpdateCounter -1 makes NextNumberSeries save the incremented counter instead of only
            ' previewing it.
            If QOIType = "O" Or QOIType = "S" Then PackSlipNo = NextNumberSeries(QOI:="O", UpdateCounter:=-1)
            If QOIType = "Q" Then QuoteNo = NextNumberSeries(QOI:="Q", UpdateCounter:=-1)
            If QOIType = "I" Then InvoiceNo = NextNumberSeries(QOI:="I", UpdateCounter:=-1)
            If QOIType = "C" Then InvoiceNo = NextNumberSeries(QOI:="C", UpdateCounter:=-1)

            Infoset.MoveFirst()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False


        End Try


    End Function

#Region "Inline Classes"



    ''' <summary>
    ''' Adds this sale to the customer's month- and year-to-date figures and monthly history row.
    ''' For account sales (PayMethod 9) it also raises the balance of the customer or its bill-to
    ''' account. A customer not found skips the statistics without error.
    ''' </summary>
    Public Function CustomerUpdate() As Boolean


        Try

            ' Credit notes (InvType "C") subtract: every amount below is multiplied by this sign.
            Dim CoDbCr As Integer = 1

            If InvType = "C" Then CoDbCr = -1

            '999
            Custset.Index = "CustCode"


            ' The BillTo read from the header is replaced for account sales by the customer
            ' record's own Billto.
            Dim CustCode As String = Trim(getO(pbsO, 1, "CustCode"))
            Dim BillToCustCode As String = Trim(getO(pbsO, 1, "BillTo"))
            ' Implicit text-to-Double conversion: an empty Deposit value throws, and the exception
            ' becomes a False result.
            Dim Depositv As Double = Trim(getO(pbsO, 1, "Deposit"))


            Dim Current As Double, Comp As Double, perc As Double
            Dim LoyaltyPts As Double
            Custset.Seek("=", CustCode)
            If Not Custset.NoMatch Then
                If PBS.EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                ' SubTotal is signed by CoDbCr, so a credit of 100 lowers both totals by 100.
                Custset.Fields("SalValMtd").Value = Val(Custset.Fields("SalValMtd").Value & "") + Val(SubTotal) * CoDbCr
                Custset.Fields("SalValYtd").Value = Val(Custset.Fields("SalValYtd").Value & "") + Val(SubTotal) * CoDbCr

                Custset.Fields("PftValMtd").Value = Val(Custset.Fields("PftValMtd").Value & "") + (InvProfit * CoDbCr)
                Custset.Fields("PftValYtd").Value = Val(Custset.Fields("PftValYtd").Value & "") + (InvProfit * CoDbCr)
                ' Transaction counts rise by one for credits as well as invoices.
                Custset.Fields("TransMtd").Value = Val(Custset.Fields("TransMtd").Value & "") + 1
                Custset.Fields("TransYtd").Value = Val(Custset.Fields("TransYtd").Value & "") + 1

                ' Profit percentage is recomputed from the stored totals. For example, sales 200
                ' and profit 50 give 25; zero sales leave 0 instead of dividing.
                Current = Val(Custset.Fields("SalValMtd").Value)
                Comp = Val(Custset.Fields("PftValMtd").Value)
                perc = 0
                If Current <> 0 Then perc = Comp * 100 / Current
                Custset.Fields("PftPcMtd").Value = perc

                Current = Val(Custset.Fields("SalValYtd").Value)
                Comp = Val(Custset.Fields("PftValYtd").Value)
                perc = 0
                If Current <> 0 Then perc = Comp * 100 / Current
                Custset.Fields("PftPcYtd").Value = perc

                ' LSale always moves forward; FSale is written only while it does not yet hold a
                ' valid date.
                Custset.Fields("LSale").Value = PbsDate
                If Not IsDate(Custset.Fields("FSale").Value & "") Then Custset.Fields("Fsale").Value = PbsDate
                Custset.Fields("BatchNo").Value = recBatchNo
                Custset.Fields("LastModified").Value = PbsDate

                If Custset.Fields("Rewards").Value = True Then
                    ' Points earned are Total times the points-per-dollar setting, added to the
                    ' stored points plus 0.49 and then truncated. For example, 10 + 12.5 at rate 1
                    ' gives Int(22.99) = 22, while 10 + 12.51 gives 23.
                    LoyaltyPts = Val(Total) * Val(Businfoset.Fields("RewardPointsperDollar").Value & "") * CoDbCr
                    Custset.Fields("LoyaltyPoints").Value = Int(Val(Custset.Fields("LoyaltyPoints").Value & "") + LoyaltyPts + 0.49)
                End If


                If PBS.UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                ' PbsDate is expected as dd/mm/yyyy: the year comes from characters 7-10 and the
                ' month from 4-5. Other layouts give Val results that match no history row.
                Yr = Val(Mid(PbsDate, 7, 4))
                Mth = Val(Mid(PbsDate, 4, 2))
                ' The monthly history row is found by customer, year and month, or created with
                ' those keys when missing.
                CGrphset.Seek("=", CustCode, Yr, Mth)
                If Not CGrphset.NoMatch Then
                    If PBS.EditRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                Else
                    If PBS.AddNewRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                    CGrphset.Fields("CustCode").Value = CustCode
                    CGrphset.Fields("Year").Value = Yr
                    CGrphset.Fields("Month").Value = Mth
                End If
                CGrphset.Fields("SalesVal").Value = Val(CGrphset.Fields("SalesVal").Value & "") + Val(SubTotal) * CoDbCr
                CGrphset.Fields("ProfitVal").Value = Val(CGrphset.Fields("ProfitVal").Value & "") + (InvProfit * CoDbCr)

                CGrphset.Fields("Trans").Value = Val(CGrphset.Fields("Trans").Value & "") + 1
                If PBS.UpdateRec(CGrphset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
            End If

            '   Credit Customer

            If Val(getO(pbsO, 1, "PayMethod")) = 9 Then

                ' Account sale. The balance goes to the customer's Billto account when that field
                ' holds a value sorting above ten spaces (any non-blank code); otherwise it goes
                ' to the customer itself.
                BillToCustCode = Custset.Fields("CustCode").Value
                If Custset.Fields("Billto").Value & "" > Space(10) Then BillToCustCode = Custset.Fields("Billto").Value
                Custset.Seek("=", BillToCustCode)
                If Not Custset.NoMatch Then
                    If PBS.EditRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                    ' Balance change is (Total - Deposit) × sign. For example, Total 110 and
                    ' Deposit 10 add 100, or subtract 100 for a credit. A bill-to code that is not
                    ' found changes nothing.
                    Custset.Fields("Current").Value = Val(Custset.Fields("Current").Value & "") + ((Total - Val(Depositv)) * CoDbCr)
                    Custset.Fields("Total").Value = Val(Custset.Fields("Total").Value & "") + ((Total - Val(Depositv)) * CoDbCr)

                    If PBS.UpdateRec(Custset) = False Then Throw New Exception("Error CustomerUpdate " & PBS.errorMessage)
                End If

            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Adds one header record to the given recordset, using the header table, the customer record
    ''' and amounts computed earlier. Its ID prefix, totals and payment fields depend on QOIType,
    ''' and it sets PostingID and TransactionID to the new ID.
    ''' </summary>
    Private Function Pbsupdate(pbsset As DAO.Recordset) As Boolean

        Try
            '999


            Dim TaxA, TaxB, TaxC, TaxD, TaxE, TaxF, TaxG, TaxH As Double
            Dim thisTax As Double
            Dim OrderUnpaid As Double
            Dim PmtsApplied, PriorPayments, PrePayments As Double
            Dim DepPmtsApplied, Deposit, PackLab, POSLab As Double
            Dim OrderTotal As Double
            Dim thisTaxCode As String
            Dim CoDbCr As Integer = 1
            Dim Paid As Double

            ' Eight per-tax-code totals of line Nett, written to TaxA..TaxH on the header.
            TaxA = 0
            TaxB = 0
            TaxC = 0
            TaxD = 0
            TaxE = 0
            TaxF = 0
            TaxG = 0
            TaxH = 0


            ' Credit notes store negative amounts through this sign.
            If InvType = "C" Then CoDbCr = -1

            '999
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            ' The customer must exist, since names, terms, tax exemption and commission are copied
            ' from it.
            If Custset.NoMatch Then Throw New Exception("Customer Not Found.")

            PmtsApplied = Val(getO(pbsO, 1, "PrepayApplied"))
            PriorPayments = Val(getO(pbsO, 1, "PriorPayments"))
            PrePayments = Val(getO(pbsO, 1, "PrePayments"))
            DepPmtsApplied = Val(getO(pbsO, 1, "DepositPayment"))
            Deposit = Val(getO(pbsO, 1, "Deposit"))
            PackLab = Val(getO(pbsO, 1, "PackLabour"))
            POSLab = Val(getO(pbsO, 1, "POSLabour"))
            OrderTotal = Val(getO(pbsO, 1, "OrderTotal"))


            ' Row 0 of the stock table is skipped; each later row adds its Nett to the bucket for
            ' its tax code.
            For Row As Integer = 1 To stkO.Length - 1
                thisTaxCode = Trim(getO(stkO, Row, "TaxCode"))

                ' Implicit conversion: an empty Nett throws and the header is not written.
                thisTax = Trim(getO(stkO, Row, "Nett"))
                ' Codes sorting outside "A".."H", including blank, are counted under G. A
                ' multi-letter code inside that range matches no bucket and is not counted.
                If thisTaxCode < "A" Or thisTaxCode > "H" Then thisTaxCode = "G"
                If thisTaxCode = "A" Then TaxA = TaxA + thisTax
                If thisTaxCode = "B" Then TaxB = TaxB + thisTax
                If thisTaxCode = "C" Then TaxC = TaxC + thisTax
                If thisTaxCode = "D" Then TaxD = TaxD + thisTax
                If thisTaxCode = "E" Then TaxE = TaxE + thisTax
                If thisTaxCode = "F" Then TaxF = TaxF + thisTax
                If thisTaxCode = "G" Then TaxG = TaxG + thisTax
                If thisTaxCode = "H" Then TaxH = TaxH + thisTax

            Next

            ' For tax-exempt customers, the whole Total is reported under F and every other bucket
            ' is zeroed.
            If Custset.Fields("GSTExempt").Value = True Then TaxF = Val(Total) : TaxA = 0 : TaxB = 0 : TaxC = 0 : TaxD = 0 : TaxE = 0 : TaxG = 0 : TaxH = 0
            If PBS.AddNewRec(pbsset) = False Then Throw New Exception("Error PBSUpdate " & PBS.errorMessage)

            ' Text is cut to the target field's Size so an overlong value cannot fail the update.
            pbsset.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), pbsset.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "BillTo")) <> "" Then pbsset.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "BillTo")), pbsset.Fields("BillTo").Size)

            ' The header's Name is written first and then replaced by the customer record's name
            ' whenever that is non-blank.
            If Trim(getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Len(Trim(Custset.Fields("Name").Value & "")) > 0 Then pbsset.Fields("Name").Value = Left(Trim(Custset.Fields("Name").Value & ""), pbsset.Fields("Name").Size)


            If Len(Trim(Custset.Fields("Address1").Value & "")) > 0 Then pbsset.Fields("Address1").Value = Left(Trim(Custset.Fields("Address1").Value & ""), pbsset.Fields("Address1").Size)
            If Len(Trim(Custset.Fields("Address2").Value & "")) > 0 Then pbsset.Fields("Address2").Value = Left(Trim(Custset.Fields("Address2").Value & ""), pbsset.Fields("Address2").Size)
            ' Address3 carries the postcode appended after two spaces.
            If Len(Trim(Custset.Fields("Address3").Value & "")) > 0 Then pbsset.Fields("Address3").Value = Left(Trim(Custset.Fields("Address3").Value & "") & "  " & Trim(Custset.Fields("PCode").Value & ""), pbsset.Fields("Address3").Size)

            If Trim(getO(pbsO, 1, "DelNme")) > "" Then pbsset.Fields("DelNme").Value = Left(Trim(getO(pbsO, 1, "DelNme")), pbsset.Fields("DelNme").Size)
            If Trim(getO(pbsO, 1, "DelAd1")) > "" Then pbsset.Fields("DelAd1").Value = Left(Trim(getO(pbsO, 1, "DelAd1")), pbsset.Fields("DelAd1").Size)
            If Trim(getO(pbsO, 1, "DelAd2")) > "" Then pbsset.Fields("DelAd2").Value = Left(Trim(getO(pbsO, 1, "DelAd2")), pbsset.Fields("DelAd2").Size)
            If Trim(getO(pbsO, 1, "DelAd3")) > "" Then pbsset.Fields("DelAd3").Value = Left(Trim(getO(pbsO, 1, "DelAd3")), pbsset.Fields("DelAd3").Size)

            If Trim(getO(pbsO, 1, "Reference")) > "" Then pbsset.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), pbsset.Fields("Reference").Size)

            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then pbsset.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), pbsset.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "Ship")) > "" Then pbsset.Fields("Ship").Value = Left(Trim(getO(pbsO, 1, "Ship")), pbsset.Fields("Ship").Size)
            pbsset.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If Trim(Custset.Fields("Terms").Value & "") > "" Then pbsset.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", pbsset.Fields("Note1").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then pbsset.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", pbsset.Fields("Terms").Size)
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then pbsset.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), pbsset.Fields("BatchID").Size)


            ' Only the first character counts, so "10" reads as 1 (Cash). 0 or a non-digit leaves
            ' RefNote unset, unless the COD check below sets it.
            Paymethod = Val(Left(Trim(getO(pbsO, 1, "PayMethod")), 1))
            If Paymethod = 9 Then pbsset.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then pbsset.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then pbsset.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then pbsset.Fields("RefNote").Value = "Direct"
            If Paymethod > 1 And Paymethod < 7 Then pbsset.Fields("RefNote").Value = "Card"

            ' COD in the customer's terms or report code overrides the payment-method label.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or
                InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0 Then
                pbsset.Fields("RefNote").Value = "COD"
            End If

            ' ID is a type prefix plus the document number: IE for invoices and credits, CO for
            ' orders and suspended orders, QT for quotes. For invoices, BusInfo's LastUID takes
            ' the UID of the record being added.
            If QOIType = "I" Or QOIType = "C" Then  '"I"nvoice or Credit  Note
                pbsset.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                pbsset.Fields("Invno").Value = InvoiceNo
                pbsset.Fields("TrnType").Value = "IE"
                PBS.EditRec(Businfoset)
                Businfoset.Fields("LastUID").Value = Val(pbsset.Fields("UID").Value & "")
                PBS.UpdateRec(Businfoset)

            ElseIf QOIType = "O" Then  '"I"nvoice or
                pbsset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                pbsset.Fields("PackSlip").Value = PackSlipNo
                pbsset.Fields("TrnType").Value = "CO"
                pbsset.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Val(Infoset.Fields("LayByWks").Value & "") > 0.01 Then
                    Dim dat1 As Date = DueDateDT
                    If IsDate(dat1) Then
                        dat1 = DateAdd("ww", Val(Infoset.Fields("LayByWks").Value & ""), dat1)
                        pbsset.Fields("ShipDate").Value = dat1
                    End If
                End If
            ElseIf QOIType = "Q" Then  '"I"nvoice or
                pbsset.Fields("ID").Value = "QT" & Trim(QuoteNo)
                pbsset.Fields("PackSlip").Value = QuoteNo
                pbsset.Fields("TrnType").Value = "QT"
            ElseIf QOIType = "S" Then  '"I"nvoice or
                pbsset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                pbsset.Fields("PackSlip").Value = PackSlipNo
                pbsset.Fields("TrnType").Value = "CO"
                pbsset.Fields("Suspended").Value = True
            End If

            ' PostingID and TransactionID are taken from the record just filled in, so the value
            ' reflects the last header written.
            PostingID = pbsset.Fields("Id").Value
            _TransactionID = pbsset.Fields("Id").Value

            '   06/07/2017  - GST status of Freight Charges 
            Freight = Val(getO(pbsO, 1, "Freight"))
            ' Freight tax. With GST-inclusive prices, freight 11 at 10% gives net 10 and tax 1;
            ' exclusive, freight 11 stays net 11 with tax 1.1. Zero freight or an exempt customer
            ' keeps net = freight and leaves CalcSalesTax untouched.
            Dim thisNett, thisTaxAmount As Double
            thisNett = Val(Freight)
            thisTaxAmount = 0
            If Freight > 0 And Custset.Fields("GSTExempt").Value = False Then
                If Pbsinfoset.Fields("GstIncPrice").Value = True Then
                    thisNett = Val(Freight) / ((100 + PrimaryGSTRate) / 100)
                    thisTaxAmount = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                    CalcSalesTax = SalesTax + thisTaxAmount
                Else
                    thisNett = Val(Freight)
                    thisTaxAmount = Val(Freight) * PrimaryGSTRate / 100
                    CalcSalesTax = SalesTax + thisTaxAmount
                End If
            End If
            '   06/07/2017  - GST status of Freight Charges 

            '999
            If QOIType = "O" Then
                ' Order header: Total is the order total, and Paid combines prior payments and
                ' deposit payments, less any prepayment applied.
                pbsset.Fields("Total").Value = Val(getO(pbsO, 1, "OrderTotal"))
                pbsset.Fields("SalesTax").Value = Val(SalesTax)
                pbsset.Fields("GST").Value = Val(SalesTax)
                pbsset.Fields("Freight").Value = thisNett

                If PmtsApplied > 0 Then
                    pbsset.Fields("Paid").Value = PriorPayments + DepPmtsApplied - PmtsApplied
                Else
                    pbsset.Fields("Paid").Value = PriorPayments + DepPmtsApplied
                End If
                ' With a positive sale and a negative Deposit, Paid is the deposit left over after
                ' this sale. For example, Deposit -150, SubTotal 100 and tax 10 give Paid 40; a
                ' result below 0 becomes 0.
                If Val(SubTotal) + Val(SalesTax) > 0 And Val(Deposit) < 0 Then
                    Paid = -(Val(Deposit)) - (Val(SubTotal) + Val(SalesTax))
                    If Paid < 0 Then Paid = 0
                    pbsset.Fields("Paid").Value = Paid
                End If

                ' Unpaid is the order total less Paid as just stored.
                pbsset.Fields("Unpaid").Value = Val(OrderTotal) - Val(pbsset.Fields("Paid").Value & "")


            Else
                ' Invoice, credit, quote and suspended headers are stored signed, with Total
                ' replaced by the applied prepayment when there is one.
                pbsset.Fields("Subtotal").Value = Val(SubTotal) * CoDbCr
                pbsset.Fields("Rounding").Value = Val(getO(pbsO, 1, "Rounding")) * CoDbCr
                pbsset.Fields("SalesTax").Value = Val(SalesTax) * CoDbCr
                pbsset.Fields("GST").Value = Val(SalesTax) * CoDbCr
                pbsset.Fields("Freight").Value = thisNett
                ' With no prepayment applied, Total = (Total - Deposit) × sign. For example, 110 -
                ' 10 on a credit stores -100.
                If PmtsApplied > 0 Then
                    pbsset.Fields("Total").Value = PmtsApplied
                    InvPaid = PmtsApplied
                Else
                    pbsset.Fields("Total").Value = (Val(Total) - Val(Deposit)) * CoDbCr
                End If

                If Trim(getO(pbsO, 1, "PayMethod")) > "" Then pbsset.Fields("PmtMethod").Value = Left(Trim(getO(pbsO, 1, "PayMethod")), 1)
                ' Cheque details are copied only for payment method 8.
                If Left(Trim(getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                    If Trim(getO(pbsO, 1, "Drawer")) > "" Then pbsset.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), pbsset.Fields("Drawer").Size)
                    If Trim(getO(pbsO, 1, "Bank")) > "" Then pbsset.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), pbsset.Fields("Bank").Size)
                    If Trim(getO(pbsO, 1, "Branch")) > "" Then pbsset.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), pbsset.Fields("Branch").Size)
                    If Trim(getO(pbsO, 1, "BankReference")) > "" Then pbsset.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "BankReference")), pbsset.Fields("Reference").Size)
                End If

                ' Unpaid is the stored Total less the signed amount paid.
                pbsset.Fields("Received").Value = (InvPaid * CoDbCr)
                pbsset.Fields("Paid").Value = (InvPaid * CoDbCr)
                pbsset.Fields("Unpaid").Value = Val(pbsset.Fields("Total").Value & "") - (InvPaid * CoDbCr)

            End If

            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), pbsset.Fields("SalesMan").Size)

            ' DueDate is written as dd/MMM/yyyy text.
            pbsset.Fields("Date").Value = PbsDate
            pbsset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            pbsset.Fields("PayDays").Value = PBS.fnVal(getO(pbsO, 1, "PayDays"))
            If IsDate(PayDateDT) Then pbsset.Fields("Paydate").Value = PayDateDT.ToString("dd/MMM/yyyy")

            pbsset.Fields("Profit").Value = InvProfit
            pbsset.Fields("COGS").Value = COGS * CoDbCr
            pbsset.Fields("NSCOGS").Value = NSCOGS * CoDbCr

            ' Bucket totals are signed, so credits store negative tax splits.
            pbsset.Fields("TaxA").Value = (TaxA * CoDbCr)
            pbsset.Fields("TaxB").Value = (TaxB * CoDbCr)
            pbsset.Fields("TaxC").Value = (TaxC * CoDbCr)
            pbsset.Fields("TaxD").Value = (TaxD * CoDbCr)
            pbsset.Fields("TaxE").Value = (TaxE * CoDbCr)
            pbsset.Fields("TaxF").Value = (TaxF * CoDbCr)
            pbsset.Fields("TaxG").Value = (TaxG * CoDbCr)
            pbsset.Fields("TaxH").Value = (TaxH * CoDbCr)

            ' An applied prepayment takes priority over the signed prior payments.
            If PmtsApplied > 0 Then
                pbsset.Fields("PriorPayments").Value = PmtsApplied
            Else
                pbsset.Fields("PriorPayments").Value = PriorPayments * CoDbCr
            End If

            pbsset.Fields("Tendered").Value = Val(Tendered) * CoDbCr
            pbsset.Fields("Change").Value = Val(Change) * CoDbCr

            OrderUnpaid = (Val(pbsset.Fields("Total").Value & "") - Val(pbsset.Fields("Paid").Value & "")) * CoDbCr

            pbsset.Fields("Batchno").Value = recBatchNo
            ' Labour is stored ex tax at the primary rate. For example, 22 of labour at 10% stores
            ' 20, or -20 on a credit.
            pbsset.Fields("Labour").Value = ((PackLab + POSLab) / ((100 + PrimaryGSTRate) / 100)) * CoDbCr
            ' Parts is SubTotal less labour and prepayments, signed. For example, a credit with
            ' SubTotal 100, labour -20 and no prepayments stores (100 - 20) × -1 = -80.
            pbsset.Fields("Parts").Value = ((Val(SubTotal) - Val(pbsset.Fields("Labour").Value & "") * CoDbCr - PrePayments) * CoDbCr)
            ' Industry style POSPD stores the PrePayments value as is; every other style stores
            ' the applied prepayment or the signed prior payments.
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "POSPD" Then
                If PmtsApplied > 0 Then
                    pbsset.Fields("Prepayments").Value = PmtsApplied
                Else
                    pbsset.Fields("Prepayments").Value = (PriorPayments * CoDbCr)
                End If
            Else
                pbsset.Fields("Prepayments").Value = PrePayments
            End If
            ' The header's Shift value is replaced further down by the Info shift number plus one.
            pbsset.Fields("ShiftNo").Value = Val(getO(pbsO, 1, "Shift"))
            ' Accounting period and year come from the Info table, not from the transaction date.
            pbsset.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            pbsset.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            pbsset.Fields("Items").Value = Items

            If Trim(getO(pbsO, 1, "GLCode")) > "" Then pbsset.Fields("GLCode").Value = Trim(getO(pbsO, 1, "GLCode"))
            If Trim(getO(pbsO, 1, "CurrentDept")) > "" Then pbsset.Fields("DeptCode").Value = Trim(getO(pbsO, 1, "CurrentDept"))

            pbsset.Fields("Pbstime").Value = Now()

            If CsgnIE > "" Then pbsset.Fields("Area").Value = CsgnIE


            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser & "", pbsset.Fields("UserId").Size)
            If Trim(getO(pbsO, 1, "COUserID")) > "" Then pbsset.Fields("OrderUserID").Value = Left(Trim(getO(pbsO, 1, "COUserID")), pbsset.Fields("OrderUserID").Size)
            ' GLStatus "PBS" is set only when sales are integrated with the general ledger.
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then pbsset.Fields("GLStatus").Value = "PBS"

            '    IE Data
            pbsset.Fields("EnteredFrom").Value = "POS"


            If Trim(Custset.Fields("ABN").Value & "") > "" Then pbsset.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", pbsset.Fields("ABN").Size))

            ' The current shift number plus one, overriding the value written from the header
            ' earlier.
            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            ' 19-06-2012
            If CoDbCr = -1 Then pbsset.Fields("Status").Value = "C"
            ' Commission rate comes from the customer record.
            pbsset.Fields("CommRate").Value = Val(Custset.Fields("Commrate").Value & "")
            ' An AuthCode in the header replaces the SalesMan written earlier.
            If Trim(getO(pbsO, 1, "AuthCode")) > "" Then pbsset.Fields("SalesMan").Value = Trim(getO(pbsO, 1, "AuthCode"))


            ' The record is saved within the open transaction; a failure here returns False and
            ' the caller rolls back.
            If PBS.UpdateRec(pbsset) = False Then Throw New Exception("Error PBSUpdate " & PBS.errorMessage)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Deletes a quote's header and its stock lines from PBO by QuoteNo. No matching rows simply
    ''' means nothing is deleted.
    ''' </summary>
    Private Function DeleteQuote() As Boolean

        Try
            '999
            Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
            Pbodb.Execute("Delete * from Stktrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the outstanding-order side of a sale into PBO. A recalled order has its old CO header
    ''' removed and its lines reversed; otherwise a fresh pack-slip number is issued. New lines and
    ''' a new header are then written, and the header is removed again if no line remains on order.
    ''' </summary>
    Private Function UpdateOrder() As Boolean

        Try
            '999


            If Recall = "" And Val(getO(pbsO, 1, "Deposit")) = 0 Then
            End If

            ' From here on every shared step, and UpdateTransaction after this call returns,
            ' treats the document as an order.
            QOIType = "O"

            Dim sql As String
            Dim Rs As DAO.Recordset
            ' Recall of an existing order: the old header supplies the batch number and its
            ' suspended flag before it is deleted.
            If Recall > "" And Trim(getO(pbsO, 1, "PackSlipNo")) > "" Then

                pbscoset.Seek("=", "CO" & Trim(PackSlipNo))
                If Not pbscoset.NoMatch Then
                    recBatchNo = Val(pbscoset.Fields("BatchNo").Value & "")
                    ' The Boolean field converts to -1 for True and 0 for False; ProdReverse
                    ' reverses order quantities only for 0.
                    Dim rSuspended As Integer = pbscoset.Fields("Suspended").Value
                    Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "'")
                    If Not ProdReverse(rSuspended) Then Throw New Exception("Error ProdReverse " & errorMessage)
                End If

            Else
                ' A new order gets a new pack-slip number and batch number through InfoUpdate,
                ' which now runs the "O" series.
                If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)
            End If


            '999

            If Not StkUpdate(stkcoset) Then Throw New Exception("Error-StkUpdate " & errorMessage)

            ' Header after lines, so Items includes them.
            If Not Pbsupdate(pbscoset) Then Throw New Exception("Error-PBSUpdate " & errorMessage)

            ' Lines still on order have Ord > 0. TrnUpdate stores Ord as ordered minus supplied,
            ' so a line ordered 5 and supplied 5 has Ord 0.
            sql = "Select * from stktrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "' and Ord>0 "
            Rs = Pbodb.CreateDynaset(sql)
            ' With nothing left on order, the header just written is deleted and no open order
            ' remains.
            If Rs.RecordCount = 0 Then Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "'")

            Rs.Close()

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Adds a "CR" receipt record for the deposit payment to the same Pbstrans table used for
    ''' invoices. It uses a freshly issued batch number as its ID, and the pack-slip number as its
    ''' reference.
    ''' </summary>
    Private Function UpdateReceipt() As Boolean

        ' Updates a Customer Receipt from Deposits


        Try

            Dim Rs As DAO.Recordset
            ' Same database choice as for the invoice sets in OpenRecordsets.
            If Not Activated999 Then  '999
                Rs = Pbsdb.OpenRecordset("Pbstrans")
            Else
                Rs = Pbodb.OpenRecordset("Pbstrans")
            End If
            '999

            Rs.Index = "ID"

            '999

            PBS.AddNewRec(Rs)
            ' Issues and saves a new batch number; the receipt ID and BatchNo both use it.
            recBatchNo = NextBatchNo(UpdateCounter:=-1)

            Rs.Fields("CustCode").Value = Trim(getO(pbsO, 1, "CustCode"))
            Rs.Fields("Billto").Value = Trim(getO(pbsO, 1, "BillTo"))
            If Trim(getO(pbsO, 1, "DelNme")) > "" Then Rs.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "DelNme")), Rs.Fields("Name").Size)
            Rs.Fields("Received").Value = Val(getO(pbsO, 1, "DepositPayment"))
            Rs.Fields("Date").Value = PbsDate
            Rs.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            ' The ID is "CR" plus the batch number. Str adds a leading space for positive numbers,
            ' which Trim removes: batch 57 gives "CR57".
            Rs.Fields("Pbstime").Value = Now()
            '   Don't think this one should get into the Java System
            Rs.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            Rs.Fields("TrnType").Value = "CR"
            Rs.Fields("Date").Value = PbsDate
            ' The whole deposit goes in the current ageing bucket; the 30/60/90 buckets are zero.
            Rs.Fields("Apply0").Value = Val(getO(pbsO, 1, "DepositPayment"))
            Rs.Fields("Apply30").Value = 0
            Rs.Fields("Apply60").Value = 0
            Rs.Fields("Apply90").Value = 0
            Rs.Fields("BatchNo").Value = recBatchNo
            Rs.Fields("PmtMethod").Value = Left(Trim(getO(pbsO, 1, "PayMethod")), 1)


            ' Cheque details are copied only for payment method 8.
            If Left(Trim(getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                If Trim(getO(pbsO, 1, "Drawer")) > "" Then Rs.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), Rs.Fields("Drawer").Size)
                If Trim(getO(pbsO, 1, "Bank")) > "" Then Rs.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), Rs.Fields("Bank").Size)
                If Trim(getO(pbsO, 1, "Branch")) > "" Then Rs.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), Rs.Fields("Branch").Size)
                If Trim(getO(pbsO, 1, "Bankreference")) > "" Then Rs.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Bankreference")), Rs.Fields("Reference").Size)
            End If

            ' Reference is set to the pack-slip number, replacing any cheque bank reference
            ' written above.
            Rs.Fields("PackSlip").Value = PackSlipNo
            Rs.Fields("Reference").Value = PackSlipNo
            Rs.Fields("EnteredFrom").Value = "POS"
            ' GL integration needs sales integration on and receipt integration not switched off.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then Rs.Fields("GLStatus").Value = "PBS"
            Rs.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            Rs.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            Rs.Fields("UserID").Value = Left(PBSUser, Rs.Fields("UserID").Size)
            Rs.Fields("Area").Value = CsgnIE
            If PBS.UpdateRec(Rs) = False Then Throw New Exception("Error UpdateReceipt " & PBS.errorMessage)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Undoes the stock lines of a recalled order or quote: for each line it adjusts the product
    ''' and consignment figures, then deletes the line. Suspended 0 means the line's ordered
    ''' quantity and value are also removed from the customer-order or job-costing totals; any other
    ''' value leaves those totals alone.
    ''' </summary>
    Private Function ProdReverse(Suspended As Integer) As Boolean

        Dim sql As String
        Dim Rs1 As DAO.Recordset


        Try

            '999

            sql = ""
            ' When both numbers are present, the pack-slip query assigned next replaces the quote
            ' query.
            If Trim(getO(pbsO, 1, "QuoteNo")) > "" Then
                sql = "SELECT * FROM stktrans  WHERE ID = '" & "QT" & Replace(Trim(QuoteNo), "'", "''") & "' Order By UID"
            End If

            If Trim(getO(pbsO, 1, "PackSlipNo")) > "" Then
                sql = "SELECT * FROM stktrans WHERE ID = '" & "CO" & Replace(Trim(PackSlipNo), "'", "''") & "' Order By UID"
            End If


            ' A query result, not a table, so lines are visited in UID order through MoveNext.
            Rs1 = Pbodb.OpenRecordset(sql)
            If Rs1.RecordCount > 0 Then

                While Not Rs1.EOF

                    ' A part not found in Product still has its line deleted below.
                    Prodset.Seek("=", Trim(Rs1.Fields("Part").Value & ""))
                    If Prodset.NoMatch = False Then
                        If Not PBS.EditRec(Prodset) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                        If Suspended = 0 Then      '- only reverse CustOrd/JobCosting Qty if not suspended
                            ' Custset is read at whatever record it is positioned on, so the
                            ' customer must have been sought beforehand. Active customers or a
                            ' back-order system use the customer-order totals; others use the
                            ' job-costing totals.
                            If Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True Then
                                ' For example, CustOrdQty 12 with a line of Ord 5 at Price 4
                                ' leaves 7, and CustOrdVal falls by 20.
                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Rs1.Fields("Ord").Value & "")
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(Rs1.Fields("Ord").Value & "") * Val(Rs1.Fields("Price").Value & ""))
                            Else
                                Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(Rs1.Fields("Ord").Value & "")
                                Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (Val(Rs1.Fields("Ord").Value & "") * Val(Rs1.Fields("Price").Value & ""))

                            End If
                        End If
                        ' Stock value is recomputed from the current quantity and average cost.
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        ' With consignment stock on, the part's row for area CsgnIE is adjusted
                        ' the same way, and created when missing.
                        If CsgnYN Then
                            CsgnSet.Seek("=", Trim(Rs1.Fields("Part").Value & ""), CsgnIE)
                            If CsgnSet.NoMatch = False Then
                                If Not PBS.EditRec(CsgnSet) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                            Else
                                If Not PBS.AddNewRec(CsgnSet) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = Trim(Rs1.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = CsgnIE
                            End If

                            If Suspended = 0 Then      '- only reverse CustOrd/JobCosting Qty if not suspended
                                If Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True Then
                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(Rs1.Fields("Ord").Value & "")
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(Rs1.Fields("Ord").Value & "") * Val(Rs1.Fields("Price").Value & ""))
                                Else
                                    CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Val(Rs1.Fields("Ord").Value & "")
                                    CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (Val(Rs1.Fields("Ord").Value & "") * Val(Rs1.Fields("Price").Value & ""))
                                End If

                            End If

                            If Not PBS.UpdateRec(CsgnSet) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                        End If

                        If Not PBS.UpdateRec(Prodset) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                    End If

                    ' Each processed line is deleted before the cursor moves on.
                    If Not PBS.DeleteRec(Rs1) Then Throw New Exception("Error ProdReverse " & PBS.errorMessage)
                    Rs1.MoveNext()

                End While
            End If

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Adds one stock-line record for row Row of stkO to stkset. It computes tax and profit, writes
    ''' profit back into the row, and sets ID, quantities, prices, serial numbers and, when PartYN
    ''' is True, product details from the current Prodset record. It also increments Items and
    ''' returns False on any failure.
    ''' </summary>
    Public Function TrnUpdate(stkset As DAO.Recordset, Row As Integer, TransType As String, PartYN As Boolean) As Boolean


        Try

            Dim CoDbCr As Integer = 1
            Dim ii As Integer
            Dim thisPart, thisDesc, thisTaxCode, DueDate, thisDisc As String

            ' Single Product Update
            Dim UnitCost, Price, RefPrice, Nett As Double
            Dim TaxAmount, thisProfit As Double
            Dim thisSerial As String
            Dim thisTaxpc As Single

            '999

            DueDate = getO(pbsO, 1, "ShipDate")


            ' Credit notes store negative quantities, values, tax and profit.
            If InvType = "C" Then CoDbCr = -1
            ii = Row
            thisPart = getO(stkO, ii, "Part")
            thisTaxCode = getO(stkO, ii, "TaxCode")
            thisDesc = getO(stkO, ii, "Desc")
            thisDisc = getO(stkO, ii, "Disc")

            Dim CustOrd As Single
            Dim Supp As Single
            ' Ord is the quantity ordered and Supp the quantity supplied now.
            CustOrd = Val(getO(stkO, ii, "Ord"))
            Supp = Val(getO(stkO, ii, "Supp"))


            UnitCost = Val(getO(stkO, ii, "UnitCost"))
            Price = Val(getO(stkO, ii, "Price"))
            RefPrice = Val(getO(stkO, ii, "RefPrice"))
            Nett = Val(getO(stkO, ii, "Nett"))


            ' TaxpcDAO returns text, converted here to a percentage; unknown codes give 0.
            thisTaxpc = TaxpcDAO(getO(stkO, ii, "TaxCode"))

            ' Tax on the row's Nett. Exclusive prices: Nett 100 at 10% gives 10. Inclusive prices:
            ' Nett 110 gives 110 / 1.1 × 0.1 = 10. Exempt customers pay 0.
            If Not GSTIncPrice Then
                TaxAmount = Nett * thisTaxpc / 100
                If Custset.Fields("GSTExempt").Value = True Then TaxAmount = 0

                ' Profit is supplied quantity times margin. For example, Supp 2, Price 55 and cost
                ' 30 give 50; with inclusive prices the tax, e.g. 10, is then taken off, leaving
                ' 40.
                thisProfit = Supp * (Price - UnitCost)

                ' Profit is written back into the stkO row so later reads of that row see it.
                PBS.putO(stkO, ii, "Profit", thisProfit)
            Else
                TaxAmount = Nett / ((100 + thisTaxpc) / 100) * thisTaxpc / 100

                If Custset.Fields("GSTExempt").Value = True Then TaxAmount = 0

                thisProfit = Supp * (Price - UnitCost) - TaxAmount

                PBS.putO(stkO, ii, "Profit", thisProfit)
            End If

            ii = Row

            ' ID and the fields below are filled on the new record before UpdateRec saves it.
            If PBS.AddNewRec(stkset) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)

            ' The ID prefix matches the header written by Pbsupdate for the same document type,
            ' which links lines to their header.
            If QOIType = "I" Or QOIType = "C" Then  '"I"nvoice or id"C"? "O"rder "Q"uote "I"nvoice "S"usp)
                stkset.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                stkset.Fields("Invno").Value = InvoiceNo
            ElseIf QOIType = "O" Then  '"I"nvoice or
                stkset.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                stkset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields("Packslip").Value = PackSlipNo
                ' Unless the recall letter is "R", orders get the ship date pushed out by the
                ' LayByWks setting, e.g. 4 weeks adds 28 days to the due date.
                If Recall <> "R" Then
                    If Val(Infoset.Fields("LayByWks").Value & "") > 0.01 Then
                        Dim dat1 As Date = DueDateDT
                        If IsDate(dat1) Then
                            dat1 = DateAdd("ww", Val(Infoset.Fields("LayByWks").Value & ""), dat1)
                            stkset.Fields("ShipDate").Value = dat1
                        End If
                    End If
                End If

                ' The row's Status text packs three fields: characters 1-2 status, 3-12 lay-by
                ' reference, 13-22 lay-by order.
                If Trim(Mid(PBS.getO(stkO, ii, "Status"), 1, 2)) > "" Then stkset.Fields("status").Value = Mid(PBS.getO(stkO, ii, "Status"), 1, 2)
                If Trim(Mid(PBS.getO(stkO, ii, "Status"), 3, 10)) > "" Then stkset.Fields("LaybyRef").Value = Mid(PBS.getO(stkO, ii, "Status"), 3, 10)
                If Trim(Mid(PBS.getO(stkO, ii, "Status"), 13, 10)) > "" Then stkset.Fields("LaybyOrd").Value = Mid(PBS.getO(stkO, ii, "Status"), 13, 10)
            ElseIf QOIType = "Q" Then  '"I"nvoice or
                stkset.Fields("ID").Value = "QT" & Trim(QuoteNo)
                stkset.Fields("Packslip").Value = PackSlipNo

            ElseIf QOIType = "S" Then  '"I"nvoice or
                stkset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                stkset.Fields("Packslip").Value = PackSlipNo
                stkset.Fields("Suspended").Value = True
            End If
            '999
            stkset.Fields("TrnType").Value = TransType
            ' The line number is the row index in stkO.
            stkset.Fields("Lne").Value = ii
            stkset.Fields("Reference").Value = getO(pbsO, 1, "CustCode")

            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then stkset.Fields("OrderNo").Value = getO(pbsO, 1, "OrderNo")
            stkset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            stkset.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")

            If TransType = "CO" Then


            End If

            If thisPart > "" Then stkset.Fields("Part").Value = thisPart

            If thisDesc > "" Then stkset.Fields("Desc").Value = Trim(Left(thisDesc, stkset.Fields("Desc").Size))
            If thisTaxCode > "" Then stkset.Fields("TaxCode").Value = Left(thisTaxCode, stkset.Fields("TaxCode").Size)

            ' Orders keep only the outstanding quantity: ordered 5 and supplied 3 stores Ord 2 and
            ' Supp 0. Suspended orders keep both as entered; other documents store both signed.
            If QOIType = "O" Then
                stkset.Fields("Ord").Value = CustOrd - Supp
                stkset.Fields("Supp").Value = 0
                stkset.Fields("BkOrd").Value = 0

            ElseIf QOIType = "S" Then

                stkset.Fields("Ord").Value = CustOrd
                stkset.Fields("Supp").Value = Supp
                stkset.Fields("BkOrd").Value = 0
            Else

                stkset.Fields("Ord").Value = CustOrd * CoDbCr
                stkset.Fields("Supp").Value = Supp * CoDbCr
                stkset.Fields("BkOrd").Value = 0

            End If


            ' RefPrice is the larger of the row's reference price and its selling price.
            If RefPrice > Price Then
                stkset.Fields("RefPrice").Value = RefPrice
            Else
                stkset.Fields("RefPrice").Value = Price
            End If
            If thisDisc > "" Then stkset.Fields("Disc").Value = thisDisc
            stkset.Fields("Price").Value = Price
            stkset.Fields("InvPrice").Value = Price
            stkset.Fields("TaxPrice").Value = Price

            ' Nett is recomputed as quantity × Price. For orders that is the outstanding quantity,
            ' unsigned; otherwise the supplied quantity, signed. In the exclusive-price case, tax
            ' below still comes from the row's own Nett.
            If QOIType = "O" Then
                Nett = (CustOrd - Supp) * Price
                stkset.Fields("Nett").Value = Nett
            Else
                Nett = Supp * Price
                stkset.Fields("Nett").Value = Nett * CoDbCr
            End If
            stkset.Fields("SalesTax").Value = TaxAmount * CoDbCr
            stkset.Fields("GST").Value = TaxAmount * CoDbCr

            ' Exclusive prices: PreTaxPrice is (Nett - tax) / Supp. With nothing supplied it is
            ' Price / (1 + primary rate), e.g. 110 at 10% gives 100.
            If Not GSTIncPrice Then
                If Supp <> 0 Then
                    thisTaxpc = Taxpc(thisTaxCode)
                    stkset.Fields("PreTaxPrice").Value = ((Nett - TaxAmount) / Supp)
                Else
                    stkset.Fields("PreTaxPrice").Value = (Price) / ((100 + PrimaryGSTRate) / 100)

                End If
            Else
                ' Inclusive prices start with PreTaxPrice = Price; non-exempt customers then get
                ' the tax recomputed from the new Nett.
                stkset.Fields("PreTaxPrice").Value = Price
                If Custset.Fields("GSTExempt").Value = False Then
                    If Supp <> 0 Then
                        thisTaxpc = Taxpc(thisTaxCode)
                        ' For example, Nett 220 at 10%: tax = 220 - 200 = 20 and PreTaxPrice = 200
                        ' / 2 = 100.
                        TaxAmount = Nett - (Nett / ((100 + thisTaxpc) / 100))
                        stkset.Fields("PreTaxPrice").Value = ((Nett - TaxAmount) / Supp)
                    Else
                        stkset.Fields("PreTaxPrice").Value = (Price) / ((100 + PrimaryGSTRate) / 100)
                    End If
                    stkset.Fields("GST").Value = (TaxAmount * CoDbCr)
                    stkset.Fields("SalesTax").Value = (TaxAmount * CoDbCr)
                End If
            End If
            ' Exempt customers store zero GST whatever was computed.
            If Custset.Fields("GSTExempt").Value = True Then stkset.Fields("GST").Value = 0

            stkset.Fields("Cost").Value = UnitCost

            stkset.Fields("Profit").Value = thisProfit * CoDbCr

            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then stkset.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), stkset.Fields("SalesMan").Size)

            ' The SerialNo column gets the serial text cut to its size, then is refined below when
            ' a part is present.
            thisSerial = Trim(PBS.getO(stkO, ii, "SerialNo"))
            If thisSerial > "" Then stkset.Fields("SerialNo").Value = Left(PBS.getO(stkO, ii, "SerialNo"), stkset.Fields("SerialNo").Size)
            If thisSerial > "" And Trim(PBS.getO(stkO, ii, "Part")) > "" Then
                Dim lenserial As Integer = thisSerial.Length
                Dim Comma As Integer = InStr(thisSerial, ",")
                If Comma > 0 Then
                    ' Several comma-separated serials show only the first followed by "+", e.g.
                    ' "A1,A2,A3" stores "A1+"; SerialNumbers keeps the full list.
                    stkset.Fields("SerialNo").Value = Left(Mid(thisSerial, 1, Comma - 1) & "+", stkset.Fields("SerialNo").Size)
                Else
                    stkset.Fields("SerialNo").Value = Left(thisSerial, stkset.Fields("SerialNo").Size)
                End If
                stkset.Fields("SerialNumbers").Value = Left(thisSerial, stkset.Fields("SerialNumbers").Size)

                ' With serial tracking on, each serial becomes its own SerialNumbers record tied
                ' to part, customer, sale date, order and invoice.
                If Businfoset.Fields("TrackSerialNumbers").Value = True Then
                    Dim SerialNo As DAO.Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                    Dim Ch As String
                    Dim CurrSerialNumber As String = ""
                    Comma = 0
                    ' Characters are collected up to each comma. At the last character that
                    ' character is appended before saving, so "A1,A2" yields records "A1" and
                    ' "A2".
                    For I As Integer = 1 To lenserial
                        Ch = Mid(thisSerial, I, 1)
                        If Ch = "," Or I = lenserial Then
                            If I = lenserial Then CurrSerialNumber = CurrSerialNumber & Ch

                            Comma = Comma + 1
                            PBS.AddNewRec(SerialNo)
                            SerialNo.Fields("SerialNumber").Value = CurrSerialNumber
                            SerialNo.Fields("Part").Value = Trim(PBS.getO(stkO, ii, "Part"))
                            SerialNo.Fields("CustCode").Value = getO(pbsO, 1, "CustCode")
                            SerialNo.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            SerialNo.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                            SerialNo.Fields("SaleInvoice").Value = Trim(InvoiceNo)
                            PBS.UpdateRec(SerialNo)
                            CurrSerialNumber = ""
                        Else
                            CurrSerialNumber = CurrSerialNumber & Ch
                        End If
                    Next
                    SerialNo.Close()
                End If


            End If

            ' FOB, hour of entry, promotion line and user are stamped on every line.
            stkset.Fields("FOB").Value = Val(PBS.getO(stkO, ii, "Fob"))

            stkset.Fields("Hour").Value = Hour(Now())

            stkset.Fields("Promoline").Value = PromoLine

            If PBSUser > "" Then stkset.Fields("UserID").Value = Left(PBSUser, stkset.Fields("Userid").Size)

            If Trim(PBS.getO(stkO, ii, "CustomerPart")) > "" Then stkset.Fields("RefNote").Value = Left(Trim(PBS.getO(stkO, ii, "CustomerPart")), stkset.Fields("RefNote").Size)


            ' Product details are copied from Prodset's current record, so the caller must have
            ' positioned it on this part.
            If PartYN = True Then
                If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then stkset.Fields("GrpCode").Value = Left(Trim(Prodset.Fields("GrpCode").Value & ""), stkset.Fields("GrpCode").Size)
                If Trim(Prodset.Fields("SubGroup").Value & "") > "" Then stkset.Fields("SubGroup").Value = Left(Trim(Prodset.Fields("SubGroup").Value & ""), stkset.Fields("SubGroup").Size)
                stkset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "")

                stkset.Fields("WHQty").Value = CsgnQty
                If Trim(Prodset.Fields("TaxCode").Value & "") > "" Then stkset.Fields("TaxCode").Value = Left(Prodset.Fields("TaxCode").Value & "", 1)
                If Trim(Prodset.Fields("Category").Value & "") > "" Then stkset.Fields("Category").Value = Left(Prodset.Fields("Category").Value & "", stkset.Fields("Category").Size)

                stkset.Fields("TaxPerc").Value = Taxpc(Prodset.Fields("TaxCode").Value & "")
                If ProductLocation > "" Then stkset.Fields("Location").Value = Left(ProductLocation, stkset.Fields("Location").Size)
            End If

            ' Same batch number as the header and customer record of this posting.
            stkset.Fields("BatchNo").Value = recBatchNo


            If CsgnIE > "" Then stkset.Fields("FromArea").Value = CsgnIE

            If Trim(getO(pbsO, 1, "CurrentDept")) > "" Then stkset.Fields("DeptCode").Value = Trim(getO(pbsO, 1, "CurrentDept"))
            stkset.Fields("EnteredFrom").Value = "POS"
            stkset.Fields("PartsLabour").Value = "P"
            ' Only a header StockOrder value of exactly 1 marks the line as a stock order.
            If Val(getO(pbsO, 1, "StockOrder")) = 1 Then stkset.Fields("StockOrder").Value = True Else stkset.Fields("StockOrder").Value = False

            ' The count that Pbsupdate stores on the header.
            Items = Items + 1

            If PBS.UpdateRec(stkset) = False Then Throw New Exception("Error TrnUpdate " & PBS.errorMessage)

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the next document number, with the business prefix, for "I", "C", "O" or "Q".
    ''' Counters come from the consignment area's row when area numbering is on and an area is set;
    ''' otherwise from the Info table. UpdateCounter -1 saves the increment and also advances the
    ''' batch number into recBatchNo; any other value only previews the next number.
    ''' </summary>
    Public Function NextNumberSeries(QOI As String, UpdateCounter As Integer) As String

        Dim NextNumber As Double
        '999
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' A separate CsgnArea recordset, opened and closed here, leaving CsgnAreaSet's
            ' position untouched.
            Dim CI As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
            CI.Index = "Area"
            CI.Seek("=", CsgnIE)

            ' An unknown area yields number 0.
            If Not CI.NoMatch Then
                ' Incremented counters are saved. For example, InvoiceNo 1041 becomes 1042 and
                ' 1042 is returned.
                If UpdateCounter = -1 Then
                    PBS.EditRec(CI)
                    If QOI = "I" Then
                        CI.Fields("InvoiceNo").Value = Val(CI.Fields("InvoiceNo").Value & "") + 1
                        NextNumber = Val(CI.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        CI.Fields("CreditNo").Value = Val(CI.Fields("CreditNo").Value & "") + 1
                        NextNumber = Val(CI.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "O" Then
                        CI.Fields("PackSlipNo").Value = Val(CI.Fields("PackSlipNo").Value & "") + 1
                        NextNumber = Val(CI.Fields("PackSlipNo").Value & "")
                    End If
                    If QOI = "Q" Then
                        CI.Fields("QuoteNo").Value = Val(CI.Fields("QuoteNo").Value & "") + 1
                        NextNumber = Val(CI.Fields("QuoteNo").Value & "")
                    End If
                    ' The batch counter advances with every saved number, even for a letter that
                    ' matches no series.
                    recBatchNo = Val(CI.Fields("Batchno").Value & "") + 1
                    CI.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CI)
                Else
                    ' Preview only: stored value plus one, nothing saved.
                    If QOI = "I" Then NextNumber = Val(CI.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then NextNumber = Val(CI.Fields("CreditNo").Value & "") + 1
                    If QOI = "O" Then NextNumber = Val(CI.Fields("PackSlipNo").Value & "") + 1
                    If QOI = "Q" Then NextNumber = Val(CI.Fields("QuoteNo").Value & "") + 1
                End If

            Else
                NextNumber = 0
            End If
            CI.Close()

        Else
            ' Same rules applied to the single Info record.
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "O" Then
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "")
                End If
                If QOI = "Q" Then
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("QuoteNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "I" Then NextNumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then NextNumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "O" Then NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                If QOI = "Q" Then NextNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
            End If
        End If

        ' Prefix plus the number. Str's leading space is trimmed, so prefix "P" and 1042 give
        ' "P1042"; an unmatched letter gives the prefix followed by "0".
        NextNumberSeries = Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NextNumber))

    End Function


    ''' <summary>
    ''' Returns the next batch number and stores it in recBatchNo, from the consignment area row or
    ''' from Info by the same rule as NextNumberSeries. The counter is saved only when UpdateCounter
    ''' is -1.
    ''' </summary>
    Public Function NextBatchNo(UpdateCounter As Integer) As Long
        '   Gets the first available Document No AND increments the next value

        recBatchNo = 0

        '999
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then    ' 999 - Area is set
            ' For example, a stored Batchno of 57 yields 58; an area that is not found yields 0
            ' and nothing is saved.
            Dim CI As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
            CI.Index = "Area"
            CI.Seek("=", CsgnIE)
            If Not CI.NoMatch Then
                '999
                recBatchNo = Val(CI.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(CI)
                    CI.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CI)
                End If

            Else
                recBatchNo = 0
            End If

        Else
            '999
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            ' An empty Recbatchno yields 1, since Val("") is 0.
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo

    End Function


    Public Function Taxpc(Cde As String) As String
        '   Returns the Tax Percentage for a tax Code

        Dim TaxPerc As Single = 0

        '999
        If Cde = "A" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateA").Value)
        ' Maps a tax code "A".."H" to that code's rate from PBSInfo. Any other code, including
        ' lower case, gives 0. The Single is returned as text.
        If Cde = "B" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateF").Value)           ' Added 990523
        If Cde = "G" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateH").Value)

        Return TaxPerc


    End Function


    Public Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single

        getInStkQtyDAO = 0

        '999
        If Not CsgnYN Then
            ' Without consignment, the product's own in-stock quantity is returned, or 0 when the
            ' part is unknown.
            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
        ElseIf UCase(Area) = "ALL" Then
            ' Area "ALL", in any case, totals the part over every consignment row. Seeking ">="
            ' with a Null area lands on the part's first row.
            CsgnSet.Seek(">=", CGPart, DBNull.Value)
            If CsgnSet.NoMatch = False Then
                While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                    ' Areas containing "#" are skipped, as are areas missing from CsgnArea or
                    ' marked Exclude.
                    If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then

                        CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                        If Not CsgnAreaSet.NoMatch Then
                            If CsgnAreaSet.Fields("Exclude").Value = False Then
                                getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                            End If
                        End If

                    End If
                    ' The walk stops at the first row of a different part or at end of table.
                    CsgnSet.MoveNext()
                    If CsgnSet.EOF Then Exit While

                End While
            End If
        ElseIf Area > "" Then
            ' A named area returns that one row's quantity. A blank area returns 0.
            CsgnSet.Seek("=", CGPart, Area)
            If CsgnSet.NoMatch = False Then getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
        End If

    End Function

    ''' <summary>
    ''' Adds qty to the stock held at one location of a part within an area, creating the ProdLcn
    ''' row when missing, and stamps the date. A negative qty reduces it.
    ''' </summary>
    Public Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean

        Dim Rs As DAO.Recordset

        '999

        If Trim(lcn) = "" Then
            ' A blank location means there is nothing to record, and counts as success.
            Return True
        End If


        Try
            Rs = Pbsdb.OpenRecordset("ProdLcn")

            Rs.Index = "Part"
            Rs.Seek("=", Part, Area, lcn)


            If Rs.NoMatch = False Then
                PBS.EditRec(Rs)
            Else
                PBS.AddNewRec(Rs)
                Rs.Fields("Part").Value = Part
                Rs.Fields("CsgnArea").Value = Area
                Rs.Fields("Location").Value = lcn
            End If

            ' For example, a stored 3 plus qty -1 leaves 2; a new row starts from 0.
            Rs.Fields("InStkQty").Value = Val(Rs.Fields("InStkQty").Value & "") + qty

            ' Stored as dd/MMM/yyyy text of today's date.
            Rs.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")

            PBS.UpdateRec(Rs)
            Rs.Close()

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    Public Function TaxpcDAO(Cde As String) As String


        Dim TaxPerc As Single = 0
        '999
        If Cde = "A" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateF").Value)           ' Added 990523
        If Cde = "G" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxPerc = Val(Pbsinfoset.Fields("TaxRateH").Value)

        ' Same code-to-rate mapping as Taxpc; TrnUpdate uses this one for the line tax.
        Return TaxPerc


    End Function

End Class
