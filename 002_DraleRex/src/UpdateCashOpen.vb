' Posts a customer cash receipt sent as an encoded string into two Access databases through DAO,
' inside one DBEngine transaction. ProcessTransaction decodes dxTransaction into header rows
' (pbsO) and line rows (stkO), then FinaliseReceipt opens every recordset, checks the date and
' duplicate batch, and calls CashOpenUpdate. CashOpenUpdate applies amounts to existing invoices,
' re-ages the customer's balances, writes the CR transaction, and for new lines calls
' createCreditNote or createPrePayJnl. NextBatchNo and NextNumberSeriesDAO draw counters from
' either the consignment area row or the Info row. All of these share the recordsets and state
' fields opened once per call, and progress or failure is reported through Status, with failures
' prefixed by "!".
Option Strict Off
Option Explicit On

Imports DAO

Public Class UpdateCashOpen

#Region "Public Parameters"

    ''' <summary>
    ''' Raised from the Status setter only, before the new value is stored, so a handler that reads
    ''' Status still sees the previous text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb. It also becomes the working directory while a receipt is
    ''' processed.
    ''' </summary>
    Private _dbLocation As String
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(Value As String)
            _dbLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' Raw receipt text. "^" stands for "&amp;", and "~~", "~_" and "~|" stand for the table,
    ''' column and row separators that ProcessTransaction swaps in before splitting.
    ''' </summary>
    Private _dxTransaction As String
    Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Private _Status As String
    Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)

            ' Setting the same text twice raises no event. Every failure path writes "!" followed
            ' by the message, so callers can test the first character.
            If Value <> _Status Then

                RaiseEvent StatusChanged(Value)

            End If
            _Status = Value

        End Set
    End Property

    ''' <summary>
    ''' Holds the ID of the last transaction row written. The CR receipt row sets it, then each
    ''' credit note or prepayment journal written after it overwrites it.
    ''' </summary>
    Private _TransactionID As String
    Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(Value As String)
            _TransactionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Set from BusInfo.LastPostingUID after that counter is incremented inside the receipt's
    ''' transaction.
    ''' </summary>
    Private _PostingUID As Double
    Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(Value As Double)
            _PostingUID = Value
        End Set
    End Property

#End Region

#Region "Private Parameters"
    ''' <summary>
    ''' Header rows of the receipt. Every header value is read through getO from row 1 of this
    ''' array.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Receipt line rows. The loops start at index 1, so element 0 is never treated as a line.
    ''' </summary>
    Private stkO() As String
    Private PostingID As String
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private PrimaryGSTRate As Single
    Private CustomerEmail As String = ""

    Dim dbPwd As String = "<database-password>"
    Dim dbOpen As Boolean = False
    Dim DBEngine As New DAO.DBEngine
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database

    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim InvPmtSet As DAO.Recordset
    Dim CustSet As DAO.Recordset
    Dim pbsset As DAO.Recordset
    Dim StkSet As DAO.Recordset
    Dim CGrphSet As DAO.Recordset
    Dim GLInfoSet As DAO.Recordset
    Dim GLSet As DAO.Recordset
    Dim csgnareaset As DAO.Recordset

    ''' <summary>
    ''' Becomes -1 only once BeginTrans has run and returns to 0 after CommitTrans. The catch in
    ''' FinaliseReceipt rolls back only when it is -1.
    ''' </summary>
    Dim DBBeginTrans As Integer


    Dim Mth As Integer
    Dim Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim PBSUser As String
    Dim CsgnYN As Boolean

    ''' <summary>
    ''' Receipt batch number taken once per receipt by NextBatchNo(-1). It is shared by the CR row,
    ''' InvPmt rows, credit notes, prepayment journals and the customer's BatchNo.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As Double

    ''' <summary>
    ''' Chosen from BusInfo when recordsets open. When True, PbsTrans and Stktrans come from PBO.Mdb
    ''' instead of PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

#End Region


    ''' <summary>
    ''' Entry point. It decodes dxTransaction into pbsO and stkO, runs FinaliseReceipt from the data
    ''' folder, and always returns to the caller's original directory and drive.
    ''' </summary>
    Public Sub ProcessTransaction()

        'Change over for ending a receipt as opposed to going to Cashterminal 

        ' Whenevery a receipt is end it comes here instead of to the Cash Terminal 

        ' dxTransaction - holds the sent transaction to be executed

        Dim mypath As String = CurDir()

        ' Any exception here, including one that FinaliseReceipt does not catch itself, ends in
        ' the Catch below. That Catch restores the directory and sets Status.
        Try

            ' Decoding works on a local copy, so the dxTransaction property keeps the encoded
            ' text.
            Dim dxTrans As String = _dxTransaction
            Dim TrnSplit() As String

            'Set directory to the data directory
            ChDir(dbLocation)
            ' ChDir alone does not switch drives. A path such as "D:\Data" has ":" as its second
            ' character, so drive "D" is selected as well.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            'Check the value exists
            If dxTrans > "" Then

                ' Order matters: "~~" is replaced before "~_" and "~|". For example, "~~|" becomes
                ' a table separator followed by a literal "|", not "~" plus a row separator.
                dxTrans = dxTrans.Replace("^", "&")
                dxTrans = dxTrans.Replace("~~", splitTables)
                dxTrans = dxTrans.Replace("~_", splitColumns)
                dxTrans = dxTrans.Replace("~|", splitRows)

                ' At least one table separator is needed. Without one, TrnSplit(1) raises an index
                ' error, which the Catch reports as "!" plus the message.
                TrnSplit = dxTrans.Split(splitTables)
                pbsO = TrnSplit(0).Split(splitRows)
                stkO = TrnSplit(1).Split(splitRows)

                'Process the request
                FinaliseReceipt()

            Else
                ' An empty or missing transaction posts nothing and leaves the databases unopened.
                Status = "Empty dxTransaction ..."
            End If


            ' The success path restores the caller's drive and directory, in the same way the
            ' Catch does.
            If Mid(mypath, 2, 1) = ":" Then ChDrive(Mid(mypath, 1, 1))
            ChDir(mypath)

        Catch ex As Exception

            ' Only the message is kept. The directory is restored on this path as well.
            Status = "!" & ex.Message
            If Mid(mypath, 2, 1) = ":" Then ChDrive(Mid(mypath, 1, 1))
            ChDir(mypath)

        End Try

    End Sub

    ''' <summary>
    ''' Runs the whole posting. It opens the recordsets, validates the receipt, wraps CashOpenUpdate
    ''' and the posting counter in one DBEngine transaction, commits, and closes everything.
    ''' </summary>
    Private Sub FinaliseReceipt()

        ' Any throw below lands in the Catch, which rolls back only if the transaction was started
        ' and then closes recordsets either way.
        Try

            ' dxTransaction - holds the sent transaction to be executed

            DBBeginTrans = 0
            ' Must run first: every later step reads Infoset, Businfoset and the other recordsets
            ' this opens.
            OpenRecordsets()
            CsgnIE = getO(pbsO, 1, "CsgnIE")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' The field text is converted to Boolean implicitly under Option Strict Off. Text that
            ' cannot convert raises an error and fails the receipt here.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            PBSUser = getO(pbsO, 1, "PBSUser")

            PbsDateDT = Infoset.Fields("PBSDate").Value


            ' Due date fallback order: the header DueDate if it is a date, else the header Date,
            ' else the server's Info.PBSDate.
            If Not IsDate(getO(pbsO, 1, "DueDate")) Then
                If IsDate(getO(pbsO, 1, "Date")) Then
                    DueDateDT = getO(pbsO, 1, "Date")
                Else
                    DueDateDT = Infoset.Fields("PBSDate").Value
                End If

            Else
                DueDateDT = getO(pbsO, 1, "DueDate")
            End If

            Dim TrnSQL As String
            Dim TrnSet As DAO.Recordset

            ' Rejects a receipt keyed on a menu date different from the server's PBSDate, so
            ' postings are not dated into the wrong day.
            If IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim TestDate As Date = getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> TestDate Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & TestDate.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' Finds the newest CR for this customer and due date (highest UID) to catch a receipt
            ' posted twice. Quotes in the customer code are doubled for the SQL literal.
            TrnSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            TrnSQL = TrnSQL & "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'CR' order By UID Desc"
            ' Reads whichever database holds PbsTrans, matching the choice made in OpenRecordsets.
            TrnSet = If(Activated999, Pbodb, Pbsdb).OpenRecordset(TrnSQL)
            If TrnSet.RecordCount > 0 Then
                If Trim(TrnSet.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                    ' This is a string comparison, so an empty BatchID skips the duplicate test
                    ' entirely. Only a matching non-empty batch ID on the newest CR counts as a
                    ' duplicate.
                    If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(TrnSet.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                            Throw New Exception("Duplicate: This Customer Receipt has already processed so it was not updated again. If this continues to happen please advise Fabrikam Support...")
                        End If
                    End If
                End If
            End If
            ' Closed before BeginTrans so this ad-hoc recordset is not held open inside the
            ' transaction.
            TrnSet.Close()

            ' Everything from here to CommitTrans is one unit. A failure in CashOpenUpdate or the
            ' BusInfo update rolls back batch counters, invoices, the customer row and new
            ' transactions together.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Receipt..."

            ' CashOpenUpdate reports failure by returning False with errorMessage set, rather than
            ' throwing. This line turns that into an exception so the rollback runs.
            If Not CashOpenUpdate() Then Throw New Exception("Error-CashOpenUpdate " & errorMessage)

            Status = "Finalising Update ..."

            'Update PBS Info KEY file 
            If EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)

            ' A missing or empty LastPostingUID counts as 0 through Val, so the first posting
            ' becomes 1.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            ' Read back after assignment so PostingUID holds the value actually stored in the
            ' edited row.
            _PostingUID = Businfoset.Fields("LastPostingUID").Value

            If UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)


            Status = "Finalising Update ..."

            ' Counters, invoices and new rows become permanent only here. DBBeginTrans is cleared
            ' right after, so a later close failure does not try to roll back.
            DBEngine.CommitTrans()
            DBBeginTrans = 0

            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            Status = "Completed..."

        Catch ex As Exception

            ' Rolling back only when the flag is -1 avoids calling Rollback when the failure came
            ' before BeginTrans, such as the date or duplicate checks.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' Its return value is ignored here, because the original error message is the one
            ' reported in Status.
            CloseRecordsets()
            Status = "!" & ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' Opens both databases with the stored password and every table-type recordset the posting
    ''' uses. Each Index set here is the key the later Seek calls rely on.
    ''' </summary>
    Private Sub OpenRecordsets()

        ' Both files are opened shared and read-write. A missing file or wrong password raises an
        ' error that FinaliseReceipt reports.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"

        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"

        ' Only PbsTrans and Stktrans follow the Activated999 switch. Customer, InvPmt, CustGrph,
        ' CsgnArea, GLInfo and Gledger always come from PBS.Mdb.
        If Activated999 = False Then

            pbsset = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")

        Else
            pbsset = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        CustSet = Pbsdb.OpenRecordset("Customer")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")

        ' Seek works only on table-type recordsets with an Index set. Seeks on csgnareaset,
        ' pbsset, CustSet, InvPmtSet, CGrphSet and GLSet depend on these names.
        csgnareaset.Index = "Area"
        pbsset.Index = "UID"
        StkSet.Index = "UID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"
        GLSet.Index = "GLCode"

        ' Info, PBSInfo and BusInfo are read as single settings rows, so each one is positioned on
        ' its first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Closes every recordset before the two databases. Each is tested for Nothing so the method
    ''' can run after a partial open. Failure is returned as False with errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            If Infoset IsNot Nothing Then Infoset.Close()
            If Pbsinfoset IsNot Nothing Then Pbsinfoset.Close()
            If Businfoset IsNot Nothing Then Businfoset.Close()
            If CustSet IsNot Nothing Then CustSet.Close()
            If pbsset IsNot Nothing Then pbsset.Close()
            If StkSet IsNot Nothing Then StkSet.Close()
            If InvPmtSet IsNot Nothing Then InvPmtSet.Close()
            If CGrphSet IsNot Nothing Then CGrphSet.Close()
            If csgnareaset IsNot Nothing Then csgnareaset.Close()
            If GLInfoSet IsNot Nothing Then GLInfoSet.Close()
            If GLSet IsNot Nothing Then GLSet.Close()

            If Pbsdb IsNot Nothing Then Pbsdb.Close()
            If Pbodb IsNot Nothing Then Pbodb.Close()

            Return True

        Catch ex As Exception

            errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Applies the receipt lines, rebuilds the customer's aged balances, updates the monthly
    ''' receipt graph, writes the CR transaction, then creates credit notes or prepayment journals
    ''' for new lines. It runs inside FinaliseReceipt's transaction and returns False with
    ''' errorMessage on any failure.
    ''' </summary>
    Private Function CashOpenUpdate() As Boolean

        Try

            Dim CustCode As String = Trim(getO(pbsO, 1, "CustCode"))
            ' Aged balance buckets built from the rows in stkO. Current, Thirty, Sixty, Ninety,
            ' NinetyPlus and Future later replace the customer's stored totals.
            Dim Current As Double = 0
            Dim Thirty As Double = 0
            Dim Sixty As Double = 0
            Dim Ninety As Double = 0
            Dim NinetyPlus As Double = 0
            Dim Future As Double = 0

            ' Amounts applied by this receipt, split by the same age buckets. They are written to
            ' the CR row as Apply0, Apply30, Apply60 and Apply90.
            Dim Updcur As Double = 0
            Dim UpdThirty As Double = 0
            Dim UpdSixty As Double = 0
            Dim UpdNinety As Double = 0

            Dim ApplyAgst As Double
            Dim UnPaid As Double

            ' -1 makes NextBatchNo store the incremented counter. This happens inside the
            ' transaction, so a rollback returns the number.
            recBatchNo = NextBatchNo(-1) '-1 = UPDATE COUNTER

            Dim Dsc As Double = Val(getO(pbsO, 1, "Discount"))
            ' The total settled includes discount. For example, Received 90 and Discount 10 give
            ' Apl 100. An Apl of 0 marks a pure allocation with no money received.
            Dim Apl As Double = Val(getO(pbsO, 1, "Received")) + Val(getO(pbsO, 1, "Discount"))
            Dim PbsDuedate As String

            Dim dteduedate As Date
            Dim Duedate As Date

            PbsDuedate = Trim(getO(pbsO, 1, "Date"))
            ' The header Date is converted to Date implicitly. Text that is not a date raises an
            ' error and fails the whole receipt.
            dteduedate = getO(pbsO, 1, "Date")
            Duedate = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")


            Dim DateCurr As Double
            Dim DateDue As Double
            Dim Prd As String

            ' First pass: applies amounts to existing invoices and collects each line's unpaid
            ' balance and due date for aging.
            For ln As Integer = 1 To stkO.Length - 1


                ' UID 0 marks a new line with no existing PbsTrans row. Its unpaid part is Amount
                ' minus Apply, aged at the receipt's due date, and nothing is applied to an
                ' invoice.
                If Val(getO(stkO, ln, "UID")) = 0 Then
                    ApplyAgst = 0

                    If Val(getO(stkO, ln, "Amount")) <> 0 Then
                        UnPaid = Val(getO(stkO, ln, "Amount")) - Val(getO(stkO, ln, "Apply"))
                        Duedate = DueDateDT
                        'If New Record - ADD NEW & Credit Transactions
                    Else
                        'If New Record -  Update Rec Only
                        UnPaid = Val(getO(stkO, ln, "Amount")) - Val(getO(stkO, ln, "Apply"))
                        Duedate = DueDateDT

                    End If
                Else

                    Dim NextUID As Double = Val(getO(stkO, ln, "UID"))
                    ' Positions pbsset on the invoice by its UID index. The edits below and the
                    ' UnPaid and DueDate reads after them all act on this row.
                    pbsset.Seek("=", Val(getO(stkO, ln, "UID")))
                    If pbsset.NoMatch Then Throw New Exception("UID - " & Trim(NextUID) & " Not Found.")

                    'If there is an amount to Apply to that Invoice then process
                    ApplyAgst = Val(getO(stkO, ln, "Apply"))
                    If ApplyAgst <> 0 Then
                        If EditRec(pbsset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                        ' Paid grows by the applied amount and UnPaid is recomputed from Total.
                        ' For example, Total 110, Paid 50 and Apply 40 give Paid 90 and UnPaid 20.
                        pbsset.Fields("Paid").Value = Val(pbsset.Fields("Paid").Value & "") + ApplyAgst
                        pbsset.Fields("UnPaid").Value = Val(pbsset.Fields("Total").Value & "") - Val(pbsset.Fields("Paid").Value & "")

                        ' With money received, the invoice gets LastPaid. With Apl 0, the row is
                        ' flagged Disputed "C" instead.
                        If Apl <> 0 Then
                            pbsset.Fields("LastPaid").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        Else
                            pbsset.Fields("Disputed").Value = "C"
                        End If

                        ' Update Discount on Invoice for Query Totals
                        If Dsc <> 0 And Apl <> 0 Then
                            Dim Discnt As Double
                            Discnt = Dsc * (ApplyAgst / Apl)
                            pbsset.Fields("Discount").Value = Val(pbsset.Fields("Discount").Value & "") + Discnt
                        End If


                        'Write the InvPmt Payment Record
                        If AddNewRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                        InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                        Dim NxDt As Date = pbsset.Fields("DueDate").Value
                        InvPmtSet.Fields("ApplyDate").Value = NxDt.ToString("dd/MMM/yyyy")
                        InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "CustCode"))

                        InvPmtSet.Fields("Reference").Value = "CR" & Trim(getO(pbsO, 1, "Reference"))

                        Dim GST As Double
                        ' GST paid is the invoice's GST share of the applied amount. For example,
                        ' GST 10, Total 110 and Apply 55 give 5. A zero Total gives 0 and avoids
                        ' dividing by zero.
                        If Val(pbsset.Fields("Total").Value & "") <> 0 Then
                            GST = (Val(pbsset.Fields("GST").Value & "") * ApplyAgst) / Val(pbsset.Fields("Total").Value & "")
                        Else
                            GST = 0
                        End If

                        InvPmtSet.Fields("Amount").Value = ApplyAgst

                        If Trim(pbsset.Fields("InvNo").Value & "") > "" Then InvPmtSet.Fields("Invno").Value = Trim(pbsset.Fields("InvNo").Value & "")

                        InvPmtSet.Fields("GST").Value = GST
                        If Trim(getO(pbsO, 1, "Reference")) > "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(getO(pbsO, 1, "Reference"))
                        InvPmtSet.Fields("Batch").Value = recBatchNo
                        If Trim(getO(pbsO, 1, "BankAccount")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim(getO(pbsO, 1, "BankAccount"))
                        If UpdateRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                        If UpdateRec(pbsset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

                    End If

                    ' Read after the update, so the line is aged on the invoice's remaining
                    ' balance and its own due date. This holds even when nothing was applied.
                    UnPaid = Val(pbsset.Fields("UnPaid").Value & "")
                    Duedate = pbsset.Fields("DueDate").Value & ""

                End If

                ' Dates become month counts (year*12+month), so the gap ignores the day. With the
                ' server in month 3 of year Y (12Y+3) and a due date in month 12 of year Y-1
                ' (12Y), the gap is 3, giving "N".
                DateDue = (Year(Duedate) * 12) + Month(Duedate)
                DateCurr = (Year(PbsDateDT) * 12) + Month(PbsDateDT)
                ' "F" remains only when the due month is after the server month. A gap of 4 or
                ' more first sets "N" and then "O".
                Prd = "F"

                If DateDue = DateCurr Then Prd = "C"
                If DateDue = DateCurr - 1 Then Prd = "T"
                If DateDue = DateCurr - 2 Then Prd = "S"
                If DateDue <= DateCurr - 3 Then Prd = "N"
                If DateDue <= DateCurr - 4 Then Prd = "O"

                'Apply the last transactions amount:
                If Prd = "C" Then
                    Current = Current + UnPaid
                    Updcur = Updcur + ApplyAgst
                End If
                If Prd = "T" Then
                    Thirty = Thirty + UnPaid
                    UpdThirty = UpdThirty + ApplyAgst
                End If
                If Prd = "S" Then
                    Sixty = Sixty + UnPaid
                    UpdSixty = UpdSixty + ApplyAgst
                End If
                ' "O" lines are counted in Ninety as well as NinetyPlus, so Ninety holds
                ' everything three or more months old.
                If Prd = "N" Or Prd = "O" Then
                    Ninety = Ninety + UnPaid
                    UpdNinety = UpdNinety + ApplyAgst
                End If

                If Prd = "O" Then NinetyPlus = NinetyPlus + UnPaid

                ' Future lines keep their balance apart, but any amount applied to them counts as
                ' current in Apply0.
                If Prd = "F" Then
                    Future = Future + UnPaid
                    Updcur = Updcur + ApplyAgst
                End If


            Next ln

            ' The customer must exist. A missing code fails the receipt and triggers rollback.
            CustSet.Seek("=", CustCode)
            If CustSet.NoMatch Then Throw New Exception("ErrorUpdate No Matching Customer Code: " & CustCode)

            'Update Customer Aged Totals
            If EditRec(CustSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

            ' The buckets are assigned, not added, so the customer's aged totals become exactly
            ' the sums over the stkO rows sent.
            CustSet.Fields("Current").Value = Current
            CustSet.Fields("ThirtyDays").Value = Thirty
            CustSet.Fields("SixtyDays").Value = Sixty
            CustSet.Fields("NinetyDays").Value = Ninety
            ' Splits the 90+ group. ActualNinetyDays is the three-month part only, and 120Days is
            ' the four-months-or-older part.
            CustSet.Fields("ActualNinetyDays").Value = Ninety - NinetyPlus
            CustSet.Fields("120Days").Value = NinetyPlus
            ' Total excludes Future. NinetyPlus is already inside Ninety, so it is not added
            ' again.
            CustSet.Fields("Total").Value = Current + Thirty + Sixty + Ninety
            CustSet.Fields("Future").Value = Future
            CustSet.Fields("LastPdDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            CustSet.Fields("LastPdAmt").Value = Val(getO(pbsO, 1, "Received")) + Val(getO(pbsO, 1, "Discount"))

            ' Only cash received is added to month-to-date and year-to-date receipts. Discount is
            ' left out, unlike LastPdAmt above.
            CustSet.Fields("RecMtd").Value = Val(CustSet.Fields("RecMtd").Value & "") + Val(getO(pbsO, 1, "Received"))
            CustSet.Fields("RecYtd").Value = Val(CustSet.Fields("RecYtd").Value & "") + Val(getO(pbsO, 1, "Received"))
            ' Bank details are replaced only when supplied, and are cut to each field's defined
            ' size so the update cannot overflow the column.
            If Trim(getO(pbsO, 1, "Bank")) > "" Then CustSet.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), CustSet.Fields("Bank").Size)
            If Trim(getO(pbsO, 1, "Branch")) > "" Then CustSet.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), CustSet.Fields("Branch").Size)
            If Trim(getO(pbsO, 1, "BSBNo")) > "" Then CustSet.Fields("BSBNo").Value = Left(Trim(getO(pbsO, 1, "BSBNo")), CustSet.Fields("BSBNo").Size)
            If Trim(getO(pbsO, 1, "AcctNo")) > "" Then CustSet.Fields("AcctNo").Value = Left(Trim(getO(pbsO, 1, "AcctNo")), CustSet.Fields("AcctNo").Size)
            If Trim(getO(pbsO, 1, "Drawer")) > "" Then CustSet.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), CustSet.Fields("Drawer").Size)
            CustSet.Fields("LastModified").Value = PbsDate

            CustSet.Fields("BatchNo").Value = recBatchNo

            If UpdateRec(CustSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

            Yr = Year(DueDateDT)
            Mth = Month(DueDateDT)

            ' The CustGrph key is customer, year and month of the receipt's due date. A missing
            ' month row is added with its key fields before RcptVal is accumulated.
            CGrphSet.Seek("=", CustCode, Yr, Mth)
            If Not CGrphSet.NoMatch Then
                If EditRec(CGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            Else
                AddNewRec(CGrphSet)
                CGrphSet.Fields("CustCode").Value = CustCode
                CGrphSet.Fields("Year").Value = Yr
                CGrphSet.Fields("Month").Value = Mth
            End If

            CGrphSet.Fields("RcptVal").Value = Val(CGrphSet.Fields("RcptVal").Value & "") + Val(getO(pbsO, 1, "Received"))
            If UpdateRec(CGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)


            ' Write new Transaction from this Cash Receipt ***

            If AddNewRec(pbsset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

            If Trim(getO(pbsO, 1, "CustCode")) > "" Then pbsset.Fields("CustCode").Value = Trim(getO(pbsO, 1, "CustCode"))
            If Trim(getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)

            pbsset.Fields("Received").Value = Val(getO(pbsO, 1, "Received"))
            pbsset.Fields("Discount").Value = Val(getO(pbsO, 1, "Discount"))

            If Trim(getO(pbsO, 1, "Reference")) > "" Then pbsset.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), pbsset.Fields("Reference").Size)
            If Trim(getO(pbsO, 1, "Drawer")) > "" Then pbsset.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), pbsset.Fields("Drawer").Size)
            If Trim(getO(pbsO, 1, "Bank")) > "" Then pbsset.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), pbsset.Fields("Bank").Size)
            If Trim(getO(pbsO, 1, "Branch")) > "" Then pbsset.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), pbsset.Fields("Branch").Size)
            If Trim(getO(pbsO, 1, "BSBNo")) > "000" Then pbsset.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "BSBNo")), pbsset.Fields("Bank").Size)
            If Trim(getO(pbsO, 1, "AcctNo")) > "000" Then pbsset.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "AcctNo")), pbsset.Fields("Branch").Size)
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then pbsset.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), pbsset.Fields("BatchID").Size)

            If Pbsinfoset.Fields("ReceiptSM").Value = True Then
                ' The salesman is the SPList text up to the position of " -". For example, "AB -
                ' Name" gives position 3 and stores "AB ". Text without " -" gives position 0 and
                ' stores an empty string.
                Dim Chk As Integer = InStr(Trim(getO(pbsO, 1, "SPList")), " -")
                If Trim(getO(pbsO, 1, "SPList")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SPList")), Chk)
            End If

            pbsset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If CsgnIE > "" Then pbsset.Fields("Area").Value = CsgnIE
            pbsset.Fields("Date").Value = PbsDate
            pbsset.Fields("Pbstime").Value = Now()
            pbsset.Fields("Billto").Value = CustCode

            ' Str puts a leading space before a positive number and Trim removes it. Batch 57
            ' therefore gives "CR57".
            pbsset.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))

            PostingID = pbsset.Fields("Id").Value
            _TransactionID = pbsset.Fields("Id").Value

            pbsset.Fields("TrnType").Value = "CR"
            pbsset.Fields("Date").Value = PbsDate
            pbsset.Fields("Apply0").Value = Updcur
            pbsset.Fields("Apply30").Value = UpdThirty
            pbsset.Fields("Apply60").Value = UpdSixty
            pbsset.Fields("Apply90").Value = UpdNinety
            pbsset.Fields("BatchNo").Value = recBatchNo
            pbsset.Fields("PmtMethod").Value = Left(Trim(getO(pbsO, 1, "PmtType")), 1)

            pbsset.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            pbsset.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), pbsset.Fields("SalesMan").Size)
            ' Stamped with the shift after the one recorded in Info. Info's ShiftNo itself is not
            ' changed here.
            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)

            pbsset.Fields("Enteredfrom").Value = "CR"

            If Trim(getO(pbsO, 1, "BankAccount")) > "" Then pbsset.Fields("GLCtrl").Value = Trim(getO(pbsO, 1, "BankAccount"))
            ' For consignment setups, the customer control GL code is tailored by the customer's
            ' market area. Its GLDiv replaces the same number of trailing characters of
            ' GLInfo.CustCtrl.
            If CsgnYN Then

                If Trim(CustSet.Fields("MktCode").Value & "") > "" Then
                    Dim CSets As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
                    CSets.Index = "Area"
                    CSets.Seek("=", Trim(CustSet.Fields("MktCode").Value & ""))
                    If Not CSets.NoMatch Then
                        Dim CstmCtrl As String
                        Dim MktGLSubCtrl As String

                        CstmCtrl = Trim(GLInfoSet.Fields("CustCtrl").Value & "")
                        MktGLSubCtrl = Trim(CSets.Fields("GLDiv").Value & "")

                        ' For example, CustCtrl "1100" with GLDiv "05" overwrites two characters
                        ' from position 3, giving "1105". Control codes of three characters or
                        ' fewer are left unchanged.
                        If Len(MktGLSubCtrl) > 0 And Len(CstmCtrl) > 3 Then Mid(CstmCtrl, Len(CstmCtrl) - Len(MktGLSubCtrl) + 1, Len(MktGLSubCtrl)) = MktGLSubCtrl

                        ' The tailored code is used only if it exists in Gledger. Otherwise the CR
                        ' row keeps no GLCode from this step.
                        GLSet.Seek("=", CstmCtrl)
                        If Not GLSet.NoMatch Then
                            CstmCtrl = GLSet.Fields("GLCode").Value & ""
                            pbsset.Fields("GLCode").Value = CstmCtrl
                            pbsset.Fields("GLStatus").Value = "PBS"
                        End If

                    End If

                    CSets.Close()

                End If


            End If

            ' An allocation with nothing received is labelled "Apply" in place of any header
            ' Reference.
            If Apl = 0 Then pbsset.Fields("Reference").Value = "Apply"

            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then pbsset.Fields("GLStatus").Value = "PBS"

            If UpdateRec(pbsset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)


            ' Write new Stktrans form this Cash Receipt ***
            Dim ln1 As Integer

            ' Third pass, after the CR row exists: only UID 0 lines produce rows. A non-zero
            ' Amount makes a credit note, and zero makes a prepayment journal for the Apply
            ' amount.
            For ln1 = 1 To stkO.Length - 1

                If Val(getO(stkO, ln1, "UID")) = 0 Then

                    If Val(getO(stkO, ln1, "Amount")) <> 0 Then

                        'Write the Credit Note Transaction (IE File) 
                        If createCreditNote(Val(getO(stkO, ln1, "Amount")), Val(getO(stkO, ln1, "Apply"))) = False Then Throw New Exception(errorMessage)

                    Else
                        'Write the a prepayment Pbs Jnl transaction
                        If createPrePayJnl(Val(getO(stkO, ln1, "Apply"))) = False Then Throw New Exception(errorMessage)

                    End If
                Else
                    ' Dont process this value as it is an invoice receipt already processed

                End If

            Next ln1 'stkO

            Return True

        Catch ex As Exception

            errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes an "IE" credit note to PbsTrans, with a matching Stktrans line, for a new receipt
    ''' line. The amount is split into GST and net from the primary GST rate, and ApplyAmount is
    ''' recorded as already paid against it.
    ''' </summary>
    Function createCreditNote(ByVal CreditAmount As Double, ByVal ApplyAmount As Double) As Boolean

        Dim InvNo As String = ""

        Try

            CustSet.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            If CustSet.NoMatch Then Throw New Exception("ErrorUpdate No Matching Customer Code: " & Trim(getO(pbsO, 1, "CustCode")))

            ' Takes the next credit number and stores the incremented counter. The number includes
            ' the BusInfo prefix.
            InvNo = NextNumberSeriesDAO("C", -1)

            If AddNewRec(pbsset) = False Then Throw New Exception("Error AddNew Pbstrans Creating Credit Note " & errorMessage)

            pbsset.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), pbsset.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then pbsset.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "BillTo")), pbsset.Fields("BillTo").Size)

            If Trim(getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)
            pbsset.Fields("SalesMan").Value = Left("Disc", pbsset.Fields("SalesMan").Size)

            pbsset.Fields("Billto").Value = Trim(getO(pbsO, 1, "CustCode"))

            pbsset.Fields("ID").Value = "IE" & Trim(InvNo)

            PostingID = pbsset.Fields("Id").Value
            _TransactionID = pbsset.Fields("Id").Value

            pbsset.Fields("InvNo").Value = Trim(InvNo)
            pbsset.Fields("TrnType").Value = "IE"

            If Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "") > "" Then pbsset.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")

            pbsset.Fields("Date").Value = PbsDateDT
            pbsset.Fields("DueDate").Value = DueDateDT

            If Trim(getO(pbsO, 1, "CsgnIE")) > "" Then pbsset.Fields("Area").Value = getO(pbsO, 1, "CsgnIE")

            ' GST is the tax-inclusive fraction rate/(100+rate) of the credit. At 10% a credit of
            ' 110 gives 110/(110/10) = 10 GST and TaxG 100. Exempt customers put the whole amount
            ' in TaxF.
            If CustSet.Fields("GSTExempt").Value = False Then
                pbsset.Fields("GST").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                pbsset.Fields("SalesTax").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                pbsset.Fields("TaxF").Value = 0
                pbsset.Fields("TaxG").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            Else
                pbsset.Fields("GST").Value = 0
                pbsset.Fields("SalesTax").Value = 0
                pbsset.Fields("TaxF").Value = CreditAmount
                pbsset.Fields("TaxG").Value = 0
            End If

            pbsset.Fields("Parts").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            pbsset.Fields("SubTotal").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            pbsset.Fields("Total").Value = CreditAmount
            ' The credit's open balance is what was not applied. For example, Credit 110 and Apply
            ' 110 leave 0 unpaid.
            pbsset.Fields("Unpaid").Value = CreditAmount - ApplyAmount

            pbsset.Fields("PmtMethod").Value = 9
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then pbsset.Fields("Profit").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")

            pbsset.Fields("Paid").Value = ApplyAmount

            pbsset.Fields("TaxB").Value = 0
            pbsset.Fields("TaxC").Value = 0
            pbsset.Fields("TaxD").Value = 0
            pbsset.Fields("TaxE").Value = 0

            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)

            pbsset.Fields("Enteredfrom").Value = "CR"
            If CsgnIE > "" Then pbsset.Fields("Area").Value = CsgnIE
            pbsset.Fields("BatchNo").Value = recBatchNo

            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then pbsset.Fields("GLStatus").Value = "PBS"

            If UpdateRec(pbsset) = False Then Throw New Exception("Error Update Pbstrans Creating Credit Note " & errorMessage)

            ' Write new Stktrans
            If AddNewRec(StkSet) = False Then Throw New Exception("Error Addnew Stktrans Creating Credit Note " & errorMessage)

            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(getO(pbsO, 1, "CustCode"))
            StkSet.Fields("ID").Value = "IE" & Trim(InvNo)
            StkSet.Fields("InvNo").Value = Trim(InvNo)

            StkSet.Fields("TrnType").Value = "IE"
            StkSet.Fields("FromArea").Value = CsgnIE
            StkSet.Fields("EnteredFrom").Value = "CR"
            StkSet.Fields("Supp").Value = 1

            ' Price and Nett use the header Discount, not CreditAmount, as a negative ex-GST
            ' value. Discount 11 at 10% gives -11 + 1 = -10.
            StkSet.Fields("Price").Value = Val(getO(pbsO, 1, "Discount")) * -1 - Val(getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = Val(getO(pbsO, 1, "Discount")) * -1 - Val(getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Allowed"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)

            If UpdateRec(StkSet) = False Then Throw New Exception("Error Stktrans Creating Credit Note" & errorMessage)

            Return True

        Catch ex As Exception

            errorMessage = "!" & ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Records the Apply amount of a new line with no Amount as a "JN" prepayment journal in
    ''' PbsTrans. It has zero totals and a negative unpaid balance, and it uses the next Info
    ''' journal number.
    ''' </summary>
    Function createPrePayJnl(ByVal ApplyAmount As Double) As Boolean


        Try

            ' The journal counter is incremented and stored before the row is written, and the
            ' stored value becomes this row's JrnlNo.
            EditRec(Infoset)
            Infoset.Fields("JrnlNo").Value = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            Dim JrnlNo As Double = Val(Infoset.Fields("JrnlNo").Value & "")
            UpdateRec(Infoset)

            If AddNewRec(pbsset) = False Then Throw New Exception("Error Addnew Pbstrans Creating Prepayment " & errorMessage)

            pbsset.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), pbsset.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "CustCode")) > "" Then pbsset.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "CustCode")), pbsset.Fields("BillTo").Size)

            If Trim(getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)

            ' The ID and InvNo reuse the receipt's batch number, so the journal shares its number
            ' with the CR row, for example "JN57" beside "CR57".
            pbsset.Fields("ID").Value = "JN" & Trim(Str(recBatchNo))
            PostingID = pbsset.Fields("Id").Value
            _TransactionID = pbsset.Fields("Id").Value

            pbsset.Fields("InvNo").Value = recBatchNo
            pbsset.Fields("Reference").Value = "Prepay"
            pbsset.Fields("JrnlNo").Value = JrnlNo
            pbsset.Fields("TrnType").Value = "JN"
            pbsset.Fields("Date").Value = PbsDate
            pbsset.Fields("DueDate").Value = PbsDateDT
            pbsset.Fields("Area").Value = CsgnIE

            pbsset.Fields("GST").Value = 0
            pbsset.Fields("SalesTax").Value = 0
            pbsset.Fields("Parts").Value = 0
            pbsset.Fields("SubTotal").Value = 0
            pbsset.Fields("Total").Value = 0
            ' An Unpaid of minus the applied amount leaves a credit on the customer's account.
            ' With Apply 50, Unpaid is -50 and Paid is 50.
            pbsset.Fields("Unpaid").Value = ApplyAmount * -1
            pbsset.Fields("Paid").Value = ApplyAmount

            pbsset.Fields("TaxB").Value = 0
            pbsset.Fields("TaxC").Value = 0
            pbsset.Fields("TaxD").Value = 0
            pbsset.Fields("TaxE").Value = 0
            pbsset.Fields("TaxF").Value = 0
            pbsset.Fields("TaxG").Value = 0

            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)

            pbsset.Fields("Enteredfrom").Value = "CR"
            pbsset.Fields("BatchNo").Value = recBatchNo

            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
            End If

            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), pbsset.Fields("SalesMan").Size)

            If UpdateRec(pbsset) = False Then Throw New Exception("Error Update Pbstrans Creating Prepayment " & errorMessage)

            Return True

        Catch ex As Exception

            errorMessage = "!" & ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns the next receipt batch number and also stores it in recBatchNo. UpdateCounter -1
    ''' writes it back to its source, while any other value only peeks.
    ''' </summary>
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long

        recBatchNo = 0
        ' With a consignment area and CsgnInvoiceNumbers on, the counter comes from that area's
        ' row. Otherwise it comes from Info.Recbatchno.
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            csgnareaset.Seek("=", CsgnIE)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1

                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If
            Else
                ' An unknown consignment area yields batch 0 and updates nothing.
                recBatchNo = 0
            End If

        Else

            ' A missing or empty Recbatchno counts as 0 through Val, so the first batch is 1.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                UpdateRec(Infoset)
            End If

        End If

        Return recBatchNo

    End Function

    'New Invoice Number Series:
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        Dim Invno As Double

        ' Series are kept per consignment area when CsgnIE is set and CsgnInvoiceNumbers is on.
        ' Otherwise Info holds one shared set of counters.
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If QOI = "X" Then
                csgnareaset.Seek("=", CsgnIE)
            Else
                csgnareaset.Seek("=", CsgnIE)
            End If


            If Not csgnareaset.NoMatch Then

                If UpdateCounter = -1 Then

                    EditRec(csgnareaset)

                    If QOI = "I" Then
                        csgnareaset.Fields("InvoiceNo").Value = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                        Invno = Val(csgnareaset.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        csgnareaset.Fields("CreditNo").Value = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                        Invno = Val(csgnareaset.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        csgnareaset.Fields("TransferNo").Value = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                        Invno = Val(csgnareaset.Fields("TransferNo").Value & "")
                    End If

                    ' Saving a consignment number also writes the current recBatchNo into that
                    ' area's Batchno.
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)


                Else

                    If QOI = "I" Then
                        Invno = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If QOI = "C" Then
                        Invno = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                    End If
                    If QOI = "X" Then
                        Invno = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                    End If

                End If
            Else
                ' An unknown area gives number 0, so the result is just the prefix followed by
                ' "0".
                Invno = 0
            End If

        Else

            If UpdateCounter = -1 Then

                EditRec(Infoset)

                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    Invno = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    Invno = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    Invno = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                UpdateRec(Infoset)

            Else

                'Return Newbatch + 1 without updating AFile
                If QOI = "I" Then
                    Invno = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If QOI = "C" Then
                    Invno = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End If
                If QOI = "X" Then
                    Invno = Val(Infoset.Fields("TransferNo").Value & "") + 1
                End If

            End If

        End If

        ' Prefix "AB" and a credit counter moving from 41 to 42 give "AB42". Any QOI other than I,
        ' C or X yields the prefix with 0.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(Invno))

    End Function

    ''' <summary>
    ''' Returns the rate stored in PBSInfo for tax code A to H, or 0 for any other code. Under
    ''' Option Strict Off the Single rate becomes the returned String implicitly.
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String

        Dim TaxRt As Single = 0
        If Cde = "A" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then TaxRt = Val(Pbsinfoset.Fields("TaxRateH").Value)

        Return TaxRt

    End Function
End Class
