''' <summary>
''' Posts a batch of supplier invoice lines into DAO/Access tables as one database transaction. A
''' caller sets dbLocation and dxTransaction, then calls ProcessTransaction, which splits the
''' payload into a header row set (pbsO) and a line row set (stkO). It then runs
''' UpdateSupplierBIDAO, which opens the recordsets, checks the menu date against the server date
''' and starts the transaction. SupplierBIUpdate then ages and posts each line to the supplier
''' balances, the stats graph, PbsTrans and InvPmt, and the BusInfo posting counter is bumped before
''' the commit. Progress and errors are reported only through Status and its StatusChanged event,
''' and errors are prefixed with "!".
''' </summary>
Public Class UpdateSupplierBI

#Region "Status"
    ''' <summary>
    ''' Raised from the Status setter with the new text before _Status is stored, so a handler that
    ''' reads Status still sees the previous value.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Setting the same text twice raises the event only once; while _Status is still
            ' Nothing, assigning an empty string also raises nothing, because VB compares Nothing
            ' as "".
            If Not value = _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property
#End Region

#Region " Properties "
    Public Property dbLocation As String
    Public Property dxTransaction As String
    ''' <summary>
    ''' Assigned for every posted line, so after a run it holds the ID of the last PbsTrans row
    ''' written.
    ''' </summary>
    Public Property TransactionID As String
    ''' <summary>
    ''' Filled only after a run reaches BusInfo; it is the incremented LastPostingUID and stays
    ''' unchanged when posting fails before that step.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
#End Region

