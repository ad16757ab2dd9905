Partial Public Class UpdateSupplierOrder

    ' PBO Transaction Process
    Public Event StatusChanged As StatusChangedEventHandler

    ''' <summary>
    ''' Folder holding the database files; ProcessTransaction makes it the current directory and
    ''' drive before any database work and restores the previous ones afterwards.
    ''' </summary>
    Private _dbLocation As String
    ''' <summary>
    ''' Encoded payload whose escape sequences ProcessTransaction turns into PBS separators before
    ''' splitting it into a header table and a line table.
    ''' </summary>
    Private _dxTransaction As String
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Private _Status As String
    ''' <summary>
    ''' The catch blocks in this class report failures by setting Status to the exception message
    ''' with a leading "!", while progress messages have no prefix.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status

        End Get
        Set(ByVal Value As String)
            ' StatusChanged is raised only on a real change, so the two consecutive "Finalising
            ' Update ..." assignments in the DAO path raise a single event.
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value) ' Raise the Event
            End If
            ' The new value is stored after the event is raised, so a handler that reads Status
            ' during StatusChanged still sees the previous message.
            _Status = Value
        End Set
    End Property

    Private _TransactionID As String
    Property TransactionID() As String
        Get
            TransactionID = _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the DAO path, to the incremented BusInfo.LastPostingUID; the SQL path increments
    ''' that column inside its batch but leaves this field unchanged.
    ''' </summary>
    Private _PostingUID As Double
    Property PostingUID() As Double
        Get
            PostingUID = _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property

    Dim trnID As String = ""
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim UpdatedRecords As Integer
    ''' <summary>
    ''' Holds the statement batch assembled during UpdateSupplierOrderSQL; it is recreated for each
    ''' run and read back line by line before being sent in one call.
    ''' </summary>
    Dim w As System.IO.StringWriter
    ''' <summary>
    ''' Header rows from the first decoded table; every header value is read from row index 1
    ''' through PBS.getO by column name.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Line rows from the second decoded table, used by the stock and line-deletion steps.
    ''' </summary>
    Private stkO() As String
    Private PBSDateDT As Date
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date
    ''' <summary>
    ''' These DataSets hold the Info, PbsInfo, BusInfo and Supplier settings loaded at the start of
    ''' the SQL path; the DAO path reads the same values from recordsets.
    ''' </summary>
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private SupplierDS As New DataSet
    Private s As String
    Private c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""

    Public Sub New()

    End Sub

    ' DAO Recordsets and Database
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' The DAO path opens, commits and rolls back its transaction through this engine, so every
    ''' recordset update between BeginTrans and CommitTrans succeeds or fails together.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim Pbsdb As DAO.Database, Pbodb As DAO.Database, Infoset As DAO.Recordset, Pbsinfoset As DAO.Recordset, Businfoset As DAO.Recordset, _
    Prodset As DAO.Recordset, PboSet As DAO.Recordset, Suppset As DAO.Recordset, Altset As DAO.Recordset, ProdCsgnSet As DAO.Recordset, _
    SOInvSet As DAO.Recordset, StkOrderSet As DAO.Recordset, csgnareaset As DAO.Recordset
    ''' <summary>
    ''' -1 while a DAO transaction is open and 0 otherwise; the DAO catch block rolls back only when
    ''' it is -1.
    ''' </summary>
    Dim DBBeginTrans As Integer

    ' Transactions & Product
    Dim Mth As Integer, Yr As Integer, PbsDate As String, CsgnWH As String, CsgnIE As String, CsgnIEFrom As String, CsgnList As String, CsgnFrom As String, Recall As String
    Dim PBSUser As String, DueDate As String, AuthCode As String, SupplierCode As String
    Dim Account As Integer, BackOrders As Integer, Scan As Integer
    Dim CsgnYN As Boolean, DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    Dim rc As Boolean
    Dim recBatchNo As Double
    Dim SupplierOrdNo As String

    ' SO
    Dim SubTotal As Double, Freight As Double, SalesTax As Double, PartSalesTax As Double, LabourSalesTax As Double, Total As Double, COGS, NSCOGS As Double, Labour As Double
    Dim FreightSalesTax As Double, InvPaid As Double, Invcost As Double, InvProfit As Double, Invlabour As Double, InvParts As Double, CashDiscRate As Double, CashDiscAmount As Double
    Dim Commrate As Double, CommAmount As Double, Tendered As Double, Change As Double, PrimaryGSTRate As Single, PayDays As Integer, COQT As String, PayDate As String
    Dim RetailTax As Single, CurrArea As String, KitUpdating As Integer, PromoLine As Integer, Items As Integer, Paymethod As Integer, AllowCashDisc As Integer, BackOrderYN As Integer
    Dim DontJump As Integer, Jobactivated As Integer, GSTIncPrice As Boolean, ApplyInvoiceNo As String, InvType As String, LastRODate As String, LastROInvoice As String
    Dim CsgnQty As Single, EntryDate As String, COReference As String, SalesTaxInc As Single, RoundTo As Single, Note As String, PostingID As String

    Public Sub ProcessTransaction()
        ' Changing the directory and drive affects the whole process, so the starting directory is
        ' saved here and restored in Finally on both success and failure.
        Dim currentDir As String = CurDir()
        Try
            Dim sTransaction As String = _dxTransaction
            Dim sTables() As String
            ChDir(dbLocation)
            ' ChDir alone does not switch drives; for a location such as "D:\Data" the second
            ' character is ":" and the drive is switched to "D", while UNC or relative paths skip
            ' this step.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' A string comparison with "" is true for any non-empty payload; an empty payload only
            ' reports a status and touches no database.
            If sTransaction > "" Then
                ' "^" is restored to "&" first, then the three two-character escapes become the
                ' PBS table, column and row separators, so "~~" in the payload ends up splitting
                ' header data from line data.
                sTransaction = sTransaction.Replace("^", "&")
                sTransaction = sTransaction.Replace("~~", PBS.splitTables)
                sTransaction = sTransaction.Replace("~_", PBS.splitColumns)
                sTransaction = sTransaction.Replace("~|", PBS.splitRows)
                ' Split with CChar uses only the first character of each separator; a payload with
                ' no table separator has no sTables(1), and the resulting exception is reported
                ' through Status with a leading "!".
                sTables = sTransaction.Split(CChar(PBS.splitTables))
                pbsO = sTables(0).Split(CChar(PBS.splitRows))
                stkO = sTables(1).Split(CChar(PBS.splitRows))
                ' A non-empty SQL connection string selects the SQL Server path; otherwise the DAO
                ' path works on the local database files in dbLocation.
                If PBS.getSLQConnectionString() > "" Then
                    UpdateSupplierOrderSQL()
                Else
                    UpdateSupplierOrderDAO()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" & ex.Message
        Finally
            If Mid(currentDir, 2, 1) = ":" Then ChDrive(Mid(currentDir, 1, 1))
            ChDir(currentDir)
        End Try
    End Sub

    Private Sub UpdateSupplierOrderDAO()
        Try
            ' The flag is cleared before any work so that a failure while opening recordsets or
            ' checking duplicates does not attempt a rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Appending "" turns a Null field into an empty string, so Val returns 0 instead of
            ' raising an error.
            PrimaryGSTRate = CSng(Val(Pbsinfoset.Fields("TaxRateG").Value & ""))
            CsgnIE = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            ' CsgnIEFrom is read from the same CsgnIE header column as CsgnIE.
            CsgnIEFrom = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            CsgnList = Trim(PBS.getO(pbsO, 1, "CsgnList"))
            CsgnFrom = Trim(PBS.getO(pbsO, 1, "CsgnFrom"))
            Recall = Trim(PBS.getO(pbsO, 1, "Recall"))
            Account = CInt(Val(PBS.getO(pbsO, 1, "Account")))
            BackOrders = CInt(Val(PBS.getO(pbsO, 1, "BackOrders")))
            Scan = CInt(Val(PBS.getO(pbsO, 1, "Scan")))
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            SupplierOrdNo = Trim(PBS.getO(pbsO, 1, "SupplierOrdNo"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = CBool(Infoset.Fields("CsgnYn").Value & "")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            GSTIncPrice = CBool(Pbsinfoset.Fields("GSTIncPrice").Value)
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            EntryDate = CStr(Infoset.Fields("PbsDate").Value)
            DueDate = Trim(PBS.getO(pbsO, 1, "ShipDate"))
            EntryDateDT = CDate(Infoset.Fields("PbsDate").Value)
            PBSDateDT = CDate(Trim(Infoset.Fields("PbsDate").Value & ""))
            ' CDate throws when ShipDate is not a valid date, which aborts the update before the
            ' transaction begins.
            DueDateDT = CDate(Trim(PBS.getO(pbsO, 1, "ShipDate")))
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))
            Dim sCheckSQL As String
            Dim rsCheck As DAO.Recordset
            Dim sLinesSQL As String
            Dim rsLines As DAO.Recordset
            ' Rejects the posting when the header's PbsDate differs from the database's PbsDate,
            ' before any write; a header without a valid PbsDate skips this check.
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim menuDate As Date = CDate(PBS.getO(pbsO, 1, "PbsDate"))
                If PBSDateDT <> menuDate Then Throw New Exception("Server Date:" & PBSDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & menuDate.ToString("dd/MMM/yyyy"))
            End If
            ' Takes the most recent SO (highest UID) for this supplier and due date so that a
            ' resubmitted batch can be detected.
            sCheckSQL = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in PBO.mdb where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            sCheckSQL = sCheckSQL & "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'SO' order By UID Desc"
            rsCheck = Pbsdb.OpenRecordset(sCheckSQL)
            If rsCheck.RecordCount > 0 Then
                If Trim(rsCheck.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                    ' Only a header BatchID greater than "0" as a string is compared; an empty or
                    ' "0" BatchID skips the duplicate test and always posts.
                    If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(rsCheck.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                            ' The recordset is closed before throwing because the catch block
                            ' closes only the shared recordsets.
                            rsCheck.Close()
                            Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Jalnotia Software...")
                        End If
                    End If
                End If
            End If
            rsCheck.Close()
            ' The transaction starts only after all reads and checks, and the flag is set
            ' immediately so that any later failure rolls back.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' Steps run in the order Info, stock, transactions, deleted lines, supplier; any step
            ' returning False throws with PBS.errorMessage appended, undoing the earlier steps.
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            Status = "Updating Products..."
            If Not StkUpdateDAO() Then Throw New Exception("Error- StkUpdateDAO() " & PBS.errorMessage)
            Status = "Updating Transactions..."
            If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)
            Status = "Updating Supplier..."
            If Not SupplierUpdateDAO() Then Throw New Exception("ErrorSupplierUpdate " & PBS.errorMessage)
            Status = "Finalising Update ..."
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' Inside the transaction the counter advances by one, for example 41 to 42, and
            ' _PostingUID becomes 42; a rollback also undoes the increment.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = CDbl(Businfoset.Fields("LastPostingUID").Value)
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            Status = "Finalising Update ..."
            DBEngine.CommitTrans()
            ' Cleared after the commit so that failures in the cleanup below do not try to roll
            ' back a committed transaction.
            DBBeginTrans = 0
            ' After the commit, SO headers for this supplier whose LEFT JOIN line count is 0 are
            ' located by ID with PboSet.Seek and deleted; this work runs outside the transaction.
            sLinesSQL = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.suppcode = '" & Replace(SupplierCode, "'", "''") & "' and Pbstrans.TrnType ='SO' group by pbstrans.id"
            rsLines = Pbodb.OpenRecordset(sLinesSQL)
            Try
                If rsLines.RecordCount > 0 Then
                    rsLines.MoveFirst()
                    Do While Not rsLines.EOF
                        If Val(rsLines.Fields("Lines").Value & "") = 0 Then
                            PboSet.Seek("=", rsLines.Fields("ID").Value & "")
                            If Not PboSet.NoMatch Then PBS.DeleteRec(PboSet)
                        End If
                        rsLines.MoveNext()
                    Loop
                End If
            Catch ex As Exception
            End Try
            rsLines.Close()
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            ' On any failure an open transaction is rolled back and the shared recordsets are
            ' closed before the "!" status is set.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    Private Sub UpdateSupplierOrderSQL()
        Try
            InfoDS = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn,BaseCost,InvoiceNo from Info")
            PbsinfoDS = PBS.getD("Select GSTIncPrice,SupressKitTrn,ROUnitQty,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl,CodefieldasPart from PbsInfo")
            BusinfoDS = PBS.getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers from BusInfo")
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            SupplierDS = PBS.getD("Select SuppCode,LastROInvoice,LastRODate from Supplier where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'")
            ' An unknown supplier stops the SQL path before any statement is written.
            If SupplierDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Supplier " & SupplierCode & " not found...")
            ' Row 0 is read directly, so an empty Info or PbsInfo table raises an exception, which
            ' is reported through Status.
            PbsDate = Trim(CStr(InfoDS.Tables(0).Rows(0)("PbsDate")))
            CsgnYN = CBool(Trim(CStr(InfoDS.Tables(0).Rows(0)("CsgnYN"))))
            CsgnWH = Trim(CStr(InfoDS.Tables(0).Rows(0)("CsgnWH")))
            RoundTo = CSng(Val(InfoDS.Tables(0).Rows(0)("RoundTo")))
            PrimaryGSTRate = CSng(Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG")))
            ' Any non-zero stored value counts as true, so both 1 and -1 mean prices include GST.
            GSTIncPrice = Not (Val(PbsinfoDS.Tables(0).Rows(0)("GSTIncPrice")) = 0)
            DueDateDT = CDate(PBS.getO(pbsO, 1, "ShipDate"))
            PBSDateDT = CDate(InfoDS.Tables(0).Rows(0)("PbsDate"))
            CsgnIE = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            CsgnIEFrom = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            CsgnList = Trim(PBS.getO(pbsO, 1, "CsgnList"))
            CsgnFrom = Trim(PBS.getO(pbsO, 1, "CsgnFrom"))
            Recall = Trim(PBS.getO(pbsO, 1, "Recall"))
            Account = CInt(Val(PBS.getO(pbsO, 1, "Account")))
            BackOrders = CInt(Val(PBS.getO(pbsO, 1, "BackOrders")))
            Scan = CInt(Val(PBS.getO(pbsO, 1, "Scan")))
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            SupplierOrdNo = Trim(PBS.getO(pbsO, 1, "SupplierOrdNo"))
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            DueDate = Trim(PBS.getO(pbsO, 1, "ShipDate"))
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            w = New System.IO.StringWriter
            ' XACT_ABORT ON makes SQL Server roll back the whole T1 transaction on a run-time
            ' error within the batch, and ANSI_WARNINGS OFF stops string truncation from raising
            ' an error.
            writeD("SET XACT_ABORT ON")
            writeD("BEGIN TRAN T1")
            writeD("SET ANSI_WARNINGS OFF")
            ' UpdateD further down runs the assembled batch; a step that returns False throws
            ' before that call is reached.
            DBBeginTrans = -1
            Status = "Updating Info..."
            If Not InfoUpdateSQL() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            Status = "Create Transaction"
            ' CreateTrnList runs after the Info update and before the order, line-deletion,
            ' transaction and supplier steps; its failure message does not include
            ' PBS.errorMessage.
            If Not CreateTrnList() Then Throw New Exception("Error Creating TrnList...")
            Status = "Updating Products..."
            If Not OrderUpdateSQL() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            Status = "Updating Line Deletion"
            If Not StkDeleteRowsSQL() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            Status = "Updating PBS Transactions..."
            If Not PbsupdateSQL() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            Status = "Updating Supplier..."
            If Not SupplierUpdateSQL() Then Throw New Exception("ErrorSupplierUpdate " & PBS.errorMessage)
            Status = "Finalising Update ..."
            ' The posting counter is incremented inside the same batch, so it commits or rolls
            ' back with the rest of the posting.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
            writeD("COMMIT TRAN T1")
            Dim reader As New System.IO.StringReader(w.ToString)
            s = ""
            Dim lineCount As Integer = 0
            ' Each line is prefixed with vbCrLf, so lines "A" and "B" become vbCrLf & "A" & vbCrLf
            ' & "B", a batch that begins with a line break.
            Do Until reader.Peek < 0
                s = s & vbCrLf & reader.ReadLine
                lineCount += 1
            Loop
            reader.Close()
            w.Close()
            UpdatedRecords = PBS.UpdateD(s)
            ' UpdateD signals failure with -1, which is turned into an exception carrying
            ' PBS.errorMessage.
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            ' No client-side rollback is issued here; for a failure inside the batch, the
            ' XACT_ABORT setting at its start governs the server-side rollback.
            Status = "!" & ex.Message
        End Try
    End Sub

End Class
