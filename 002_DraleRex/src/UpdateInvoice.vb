' Posts one invoice that arrives as a single encoded string. ProcessTransaction decodes it into
' header rows (pbsO) and line rows (stkO), then uses the SQL path when PBS supplies a connection
' string and the DAO path otherwise. UpdateInvoiceDAO reads header totals and settings and rejects
' month mismatches, repeated batches and unknown consignment areas. It then runs the kit, info,
' stock, order, customer and delete steps inside one DAO transaction and raises LastPostingUID
' before committing. Progress and errors are reported through Status; error text starts with "!".
Imports System.Data.SqlClient
Imports System.IO
Imports DAO

Partial Public Class UpdateInvoice
    '*********************************
    'Updating Info Table
    'Updating Products
    'Updating Customers Balance
    'Removing the order from the pbstrans
    'Activating next available order for posting
    '*********************************
    Public Event StatusChanged(value As String)
    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Encoded transaction text read by ProcessTransaction, which holds the escape and separator
    ''' rules.
    ''' </summary>
    Public Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Public Property Status As String
        Set(ByVal value As String)
            ' The event is raised before the field is stored, so a handler that reads Status still
            ' gets the previous value. Setting the same text twice raises nothing.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>
    ''' UpdateInvoiceDAO fills this from the incremented LastPostingUID inside the transaction,
    ''' before the commit.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String
    Private trnID As String
    Private UpdatedRecords As Integer
    Private w As StringWriter
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private sqlInsertFields As String = ""
    Private sSQL As String = ""
    ''' <summary>
    ''' Rows of the first decoded table, read as the invoice header with PBS.getO(pbsO, 1, name).
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Rows of the second decoded table, the invoice lines; the order is only marked Picked when
    ''' the UID of the first line is above zero.
    ''' </summary>
    Private stkO() As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Private PbsinfoDS As DataSet = New DataSet
    Private InfoDS As DataSet = New DataSet
    Private BusinfoDS As DataSet = New DataSet
    Private CustomerEmail As String = ""
    Private dbPwd As String = "<DB_PASSWORD>"
    Private dbOpen As Boolean = False
    Private s, c As String
    Private DBEngine As New DBEngine
    Private Pbsdb, Pbodb As Database
    Private Infoset, Pbsinfoset, Businfoset, Prodset, PGrphSet, CsgnGrphSet, LcnSet, StkSet, PbsSet, PboSet As Recordset
    Private Custset, CGrphset, Altset, KitInvset, CsgnSet, Markupset, Grpset, InvPmtSet, PrceSet As Recordset
    Private COInvSet, BOSet, GLInfoset, GLSet, GLTrnset, GLGrphset, GLTypeSet, COrderSet As Recordset
    Private CsgnAreaSet As Recordset
    ''' <summary>
    ''' Holds 0 while no DAO transaction is open and True (stored as -1 in an Integer) after
    ''' BeginTrans. The catch compares it with True to decide whether to roll back.
    ''' </summary>
    Private DBBeginTrans As Integer

    Private Mth, Yr As Integer
    Private PbsDate, CsgnWH, CsgnIE, CsgnFrom, CsgnTo, CsgnList As String
    Private Recall, PBSUser As String
    Private Account, BackOrders, Scan As Integer
    Private CsgnYN, TrackSerialNumbers As Boolean
    Private DontUpdateSupplier As Integer
    Private UpdateCurrentCost As Integer
    Private rc As Integer
    Private recBatchNo As Double
    Private InvoiceNo As String
    Private SubTotal, Freight, SalesTax, PartSalesTax, LabourSalesTax, Total, COGS, NSCOGS, Labour, FreightSalesTax, RoundingAmount As Double
    Private InvPaid, Invcost, InvProfit, InvLabour, InvParts, CashDiscRate, CashDiscAmount As Double
    Private Commrate, CommAmount, Tendered, Change As Double
    Private PrimaryGSTRate As Single
    Private PayDays As Integer
    Private COQT, PayDate As String
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine, Items, Paymethod, AllowCashDisc, BackOrderYN, DontJump, Jobactivated As Integer
    Private GSTInvPrice As Integer
    Private ApplyInvoiceNo, InvType, LastRODate, LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate, COReference As String
    Private SalesTaxInc, RoundTo As Single
    Private Note, PostingID As String
    Private InterCompanyStatus As String = ""
    Private Activated999 As Boolean = False
    ''' <summary>
    ''' Database named in the IN clause of the duplicate-invoice lookup.
    ''' </summary>
    Private trn999DB As String = ""
    Private trnSource As String = ""
    ''' <summary>
    ''' Appends one statement to w and returns False instead of throwing when the statement is
    ''' refused or the write fails.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            ' The checks are plain substring tests. "delete from Stktrans" is refused, while
            ' "update Info set ..." passes because it contains info. The throw is caught below, so
            ' nothing is written.
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then Throw New Exception("Where statement missing in Update Command ...")
            w.WriteLine(sql + ";")
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Entry point: decodes dxTransaction and picks the storage path. Results come back only
    ''' through Status and PostingUID, never as exceptions.
    ''' </summary>
    Public Sub ProcessTransaction()
        '-------------------------------------------------------------
        Dim trn, trnO() As String
        ' Saved so the Finally block can return to the caller's folder.
        Dim sourceDir As String = CurDir()
        Try


            trn = dxTransaction
            ChDir(dbLocation)
            ' A path such as "D:\data" has a colon as its second character, so its drive letter is
            ' made current as well.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If trn > "" Then
                ' The order matters. The single-character escapes are decoded first, then ~~, ~_
                ' and ~| become the PBS table, column and row separators, so "A~~B" yields two
                ' tables.
                trn = trn.Replace("^", "&").Replace("`", "<")
                trn = trn.Replace("~~", PBS.splitTables)
                trn = trn.Replace("~_", PBS.splitColumns)
                trn = trn.Replace("~|", PBS.splitRows)
                trnO = trn.Split(PBS.splitTables)
                pbsO = trnO(0).Split(PBS.splitRows)
                ' Text with no table marker splits into a single element, so trnO(1) throws and
                ' the catch reports it as an error Status.
                stkO = trnO(1).Split(PBS.splitRows)
                If PBS.getSLQConnectionString > "" Then
                    UpdateInvoiceSQL()
                Else
                    UpdateInvoiceDAO()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            ' A leading "!" marks a failure, as opposed to progress text such as "Completed...".
            Status = "!" & ex.Message
        Finally
            ' Puts back the caller's drive and folder, whether or not anything above throws.
            If Mid(sourceDir, 2, 1) = ":" Then ChDrive(Mid(sourceDir, 1, 1))
            ChDir(sourceDir)
        End Try
    End Sub
    ''' <summary>
    ''' Posts the invoice through DAO. Every failure ends in the catch, which rolls back an open
    ''' transaction, closes the recordsets and sets an error Status.
    ''' </summary>
    Private Sub UpdateInvoiceDAO()
        Try
            'Open Info table and get a series for invoices
            DBBeginTrans = 0
            DBEngine.Idle()
            ' This must come first: Pbsinfoset, Infoset and Businfoset are read on the very next
            ' lines.
            OpenRecordsets()
            ' Appending "" turns a Null field into text, so Val yields 0 instead of failing.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            CsgnIE = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList") 'Csgn Branch 'Area'
            Recall = PBS.getO(pbsO, 1, "Recall")
            Account = Val(PBS.getO(pbsO, 1, "Account")) 'Customer
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders")) 'Customer
            Scan = Val(PBS.getO(pbsO, 1, "Scan")) 'Customer
            PBSUser = PBS.getO(pbsO, 1, "PbsUser") 'Customer
            Paymethod = PBS.getO(pbsO, 1, "Paymethod")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")   'CurrMonth
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            AllowCashDisc = Val(PBS.getO(pbsO, 1, "AllowCashDisc")) 'Customer
            GSTInvPrice = Pbsinfoset.Fields("GSTIncPrice").Value 'Bus Info
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            Tendered = Val(PBS.getO(pbsO, 1, "Tendered"))
            Change = Val(PBS.getO(pbsO, 1, "Change"))
            RoundingAmount = 0
            If Businfoset.Fields("POSRounding").Value = True Then

                ' Cash sales only. With Total 10.03, Tendered 20 and Change 10.00, RoundingAmount
                ' becomes -0.03 and Total becomes 10.00.
                If Paymethod = 1 And Tendered <> 0 Then
                    RoundingAmount = Tendered - Change - Total
                    Total = Tendered - Change
                End If
            End If
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))
            InvPaid = Val(PBS.getO(pbsO, 1, "InvPaid"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))

            EntryDate = Trim(PBS.getO(pbsO, 1, "EntryDate"))
            ' These dates are assigned straight from the header, so unparseable text throws here.
            ' PayDate is checked with IsDate and otherwise keeps its earlier value.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            EntryDateDT = PBS.getO(pbsO, 1, "EntryDate")
            PBSDateDT = Infoset.Fields("PbsDate").Value
            If IsDate(PBS.getO(pbsO, 1, "PayDate")) Then PayDateDT = PBS.getO(pbsO, 1, "PayDate")
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))
            ' A consignment transfer becomes a plain "T" invoice when the business does not use
            ' consignment.
            If InvType = "X" And CsgnYN = False Then InvType = "T"
            RoundTo = Val(Infoset.Fields("RoundTo").Value & "")
            If InvType = "X" Then
                CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
                CsgnTo = CsgnList
                ' A result of -1 (True in VB) routes stock to the TRNST area instead of the
                ' destination branch.
                If isTransitAreaDAO(CsgnFrom, CsgnList) = -1 Then CsgnTo = "TRNST"
            Else
                CsgnFrom = CsgnList
                CsgnTo = ""
            End If
            ApplyInvoiceNo = Trim(PBS.getO(pbsO, 1, "ApplyInvoiceNo")) 'Customer
            InterCompanyStatus = Trim(PBS.getO(pbsO, 1, "InterCompanyStatus"))
            Dim tmr As New Stopwatch
            tmr.Start()
            'Check if invoice already uploaded on the server for Cyclic down issue
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim clientDate As Date = PBS.getO(pbsO, 1, "PbsDate")
                If Month(PBSDateDT) <> Month(clientDate) Or Year(PBSDateDT) <> Year(clientDate) Then Throw New Exception("Server Date:" + PBSDateDT.ToString("dd/MMM/yyyy") + " is in a different month to client date:" + clientDate.ToString("dd/MMM/yyyy"))
            End If
            ' Looks up the newest IE row for the same customer and due date. A matching BatchID
            ' means this batch was already posted.
            Dim sqlX As String = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " + trn999DB + " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") + "# "
            sqlX += "and CustCode ='" & Replace(PBS.getO(pbsO, 1, "CustCode") & "", "'", "''") & "' and trntype = 'IE' order By UID Desc"
            Dim rs As Recordset = Pbsdb.OpenRecordset(sqlX)
            If rs.RecordCount > 0 Then
                If Trim(rs.Fields("CustCode").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) Then
                    ' This is a string comparison, so an empty or "0" BatchID skips the duplicate
                    ' test.
                    If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(rs.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                            rs.Close()
                            Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Contoso Ltd...")
                        End If
                    End If
                End If
            End If
            rs.Close()

            ' The area is checked before the transaction opens, so a rejection leaves nothing to
            ' roll back.
            If CsgnYN And CsgnList > "" Then
                Dim sql As String = "Select Area from CsgnArea where Area = '" & Replace(CsgnList, "'", "''") & "'"
                Dim rs2 As Recordset = Pbsdb.OpenRecordset(sql)
                If rs2.RecordCount = 0 Then
                    rs2.Close()
                    Throw New Exception("Area: " & CsgnList & " is not a valid Branch/Csgn Area...")
                End If
                rs2.Close()
            End If


            'Open the transaction - no batch numbers because all transactional stuff must be done at the end

            DBEngine.BeginTrans()
            DBBeginTrans = True
            'Get the next invoice number
            If InvType = "I" Or InvType = "T" Then InvoiceNo = NextNumberSeriesDAO("I", 0)
            If InvType = "X" Then InvoiceNo = NextNumberSeriesDAO("X", 0)
            If InvType = "C" Then InvoiceNo = NextNumberSeriesDAO("C", 0)
            If Infoset.Fields("AutoKit").Value = True Then
                If UpdateKitsDAO() = False Then Throw New System.Exception("Error-UpdateKits " & PBS.errorMessage)
            End If
            Status = "Updating Info..."
            ' Each step returns False on failure. Converting that into an exception sends control
            ' to the catch, which rolls back every step taken so far.
            If InfoUpdateDAO() = False Then Throw New System.Exception("Error-InfoUpdate " & PBS.errorMessage)
            If InvType = "X" Then
                Status = "Updating Csgn Products..."
                If CsgnStkUpdateDAO() = False Then Throw New System.Exception("Error-CsgnUpdate " & PBS.errorMessage)
            Else
                Status = "Updating Products..."
                If StkUpdateDAO() = False Then Throw New System.Exception("Error-StkUpdate " & PBS.errorMessage)
            End If

            If PbsUpdateDAO() = False Then Throw New System.Exception("Error-PBSUpdate " & PBS.errorMessage)
            If InvType <> "X" Then
                Status = "Updating Customers..."
                If CustomerUpdateDAO() = False Then Throw New System.Exception("Error-CustUpdate " & PBS.errorMessage)
            End If
            ' Consignment transfers keep their order unless the business setting CsgnTfrCO is on;
            ' otherwise the order is only flagged as picked.
            If InvType <> "X" Or Businfoset.Fields("CsgnTfrCO").Value = True Then
                Status = "Deleting Order ..."
                If PbsDeleteDAO() = False Then Throw New System.Exception("Error-PBSDelete " & PBS.errorMessage)
            Else
                'Csgn orders are not deleted as we can have items left in the Csgn??? so we update the order as picked.
                If Val(PBS.getO(stkO, 1, "UID")) > 0 Then
                    Pbodb.Execute("Update Pbstrans set Picked = True where ID='SO" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "'")
                End If
            End If
            Status = "Finalising Update ..."
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' Val(... & "") treats a Null counter as 0, so the first posting gets UID 1.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value

            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' The flag is cleared after the commit, so a failed commit still calls Rollback.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0
            Try
                ' This runs after the commit and outside the transaction, and any error is
                ' ignored, so it cannot undo the posted invoice.
                Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
            Catch ex As Exception

            End Try

            tmr.Stop()
            ' A failure here throws after the commit. The flag is already 0, so nothing is rolled
            ' back, but Status still reports an error.
            If CloseRecordsets() = False Then Throw New System.Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."


        Catch ex As Exception
            ' CloseRecordsets runs whether or not a rollback happened, and its result is ignored
            ' so the original error message is kept.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub


End Class
