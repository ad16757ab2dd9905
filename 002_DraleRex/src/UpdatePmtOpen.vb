' Applies a supplier payment sent by a client to the PBS Access databases through DAO.
' ProcessTransaction unpacks the delimited text in dxTransaction into a header table (pbsO) and a
' line table (stkO). ProcessPmtOpen then opens the recordsets, checks the server date and looks
' for a repeated batch. It runs PmtOpenUpdate inside one DBEngine transaction, and PmtOpenUpdate
' applies each line to its invoice, writes InvPmt rows, rebuilds the supplier's aged balances and
' adds one SP posting, using createCreditNote and NextBatchNo along the way. These share
' class-level recordsets and header values, so OpenRecordsets must run before them. Results reach
' the caller only through Status and its StatusChanged event, with failures prefixed by "!".
Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports DAO
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.IO
Imports System.Data.OleDb


Public Class UpdatePmtOpen

#Region " Events from DLL to Form - Declared "
    ''' <summary>
    ''' Raised by the Status setter whenever the new text differs from the old one, so a form can
    ''' show steps such as "Updating Payment..." or an "!" error message.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
#End Region

#Region "Properties "

    Private _dbLocation As String
    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb; ProcessTransaction also makes it the current directory,
    ''' and the current drive when it starts with a letter and colon, for the length of a run.
    ''' </summary>
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Private _dxTransaction As String
    ''' <summary>
    ''' Raw payment text from the client; it must contain a table separator token so that both the
    ''' header table and the line table exist after splitting.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' VB treats a Nothing string as empty in this comparison, so a first assignment of ""
            ' raises no event, and setting the same text twice raises it only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _TransactionID As String
    ''' <summary>
    ''' Set once a payment posts to the ID of its SP row in PbsTrans, for example "SP12" for batch
    ''' 12; createCreditNote sets the same value.
    ''' </summary>
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Private _PostingUID As Double
    ''' <summary>
    ''' Receives the incremented LastPostingUID from BusInfo after the payment has been written
    ''' inside the transaction.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Header rows split on PBS.splitRows; every header value in this class is read from row 1
    ''' through PBS.getO.
    ''' </summary>
    Private pbsO() As String                                        ' Pbs
    ''' <summary>
    ''' PmtOpenUpdate walks indexes 1 to the last element, so element 0 is never applied as a
    ''' payment line.
    ''' </summary>
    Private stkO() As String                                        ' Pbs Lines


    ''' <summary>
    ''' Client payment date; it becomes TrnDate, LastPaid and the DueDate of the SP posting, and its
    ''' year and month key the SuppGrph row.
    ''' </summary>
    Dim DueDateDT As Date
    ''' <summary>
    ''' Current PBS shift date from Info; invoice due months are aged against it.
    ''' </summary>
    Dim PbsDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    ''' <summary>
    ''' Taken from PBSInfo TaxRateG; createCreditNote uses it to split GST out of a credit amount.
    ''' </summary>
    Dim PrimaryGSTRate As Single
    Dim CustomerEmail As String = ""

    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"                          ' Set Db Passwords
    Dim dbOpen As Boolean = False

    ' Put ADO Adn DAO Objects here
    Dim DBEngine As New DAO.DBEngine                                ' Workspace Engine 
    ''' <summary>
    ''' Pbsdb is PBS.Mdb and Pbodb is PBO.Mdb; PbsTrans is taken from Pbodb only when Activated999
    ''' is on.
    ''' </summary>
    Dim Pbsdb, Pbodb As DAO.Database                                        ' Used to Process Web Service Data
    Dim Infoset, Pbsinfoset, Businfoset, InvPmtSet As DAO.Recordset
    Dim SuppSet, CashSet, PbsSet, SGrphSet As DAO.Recordset
    Dim GLInfoSet As DAO.Recordset
    Dim csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Nonzero once BeginTrans has run, which tells the error path in ProcessPmtOpen to roll back;
    ''' it is cleared after CommitTrans.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth As Integer                                      ' Month
    Dim Yr As Integer                                       ' Year
    Dim PbsDate As String
    ''' <summary>
    ''' CsgnGI comes from the client header and selects the per-area batch counter in NextBatchNo;
    ''' CsgnWH is read from Info.
    ''' </summary>
    Dim CsgnWH, CsgnGI As String
    Dim CsgnList As String
    Dim PBSUser As String
    Dim CsgnYN As Boolean
    ''' <summary>
    ''' Batch number shared by every row written for one payment: InvPmt rows, updated invoices,
    ''' credit notes, the supplier record and the SP posting.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As Double
    Dim PostingID As String

    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets; when true, PbsTrans and the duplicate-check query both
    ''' use PBO.Mdb instead of PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""


    '************************************************************************
    Public Sub ProcessTransaction()
        ' Process Data Transfer
        ' 1. Validate Transaction
        ' 2. Do the transfer !!

        Dim xCurDir As String = CurDir()                        ' Get Current Dir

        ' Runs the whole payment and never throws to its caller: any failure is caught here or in
        ' ProcessPmtOpen and reported as Status text beginning with "!". The directory and drive
        ' are switched to dbLocation for the run and restored in Finally, even after an error.
        Try
            Dim dxT As String = _dxTransaction


            Dim dxParts() As String

            ChDir(dbLocation)
            ' A path such as D:\Data has ":" as its second character, so its first letter goes to
            ' ChDrive; a UNC path leaves the current drive alone.
            If Mid(dbLocation, 2, 1) = ":" Then                     ' Sets the primary Drive
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            ' Escape tokens in the client text are swapped for the PBS separators before
            ' splitting. Table 0 holds the payment header and table 1 its lines. Text without
            ' a table separator has no dxParts(1), throws, and ends as a "!" status.
            If dxT > "" Then
                dxT = dxT.Replace("^", "&")
                dxT = dxT.Replace("~~", PBS.splitTables)
                dxT = dxT.Replace("~_", PBS.splitColumns)
                dxT = dxT.Replace("~|", PBS.splitRows)
                dxParts = dxT.Split(PBS.splitTables)
                pbsO = dxParts(0).Split(PBS.splitRows)
                stkO = dxParts(1).Split(PBS.splitRows)                    ' Create the Sorted Stock Lines

                ' ProcessPmtOpen catches its own errors and sets Status, so this call returns
                ' normally even when the payment fails.
                ProcessPmtOpen()
            Else

                ' Empty input opens no database and writes nothing.
                Status = "Empty dxTransaction ..."


            End If

        Catch ex As Exception
            ' Mark Trans as Not Completed
            Status = "!" & ex.Message

        Finally
            ' Finished so reset to original Dir if it had changed !!  Important to do !!
            If Mid(xCurDir, 2, 1) = ":" Then                        ' Resets the primary Drive
                ChDrive(Mid(xCurDir, 1, 1))
            End If
            ChDir(xCurDir)                                          ' Go back to original Directory
        End Try

    End Sub
    '************************************************************************
    Private Sub ProcessPmtOpen()

        ' Uses Revised Data from Client to Syncronyse the Credit Customers File etc

        Try
            ' Order matters: recordsets are opened, header values loaded, and the date and
            ' duplicate checks run with no transaction open. Every write then happens between
            ' BeginTrans and CommitTrans, so a failure anywhere rolls all of it back, including
            ' the batch counter bump made by NextBatchNo.
            DBBeginTrans = 0

            OpenRecordsets()                                                    ' Open Relevent Recordsets ready

            'Set Critical Values
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")                ' Get Curent GI Area from SOH
            PBSUser = PBS.getO(pbsO, 1, "PbsUser")

            ' Get Critical Settings !!!
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            ' Kept as the raw Info value and written as the Date and LastModified of new rows.
            PbsDate = Infoset.Fields("PbsDate").Value                       ' Set PBS Date to current ShiftDate
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""           ' Is Consignment Mode ON 
            ' Val of an empty field gives 0, which leaves credit notes with a GST of 0.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")


            'Create Date time for Transactions
            DueDateDT = CDate(Trim(PBS.getO(pbsO, 1, "Date")))                ' Set Due Date

            PbsDateDT = CDate(Infoset.Fields("PBSDate").Value)                                ' Get PBS Date
            'Check Validity of Dates ...
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then                                          ' Get Pbs Date
                Dim clientPBSDateDT As Date = CDate(PBS.getO(pbsO, 1, "PbsDate"))                                        ' Get Pbs Date
                If PbsDateDT <> clientPBSDateDT Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & clientPBSDateDT.ToString("dd/MMM/yyyy"))
                End If
            End If

            Dim strC As String
            'Check to see if the Cash Receipt is Already Processed (Duplicate Transaction)
            strC = "Select top 1 SuppCode,PbsTime,BatchID from Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            ' Single quotes in the supplier code are doubled so the code stays one literal inside
            ' the Jet SQL text.
            strC &= "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'SP' order By UID Desc"
            ' Queries PBO.Mdb when Activated999 is set, the same file that PbsSet and CashSet
            ' write to.
            Dim tempSet As DAO.Recordset = If(Activated999, Pbodb, Pbsdb).OpenRecordset(strC, Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset

            ' A repeat is declared only when the client BatchID compares greater than "0" as text,
            ' so a blank or "0" skips the test, and it equals the BatchID stored on that latest
            ' posting. A payment on another date or with a new batch ID goes through.
            If tempSet.RecordCount > 0 Then
                If Trim(tempSet.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                    If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(tempSet.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                            Throw New Exception("Duplicate: This Supplier Payment has already processed so it was not updated again. If this continues to happen please advise Bluegum Systems...")
                        End If
                    End If

                End If

            End If
            'close recordset
            tempSet.Close()

            ' Open A DB Transaction
            DBEngine.BeginTrans()
            DBBeginTrans = True

            Status = "Updating Payment..."

            ' PmtOpenUpdate signals failure by returning False, with the text in PBS.errorMessage,
            ' instead of throwing; it is turned into an exception here so the rollback runs.
            If PmtOpenUpdate() = False Then                            ' Process Payment 
                Throw New Exception("Error-Payment Update " & PBS.errorMessage)
            End If

            ' Increment Last Posting UID
            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' The posting counter is raised inside the same transaction, so a rolled-back payment
            ' leaves it unchanged; for example 41 becomes 42 and PostingUID then reads 42.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."


            ' Finished in Process - end the Transaction
            DBEngine.CommitTrans()
            DBBeginTrans = False


            'Finished Completely - So Close the Recordsets
            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            Status = "Completed..."

        Catch ex As Exception
            ' Rollback runs only once BeginTrans has been reached; failures in the date or
            ' duplicate checks have nothing to undo.
            If DBBeginTrans = True Then
                DBEngine.Rollback()
            End If
            ' Its False result is ignored here so Status keeps the original error; if
            ' OpenRecordsets stopped partway, the close of an unopened recordset throws inside
            ' CloseRecordsets and is absorbed there.
            CloseRecordsets()                  ' Close Recordsets
            Status = "!" & ex.Message
        End Try
    End Sub

    '************************************************************************
    Private Sub OpenRecordsets()
        ' Both files open with the same password string; any failure here propagates to the
        ' handler in ProcessPmtOpen.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        Businfoset = Pbsdb.OpenRecordset("BusInfo", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        SuppSet = Pbsdb.OpenRecordset("Supplier", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        ' This flag decides which file PbsTrans comes from for both PbsSet and CashSet.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Activated999 = False Then
            ' Two independent recordsets on PbsTrans: CashSet is positioned on existing invoices
            ' by UID, and PbsSet adds new postings keyed by ID, so seeking one does not move the
            ' other.
            PbsSet = Pbsdb.OpenRecordset("PbsTrans", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
            CashSet = Pbsdb.OpenRecordset("PbsTrans", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset

        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
            CashSet = Pbodb.OpenRecordset("PbsTrans", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset

        End If
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        SGrphSet = Pbsdb.OpenRecordset("SuppGrph", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset

        ' bug 955 making empty GLCode after updating entire GLCoding
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo", Reflection.Missing.Value, Reflection.Missing.Value, Reflection.Missing.Value) ' Open Recordset


        'Set Indexs
        csgnareaset.Index = "Area"
        ' These indexes are what Seek uses: PmtOpenUpdate seeks CashSet by UID, SuppSet by
        ' supplier code and SGrphSet by code, year and month, and NextBatchNo seeks csgnareaset by
        ' area.
        CashSet.Index = "UID"
        PbsSet.Index = "ID"
        SuppSet.Index = "SuppCode"                       ' Index DB
        InvPmtSet.Index = "Reference"               ' Index DB
        SGrphSet.Index = "SuppCode"          ' Index DB

        ' Settings fields from Info, PBSInfo and BusInfo are read from the first record of each.
        Infoset.MoveFirst()                      ' Goto First record
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    '*************************************************************************
    Private Function CloseRecordsets() As Boolean
        ' Close recordsets properly
        Try

            ' Closes in sequence; the first failure skips every later close, including both
            ' databases, and returns False with the message in PBS.errorMessage.
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            SuppSet.Close()
            InvPmtSet.Close()
            CashSet.Close()
            SGrphSet.Close()
            GLInfoSet.Close()
            PbsSet.Close()
            csgnareaset.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    '************************************************************************
    Private Function PmtOpenUpdate() As Boolean
        ' Update the Amount Owed to Supplier

        Try
            ' Returns True on success; on any exception it stores the message in PBS.errorMessage
            ' and returns False, leaving rollback to ProcessPmtOpen.
            Dim SuppCode As String = Trim(PBS.getO(pbsO, 1, "SuppCode"))               ' Gets Supplier Code

            ' C totals gather the unpaid balance left per age bucket, Cap totals the amount
            ' applied per bucket, and G totals the unpaid balance aged against the GL date.
            Dim C0, C30, C60, C90, C120 As Double
            Dim CFuture As Double
            Dim Cap0, Cap30, Cap60, Cap90 As Double     ' Cash Applied for Line
            Dim G0, G30, G60, G90, GFuture As Double
            Dim Apply, ApplyDiscount, NewGST, TempAge As Double
            Dim TotalR As Double

            Dim ApplyAge As String

            Dim DiscountTotal As Double

            ' A fresh batch number comes from NextBatchNo(-1) below, and its counter increment is
            ' written inside the open transaction.
            C0 = 0
            C30 = 0
            C60 = 0
            C90 = 0
            CFuture = 0
            C120 = 0
            Cap0 = 0
            Cap30 = 0
            Cap60 = 0
            Cap90 = 0
            G0 = 0
            G30 = 0
            G60 = 0
            G90 = 0
            GFuture = 0


            '***** Get the batchNo etc
            ' Sets BatchNo And and Gets next InvoiceNo ...

            recBatchNo = NextBatchNo(-1)

            DiscountTotal = Val(PBS.getO(pbsO, 1, "Discount"))
            ' TotalR is Received plus Discount; when it is zero, each applied line is tagged
            ' Disputed "C" and no supplier totals, SuppGrph row or SP posting are written.
            TotalR = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))

            Dim PmtDateDT As Date = CDate(Infoset.Fields("PBSDate").Value)
            DueDateDT = CDate(Trim(PBS.getO(pbsO, 1, "Date")))                ' Set Due Date
            PbsDateDT = CDate(Infoset.Fields("PBSDate").Value)
            Dim Age1 As Double
            Dim Age2 As Double
            ' Every line is aged even when its Apply is 0, so its unpaid balance still counts
            ' toward the supplier's buckets.
            For K As Integer = 1 To stkO.Length - 1
                ' Get Correct Record
                If Val(PBS.getO(stkO, K, "UID")) = 0 Then                               ' Create New Invoice for Pre-paid
                    ' UID 0 means there is no invoice to apply against, so a GI credit note is
                    ' created for the line Amount and CashSet is positioned on it.
                    Dim CreditNoteUID As Double = createCreditNote(Val(PBS.getO(stkO, K, "Amount")))
                    CashSet.Seek("=", CreditNoteUID)

                Else


                    CashSet.Seek("=", Val(PBS.getO(stkO, K, "UID")))
                End If

                ' A UID with no match is accepted only for lines marked "Disc", which get a new
                ' credit note; any other miss aborts the whole payment.
                If CashSet.NoMatch Then                                 ' Check if its a GI Disc not entered 
                    If Trim(PBS.getO(stkO, K, "InvNo")) = "Disc" Then
                        Dim CreditNoteUID As Double = createCreditNote(Val(PBS.getO(stkO, K, "Amount")))
                        CashSet.Seek("=", CreditNoteUID)
                    Else
                        Throw New Exception("UID - " & Trim(PBS.getO(stkO, K, "UID")) & " Not Found.")
                    End If

                End If

                Apply = Val(PBS.getO(stkO, K, "Apply"))                ' Get Apply Amount
                'Case discount = amount
                If Apply = 0 Then
                    ' Do Nothing - so goto next line ............................
                Else
                    ' Update File
                    If PBS.EditRec(CashSet) = False Then            ' Start Edit
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If

                    ' Example: Total 110, Paid 20 and Apply 50 give Paid 70 and UnPaid 40.
                    CashSet.Fields("Paid").Value = Val(CashSet.Fields("Paid").Value & "") + Apply
                    CashSet.Fields("UnPaid").Value = Val(CashSet.Fields("Total").Value & "") - Val(CashSet.Fields("Paid").Value & "")

                    'case total amount - discount = Applyfromclient
                    If TotalR <> 0 Then
                        ' Payment details are stamped only for a real payment; Reference and Note1
                        ' are cut to the column width and left untouched when blank.
                        CashSet.Fields("LastPaid").Value = DueDateDT.ToString("dd/MMM/yyyy")             ' Set LMD
                        CashSet.Fields("LastPDAmt").Value = Apply        ' Set Amount Paid
                        If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then       ' Update Cheque # if not blank
                            CashSet.Fields("ChequeNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), CashSet.Fields("ChequeNo").Size)
                        End If
                        ' PmtBatch ties this invoice to the batch of the payment that paid it.
                        CashSet.Fields("PmtBatch").Value = recBatchNo
                        If Trim(PBS.getO(pbsO, 1, "Note1")) > "" Then       ' Update Note if not blank
                            CashSet.Fields("Note1").Value = Left(Trim(PBS.getO(pbsO, 1, "Note1")), CashSet.Fields("Note1").Size)
                        End If
                    Else
                        ' Apply Tag as C (Credit disputed)
                        CashSet.Fields("Disputed").Value = "C"

                    End If
                    ' Example: Received 90 and Discount 10 give TotalR 100; a line applying 40
                    ' gets 10 * 40 / 100 = 4 added to its Discount.
                    If DiscountTotal <> 0 And TotalR <> 0 Then
                        ApplyDiscount = DiscountTotal * (Apply / TotalR)
                        CashSet.Fields("Discount").Value = Val(CashSet.Fields("Discount").Value & "") + ApplyDiscount

                    End If

                    ' Create New InvPmt Transaction if there is a Payment...
                    If PBS.AddNewRec(InvPmtSet) = False Then        ' Start Edit
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                    ' One InvPmt row records each nonzero application, dated with the client date
                    ' and linked to the batch, invoice number and GL code.
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")              ' Get Last copy of date of invoice so appropriately date the InvPmt recrords...
                    Dim tempDate As Date = CashSet.Fields("DueDate").Value
                    InvPmtSet.Fields("ApplyDate").Value = tempDate.ToString("dd/MMM/yyyy")        ' Store Aging / Application of which currency is being applied to
                    InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))              ' Get SupplierCode
                    ' Reference gets an "SP" prefix, for example cheque 5531 stored as SP5531,
                    ' while ChequeNo below holds the bare text.
                    InvPmtSet.Fields("Reference").Value = "SP" & Trim(PBS.getO(pbsO, 1, "Reference"))
                    If (Val(CashSet.Fields("Total").Value & "") <> 0) Then
                        ' GST is taken pro rata: an invoice with Total 110, GST 10 and Apply 55
                        ' gives 5; a zero Total gives 0 instead of dividing by zero.
                        NewGST = ((Val(CashSet.Fields("GST").Value & "") * Apply) / Val(CashSet.Fields("Total").Value & ""))
                    Else
                        NewGST = 0
                    End If
                    InvPmtSet.Fields("Amount").Value = Apply
                    If Trim(CashSet.Fields("InvNo").Value & "") > "" Then
                        InvPmtSet.Fields("Invno").Value = Trim(CashSet.Fields("InvNo").Value & "")
                    End If
                    InvPmtSet.Fields("GST").Value = NewGST                ' Get GL Value for Bank...
                    If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then       ' Update Cheque # if not blank
                        InvPmtSet.Fields("ChequeNo").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
                    End If
                    InvPmtSet.Fields("Batch").Value = recBatchNo        ' Save Batch Number
                    If Trim(CashSet.Fields("GLCode").Value & "") > "" Then
                        InvPmtSet.Fields("GLCode").Value = Trim(CashSet.Fields("GLCode").Value & "")      ' Set up GLCode for Transaction
                    End If

                    ' The InvPmt row is saved before the invoice; both sit inside the caller's
                    ' transaction, so a later failure undoes both.
                    If PBS.UpdateRec(InvPmtSet) = False Then       ' Save Record
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                    ' end record
                    If PBS.UpdateRec(CashSet) = False Then
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                End If

                TempAge = Val(CashSet.Fields("UnPaid").Value & "")                  ' Get Unpaid Amount for 
                Dim DueDate As Date = CDate(CashSet.Fields("DueDate").Value & "")
                ' Months counted from year zero, so the gap between Age2 and Age1 is the age in
                ' calendar months whatever the day: a due month index of 123 against a PBS month
                ' index of 125 is two months old.
                Age1 = ((DueDate.Year * 12) + DueDate.Month)
                Age2 = ((PbsDateDT.Year * 12) + PbsDateDT.Month)
                ApplyAge = "F"

                ' The tests run in order and later ones overwrite: one month back is T, two is S,
                ' three or more is N, and four or more ends as O; a due month after the PBS month
                ' stays F.
                If Age1 = Age2 Then ApplyAge = "C"
                If Age1 = Age2 - 1 Then ApplyAge = "T"
                If Age1 = Age2 - 2 Then ApplyAge = "S"
                If Age1 <= Age2 - 3 Then ApplyAge = "N"
                If Age1 <= Age2 - 4 Then ApplyAge = "O"
                ' Put age on Closing Balance for Calcs
                If ApplyAge = "C" Then
                    C0 = C0 + TempAge
                    Cap0 = Cap0 + Apply
                End If
                If ApplyAge = "T" Then
                    C30 = C30 + TempAge
                    Cap30 = Cap30 + Apply
                End If
                If ApplyAge = "S" Then
                    C60 = C60 + TempAge
                    Cap60 = Cap60 + Apply
                End If
                If ApplyAge = "N" Or ApplyAge = "O" Then
                    C90 = C90 + TempAge
                    Cap90 = Cap90 + Apply
                End If
                If ApplyAge = "O" Then
                    C120 = C120 + TempAge
                End If
                If ApplyAge = "F" Then
                    CFuture = CFuture + TempAge
                    Cap0 = Cap0 + Apply
                End If
                ' Get G/L CashBox
                If Infoset.Fields("GLYN").Value = True Then
                    ' GLInfoSet is not moved before this read, so GLDate comes from the record it
                    ' sits on after opening.
                    Dim GLDate As Date = GLInfoSet.Fields("GLDate").Value
                    Age2 = ((GLDate.Year * 12) + GLDate.Month)
                    ApplyAge = "F"
                    If Age1 = Age2 Then ApplyAge = "C"
                    If Age1 = Age2 - 1 Then ApplyAge = "T"
                    If Age1 = Age2 - 2 Then ApplyAge = "S"
                    If Age1 <= Age2 - 3 Then ApplyAge = "N"
                    If ApplyAge = "C" Then
                        G0 = G0 + TempAge
                    End If
                    If ApplyAge = "T" Then
                        G30 = G30 + TempAge
                    End If
                    If ApplyAge = "S" Then
                        G60 = G60 + TempAge
                    End If
                    If ApplyAge = "N" Then
                        G90 = G90 + TempAge
                    End If
                    If ApplyAge = "F" Then
                        GFuture = GFuture + TempAge
                    End If
                End If      ' End of GL Part
                CashSet.MoveNext()
            Next K
            ' Update Fields only if Received Amount is not Zero...
            If TotalR <> 0 Then
                SuppSet.Seek("=", SuppCode)
                If SuppSet.NoMatch Then                                 ' Check if its a NEW Supplier !
                    Throw New Exception("ErrorUpdate No Matching Supplier Code: " & SuppCode)
                End If
                If PBS.EditRec(SuppSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

                ' These overwrite the stored aged balances with sums over this payment's lines
                ' instead of adjusting them; Total leaves out CFuture, and C120 is already inside
                ' C90.
                SuppSet.Fields("Current").Value = C0
                SuppSet.Fields("ThirtyDays").Value = C30
                SuppSet.Fields("SixtyDays").Value = C60
                SuppSet.Fields("NinetyDays").Value = C90
                ' Currency Analysis
                SuppSet.Fields("Total").Value = C0 + C30 + C60 + C90
                SuppSet.Fields("120Days").Value = C120
                SuppSet.Fields("Future").Value = CFuture
                ' G/L Analysis
                SuppSet.Fields("GLCurrent").Value = G0
                SuppSet.Fields("GL30Days").Value = G30
                SuppSet.Fields("GL60Days").Value = G60
                SuppSet.Fields("GL90Days").Value = G90
                SuppSet.Fields("GLTotal").Value = G0 + G30 + G60 + G90
                SuppSet.Fields("GLInvFuture").Value = GFuture
                ' YTD Info
                If Val(PBS.getO(pbsO, 1, "Received")) > 0 Then
                    SuppSet.Fields("LastPdDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then
                        SuppSet.Fields("LastChqNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), SuppSet.Fields("LastChqNo").Size)
                    End If
                    SuppSet.Fields("LastPdAmt").Value = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))
                End If
                SuppSet.Fields("PaidMtd").Value = Val((SuppSet.Fields("PaidMtd").Value) & "") + Val(PBS.getO(pbsO, 1, "Received"))
                SuppSet.Fields("PaidYtd").Value = Val((SuppSet.Fields("PaidYtd").Value) & "") + Val(PBS.getO(pbsO, 1, "Received"))
                SuppSet.Fields("LastModified").Value = PbsDate

                SuppSet.Fields("BatchNo").Value = recBatchNo

                If PBS.UpdateRec(SuppSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

                Yr = Year(DueDateDT)                                    ' Get Year from ShiftDate
                Mth = Month(DueDateDT)
                ' SuppGrph holds one row per supplier and year and month of the payment date; a
                ' missing row is created with its key fields, and PaidVal is added to either way.
                SGrphSet.Seek("=", SuppCode, Yr, Mth)                     ' Seek Supplier Code and other Key fields
                If SGrphSet.NoMatch Then                                 ' Check if its a NEW record !
                    If PBS.AddNewRec(SGrphSet) = False Then
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                    SGrphSet.Fields("SuppCode").Value = SuppCode
                    SGrphSet.Fields("Year").Value = Yr
                    SGrphSet.Fields("Month").Value = Mth
                Else                                                    ' Record Exists so edit !
                    If PBS.EditRec(SGrphSet) = False Then
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                End If
                ' Common for Both Edit & Add
                SGrphSet.Fields("PaidVal").Value = Val((SGrphSet.Fields("PaidVal").Value) & "") + Val(PBS.getO(pbsO, 1, "Received"))
                If PBS.UpdateRec(SGrphSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

                'Add or Update the PbsTrans 'PbsSet' recordset

                If PBS.AddNewRec(PbsSet) = False Then                                                   ' Add new record to Pbstrans DB
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If
                ' One SP row sums up the payment: header details, amounts applied per age bucket,
                ' batch, bank and GL links.
                PbsSet.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))              ' Get SupplierCode
                If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then                                    ' Update Name 
                    PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then                                    ' Update Address1 
                    PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then                                    ' Update Address2 
                    PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then                                    ' Update Address3 
                    PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
                End If
                ' Received and Discount are stored as sent; together they made TotalR.
                PbsSet.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received")) ' Update Amount Received
                PbsSet.Fields("Discount").Value = Val(PBS.getO(pbsO, 1, "Discount")) ' Update Discount Allowed
                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then       ' Update Cheque # if not blank
                    PbsSet.Fields("ChequeNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("ChequeNo").Size)
                End If


                If Trim(PBS.getO(pbsO, 1, "Note1")) > "" Then       ' Update Note if not blank
                    PbsSet.Fields("Note1").Value = Left(Trim(PBS.getO(pbsO, 1, "Note1")), PbsSet.Fields("Note1").Size)
                End If

                If Pbsinfoset.Fields("ReceiptSM").Value = True Then       ' Is Receipt By S/M ?
                    Dim spPos As Integer
                    ' SalesMan keeps SPList up to the space before " -": for "AB - Name", InStr
                    ' gives 3 and Left keeps "AB "; with no " -" the position is 0 and an empty
                    ' string is stored.
                    spPos = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -")
                    If Trim(PBS.getO(pbsO, 1, "SPList")) > "" Then                                    ' Update S/M 
                        PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SPList")), spPos)
                    End If
                End If

                PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")              ' Set Due Date
                If CsgnGI > "" Then
                    PbsSet.Fields("Area").Value = CsgnGI
                End If
                PbsSet.Fields("Date").Value = PbsDate
                PbsSet.Fields("Pbstime").Value = Now
                PbsSet.Fields("Billto").Value = SuppCode
                ' Add the Batch Number to create Unique ID
                PbsSet.Fields("ID").Value = "SP" & Trim(Str(recBatchNo))
                PostingID = PbsSet.Fields("Id").Value
                _TransactionID = PbsSet.Fields("Id").Value
                PbsSet.Fields("TrnType").Value = "SP"                           ' This is a credit transaction !
                PbsSet.Fields("Date").Value = PbsDate                           ' Make Trn same as PBS Date
                ' Apply0 includes amounts applied to future-dated invoices, as gathered in the F
                ' case above.
                PbsSet.Fields("Apply0").Value = Cap0                              ' Stamp Trn with Aging Info
                PbsSet.Fields("Apply30").Value = Cap30
                PbsSet.Fields("Apply60").Value = Cap60
                PbsSet.Fields("Apply90").Value = Cap90
                PbsSet.Fields("BatchNo").Value = recBatchNo                                  ' Save Batch Number
                PbsSet.Fields("PmtBatch").Value = recBatchNo
                PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                If Trim(PBS.getO(pbsO, 1, "BankAccount")) > "" Then                                    ' Update Bank Account
                    PbsSet.Fields("GLCtrl").Value = Trim(PBS.getO(pbsO, 1, "BankAccount"))
                End If
                ' Mapping the Bankdetails for Presented tick by the client
                If Trim(SuppSet.Fields("BSBNo").Value & "") > "" Then
                    PbsSet.Fields("Bank").Value = Left(SuppSet.Fields("BSBNo").Value & "", PbsSet.Fields("Bank").Size)
                End If
                If Trim(SuppSet.Fields("AcctNo").Value & "") > "" Then
                    PbsSet.Fields("Branch").Value = Left(SuppSet.Fields("AcctNo").Value & "", PbsSet.Fields("Branch").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then
                    PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
                End If
                ' A Presented value of 1 sets GLPresented True; other numbers set it False.
                If Trim(PBS.getO(pbsO, 1, "Presented")) = 1 Then
                    PbsSet.Fields("GLPresented").Value = True
                Else
                    PbsSet.Fields("GLPresented").Value = False
                End If
                ' Repeats the CsgnGI area set above from the same header value, so Area ends as
                ' the trimmed client value when one is sent.
                If Trim(PBS.getO(pbsO, 1, "CsgnGI")) > "" Then
                    PbsSet.Fields("Area").Value = Trim(PBS.getO(pbsO, 1, "CsgnGI"))
                End If
                PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                ' ShiftNo is the Info value plus one, for example 7 becomes 8; Info itself is not
                ' changed here.
                PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1            ' Add One to ShiftNo
                If PBSUser > "" Then
                    PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
                End If
                PbsSet.Fields("Enteredfrom").Value = "SP"      ' M = Multipart G = Normal S = Stock
                If TotalR = 0 Then
                    PbsSet.Fields("Reference").Value = "Apply"
                End If
                'Refer to Bug Number 885
                If Infoset.Fields("GLYN").Value = True Then
                    PbsSet.Fields("GLStatus").Value = "PBS"
                End If
                If PBS.UpdateRec(PbsSet) = False Then      ' Update Database
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If
            End If
            Return True                                    ' All Sucessful 
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    '************************************************************************************
    '  Create Credit Notes for Pre-Pays or total Discounts given....
    '
    Function createCreditNote(ByVal CreditAmount As Double) As String
        ' CreditAmount is GST Credit Total.
        Dim RefNo As Double = 0
        ' Adds a GI row to PbsTrans through PbsSet for a line with no usable invoice and returns
        ' its UID as text, so PmtOpenUpdate can Seek it on CashSet.
        Dim Cuid As String = 0                      ' Pass back the Credit Note UID

        PBS.AddNewRec(PbsSet)
        PbsSet.Fields("SuppCode").Value = Left(Trim(PBS.getO(pbsO, 1, "SuppCode")), PbsSet.Fields("SuppCode").Size)              ' Get SupplierCode
        If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then                                    ' Update BillTo
            PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
        End If
        If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then                                    ' Update Name
            PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
        End If
        If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then                                    ' Update Address1
            PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
        End If
        If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then                                    ' Update Address2
            PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
        End If
        If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then                                    ' Update Address3
            PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
        End If
        PbsSet.Fields("SalesMan").Value = Left("Disc", PbsSet.Fields("SalesMan").Size)           ' Update S/M Code
        PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
        ' Bug 242
        If CreditAmount <> 0 Then
            ' A nonzero amount makes a "Disc" credit with ID GIDisc; a zero amount makes a
            ' "PrePay" one with ID GIPrePay.
            PbsSet.Fields("ID").Value = "GIDisc"
            PbsSet.Fields("InvNo").Value = "Disc"
        Else
            PbsSet.Fields("ID").Value = "GIPrePay"
            PbsSet.Fields("InvNo").Value = "PrePay"
        End If
        ' Uses the same batch number that the SP posting will carry.
        PostingID = "SP" & Trim(Str(recBatchNo))
        _TransactionID = "SP" & Trim(Str(recBatchNo))
        PbsSet.Fields("TrnType").Value = "GI"             ' This is a credit transaction !
        PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")        ' find Discount Control Account
        PbsSet.Fields("Date").Value = PbsDateDT
        PbsSet.Fields("DueDate").Value = DueDateDT
        PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnIE")
        ' GST is extracted from a GST-inclusive amount: at rate 10, 110 / ((100 + 10) / 10) = 110
        ' / 11 = 10, leaving Parts, SubTotal and TaxG at 100. A zero rate divides by zero in
        ' floating point and yields a GST of 0.
        PbsSet.Fields("GST").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
        PbsSet.Fields("SalesTax").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
        PbsSet.Fields("Parts").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
        PbsSet.Fields("SubTotal").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
        PbsSet.Fields("Total").Value = CreditAmount
        ' Total and Unpaid start at the full credit with Paid 0, so the Apply step in
        ' PmtOpenUpdate then lowers Unpaid like on any invoice.
        PbsSet.Fields("Unpaid").Value = CreditAmount
        PbsSet.Fields("PmtMethod").Value = 9
        If Businfoset.Fields("DiscountReducesProfit").Value = True Then
            PbsSet.Fields("Profit").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
        End If
        PbsSet.Fields("Paid").Value = 0
        PbsSet.Fields("TaxB").Value = 0
        PbsSet.Fields("TaxC").Value = 0
        PbsSet.Fields("TaxD").Value = 0
        PbsSet.Fields("TaxE").Value = 0
        PbsSet.Fields("TaxF").Value = 0
        PbsSet.Fields("TaxG").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
        PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1            ' Add One to ShiftNo
        If PBSUser > "" Then
            PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
        End If
        PbsSet.Fields("Enteredfrom").Value = "SP"      ' M = Multipart G = Normal S = Stock

        ' Overwrites the CsgnIE area set above, so the stored Area is CsgnGI.
        PbsSet.Fields("Area").Value = CsgnGI                   ' Get GI Area from SOH - WARNING !!!!!! 
        PbsSet.Fields("BatchNo").Value = recBatchNo                                  ' Save Batch Number
        If (Pbsinfoset.Fields("GLSalesYN").Value = True) And (Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then            ' Is Integrated to G/L 
            PbsSet.Fields("GLStatus").Value = "PBS"
        End If

        'Return the Invoice Value....
        Cuid = Val(PbsSet.Fields("UID").Value & "")
        PBS.UpdateRec(PbsSet)
        createCreditNote = Cuid
    End Function
    '************************************************************************
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        ' Use Passed UpdatCounter = -1 to increment the Batchnumber
        ' Use Any other Number to peek next number
        ' Get Next BatchNo....
        ' This code still uses Areas to index batch numbers.

        recBatchNo = 0
        ' With a GI area and per-area numbering on, the counter lives in that CsgnArea row;
        ' otherwise it lives in Info.Recbatchno. Passing -1 stores the new value and any other
        ' argument only returns it: a stored 57 returns 58 and, with -1, writes 58. An unknown
        ' area returns 0 and writes nothing, and recBatchNo is set as a side effect in every case.
        If (CsgnGI > "") And (Businfoset.Fields("CsgnInvoiceNumbers").Value = True) Then

            csgnareaset.Seek("=", CsgnGI)
            If csgnareaset.NoMatch = False Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                End If
            Else
                recBatchNo = 0
            End If

        Else
            ' get Next Batch Number
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            End If
        End If
        NextBatchNo = recBatchNo
    End Function

    '************************************************************************
    Function Taxpc(ByVal Cde As String) As String
        ' Maps a tax code from A to H to its rate in PBSInfo and returns it as text; any other
        ' code returns "0".
        Dim TaxRate As Single = 0
        If Cde = "A" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateA").Value)
        End If
        If Cde = "B" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateB").Value)
        End If
        If Cde = "C" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateC").Value)
        End If
        If Cde = "D" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateD").Value)
        End If
        If Cde = "E" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateE").Value)
        End If
        If Cde = "F" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateF").Value)
        End If
        If Cde = "G" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
        End If
        If Cde = "H" Then
            TaxRate = Val(Pbsinfoset.Fields("TaxRateH").Value)
        End If
        Return CStr(TaxRate)
    End Function


End Class
