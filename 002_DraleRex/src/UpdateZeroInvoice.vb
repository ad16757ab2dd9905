' Posts a zero-value "JN" journal record into the VelvatixTrans table of a DAO (Jet/Access)
' database, built from an encoded transaction string and written inside one database transaction.
' ProcessTransaction decodes the string into velvatixO and stkO rows, switches the working
' directory to dbLocation and calls SalesCredit. SalesCredit opens the recordsets, starts the
' transaction, runs ZeroInvoiceUpdate and increments the BusInfo posting counter, then commits or
' rolls back and closes everything. The numbering helpers read and bump counters either in the
' Info record or in a consignment area record, and they depend on recordsets that OpenRecordsets
' has opened. Progress and errors reach the caller only through Status and its StatusChanged
' event, with errors prefixed by "!".
Imports DAO
Public Class UpdateZeroInvoice
    ''' <summary>
    ''' Callers watch this event for progress; a message starting with "!" carries an exception's
    ''' text.
    ''' </summary>
    Public Event StatusChanged(value As String)

    Private _dbLocation As String
    ''' <summary>
    ''' Folder holding VELVATIX.Mdb and PBO.Mdb; ProcessTransaction also makes it the current
    ''' directory (and drive, when it starts with a letter and colon) while the run lasts.
    ''' </summary>
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded input read by ProcessTransaction; after decoding it must hold at least two table
    ''' sections, or indexing dxParts(1) throws and Status gets "!" plus the message.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Comparing before assigning means the event fires only on a change, so the two
            ' identical "Finalising Update ..." assignments in SalesCredit raise it once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    Private _TransactionID As String
    ''' <summary>
    ''' Set by ZeroInvoiceUpdate to the ID of the new record, e.g. "JN1205".
    ''' </summary>
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property

    Private _PostingUID As Double
    ''' <summary>
    ''' Filled by SalesCredit with the incremented BusInfo LastPostingUID; it keeps its old value
    ''' when the run fails before that step.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property


    ''' <summary>
    ''' Rows of the first decoded table section; values are read from it through PBS.getO with row
    ''' argument 1.
    ''' </summary>
    Private velvatixO() As String
    ''' <summary>
    ''' Rows of the second decoded table section.
    ''' </summary>
    Private stkO() As String
    Private DueDateDT, VelvatixDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""

    Private dbPwd As String = "YOUR_DB_PASSWORD"
    Private dbOpen As Boolean = False
    Private DBEngine As DAO.DBEngine = New DAO.DBEngine
    Private Pbsdb As Database
    Private Pbodb As Database
    Private Infoset, Pbsinfoset, Businfoset, GLInfoSet, _
            InvPmtSet, CustSet, CashSet, VelvatixSet, CGrphSet, StkSet, CsgnAreaSet As DAO.Recordset
    ''' <summary>
    ''' DBBeginTrans is -1 only between BeginTrans and CommitTrans; SalesCredit's error handler
    ''' rolls back only in that state.
    ''' </summary>
    Private DBBeginTrans, Mth, Yr As Integer
    Private VelvatixDate As String
    Private CsgnWH, CsgnIEGI, CsgnList, CsgnFrom, VELVATIXUser As String
    Private CsgnYN As Boolean
    Private recBatchNo As Double
    Private InvoiceNo As String
    Private CreditNo As String
    Private PrimaryGSTRate As Double
    Private GSTIncPrice As Double, PostingID As String
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""

