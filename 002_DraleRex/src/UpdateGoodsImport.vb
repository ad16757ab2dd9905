' Posts one goods-in delivery from a supplier into Access databases through DAO. The caller sets
' dbLocation and the encoded dxTransaction, calls ProcessTransaction, and follows progress through
' Status and its StatusChanged event. ProcessTransaction decodes the string into a header table
' (pbsO) and a line table (stkO). PostTransaction then opens PBS.Mdb and PBO.Mdb, rejects a date
' mismatch or an already-posted batch, and runs InfoUpdate, StkUpdate, Pbsupdate and SuppUpdate
' inside one engine transaction before it raises the posting counter. The step functions share
' state through class fields such as open recordsets, recBatchNo and consignment settings. Each
' step reports failure by returning False with errorMessage set, and PostTransaction turns that
' into a rollback and a Status text that starts with "!".
Imports DAO
Imports DraleRex.PBS

''' <summary>
''' All state for a run lives in instance fields: the recordsets, the decoded rows and the batch
''' number. An instance therefore handles one ProcessTransaction call at a time. dbLocation and
''' dxTransaction are the inputs. TransactionID and PostingUID carry the new GI id and the new
''' BusInfo LastPostingUID back to the caller once a run succeeds.
''' </summary>
Public Class UpdateGoodsImport

    ''' <summary>
    ''' Raised only from the Status setter, with the new text. Progress messages are plain text, and
    ''' failures start with "!" followed by the exception message.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String) 'Event declaration
    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb. OpenRecordsets builds both file paths from it, and
    ''' ProcessTransaction makes it the working directory and drive for the whole run.
    ''' </summary>
    Dim _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Encoded transaction as received. "~~" separates the two tables, "~_" separates columns, "~|"
    ''' separates rows and "^" stands for "&amp;". ProcessTransaction decodes a local copy, so this
    ''' value is never changed.
    ''' </summary>
    Dim _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Dim _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires only when the text changes. VB compares Nothing as equal to "", so
            ' setting "" on a new instance raises nothing. PostTransaction sets "Finalising Update
            ' ..." twice in a row, and only the first of those raises the event.
            If value <> _Status Then RaiseEvent StatusChanged(value) 'Raise the event
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' Pbsupdate sets this to the new PbsTrans Id, for example "GI42" for batch 42. A run that
    ''' fails before Pbsupdate leaves the previous value in place.
    ''' </summary>
    Dim _TransactionID As String 'passed to GL for reference
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property


    ''' <summary>
    ''' Filled in PostTransaction with BusInfo.LastPostingUID after that counter is increased,
    ''' inside the same transaction as the posting.
    ''' </summary>
    Dim _PostingUID As Double ' For GL Use
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing is set up here. dbLocation and dxTransaction must be assigned before
    ''' ProcessTransaction is called.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Entry point. Every exception from decoding and posting is caught here or in PostTransaction,
    ''' so the outcome is read from Status and not from an exception.
    ''' </summary>
    Public Sub ProcessTransaction()
        ' The caller's directory and drive are put back at the end, whether or not the run
        ' throws.
        Dim startCurDir As String = CurDir()
        Try

            ' The decoding below works on this local copy, so the dxTransaction property keeps the
            ' caller's encoded text.
            Dim dxT As String = _dxTransaction
            Dim Tables() As String

            ' The working directory is set first and the drive second. For dbLocation = "D:\Data",
            ' ChDir sets D:'s current folder and ChDrive("D") then makes D: the current drive. A
            ' UNC path has no ":" in position 2, so only ChDir runs.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            ' An empty or Nothing string is not greater than "", so nothing is posted and Status
            ' reports the empty input.
            If dxT > "" Then
                ' "^" is the transport form of "&". The three two-character tokens are then
                ' swapped for the PBS separator strings, so the Split calls below can cut on them.
                dxT = dxT.Replace("^", "&")
                dxT = dxT.Replace("~~", PBS.splitTables) 'Name 2 tables
                dxT = dxT.Replace("~_", PBS.splitColumns)
                dxT = dxT.Replace("~|", PBS.splitRows)
                ' Tables(0) holds the header table and Tables(1) the stock lines. Input with no
                ' table separator makes Tables(1) fail with an index error, which the Catch below
                ' turns into a "!" status.
                Tables = dxT.Split(PBS.splitTables) 'Split the transaction into seprate tables
                ' The header values are read later only from row 1 of pbsO, and the loops over
                ' stkO start at row 1, so row 0 of each table is never posted.
                pbsO = Tables(0).Split(PBS.splitRows)       'Split the PBSTrans table into it's rows (array(s)) 
                stkO = Tables(1).Split(PBS.splitRows)
                ' PostTransaction catches its own errors and sets Status itself. The Catch below
                ' therefore sees only decoding errors and errors from the directory changes.
                PostTransaction() 'ProcessTransaction
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' The "!" prefix is how callers and StatusChanged listeners tell a failure from a
            ' progress message.
            Status = "!" & ex.Message
        Finally
            ' The drive is restored before the folder. ChDir on a path on another drive would
            ' otherwise change only that drive's folder and leave the current drive where
            ' dbLocation put it.
            If Mid(startCurDir, 2, 1) = ":" Then ChDrive(Mid(startCurDir, 1, 1))
            ChDir(startCurDir)
        End Try
    End Sub

    '*******************************************************************************************
    '*************** DB handling stuff *********************************************************
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    ''' <summary>
    ''' Header rows from the first decoded table. Every step reads its values through getO(pbsO, 1,
    ''' name).
    ''' </summary>
    Dim pbsO() As String
    ''' <summary>
    ''' Stock line rows from the second decoded table. StkUpdate and MatchOrders walk rows 1 to
    ''' Length - 1, one delivered part per row.
    ''' </summary>
    Dim stkO() As String


    'now the old code from here

    Dim dbPwd As String = "<database-password>" 'Database Password
    Dim dbOpen As Boolean = False


    ''' <summary>
    ''' Both databases are opened through this engine. BeginTrans, CommitTrans and Rollback on
    ''' DBEngine act on its default workspace, so changes in PBS.Mdb and PBO.Mdb commit or roll back
    ''' together.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine 'New Engine
    ''' <summary>
    ''' Pbsdb is PBS.Mdb and Pbodb is PBO.Mdb, both opened by OpenRecordsets and closed last by
    ''' CloseRecordsets.
    ''' </summary>
    Dim Pbsdb As Database
    Dim Pbodb As Database
    'For PBS recordsets
    Dim Infoset As Recordset
    ''' <summary>
    ''' Infoset, Pbsinfoset and Businfoset are settings tables. OpenRecordsets moves each to its
    ''' first record, and every flag and counter read from them comes from that row.
    ''' </summary>
    Dim Pbsinfoset As Recordset
    Dim Businfoset As Recordset
    Dim Prodset As Recordset
    Dim PGrphSet As Recordset
    Dim CsgnGrphSet As Recordset
    ''' <summary>
    ''' GIStkSet receives one StkTrans line per delivered row and PbsSet receives the single
    ''' PbsTrans header. OpenRecordsets opens both in PBO.Mdb when Activated999 is set and in
    ''' PBS.Mdb otherwise.
    ''' </summary>
    Dim GIStkSet As Recordset
    Dim PbsSet As Recordset
    ''' <summary>
    ''' PbsTrans in PBO.Mdb, used by Pbsupdate to delete the sales order header with Id "SO" plus
    ''' the order number.
    ''' </summary>
    Dim PboSet As Recordset
    Dim Suppset As Recordset
    Dim SGrphset As Recordset
    Dim Altset As Recordset
    Dim CsgnSet As Recordset
    Dim InvPmtSet As Recordset
    Dim SOInvSet As Recordset
    ''' <summary>
    ''' StkTrans in PBO.Mdb, indexed on UID so SOReduce can reach the exact order line that
    ''' MatchOrders stored in a stock row.
    ''' </summary>
    Dim StkOrderSet As Recordset
    Dim GLInfoset As Recordset
    Dim GLSet As Recordset
    Dim GLTrnset As Recordset
    Dim GLGrphset As Recordset
    Dim GLTypeSet As Recordset
    ''' <summary>
    ''' CsgnArea indexed on Area. getInStkQtyDAO reads each area's Exclude flag from it when it
    ''' totals stock.
    ''' </summary>
    Dim csgnAreaSet As Recordset
    ''' <summary>
    ''' Set to -1 only between BeginTrans and CommitTrans. The Catch in PostTransaction rolls back
    ''' only while it is -1.
    ''' </summary>
    Dim DBBeginTrans As Integer

    ''' <summary>
    ''' Mth and Yr are shared scratch fields. SuppUpdate and StkUpdate both set them from the due
    ''' date just before they seek a graph row.
    ''' </summary>
    Dim Mth As Integer, Yr As Integer, PbsDate As String
    ''' <summary>
    ''' CsgnWH is the warehouse area from Info. CsgnGI, CsgnList and Recall come from the header
    ''' row, and StkUpdate receives stock into the area named by CsgnList.
    ''' </summary>
    Dim CsgnWH As String
    Dim CsgnGI As String
    Dim CsgnList As String
    Dim Recall As String
    Dim PBSUSer As String
    ''' <summary>
    ''' BackOrders is read from the header. 0 means any remaining order quantity is cleared on
    ''' receipt, and other values keep the remainder on order.
    ''' </summary>
    Dim DelDocket As Integer, KitMfg As Integer, GITfr As Integer, BackOrders As Integer
    ''' <summary>
    ''' CsgnYN is the Info.CsgnYn setting. It decides whether stock is kept per consignment area in
    ''' ProdCsgn or only on Product.
    ''' </summary>
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    Dim rc As Boolean
    ''' <summary>
    ''' Batch number of this posting, set once by InfoUpdate through NextBatchNo. It is stamped on
    ''' every row written and forms the "GI" Id.
    ''' </summary>
    Dim recBatchNo As Double
    Dim PostingID As String
    Dim PbsDateDT As Date
    Dim DueDateDT As Date


    ''' <summary>
    ''' Activated999 is read from BusInfo in OpenRecordsets. trn999DB names the matching file for
    ''' the duplicate check query, so both point at the same database.
    ''' </summary>
    Dim Activated999 As Boolean = False 'Enable if using SaaS Sales Invoice
    Dim trn999DB As String = "" 'PBO or PBS depending if activated


    ''' <summary>
    ''' Runs the whole posting. The reads and checks come first, then the four update steps in one
    ''' transaction, then the posting counter. Any failure rolls back only what ran after
    ''' BeginTrans, closes the recordsets and leaves the message in Status.
    ''' </summary>
    Private Sub PostTransaction()
        Try
            ' Cleared first so that a failure in OpenRecordsets or in the checks below never calls
            ' Rollback when no transaction was started.
            DBBeginTrans = 0

            ' Opened outside the transaction. A failure here, or in any check before BeginTrans,
            ' still reaches the Catch, which closes whatever it can.
            OpenRecordsets()

            ' Header values are copied into fields once here, so StkUpdate, Pbsupdate and the
            ' helpers all see the same consignment and back order settings.
            CsgnList = getO(pbsO, 1, "CsgnList")
            Recall = getO(pbsO, 1, "Recall")
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            CsgnGI = Trim(getO(pbsO, 1, "CsgnGI"))

            ' Appending "" turns a Null field into "" before Trim, so a missing CsgnWH or PbsDate
            ' gives an empty string instead of an error.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' The text of the field is converted to Boolean. "True" and "False" convert, while a
            ' Null field becomes "" and throws a cast error, which stops the run before any write.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PbsDateDT = Infoset.Fields("PbsDate").Value
            ' The header DueDate text is converted with the current culture's date rules. The
            ' duplicate check below uses this value.
            DueDateDT = getO(pbsO, 1, "DueDate")

            '***************** Recall check ****************************************************************
            If IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim TransDate As Date = getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> TransDate Then Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & TransDate.ToString("dd/MMM/yyyy"))
            End If
            '***********************************************************************************************
            '*************** Has the GI been posted  TransactionID = "GI" & Sale ...*************************
            Dim strPBSTrans As String = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " & trn999DB & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            ' The supplier code has its single quotes doubled to keep the SQL literal intact. The
            ' date literal uses a month name, so Jet cannot confuse day and month. The IN clause
            ' names the database file without a folder, so it is found through the working
            ' directory that ProcessTransaction set to dbLocation.
            strPBSTrans = strPBSTrans & "and SuppCode ='" & Replace(getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'GI' order By UID Desc"

            ' Only the most recent GI for this supplier and due date is fetched, because of TOP 1
            ' and the descending UID order.
            Dim rsPblTrans As Recordset = Pbsdb.OpenRecordset(strPBSTrans)
            ' A delivery counts as a duplicate only when that latest GI has the same supplier and
            ' the same non-empty BatchID. A BatchID that is empty or "0" is never compared,
            ' because the string test > "0" fails.
            If rsPblTrans.RecordCount > 0 Then
                If Trim(rsPblTrans.Fields("SuppCode").Value & "") = Trim(getO(pbsO, 1, "SuppCode")) Then
                    If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(rsPblTrans.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                            Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Northwind Systems...")
                        End If
                    End If
                End If
            End If
            rsPblTrans.Close()


            '******************* Do The Updating ***********************************************
            '1. Start DB Update routine - Double Entry  *******************************************
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Info..."
            ' Must run first. It fixes recBatchNo, which StkUpdate, Pbsupdate and SuppUpdate all
            ' stamp on their rows and use in the "GI" Id.
            If Not InfoUpdate() Then Throw New Exception("Error-InfoUpdate " & errorMessage) 'update Recbatchno 

            Status = "Updating Products..."
            ' Receives every stock line: product and consignment quantities and costs, order
            ' lines, graphs, alternate supplier history and the StkTrans GI lines.
            If Not StkUpdate() Then Throw New Exception("Error-StkUpdate " & errorMessage) 'Update Product, Consignment, AltSupp and grphs and SO

            Status = "Updating Transaction..." 'IV and Stock Ledger
            ' Writes the PbsTrans header and sets TransactionID. It throws when the supplier is
            ' missing, so SuppUpdate later always finds the supplier.
            If Not Pbsupdate() Then Throw New Exception("Error-PbsUpdate " & errorMessage)

            Status = "Updating Supplier..."
            ' Adds the delivery to the supplier totals, the aged balances and the supplier graph.
            If Not SuppUpdate() Then Throw New Exception("Error-SuppUpdate " & errorMessage) 'Update Supplier, Grphs
            '*******************Set Last Posting UID For GL Check ******************************************
            '3.Set Finalising  Control Numbers  Last Posting.....
            Status = "Finalising Update ..."
            ' LastPostingUID is raised by one inside the transaction. For example 117 becomes 118,
            ' and PostingUID then reports 118 to the caller.
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)


            Status = "Finalising Update ..."

            ' 5. Commit the double entry Transaction and Commit...
            ' DBBeginTrans is set back to 0 only after this call. So a failure in CommitTrans
            ' triggers Rollback, and one in CloseRecordsets after it does not.
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            '*********************************************************************************
            'Double Enrty Ends 
            '*********************************************************************************
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            ' Only work done after BeginTrans is undone. Recordsets opened beforehand need no
            ' rollback.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' The close result is ignored here so that Status keeps the original error message
            ' instead of a later close error.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens both databases and every table-type recordset the steps use, then sets each index that
    ''' a later Seek depends on. It has no Try, so an open error goes straight to PostTransaction's
    ''' handler.
    ''' </summary>
    Private Sub OpenRecordsets()

        ' The two False arguments open the file shared and writable. The password goes in the
        ' connect string.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)


        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        ' Single-row settings tables, moved to their first record at the end of this method.
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        '*****************

        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")

        csgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        ' Seek on a table-type recordset needs Index set first. The names set here must match the
        ' key columns each Seek passes, such as Part plus Area for ProdCsgn.
        csgnAreaSet.Index = "Area"


        'Select Database for GI
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If


        If Activated999 = False Then  'Do as normal
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            'Open 999 PBSTrans and STKTrans Save in same DB as used for order
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")

        End If


        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")

        ' Order data always comes from PBO.Mdb, whichever database receives the GI rows.
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        ' StkOrderSet is keyed by UID for SOReduce, and SOInvSet by supplier, order number and
        ' part for StkUpdate.
        StkOrderSet.Index = "UID"
        SOInvSet.Index = "SOPart"

        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"

        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part" 'pbs
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        InvPmtSet.Index = "Reference"

        ' Fields read from these three tables always come from this first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        '*******************************************************************************************************
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"

        '**********************************************************************************************
    End Sub

    ''' <summary>
    ''' Closes every recordset, then both databases. The first failure stops the sequence, keeps its
    ''' message in errorMessage and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()

            Prodset.Close()
            PbsSet.Close()
            GIStkSet.Close()
            Suppset.Close()

            PGrphSet.Close()
            CsgnSet.Close()
            CsgnGrphSet.Close()

            SGrphset.Close()
            Altset.Close()

            csgnAreaSet.Close()

            StkOrderSet.Close()

            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()

            PboSet.Close()
            InvPmtSet.Close()
            SOInvSet.Close()


            ' The databases are closed last, after all their recordsets.
            Pbsdb.Close()
            Pbodb.Close()

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the next batch number with the counter written back (-1). This keeps the batch number
    ''' inside the posting transaction, so a rollback also undoes it.
    ''' </summary>
    Private Function InfoUpdate() As Boolean
        Try
            recBatchNo = NextBatchNo(-1) 'Update the Server Batch no
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the supplier for this delivery. The FOB totals always change. When GLImportGI is
    ''' set, the aged balances and purchase values of the bill-to account change, and so do the GL
    ''' aged balances when Info.GLYN is set. A supplier that is not found makes the function return
    ''' True with nothing changed.
    ''' </summary>
    Public Function SuppUpdate() As Boolean
        Try
            ' The amount owed is negative here. With a Total of 1000, Duty 50 and Freight 20,
            ' Total becomes -1070, and that value is added to whichever age bucket applies below.
            Dim Total As Double = -Val(getO(pbsO, 1, "Total")) - Val(getO(pbsO, 1, "Duty")) - Val(getO(pbsO, 1, "AgentCost")) - Val(getO(pbsO, 1, "Insurance")) - Val(getO(pbsO, 1, "Freight"))
            Dim SuppCode As String = getO(pbsO, 1, "SuppCode")

            Suppset.Seek("=", SuppCode)

            If Not Suppset.NoMatch Then

                If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                ' FOB month-to-date and year-to-date go on the delivering supplier's own record,
                ' even when a bill-to account exists.
                Suppset.Fields("FOBValMtd").Value = Val(Suppset.Fields("FOBValMtd").Value & "") + Val(getO(pbsO, 1, "FOBTotal"))
                Suppset.Fields("FOBValYtd").Value = Val(Suppset.Fields("FOBValYtd").Value & "") + Val(getO(pbsO, 1, "FOBTotal"))
                Suppset.Fields("LastModified").Value = PbsDate
                Suppset.Fields("BatchNo").Value = recBatchNo

                If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                ' ******************* GLImportGi will release this transaction to link into the users existing system ***********

                If Pbsinfoset.Fields("GLImportGI").Value = True Then
                    ' When the supplier has a Billto code, the Seek moves Suppset to that account,
                    ' so balances gather on the consolidated account. The FOB update above stays
                    ' on the delivering supplier.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        'GL Supp will update from the Separate Account Consolidated bill to Account
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SuppCode)
                    End If

                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' Months are counted as year times 12 plus month, taken from positions 7 to 10
                    ' and 4 to 5 of a dd/mm/yyyy text. Differences then work across a year end:
                    ' December of one year and January of the next differ by exactly 1.
                    Dim DueMth As Long = (Val(Mid(getO(pbsO, 1, "DueDate"), 7, 4)) * 12 + Val(Mid(getO(pbsO, 1, "DueDate"), 4, 2))) '
                    Dim CurrMth As Long = (Val(Mid(PbsDate, 7, 4)) * 12 + Val(Mid(PbsDate, 4, 2))) 'Does not seem to work if current date is feb Sales are auto set in future

                    ' The age bucket comes from how many months the due month is behind the
                    ' business month: 0 is Current, 1 is ThirtyDays, 2 is SixtyDays and 3 or more
                    ' is NinetyDays. A due month later than the business month stays "F" (Future).
                    Dim SuppTyp As String = "F"
                    If DueMth = CurrMth Then SuppTyp = "C"
                    If DueMth = CurrMth - 1 Then SuppTyp = "T"
                    If DueMth = CurrMth - 2 Then SuppTyp = "S"
                    If DueMth <= CurrMth - 3 Then SuppTyp = "N"

                    ' Each amount goes to exactly one bucket. Total receives every bucket except
                    ' Future, so future-dated amounts stay out of the running balance.
                    If SuppTyp = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Total
                    If SuppTyp = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Total
                    If SuppTyp = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Total
                    If SuppTyp = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Total
                    If SuppTyp = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Total
                    If SuppTyp <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Total
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Total
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Total

                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo

                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)


                    ' A second aging pass for the GL balances. It uses the same due month but
                    ' measures it against GLInfo's GLDate, so the GL buckets can differ from the
                    ' ones above when the GL month differs from the business month.
                    If Infoset.Fields("GLYN").Value = True Then 'Only to Update a separate GL Supplier with Current 30 60 90 etc..

                        If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                        Dim strDueDateGL As String = getO(pbsO, 1, "DueDate")
                        DueMth = (Val(Mid(strDueDateGL, 7, 4)) * 12 + Val(Mid(strDueDateGL, 4, 2))) '
                        CurrMth = (Val(Mid(GLInfoset.Fields("GLDate").Value, 7, 4)) * 12 + Val(Mid(GLInfoset.Fields("GLDate").Value, 4, 2)))

                        SuppTyp = "F"
                        If DueMth = CurrMth Then SuppTyp = "C"
                        If DueMth = CurrMth - 1 Then SuppTyp = "T"
                        If DueMth = CurrMth - 2 Then SuppTyp = "S"
                        If DueMth <= CurrMth - 3 Then SuppTyp = "N"

                        If SuppTyp = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + Total
                        If SuppTyp = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + Total
                        If SuppTyp = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + Total
                        If SuppTyp = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + Total
                        If SuppTyp = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + Total
                        If SuppTyp <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + Total

                        If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    End If


                    '************************************ Reposition to Orig Supp *********************************************

                    Suppset.Seek("=", SuppCode)

                    '1    update supplier graphs
                    Yr = Val(Mid(getO(pbsO, 1, "DueDate"), 7, 4))
                    ' The supplier graph period is the due date's year and month, not the business
                    ' date's.
                    Mth = Val(Mid(getO(pbsO, 1, "DueDate"), 4, 2))
                    '1.1 Purchases Value by month graph
                    SGrphset.Seek("=", SuppCode, Yr, Mth)
                    ' One graph row per supplier, year and month. It is created on first use with
                    ' its key fields filled, and otherwise edited in place.
                    If Not SGrphset.NoMatch Then
                        If EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SuppCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchFOB").Value = Val(SGrphset.Fields("PurchFOB").Value & "") + Val(getO(pbsO, 1, "FOBTotal"))
                    ' PurchVal gets the negative amount owed only when GLImportGI is set. PurchFOB
                    ' always gets the FOB total.
                    If Pbsinfoset.Fields("GLImportGI").Value = True Then SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Total
                    If UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                End If

            End If

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the single PbsTrans header for the delivery with TrnType "GI" and Id "GI" plus the
    ''' batch number. It records the TransactionID and, for GL import, an InvPmt row. When Recall is
    ''' set it can also delete the sales order header.
    ''' </summary>
    Private Function Pbsupdate() As Boolean
        Try

            Dim SuppCode As String = getO(pbsO, 1, "SuppCode")
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))

            Dim Total As Double = Val(getO(pbsO, 1, "Total"))

            '*************************************
            Suppset.Seek("=", SuppCode)
            ' Checks that the supplier exists and positions Suppset on it. The phone, fax and
            ' account fields copied further down come from this record.
            If Suppset.NoMatch = True Then Throw New Exception("Error PbsUpdate Supplier: " & SuppCode & " not Found")
            '*************************************
            'SO Sale by Order delete SOs / clear them from back orders  If Bakorders in Sale in SetOrder or Receipt
            '*************************************************************************************************
            'Delete Sales Order if NOT in Use As Back Orders.....

            If Recall > "" And BackOrders = 0 Then
                ' When Recall is set and no back orders are kept, the order's "SO" header in PBO
                ' PbsTrans is deleted. An order number that is not found is left alone without
                ' error.
                If Trim(getO(pbsO, 1, "OrderNo")) > "" Then

                    ' PboSet's index is set only here, right before its only Seek.
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(getO(pbsO, 1, "OrderNo")))
                    If Not PboSet.NoMatch Then
                        If PBS.DeleteRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    End If
                End If
            End If
            '***************************************************************************************************

            If AddNewRec(PbsSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            PbsSet.Fields("SuppCode").Value = Trim(getO(pbsO, 1, "SuppCode"))

            ' Each text value is trimmed and cut to the column's defined Size with Mid, so long
            ' input never overflows the field. A blank input leaves the column at its default.
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Mid(Trim(getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Mid(Trim(getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)


            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Mid(Trim(getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Mid(Trim(getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Mid(Trim(getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Mid(Trim(getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(getO(pbsO, 1, "Reference")), 1, PbsSet.Fields("InvNo").Size)  ' Possibly the Invoice No

            If Trim(getO(pbsO, 1, "DueDate")) > "" Then PbsSet.Fields("DueDate").Value = getO(pbsO, 1, "DueDate")

            If Trim(getO(pbsO, 1, "Ship")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(getO(pbsO, 1, "Reference")), 1, PbsSet.Fields("InvNo").Size) 'Could Be in Reference
            If Trim(getO(pbsO, 1, "EnterBy")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(getO(pbsO, 1, "Reference")), 1, PbsSet.Fields("InvNo").Size)
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)


            PbsSet.Fields("ExRate").Value = Val(getO(pbsO, 1, "ExRate"))
            PbsSet.Fields("Duty").Value = Val(getO(pbsO, 1, "Duty"))
            PbsSet.Fields("AgentCost").Value = Val(getO(pbsO, 1, "AgentCost"))
            PbsSet.Fields("Insurance").Value = Val(getO(pbsO, 1, "Insurance"))
            PbsSet.Fields("Freight").Value = Val(getO(pbsO, 1, "Freight"))

            ' Str puts a leading space before positive numbers, so Trim is needed to get "GI42"
            ' and not "GI 42". The same Id is written to every GIStkSet line in StkUpdate.
            PbsSet.Fields("Id").Value = "GI" & Trim(Str(recBatchNo))
            ' **** For GL Rutine which looks at the BackOrders field to see if the Entire Delivery is Invoiced...

            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value ' To Pass on to GL

            ' *********************** Send Purchase to your GL System 
            PbsSet.Fields("TrnType").Value = "GI"

            '*** GL Support
            ' *********************** Update SGrph  GITrans ******************************

            If Pbsinfoset.Fields("GLImportGI").Value = True Then
                ' For GL import the delivery is recorded as unpaid, with the extra costs taken
                ' off. With Total 1000, Duty 50 and Freight 20, Unpaid, Total and SubTotal become
                ' 930, while the InvPmt Amount below keeps the full 1000.
                PbsSet.Fields("Unpaid").Value = Total - Val(getO(pbsO, 1, "Duty")) - Val(getO(pbsO, 1, "AgentCost")) - Val(getO(pbsO, 1, "Insurance")) - Val(getO(pbsO, 1, "Freight"))
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Total").Value = Total - Val(getO(pbsO, 1, "Duty")) - Val(getO(pbsO, 1, "AgentCost")) - Val(getO(pbsO, 1, "Insurance")) - Val(getO(pbsO, 1, "Freight"))
                PbsSet.Fields("SubTotal").Value = Total - Val(getO(pbsO, 1, "Duty")) - Val(getO(pbsO, 1, "AgentCost")) - Val(getO(pbsO, 1, "Insurance")) - Val(getO(pbsO, 1, "Freight"))

                '           New InvPmt
                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

                InvPmtSet.Fields("TrnDate").Value = getO(pbsO, 1, "DueDate")
                InvPmtSet.Fields("ApplyDate").Value = getO(pbsO, 1, "DueDate")

                InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "BillTo"))
                ' The InvPmt reference is "GI", then the supplier code, a dash and the header
                ' reference, cut to the column size.
                InvPmtSet.Fields("Reference").Value = Left(("GI" & SuppCode & "-" & Trim(getO(pbsO, 1, "Reference"))), InvPmtSet.Fields("Reference").Size) 'was InvNo 
                InvPmtSet.Fields("Amount").Value = Val(Total)
                If Trim(getO(pbsO, 1, "Reference")) > "" Then InvPmtSet.Fields("Invno").Value = Left(getO(pbsO, 1, "Reference"), InvPmtSet.Fields("InvNo").Size)
                InvPmtSet.Fields("GST").Value = 0
                InvPmtSet.Fields("Batch").Value = recBatchNo

                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            Else
                'DontPost in pbs
                PbsSet.Fields("Unpaid").Value = 0
                ' Without GL import the delivery is stored as already paid in full, with Unpaid 0
                ' and Paid equal to Total.
                PbsSet.Fields("Paid").Value = Val(Total)
                PbsSet.Fields("Total").Value = Val(Total)
                PbsSet.Fields("SubTotal").Value = Val(Total)

            End If

            ' Date is the business date from Info, DueDate is the delivery's own date, and Pbstime
            ' is the wall clock time of posting.
            PbsSet.Fields("Date").Value = PbsDate
            PbsSet.Fields("Pbstime").Value = Now()

            If Trim(getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("InvNo").Value = Left(getO(pbsO, 1, "Reference"), PbsSet.Fields("InvNo").Size)

            PbsSet.Fields("DueDate").Value = getO(pbsO, 1, "DueDate")

            ' Non-blank phone, fax and account of the supplier found at the top are copied into
            ' the DelAd1 to DelAd3 fields.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Suppset.Fields("Phone").Value & ""
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Suppset.Fields("Fax").Value & ""
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Suppset.Fields("Account").Value & ""

            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' The default is DontPost True with FileStatus "Y". Only when both Info.GLYN and
            ' GLImportGI are set is the row released for the GL, with GLStatus "PBS" and DontPost
            ' False.
            PbsSet.Fields("DontPost").Value = True
            PbsSet.Fields("FileStatus").Value = "Y"
            PbsSet.Fields("EnteredFrom").Value = "GIM"
            PbsSet.Fields("BatchNo").Value = recBatchNo

            If Infoset.Fields("GLYN").Value = True And Pbsinfoset.Fields("GLImportGI").Value = True Then 'Only to Update a separate GL Supplier with Current 30 60 90 etc..

                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("DontPost").Value = False

            End If

            '************************* Area Stuff if Csgn in Use ***********************************************
            If CsgnYN = True And CsgnList > "" Then 'If Csgn in use record Area ( the list of consignment depots) and arrival, a list of all receiving
                ' With consignments in use and a receiving list, Area holds that list and Arrival
                ' holds the warehouse. Otherwise Area is just the warehouse.
                PbsSet.Fields("Area").Value = CsgnList
                PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                PbsSet.Fields("Area").Value = CsgnWH
            End If

            ' A non-blank header AuthCode is stored in the SalesMan column.
            If Trim(getO(pbsO, 1, "AuthCode")) > "" Then PbsSet.Fields("SalesMan").Value = Trim(getO(pbsO, 1, "AuthCode"))

            If UpdateRec(PbsSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Receives each stock line. For found products it updates the product and consignment
    ''' quantities, costs and prices, reduces matched orders, and updates the product, consignment
    ''' and alternate supplier history. For every non-blank part it updates the sales order invoice
    ''' and adds a GI stock line. The first write that fails throws, and the function returns False.
    ''' </summary>
    Private Function StkUpdate() As Boolean

        Dim OpnQty As Single
        Dim CostChg As Single
        Dim OldLastCost As Double

        Dim LocalQty As Single

        Dim PurQty As Single
        Dim NewQty As Single
        Dim InStkQty As Single

        Dim CurrCost As Double
        Dim InStkVal As Single

        Dim AvgCost As Single

        Dim NewLastCost As Double
        Dim LastCost As Single

        Dim SerialNo As String
        Dim pos As Integer
        Dim strTemp As String
        Dim Ch As String
        Dim i As Integer
        Dim PurLocalVal As Double
        Dim PurLocalQty As Single
        Dim InvValMtd As Single

        Dim Price As Double
        Dim FOB As Double
        Dim Duty As Double
        Dim Nett As Double

        Dim lcn As Boolean

        ' Consignment receipts and graphs use the header's CsgnList as the receiving area.
        Dim Area As String = CsgnList

        lcn = True 'Does not need to recalc Areas again

        Dim DueDate As String
        Dim tDueDate As Date
        Dim Supplier As String

        Dim Part As String
        DueDate = Trim(getO(pbsO, 1, "DueDate"))
        ' This conversion runs before the Try. A DueDate that is not a date throws straight to
        ' PostTransaction's handler, which rolls back, instead of returning False.
        tDueDate = DueDate
        Supplier = Trim(getO(pbsO, 1, "SuppCode"))

        Try

            ' Row 0 is skipped, and each later row is one delivered part.
            For i = 1 To stkO.Length - 1 ' from 1 for multiple

                Part = getO(stkO, i, "Part")
                ' Parts that are empty or made only of spaces compare not greater than Space(20).
                ' Such rows are skipped entirely, with no product, order or GI line written.
                If Part > Space(20) Then

                    ' NewQty is the quantity delivered on this line, and it can be negative. Nett
                    ' is the line value added to purchase totals and graphs.
                    NewQty = Val(getO(stkO, i, "Supp")) 'Supp in this case is the Netto qty delivered
                    Price = Val(getO(stkO, i, "Price"))
                    FOB = Val(getO(stkO, i, "FOB"))
                    Duty = Val(getO(stkO, i, "Duty"))
                    Nett = Val(getO(stkO, i, "Nett"))

                    ' A part not found in Product skips the product, graph and alternate supplier
                    ' block. The sales order invoice update and the GI stock line below are still
                    ' written.
                    Prodset.Seek("=", Part)

                    If Not Prodset.NoMatch Then ' Receiving product on this line
                        '2     Update product

                        If NewQty <> 0 Then
                            ' **************************************** Major Product Gross Update... *************************************************
                            If EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            ' The average cost, last cost and stock quantity are captured before
                            ' the quantities change. The weighted average and the repricing ratio
                            ' below need these old values.
                            AvgCost = Val(Prodset.Fields("AveCost").Value & "") 'Store  For Weighted Averga Algorithm
                            OldLastCost = Val(Prodset.Fields("LastCost").Value & "") 'for Round5090 Sell
                            OpnQty = Val(Prodset.Fields("InStkQty").Value & "") 'For Weighted Average Algorithm

                            PBS.Qrec(Prodset, "InStkQty", "", NewQty)

                            InStkQty = Val(Prodset.Fields("Instkqty").Value & "") 'Current No of List

                            PBS.Qrec(Prodset, "PurQtyMtd", "", NewQty)
                            PBS.Qrec(Prodset, "PurQtyYtd", "", NewQty)

                            PBS.Qrec(Prodset, "PurValMtd", "", Nett)
                            PBS.Qrec(Prodset, "PurValYtd", "", Nett)

                            Prodset.Fields("LastSupp").Value = Supplier
                            Prodset.Fields("LPurDate").Value = PbsDate

                            ' The first purchase date is set only once, when the field does not
                            ' already hold a date.
                            If Not IsDate(Prodset.Fields("FPurDate").Value & "") Then Prodset.Fields("FpurDate").Value = PbsDate

                            If Price <> 0 Then

                                ' Before LastCost is replaced, the previous LastCost and Price3
                                ' are copied into AllocQty and AllocVal.
                                Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price3").Value & "")

                                ' Only positive receipts change LastCost, so a return line with a
                                ' price keeps the earlier cost.
                                If NewQty > 0 Then
                                    Prodset.Fields("LastCost").Value = Price 'Since Price here is already 0 if invoiced so price could = 0 or be as stated
                                End If

                            End If

                            Prodset.Fields("Duty").Value = Duty
                            NewLastCost = Price
                            ' *************************************** Re-Pricing Sell Price -------------------------------------------

                            If Val(getO(stkO, i, "RePrice")) = 1 And Price <> 0 Then

                                CostChg = 0
                                ' Sell prices scale by the ratio of new cost to old cost and are
                                ' then snapped by Round5090. With an old cost of 4, a new cost of
                                ' 5 and a Price1 of 11, the price becomes 13.75 and then 13.90.
                                ' Nothing is scaled when either cost is zero.
                                If OldLastCost > 0 And NewLastCost > 0 Then
                                    Prodset.Fields("Price1").Value = Round5090(Val(Prodset.Fields("Price1").Value & "") * (NewLastCost / OldLastCost))
                                    Prodset.Fields("Price2").Value = Round5090(Val(Prodset.Fields("Price2").Value & "") * (NewLastCost / OldLastCost))
                                    Prodset.Fields("Price3").Value = Round5090(Val(Prodset.Fields("Price3").Value & "") * (NewLastCost / OldLastCost))
                                    Prodset.Fields("Price4").Value = Round5090(Val(Prodset.Fields("Price4").Value & "") * (NewLastCost / OldLastCost))
                                    Prodset.Fields("Price5").Value = Round5090(Val(Prodset.Fields("Price5").Value & "") * (NewLastCost / OldLastCost))
                                    Prodset.Fields("Price6").Value = Round5090(Val(Prodset.Fields("Price6").Value & "") * (NewLastCost / OldLastCost))

                                End If

                            End If

                            ' CurrCost follows the FOB value only when neither BaseCost nor POS is
                            ' set, the line is a receipt and FOB is non-zero.
                            If Infoset.Fields("BaseCost").Value = False And Pbsinfoset.Fields("POS").Value = False And NewQty > 0 Then 'changes to Gross
                                If Not FOB = 0 Then Prodset.Fields("CurrCost").Value = FOB 'Receivng whats invoiced not nett

                            End If
                            If Price <> 0 Then
                                CurrCost = Price
                                InStkVal = Val(Prodset.Fields("InStkQty").Value & "")
                                ' *********************************************************************************************************
                                If AvgCost = 0 Or OpnQty <= 1 Or InStkVal < 1 Then
                                    Prodset.Fields("AveCost").Value = CurrCost 'Single
                                Else
                                    Prodset.Fields("AveCost").Value = (OpnQty * AvgCost + NewQty * CurrCost) / InStkVal
                                End If
                            End If
                            ' Stock value is recalculated from the new quantity and average. It is
                            ' recalculated again lower down, after the consignment or location
                            ' adjustments.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                            ' ------------------------------------Consignment-------------------------------------------------
                            If CsgnYN = True Then
                                ' The consignment row is keyed by part and receiving area and is
                                ' created on first receipt. It gets the same quantity, value and
                                ' weighted average treatment as the product.
                                CsgnSet.Seek("=", Part, CsgnList)
                                If Not CsgnSet.NoMatch Then

                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Else

                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                    CsgnSet.Fields("Part").Value = Part
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If

                                Dim WaCostPrice, InStkValCsgn As Single
                                Dim OpnQtyCsgn As Single
                                WaCostPrice = Val(CsgnSet.Fields("AveCost").Value & "")
                                OpnQtyCsgn = Val(CsgnSet.Fields("InStkQty").Value & "")
                                PBS.Qrec(CsgnSet, "PurQtyMtd", "", NewQty)
                                PBS.Qrec(CsgnSet, "PurQtyYtd", "", NewQty)

                                PBS.Qrec(CsgnSet, "PurValMtd", "", Nett)
                                PBS.Qrec(CsgnSet, "PurValYtd", "", Nett)
                                PBS.Qrec(CsgnSet, "InStkQty", "", NewQty)
                                If Price <> 0 Then
                                    CurrCost = Price
                                    InStkValCsgn = Val(CsgnSet.Fields("InStkQty").Value & "")
                                    If WaCostPrice = 0 Or OpnQtyCsgn <= 1 Or InStkValCsgn < 1 Then
                                        CsgnSet.Fields("AveCost").Value = CurrCost
                                    Else
                                        CsgnSet.Fields("AveCost").Value = (OpnQtyCsgn * WaCostPrice + NewQty * CurrCost) / InStkValCsgn
                                    End If
                                End If

                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                ' LocalQty is stock not already committed to customer or job
                                ' orders. With 20 in stock, 5 on customer orders and 3 on job
                                ' orders it is 12.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                ' Consignment purchase dates use the delivery's DueDate, while the
                                ' product uses the business date.
                                CsgnSet.Fields("LPurDate").Value = DueDate

                                If Not IsDate(CsgnSet.Fields("FPurDate").Value) Then CsgnSet.Fields("FPurDate").Value = DueDate

                                InvValMtd = Val(CsgnSet.Fields("InStkqty").Value & "")

                                ' With location sync on, blank locations become "TBA" first.
                                ' updateLcnDAO returns without writing when the location is blank,
                                ' so this keeps every received quantity on a location record.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then ' when use csgn locations are used each location has qty's

                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA" 'Not supposed to be null
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA" 'Not supposed to be null

                                    ' When the receiving area is the warehouse itself, the
                                    ' product's location is used. Otherwise the consignment row's
                                    ' own location is used.
                                    If CsgnList = CsgnWH Then ' Just a Default added here One to One -- At Present Not sure why this default was added
                                        rc = updateLcnDAO(Part, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), NewQty)
                                    Else ' Need a warehouse and Different Depot in case of these locations...???
                                        rc = updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), NewQty)
                                    End If

                                End If
                                ' The area row is saved before the warehouse Seek and the all-area
                                ' total below. Those move CsgnSet, and the total must include this
                                ' receipt.
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                '----------------------- Warehouse Update--------------------------------

                                CsgnSet.Seek("=", Part, CsgnWH) 'WareHouse Qty
                                ' The warehouse quantity is read only to fill PurLocalQty. An area
                                ' with no row counts as 0.
                                If Not CsgnSet.NoMatch Then
                                    LocalQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    LocalQty = 0
                                End If

                                ' The product's stock becomes the sum over all areas that are not
                                ' excluded. getInStkQtyDAO moves CsgnSet only in this branch, so
                                ' Prodset stays on the record being edited.
                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)

                                PurLocalQty = LocalQty

                            Else 'No Csgn
                                '------------------------------------------------------------------
                                If Businfoset.Fields("SyncLocationQty").Value = True Then  'Default Location off Csgn Location Qty: Single Depot

                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    ' Without consignments the location row has an empty area.
                                    rc = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), NewQty)

                                End If

                                ' The same committed stock rule as for consignments, applied to
                                ' the product row.
                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                PurLocalQty = Val(Prodset.Fields("InStkQty").Value & "")

                            End If

                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' Products flagged ZeroStock keep no quantities or costs. Every value
                            ' just worked out is reset to 0 before the save.
                            If Prodset.Fields("ZeroStock").Value = True Then
                                Prodset.Fields("InStkVal").Value = 0
                                Prodset.Fields("InStkQty").Value = 0
                                Prodset.Fields("LocalQty").Value = 0
                                Prodset.Fields("LocalVal").Value = 0
                                Prodset.Fields("AveCost").Value = 0
                                Prodset.Fields("LastCost").Value = 0
                            End If
                            ' When only active parts are in use, receiving a part marks it active.
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True 'If Only Active Parts In Use....
                            Prodset.Fields("LastModified").Value = PbsDate 'for Last Modified
                            Prodset.Fields("BatchNo").Value = recBatchNo

                            If UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                        End If

                        ' Orders are reduced only when the product has stock on supplier order and
                        ' MatchOrders gave this line an order line UID. SOReduce relies on Prodset
                        ' still being positioned on this part.
                        If Val(Prodset.Fields("SuppOrdQty").Value & "") > 0 And Val(getO(stkO, i, "UID")) > 0 Then
                            ' 1a. If SO qty then reduce SO qty
                            SOReduce(Part, NewQty, Price, LastCost, Trim(getO(stkO, i, "OrderNo")), Val(getO(stkO, i, "UID")), i)

                            ' SOReduce saved Prodset, so the part is sought again before its
                            ' supplier order date is cleared.
                            If Businfoset.Fields("ShowSODate").Value = True Then
                                Prodset.Seek("=", Part)
                                If Not Prodset.NoMatch Then
                                    If EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                    Prodset.Fields("SuppordDate").Value = DBNull.Value
                                    If UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        End If


                        'update product graphs
                        Mth = Month(DueDate)  '1.3 sales by Mth graph month we asssume is show based on Due date not PBsDate
                        ' Month comes from the DueDate text and Year from its converted Date
                        ' value. Both name the same due date, which keys the monthly graph rows.
                        Yr = Year(tDueDate)
                        PGrphSet.Seek("=", Part, Yr, Mth)
                        If Not PGrphSet.NoMatch Then
                            If EditRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        Else
                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            PGrphSet.Fields("Part").Value = Part
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If

                        ' The quantity and value received are added to the product's monthly graph
                        ' row. The row is created on first use.
                        PBS.Qrec(PGrphSet, "PurchQty", "", NewQty)
                        PBS.Qrec(PGrphSet, "PurchVal", "", Nett)

                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                        If CsgnYN = True Then
                            ' 2.2 update ConSale Graph
                            CsgnGrphSet.Seek("=", Part, Area, Yr, Mth)
                            ' Consignment graph rows are keyed by part, receiving area, year and
                            ' month.
                            If Not CsgnGrphSet.NoMatch Then
                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                CsgnGrphSet.Fields("Part").Value = Part
                                CsgnGrphSet.Fields("Area").Value = Area
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If
                            PBS.Qrec(CsgnGrphSet, "PurchQty", "", NewQty - PurQty)
                            PBS.Qrec(CsgnGrphSet, "PurchVal", "", Nett - PurLocalVal)

                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        End If

                        If NewQty > 0 Then ' if no qty rec no alt suppliers
                            ' 4 Must update ProdAlt ( the supply history)
                            ' 4.1 Supply Cost Price, this time, for this supplier, update ProdAlt record (alternative supply tab)
                            Altset.Seek("=", Part, Supplier)
                            ' Alternate supplier history is written only for positive receipts. It
                            ' is keyed by part and supplier and keeps the latest cost, FOB,
                            ' invoice reference and business date.
                            If Not Altset.NoMatch Then
                                If EditRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Altset.Fields("SuppCost").Value = Price ''Price  Supplier cost is the price
                                Altset.Fields("SuppFOB").Value = FOB ' Redundant?
                                If Trim(getO(pbsO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(getO(pbsO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = PbsDate
                                If UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Altset.Fields("SuppProd").Value = Part
                                Altset.Fields("SuppCode").Value = Supplier
                                Altset.Fields("SuppCost").Value = Price
                                Altset.Fields("SuppFOB").Value = FOB ' Redundant?
                                If Trim(getO(pbsO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(getO(pbsO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = PbsDate
                                If UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            End If

                        End If


                    End If

                    ' ********************************  Sales  Order Invoice *******************************************
                    If Trim(getO(pbsO, 1, "OrderNo")) > "" Then
                        ' The invoice line of the sales order for this supplier, order and part is
                        ' marked "GIMP", with the quantity, price, date and invoice number
                        ' supplied. A line that is not found is skipped.
                        SOInvSet.Seek("=", Supplier, Trim(getO(pbsO, 1, "OrderNo")), Trim(Part))

                        If Not SOInvSet.NoMatch Then
                            If EditRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            SOInvSet.Fields("InvoiceNumber").Value = Trim(getO(pbsO, 1, "Reference"))
                            SOInvSet.Fields("DateSupplied").Value = DueDate
                            SOInvSet.Fields("QtySupplied").Value = NewQty
                            SOInvSet.Fields("PriceSupplied").Value = Price 'per item
                            SOInvSet.Fields("Status").Value = "GIMP"
                            If UpdateRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' One GI stock line is written for every non-blank part, whether or not the
                    ' product exists. It shares the header's Id and batch number.
                    If AddNewRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                    GIStkSet.Fields("TrnType").Value = "GI"
                    GIStkSet.Fields("Reference").Value = Supplier
                    ' A line reference greater than "0" as a string wins. Otherwise the header
                    ' reference is used.
                    If Trim(getO(stkO, i, "Reference")) > "0" Then
                        GIStkSet.Fields("InvNo").Value = Trim(Left(getO(stkO, i, "Reference"), GIStkSet.Fields("InvNo").Size))
                    Else
                        GIStkSet.Fields("InvNo").Value = Trim(Left(Trim(getO(pbsO, 1, "Reference")) & "", GIStkSet.Fields("InvNo").Size))
                    End If

                    GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                    GIStkSet.Fields("DueDate").Value = DueDate
                    GIStkSet.Fields("Part").Value = Trim(Part)
                    If Trim(getO(stkO, i, "Desc")) > "" Then GIStkSet.Fields("Desc").Value = Trim(Left(getO(stkO, i, "Desc"), GIStkSet.Fields("Desc").Size))
                    If Trim(getO(stkO, i, "OrderNo")) > "" Then GIStkSet.Fields("OrderNo").Value = Left(getO(stkO, i, "OrderNo"), GIStkSet.Fields("OrderNo").Size)
                    GIStkSet.Fields("Supp").Value = NewQty '
                    GIStkSet.Fields("FOB").Value = FOB ''
                    GIStkSet.Fields("DutyRate").Value = Duty
                    GIStkSet.Fields("Price").Value = Price
                    GIStkSet.Fields("Nett").Value = Nett
                    ' Lne keeps the row number from the decoded table, so the order of lines can
                    ' be rebuilt.
                    GIStkSet.Fields("Lne").Value = i 'MDB1 Receive
                    ' Stock after the receipt: Instkqty is the total over all areas, and WHQty is
                    ' the total in the receiving area.
                    GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                    GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(Part, Area, CsgnYN)
                    If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Left(Prodset.Fields("GrpCode").Value & "", GIStkSet.Fields("Grpcode").Size)
                    If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", GIStkSet.Fields("Location").Size)
                    ' From and to areas are filled only when consignments are in use and a
                    ' receiving list exists.
                    If CsgnYN = True And CsgnList > "" Then
                        GIStkSet.Fields("FromArea").Value = CsgnList ' Area
                        GIStkSet.Fields("ToArea").Value = CsgnGI
                    End If


                    GIStkSet.Fields("EnteredFrom").Value = "GIM"
                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                    ' Serial Numbers:


                    SerialNo = Trim(getO(stkO, i, "SerialNo"))

                    ' SerialNo shows the first serial followed by "+" when several are given.
                    ' SerialNumbers keeps the full list, cut to the column size.
                    If SerialNo > "" Then

                        pos = InStr(SerialNo, ",")
                        If pos > 0 Then
                            GIStkSet.Fields("SerialNo").Value = Left(Mid(SerialNo, 1, pos - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                        Else
                            GIStkSet.Fields("SerialNo").Value = Left(SerialNo, GIStkSet.Fields("SerialNo").Size)
                        End If

                        GIStkSet.Fields("SerialNumbers").Value = Left(SerialNo, GIStkSet.Fields("SerialNumbers").Size)

                        ' With serial tracking on, the comma list is split and one SerialNumbers
                        ' row is added per serial, with part, supplier, due date, invoice and
                        ' order. These calls do not check for failure.
                        If Businfoset.Fields("GITrackSerialNumbers").Value = True Then
                            Dim SerialNumbers As Recordset = Pbsdb.OpenTable("SerialNumbers")


                            strTemp = ""
                            pos = 0

                            ' Characters are gathered until a comma or the last character.
                            ' "A1,B2,C3" gives rows "A1", "B2" and "C3". When the text ends in a
                            ' comma, that comma stays at the end of the last serial.
                            For k As Integer = 1 To Len(SerialNo)

                                Ch = Mid(SerialNo, k, 1)


                                If Ch = "," Or k = Len(SerialNo) Then
                                    If k = Len(SerialNo) Then strTemp = strTemp & Ch
                                    pos = pos + 1
                                    PBS.AddNewRec(SerialNumbers)
                                    SerialNumbers.Fields("SerialNumber").Value = strTemp
                                    SerialNumbers.Fields("Part").Value = Trim(getO(stkO, i, "Part"))
                                    SerialNumbers.Fields("SuppCode").Value = getO(pbsO, 1, "SuppCode")
                                    SerialNumbers.Fields("PurchaseDate").Value = getO(pbsO, 1, "DueDate")
                                    SerialNumbers.Fields("PurchaseInvoice").Value = getO(pbsO, 1, "InvNo")
                                    SerialNumbers.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                                    PBS.UpdateRec(SerialNumbers)

                                    strTemp = ""

                                Else
                                    strTemp = strTemp & Ch

                                End If

                            Next


                        End If
                    End If


                    If UpdateRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                End If
            Next


            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reduces the supplier order line that MatchOrders matched (found by UID) and then the
    ''' product's on-order quantity. It also reduces the receiving area's on-order quantity when
    ''' consignments are used. Prodset must already be on PartNumber.
    ''' </summary>
    Private Function SOReduce(ByVal PartNumber As String, ByVal Qty As Single, ByVal Price As Double, ByVal applied As Single, ByVal Orderno As String, ByVal UID As Int64, ByVal Lne As Integer) As Boolean

        Dim NewSOrdQty As Single

        Try

            Dim Area As String = CsgnList '************* set area

            ' 1a. If SO qty then reduce SO qty

            StkOrderSet.Seek("=", UID)
            ' A UID that is not found changes nothing, and the function returns True.
            If Not StkOrderSet.NoMatch Then

                ' With no back orders kept, the whole remaining order quantity is released and the
                ' line is zeroed, however much was delivered.
                If Val(getO(pbsO, 1, "Backorders")) = 0 Then
                    NewSOrdQty = Val(StkOrderSet.Fields("Ord").Value & "")
                    If EditRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    StkOrderSet.Fields("Ord").Value = 0
                    StkOrderSet.Fields("Supp").Value = 0
                    StkOrderSet.Fields("Nett").Value = 0

                    If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                Else
                    If EditRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    ' With back orders kept, the release is the smaller of the ordered and
                    ' delivered quantities. With 10 ordered and 4 delivered, Ord becomes 6 and
                    ' Nett becomes 6 times Price. With 3 ordered and 4 delivered, Ord becomes 0.
                    If Val(StkOrderSet.Fields("Ord").Value & "") >= Qty Then
                        NewSOrdQty = Qty
                    Else
                        NewSOrdQty = Val(StkOrderSet.Fields("Ord").Value & "") ' What is left
                        If NewSOrdQty < 0 Then NewSOrdQty = 0
                    End If
                    StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - NewSOrdQty
                    StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                    'This Stock purchase Invoice accounts with the    =  ( if qty changed in Sales Order )
                    StkOrderSet.Fields("Supp").Value = 0
                    If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                End If
                ' The product's on-order quantity drops by the released amount and its value is
                ' recalculated at LastCost, which StkUpdate may just have replaced.
                If NewSOrdQty > 0 Then
                    If EditRec(Prodset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - NewSOrdQty
                    Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                    If UpdateRec(Prodset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

                    ' The consignment on-order value uses the product's LastCost. These two calls
                    ' do not check for failure.
                    If CsgnYN = True And CsgnList > "" Then
                        CsgnSet.Seek("=", PartNumber, Area)
                        If Not CsgnSet.NoMatch Then
                            EditRec(CsgnSet)
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - NewSOrdQty

                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                            UpdateRec(CsgnSet)
                        End If
                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Clears every open line (Ord &gt; 0) of the sales order named by the header order number and
    ''' releases those quantities from product and consignment on-order totals. It returns True at
    ''' once when BackOrders is 1.
    ''' </summary>
    Private Function DeleteBackOrders() As Boolean

        Try

            If BackOrders = 1 Then Return True

            Dim Area As String = CsgnList

            Dim sql As String
            Dim newSOrdQty As Single
            Dim rsSO As Recordset
            Dim Found As Boolean = False


            ' Only a numeric order number above 0 is handled. A blank or non-numeric order number
            ' returns True with nothing changed.
            If Val(getO(pbsO, 1, "OrderNo")) > 0 Then

                sql = "SELECT * FROM stktrans WHERE ID = 'SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "' and Ord > 0 "
                rsSO = Pbodb.OpenRecordset(sql)
                If rsSO.RecordCount > 0 Then Found = True
            Else
                ' Since this is a multiple or single order then a to deduce could be from a different supplier
                Return True
            End If

            ' RecordCount is used here only to tell whether any line came back.
            If Found = True Then
                rsSO.MoveFirst()
                While Not rsSO.EOF
                    newSOrdQty = Val(rsSO.Fields("Ord").Value & "")
                    If EditRec(rsSO) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                    rsSO.Fields("Ord").Value = 0
                    rsSO.Fields("Nett").Value = 0
                    rsSO.Fields("Supp").Value = 0
                    If UpdateRec(rsSO) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)

                    ' RELEASE Back Orders on products as part subs 
                    ' Check & Release ProdSub
                    Prodset.Seek("=", rsSO.Fields("Part").Value & "")
                    ' Each released line's quantity is taken back off the product's and the area's
                    ' on-order totals, with values recalculated at LastCost.
                    If Not Prodset.NoMatch Then
                        If EditRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - newSOrdQty
                        Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                    End If

                    If CsgnYN = True Then
                        CsgnSet.Seek("=", rsSO.Fields("Part").Value & "", Area)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - newSOrdQty
                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If
                    End If

                    rsSO.MoveNext()

                End While

            End If
            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns the next batch number. With a receiving area and per-area invoice numbering, the
    ''' counter is that area's CsgnArea.Batchno. Otherwise it is Info.Recbatchno. Passing -1 stores
    ''' the new value, and any other value only peeks. Info's Recbatchno of 41 gives 42.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        ' Per-area numbering applies only when a receiving list exists and BusInfo enables it.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            Dim rsArea As Recordset = Pbsdb.OpenRecordset("CsgnArea")
            rsArea.Index = "Area"
            rsArea.Seek("=", CsgnList)
            If Not rsArea.NoMatch Then
                recBatchNo = Val(rsArea.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(rsArea)
                    rsArea.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(rsArea)
                End If
            Else
                ' An area with no CsgnArea row gives batch 0, and nothing is stored.
                recBatchNo = 0
            End If
            rsArea.Close()
        Else
            ' Info's Recbatchno is global, so every posting without per-area numbering shares one
            ' sequence.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function

    '*****************************************************************************************************************
    '****** Match Supplier Orders ************************************************************************************
    '*****************************************************************************************************************
    Public Function MatchOrders(ByVal ID As String) As Boolean
        ' Links each stock line to an open supplier order line by setting its UID, which later
        ' drives SOReduce. It needs Businfoset, Pbodb, pbsO and stkO to be open and filled, so it
        ' only works between OpenRecordsets and CloseRecordsets.
        Try
            Dim i As Integer
            Dim strSql As String
            Dim rsSO As Recordset

            ' All links are cleared first, so a line keeps no UID from an earlier match.
            For i = 1 To stkO.Length - 1
                putO(stkO, i, "UID", "0")
            Next

            ' With multi-supplier goods-in, open orders from every supplier can match. Otherwise
            ' only orders whose Reference is this supplier can match.
            If Businfoset.Fields("MultiSupplierGI").Value = True Then
                strSql = "SELECT * From Stktrans where Trntype ='SO' and Ord>0  Order By DueDate"
            Else 'Only certain supplier purchase orders are to be updated via goods in
                strSql = "SELECT * From Stktrans where Trntype ='SO' and Ord>0 and Reference = '" & Replace(Trim(getO(pbsO, 1, "SuppCode")), "'", "''") & "'  Order By DueDate" 'MDbonly
            End If


            rsSO = Pbodb.OpenRecordset(strSql)
            If rsSO.RecordCount > 0 Then

                rsSO.MoveFirst()

                While Not rsSO.EOF

                    For i = 1 To stkO.Length - 1
                        ' Order lines are taken in DueDate order. Each one is given to the first
                        ' stock line with the same part and order number that is not yet linked,
                        ' so every order line and every stock line is used at most once.
                        If Trim(getO(stkO, i, "StoredPart")) = Trim(rsSO.Fields("Part").Value & "") And Trim(getO(stkO, i, "OrderNo")) = Trim(rsSO.Fields("OrderNo").Value & "") And Val(getO(stkO, i, "UID")) = 0 Then
                            putO(stkO, i, "UID", Trim(Val(rsSO.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next

                    rsSO.MoveNext()

                End While
            End If
            rsSO.Close()
            MatchOrders = True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    '************************************************************************************************

    Public Function Round5090(ByVal temp As Double)
        ' Snaps a price to .50 or .90: cents up to 50 become .50 and anything above becomes .90.
        ' So 12.34 gives 12.50, 12.75 gives 12.90, and a whole 12.00 becomes 12.50.
        Dim Dollars As Integer, Cents As Integer
        Dollars = Int(temp)
        ' The fraction times 100 is stored in an Integer, which rounds it. A fraction of 0.505
        ' gives 50 and stays at .50.
        Cents = (temp - Int(temp)) * 100

        If Cents <= 50 Then
            Cents = 50
        Else
            Cents = 90
        End If

        Round5090 = Dollars + (Cents / 100)

    End Function

    '*********************************************************************

    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        ' Returns stock on hand. With consignments off it is the Product quantity and Area is
        ' ignored. With them on, Area "ALL" (any case) totals the areas and any other non-empty
        ' Area reads that area only. An empty Area returns 0.
        Dim InStkQty As Single = 0

        ' This branch moves Prodset with Seek. Callers that are part way through editing Prodset
        ' call this only with consignments on.
        If CsgnYN = False Then

            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                InStkQty = Val(Prodset.Fields("InStkQty").Value & "")

            End If

        Else

            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with a Null area lands on the first ProdCsgn row for the part. If
                ' the part has no row, the Do Until check fails at once and 0 is returned.
                CsgnSet.Seek(">=", CGPart, System.DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do Until Trim(CsgnSet.Fields("Part").Value & "") <> Trim(CGPart)
                        ' Areas whose name contains "#" are skipped, and so are areas flagged
                        ' Exclude or missing from CsgnArea.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnAreaSet.NoMatch Then
                                If csgnAreaSet.Fields("Exclude").Value = False Then
                                    InStkQty = InStkQty + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If

            ElseIf Area > "" Then
                ' A single area is read through an exact match on part and area.
                CsgnSet.Seek("=", CGPart, Area)    ' csgnset in part order This Area Only
                If Not CsgnSet.NoMatch Then
                    InStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                End If
            End If

        End If

        Return InStkQty

    End Function


    ''' <summary>
    ''' Adds qty to the ProdLcn row for this part, area and location, creating the row on first use.
    ''' The table is opened and closed on each call.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean

        Dim csgnLcnSet As Recordset


        Try

            ' A blank location writes nothing and still counts as success.
            If Trim(lcn) = "" Then Return True ' No use for Location Record if No Location

            csgnLcnSet = Pbsdb.OpenRecordset("ProdLcn")

            csgnLcnSet.Index = "Part"

            ' The index named Part is sought with three values, part, area and location, matching
            ' the three key fields filled for a new row.
            csgnLcnSet.Seek("=", Part, Area, lcn)

            If Not csgnLcnSet.NoMatch Then
                EditRec(csgnLcnSet)
            Else
                AddNewRec(csgnLcnSet)
                csgnLcnSet.Fields("Part").Value = Part
                csgnLcnSet.Fields("CsgnArea").Value = Area
                csgnLcnSet.Fields("Location").Value = lcn

            End If
            csgnLcnSet.Fields("InStkQty").Value = Val(csgnLcnSet.Fields("InStkQty").Value & "") + qty ' adding product now or reducing backorders
            ' LastUpdated stores today's date as dd/MMM/yyyy text, with no time part.
            csgnLcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            UpdateRec(csgnLcnSet)
            csgnLcnSet.Close()

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try
    End Function

End Class
