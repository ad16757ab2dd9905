' Applies a customer order, sent as one delimited text string, to the Access databases through
' DAO, or takes the SQL path when getSLQConnectionString returns a non-empty string.
' ProcessTransaction switches to the database folder, unescapes the string and splits it into
' header rows (pbsO) and stock lines (stkO). The DAO path reads header values with getO and
' refuses a date mismatch or a repeated batch. It then runs the info, stock and transaction
' updates, or back-order creation, inside one DBEngine transaction, bumps the posting UID, commits
' and prunes empty order headers. Progress and errors go out through Status, and errors start with
' "!".
Imports System.Data.SqlClient
Imports DAO
Imports GemBox.Spreadsheet
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Diagnostics
Imports System.Web.Mail
Imports System.Web
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports M4USMS
Imports System.Drawing.Image
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security.Cryptography


Partial Public Class UpdateCustomerOrder
    ''' <summary>
    ''' Raised by the Status setter only when the text actually changes, so it can be used to follow
    ''' progress.
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String
    Private trnID As String = ""

    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Dim w As System.IO.StringWriter
    Dim memory_stream As New MemoryStream
    Private sSQL As String = ""
    Private UpdatedRecords As Integer
    Private pbsO() As String
    Private stkO() As String
    Private PBSDateDT As Date
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private CustomerDS As New DataSet
    Private s As String
    Private c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbPwd As String = "YOUR_DB_PASSWORD"
    Private dbOpen As Boolean = False
    Private DBEngine As DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private PboSet As DAO.Recordset
    Private Custset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private COInvSet As DAO.Recordset
    Private StkOrderSet As DAO.Recordset
    Private CsgnAreaSet As DAO.Recordset
    ''' <summary>
    ''' Holds -1 while a DBEngine transaction is open and 0 otherwise; the error handler rolls back
    ''' only when it is -1.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnIE As String
    Private CsgnFrom As String
    Private CsgnTo As String
    Private CsgnList As String
    Private Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private CustomerCode As String
    Private OrderNo As String
    Private RefNote As String
    Private OrderStatus As String
    Private SalesMan As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private StockOrder As Integer
    Private CsgnYN As Boolean
    Private rc As Boolean
    Private GSTIncPrice As Boolean
    Private recBatchNo As Double
    Private PackSlipNo As String
    Private SubTotal As Double
    Private Freight As Double
    Private SalesTax As Double
    Private PartSalesTax As Double
    Private LabourSalesTax As Double
    Private Total As Double
    Private COGS As Double
    Private NSCOGS As Double
    Private Labour As Double
    Private FreightSalesTax As Double
    Private InvPaid As Double
    Private Invcost As Double
    Private InvProfit As Double
    Private Invlabour As Double
    Private InvParts As Double
    Private CashDiscRate As Double
    Private CashDiscAmount As Double
    Private Commrate As Double
    Private CommAmount As Double
    Private Tendered As Double
    Private Change As Double
    Private PrimaryGSTRate As Single
    Private PostingID As String
    Private PayDays As Integer
    Private QOType As String
    Private PayDate As String
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine As Integer
    Private Items As Integer
    Private Paymethod As Integer
    Private AllowCashDisc As Integer
    Private BackOrderYN As Integer
    Private DontJump As Integer
    Private Jobactivated As Integer
    Private RetrievedFromQuote As Integer
    Private RetrievedFromOrder As Integer
    Private GSTInvPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate As String
    Private COReference As String
    Private SalesTaxInc As Single
    Private RoundTo As Single
    Private Note As String

    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' Comparing before assigning means repeating the same message raises no second event;
            ' the event fires before the field is set, so a handler reading Status still sees the
            ' previous value.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Appends the statement plus ";" to the writer w and returns True. It returns False instead of
    ''' throwing when the text looks like an UPDATE or DELETE with no WHERE, or when writing fails.
    ''' The test is a lowercase substring match, and any text containing "info" passes it: "update
    ''' Businfo set X=1" is written, while "delete from Stktrans" is refused.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            If (((InStr(LCase(sql), "update") > 0) Or (InStr(LCase(sql), "delete") > 0)) And (InStr(LCase(sql), "info") = 0) And (InStr(LCase(sql), "where") = 0)) Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One engine per instance; BeginTrans, CommitTrans and Rollback in UpdateCustomerOrderDAO all
    ''' go through it.
    ''' </summary>
    Public Sub New()
        DBEngine = New DAO.DBEngine
    End Sub
    Public Sub ProcessTransaction()
        ' The starting directory is saved first so the Finally block can restore both drive and
        ' directory even when parsing or updating throws.
        Dim tempCurDir As String = CurDir()
        Try
            Dim rawdxTransaction As String = _dxTransaction
            Dim dxData() As String
            ChDir(dbLocation)

            ' ChDir does not change the active drive, so for a location like "D:\Data" the colon
            ' in position 2 triggers ChDrive("D") as well.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' An empty or Nothing transaction only sets Status; no database is touched.
            If rawdxTransaction > "" Then
                ' Escapes are undone first: "^" becomes "&", and the two-character markers "~~",
                ' "~_" and "~|" become the table, column and row separators used by the Split
                ' calls below.
                rawdxTransaction = rawdxTransaction.Replace("^", "&")
                rawdxTransaction = rawdxTransaction.Replace("~~", splitTables)
                rawdxTransaction = rawdxTransaction.Replace("~_", splitColumns)
                rawdxTransaction = rawdxTransaction.Replace("~|", splitRows)
                ' Table 0 holds the order header rows and table 1 the stock lines; a string with
                ' only one table makes dxData(1) throw, which the Catch reports as a "!" status.
                dxData = rawdxTransaction.Split(splitTables)
                pbsO = dxData(0).Split(splitRows)
                stkO = dxData(1).Split(splitRows)
                If getSLQConnectionString() > "" Then
                    UpdateCustomerOrderSQL()
                Else
                    UpdateCustomerOrderDAO()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' Errors are not rethrown; the message is reported through Status prefixed with "!".
            Status = "!" & ex.Message
        Finally
            If Mid(tempCurDir, 2, 1) = ":" Then ChDrive(Mid(tempCurDir, 1, 1))
            ChDir(tempCurDir)
        End Try
    End Sub
    Private Sub UpdateCustomerOrderDAO()
        Try
            Dim sql As String
            ' Reset before anything else so a failure before BeginTrans does not trigger a
            ' Rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Concatenating "" turns a Null field into text, so Val yields 0 instead of failing.
            PrimaryGSTRate = Val((Pbsinfoset.Fields("TaxRateG").Value & ""))
            CsgnFrom = Trim(getO(pbsO, 1, "CsgnFrom"))
            CsgnList = Trim(getO(pbsO, 1, "CsgnList"))
            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            Recall = Trim(getO(pbsO, 1, "Recall"))
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            CustomerCode = Trim(getO(pbsO, 1, "CustCode"))
            RetrievedFromQuote = 0
            RetrievedFromOrder = 0
            ' An ID starting "QT" marks the order as retrieved from a quote and "CO" from an
            ' existing customer order; any other ID leaves both flags at 0.
            If Trim(getO(pbsO, 1, "ID")) > "" Then
                If Mid(Trim(getO(pbsO, 1, "ID")), 1, 2) = "QT" Then RetrievedFromQuote = 1
                If Mid(Trim(getO(pbsO, 1, "ID")), 1, 2) = "CO" Then RetrievedFromOrder = 1
            End If
            PackSlipNo = Trim(getO(pbsO, 1, "PackSlipNo"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' Assigning the trimmed text to a Date throws when PbsDate is blank or not a date,
            ' which aborts the update before the transaction starts; DueDateDT below follows the
            ' same rule.
            PBSDateDT = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYN").Value & ""
            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value
            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(getO(pbsO, 1, "FreightSalesTax"))
            StockOrder = Val(getO(pbsO, 1, "StockOrder"))
            QOType = Trim(getO(pbsO, 1, "QOType"))
            Note = Trim(getO(pbsO, 1, "Note"))
            OrderNo = Trim(getO(pbsO, 1, "OrderNo"))
            RefNote = Trim(getO(pbsO, 1, "RefNote"))
            OrderStatus = Trim(getO(pbsO, 1, "OrderStatus"))
            SalesMan = Trim(getO(pbsO, 1, "SalesMan"))
            DueDate = Trim(getO(pbsO, 1, "DueDate"))
            DueDateDT = Trim(getO(pbsO, 1, "DueDate"))

            ' When the header's PbsDate is a valid date and differs from the server's PbsDate, the
            ' update stops before any transaction begins.
            If IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim menuDate As Date = CDate(getO(pbsO, 1, "PbsDate"))
                If PBSDateDT <> menuDate Then Throw New Exception("Server Date:" & PBSDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & menuDate.ToString("dd/MMM/yyyy"))
            End If

            ' Duplicate guard: fetches the newest CO transaction (highest UID) for this customer
            ' and due date, reading Pbstrans from PBO.mdb through the Pbsdb connection.
            sql = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in PBO.mdb where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
            sql = sql & "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'CO' order By UID Desc"
            Dim rsCustomerOrder As DAO.Recordset
            rsCustomerOrder = Pbsdb.OpenRecordset(sql)
            If rsCustomerOrder.RecordCount > 0 Then
                If Trim(rsCustomerOrder.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                    ' A blank or "0" BatchID skips the check; otherwise a matching BatchID on the
                    ' newest order means this batch was already posted.
                    If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                        If Trim(rsCustomerOrder.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                            rsCustomerOrder.Close()
                            Throw New Exception("Duplicate: This Customer Order has already processed so it was not updated again. If this continues to happen please advise Northwind Systems...")
                        End If
                    End If
                End If
            End If
            rsCustomerOrder.Close()
            ' Everything up to CommitTrans forms one transaction; setting DBBeginTrans to -1 tells
            ' the Catch to roll it back.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            ' Process Order
            If Trim(getO(pbsO, 1, "TransactionType")) = "BO" Then
                If Not CreateBODAO() Then Throw New Exception("Error-StkUpdate " & errorMessage)
            Else
                Status = "Updating Info..."
                If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & errorMessage)
                Status = "Updating Products..."
                Dim sw As New Stopwatch
                sw.Start()
                If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & errorMessage)
                sw.Stop()
                Status = "Updating Transactions..."
                If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & errorMessage)
                If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & errorMessage)
            End If

            Status = "Finalising Update ..."
            ' LastPostingUID is raised inside the same transaction, so a rollback also undoes it;
            ' a stored 41 becomes 42, and 42 is exposed through PostingUID.
            If EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)
            ' increment last posting UID by 1
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            Try
                ' Runs after the commit, and any error is ignored; it removes stock lines whose ID
                ' is 'XX'.
                Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
            Catch ex As Exception
            End Try
            Dim rsStkPbsLines As DAO.Recordset
            Dim SQL2 As String
            ' The LEFT JOIN gives each of this customer's CO headers a count of its stock lines,
            ' so headers with no lines get Lines = 0 and are found in PboSet by Seek on ID and
            ' deleted.
            SQL2 = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.custcode = '" & Replace(CustomerCode, "'", "''") & "' and Pbstrans.TrnType='CO' group by pbstrans.id"
            rsStkPbsLines = Pbodb.OpenRecordset(SQL2)
            Try
                If rsStkPbsLines.RecordCount > 0 Then
                    rsStkPbsLines.MoveFirst()
                    Do While rsStkPbsLines.EOF <> True
                        If Val(rsStkPbsLines.Fields("Lines").Value & "") = 0 Then
                            PboSet.Seek("=", rsStkPbsLines.Fields("ID").Value & "")
                            If PboSet.NoMatch = False Then
                                DeleteRec(PboSet)
                            End If
                        End If
                        rsStkPbsLines.MoveNext()
                    Loop
                End If
            Catch ex As Exception
            End Try
            rsStkPbsLines.Close()

            ' On the normal path a failed close is reported as an error; on the error path
            ' CloseRecordsets is called with its result ignored.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            If _PostingUID = 0 Then
            End If
            Status = "Completed..."
        Catch ex As Exception
            ' Rollback happens only when a transaction was opened; earlier failures such as a date
            ' mismatch or a duplicate batch leave nothing to undo.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
End Class