#Region "Interfaced Entry Points"
    ' this is the single interface point for creating a transaction in VELVATIXWare

    Public Sub ProcessTransaction()
        Try
            Dim dxT As String = _dxTransaction
            Dim dxParts() As String
            Dim startCurDir As String = CurDir()
            ChDir(dbLocation)
            ' A path such as "D:\Data" has ":" as its second character, so the drive is switched
            ' too, because ChDir alone does not change the current drive.
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            If dxT > "" Then
                ' Marker pairs are turned into the PBS separator strings before splitting, so "~~"
                ' divides tables, "~|" rows and "~_" columns, while "^" becomes "&".
                dxT = dxT.Replace("^", "&")
                dxT = dxT.Replace("~~", PBS.splitTables)
                dxT = dxT.Replace("~_", PBS.splitColumns)
                dxT = dxT.Replace("~|", PBS.splitRows)
                dxParts = dxT.Split(PBS.splitTables)

                velvatixO = dxParts(0).Split(PBS.splitRows)
                stkO = dxParts(1).Split(PBS.splitRows)

                SalesCredit()
            Else
                Status = "Empty dxTransaction ..."
            End If
            ' Restores the drive and directory captured before the run.
            If Mid(startCurDir, 2, 1) = ":" Then
                ChDrive(Mid(startCurDir, 1, 1))
            End If
            ChDir(startCurDir)

        Catch ex As Exception
            Status = "!" + ex.Message
        End Try
    End Sub

    Private Sub SalesCredit()
        Try
            ' get a lock on the sales invoice tables and update the record
            DBBeginTrans = 0

            ' Opens both databases and the recordsets, and moves Info, GLInfo, VELVATIXInfo and
            ' BusInfo to their first record, which the reads just below rely on.
            OpenRecordsets()

            ' setup convenience variables
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            VelvatixDate = Trim(Infoset.Fields("VelvatixDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            ' start the transaction
            DBEngine.BeginTrans()
            ' Marks the open transaction so the Catch block knows a Rollback is needed; a failure
            ' before this point only closes recordsets.
            DBBeginTrans = -1
            Status = "Updating Zero Invoice..."

            ' ZeroInvoiceUpdate reports failure by returning False with the text in
            ' PBS.errorMessage, turned here into an exception so the rollback path runs.
            If Not ZeroInvoiceUpdate() Then Throw New Exception("Error-ZeroInvoiceUpdate " + PBS.errorMessage)
            Status = "Finalising Update ..."

            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' A null counter reads as "" and Val gives 0, so the first posting gets 1; a stored 41
            ' becomes 42.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."

            ' The flag is cleared before CommitTrans, so an exception from CommitTrans or
            ' CloseRecordsets does not call Rollback.
            DBBeginTrans = 0
            DBEngine.CommitTrans()

            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " + PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception

            ' Rolls back the journal record and the counter edits made since BeginTrans.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' Called here even if the normal close already ran part way; its result is ignored and
            ' Status carries the original error.
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub

    Private Sub OpenRecordsets()
        ' Both files are opened non-exclusive and read-write with the same password connect
        ' string.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\" & "VELVATIX.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\" & "PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("VELVATIXInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' When this flag is set, VelvatixTrans and Stktrans come from PBO.Mdb. All other tables
        ' always come from VELVATIX.Mdb.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "VELVATIX.MDB"
        End If
        If Not Activated999 Then
            VelvatixSet = Pbsdb.OpenRecordset("VelvatixTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            VelvatixSet = Pbodb.OpenRecordset("VelvatixTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")

        CustSet = Pbsdb.OpenRecordset("Customer")
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")

        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        ' Seek on a table-type recordset needs an Index; NextNumberSeriesDAO seeks CsgnAreaSet by
        ' this "Area" index.
        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        VelvatixSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"

        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' Closes the recordsets before the databases that own them, and returns False instead of
    ''' throwing so the caller decides how to report.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            ' The first Close that fails skips the rest, and the error text is left in
            ' PBS.errorMessage.
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()

            GLInfoSet.Close()
            CustSet.Close()
            InvPmtSet.Close()
            CashSet.Close()
            CGrphSet.Close()
            VelvatixSet.Close()
            StkSet.Close()

            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "------ Zero Invoice Update --------"
    Private Function ZeroInvoiceUpdate() As Boolean
        Try
            DueDateDT = PBS.getO(velvatixO, 1, "Date")
            VelvatixDateDT = Infoset.Fields("VELVATIXDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)

            ' CsgnIEGI must be set before NextBatchNo below, which uses it to choose between the
            ' consignment-area counter and the Info counter.
            CsgnIEGI = PBS.getO(velvatixO, 1, "CsgnIE")
            CsgnList = PBS.getO(velvatixO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(velvatixO, 1, "CsgnIE")
            VELVATIXUser = PBS.getO(velvatixO, 1, "VELVATIXUser")

            ' In VB's Integer-to-Boolean comparison -1 equals True, so NextBatchNo increments and
            ' stores the counter rather than only previewing it.
            recBatchNo = NextBatchNo(-1)

            Dim JrnlNo As Double
            PBS.EditRec(Infoset)
            ' The journal number is bumped in Info and the new value is reused on the record; e.g.
            ' JrnlNo 300 becomes 301 and the record gets 301.
            Infoset.Fields("JrnlNo").Value = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            JrnlNo = Val(Infoset.Fields("JrnlNo").Value & "")
            PBS.UpdateRec(Infoset)

            PBS.AddNewRec(VelvatixSet)
            ' Each text field is cut with Left to the column's defined Size, so long input is
            ' truncated rather than passed at full length. The optional fields below are written
            ' only when the trimmed input is non-blank, leaving table defaults otherwise.
            VelvatixSet.Fields("CustCode").Value = Left(Trim(PBS.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("CustCode").Size)
            If Trim(PBS.getO(velvatixO, 1, "CustCode")) > "" Then VelvatixSet.Fields("BillTo").Value = Left(Trim(PBS.getO(velvatixO, 1, "CustCode")), VelvatixSet.Fields("BillTo").Size)
            If Trim(PBS.getO(velvatixO, 1, "Name")) > "" Then VelvatixSet.Fields("Name").Value = Left(Trim(PBS.getO(velvatixO, 1, "Name")), VelvatixSet.Fields("Name").Size)
            If Trim(PBS.getO(velvatixO, 1, "Address1")) > "" Then VelvatixSet.Fields("Address1").Value = Left(Trim(PBS.getO(velvatixO, 1, "Address1")), VelvatixSet.Fields("Address1").Size)
            If Trim(PBS.getO(velvatixO, 1, "Address2")) > "" Then VelvatixSet.Fields("Address2").Value = Left(Trim(PBS.getO(velvatixO, 1, "Address2")), VelvatixSet.Fields("Address2").Size)
            If Trim(PBS.getO(velvatixO, 1, "Address3")) > "" Then VelvatixSet.Fields("Address3").Value = Left(Trim(PBS.getO(velvatixO, 1, "Address3")), VelvatixSet.Fields("Address3").Size)
            ' Str gives a leading space for positive numbers, which Trim removes: batch 1205
            ' yields "JN1205". The same value becomes PostingID and TransactionID.
            VelvatixSet.Fields("ID").Value = "JN" & Trim(Str(recBatchNo))
            PostingID = VelvatixSet.Fields("Id").Value
            _TransactionID = VelvatixSet.Fields("Id").Value
            VelvatixSet.Fields("InvNo").Value = recBatchNo
            VelvatixSet.Fields("Reference").Value = "Prepay"
            VelvatixSet.Fields("JrnlNo").Value = JrnlNo
            VelvatixSet.Fields("TrnType").Value = "JN"
            VelvatixSet.Fields("Date").Value = VelvatixDate
            ' DueDate is the Info VELVATIXDate value, while Date above holds the same field as
            ' trimmed text.
            VelvatixSet.Fields("DueDate").Value = VelvatixDateDT
            VelvatixSet.Fields("Pbstime").Value = DateAndTime.Now
            VelvatixSet.Fields("Area").Value = CsgnIEGI
            ' All money and tax columns are zero, which is what makes this a zero-value record.
            VelvatixSet.Fields("GST").Value = 0
            VelvatixSet.Fields("SalesTax").Value = 0
            VelvatixSet.Fields("Parts").Value = 0
            VelvatixSet.Fields("SubTotal").Value = 0
            VelvatixSet.Fields("Total").Value = 0
            VelvatixSet.Fields("Unpaid").Value = 0
            VelvatixSet.Fields("Paid").Value = 0
            VelvatixSet.Fields("TaxB").Value = 0
            VelvatixSet.Fields("TaxC").Value = 0
            VelvatixSet.Fields("TaxD").Value = 0
            VelvatixSet.Fields("TaxE").Value = 0
            VelvatixSet.Fields("TaxF").Value = 0
            VelvatixSet.Fields("TaxG").Value = 0
            ' ShiftNo is one past Info's stored ShiftNo, which is read but not written here.
            VelvatixSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            If VELVATIXUser > "" Then VelvatixSet.Fields("UserID").Value = Left(VELVATIXUser, VelvatixSet.Fields("UserID").Size)
            VelvatixSet.Fields("Enteredfrom").Value = "CR"
            VelvatixSet.Fields("BatchNo").Value = recBatchNo

            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
            End If
            If Trim(PBS.getO(velvatixO, 1, "SalesMan")) > "" Then VelvatixSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(velvatixO, 1, "SalesMan")), VelvatixSet.Fields("SalesMan").Size)


            ' Saves the new record; the Info and counter edits made earlier are already pending
            ' within the same transaction.
            PBS.UpdateRec(VelvatixSet)

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Numbering Routines"
    ''' <summary>
    ''' Returns the next batch number and writes it back when UpdateCounter equals True (-1). It
    ''' uses the CsgnArea row for area CsgnIEGI if that is set and BusInfo enables consignment
    ''' numbering, otherwise Info.Recbatchno; an unknown area gives 0 and writes nothing. recBatchNo
    ''' is set as a side effect.
    ''' </summary>
    Public Function NextBatchNo(UpdateCounter As Integer) As Long
        recBatchNo = 0
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' A separate recordset is opened so CsgnAreaSet's current position does not move; it
            ' is closed before returning.
            Dim cnSet As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
            cnSet.Index = "Area"
            cnSet.Seek("=", CsgnIEGI)
            If Not cnSet.NoMatch Then
                recBatchNo = Val(cnSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = True Then
                    PBS.EditRec(cnSet)
                    cnSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(cnSet)
                End If
            Else
                recBatchNo = 0
            End If
            cnSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = True Then
                PBS.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Maps a tax code "A" to "H" to the matching TaxRate field of VELVATIXInfo, and any other code
    ''' yields 0. The Single result is returned as text, e.g. 15 becomes "15".
    ''' </summary>
    Public Function Taxpc(Cde As String) As String
        Dim Rte As Single = 0
        If Cde = "A" Then Rte = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Rte = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Rte = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Rte = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Rte = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Rte = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Rte = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Rte = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return Rte
    End Function

    ''' <summary>
    ''' Produces the next invoice ("I"), credit ("C") or transfer ("X") number, prefixed with
    ''' BusInfo Prefix. With UpdateCounter True it increments the chosen counter and the batch
    ''' number in one edit; otherwise it previews value+1 without writing. Example: Prefix "IN",
    ''' InvoiceNo 99 and QOI "I" give "IN100". OpenRecordsets must have run first, since this seeks
    ''' CsgnAreaSet.
    ''' </summary>
    Public Function NextNumberSeriesDAO(QOI As String, UpdateCounter As Integer) As String
        CsgnFrom = PBS.getO(velvatixO, 1, "CsgnFrom")
        Dim i As Double
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If QOI = "X" Then
                ' Transfers take their number from the source area CsgnFrom; invoices and credits
                ' take theirs from CsgnList.
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If Not CsgnAreaSet.NoMatch Then
                If UpdateCounter = True Then
                    PBS.EditRec(CsgnAreaSet)
                    If QOI = "I" Then
                        CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                        i = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                        i = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        i = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                    End If
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CsgnAreaSet)
                Else
                    If QOI = "I" Then i = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then i = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then i = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                ' With no matching area the number stays 0, so the result is the prefix followed
                ' by "0".
                i = 0
            End If
        Else
            If UpdateCounter = True Then
                PBS.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    i = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    i = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    i = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "I" Then i = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then i = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then i = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If
        ' An unrecognised QOI also leaves i at 0.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(i))
    End Function
#End Region
End Class