#Region "Declairations"
    Private _PostingUID As Double

    ''' <summary>
    ''' Row arrays split from dxTransaction: pbsO supplies header values read from row 1, and stkO
    ''' supplies one invoice line per row from index 1 onward.
    ''' </summary>
    Private pbsO() As String, stkO() As String
    Private DueDateDT As Date, PbsDateDT As Date
    Private CustomerDisc As String, CRefPrice As Double
    Private PrimaryGSTRate As Single
    Private CustomerEmail As String = ""
    Private dbPwd As String = "<db-password>", dbOpen As Boolean = False, DBEngine As New DAO.DBEngine
    Private Pbsdb As DAO.Database, Pbodb As DAO.Database, Infoset As DAO.Recordset, Pbsinfoset As DAO.Recordset, Businfoset As DAO.Recordset
    Private InvPmtSet As DAO.Recordset, SuppSet As DAO.Recordset, CashSet As DAO.Recordset, PbsSet As DAO.Recordset, SGrphSet As DAO.Recordset, GLInfoSet As DAO.Recordset, csgnareaset As DAO.Recordset
    ''' <summary>
    ''' DBBeginTrans is -1 only while a DAO transaction is open, which tells the error handler
    ''' whether Rollback is needed.
    ''' </summary>
    Private DBBeginTrans As Integer, Mth As Integer, Yr As Integer
    Private PbsDate As String, CsgnWH As String, CsgnGI As String, CsgnList As String, PBSUser As String, CsgnYN As Boolean
    ''' <summary>
    ''' Activated999 is read from BusInfo and decides which database holds PbsTrans and Stktrans.
    ''' </summary>
    Private recBatchNo, InvoiceNo As Double, PostingID As String, Activated999 As Boolean = False, trn999DB As String = ""
#End Region

    Public Sub ProcessTransaction()
        ' The working directory is captured so Finally can restore it, because the method switches
        ' to dbLocation to work there.
        Dim ts() As String, startCurDir As String = CurDir()

        Try
            Dim s As String = _dxTransaction
            ' ChDrive is also needed when dbLocation starts with a drive letter, since ChDir alone
            ' does not change the current drive.
            ChDir(dbLocation) : If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' An empty or Nothing payload compares as not greater than "" and only sets a status
            ' message.
            If s > "" Then
                ' Escape tokens in the payload are turned into the PBS separators before any
                ' split, so table, row and column boundaries all use the same characters.
                s = s.Replace("^", "&")
                s = s.Replace("~~", PBS.splitTables)
                s = s.Replace("~_", PBS.splitColumns)
                s = s.Replace("~|", PBS.splitRows)
                ' At least two tables are required; if ts(1) is missing, the index error is caught
                ' below and reported as a "!" status.
                ts = s.Split(PBS.splitTables)
                pbsO = ts(0).Split(PBS.splitRows)
                stkO = ts(1).Split(PBS.splitRows)
                UpdateSupplierBIDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        Finally
            If Mid(startCurDir, 2, 1) = ":" Then ChDrive(Mid(startCurDir, 1, 1))
            ChDir(startCurDir)
        End Try
    End Sub

    Private Sub UpdateSupplierBIDAO()
        Try
            ' Cleared before anything is opened, so a failure before BeginTrans never calls
            ' Rollback.
            DBBeginTrans = 0

            OpenRecordsets()
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            PBSUser = PBS.getO(pbsO, 1, "PbsUser")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Infoset.Fields("PbsDate").Value
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            PbsDateDT = Infoset.Fields("PbsDate").Value
            ' The check runs before BeginTrans, so a date mismatch aborts with nothing written.
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                If Not PbsDateDT = CDate(PBS.getO(pbsO, 1, "PbsDate")) Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & CDate(PBS.getO(pbsO, 1, "PbsDate")).ToString("dd/MMM/yyyy"))
                End If
            End If

            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Payment..."
            ' SupplierBIUpdate reports failure by returning False with PBS.errorMessage set, and
            ' it is turned into an exception here so the rollback path below runs.
            If Not SupplierBIUpdate() Then Throw New Exception("Error-Supplier Batch Invoice Update " & PBS.errorMessage)

            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' The counter is incremented inside the transaction, so a later failure rolls it back
            ' together with the posted lines.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' The flag is cleared before CommitTrans so that a failure in closing after the commit
            ' does not attempt a rollback.
            DBBeginTrans = 0 : DBEngine.CommitTrans(0)
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            Status = "Completed..."
        Catch ex As Exception
            ' Every write since BeginTrans is undone, including earlier lines of the batch and the
            ' batch number counter.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

#Region "Recordsets"
    Private Sub OpenRecordsets()
        ' Both databases are opened even when only PBS.Mdb is needed, and CloseRecordsets closes
        ' both.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"
        ' When 999 is activated, the transaction tables come from PBO.Mdb, and all other tables
        ' stay in PBS.Mdb.
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            CashSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            CashSet = Pbodb.OpenRecordset("Stktrans")
        End If
        SuppSet = Pbsdb.OpenRecordset("Supplier")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SGrphSet = Pbsdb.OpenRecordset("SuppGrph")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        ' DAO Seek on a table-type recordset needs a current Index; these indexes fix the key
        ' order used by every Seek in this class.
        csgnareaset.Index = "Area"
        CashSet.Index = "UID"
        PbsSet.Index = "ID"
        SuppSet.Index = "SuppCode"
        InvPmtSet.Index = "Reference"
        SGrphSet.Index = "SuppCode"
        ' Info, PBSInfo and BusInfo are read only from their first record, so the settings each
        ' one holds are expected in that row.
        Infoset.MoveFirst() : Pbsinfoset.MoveFirst() : Businfoset.MoveFirst()
    End Sub

    Private Function CloseRecordsets() As Boolean
        ' Returns whatever PBS.CloseAll reports, and the caller treats False as a failure with
        ' PBS.errorMessage.
        Return PBS.CloseAll(Infoset, Pbsinfoset, Businfoset, SuppSet, InvPmtSet, CashSet, SGrphSet, GLInfoSet, PbsSet, csgnareaset, Pbsdb, Pbodb)
    End Function

#End Region
    Private Function SupplierBIUpdate() As Boolean
        Dim stype, AccountType, TrnPeriod As String, amt, GSTamt, GPT, AmtSigned, Age1, Age2 As Double
        Try
            Dim suppcd As String = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            ' When no BillTo is given, the supplier code is used, so the balances and the stats
            ' then go to the same supplier record.
            Dim billto As String = If(Trim(PBS.getO(pbsO, 1, "BillTo")) > "", Trim(PBS.getO(pbsO, 1, "BillTo")), Trim(PBS.getO(pbsO, 1, "SuppCode")))

            ' One batch number is taken and stored per call, so every line in this batch shares
            ' the BatchNo and the "GI" ID.
            recBatchNo = NextBatchNo(-1) : PbsDateDT = Infoset.Fields("PBSDate").Value

            For t = 1 To stkO.Length - 1
                ' A line is skipped only when its amount is zero and it has no invoice number, so
                ' a zero-amount line with an invoice number is still posted.
                If Not Val(PBS.getO(stkO, t, "Amount")) = 0 Or Trim(PBS.getO(stkO, t, "InvNo")) > "" Then

                    If Val(PBS.getO(stkO, t, "UID")) = 0 Then
                        If PBS.AddNewRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    Else
                        ' A nonzero UID must exist in Stktrans, otherwise the whole batch fails
                        ' and is rolled back.
                        CashSet.Seek("=", Val(PBS.getO(stkO, t, "UID")))
                        If CashSet.NoMatch Then Throw New Exception("UID - " & Trim(PBS.getO(stkO, t, "UID")) & " Not Found.")
                    End If
                    SuppSet.Seek("=", suppcd) : If SuppSet.NoMatch Then Throw New Exception("Supplier - " & suppcd & " Not Found.")


                    ' DueDate overrides Date. A row with neither keeps DueDateDT from the previous
                    ' line or from an earlier call, because it is a class field.
                    If PBS.getO(stkO, t, "Date") > "" Then DueDateDT = PBS.getO(stkO, t, "Date")
                    If PBS.getO(stkO, t, "DueDate") > "" Then DueDateDT = PBS.getO(stkO, t, "DueDate")

                    amt = Val(PBS.getO(stkO, t, "Amount"))
                    GSTamt = PBS.Rounding(Val(PBS.getO(stkO, t, "GST")), 0.01)
                    ' GST is excluded from the purchase statistics but included in the balances;
                    ' for example, Amount 110 with GST 10 adds 100 to PurValMtd/Ytd and PurchVal,
                    ' and 110 to the aging buckets.
                    AmtSigned = amt - GSTamt
                    ' Months are counted as year*12+month. A due date in March 2024 gives 24291,
                    ' and April 2024 gives 24292, so Age1 = Age2-1 and the line ages as "T". A due
                    ' month after the posting month stays "F".
                    Age1 = (Year(DueDateDT) * 12 + Month(DueDateDT))
                    Age2 = (Year(PbsDateDT) * 12 + Month(PbsDateDT))

                    ' The later test wins: a due month four or more before posting first matches
                    ' "N" and then becomes "O", while exactly three months before stays "N". Any
                    ' due month after the posting month keeps "F".
                    stype = "F"
                    If Age1 = Age2 Then stype = "C"
                    If Age1 = Age2 - 1 Then stype = "T"
                    If Age1 = Age2 - 2 Then stype = "S"
                    If Age1 <= Age2 - 3 Then stype = "N"
                    If Age1 <= Age2 - 4 Then stype = "O"

                    ' ============
                    ' SUPPLIER INVOICE Update
                    ' ============

                    If Not PBS.EditRec(SuppSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    ' Month-to-date counts only lines due in the posting month, and year-to-date
                    ' counts every line except future ones; both go to the supplier, not to the
                    ' bill-to account.
                    If stype = "C" Then SuppSet.Fields("PurValMtd").Value = Val(SuppSet.Fields("PurValMtd").Value & "") + AmtSigned
                    If Not stype = "F" Then SuppSet.Fields("PurValYtd").Value = Val(SuppSet.Fields("PurValYtd").Value & "") + AmtSigned
                    If Not PBS.UpdateRec(SuppSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)

                    SuppSet.Seek("=", billto) : If SuppSet.NoMatch Then Throw New Exception("BillTo - " & billto & " Not Found.")
                    If Not PBS.EditRec(SuppSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    If stype = "C" Then SuppSet.Fields("Current").Value = Val(SuppSet.Fields("Current").Value & "") + amt
                    If stype = "T" Then SuppSet.Fields("ThirtyDays").Value = Val(SuppSet.Fields("ThirtyDays").Value & "") + amt
                    If stype = "S" Then SuppSet.Fields("SixtyDays").Value = Val(SuppSet.Fields("SixtyDays").Value & "") + amt
                    ' An "O" line is added to both NinetyDays and 120Days, so the 90-day bucket
                    ' includes the 120-day amount.
                    If stype = "N" Or stype = "O" Then SuppSet.Fields("NinetyDays").Value = Val(SuppSet.Fields("NinetyDays").Value & "") + amt
                    If stype = "O" Then SuppSet.Fields("120Days").Value = Val(SuppSet.Fields("120Days").Value & "") + amt
                    If stype = "F" Then SuppSet.Fields("Future").Value = Val(SuppSet.Fields("Future").Value & "") + amt
                    ' Total excludes Future, so it matches the sum of the current and overdue
                    ' buckets without 120Days counted twice.
                    If Not stype = "F" Then SuppSet.Fields("Total").Value = Val(SuppSet.Fields("Total").Value & "") + amt

                    ' GL aging is measured against GLDate instead of the posting date. It has no
                    ' 120-day bucket, so anything three or more months old goes to GL90Days. It is
                    ' skipped when GLDate is not a date.
                    If IsDate(GLInfoSet.Fields("GLDate").Value) Then
                        Dim GLDate As Date = GLInfoSet.Fields("GLDate").Value
                        Age1 = (Year(DueDateDT) * 12 + Month(DueDateDT))
                        Age2 = (Year(GLDate) * 12 + Month(GLDate))
                        stype = "F"
                        If Age1 = Age2 Then stype = "C"
                        If Age1 = Age2 - 1 Then stype = "T"
                        If Age1 = Age2 - 2 Then stype = "S"
                        If Age1 <= Age2 - 3 Then stype = "N"

                        If stype = "C" Then SuppSet.Fields("GLCurrent").Value = Val(SuppSet.Fields("GLCurrent").Value & "") + amt
                        If stype = "T" Then SuppSet.Fields("GL30Days").Value = Val(SuppSet.Fields("GL30Days").Value & "") + amt
                        If stype = "S" Then SuppSet.Fields("GL60Days").Value = Val(SuppSet.Fields("GL60Days").Value & "") + amt
                        If stype = "N" Then SuppSet.Fields("GL90Days").Value = Val(SuppSet.Fields("GL90Days").Value & "") + amt
                        If stype = "F" Then SuppSet.Fields("GLInvFuture").Value = Val(SuppSet.Fields("GLInvFuture").Value & "") + amt
                        If Not stype = "F" Then SuppSet.Fields("GLTotal").Value = Val(SuppSet.Fields("GLTotal").Value & "") + amt
                    End If

                    ' This one UpdateRec saves both the posting-date buckets and the GL buckets of
                    ' the bill-to record.
                    If Not PBS.UpdateRec(SuppSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    ' Updates to Stat Graph file
                    Yr = Year(DueDateDT) : Mth = Month(DueDateDT)
                    ' The stats are keyed by supplier and by the due date's year and month, not
                    ' the posting date; a missing row is created with its key fields before
                    ' PurchVal is added.
                    SGrphSet.Seek("=", suppcd, Yr, Mth)
                    If Not SGrphSet.NoMatch Then
                        If Not PBS.EditRec(SGrphSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    Else
                        If Not PBS.AddNewRec(SGrphSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                        SGrphSet.Fields("SuppCode").Value = suppcd
                        SGrphSet.Fields("Year").Value = Yr
                        SGrphSet.Fields("Month").Value = Mth
                    End If
                    SGrphSet.Fields("PurchVal").Value = Val(SGrphSet.Fields("PurchVal").Value & "") + AmtSigned
                    If Not PBS.UpdateRec(SGrphSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    ' ========================
                    ' SUPPLIER PBSTrans Updates
                    ' ========================
                    If Not PBS.AddNewRec(PbsSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    PbsSet.Fields("SuppCode").Value = suppcd
                    PbsSet.Fields("Billto").Value = billto

                    ' Name and address come from header row 1, so every line of the batch gets the
                    ' same values; Left cuts text to the column size so over-long input does not
                    ' make the update fail.
                    If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
                    If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
                    If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
                    If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)

                    PbsSet.Fields("Total").Value = amt
                    PbsSet.Fields("UnPaid").Value = amt
                    PbsSet.Fields("GST").Value = GSTamt
                    PbsSet.Fields("SubTotal").Value = amt - GSTamt
                    PbsSet.Fields("Paid").Value = 0
                    PbsSet.Fields("Freight").Value = 0

                    If Trim(PBS.getO(stkO, t, "Details")) > "" Then PbsSet.Fields("Message").Value = Left(Trim(PBS.getO(stkO, t, "Details")), PbsSet.Fields("Message").Size)
                    If Trim(PBS.getO(stkO, t, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Left(Trim(PBS.getO(stkO, t, "GLCode")), PbsSet.Fields("GLCode").Size)
                    If Trim(PBS.getO(stkO, t, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Left(Trim(PBS.getO(stkO, t, "InvNo")), PbsSet.Fields("InvNo").Size)
                    ' DueDate is stored as formatted text, while Date takes the Info PbsDate value
                    ' as read.
                    PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    PbsSet.Fields("Date").Value = PbsDate
                    PbsSet.Fields("Pbstime").Value = Now
                    ' All lines of one call get the same ID, for example "GI42" for batch 42.
                    PbsSet.Fields("ID").Value = "GI" & Trim(recBatchNo)
                    PostingID = PbsSet.Fields("Id").Value
                    _TransactionID = PbsSet.Fields("Id").Value
                    PbsSet.Fields("TrnType").Value = "GI"
                    PbsSet.Fields("BatchNo").Value = recBatchNo
                    PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                    PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                    If CsgnGI > "" Then PbsSet.Fields("Area").Value = CsgnGI
                    If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
                    PbsSet.Fields("Enteredfrom").Value = "BCI"
                    ' GLStatus is marked only when the GL link is turned on in Info.
                    If Infoset.Fields("GLYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"
                    If Not PBS.UpdateRec(PbsSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)

                    ' =========================
                    ' Supplier InvPmt Update
                    ' =========================

                    If Not PBS.AddNewRec(InvPmtSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT
                    InvPmtSet.Fields("ApplyDate").Value = DueDateDT
                    ' The reference joins the bill-to code and the invoice number, for example
                    ' "BIABC-123"; a line without an invoice number gets "BIABC-".
                    InvPmtSet.Fields("Reference").Value = "BI" & Trim(billto) & "-" & Trim(PBS.getO(stkO, t, "InvNo"))
                    InvPmtSet.Fields("Amount").Value = amt
                    If Trim(PBS.getO(stkO, t, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Trim(PBS.getO(stkO, t, "InvNo"))
                    InvPmtSet.Fields("GST").Value = GSTamt
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If Trim(PBS.getO(stkO, t, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim(PBS.getO(stkO, t, "GLCode"))
                    If Not PBS.UpdateRec(InvPmtSet) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)

                End If

            Next

            Return True
        Catch ex As Exception
            ' The exception is turned into a False result, and the caller rethrows it and rolls
            ' back every line already posted.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the next batch number and also stores it in recBatchNo; only UpdateCounter = -1
    ''' writes the counter back, and any other value just previews it.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        ' A consignment area's own counter is used when CsgnGI is set and BusInfo turns on
        ' per-area invoice numbers; VB's And evaluates both sides, so BusInfo must be open even
        ' when CsgnGI is empty.
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    If Not PBS.EditRec(csgnareaset) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    If Not PBS.UpdateRec(csgnareaset) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If
            Else
                ' An unknown consignment area gives batch 0, and no counter is changed.
                recBatchNo = 0
            End If
        Else
            ' Example: Recbatchno 41 gives 42, and with UpdateCounter = -1 it stores 42, so the
            ' next call gets 43.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If Not PBS.EditRec(Infoset) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If Not PBS.UpdateRec(Infoset) Then Throw New Exception("ErrorUpdate " & PBS.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Maps a tax code from A to H to that rate from the first PBSInfo record; any other code
    ''' returns 0. The Single is returned as text, and PBSInfo must already be open.
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        Dim v As Single = 0
        If Cde = "A" Then v = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then v = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then v = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then v = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then v = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then v = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then v = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then v = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return v
    End Function

End Class
