' Posts a branch stock transfer, received as one encoded string, into Access databases through
' DAO. ProcessTransaction decodes the string into header rows (pbsO) and line rows (stkO), then
' runs the SQL path when a SQL connection string is available and the DAO path otherwise. The DAO
' path opens the recordsets and copies header values into class fields. Inside one DBEngine
' transaction it then runs InfoUpdateDAO, StkUpdateDAO, PbsupdateDAO and StkDeleteRowsDAO in that
' order, advances BusInfo's LastPostingUID and commits, rolling everything back on any failure.
' TransferNo, recBatchNo, the areas, TransferStatus and the dates are shared through fields, so
' the call order matters. Progress reaches callers through Status, and error texts start with "!".
Imports System.IO
Imports System.Data.SqlClient

Public Class UpdateBranchTransfer
    ''' <summary>
    ''' Raised only from the Status setter, with the new status text, so a listener sees each
    ''' distinct progress step once.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' Folder holding PBS.Mdb, PBO.Mdb and the posting database; ProcessTransaction also makes it
    ''' the working directory while it runs.
    ''' </summary>
    Private _dbLocation As String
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
    ''' Encoded transfer text; ProcessTransaction decodes a local copy, so the value stored here
    ''' stays as it was set.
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
            ' The event fires only when the text differs from the current value. VB compares
            ' Nothing as an empty string, so a first value of "" raises nothing.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Private _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    ''' <summary>
    ''' Filled in by UpdateBranchTransferDAO with BusInfo's incremented LastPostingUID just before
    ''' the commit.
    ''' </summary>
    Private _PostingUID As Double
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Value written into every row's ID column by CreateTrnList, and the key of the TrnList rows
    ''' it deletes before calling GenTrnList.
    ''' </summary>
    Private trnID As String = ""
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""

    ''' <summary>
    ''' Writes one statement, followed by ";", into the in-memory stream. An update or delete whose
    ''' lowercased text contains neither "info" nor "where" is rejected. For example, "delete from
    ''' Stktrans" returns False and writes nothing, while "update Info set X=1" passes because it
    ''' mentions info. The checks are plain substring tests, so "where" anywhere in the text
    ''' satisfies them. Any exception, including a write failure, gives False.
    ''' </summary>
    Public Function writeD(ByVal sql As String) As Boolean
        '----------------------------------------------------------------------------------------
        Try
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            stream_writer.WriteLine(sql & ";")
            writeD = True
        Catch ex As Exception
            writeD = False
        End Try
    End Function

    '---------BEGIN SQL CODE-------------------------------------
    Dim memory_stream As New MemoryStream()
    ''' <summary>
    ''' Wraps memory_stream; field initializers run in declaration order at construction, so writeD
    ''' can use it even though it is declared after that method.
    ''' </summary>
    Dim stream_writer As New StreamWriter(memory_stream)

    '---------SQL RECORDSET CODE--------------------------------------------------------------------------------
    Dim sSQL As String = ""
    Dim UpdatedRecords As Boolean = False
    ''' <summary>
    ''' Rows split from the decoded transaction. Header values are always read from pbsO row 1, and
    ''' the line loops start at stkO index 1, so index 0 is never read as data by the shown code.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String

    Dim PBSDateDT As Date
    Dim DueDateDT As Date
    Dim EntryDateDT As Date
    Dim PayDateDT As Date
    ''' <summary>
    ''' Read by TaxPCSQL through Tables(0).Rows(0), so it needs a loaded table before that method is
    ''' called.
    ''' </summary>
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    ''' <summary>
    ''' Read by NextNumberSeriesSQL for its CsgnInvoiceNumbers flag, through Tables(0).Rows(0).
    ''' </summary>
    Dim BusinfoDS As New DataSet
    Dim CustomerDS As New DataSet

    Dim s As String
    Dim c As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    '---------------------------------------------------------------------------------------------

    '---------DAO STUFF-----------------------------
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' One engine serves the database opens, BeginTrans/CommitTrans/Rollback and StorePostingData,
    ''' so every DAO write between BeginTrans and CommitTrans falls into the same transaction.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim Pbsdb, Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset, Prodset, CsgnSet, PbsSet, StkSet, CsgnAreaSet As DAO.Recordset

    ''' <summary>
    ''' Set to -1 once BeginTrans has run and back to 0 after the commit. The catch block rolls back
    ''' only when it is -1, so a failure before BeginTrans or after CommitTrans never calls
    ''' Rollback.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth, Yr As Integer
    Dim PbsDate, FromArea, ToArea As String
    ''' <summary>
    ''' Single uppercase letter taken from the header Status. StkUpdateDAO acts on "R", "T" and "F";
    ''' any other letter still writes the lines but moves no stock.
    ''' </summary>
    Dim TransferStatus As String
    Dim PBSUser, DueDate, OrderNo, Reference As String
    Dim SalesMan, Note As String
    Dim GSTIncPrice As Boolean
    ''' <summary>
    ''' recBatchNo comes from NextNumberSeriesDAO or NextBatchNo in InfoUpdateDAO and is written to
    ''' the BatchNo of the PbsTrans and "BT" StkTrans rows.
    ''' </summary>
    Dim recBatchNo, ToBatchNo As Double

    Dim TransferNo As String

    Dim SubTotal, Freight, SalesTax, Total As Double

    Dim CsgnQty, PrimaryGSTRate As Single
    ''' <summary>
    ''' Copied from the PbsTrans Id by PbsupdateDAO and stored with the raw data by
    ''' StorePostingData.
    ''' </summary>
    Dim PostingID As String
    Dim Items As Integer

    Public Sub ProcessTransaction()
        ' ChDir and ChDrive change the process-wide current directory, so the original one is
        ' saved here and restored in Finally.
        Dim CurrDir As String = CurDir()
        Try
            Dim dxTransaction As String = _dxTransaction 'Create Transaction from incoming Transaction String
            Dim ts() As String
            ChDir(dbLocation)
            ' ChDir alone does not switch drives. For a path such as "D:\Data", the second
            ' character is ":" and ChDrive("D") makes that folder current.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If dxTransaction > "" Then
                ' Reverses the transport escaping: "^" becomes "&", and each two-character "~"
                ' token becomes the matching table, column or row separator. This must happen
                ' before the Split calls below.
                dxTransaction = dxTransaction.Replace("^", "&")
                dxTransaction = dxTransaction.Replace("~~", splitTables)
                dxTransaction = dxTransaction.Replace("~_", splitColumns)
                dxTransaction = dxTransaction.Replace("~|", splitRows)
                ' ts(0) is the header table and ts(1) the line table. Text without a table
                ' separator gives a one-element array, so ts(1) throws; the catch reports that
                ' through Status.
                ts = dxTransaction.Split(splitTables)
                pbsO = ts(0).Split(splitRows)
                stkO = ts(1).Split(splitRows)
                ' A non-empty SQL connection string selects UpdateBranchTransferSQL. That method
                ' has no statements, so on that branch Status keeps its previous value.
                If getSLQConnectionString() > "" Then UpdateBranchTransferSQL() Else UpdateBranchTransferDAO()
            Else
                ' VB treats a Nothing string as "", so an unset property also ends up here.
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' Every failure that escapes is reported as "!" plus the message; callers can test the
            ' first character.
            Status = "!" & ex.Message
        Finally
            ' The drive is restored before the directory so that ChDir resolves against the
            ' original drive.
            If Mid(CurrDir, 2, 1) = ":" Then ChDrive(Mid(CurrDir, 1, 1))
            ChDir(CurrDir)
        End Try
    End Sub

    Private Sub UpdateBranchTransferDAO()
        Try
            ' Cleared first so that a failure in OpenRecordsets or in the header parsing does not
            ' call Rollback on a transaction that never began.
            DBBeginTrans = 0
            OpenRecordsets()
            ' All header values come from pbsO row 1 and stay in class fields for the update
            ' methods that follow.
            FromArea = Trim(getO(pbsO, 1, "FromArea"))
            ToArea = Trim(getO(pbsO, 1, "ToArea"))
            ' Only the first character counts after trimming and upper-casing; for example, " t"
            ' becomes "T".
            TransferStatus = Mid(UCase(Trim(getO(pbsO, 1, "Status"))), 1, 1)
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' Implicit string-to-Date conversion; an empty or unparsable Info.PbsDate (or DueDate
            ' below) throws before the transaction starts.
            PBSDateDT = Trim(Infoset.Fields("PbsDate").Value & "")
            OrderNo = Trim(getO(pbsO, 1, "OrderNo"))
            SalesMan = Trim(getO(pbsO, 1, "SalesMan"))
            DueDate = Trim(getO(pbsO, 1, "DueDate"))
            DueDateDT = Trim(getO(pbsO, 1, "DueDate"))
            Reference = Trim(getO(pbsO, 1, "Reference"))
            OrderNo = Trim(getO(pbsO, 1, "OrderNo"))
            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value
            ' Val on the field text gives 0 when the rate is null or empty.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            ' The transaction opens only after all reads; every counter change in InfoUpdateDAO
            ' belongs to this one commit, along with the stock, line and header writes.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' InfoUpdateDAO must run first because it sets TransferNo and recBatchNo. StkUpdateDAO
            ' and PbsupdateDAO write both values into their rows.
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & errorMessage)
            Status = "Updating Products..."
            If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & errorMessage)
            Status = "Updating Transactions..."
            If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & errorMessage)
            ' Deleted lines are reversed after the remaining lines have been posted and before the
            ' posting counter is advanced.
            If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & errorMessage)
            Status = "Finalising Update ..."
            'End of Transaction Code -------------------------------------------------------------------------------------
            If EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)
            ' Val of an empty field gives 0, so the first posting gets 1. Each successful run
            ' increases the counter by exactly one.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)
            ' Commits all DAO changes made since BeginTrans. DBBeginTrans is cleared straight
            ' after, so a failure in CloseRecordsets reports an error without rolling back data
            ' that is already committed.
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            If _PostingUID = 0 Then
            End If
            Status = "Completed..."
        Catch ex As Exception
            ' Undoes every write since BeginTrans, then closes whatever was opened so the MDB
            ' files are released.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads DeletedRows from the header as comma-separated StkTrans UIDs. For each one it undoes
    ''' the stock effects the stored line had caused, using the line's own part, areas, status and
    ''' Supp quantity, and then deletes the line. It returns False with errorMessage set on the
    ''' first failure.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim DeletedRows() As String
        Dim PartNo, FromArea, ToArea, TransStatus, AltPart As String
        Dim SupplierNo As Double
        Try
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                ' For example, "12,,15" splits into "12", "" and "15". Val("") is 0, so the empty
                ' entry is skipped.
                DeletedRows = Trim(getO(pbsO, 1, "DeletedRows")).Split(",")
                If DeletedRows.Length > 0 Then
                    For r As Integer = 0 To DeletedRows.Length - 1
                        If Val(DeletedRows(r)) > 0 Then
                            ' StkSet uses the UID index set in OpenRecordsets; a UID with no
                            ' matching line is skipped without error.
                            StkSet.Seek("=", Val(DeletedRows(r)))
                            If Not StkSet.NoMatch Then
                                If StkSet.NoMatch Then
                                    Throw New Exception("Deleted Line not found with UID " & Val(DeletedRows(r)))
                                Else
                                    PartNo = Trim(StkSet.Fields("Part").Value & "")
                                    FromArea = Trim(StkSet.Fields("FromArea").Value & "")
                                    ToArea = Trim(StkSet.Fields("ToArea").Value & "")
                                    TransStatus = Mid(UCase(Trim(StkSet.Fields("Status").Value & "")), 1, 1)
                                    SupplierNo = Val(StkSet.Fields("Supp").Value & "")
                                    AltPart = Trim(StkSet.Fields("AltPart").Value & "")
                                End If
                                ' The product row supplies AveCost for every value adjustment
                                ' below, so a missing part aborts the whole posting.
                                Prodset.Seek("=", PartNo)
                                If Prodset.NoMatch Then Throw New Exception("Error StkUpdate Part:" & PartNo & " Not Found")
                                ' For an "R" line the from-area order quantity and value are taken
                                ' back. For a "T" line under a "T" header the stock is returned.
                                ' For example, InStkQty 10, Supp 3 and AveCost 2 give 13, and
                                ' InStkVal becomes 26.
                                CsgnSet.Seek("=", PartNo, FromArea)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    '# if Posted = PickSlip then restore the Pick Qty (reverse pick slip)
                                    If TransStatus = "R" Then
                                        '# Reverse the Pick Slip updates (Order Qty and Order Value)
                                        CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - SupplierNo
                                        CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                                    End If
                                    '# if posted = Transfer and TransStatus = transfer then reverse the In stock updates 
                                    If TransStatus = "T" And TransferStatus = "T" Then
                                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + SupplierNo
                                        ' InStkVal is recomputed as the whole quantity times the
                                        ' current AveCost, not adjusted by the difference.
                                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                    End If
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                '# if  (Transfer and TransStatus = transfer) then deduct the In stock 
                                If TransStatus = "T" Then
                                    ' The TRNST row for the part holds quantities sent with status
                                    ' "T"; removing Supp undoes that step.
                                    CsgnSet.Seek("=", PartNo, "TRNST")
                                    If Not CsgnSet.NoMatch Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - SupplierNo
                                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If
                                ' In the to-area, the supplier order quantity is reduced only when
                                ' the stored AltPart equals the part. The "R" and "T" cases apply
                                ' the same adjustment.
                                CsgnSet.Seek("=", PartNo, ToArea)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    '# if not (Posted = Transfer and trfStatus = transfer) then reverse the POQty 
                                    If TransStatus = "R" Then
                                        If AltPart = PartNo Then
                                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - SupplierNo
                                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                                        End If
                                    End If
                                    If TransStatus = "T" Then
                                        If AltPart = PartNo Then
                                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - SupplierNo
                                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                                        End If
                                    End If
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                ' The line is deleted last, after all its field values have been
                                ' read for the reversal.
                                DeleteRec(StkSet)
                            End If
                        End If
                    Next
                End If
            End If
            ' Also reached when DeletedRows is empty or all UIDs were skipped.
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Sub UpdateBranchTransferSQL()

    End Sub


    ''' <summary>
    ''' Builds a DataTable with the STKTRANS columns of a query filtered to ID 'Z1', adds extra
    ''' columns and appends one row per stkO line. It then deletes the TrnList rows for trnID and
    ''' passes the table to the stored procedure GenTrnList. Errors are logged and give False;
    ''' Status is not changed.
    ''' </summary>
    Public Function CreateTrnList() As Boolean
        Dim recValues As Integer
        '--------------------------------------------------------
        ' Create Temporary Stock Datatable List
        '--------------------------------------------------------
        Dim Trn As DataTable
        '--------------------------------------------------------
        Dim Nett, Profit As Double
        Dim Price As Double
        Dim UnitCost As Double
        Dim SalesTax As Double
        Dim TaxRate As Double
        Dim NettValue As Double
        Dim PreTaxPrice, TaxPrice As Double
        Dim SuppQty As Single

        Try
            Trn = New DataTable
            ' s here is the class-level string field. The For loop below declares its own Integer
            ' s, which hides the field only inside the loop, so the Delete statement after the
            ' loop reuses the field.
            s = "SELECT "
            s = s & "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s = s & "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s = s & " from STKTRANS where ID ='Z1'"
            Trn = getD(s).Tables(0)
            '------------------------------------------------------------------------------------------
            '   Add in Extra Columns for TrnList Table
            '------------------------------------------------------------------------------------------
            Trn.Columns.Add("RefPart", Type.GetType("System.String"))
            Trn.Columns.Add("DutyRate", Type.GetType("System.Double"))
            Trn.Columns.Add("Markup", Type.GetType("System.String"))
            Trn.Columns.Add("Price1", Type.GetType("System.Double"))
            Trn.Columns.Add("Price2", Type.GetType("System.Double"))
            Trn.Columns.Add("Price3", Type.GetType("System.Double"))
            Trn.Columns.Add("Price4", Type.GetType("System.Double"))
            Trn.Columns.Add("Price5", Type.GetType("System.Double"))
            Trn.Columns.Add("Price6", Type.GetType("System.Double"))
            Trn.Columns.Add("StktransUID", Type.GetType("System.Double"))
            Trn.Columns.Add("ProductUID", Type.GetType("System.Double"))
            Trn.Columns.Add("ProdGrphUID", Type.GetType("System.Double"))
            Trn.Columns.Add("ProdAltUID", Type.GetType("System.Double"))
            Trn.Columns.Add("ProdCsgnUID", Type.GetType("System.Double"))
            Trn.Columns.Add("ProdLcnUID", Type.GetType("System.Double"))
            Trn.Columns.Add("CsgnGrphUID", Type.GetType("System.Double"))
            Trn.Columns.Add("KitCost", Type.GetType("System.Double"))
            '----------------------------------------------------------------------------------------
            ' Add Stock Detail in Temporary Datatable
            '----------------------------------------------------------------------------------------
            Dim row As DataRow
            ' With recsign at 1, SuppQty and Nett keep the sign they had in the input.
            Dim recsign As Integer = 1
            For s As Integer = 1 To stkO.Length - 1
                SuppQty = Val(getO(stkO, s, "Supp")) * recsign
                UnitCost = Val(getO(stkO, s, "UnitCost"))
                Price = Val(getO(stkO, s, "Price"))
                Nett = Val(getO(stkO, s, "Nett")) * recsign
                ' TaxPCSQL reads PbsinfoDS; if no table is loaded there, this throws and the
                ' method logs and returns False.
                TaxRate = TaxPCSQL(getO(stkO, s, "TaxCode"))
                row = Trn.NewRow()
                row("ID") = trnID
                row("Lne") = Val(getO(stkO, s, "Lne") & "")
                row("Part") = Trim(getO(stkO, s, "Part") & "")
                row("Desc") = Trim(getO(stkO, s, "Desc") & "")
                row("Ord") = Val(getO(stkO, s, "Ord") & "")
                ' Stored straight from the input, not multiplied by recsign like SuppQty.
                row("Supp") = Val(getO(stkO, s, "Supp") & "")
                ' The input field is named "BOrd", but the table column is BkOrd.
                row("BkOrd") = Val(getO(stkO, s, "BOrd") & "")
                row("TaxCode") = Trim(getO(stkO, s, "TaxCode") & "")
                row("RefPrice") = Val(getO(stkO, s, "RefPrice") & "")
                row("Disc") = Trim(getO(stkO, s, "Disc") & "")
                row("Price") = Price
                row("Nett") = Nett
                row("Cost") = UnitCost
                ' Profit, PreTaxPrice, TaxPrice and SalesTax are not computed in the loop, so they
                ' keep their default 0.
                row("Profit") = Profit
                row("SerialNo") = Trim(getO(stkO, s, "SerialNo") & "")
                ' RefNote and RefPart both receive the line's CustomerPart value.
                row("RefNote") = Trim(getO(stkO, s, "CustomerPart") & "")
                row("RefPart") = Trim(getO(stkO, s, "CustomerPart") & "")
                row("PartsLabour") = Trim(getO(stkO, s, "PartsLabour") & "")
                row("FOB") = Val(getO(stkO, s, "FOB") & "")
                row("PreTaxPrice") = PreTaxPrice
                row("TaxPrice") = TaxPrice
                row("Freight") = Val(getO(stkO, s, "Freight") & "")
                row("SalesTax") = SalesTax
                row("StktransUID") = Val(getO(stkO, s, "UID") & "")
                row("ProductUID") = 0
                row("ProdGrphUID") = 0
                row("ProdAltUID") = 0
                row("ProdCsgnUID") = 0
                row("ProdLcnUID") = 0
                row("CsgnGrphUID") = 0
                row("KitCost") = -1
                Trn.Rows.Add(row)
            Next
            '----------------------------------------------------------------------------------
            '  Delete Trnlist entries
            '----------------------------------------------------------------------------------
            s = "Delete TrnList where ID = '" & trnID & "'"
            ' A True result from UpdateD is treated as failure and stops the method before
            ' GenTrnList runs.
            UpdatedRecords = UpdateD(s)
            If UpdatedRecords = True Then Throw New Exception("Error Deleting TRNList ")
            '------------------------------------------------------------------------------------------
            '  POST Data Table into SQL Stored Procedure GenTrnList
            '------------------------------------------------------------------------------------------
            Using connect As New SqlConnection(SQLConnectionString)
                ' The Using blocks close and dispose the connection and command even when
                ' ExecuteNonQuery throws.
                Using cmd As New SqlCommand("GenTrnList", connect)
                    connect.Open()
                    cmd.CommandType = CommandType.StoredProcedure
                    ' SqlClient sends a DataTable value as a structured, table-valued parameter
                    ' named @trn.
                    Dim param As SqlParameter = cmd.Parameters.AddWithValue("@trn", Trn)
                    recValues = cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------------------------------------------------------------------
    '   DAO Class Code 
    '--------------------------------------------------------------------------------------------------------------------------------------------

    Dim Activated999 As Boolean = False
    ''' <summary>
    ''' Set to "PBO.MDB" or "PBS.MDB" by OpenRecordsets to name the file that holds the transaction
    ''' tables.
    ''' </summary>
    Dim trn999DB As String = ""

    ''' <summary>
    ''' Opens both MDB files and the table recordsets used for posting. PbsTrans and Stktrans come
    ''' from PBO.Mdb when BusInfo's Activated999 is True and from PBS.Mdb otherwise; the rest always
    ''' come from PBS.Mdb. Must run before any method that Seeks or reads these recordsets.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        ' DAO Seek works only on a table recordset with an index set. CsgnSet is sought with part
        ' and area together, so its "Part" index covers both.
        CsgnAreaSet.Index = "Area"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        PbsSet.Index = "UID"
        StkSet.Index = "UID"
        ' Info, PBSInfo and BusInfo values are always read from their first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' Closes each object that was opened, recordsets before databases. The first exception stops
    ''' the sequence, leaving the later objects open, and returns False with errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            If Infoset IsNot Nothing Then Infoset.Close()
            If Pbsinfoset IsNot Nothing Then Pbsinfoset.Close()
            If Businfoset IsNot Nothing Then Businfoset.Close()
            If Prodset IsNot Nothing Then Prodset.Close()
            If CsgnSet IsNot Nothing Then CsgnSet.Close()
            If PbsSet IsNot Nothing Then PbsSet.Close()
            If StkSet IsNot Nothing Then StkSet.Close()
            If CsgnAreaSet IsNot Nothing Then CsgnAreaSet.Close()
            If Pbsdb IsNot Nothing Then Pbsdb.Close()
            If Pbodb IsNot Nothing Then Pbodb.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For a new transfer (header UID 0), NextNumberSeriesDAO issues TransferNo and also advances
    ''' and sets recBatchNo. For an existing transfer, TransferNo is reused from the stored PbsTrans
    ''' InvNo, and a new from-area batch number is taken. If that UID is not found, TransferNo keeps
    ''' its earlier value.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            Infoset.MoveFirst()
            If Val(getO(pbsO, 1, "UID")) = 0 Then 'New Transfer
                TransferNo = NextNumberSeriesDAO("B")
            Else
                Dim uid As Double = Val(getO(pbsO, 1, "uid"))
                PbsSet.Seek("=", uid)
                If Not PbsSet.NoMatch Then TransferNo = Trim(PbsSet.Fields("InvNo").Value & "")
                recBatchNo = NextBatchNo(FromArea)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of InfoUpdateDAO for SQL. For an existing transfer it keeps the stored BatchNo
    ''' and InvNo instead of drawing a new batch. Zero matching rows leave both fields unchanged.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        Try
            If Val(getO(pbsO, 1, "UID")) = 0 Then 'New Transfer
                TransferNo = NextNumberSeriesSQL("B")
            Else
                Dim uid As Double = Val(getO(pbsO, 1, "uid"))
                Dim dt As DataTable = getD("Select BatchNo,InvNo from Pbstrans where UID = " & uid).Tables(0)
                If dt.Rows.Count > 0 Then
                    recBatchNo = Val(dt.Rows(0)("BatchNo").Value & "")
                    TransferNo = Trim(dt.Rows(0)("InvNo").Value & "")
                End If
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the transfer header row: it edits the PbsTrans row with the header UID or adds one
    ''' when UID is 0. Optional text fields are copied only when non-empty, trimmed and cut to the
    ''' column size; for example, "ABCDEFG" into a size-5 column stores "ABCDE". It returns False
    ''' with errorMessage on failure.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Try
            If Val(getO(pbsO, 1, "UID")) > 0 Then
                PbsSet.Seek("=", Val(getO(pbsO, 1, "UID")))
                ' A UID that is not found returns False without throwing; the caller then throws
                ' using errorMessage.
                If PbsSet.NoMatch Then
                    errorMessage = "UID: " & Trim(getO(pbsO, 1, "UID")) & " not found..."
                    Return False
                End If
                If EditRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If
            ' ID combines "BT" with the transfer number, for example "BT104" for TransferNo "104";
            ' the same ID goes on every StkTrans line.
            PbsSet.Fields("ID").Value = "BT" & Trim(TransferNo)
            PbsSet.Fields("TrnType").Value = "BT"
            PbsSet.Fields("InvNo").Value = Trim(TransferNo)
            ' Left cuts the status to the Status column size, so a one-character column keeps just
            ' the letter.
            PbsSet.Fields("Status").Value = Left(TransferStatus, PbsSet.Fields("Status").Size)
            PbsSet.Fields("Area").Value = FromArea
            PbsSet.Fields("ToArea").Value = ToArea
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "DelNme")) > "" Then PbsSet.Fields("DelNme").Value = Left(Trim(getO(pbsO, 1, "DelNme")), PbsSet.Fields("DelNme").Size)
            If Trim(getO(pbsO, 1, "DelAd1")) > "" Then PbsSet.Fields("DelAd1").Value = Left(Trim(getO(pbsO, 1, "DelAd1")), PbsSet.Fields("DelAd1").Size)
            If Trim(getO(pbsO, 1, "DelAd2")) > "" Then PbsSet.Fields("DelAd2").Value = Left(Trim(getO(pbsO, 1, "DelAd2")), PbsSet.Fields("DelAd2").Size)
            If Trim(getO(pbsO, 1, "DelAd3")) > "" Then PbsSet.Fields("DelAd3").Value = Left(Trim(getO(pbsO, 1, "DelAd3")), PbsSet.Fields("DelAd3").Size)
            If Trim(getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            If Trim(getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            ' Dates are written as text in "dd/MMM/yyyy"; the month abbreviation follows the
            ' current culture.
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(getO(pbsO, 1, "UserID")) > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim(getO(pbsO, 1, "Message")) > "" Then PbsSet.Fields("Message").Value = Left(Trim(getO(pbsO, 1, "Message") & ""), PbsSet.Fields("Message").Size)
            PbsSet.Fields("EnteredFrom").Value = "BT"
            ' Captured before UpdateRec from the ID just assigned; PostingID feeds
            ' StorePostingData and _TransactionID is exposed through TransactionID.
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function PbsupdateSQL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Posts each stkO line with a non-blank part. For a line that already exists (UID &gt; 0), it
    ''' first undoes the stock effects of the stored version using the stored part, areas, status
    ''' and Supp. It then applies TransQty per TransferStatus to the from-area, TRNST and to-area
    ''' consignment rows and writes the StkTrans line. For "F" it also adds a matching "BF" receipt
    ''' line.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim PartNo, LinePart As String
        Dim TransQty As Single
        Dim Lne As Integer
        Dim Valid As Boolean
        Try
            For s As Integer = 1 To stkO.Length - 1
                PartNo = Trim(getO(stkO, s, "Part"))
                TransQty = Val(getO(stkO, s, "Qty"))
                Lne = Val(getO(stkO, s, "Lne"))
                Valid = False
                ' String comparison against 20 spaces skips blank parts; any trimmed part starting
                ' with a character above space, such as "A1", passes.
                If PartNo > Space(20) Then
                    ' Items is a class field, so it keeps counting across calls on the same
                    ' instance.
                    Items = Items + 1 ' List of Part with > 0 Qty
                    '------------------------------------------------------------------------------------------------------
                    '  Handle existing RECORDS
                    '------------------------------------------------------------------------------------------------------
                    Dim LineFromArea As String = ""
                    Dim LineToArea As String = ""
                    Dim TransStatus As String = ""
                    Dim SupplierNo As Single = 0
                    Dim AltPart As String = ""

                    ' The undo step uses the stored line's values, not the incoming ones, so a
                    ' changed part or area is undone where it was first posted.
                    If Val(getO(stkO, s, "UID")) > 0 Then
                        StkSet.Seek("=", Val(getO(stkO, s, "UID")))
                        If StkSet.NoMatch Then
                            Throw New Exception("Line not found with UID " & Val(getO(stkO, s, "UID")))
                        Else
                            LinePart = Trim(StkSet.Fields("Part").Value & "")
                            LineFromArea = Trim(StkSet.Fields("FromArea").Value & "")
                            LineToArea = Trim(StkSet.Fields("ToArea").Value & "")
                            TransStatus = Mid(UCase(Trim(StkSet.Fields("Status").Value & "")), 1, 1)
                            SupplierNo = Val(StkSet.Fields("Supp").Value & "")
                            AltPart = Trim(StkSet.Fields("AltPart").Value & "")
                        End If

                        Prodset.Seek("=", LinePart)
                        If Prodset.NoMatch Then
                            Throw New Exception("Error StkUpdate Part:" & LinePart & " Not Found")
                        End If
                        ' Same undo rules as StkDeleteRowsDAO: "R" takes back the from-area order
                        ' quantity, and "T" under a "T" header returns stock to the from-area.
                        CsgnSet.Seek("=", LinePart, LineFromArea)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            '# if Posted = PickSlip then restore the Pick Qty (reverse pick slip)
                            If TransStatus = "R" Then
                                '# Reverse the Pick Slip updates (Order Qty and Order Value)
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - SupplierNo
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                            End If
                            '# if posted = Transfer and TransStatus = transfer then reverse the In stock updates 
                            If TransStatus = "T" And TransferStatus = "T" Then
                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + SupplierNo
                                CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                        '# if  (Transfer and TransStatus = transfer) then deduct the In stock 
                        If TransStatus = "T" Then
                            ' The stored "T" quantity leaves TRNST whatever the new header status
                            ' is.
                            CsgnSet.Seek("=", LinePart, "TRNST")
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - SupplierNo
                                CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If
                        ' In the to-area the supplier order quantity is undone only when the
                        ' stored AltPart equals the part.
                        CsgnSet.Seek("=", LinePart, LineToArea)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            '# if not (Posted = Transfer and trfStatus = transfer) then reverse the POQty 
                            If TransStatus = "R" Then
                                If AltPart = LinePart Then
                                    CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - SupplierNo
                                    CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                                End If
                            End If
                            If TransStatus = "T" Then
                                If AltPart = LinePart Then
                                    CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - SupplierNo
                                    CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - (Val(Prodset.Fields("AveCost").Value & "") * SupplierNo)
                                End If
                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                    End If


                    ' The apply step uses the header FromArea and ToArea fields, not the line's
                    ' stored areas. Missing consignment rows are created with just Part and Area
                    ' set.
                    Prodset.Seek("=", PartNo)
                    If Prodset.NoMatch Then Throw New Exception("Error StkUpdate Part:" & PartNo & " Not Found")
                    CsgnSet.Seek("=", PartNo, FromArea)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    Else
                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        CsgnSet.Fields("Part").Value = PartNo
                        CsgnSet.Fields("Area").Value = FromArea
                    End If
                    '------------------------------
                    If TransferStatus = "R" Then  'Reverse the Pick Updates (Order Qty and Order Value)
                        ' "R" raises the from-area order quantity and value. For example, TransQty
                        ' 4 at AveCost 2.5 adds 4 and 10.
                        CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + TransQty
                        CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") + (Val(Prodset.Fields("AveCost").Value & "") * TransQty)
                    End If
                    If TransferStatus = "T" Then
                        ' "T" takes the stock out of the from-area; the block below places it in
                        ' the TRNST row.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - TransQty
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                    End If
                    If TransferStatus = "F" Then
                        ' Under "F" the from-area is debited unless the stored line was "T",
                        ' because that stock already left the from-area. Example: a stored "T"
                        ' line of 5 moved 5 from area A to TRNST. Posted again as "F", the undo
                        ' step removes 5 from TRNST, A is left alone here and the to-area gains 5,
                        ' giving A -5, TRNST 0 and the to-area +5 overall.
                        If Val(getO(stkO, s, "UID")) = 0 Or (Val(getO(stkO, s, "UID")) > 0 And TransStatus <> "T") Then  'Reverse the Transfer Updates (Transfer Out)
                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - TransQty
                            CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        End If
                    End If
                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    '------------------------------
                    If TransferStatus = "T" Then
                        ' The TRNST row is created on first use, so transit stock always has a row
                        ' to hold it.
                        CsgnSet.Seek("=", PartNo, "TRNST")
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            CsgnSet.Fields("Part").Value = PartNo
                            CsgnSet.Fields("Area").Value = "TRNST"
                        End If
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + TransQty
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                    '-------------------------------
                    '-------------------------------
                    CsgnSet.Seek("=", PartNo, ToArea)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    Else
                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        CsgnSet.Fields("Part").Value = PartNo
                        CsgnSet.Fields("Area").Value = ToArea
                    End If
                    ' "R" raises the to-area supplier order quantity and value, mirroring the
                    ' from-area order quantity.
                    If TransferStatus = "R" Then
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") + TransQty
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") + (Val(Prodset.Fields("AveCost").Value & "") * TransQty)
                    End If
                    ' AltPart holds the stored line's value and is "" for a new line, so this
                    ' branch changes nothing for new lines.
                    If TransferStatus = "T" Then
                        If AltPart = PartNo Then
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") + TransQty
                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") + (Val(Prodset.Fields("AveCost").Value & "") * TransQty)
                        End If
                    End If
                    If TransferStatus = "F" Then
                        ' "F" puts the received quantity straight into the to-area stock.
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + TransQty
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                    End If
                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    '----------------------------
                    If Val(getO(stkO, s, "UID")) > 0 Then
                        StkSet.Seek("=", Val(getO(stkO, s, "UID")))
                        If StkSet.NoMatch Then
                            Throw New Exception("Transfer not found with UID " & Val(getO(stkO, s, "UID")))
                        Else
                            If EditRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                    Else
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                    StkSet.Fields("ID").Value = "BT" & Trim(TransferNo)
                    StkSet.Fields("TrnType").Value = "BT"
                    StkSet.Fields("BatchNo").Value = recBatchNo
                    StkSet.Fields("Status").Value = TransferStatus
                    StkSet.Fields("FromArea").Value = FromArea
                    StkSet.Fields("ToArea").Value = ToArea
                    ' AltPart is set only for "R" lines, which is what later lets the undo steps
                    ' reverse the to-area order quantity.
                    If TransferStatus = "R" Then
                        StkSet.Fields("AltPart").Value = Trim(PartNo)
                    End If
                    If PartNo > "" Then StkSet.Fields("Part").Value = Left(PartNo, StkSet.Fields("Part").Size)
                    If Trim(getO(stkO, s, "Desc")) > "" Then StkSet.Fields("Desc").Value = Left(Trim(getO(stkO, s, "Desc") & ""), StkSet.Fields("Desc").Size)
                    StkSet.Fields("Ord").Value = TransQty
                    StkSet.Fields("Supp").Value = TransQty
                    StkSet.Fields("InvNo").Value = TransferNo
                    StkSet.Fields("Reference").Value = "Transfer"
                    If OrderNo > "" Then StkSet.Fields("OrderNo").Value = Left(OrderNo, StkSet.Fields("OrderNo").Size)
                    ' DueDate and ShipDate are filled only when empty, so an edited line keeps its
                    ' earlier dates. DueDate takes the Info date and ShipDate the header due date.
                    If IsDBNull(StkSet.Fields("DueDate").Value) Then StkSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If IsDBNull(StkSet.Fields("ShipDate").Value) Then StkSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
                    StkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If Trim(getO(pbsO, 1, "SalesMan")) > "" Then StkSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), StkSet.Fields("SalesMan").Size)
                    StkSet.Fields("Price").Value = Val(Prodset.Fields("AveCost").Value & "")
                    StkSet.Fields("Nett").Value = Val(Prodset.Fields("AveCost").Value & "") * TransQty
                    StkSet.Fields("EnteredFrom").Value = "BT"
                    StkSet.Fields("Lne").Value = Lne
                    ' Stock snapshots are taken after the consignment updates, so they already
                    ' include this line. They are skipped for an edited line under "F".
                    If TransferStatus <> "F" Or (TransferStatus = "F" And Val(getO(stkO, s, "UID")) = 0) Then
                        ' getInStkQtyDAO moves the CsgnSet and CsgnAreaSet positions; each later
                        ' use Seeks again first.
                        StkSet.Fields("Instkqty").Value = getInStkQtyDAO(getO(stkO, s, "Part"), "ALL", True)
                        StkSet.Fields("WHQty").Value = getInStkQtyDAO(getO(stkO, s, "Part"), FromArea, True)
                    End If
                    If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    ' Under "F" a second line is added as the receiving side: ID "BF" plus the
                    ' transfer number, both areas set to ToArea, and a batch number from the
                    ' to-area counter.
                    If TransferStatus = "F" Then
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        StkSet.Fields("ID").Value = "BF" & Trim(TransferNo)
                        StkSet.Fields("TrnType").Value = "BF"
                        ' This local hides the class field recBatchNo, so the field keeps the
                        ' from-area batch used for the "BT" rows.
                        Dim recBatchNo As Double = NextBatchNo(ToArea)
                        StkSet.Fields("BatchNo").Value = recBatchNo
                        StkSet.Fields("Status").Value = TransferStatus
                        StkSet.Fields("FromArea").Value = ToArea
                        StkSet.Fields("ToArea").Value = ToArea
                        If PartNo > "" Then StkSet.Fields("Part").Value = Left(PartNo, StkSet.Fields("Part").Size)
                        If Trim(getO(stkO, s, "Desc")) > "" Then StkSet.Fields("Desc").Value = Left(Trim(getO(stkO, s, "Desc") & ""), StkSet.Fields("Desc").Size)
                        StkSet.Fields("Ord").Value = TransQty
                        StkSet.Fields("Supp").Value = TransQty
                        StkSet.Fields("InvNo").Value = TransferNo
                        StkSet.Fields("Reference").Value = "Transfer"
                        If OrderNo > "" Then StkSet.Fields("OrderNo").Value = Left(OrderNo, StkSet.Fields("OrderNo").Size)
                        StkSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        StkSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
                        StkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        If Trim(getO(pbsO, 1, "SalesMan")) > "" Then StkSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), StkSet.Fields("SalesMan").Size)
                        StkSet.Fields("Price").Value = Val(Prodset.Fields("AveCost").Value & "")
                        StkSet.Fields("Nett").Value = Val(Prodset.Fields("AveCost").Value & "") * TransQty
                        StkSet.Fields("EnteredFrom").Value = "BT"
                        StkSet.Fields("Lne").Value = Lne
                        StkSet.Fields("Instkqty").Value = getInStkQtyDAO(getO(stkO, s, "Part"), "ALL", True)
                        StkSet.Fields("WHQty").Value = getInStkQtyDAO(getO(stkO, s, "Part"), ToArea, True)
                        If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function TransferUpdateSQL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Issues the next transfer number. When BusInfo's CsgnInvoiceNumbers is True it uses the
    ''' CsgnArea counter of FromArea, or ToArea if FromArea is empty; otherwise it uses the Info
    ''' counter. With the default UpdateCounter of -1 it increments TransferNo, advances and stores
    ''' the batch counter into recBatchNo, and saves both. Any other value returns the next number
    ''' without writing. The result is the BusInfo prefix plus the number, for example prefix "BR"
    ''' and counter 41 give "BR42".
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, Optional ByVal UpdateCounter As Integer = -1) As String
        Dim NextInvNo As Double
        If Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If FromArea > "" Then CsgnAreaSet.Seek("=", FromArea) Else CsgnAreaSet.Seek("=", ToArea)
            If Not CsgnAreaSet.NoMatch Then
                If UpdateCounter = -1 Then
                    EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                    NextInvNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    UpdateRec(CsgnAreaSet)
                Else
                    NextInvNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                ' An area not found in CsgnArea yields number 0, so the result is just the prefix
                ' followed by "0".
                NextInvNo = 0 'Don't crash program ...
            End If
        Else
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                NextInvNo = Val(Infoset.Fields("TransferNo").Value & "")
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                UpdateRec(Infoset)
            Else
                NextInvNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If
        ' Str puts a leading space before a positive number, so Trim is needed to join it tightly
        ' to the prefix.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NextInvNo))
    End Function

    ''' <summary>
    ''' Returns the next batch number for an area. It uses CsgnArea.Batchno when the area is
    ''' non-empty and per-area numbering is on, and Info.Recbatchno otherwise. With UpdateCounter -1
    ''' the new value is saved. For example, Batchno 7 returns 8 and stores 8, while any other
    ''' UpdateCounter returns 8 and leaves 7. An unknown area returns 0.
    ''' </summary>
    Public Function NextBatchNo(ByVal area As String, Optional ByVal UpdateCounter As Integer = -1) As Long
        Dim NextTrnNo As Double = 0
        If area > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            CsgnAreaSet.Seek("=", area)
            If Not CsgnAreaSet.NoMatch Then
                NextTrnNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = NextTrnNo
                    UpdateRec(CsgnAreaSet)
                End If
            Else
                NextTrnNo = 0 'Don't crash program ...
            End If
        Else
            NextTrnNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = NextTrnNo
                UpdateRec(Infoset)
            End If
        End If
        Return NextTrnNo
    End Function

    ''' <summary>
    ''' SQL version of NextNumberSeriesDAO. It always uses FromArea for the per-area counter, with
    ''' no fallback to ToArea. Single quotes in the area are doubled so the value stays inside its
    ''' string literal. The SQL Server OUTPUT clause returns the incremented counters from the
    ''' UPDATE itself. The per-area flag comes from BusinfoDS, which needs a loaded table.
    ''' </summary>
    Public Function NextNumberSeriesSQL(ByVal QOI As String, Optional ByVal UpdateCounter As Integer = -1) As String
        Dim NextInvNo As Double
        Dim ds As New DataSet
        Dim areaKey As String = Replace(FromArea, "'", "''")
        'Lookup Prefix from BusInfo
        If BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") <> False Then
            'Lookup InvNo for this Area
            If getD("Select * from CsgnArea where Area = '" & areaKey & "'").Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    ' Both counters advance and are read back in one statement.
                    Dim counters = getD("Update CsgnArea set TransferNo=TransferNo + 1,BatchNo=BatchNo + 1 output inserted.TransferNo, inserted.BatchNo where Area = '" & areaKey & "'").Tables(0).Rows(0)
                    NextInvNo = Val(counters("TransferNo"))
                    recBatchNo = Val(counters("BatchNo"))
                Else
                    NextInvNo = Val(getD("Select TransferNo from CsgnArea where Area = '" & areaKey & "'").Tables(0).Rows(0)("TransferNo")) + 1
                End If
            Else
                NextInvNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                Dim counters = getD("Update Info set TransferNo=TransferNo + 1,RecBatchNo=RecBatchNo + 1 output inserted.TransferNo, inserted.RecBatchNo").Tables(0).Rows(0)
                NextInvNo = Val(counters("TransferNo"))
                recBatchNo = Val(counters("RecBatchNo"))
            Else
                NextInvNo = Val(getD("Select TransferNo from Info").Tables(0).Rows(0)("TransferNo")) + 1
            End If
        End If
        ' The prefix is read from BusInfo each call rather than from BusinfoDS.
        Return Trim(getD("Select Prefix from BusInfo").Tables(0).Rows(0)("Prefix") & "") & Trim(Str(NextInvNo))
    End Function

    ''' <summary>
    ''' Maps tax codes "A" to "H" to the matching PBSInfo TaxRate column; any other code gives 0.
    ''' The Single is returned as text, for example 15 becomes "15".
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim pc As Single = 0
        If Cde = "A" Then pc = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then pc = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then pc = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then pc = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then pc = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then pc = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then pc = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then pc = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return pc
    End Function

    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim pc As Single = 0
        ' Appending "" turns a DBNull rate into an empty string, which Val reads as 0.
        If Cde = "A" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateA") & "")
        If Cde = "B" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateB") & "")
        If Cde = "C" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateC") & "")
        If Cde = "D" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateD") & "")
        If Cde = "E" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateE") & "")
        If Cde = "F" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateF") & "")
        If Cde = "G" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG") & "")
        If Cde = "H" Then pc = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateH") & "")
        Return pc
    End Function
    '----------------------------------------------------------------------------------------------------------------------
    Private Function StorePostingData(ByVal dbLocation As String, ByVal dbPwd As String, ByVal dx As String, ByVal TransactionType As String) As Boolean
        ' Adds one PostData row holding the raw transaction text, the PostingID set by
        ' PbsupdateDAO and the given type. PBSPost.Mdb is created by copying PBZPost.Mdb when
        ' missing. It opens and closes its own database through the shared DBEngine, and its
        ' parameters hide the class fields of the same names.
        Dim Postingset As DAO.Recordset
        Dim Postingdb As DAO.Database
        Dim UID As Double
        Try
            If Not System.IO.File.Exists(dbLocation & "\PBSPost.Mdb") Then FileCopy(dbLocation & "\PBZPost.Mdb", dbLocation & "\PBSPost.Mdb")
            Postingdb = DBEngine.OpenDatabase(dbLocation & "\PBSPost.Mdb", False, False, ";pwd=" & dbPwd)
            Postingset = Postingdb.OpenRecordset("PostData")
            AddNewRec(Postingset)
            Postingset.Fields("PostingDate").Value = Now.Date.ToString("dd/MMM/yyyy")
            Postingset.Fields("PostingData").Value = dx
            Postingset.Fields("PostingID").Value = PostingID
            Postingset.Fields("TransactionType").Value = TransactionType
            ' UID is read after AddNewRec and before UpdateRec.
            UID = Val(Postingset.Fields("UID").Value & "")
            UpdateRec(Postingset)
            Postingset.Close()
            Postingdb.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ' Returns Qty of InStock for Product CGPart
    '-------------------------------------------------------------------------------------------
    Public Function getInStkQtyDAO(ByVal CGPart As String, Optional ByVal Area As String = "ALL", Optional ByVal CsgnYN As Boolean = False) As Single
        ' With CsgnYN False it returns Product.InStkQty for the part. With "ALL" (any case) it
        ' adds InStkQty over the part's consignment rows whose area has no "#", has a CsgnArea row
        ' and is not Excluded. For example, areas A (5), B# (3) and an excluded C (2) give 5. A
        ' named area returns that one row's quantity, and an empty area returns 0.
        Dim InstkQty As Single = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then InstkQty = Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Positions at the first index entry not below (part, Null); the loop then walks
                ' forward while the Part value stays the same.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then
                                If CsgnAreaSet.Fields("Exclude").Value = False Then
                                    InstkQty += Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' The EOF check stops the walk when the last consignment row belongs to
                        ' this part.
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then
                    InstkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If
        Return InstkQty
    End Function

End Class
