' Posts one discount transaction, passed in as an encoded string, into the .Mdb databases found at
' dbLocation through DAO. ProcessTransaction decodes the string into the pbsO and stkO row arrays
' and calls UpDateRec. UpDateRec opens every recordset, starts a workspace transaction, and picks
' SPDiscountUpdate for TransactionType "SP" or CRDiscountUpdate otherwise. Each path adds one
' PbsTrans and one StkTrans record, numbered through NextBatchNo or NextNumberSeriesDAO, after
' which LastPostingUID in BusInfo is bumped and exposed as PostingUID. The class-level recordsets,
' counters and amounts are shared state written in that order, and progress and failures are
' reported through Status, with failures prefixed by "!".
Imports DAO
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Net.NetworkInformation

Public Class UpdateDiscount
    ''' <summary>
    ''' Raised from the Status setter only when the text changes; the handler runs before the new
    ''' value is stored, so reading Status inside it still returns the previous text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb; ProcessTransaction also makes it the current folder, and
    ''' the current drive when it starts with a letter and colon, for the duration of the call.
    ''' </summary>
    Public Property dbLocation As String
    ''' <summary>
    ''' Encoded input: "^" stands for "&amp;", and "~~", "~_" and "~|" stand for the table, column
    ''' and row separators defined on PBS.
    ''' </summary>
    Public Property dxTransaction As String
    Public Property Status As String
        Get
            Return _Status
        End Get

        Set(value As String)
            ' Setting the same text again raises nothing, so a repeated progress message reaches
            ' listeners once.
            If Not value = _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _Status As String
    ''' <summary>
    ''' Set by UpDateRec to the incremented LastPostingUID of BusInfo, before the transaction is
    ''' committed.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the CR path, to the ID of the posted "IE" record; the SP path leaves it
    ''' unchanged.
    ''' </summary>
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property
    Private _PostingUID As Double
    Private _TransactionID As String
    Sub ProcessTransaction()
        ' Saved so the Finally block can put back both the drive and the folder, whatever happens.
        Dim CurrentDir As String = CurDir()
        Try
            Dim dxT As String = _dxTransaction
            ' ChDir on a path with a drive letter only changes that drive's current folder, so
            ' ChDrive follows to make it the active drive; UNC paths skip the drive step.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            ' Comparison against "" is true for any non-empty text; a Nothing string compares
            ' equal to "" in VB, so it also takes the Else branch.
            If dxT > "" Then
                ' Example: "A~_B~|C~~D" becomes A, column separator, B, row separator, C, table
                ' separator, D. pbsO then gets the rows of the first table and stkO the row "D".
                dxT = dxT.Replace("^", "&")
                dxT = dxT.Replace("~~", PBS.splitTables)
                dxT = dxT.Replace("~_", PBS.splitColumns)
                dxT = dxT.Replace("~|", PBS.splitRows)
                ' The input needs at least one table separator; otherwise dxParts(1) raises and the
                ' status gets the "!" message.
                Dim dxParts() As String = dxT.Split(PBS.splitTables)
                ' pbsO holds the rows of the first table, from which the update methods read the
                ' posting's header values; stkO holds the rows of the second.
                pbsO = dxParts(0).Split(PBS.splitRows)
                stkO = dxParts(1).Split(PBS.splitRows)
                UpDateRec()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' Errors from decoding or changing folders end here; errors inside UpDateRec are
            ' caught there and reported the same way.
            Status = "!" & ex.Message
        Finally
            ' The drive is restored before the folder, so ChDir acts on the original drive.
            If Mid(CurrentDir, 2, 1) = ":" Then
                ChDrive(Mid(CurrentDir, 1, 1))
            End If
            ChDir(CurrentDir)
        End Try
    End Sub
    Private Sub UpDateRec()
        Try
            ' DBBeginTrans stays 0 until BeginTrans succeeds, so a failure while opening
            ' recordsets skips the rollback in the Catch.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Appending "" turns a Null field into an empty string before Trim.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            ' BeginTrans on DBEngine covers its default workspace, which holds both databases
            ' opened in OpenRecordsets. Counter increments, the new PbsTrans and StkTrans records
            ' and the BusInfo edit therefore commit or roll back together.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Discount..."
            ' Any TransactionType other than "SP", blank included, goes to the CR path.
            If Trim(PBS.getO(pbsO, 1, "TransactionType")) = "SP" Then
                ' is a SP 
                If Not SPDiscountUpdate() Then
                    ' The update methods return False instead of raising and leave the reason in
                    ' PBS.errorMessage; throwing here sends control to the Catch, which rolls
                    ' back.
                    Throw New System.Exception("Error-SPDiscountUpdate " & PBS.errorMessage)
                End If
            Else
                ' is a CR 
                If Not CRDiscountUpdate() Then
                    Throw New System.Exception("Error-CRDiscountUpdate " & PBS.errorMessage)
                End If

            End If
            Status = "Finalising Update ..."
            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' A Null or empty LastPostingUID reads as 0 through Val, so the first posting gets 1;
            ' 41 becomes 42 and PostingUID then reports 42.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value

            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."
            ' The flag is cleared after the commit, so a later failure in closing does not roll
            ' back work that was already committed.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0
            If Not CloseRecordsets() Then
                Throw New System.Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            Status = "Completed..."
        Catch ex As Exception
            ' The flag is -1 only between BeginTrans and CommitTrans, so only a transaction that
            ' is still open gets rolled back.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' The return value is ignored here, because the status already carries the first
            ' error.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    Private dbPwd As String = "<database-password>"
    Private dbOpen As Boolean = False
    ''' <summary>
    ''' Each instance creates its own DBEngine; every database and transaction below goes through
    ''' it.
    ''' </summary>
    Dim DBEngine As New Dao.DBEngine
    Dim Pbsdb As Dao.Database
    Dim Pbodb As Dao.Database
    Dim Infoset As Recordset
    Dim Pbsinfoset As Recordset
    Dim Businfoset As Recordset
    Dim GLInfoSet As Recordset
    Dim InvPmtSet As Recordset
    Dim CustSet As Recordset
    Dim CashSet As Recordset
    Dim PbsSet As Recordset
    Dim CGrphSet As Recordset
    Dim StkSet As Recordset
    Dim CsgnAreaSet As Recordset
    ''' <summary>
    ''' -1 while a transaction is open, 0 otherwise; UpDateRec uses it to decide whether to roll
    ''' back.
    ''' </summary>
    Dim DBBeginTrans As Integer
    ''' <summary>
    ''' Rows of the first decoded table; header values are read from it through PBS.getO with index
    ''' 1 and a column name.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim Mth As Integer
    Dim Yr As Integer
    Dim DueDateDT As Date, PbsDateDT As Date
    Dim PbsDate As String, CsgnWH As String, CsgnIEGI As String, CsgnList As String, CsgnFrom As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim PBSUser As String, CsgnYN As Boolean
    ''' <summary>
    ''' Batch number last produced by NextBatchNo or by the saving branch of NextNumberSeriesDAO;
    ''' the update methods write it to BatchNo.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As String, CreditNo As String
    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double
    Dim PostingID As String
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets; when True, the transaction tables come from PBO.Mdb
    ''' instead of PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

    ''' <summary>
    ''' Maps a tax code "A" to "H" to the matching TaxRate column of PBSInfo, and any other code to
    ''' 0. The Single is returned as text, so a rate of 15 gives "15".
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim RateVal As Single
        RateVal = 0
        If Cde = "A" Then RateVal = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then RateVal = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then RateVal = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then RateVal = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then RateVal = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then RateVal = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then RateVal = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then RateVal = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return RateVal
    End Function
    ''' <summary>
    ''' Returns the next batch number and saves it only when UpdateCounter is -1; any other value
    ''' only previews it. With a consignment area set and CsgnInvoiceNumbers on, the counter is the
    ''' area's Batchno in CsgnArea, otherwise Recbatchno in Info; Batchno 41 yields 42.
    ''' </summary>
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' This local recordset shadows the class-level CsgnAreaSet and is closed before the
            ' branch ends.
            Dim CsgnAreaSet As Recordset
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaSet.Index = "Area"
            CsgnAreaSet.Seek("=", CsgnIEGI)
            If Not CsgnAreaSet.NoMatch Then
                'Get the Next No
                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CsgnAreaSet)
                End If
            Else
                ' An area with no CsgnArea row yields 0 and changes nothing.
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            'Get the next No
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' QOI picks the counter: "I" InvoiceNo, "C" CreditNo, "X" TransferNo; other letters leave the
    ''' number at 0. With UpdateCounter -1, the chosen counter and the batch number are both
    ''' incremented and saved, and recBatchNo takes the new batch. Otherwise the next number is only
    ''' previewed and recBatchNo is untouched.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' Overwrites CsgnFrom with the row's CsgnFrom column, which is the area sought for
        ' transfers.
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        Dim recNumberSeries As Double

        ' Area counters apply only when CsgnList is set and BusInfo enables consignment numbering.
        ' Otherwise the Info counters are used, and the class-level CsgnAreaSet needs the Area
        ' index set in OpenRecordsets.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            If QOI = "X" Then
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If Not CsgnAreaSet.NoMatch Then
                'Get the Next No
                If UpdateCounter = -1 Then
                    PBS.EditRec(CsgnAreaSet)
                    If QOI = "I" Then
                        CsgnAreaSet.Fields("InvoiceNo").Value = (Val((CsgnAreaSet.Fields("InvoiceNo").Value & "")) + 1)
                        recNumberSeries = Val((CsgnAreaSet.Fields("InvoiceNo").Value & ""))
                    End If
                    If QOI = "C" Then
                        CsgnAreaSet.Fields("CreditNo").Value = (Val((CsgnAreaSet.Fields("CreditNo").Value & "")) + 1)
                        recNumberSeries = Val((CsgnAreaSet.Fields("CreditNo").Value & ""))
                    End If
                    If QOI = "X" Then
                        CsgnAreaSet.Fields("TransferNo").Value = (Val((CsgnAreaSet.Fields("TransferNo").Value & "")) + 1)
                        recNumberSeries = Val((CsgnAreaSet.Fields("TransferNo").Value & ""))
                    End If
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CsgnAreaSet)
                Else
                    If QOI = "I" Then recNumberSeries = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then recNumberSeries = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then recNumberSeries = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                ' No CsgnArea row: the number is 0, nothing is saved and recBatchNo keeps its
                ' earlier value.
                recNumberSeries = 0
            End If
        Else
            'Get the next No
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = (Val((Infoset.Fields("InvoiceNo").Value & "")) + 1)
                    recNumberSeries = Val((Infoset.Fields("InvoiceNo").Value & ""))
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = (Val((Infoset.Fields("CreditNo").Value & "")) + 1)
                    recNumberSeries = Val((Infoset.Fields("CreditNo").Value & ""))
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = (Val((Infoset.Fields("TransferNo").Value & "")) + 1)
                    recNumberSeries = Val((Infoset.Fields("TransferNo").Value & ""))
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "I" Then recNumberSeries = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then recNumberSeries = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then recNumberSeries = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If

        ' Str puts a leading space before positive numbers, hence the Trim. With Prefix "P" and
        ' CreditNo 17 advanced to 18, the result is "P18".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(recNumberSeries))

    End Function
    ''' <summary>
    ''' Posts a discount allowed to a customer as an "IE" record in PbsTrans with a matching
    ''' StkTrans line, numbered from the credit note series. Returns False with PBS.errorMessage set
    ''' on any exception, leaving the rollback to UpDateRec.
    ''' </summary>
    Private Function CRDiscountUpdate() As Boolean

        Try

            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            ' CsgnIEGI, CsgnList and CsgnFrom all get the same CsgnIE area, so the counter lookups
            ' and the Area column agree.
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")

            ' Saving call: it also advances the batch counter and sets recBatchNo, which is
            ' written to BatchNo below.
            CreditNo = NextNumberSeriesDAO("C", -1)

            PBS.AddNewRec(PbsSet)

            ' Left with the column's Size keeps the text within the field width.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            ' The input value only decides whether the field is set; the stored text is always
            ' "Disc".
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left("Disc", PbsSet.Fields("SalesMan").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            ' Overwrites any BillTo set above, so BillTo always ends up as the customer code.
            PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            PbsSet.Fields("ID").Value = "IE" & Trim(CreditNo)
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("InvNo").Value = Trim(CreditNo)
            PbsSet.Fields("TrnType").Value = "IE"
            PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")
            PbsSet.Fields("Date").Value = PbsDateDT
            PbsSet.Fields("Pbstime").Value = Now
            PbsSet.Fields("DueDate").Value = DueDateDT
            PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnIE")

            'added 02 Oct 2014
            'If just a regular IE station transaction then
            'sometimes the IE station is a nominated cust

            CustSet.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")))
            ' Customers not found, or not GSTExempt, are treated as taxable. GST is amount × rate
            ' / (100 + rate) on the negated discount: a Discount of 115 at 15% gives Total -115,
            ' GST -15, and Parts, SubTotal and TaxG -100. A rate of 0 makes the Double divisor
            ' infinite, so GST becomes 0 without raising.
            If CustSet.NoMatch OrElse CustSet.Fields("GSTExempt").Value = False Then
                PbsSet.Fields("GST").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                PbsSet.Fields("SalesTax").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                PbsSet.Fields("Parts").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - (Val(PbsSet.Fields("GST").Value & ""))
                PbsSet.Fields("SubTotal").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - (Val(PbsSet.Fields("GST").Value & ""))
                PbsSet.Fields("TaxF").Value = 0
                PbsSet.Fields("TaxG").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - (Val(PbsSet.Fields("GST").Value & ""))
            Else
                ' Exempt customers carry the whole negated discount in Parts, SubTotal and TaxF,
                ' with no GST.
                PbsSet.Fields("GST").Value = 0
                PbsSet.Fields("SalesTax").Value = 0
                PbsSet.Fields("Parts").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
                PbsSet.Fields("SubTotal").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
                PbsSet.Fields("TaxF").Value = (Val(PBS.getO(pbsO, 1, "Discount")) * -1)
                PbsSet.Fields("TaxG").Value = 0
            End If
            PbsSet.Fields("Total").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
            PbsSet.Fields("Unpaid").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
            PbsSet.Fields("PmtMethod").Value = 9
            ' Profit is set only when BusInfo says discounts reduce profit; it is the
            ' GST-exclusive amount, -100 in the example above.
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then
                PbsSet.Fields("Profit").Value = ((Val(PBS.getO(pbsO, 1, "Discount")) * -1) - (Val(PbsSet.Fields("GST").Value & "")))
            End If
            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            ' ShiftNo is the Info shift number plus one, with Null read as 0.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "CR"
            ' Replaces the Area set earlier; both come from CsgnIE, so the value is the same.
            PbsSet.Fields("Area").Value = CsgnList
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' GLStatus is marked only when GL sales posting is on and receipt integration is not
            ' switched off.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                PbsSet.Fields("GLStatus").Value = "PBS"
            End If
            PBS.UpdateRec(PbsSet)
            PBS.AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            ' Shares the ID of the PbsTrans record just added.
            StkSet.Fields("ID").Value = "IE" & Trim(CreditNo)
            StkSet.Fields("InvNo").Value = Trim(CreditNo)
            StkSet.Fields("TrnType").Value = "IE"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "CR"
            StkSet.Fields("Supp").Value = 1
            ' CustSet has not moved since the Seek above, so NoMatch still reflects that lookup
            ' and the stock line makes the same taxable or exempt choice.
            If CustSet.NoMatch OrElse CustSet.Fields("GSTExempt").Value = False Then
                ' Net of GST: -115 - (-15) = -100 in the example above; exempt customers get the
                ' full -115.
                StkSet.Fields("Price").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                StkSet.Fields("Nett").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            Else
                StkSet.Fields("Price").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
                StkSet.Fields("Nett").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
            End If
            StkSet.Fields("Desc").Value = "Discount Allowed"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
            PBS.UpdateRec(StkSet)

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts a discount received from a supplier as a "GI" record in PbsTrans with a matching
    ''' StkTrans line, identified by the next batch number. Unlike the CR path, GST is always split
    ''' out, TransactionID is not set, and Parts and TaxG are not written. Returns False with
    ''' PBS.errorMessage set on any exception.
    ''' </summary>
    Private Function SPDiscountUpdate() As Boolean
        Try
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value)
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnGI")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            ' Saving call, so the batch counter advances inside the open transaction; the result
            ' becomes both the ID suffix and BatchNo, so 42 gives ID "GI42".
            recBatchNo = NextBatchNo(-1)        'Get the next batch No

            PBS.AddNewRec(PbsSet)
            PbsSet.Fields("SuppCode").Value = Left(Trim(PBS.getO(pbsO, 1, "SuppCode")), PbsSet.Fields("SuppCode").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            PbsSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            ' InvNo is the fixed text "Disc" rather than a number from a series.
            PbsSet.Fields("InvNo").Value = "Disc"
            PbsSet.Fields("TrnType").Value = "GI"
            PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscRecCtrl").Value & "")
            PbsSet.Fields("Date").Value = PbsDateDT
            PbsSet.Fields("DueDate").Value = DueDateDT
            PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnGI")
            PbsSet.Fields("Arrival").Value = PBS.getO(pbsO, 1, "CsgnGI")
            ' Same GST split as the CR path: a Discount of 115 at 15% gives GST -15, SubTotal
            ' -100, and Total and Unpaid -115.
            PbsSet.Fields("GST").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("SalesTax").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("SubTotal").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - (Val(PbsSet.Fields("GST").Value & ""))
            PbsSet.Fields("Total").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
            PbsSet.Fields("Unpaid").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1)
            PbsSet.Fields("PmtMethod").Value = 9
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then
                PbsSet.Fields("Profit").Value = ((Val(PBS.getO(pbsO, 1, "Discount")) * -1) - (Val(PbsSet.Fields("GST").Value & "")))
            End If
            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = 0
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "SP"
            PbsSet.Fields("Area").Value = CsgnList
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' GLStatus here depends on the Info GLYN flag, not on the PBSInfo flags used by the CR
            ' path.
            If Infoset.Fields("GLYN").Value = True Then
                PbsSet.Fields("GLStatus").Value = "PBS"
            End If
            PBS.UpdateRec(PbsSet)
            PBS.AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            StkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            StkSet.Fields("InvNo").Value = "Disc"
            StkSet.Fields("TrnType").Value = "GI"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "SP"
            StkSet.Fields("Supp").Value = 1
            ' GST-exclusive amount, -100 for a Discount of 115 at 15%.
            StkSet.Fields("Price").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) - ((Val(PBS.getO(pbsO, 1, "Discount"))) * -1) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Received"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
            PBS.UpdateRec(StkSet)
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens both .Mdb files in dbLocation with the same password, shared and writable, then every
    ''' recordset the update methods use. Indexes are set here because the Seek calls in
    ''' NextNumberSeriesDAO and CRDiscountUpdate need them. The settings tables are moved to their
    ''' first row, which is the row read as configuration.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")

        ' Read before Businfoset.MoveFirst, so it relies on the newly opened recordset already
        ' sitting on its first row.
        Activated999 = Businfoset.Fields("Activated999").Value

        If Activated999 = True Then
            ' trn999DB records which file holds the transaction tables chosen below.
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If

        ' PbsSet and StkSet, where the new records go, come from PBO.Mdb when Activated999 is set
        ' and from PBS.Mdb otherwise; CashSet always reads PbsTrans in PBS.Mdb.
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")


        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        ' Class-level CsgnAreaSet with the Area index, searched by NextNumberSeriesDAO.
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        PbsSet.Index = "ID"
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
    ''' Closing stops at the first failure and returns False instead of raising. Recordsets and
    ''' databases that were never opened, when opening failed partway, are skipped.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            If Infoset IsNot Nothing Then Infoset.Close()
            If Pbsinfoset IsNot Nothing Then Pbsinfoset.Close()
            If Businfoset IsNot Nothing Then Businfoset.Close()
            If CustSet IsNot Nothing Then CustSet.Close()
            If CashSet IsNot Nothing Then CashSet.Close()
            If InvPmtSet IsNot Nothing Then InvPmtSet.Close()
            If CGrphSet IsNot Nothing Then CGrphSet.Close()
            If PbsSet IsNot Nothing Then PbsSet.Close()
            If StkSet IsNot Nothing Then StkSet.Close()
            If CsgnAreaSet IsNot Nothing Then CsgnAreaSet.Close()
            If GLInfoSet IsNot Nothing Then GLInfoSet.Close()
            ' The databases are closed only after every recordset drawn from them.
            If Pbsdb IsNot Nothing Then Pbsdb.Close()
            If Pbodb IsNot Nothing Then Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
