' Reverses and deletes one branch stock transfer held in an Access database through DAO, reporting
' progress via the Status property and its StatusChanged event. ProcessTransaction moves into the
' database folder and picks the SQL or DAO path. The DAO path opens the recordsets, starts a
' transaction, and walks the transfer's Stktrans lines to undo their effect on ProdCsgn
' quantities. It then deletes the lines and the PbsTrans header and bumps BusInfo.LastPostingUID.
' Errors roll the transaction back and surface as a Status starting with "!".
Imports System.IO
Imports DAO

Public Class DeleteBranchTransfer

    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb; OpenRecordsets appends the file names to it.
    ''' </summary>
    Public Property dbLocation As String
    ''' <summary>
    ''' ID of the PbsTrans row to delete; after a successful delete it is rewritten as "Delete~_"
    ''' plus the ID, e.g. "T100" becomes "Delete~_T100".
    ''' </summary>
    Public Property dxTransaction As String

    Private _Status As String

    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires only on a real change, so setting "Finalising Update ..." twice in a
            ' row raises it once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' Outputs set only on success: TransactionID receives the deleted ID and PostingUID the new
    ''' LastPostingUID.
    ''' </summary>
    Public Property TransactionID As String
    Public Property PostingUID As Double
    Dim trnID As String = ""
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim memory_stream As New MemoryStream()
    Dim stream_writer As New StreamWriter(memory_stream)

    Dim sSQL As String = ""
    Dim UpdatedRecords As Boolean = False
    Dim pbsO() As String
    Dim stkO() As String

    Dim PBSDateDT As Date
    Dim DueDateDT As Date
    Dim EntryDateDT As Date
    Dim PayDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim CustomerDS As New DataSet
    Dim s As String
    Dim c As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Dim dbOpen As Boolean = False

    Dim DBEngine As New DAO.DBEngine

    Dim Pbsdb As Database, Pbodb As Database
    Dim Infoset As Recordset, Pbsinfoset As Recordset, Businfoset As Recordset, Prodset As Recordset, CsgnSet As Recordset, PbsSet As Recordset, StkSet As Recordset, CsgnAreaSet As Recordset
    Dim DBBeginTrans As Integer

    Dim Mth As Integer, Yr As Integer, PbsDate As String, FromArea As String, ToArea As String, TransferStatus As String, PBSUser As String, DueDate As String, OrderNo As String, Reference As String
    Dim SalesMan As String
    Dim Note As String, GSTIncPrice As Boolean, recBatchNo As Double, ToBatchNo As Double, TransferNo As String
    Dim SubTotal As Double, Freight As Double, SalesTax As Double, Total As Double
    Dim CsgnQty As Single, PrimaryGSTRate As Single
    Dim PostingID As String, Items As Integer

    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

    Public Sub ProcessTransaction()
        Try
            Dim dxID As String
            dxID = _dxTransaction
            ' The current directory and drive are saved so they can be restored after the database
            ' work.
            Dim cdir As String = CurDir()
            ChDir(dbLocation)
            ' ChDir alone does not switch drives, so a path such as "D:\Data" also needs
            ' ChDrive("D").
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' String comparison with "" is true for any non-empty ID.
            If dxID > "" Then
                ' A non-empty SQL connection string selects the SQL path; otherwise the DAO files
                ' in dbLocation are used.
                If PBS.getSLQConnectionString() > "" Then
                    DeleteBranchTransferSQL(dxID)
                Else
                    DeleteBranchTransferDAO(dxID)
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(cdir, 2, 1) = ":" Then
                ChDrive(Mid(cdir, 1, 1))
            End If
            ChDir(cdir)
        Catch Ex As Exception
            Status = "!" + Ex.Message
        End Try

    End Sub

    Private Sub DeleteBranchTransferDAO(ByVal dxID As Object)
        Dim SelectSQL As String

        Try
            ' The flag stays False until BeginTrans succeeds, so the Catch block calls Rollback
            ' only when a transaction is actually open.
            DBBeginTrans = False
            OpenRecordsets()
            DBEngine.BeginTrans()
            DBBeginTrans = True
            Status = "Deleting Branch Transfer..."

            ' Seek works because OpenRecordsets set PbsSet.Index to "ID"; a missing header aborts
            ' before any stock figure is touched.
            PbsSet.Seek("=", dxID)
            If PbsSet.NoMatch Then Throw New Exception("Error Matching ID:" & dxID)

            Dim strPart As String = "", sngQty As Double = 0, strFrom As String = "", strTo As String = "", strType As String = "", sngSupp As Single = 0, strSuppPart As String = ""
            ' The IN clause reads Stktrans from whichever file OpenRecordsets chose. The bare file
            ' name is found because ProcessTransaction changed into dbLocation. Single quotes in
            ' the ID are doubled so they stay inside the literal.
            SelectSQL = "Select * from Stktrans in " & trn999DB & " where ID = '" & Replace(CStr(dxID), "'", "''") & "'"
            Dim Recset2 As Recordset = Pbsdb.OpenRecordset(SelectSQL)
            If Recset2.RecordCount > 0 Then
                Recset2.MoveFirst()
                While Recset2.EOF = False
                    strPart = Trim(Recset2.Fields("Part").Value & "")
                    strFrom = Trim(Recset2.Fields("FromArea").Value & "")
                    strTo = Trim(Recset2.Fields("ToArea").Value & "")
                    ' Only the first letter of Status counts, upper-cased, so "transfer" gives "T"
                    ' and "Requested" gives "R"; other letters change no quantities but the line
                    ' is still deleted.
                    strType = Mid(UCase(Trim(Recset2.Fields("Status").Value & "")), 1, 1)
                    sngSupp = Val(Recset2.Fields("Supp").Value & "")
                    strSuppPart = Trim(Recset2.Fields("AltPart").Value & "")

                    ' Get Product record
                    Prodset.Seek("=", strPart)
                    ' A missing product throws and rolls back every change made for earlier lines.
                    If Prodset.NoMatch = True Then
                        Throw New Exception("Error StkUpdate Part:" & strPart & " Not Found")
                    End If

                    ' Update From Qty & Total Cost
                    CsgnSet.Seek("=", strPart, strFrom) ' Part & Area
                    ' With no ProdCsgn row for the part and source area, the source update is
                    ' skipped without error.
                    If CsgnSet.NoMatch = False Then
                        If PBS.EditRec(CsgnSet) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        ' For "R" the job-order figures drop by the supplied quantity. For
                        ' example, JCOrdQty 5, Supp 2 and AveCost 4 give JCOrdQty 3 and JCOrdVal
                        ' lower by 8.
                        If strType = "R" Then
                            'JC Order Qty & Value
                            CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - sngSupp
                            CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * sngSupp
                        End If

                        ' For "T" the goods return to the source area. Example: InStkQty 10, Supp
                        ' 3 and AveCost 2.5 give 13 and InStkVal 32.5. The value is recomputed
                        ' from the new quantity, not adjusted.
                        If strType = "T" Then
                            'In Stock Qty & Value
                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + sngSupp
                            CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        End If
                        If PBS.UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' Transferred goods sit in the "TRNST" area, so the same quantity is taken out
                    ' of it. Example: 3 in transit minus Supp 3 leaves 0 with value 0.
                    If strType = "T" Then
                        CsgnSet.Seek("=", strPart, "TRNST")
                        If CsgnSet.NoMatch = False Then
                            If PBS.EditRec(CsgnSet) = False Then
                                Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            ' In Stock Qty & Value
                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - sngSupp
                            CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                            If PBS.UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If
                    End If

                    ' Update To Qty
                    CsgnSet.Seek("=", strPart, strTo) ' Part & Area
                    If CsgnSet.NoMatch = False Then
                        If PBS.EditRec(CsgnSet) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        ' Supplier order figures at the destination change only when AltPart
                        ' equals Part. "R" and "T" lines apply the same reduction.
                        If strType = "R" Then
                            'Supp Order Qty & Value
                            If strSuppPart = strPart Then
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - sngSupp
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * sngSupp
                            End If
                        End If

                        If strType = "T" Then
                            'Supp Order Qty & Value
                            If strSuppPart = strPart Then
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - sngSupp
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * sngSupp
                            End If
                        End If
                        If PBS.UpdateRec(CsgnSet) = False Then
                            Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' Each line is deleted after its quantities are applied, then MoveNext steps
                    ' past the deleted row.
                    PBS.DeleteRec(Recset2)
                    Recset2.MoveNext()
                End While
            End If
            Recset2.Close()

            ' The header goes last, after all its lines are gone, still inside the same
            ' transaction.
            PBS.DeleteRec(PbsSet)
            _TransactionID = CStr(dxID)
            _dxTransaction = "Delete~_" & dxID

            'Finally update the database postinguid
            Status = "Finalising Update ..."
            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' LastPostingUID is incremented within the transaction, e.g. 41 becomes 42, and that
            ' value is returned in PostingUID.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = CDbl(Businfoset.Fields("LastPostingUID").Value)
            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            Status = "Finalising Update ..."
            ' The flag is cleared after the commit, so a failed commit still calls Rollback.
            DBEngine.CommitTrans(0)
            DBBeginTrans = False
            ' Closing happens after commit, so a close failure reports an error although the
            ' deletion is already saved.
            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If
            Status = "Completed..."
        Catch Ex As Exception
            If DBBeginTrans = True Then DBEngine.Rollback()
            ' Runs whether or not opening finished; CloseRecordsets skips recordsets that were
            ' never assigned.
            CloseRecordsets()
            Status = "!" + Ex.Message
        End Try

    End Sub

    Private Sub DeleteBranchTransferSQL(ByVal dxID As Object)

    End Sub

    Private Sub OpenRecordsets()
        ' Both files are always opened, whichever one holds the transaction tables.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        ' Activated999 in BusInfo decides which file holds PbsTrans and Stktrans. trn999DB gives
        ' the matching file name for the IN clause.
        Activated999 = CBool(Businfoset.Fields("Activated999").Value)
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

        ' Set Index
        CsgnAreaSet.Index = "Area"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"

        'Go to first record for each table or very dependant on data.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    Private Function CloseRecordsets() As Boolean
        Try
            ' Each recordset is closed and cleared only if assigned, so the method works after a
            ' partial open and repeated calls are harmless.
            If Not Infoset Is Nothing Then Infoset.Close() : Infoset = Nothing
            If Not Pbsinfoset Is Nothing Then Pbsinfoset.Close() : Pbsinfoset = Nothing
            If Not Businfoset Is Nothing Then Businfoset.Close() : Businfoset = Nothing
            If Not Prodset Is Nothing Then Prodset.Close() : Prodset = Nothing
            If Not CsgnSet Is Nothing Then CsgnSet.Close() : CsgnSet = Nothing
            If Not PbsSet Is Nothing Then PbsSet.Close() : PbsSet = Nothing
            If Not StkSet Is Nothing Then StkSet.Close() : StkSet = Nothing
            If Not CsgnAreaSet Is Nothing Then CsgnAreaSet.Close() : CsgnAreaSet = Nothing
            If Not Pbsdb Is Nothing Then Pbsdb.Close() : Pbsdb = Nothing
            If Not Pbodb Is Nothing Then Pbodb.Close() : Pbodb = Nothing
            CloseRecordsets = True
        Catch Ex As Exception
            ' On failure the message is stored in PBS.errorMessage for the caller to include in
            ' its own exception text.
            PBS.errorMessage = Ex.Message
            CloseRecordsets = False
        End Try
        Return CloseRecordsets
    End Function
End Class
