' Posts a single customer invoice received as a delimited transaction string into the DAO
' databases. ProcessTransaction unescapes the string and splits its first table into rows held in
' pbsO. It then calls UpdateBatchCustomerInvoice, which opens every recordset, takes the next
' invoice number, adds the invoice row, updates the customer statistics, aging and monthly graph
' rows, and bumps LastPostingUID inside one DAO transaction. Progress and errors go out through
' Status, whose setter raises StatusChanged, and an error message starts with "!".
Imports System
Imports System.Linq
Imports System.Web

Imports DAO


Public Class UpdateCustomerCI

    ''' <summary>
    ''' Appended as the ";pwd=" connect option when OpenRecordsets opens both PBS.Mdb and PBO.Mdb.
    ''' </summary>
    Private dbPwd As String = "<DB_PASSWORD>"

    ''' <summary>
    ''' Raised by the Status setter with the new text, before the text is stored.
    ''' </summary>
    Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb. ProcessTransaction also makes it the current directory
    ''' while posting.
    ''' </summary>
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property
    Private _dbLocation As String

    ''' <summary>
    ''' Raw encoded transaction text. ProcessTransaction unescapes a local copy, so the stored value
    ''' stays unchanged.
    ''' </summary>
    Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property
    Private _dxTransaction As String

    Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            ' The event fires only when the text differs, so repeated identical messages are not
            ' re-announced.
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value

        End Set
    End Property
    Private _Status As String

    Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property
    Private _TransactionID As String

    ''' <summary>
    ''' Set to the incremented BusInfo LastPostingUID inside the transaction. Callers can read it
    ''' after a successful run.
    ''' </summary>
    Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property
    Private _PostingUID As Double

    ''' <summary>
    ''' Rows of the transaction's first table. Every read in this class goes through PBS.getO with
    ''' row index 1.
    ''' </summary>
    Private pbsO() As String 'Current PBS Update Array

    Private stkO() As String 'Current Stock Update Array

    Private DueDateDT As Date
    Private PbsDateDT As Date

    Private CustomerDisc As String
    Private CRefPrice As Double

    Private CustomerEmail As String = ""

    Private dbOpen As Boolean = False

    Dim DBEngine As New DBEngine
    Dim Pbsdb As Database
    Dim Pbodb As Database

    Dim Infoset As Recordset 'Business Data File
    Dim Pbsinfoset As Recordset 'Business Data File
    Dim Businfoset As Recordset
    Dim GLInfoSet As Recordset
    Dim InvPmtSet As Recordset
    Dim CustSet As Recordset
    Dim CashSet As Recordset
    Dim PbsSet As Recordset 'Transaction File
    Dim CGrphSet As Recordset
    Dim StkSet As Recordset
    Dim CsgnAreaSet As Recordset ' ConsignmentArea

    ''' <summary>
    ''' Is -1 only between BeginTrans and CommitTrans, so the error handler knows whether a rollback
    ''' is needed.
    ''' </summary>
    Dim DBBeginTrans As Integer

    Dim Mth As Integer ' Month number
    Dim Yr As Integer ' Year number
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnIEGI As String
    Dim CsgnList As String
    Dim CsgnFrom As String

    Dim PBSUser As String

    Dim CsgnYN As Boolean

    ''' <summary>
    ''' Set as a side effect of NextNumberSeriesDAO or NextBatchNo. It is then stamped into the
    ''' BatchNo fields of the invoice and customer rows.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As String
    Dim CreditNo As String

    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double

    Dim PostingID As String

    ''' <summary>
    ''' Read from BusInfo. When true, PbsTrans and Stktrans are opened from PBO.Mdb instead of
    ''' PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

    Sub ProcessTransaction()

        Try

            Dim startCurDir As String

            Dim dxTransaction As String
            dxTransaction = _dxTransaction

            Dim strArrays() As String

            ' Saved so the caller's working directory and drive can be restored once posting ends
            ' normally.
            startCurDir = CurDir()
            ChDir(Me.dbLocation)
            ' ChDir on a path with a drive letter does not switch drives by itself, so ChDrive
            ' follows for paths like "C:\...".
            If Mid(Me.dbLocation, 2, 1) = ":" Then ChDrive(Mid(Me.dbLocation, 1, 1))

            If dxTransaction > "" Then

                ' Turns escape sequences back into the separator strings defined by PBS before
                ' splitting. Each two-character sequence maps to its own separator.
                dxTransaction = dxTransaction.Replace("^", "&")
                dxTransaction = dxTransaction.Replace("~~", PBS.splitTables)
                dxTransaction = dxTransaction.Replace("~_", PBS.splitColumns)
                dxTransaction = dxTransaction.Replace("~|", PBS.splitRows)

                ' Only the first table is used. Its rows become pbsO.
                strArrays = dxTransaction.Split(CChar(PBS.splitTables))

                pbsO = strArrays(0).Split(CChar(PBS.splitRows))

                UpdateBatchCustomerInvoice()

            Else
                Me.Status = "Empty dxTransaction ..."
            End If
            ' The restore runs only when no exception reaches the outer handler.
            If Mid(startCurDir, 2, 1) = ":" Then ChDrive(Mid(startCurDir, 1, 1))
            ChDir(startCurDir)

        Catch ex As Exception

            Me.Status = "!" & ex.Message

        End Try

    End Sub

    Private Sub UpdateBatchCustomerInvoice()

        Try

            ' Cleared first so a failure in OpenRecordsets or in the date check does not trigger a
            ' rollback.
            DBBeginTrans = 0

            OpenRecordsets()

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PbsDateDT = CDate(Infoset.Fields("PbsDate").Value)


            If PBS.getO(pbsO, 1, "Date") > "" Then
                DueDateDT = PBS.getO(pbsO, 1, "Date")
            End If
            If PBS.getO(pbsO, 1, "DueDate") > "" Then
                DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            End If

            ' Guards against posting under a different business date. A mismatch throws before the
            ' transaction starts, so nothing is written.
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim chkPbsDateDT As Date = PBS.getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> chkPbsDateDT Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & chkPbsDateDT.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' Everything from here to CommitTrans is one unit. That covers the invoice row, the
            ' counters, the customer rows and the posting UID.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating  Invoice..."

            ' BatchCustomerInvoiceUpdate must run first. It fills PbsDateDT, DueDateDT and
            ' recBatchNo, which CustomerUpdateDAO reads.
            If BatchCustomerInvoiceUpdate() = False Then
                Throw New Exception("Error-BatchCustomerInvoiceUpdate " & PBS.errorMessage)
            End If

            Status = "Updating Customers..."

            If CustomerUpdateDAO() = False Then
                Throw New Exception("Error-CustUpdate " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."

            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' Val of an empty or null field plus "" is 0, so the first posting UID becomes 1.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."


            DBEngine.CommitTrans(0)
            DBBeginTrans = 0


            ' This runs after the commit, so a close failure reports an error while the data is
            ' already saved.
            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            Status = "Completed..."


        Catch ex As Exception


            ' Rolls back only when BeginTrans actually ran. The close is attempted either way.
            If DBBeginTrans = -1 Then DBEngine.Rollback()

            CloseRecordsets()

            Status = "!" & ex.Message

        End Try


    End Sub

    Private Sub OpenRecordsets()

        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        ' Decides where the transaction tables live. trn999DB only records that choice as a file
        ' name.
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

        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        ' CashSet always reads Pbstrans from PBS.Mdb, whatever Activated999 says.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")

        ' Seek needs an Index on each table-type recordset. These names fix the key order that the
        ' later Seek calls pass.
        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"

        ' Puts the single-row settings tables on their row so Fields reads work right away.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Every item is attempted even when an earlier Close throws. The last message is
    ''' stored and the result is False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        ' The recordsets are passed before the two databases that own them.
        Return PBS.CloseAll(Infoset, Pbsinfoset, Businfoset, GLInfoSet, CustSet, InvPmtSet, CashSet, CGrphSet, PbsSet, StkSet, CsgnAreaSet, Pbsdb, Pbodb)
    End Function

    Private Function BatchCustomerInvoiceUpdate() As Boolean

        Try

            Dim InvoiceNo As String


            If PBS.getO(pbsO, 1, "Date") > "" Then
                DueDateDT = PBS.getO(pbsO, 1, "Date")
            End If

            If PBS.getO(pbsO, 1, "DueDate") > "" Then
                DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            End If

            ' Reloaded here because this function can be reached without
            ' UpdateBatchCustomerInvoice's earlier assignment.
            PbsDateDT = Infoset.Fields("PBSDate").Value

            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value)

            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)

            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")

            ' Passing -1 commits the counter. It bumps InvoiceNo and the batch counter in Info or
            ' CsgnArea and sets recBatchNo. The returned value carries the BusInfo prefix.
            InvoiceNo = NextNumberSeriesDAO("I", -1)

            ' Starts a new row in PbsSet. Its fields are filled below and it is saved by
            ' PBS.UpdateRec at the end.
            PBS.AddNewRec(PbsSet)

            ' Each text value is trimmed and cut to the column's Size so a long value cannot
            ' overflow the field. Optional fields are written only when non-blank.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)

            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then
                PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then
                PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            End If

            With PbsSet
                If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then
                    .Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then
                    .Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then
                    .Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
                End If
            End With

            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then
                PbsSet.Fields("GLCode").Value = Left(Trim(PBS.getO(pbsO, 1, "GLCode")), PbsSet.Fields("GLCode").Size)
            End If

            ' Example: prefix "A" with stored InvoiceNo 41 makes InvoiceNo "A42" and ID "IEA42".
            PbsSet.Fields("ID").Value = "IE" & Trim(InvoiceNo)

            PostingID = PbsSet.Fields("Id").Value
            ' Exposed through TransactionID so the caller can find the new row.
            _TransactionID = PbsSet.Fields("Id").Value

            PbsSet.Fields("InvNo").Value = InvoiceNo
            PbsSet.Fields("TrnType").Value = "IE"
            PbsSet.Fields("Date").Value = PbsDate
            PbsSet.Fields("DueDate").Value = DueDateDT
            PbsSet.Fields("Pbstime").Value = Now

            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                PbsSet.Fields("OrderNo").Value = Left(Trim(PBS.getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then
                PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)

            End If

            If PBSUser > "" Then
                PbsSet.Fields("UserID").Value = Left((PBSUser & ""), PbsSet.Fields("UserId").Size)
            End If

            PbsSet.Fields("Area").Value = CsgnIEGI
            PbsSet.Fields("Parts").Value = Val(PBS.getO(pbsO, 1, "Parts"))
            PbsSet.Fields("Labour").Value = Val(PBS.getO(pbsO, 1, "Labour"))
            PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "SubTotal"))
            PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "GST"))

            PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "GST"))
            PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))

            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Total"))
            ' A new invoice starts fully owing. Unpaid equals Total and Paid is 0.
            PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Total"))

            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("PmtMethod").Value = 9

            PbsSet.Fields("TaxB").Value = Val(PBS.getO(pbsO, 1, "GSTFree"))
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = 0

            ' The taxed part of the sale. Example: SubTotal 100 and GSTFree 30 give TaxB 30 and
            ' TaxG 70.
            PbsSet.Fields("TaxG").Value = Val(PBS.getO(pbsO, 1, "SubTotal")) - Val(PBS.getO(pbsO, 1, "GSTFree"))

            ' Uses the next shift number, but the value stored in Info is not changed here.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            If PBSUser > "" Then
                PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            End If
            PbsSet.Fields("Enteredfrom").Value = "BCI"
            PbsSet.Fields("BatchNo").Value = recBatchNo
            PbsSet.Fields("Period").Value = Val(Infoset.Fields("PeriodNo").Value & "")
            PbsSet.Fields("Year").Value = Val(Infoset.Fields("YearNo").Value & "")

            If Trim(PBS.getO(pbsO, 1, "Note")) > "" Then
                PbsSet.Fields("Message").Value = Left(Trim(PBS.getO(pbsO, 1, "Note")), PbsSet.Fields("Message").Size)
            End If

            ' Marks the row for general-ledger pickup only when sales integration is on and
            ' receipt integration is not turned off.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                PbsSet.Fields("GLStatus").Value = "PBS"
            End If

            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then
                PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)
            End If

            PBS.UpdateRec(PbsSet)

            Return True


        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    Public Function CustomerUpdateDAO() As Boolean

        Try

            ' Multiplier for the amounts added to the sales totals. At 1 they are added as-is.
            Dim mult As Integer = 1

            Dim DueDate As String
            Dim LPrevYrMth As String
            Dim LTransYrMth As String

            Dim CustomerCode As String
            Dim BillTo As String

            Dim PbsTotal As Double
            Dim SubTotal As Double
            Dim Cost As Double

            PbsTotal = Val(PBS.getO(pbsO, 1, "Total"))
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            ' Cost stays 0, so the profit totals gain nothing from this posting.
            Cost = 0

            DueDate = Trim(PBS.getO(pbsO, 1, "DueDate"))

            ' Months counted since year 0. Their difference drives the aging buckets. Example: due
            ' November 2023 gives 24287 and a posting date of January 2024 gives 24289.
            LPrevYrMth = (Year(DueDateDT) * 12 + Month(DueDateDT))
            LTransYrMth = (Year(PbsDateDT) * 12 + Month(PbsDateDT))

            CustSet.Index = "CustCode"

            CustomerCode = Trim(PBS.getO(pbsO, 1, "CustCode"))
            BillTo = Trim(PBS.getO(pbsO, 1, "BillTo"))

            ' Sales statistics go to the selling customer. If the code is not found, this whole
            ' block is skipped without any error.
            CustSet.Seek("=", CustomerCode)

            If CustSet.NoMatch = False Then

                PBS.EditRec(CustSet)


                ' A due month later than the posting month leaves the month-to-date and
                ' year-to-date totals unchanged.
                If LPrevYrMth <= LTransYrMth Then

                    If LPrevYrMth = LTransYrMth Then

                        CustSet.Fields("SalValMtd").Value = Val(CustSet.Fields("SalValMtd").Value & "") + Val(SubTotal) * mult
                        CustSet.Fields("PftValMtd").Value = Val(CustSet.Fields("PftValMtd").Value & "") + Cost * mult
                        CustSet.Fields("TransMtd").Value = Val(CustSet.Fields("TransMtd").Value & "") + 1

                    Else
                        ' Writes each month-to-date value back as a number, so a null becomes 0,
                        ' without adding this sale.
                        CustSet.Fields("SalValMtd").Value = Val(CustSet.Fields("SalValMtd").Value & "")
                        CustSet.Fields("PftValMtd").Value = Val(CustSet.Fields("PftValMtd").Value & "")
                        CustSet.Fields("TransMtd").Value = Val(CustSet.Fields("TransMtd").Value & "")

                    End If

                    CustSet.Fields("SalValYtd").Value = Val(CustSet.Fields("SalValYtd").Value & "") + Val(SubTotal) * mult
                    CustSet.Fields("PftValYtd").Value = Val(CustSet.Fields("PftValYtd").Value & "") + Cost * mult
                    CustSet.Fields("TransYtd").Value = Val(CustSet.Fields("TransYtd").Value & "") + 1

                    Dim PftVal As Double
                    Dim SalVal As Double
                    Dim PercVal As Double

                    SalVal = Val(CustSet.Fields("SalValMtd").Value)
                    PftVal = Val(CustSet.Fields("PftValMtd").Value)
                    PercVal = 0
                    ' Profit percentage is left at 0 when there are no sales, avoiding division by
                    ' zero. Example: sales 200 and profit 50 give 25.
                    If SalVal <> 0 Then
                        PercVal = (PftVal * 100) / SalVal
                    End If
                    CustSet.Fields("PftPcMtd").Value = PercVal

                    SalVal = Val(CustSet.Fields("SalValYtd").Value)
                    PftVal = Val(CustSet.Fields("PftValYtd").Value)
                    PercVal = 0
                    If SalVal <> 0 Then
                        PercVal = (PftVal * 100) / SalVal
                    End If
                    CustSet.Fields("PftPcYtd").Value = PercVal

                End If

                CustSet.Fields("LSale").Value = PbsDateDT.ToString("dd/MMM/yyyy")

                ' The first-sale date is set only once, when no valid date is stored yet.
                If Not IsDate(CustSet.Fields("FSale").Value & "") Then
                    CustSet.Fields("Fsale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                End If

                CustSet.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                CustSet.Fields("BatchNo").Value = recBatchNo

                PBS.UpdateRec(CustSet)

                Yr = Year(DueDateDT)
                Mth = Month(DueDateDT)
                ' The monthly graph row is keyed on customer, due-date year and due-date month. It
                ' is created with those keys when missing.
                CGrphSet.Seek("=", CustomerCode, Yr, Mth)
                If CGrphSet.NoMatch = False Then
                    PBS.EditRec(CGrphSet)
                Else
                    PBS.AddNewRec(CGrphSet)

                    CGrphSet.Fields("CustCode").Value = CustomerCode
                    CGrphSet.Fields("Year").Value = Yr
                    CGrphSet.Fields("Month").Value = Mth

                End If

                CGrphSet.Fields("SalesVal").Value = Val(CGrphSet.Fields("SalesVal").Value & "") + Val(SubTotal) * mult
                CGrphSet.Fields("ProfitVal").Value = Val(CGrphSet.Fields("ProfitVal").Value & "") + Cost * mult
                CGrphSet.Fields("Trans").Value = Val(CGrphSet.Fields("Trans").Value & "") + 1

                PBS.UpdateRec(CGrphSet)

            End If

            ' A blank bill-to code falls back to the customer code, so the balance lands on the
            ' same account.
            If BillTo <= Space(10) Then
                BillTo = CustomerCode
            End If

            ' The balance and aging go to the bill-to account, which can differ from the customer
            ' that earned the sales statistics.
            CustSet.Seek("=", BillTo)

            If CustSet.NoMatch = False Then

                PBS.EditRec(CustSet)

                CustSet.Fields("Total").Value = Val(CustSet.Fields("Total").Value & "") + PbsTotal

                ' Exactly one aging bucket receives the total. In the example, 24287 = 24289 - 2,
                ' so it goes to SixtyDays.
                If LPrevYrMth = LTransYrMth Then
                    CustSet.Fields("Current").Value = Val(CustSet.Fields("Current").Value & "") + PbsTotal
                End If

                If LPrevYrMth = LTransYrMth - 1 Then
                    CustSet.Fields("ThirtyDays").Value = Val(CustSet.Fields("ThirtyDays").Value & "") + PbsTotal
                End If

                If LPrevYrMth = LTransYrMth - 2 Then
                    CustSet.Fields("SixtyDays").Value = Val(CustSet.Fields("SixtyDays").Value & "") + PbsTotal
                End If

                If LPrevYrMth <= LTransYrMth - 3 Then
                    CustSet.Fields("NinetyDays").Value = Val(CustSet.Fields("NinetyDays").Value & "") + PbsTotal
                End If

                If LPrevYrMth > LTransYrMth Then
                    CustSet.Fields("Future").Value = Val(CustSet.Fields("Future").Value & "") + PbsTotal
                End If

                CustSet.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                CustSet.Fields("BatchNo").Value = recBatchNo

                PBS.UpdateRec(CustSet)

            End If

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the next receipt batch number. The stored counter is written only when UpdateCounter
    ''' is -1. The consignment-area counter is used when numbering is per area, and Info is used
    ''' otherwise.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long

        recBatchNo = 0

        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            Dim NoRecBatchNo As Recordset
            ' A separate recordset is opened and closed here, so the shared CsgnAreaSet cursor is
            ' not moved.
            NoRecBatchNo = Pbsdb.OpenRecordset("CsgnArea")
            NoRecBatchNo.Index = "Area"

            NoRecBatchNo.Seek("=", CsgnIEGI)

            If NoRecBatchNo.NoMatch = False Then
                recBatchNo = Val(NoRecBatchNo.Fields("Batchno").Value & "") + 1

                If UpdateCounter = -1 Then
                    PBS.EditRec(NoRecBatchNo)
                    NoRecBatchNo.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(NoRecBatchNo)
                End If
            Else
                ' An unknown area gives batch 0 and changes no counter.
                recBatchNo = 0
            End If

            NoRecBatchNo.Close()

        Else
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
    ''' Maps a tax code letter A to H to that rate from PBSInfo. Any other code gives 0. The Single
    ''' result is converted to the String return type.
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String

        Dim Tx As Single = 0

        If Cde = "A" Then Tx = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Tx = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Tx = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Tx = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Tx = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Tx = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Tx = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Tx = Val(Pbsinfoset.Fields("TaxRateH").Value)

        Return Tx

    End Function


    ''' <summary>
    ''' QOI selects the series. "I" is invoices, "C" is credits and "X" is transfers. UpdateCounter
    ''' -1 increments and saves the counter together with the batch counter. Any other value only
    ''' previews the next number.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        Dim LInvoiceNo As Double

        ' Re-read here, so transfers always use the transaction's CsgnFrom value for the area
        ' seek.
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")

        ' Areas number their own documents only when a consignment list is given and BusInfo
        ' enables per-area numbers.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            If QOI = "X" Then
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If

            If CsgnAreaSet.NoMatch = False Then

                If UpdateCounter = -1 Then

                    PBS.EditRec(CsgnAreaSet)

                    If QOI = "I" Then
                        CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                        LInvoiceNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                        LInvoiceNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        LInvoiceNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                    End If

                    ' The batch counter is bumped in the same edit, so each committed number also
                    ' takes a new recBatchNo.
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(CsgnAreaSet)

                Else

                    If QOI = "I" Then LInvoiceNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then LInvoiceNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then LInvoiceNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1

                End If

            Else
                ' An unknown consignment area yields 0 in a preview, which still gets the
                ' prefix. Committing a number for an unknown area is refused.
                If UpdateCounter = -1 Then
                    Throw New Exception("Consignment area not found: " & IIf(QOI = "X", CsgnFrom, CsgnList))
                End If
                LInvoiceNo = 0
            End If

        Else

            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    LInvoiceNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    LInvoiceNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    LInvoiceNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If

                ' An unrecognised QOI still increments Recbatchno here, while LInvoiceNo stays 0.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "I" Then LInvoiceNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then LInvoiceNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then LInvoiceNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If

        End If

        ' Str puts a leading space before a positive number, so Trim is needed. The prefix is
        ' trimmed too before joining.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(LInvoiceNo))

    End Function

End Class
