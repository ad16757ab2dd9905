#Region "Imports..."
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Mail
Imports GemBox.Spreadsheet


#End Region
Partial Public Class UpdateGoodsin

#Region "Declarations....."

    ''' <summary>
    ''' Posts a goods-in transaction, received as an encoded text payload, to either a SQL Server
    ''' database or a DAO (Access) database. ProcessTransaction decodes the payload into header rows
    ''' (pbsO) and stock rows (stkO), then picks the SQL path when PBS has a connection string and
    ''' the DAO path otherwise. Both paths read the same header flags and run the same sequence:
    ''' info, kits, then either products, transaction and supplier or a consignment transfer, then
    ''' orders, and finally a LastPostingUID increment. The DAO path works inside a DBEngine
    ''' transaction; the SQL path builds a single script wrapped in BEGIN/COMMIT TRAN and sends it
    ''' in one call. Progress and errors are reported only through Status, with errors prefixed by
    ''' "!".
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler

    ''' <summary>
    ''' Directory, optionally with a drive letter, that ProcessTransaction makes current while
    ''' posting; the previous directory is restored afterwards.
    ''' </summary>
    Public Property dbLocation As String
    Public Property dxTransaction As String

    ''' <summary>
    ''' Collects the SQL script for the SQL path; a new writer is created on each run and closed
    ''' once its text has been read back.
    ''' </summary>
    Dim w As System.IO.StringWriter
    Dim trnID As String

    Dim UpdatedRecords As Integer

    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""

    ''' <summary>
    ''' Header and stock rows from the first two table sections of the payload; header fields are
    ''' always read with getO(pbsO, 1, name).
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim PBSDateDT As Date
    Dim DueDateDT As Date
    Dim EntryDateDT As Date
    Dim PayDateDT As Date
    Dim GLDateDT As Date

    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim GLInfoDS As New DataSet
    Dim SupplierDS As New DataSet
    Dim s As String
    Dim c As String
    Dim q As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    Private dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False
    Private DBEngine As New DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private PGrphSet As DAO.Recordset
    Private CsgnGrphSet As DAO.Recordset
    Private GIStkSet As DAO.Recordset
    Private KitInvSet As DAO.Recordset
    Private PbsSet As DAO.Recordset
    Private PboSet As DAO.Recordset
    Private Suppset As DAO.Recordset
    Private SGrphset As DAO.Recordset
    Private Altset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private InvPmtSet As DAO.Recordset
    Private SOInvSet As DAO.Recordset
    Private StkOrderSet As DAO.Recordset
    Private GLInfoset As DAO.Recordset
    Private GLSet As DAO.Recordset
    Private GLTrnset As DAO.Recordset
    Private GLGrphset As DAO.Recordset
    Private GLTypeSet As DAO.Recordset
    Private csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Set once a transaction has begun and cleared after commit, so the DAO catch block rolls back
    ''' only work that was actually started.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnGI As String
    Private CsgnIE As String
    Private CsgnIEFrom As String
    Private CsgnList As String
    Private CsgnFrom As String
    Private Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private SupplierCode As String
    Private DelDocket As Integer
    Private KitMfg As Integer
    Private GITfr As Integer
    Private BackOrders As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    Private GSTIncPrice As Boolean
    Private RoundTo As Single
    Private PrimaryGSTRate As Single
    Private recBatchNo As Double
    Private NSCogs As Double
    Private PostingID As String
    Private _Status As String
    ''' <summary>
    ''' Receives BusInfo.LastPostingUID after a successful posting and is exposed through
    ''' PostingUID.
    ''' </summary>
    Private _PostingUID As Double
    Private _TransactionID As String

    ''' <summary>
    ''' The setter raises StatusChanged only when the text changes, so setting "Finalising Update
    ''' ..." twice in a row raises the event once.
    ''' </summary>
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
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
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' trn999DB is spliced into the DAO duplicate-check query after "in" as the location of
    ''' Pbstrans.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

#End Region

    ''' <summary>
    ''' Public entry point; it never throws, so callers must inspect Status, where a leading "!"
    ''' marks failure.
    ''' </summary>
    Public Sub ProcessTransaction()

        Dim vCurrPath As String
        ' Captured before the Try so that the Finally block can restore the drive and directory
        ' even when posting fails.
        vCurrPath = CurDir()
        Try

            Dim vData As String
            vData = _dxTransaction
            Dim pO() As String
            ChDir(dbLocation) ' Changes to the drive and directory you desire
            ' A second character of ":" means a drive-letter path, e.g. "D:\Data" gives
            ' ChDrive("D"); UNC or relative paths only use ChDir.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1)) 'only changes drive if required

            ' A Nothing payload also compares as empty in VB and reaches the Else branch.
            If vData > "" Then
                ' Replacement order matters: "~~" is mapped before "~|", so the run "~~|" becomes
                ' a table separator followed by "|" rather than "~" plus a row separator.
                vData = vData.Replace("^", "&").Replace("`", "<")
                vData = vData.Replace("~~", PBS.splitTables)
                vData = vData.Replace("~_", PBS.splitColumns)
                vData = vData.Replace("~|", PBS.splitRows)
                ' A payload with fewer than two table sections makes pO(1) throw, which ends up as
                ' a "!" status.
                pO = vData.Split(PBS.splitTables)
                pbsO = pO(0).Split(PBS.splitRows)
                stkO = pO(1).Split(PBS.splitRows)
                'below, one needs to determine SQL vs. ACCESS... quick fix SQL...

                'Check connection string here.
                If PBS.getSLQConnectionString() > "" Then
                    UpdateGoodsInSQL()
                Else
                    UpdateGoodsInDAO()
                End If


            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            Status = "!" & ex.Message
        Finally
            If Mid(vCurrPath, 2, 1) = ":" Then ChDrive(Mid(vCurrPath, 1, 1))
            ChDir(vCurrPath)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the posting against open DAO recordsets, checking the menu date and duplicate batches
    ''' before opening the transaction.
    ''' </summary>
    Private Sub UpdateGoodsInDAO()

        Try
            ' Cleared first so that failures in OpenRecordsets, the date check or the duplicate
            ' check do not call Rollback.
            DBBeginTrans = False

            OpenRecordsets()

            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            ' Only "1" or "true" in any case sets the flag; any other value, including empty,
            ' leaves it False.
            If PBS.getO(pbsO, 1, "DontUpdateSupplier") = "1" Or LCase(PBS.getO(pbsO, 1, "DontUpdateSupplier")) = "true" Then
                DontUpdateSupplier = True
            Else
                DontUpdateSupplier = False
            End If
            If PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true" Then
                UpdateCurrentCost = True
            Else
                UpdateCurrentCost = False
            End If
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            PBSDateDT = Infoset.Fields("PbsDate").Value
            ' Implicit conversion from the header text, so a DueDate that is not a date throws and
            ' aborts the posting.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            If IsDate(GLInfoset.Fields("GLDate").Value) Then GLDateDT = GLInfoset.Fields("GLDate").Value
            CsgnYN = (Infoset.Fields("CsgnYn").Value & "")
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            'Now need to check for Duplicate Transaction...
            'DueDate, SupplierCode, '...
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                If PBSDateDT <> CDate(PBS.getO(pbsO, 1, "PbsDate")) Then
                    Throw New Exception("Server Date:" & PBSDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & _
                    CDate(PBS.getO(pbsO, 1, "PbsDate")).ToString("dd/MMM/yyyy"))
                End If
            End If

            ' Fetches the newest GI transaction for the same due date and supplier; single quotes
            ' in the supplier code are doubled for the SQL literal.
            Dim q = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " & _
                     trn999DB & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            q = q & "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'GI' order By UID Desc"

            Dim SuppCodeRS = Pbsdb.OpenRecordset(q)
            If SuppCodeRS.RecordCount > 0 Then
                If Trim(SuppCodeRS.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then 'SuppCode matches
                    ' String comparison, so an empty BatchID or "0" skips the duplicate test; a
                    ' posting is only rejected when its BatchID equals the stored one.
                    If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then 'AutoTransfer Stock
                        If Trim(SuppCodeRS.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then 'match
                            SuppCodeRS.Close()
                            Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Jalnotia Software...")
                        End If
                    End If
                End If
            End If
            SuppCodeRS.Close()

            ' Everything from here to CommitTrans forms one DAO transaction.
            DBEngine.BeginTrans()
            DBBeginTrans = True

            Status = "Updating Info..."
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            Status = "Updating Kits..."
            ' Kit manufacture runs only for KitMfg = 1 on a normal goods in, never on a
            ' consignment transfer.
            If Val(PBS.getO(pbsO, 1, "KitMfg")) = 1 And CsgnFrom = "" Then
                If Not UpdateKitsDAO() Then Throw New Exception("Error-UpdateKits " & PBS.errorMessage)
            End If

            ' An empty CsgnFrom means a normal goods in; otherwise only the consignment transfer
            ' step runs.
            If CsgnFrom = "" Then

                Status = "Updating Products..."
                If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                Status = "Updating Transaction..."
                If Not PbsupdateDAO() Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

                ' Supplier balances are left alone for kit manufacture and for payloads whose
                ' InvNo is "DEL DKT".
                If KitMfg = 0 And Not PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                    Status = "Updating Supplier..."
                    If Not SuppUpdateDAO() Then Throw New Exception("Error-SuppUpdate " & PBS.errorMessage)
                End If

            Else
                Status = "Updating Csgn Transfer..."
                If Not CsgnTfrUpdateDAO() Then Throw New Exception("Error-CsgnTfrUpdate " & PBS.errorMessage)

            End If

            'only need code for second update transaction...
            Status = "Updating BackOrders..."
            If Not DeleteBackOrdersDAO() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)
            DeleteOrderDAO()

            Status = "Finalising Update ..."
            'Updating this LastPostingUID here instead of inside the InfoUpdate function
            'as was causing an Incorrect Sequence Number error in the Web service.
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' The value is incremented inside the transaction and copied to _PostingUID, e.g. a
            ' stored 41 becomes 42 and PostingUID then returns 42.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)

            Status = "Finalising Update ..."

            ' After the commit, DBBeginTrans is False, so a later failure to close recordsets
            ' reports an error but leaves the committed posting in place.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            ' Recordsets are closed on every failure path, whether or not a transaction was begun.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Reads settings with getD, then builds one T-SQL script and sends it through UpdateD, reading
    ''' the new posting UID back afterwards.
    ''' </summary>
    Private Sub UpdateGoodsInSQL()

        Try
            DBBeginTrans = False

            ' Settings come from the first row of each table, so an empty Info, PbsInfo or GLInfo
            ' table makes Rows(0) throw.
            InfoDS = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo," &
                               "BOSystem,CutYN,PriceLvl2,PeriodNo,YearNo," &
                               "COSupply,AutoKit,KitFromCsgn,BaseCost,GLYN" &
                               " from Info")
            PbsinfoDS = PBS.getD("Select GSTIncPrice,SupressKitTrn," &
                              "MarkupHigherOnly,ROUnitQty,GIJCActiveTracking,ActivePartsOnly," &
                              "EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl," &
                              "TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH," &
                              "KitCheckStockLvl,CodefieldasPart" &
                              " from PbsInfo")

            BusinfoDS = PBS.getD("Select TrackSerialNumbers,AveVehicleCosts,ReCostItem," &
                                   "SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero," &
                                   "RewardPointsperDollar,CsgnInvoiceNumbers,CurrCostOnlyPrefSupp" &
                                   " from BusInfo")
            GLInfoDS = PBS.getD("Select GLDate from GLInfo")
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))

            q = "Select SuppCode,BillTo,PurValMtd, PurValYtd, LastModified,BatchNo"

            q = q & ",Phone,Fax,Account,[Current],ThirtyDays,SixtyDays,NinetyDays"
            q = q & ",Future,GLCurrent,GL30Days,GL60Days,GL90Days,GLInvFuture,Total,NOGL,KitMfg"
            q = q & " from Supplier where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"

            ' An unknown supplier aborts the run before the script is started.
            SupplierDS = PBS.getD(q)
            If SupplierDS.Tables(0).Rows.Count = 0 Then
                Throw New Exception("Supplier " & SupplierCode & " not found...")
            End If

            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate"))
            CsgnYN = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH"))
            RoundTo = Val(InfoDS.Tables(0).Rows(0).Item("RoundTo"))
            ' The primary GST rate is TaxRateG; GSTIncPrice is True for any nonzero stored value.
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG"))
            GSTIncPrice = Not (Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice")) = 0)

            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PBSDateDT = InfoDS.Tables(0).Rows(0).Item("PbsDate")
            If IsDate(GLInfoDS.Tables(0).Rows(0).Item("GLDate")) Then GLDateDT = GLInfoDS.Tables(0).Rows(0).Item("GLDate")

            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
            ' In this path the user is taken from the UserID header field.
            PBSUser = PBS.getO(pbsO, 1, "UserID")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            If PBS.getO(pbsO, 1, "DontUpdateSupplier") = "1" Or LCase(PBS.getO(pbsO, 1, "DontUpdateSupplier")) = "true" Then
                DontUpdateSupplier = True
            Else
                DontUpdateSupplier = False
            End If
            If PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true" Then
                UpdateCurrentCost = True
            Else
                UpdateCurrentCost = False
            End If

            'make changes to db here...

            w = New System.IO.StringWriter

            ' XACT_ABORT makes any runtime error roll back the whole of T1; with ANSI_WARNINGS
            ' OFF, truncation and similar warnings do not raise errors.
            writeD("SET XACT_ABORT ON")
            writeD("BEGIN TRAN T1")
            writeD("SET ANSI_WARNINGS OFF")

            ' Only marks that the script has been opened; nothing reaches the server until
            ' UpdateD.
            DBBeginTrans = True

            '-------------------------> UPDATING INFO AND CREATING DOCKETS IF NEEDED...
            Status = "Updating Info..."
            ' Each step returns False on failure; the throw then skips UpdateD, so the partly
            ' built script is never sent.
            If Not InfoUpdateSQL() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            ' The transaction list is created between the info step and the kit step.
            If Not CreateTrnList() Then Throw New Exception("Error Creating TrnList...")

            '-----------------------------------> UPDATING Kits...
            Status = "Updating Kits..."
            If Val(PBS.getO(pbsO, 1, "KitMfg")) = 1 And CsgnFrom = "" Then
                If Not UpdateKitsSQL() Then Throw New Exception("Error-UpdateKits " & PBS.errorMessage)
            End If

            If CsgnFrom = "" Then
                '--------------------------------------> UPDATING PBSTRANS ....
                Status = "Updating Trn ..."
                ' In this path, transaction rows are written before products and stock.
                If Not TrnUpdateSQL() Then Throw New Exception("Error-TrnUpdate " & PBS.errorMessage)


                Status = "Updating Products..."
                If Not StkUpdateSQL() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                Status = "Updating Transaction..."
                If Not PbsupdateSQL() Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

                If KitMfg = 0 And Not PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                    Status = "Updating Supplier..."
                    If Not SuppUpdateSQL() Then Throw New Exception("Error-SuppUpdate " & PBS.errorMessage)
                End If

            Else
                Status = "Updating Csgn Transfer..."
                If Not CsgnTfrUpdateSQL() Then Throw New Exception("Error-CsgnTfrUpdate " & PBS.errorMessage)

            End If

            'only need code for second update transaction...
            Status = "Updating Supplier Orders..."
            ' Supplier orders are reduced first, then orders are deleted, then CO/JC statuses are
            ' updated, in that order.
            If Not SOReduceSQL() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            If Not DeleteOrderSQL() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            If Not UpdateCOJCStatusSQL() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)

            '---------------------->  Update Processes
            Status = "Finalising Update ..."
            ' The posting counter is the last statement inside T1, so it only advances when every
            ' earlier statement commits.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
            writeD("COMMIT TRAN T1")

            Dim vR As New System.IO.StringReader(w.ToString())
            Dim vLine As String
            s = ""
            Dim vCount As Integer
            vCount = 0
            ' Each line is prefixed with CRLF, so "A","B" becomes CRLF+"A"+CRLF+"B" and the script
            ' starts with an empty line.
            While vR.Peek() >= 0
                vLine = ""
                vLine = vR.ReadLine()
                s = s & vbCrLf & vLine
                vCount = vCount + 1
            End While
            vR.Close()

            w.Close()

            ' UpdateD returns -1 on failure; any other value is kept as the count of updated
            ' records.
            UpdatedRecords = PBS.UpdateD(s)
            If UpdatedRecords = -1 Then
                Throw New Exception("Error Updating SQL " & PBS.errorMessage)
            End If

            ' Read after the commit; if BusInfo returns no row, _PostingUID keeps its previous
            ' value.
            Dim PostingDS As DataSet = PBS.getD("Select LastPostingUID from BusInfo")
            If PostingDS.Tables.Count > 0 AndAlso PostingDS.Tables(0).Rows.Count > 0 Then _PostingUID = Val(PostingDS.Tables(0).Rows(0).Item("LastPostingUID") & "")

            Status = "Completed..."

        Catch ex As Exception
            If DBBeginTrans = True Then
            End If
            ' On the SQL path a failure is reported only through Status; a script that fails on
            ' the server relies on XACT_ABORT for its rollback.
            Status = "!" & ex.Message
        End Try

    End Sub

End Class
