' Posts a goods-in purchase transaction, received as one packed string, into the Access databases
' through DAO. ProcessTransaction unescapes and splits the string into header rows (pbsO) and
' stock-line rows (stkO). UpdateGoodsInDAO then opens every recordset and, inside one DBEngine
' transaction, runs four steps in order. InfoUpdateDAO allocates the RFC and batch numbers.
' StkUpdateDAO updates products, areas, graphs, supplier parts, serial numbers and stock rows.
' PbsupdateDAO writes the transaction header and payment row. SupplierUpdateDAO updates supplier
' totals and ageing. The steps pass recBatchNo, NSCogs and the open recordsets to each other
' through class fields, so changing their order changes the results. Progress and failures are
' reported through Status, and failures start with "!".
Imports DAO
Imports System.Data.SqlClient
Public Class UpdateRFC

    ''' <summary>
    ''' Backing field for Status. The setter compares against it so that StatusChanged fires only
    ''' when the text actually changes.
    ''' </summary>
    Private _Status As String

    Private UpdatedRecords As Integer

    ''' <summary>
    ''' writeD appends each accepted SQL statement to this writer, terminated with ";".
    ''' </summary>
    Private w As System.IO.StringWriter
    ''' <summary>
    ''' Header table rows. Every read in this class uses PBS.getO with row 1 and a column name, so
    ''' row 0 is never read as data.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Stock-line rows. StkUpdateDAO walks them from index 1, one product line per row.
    ''' </summary>
    Private stkO() As String

    ''' <summary>
    ''' Posting date, taken from the Info table's PbsDate. It is used for product dates, price
    ''' stamps and supplier ageing.
    ''' </summary>
    Private PBSDateDT As Date
    ''' <summary>
    ''' Header DueDate parsed with CDate. It dates purchases, graph months, InvPmt rows and stock
    ''' rows.
    ''' </summary>
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date
    ''' <summary>
    ''' Set only when GLInfo.GLDate parses as a date. It drives the second, GL-side ageing pass in
    ''' SupplierUpdateDAO.
    ''' </summary>
    Private GLDateDT As Date

    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    ''' <summary>
    ''' NextBatchNoSQL reads CsgnInvoiceNumbers from the first row of this DataSet's first table.
    ''' </summary>
    Private BusinfoDS As New DataSet
    Private GLInfoDS As New DataSet
    Private SupplierDS As New DataSet

    Private s, c, q As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    ''' <summary>
    ''' Appended as ";pwd=" to the connect string when PBS.Mdb and PBO.Mdb are opened.
    ''' </summary>
    Private dbPwd As String = "<database-password>"

    Private dbOpen As Boolean = False

    ''' <summary>
    ''' A single engine whose BeginTrans, CommitTrans and Rollback cover the work on both databases
    ''' opened from it.
    ''' </summary>
    Private DBEngine As DBEngine = New DBEngine
    ''' <summary>
    ''' PBS.Mdb holds settings, products, suppliers, graphs and, unless Activated999 is set, the
    ''' transaction tables.
    ''' </summary>
    Private Pbsdb As Database
    ''' <summary>
    ''' PBO.Mdb always supplies PboSet. When Activated999 is true it also holds the PbsTrans and
    ''' Stktrans tables.
    ''' </summary>
    Private Pbodb As Database

    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private PGrphSet As DAO.Recordset
    Private CsgnGrphSet As DAO.Recordset
    Private GIStkSet As DAO.Recordset
    Private PbsSet As DAO.Recordset
    Private PboSet As DAO.Recordset
    Private Suppset As DAO.Recordset
    Private SGrphset As DAO.Recordset
    Private Altset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private InvPmtSet As DAO.Recordset
    Private SOInvSet As DAO.Recordset
    Private GLInfoset As DAO.Recordset
    Private GLSet As DAO.Recordset
    Private GLTrnset As DAO.Recordset
    Private GLGrphset As DAO.Recordset
    Private GLTypeSet As DAO.Recordset
    Private csgnareaset As DAO.Recordset

    ''' <summary>
    ''' -1 while a DBEngine transaction is open and 0 otherwise. The catch block in UpdateGoodsInDAO
    ''' relies on it to decide whether to roll back.
    ''' </summary>
    Private DBBeginTrans As Integer

    ''' <summary>
    ''' Shared year and month keys for graph seeks. SupplierUpdateDAO fills them from the DueDate
    ''' text, and StkUpdateDAO fills them from DueDateDT.
    ''' </summary>
    Private Mth As Integer
    Private Yr As Integer

    ''' <summary>
    ''' CsgnWH and PbsDate come from Info. CsgnList is the area receiving the goods, CsgnGI keys
    ''' NextBatchNo*, and Recall selects "E" or "R" handling.
    ''' </summary>
    Private PbsDate, CsgnWH, CsgnGI, CsgnIE, CsgnIEFrom, CsgnList, CsgnFrom, Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private SupplierCode As String

    ''' <summary>
    ''' Header flags parsed with Val, so blank or non-numeric text becomes 0.
    ''' </summary>
    Private DelDocket, KitMfg, GITfr, BackOrders As Integer

    Private CsgnYN, DontUpdateSupplier, UpdateCurrentCost, rc As Boolean
    Private GSTIncPrice As Boolean
    Private RoundTo As Single
    Private PrimaryGSTRate As Single

    ''' <summary>
    ''' Batch number shared by every row written in one posting. InfoUpdateDAO sets it, and a recall
    ''' edit in StkUpdateDAO can replace it.
    ''' </summary>
    Private recBatchNo As Double
    ''' <summary>
    ''' Cost of goods for ZeroStock products, summed line by line in StkUpdateDAO and stored on the
    ''' header row by PbsupdateDAO.
    ''' </summary>
    Private NSCogs As Double

    Private PostingID As String
    Private RfcNo As String

    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. It picks which database file the transaction tables,
    ''' and the job-card query, use.
    ''' </summary>
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""

    ''' <summary>
    ''' Raised by the Status setter with the new text before _Status is overwritten.
    ''' </summary>
    Public Event StatusChanged(value As String)

    ''' <summary>
    ''' Either a folder containing PBS.Mdb and PBO.Mdb, or the literal "sqlserver" (compared
    ''' case-insensitively) to select the SQL routine.
    ''' </summary>
    Property dbLocation As String
    ''' <summary>
    ''' Packed transaction text in the escaped wire form that ProcessTransaction decodes.
    ''' </summary>
    Property dxTransaction As String
    Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event fires before the assignment, so a handler that reads Status still sees the
            ' previous value.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' Set by PbsupdateDAO to the header ID, "GI" followed by the batch number.
    ''' </summary>
    Property TransactionID As String
    ''' <summary>
    ''' Set after a successful DAO posting to the incremented BusInfo.LastPostingUID.
    ''' </summary>
    Property PostingUID As Double

    ''' <summary>
    ''' Parses the packed transaction and posts it. Any failure ends up in Status with a leading
    ''' "!".
    ''' </summary>
    Sub ProcessTransaction()

        ' CurDir, ChDir and ChDrive change process-wide state. The starting directory is saved so
        ' Finally can restore it whatever happens. Working inside dbLocation lets relative file
        ' names, such as trn999DB in the job-card query, resolve there.
        Dim startCurDir As String = CurDir()
        Try

            Dim dxTX As String = _dxTransaction
            Dim oTrans() As String

            ' For an Access location, change into the data folder first.
            If LCase(dbLocation) <> "sqlserver" Then
                ChDir(dbLocation)
            End If
            ' ChDir does not switch drives. A path like "D:\Data" therefore also needs
            ' ChDrive("D") to make that folder current.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            ' An empty or Nothing string does not compare greater than "", so both cases report
            ' the plain empty message.
            If dxTX > "" Then
                ' In the wire form "^" stands for "&" and tilde pairs stand for the PBS
                ' separators. All are replaced before splitting, so "h~~s" splits into the tables
                ' "h" and "s".
                dxTX = dxTX.Replace("^", "&")
                dxTX = dxTX.Replace("~~", PBS.splitTables)
                dxTX = dxTX.Replace("~_", PBS.splitColumns)
                dxTX = dxTX.Replace("~|", PBS.splitRows)
                ' Table 0 is the header and table 1 the stock lines. Text with fewer than two
                ' tables raises an index error, which the catch turns into an "!" status.
                oTrans = dxTX.Split(PBS.splitTables)
                pbsO = oTrans(0).Split(PBS.splitRows)
                stkO = oTrans(1).Split(PBS.splitRows)

                ' The back end is chosen by dbLocation alone.
                If LCase(dbLocation) = "sqlserver" Then
                    UpdateGoodsInSQL()
                Else
                    UpdateGoodsInDAO()
                End If

            Else
                ' This message has no leading "!", so callers testing for failure by that prefix
                ' will not treat it as one.
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            ' Every failure reaches the caller as Status text prefixed with "!".
            Status = "!" & ex.Message
        Finally
            ' Restore the drive before the directory, so ChDir applies to the original drive's
            ' path.
            If Mid(startCurDir, 2, 1) = ":" Then ChDrive(Mid(startCurDir, 1, 1))
            ChDir(startCurDir)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the header flags and settings, then runs the four update steps inside one DBEngine
    ''' transaction. Each step returns False with PBS.errorMessage set; that becomes an exception
    ''' here, so every failure reaches the single rollback-and-close path.
    ''' </summary>
    Private Sub UpdateGoodsInDAO()

        Try

            ' Cleared before anything can throw, so a failure while opening recordsets never
            ' triggers a rollback of a transaction that was never started.
            DBBeginTrans = 0

            ' Recordsets are opened before the transaction begins; every step below relies on them
            ' being open and indexed.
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

            ' Accepts "1" or any casing of "true". Every other value, including "yes" or blank,
            ' means False.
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

            ' Concatenating "" turns a DBNull field into "" before Trim, which avoids a conversion
            ' error on empty settings.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")

            ' CDate raises on a Null PbsDate or an unparsable header DueDate; the error lands in
            ' the catch as an "!" status.
            PBSDateDT = CDate(Infoset.Fields("PbsDate").Value)
            DueDateDT = CDate(PBS.getO(pbsO, 1, "DueDate"))

            ' When GLDate is not a date, GLDateDT keeps its earlier value (Date.MinValue on a new
            ' instance). The GL ageing buckets depend on this value.
            If IsDate(GLInfoset.Fields("GLDate").Value) Then GLDateDT = CDate(GLInfoset.Fields("GLDate").Value)

            ' A Null CsgnYn becomes "", and CBool("") raises, so the posting fails rather than
            ' assuming non-consignment.
            CsgnYN = CBool(Infoset.Fields("CsgnYn").Value & "")
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))

            ' Everything from here until CommitTrans is undone together if any step throws.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Info..."
            ' Runs first because it sets recBatchNo and RfcNo, which the later steps stamp on
            ' every row they write.
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            Status = "Updating Products..."
            ' Must run before PbsupdateDAO. It accumulates NSCogs and, on a recall, can replace
            ' recBatchNo with the batch of the original stock row.
            If Not StkUpdateDAO() Then Throw New Exception("Error- StkUpdateDAO() " & PBS.errorMessage)

            Status = "Updating Transactions..."
            ' Fails the whole posting when the supplier code is not on file. SupplierUpdateDAO, by
            ' contrast, silently skips a missing supplier.
            If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)

            Status = "Updating Supplier..."
            If Not SupplierUpdateDAO() Then Throw New Exception("ErrorSupplierUpdate " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' Increments the posting counter inside the same transaction, e.g. 41 becomes 42, and
            ' exposes the new value through PostingUID.
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' After commit the flag is cleared, so a later close failure reports "!" without
            ' attempting a rollback.
            DBEngine.CommitTrans()
            DBBeginTrans = 0

            ' Data is already committed at this point. A False return only changes the reported
            ' status.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            ' Roll back only while a transaction is open, then close whatever was opened so the
            ' database files are released.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    Private Sub UpdateGoodsInSQL()


    End Sub

#Region "OpenRecordsets"
    ''' <summary>
    ''' Opens both databases and every table-type recordset the posting steps use. It also sets the
    ''' indexes that Seek needs and moves the settings tables to their first record. The
    ''' Activated999 setting decides which file supplies PbsTrans and Stktrans.
    ''' </summary>
    Private Sub OpenRecordsets()

        ' Arguments are name, non-exclusive, not read-only and the password connect string.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        ' When Activated999 is true, PbsSet and PboSet both point at PBO.Mdb's PbsTrans table.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If

        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")

        ' Seek raises on a table-type recordset with no current index. PbsSet and PboSet get their
        ' indexes later, in PbsupdateDAO.
        csgnareaset.Index = "Area"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        InvPmtSet.Index = "Reference"
        ' Info, PBSInfo and BusInfo are read as single-row settings tables, always through their
        ' first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"

    End Sub

    ''' <summary>
    ''' Closes every recordset and then both databases in one Try. The first close that raises stops
    ''' the rest and returns False with PBS.errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try

            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            PbsSet.Close()
            GIStkSet.Close()

            PGrphSet.Close()
            CsgnGrphSet.Close()
            SGrphset.Close()
            Altset.Close()
            CsgnSet.Close()
            InvPmtSet.Close()
            PboSet.Close()
            csgnareaset.Close()
            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            CloseRecordsets = True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            CloseRecordsets = False
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Returns the business Prefix followed by the next RFC number, and sets recBatchNo as a side
    ''' effect. The counters come from the CsgnArea row for CsgnList when area numbering is on;
    ''' otherwise they come from Info. UpdateCounter -1 (VB True) stores the increments; any other
    ''' value only previews them. Example: Prefix "AB", RfcNo 17, commit gives "AB18" and
    ''' Recbatchno+1. If QOI is not "R", the number part is "0".
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        Dim Nextnum2 As Double

        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        ' Area numbering applies only when a receiving area is set and BusInfo.CsgnInvoiceNumbers
        ' is true.
        If (CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True) Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    If QOI = "R" Then
                        ' On commit the RFC counter and batch counter are both written back in one
                        ' edit of the area row.
                        csgnareaset.Fields("RFCNo").Value = Val(csgnareaset.Fields("RFCNo").Value & "") + 1
                        Nextnum2 = Val(csgnareaset.Fields("RFCNo").Value & "")
                    End If
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                Else
                    ' The preview path reads the same values plus one without editing, so nothing
                    ' is reserved.
                    If QOI = "R" Then Nextnum2 = Val(csgnareaset.Fields("RfcNo").Value & "") + 1
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                End If
            Else
                ' An unknown area yields number 0 and leaves recBatchNo unchanged.
                Nextnum2 = 0
            End If
        Else
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "R" Then
                    Infoset.Fields("RfcNo").Value = Val(Infoset.Fields("RfcNo").Value & "") + 1
                    Nextnum2 = Val(Infoset.Fields("RfcNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Infoset)
            Else
                If QOI = "R" Then Nextnum2 = Val(Infoset.Fields("RfcNo").Value & "") + 1
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If

        ' Str puts a leading space before positive numbers; Trim removes it, so 18 becomes "18",
        ' not " 18".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(Nextnum2))

    End Function

    ''' <summary>
    ''' Allocates the RFC number, and with it recBatchNo, unless the header already supplies RFCNo.
    ''' In that case neither RfcNo nor recBatchNo is set here, and both keep earlier values.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            Infoset.MoveFirst()
            If Trim(PBS.getO(pbsO, 1, "RFCNo")) > "" Then
            Else
                RfcNo = NextNumberSeriesDAO("R", -1)
            End If
            InfoUpdateDAO = True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            InfoUpdateDAO = False
        End Try

    End Function

    Private Function InfoUpdateSQL() As Boolean

        Try
            ' DelDocket 2 skips batch allocation, so recBatchNo keeps whatever value it already
            ' had.
            If DelDocket = 2 Then
                Return True
            End If

            ' Commits a new batch number through the SQL counter.
            recBatchNo = NextBatchNoSQL(-1)


            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds the header Total to the supplier's purchase figures, ageing buckets, optional GL
    ''' buckets and the monthly supplier graph. It does nothing when the supplier is missing, marked
    ''' NoGL, or DontUpdateSupplier is set.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean

        Try

            Suppset.Seek("=", SupplierCode)
            If Not Suppset.NoMatch Then
                If (Suppset.Fields("NoGL").Value = False) And Not DontUpdateSupplier Then

                    If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' Purchase month-to-date and year-to-date both grow by the header Total.
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo

                    If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' Ageing balances go to the bill-to account when one is set. Otherwise the
                    ' supplier's own record is found again, since the update above ends the edit.
                    If (Trim(Suppset.Fields("Billto").Value & "") > "") Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SupplierCode)
                    End If

                    If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' Months are counted as year*12+month, so a due month one before the posting
                    ' month gives "T" even across a year end: December against January differs by
                    ' exactly 1.
                    Dim DueMth As Long = (Year(DueDateDT) * 12) + Month(DueDateDT)
                    Dim PostMth As Long = (Year(PBSDateDT) * 12) + Month(PBSDateDT)
                    Dim col As String = "F"
                    ' Buckets: same month "C", one back "T", two back "S", three or more back "N";
                    ' any later due month stays "F".
                    If DueMth = PostMth Then col = "C"
                    If DueMth = (PostMth - 1) Then col = "T"
                    If DueMth = (PostMth - 2) Then col = "S"
                    If DueMth <= (PostMth - 3) Then col = "N"

                    If col = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If col = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If col = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If col = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If col = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    ' Future-dated amounts are not added to Total.
                    If col <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo

                    If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' With GL enabled, the same ageing is repeated against GLDateDT into the GL
                    ' fields of the same account.
                    If Infoset.Fields("GLYN").Value = True Then

                        If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                        'Ok, working with GL update
                        DueMth = (Year(DueDateDT) * 12) + Month(DueDateDT)
                        PostMth = (Year(GLDateDT) * 12) + Month(GLDateDT)
                        col = "F"
                        If DueMth = PostMth Then col = "C"
                        If DueMth = (PostMth - 1) Then col = "T"
                        If DueMth = (PostMth - 2) Then col = "S"
                        If DueMth <= (PostMth - 3) Then col = "N"

                        If col = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If col = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If col = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If col = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If col = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If col <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    End If

                    ' The graph is kept against the supplier itself, not the bill-to account.
                    Suppset.Seek("=", SupplierCode)
                    ' The year is read from characters 7–10 and the month from 4–5 of the DueDate
                    ' text. This assumes a dd/mm/yyyy layout and does not use DueDateDT.
                    Yr = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 4, 2))
                    ' One graph row per supplier, year and month. It is created on first use, and
                    ' the purchase value is then added.
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    If Not SGrphset.NoMatch Then
                        If PBS.EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If PBS.AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If

                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If PBS.UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                End If
            End If

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function

    Function SuppUpdateSQL() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Writes the transaction header row to PbsSet, "GI" plus the batch number, and for normal
    ''' deliveries adds an InvPmt row. It also removes a matched supplier order when Recall is "E".
    ''' It relies on StkUpdateDAO having run first for NSCogs and a possibly replaced recBatchNo.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean

        Try
            ' This seek also positions Suppset for the NoGL, phone, fax and account fields read
            ' further down.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then
                Throw New Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")
            End If

            ' On Recall "E" without back orders, the matching order row "SO"+OrderNo is deleted
            ' from PBO, e.g. order "123" deletes ID "SO123".
            If (Recall = "E") And BackOrders = 0 Then
                If (Trim(PBS.getO(pbsO, 1, "OrderNo")) > "") Then
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(PBS.getO(pbsO, 1, "OrderNo")))
                    If Not PboSet.NoMatch Then
                        If PBS.DeleteRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    End If
                End If
            End If

            ' Recall "R" with a UID edits the original header row and fails if that row is gone.
            ' Any other case adds a new row.
            If (Recall = "R") And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If PBS.EditRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
                Else
                    Throw New Exception("Error PbsUpdate - Del Dkt with UID " & Trim(PBS.getO(pbsO, 1, "UID")) & " not found...")
                End If
            Else
                If PBS.AddNewRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
            End If

            PbsSet.Fields("SuppCode").Value = SupplierCode
            ' Header text is copied only when non-blank and cut to the column size. On an edited
            ' row, blank header values leave existing data in place.
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Mid(Trim(PBS.getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then PbsSet.Fields("EnterBy").Value = Mid(Trim(PBS.getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(Trim(PBS.getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)

            ' SOReference fills Reference first. A non-empty header Reference further down
            ' replaces it.
            If Trim(PBS.getO(pbsO, 1, "SOReference")) > "" Then PbsSet.Fields("Reference").Value = Mid(Trim(PBS.getO(pbsO, 1, "SOReference")), 1, PbsSet.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)

            ' Dates are stored as dd/MMM/yyyy text, so the month abbreviation follows the current
            ' culture.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' e.g. recBatchNo 1502 gives "GI1502". Trim strips the space Str adds before positive
            ' numbers.
            PbsSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("Trntype").Value = "GI"
            PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "SubTotal"))
            ' Value accumulated by StkUpdateDAO from ZeroStock lines in this posting.
            PbsSet.Fields("NSCOGS").Value = NSCogs
            PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))
            PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("GST").Value = 0
            PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Total"))
            PbsSet.Fields("NoGL").Value = False

            ' A normal supplier carries the Total as unpaid. For a NoGL supplier or an internal
            ' posting, the Total is recorded as already paid and the row is flagged NoGL.
            If Suppset.Fields("NoGL").Value = False And Not DontUpdateSupplier Then
                PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Total"))
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Internal").Value = False
            Else
                PbsSet.Fields("Unpaid").Value = 0
                PbsSet.Fields("Paid").Value = Val(PBS.getO(pbsO, 1, "Total"))
                PbsSet.Fields("NoGL").Value = True
            End If


            ' Kit manufacture and delivery dockets (DelDocket 1) carry no money, so every amount
            ' field is zeroed after the rules above.
            If (KitMfg = 1 Or DelDocket = 1) Then
                PbsSet.Fields("SubTotal").Value = 0
                PbsSet.Fields("Freight").Value = 0
                PbsSet.Fields("Total").Value = 0
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Unpaid").Value = 0
            End If

            If DontUpdateSupplier Then PbsSet.Fields("Internal").Value = True

            PbsSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()

            ' The delivery address lines hold the supplier's phone, fax and account, taken from
            ' the record positioned at the start.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)

            PbsSet.Fields("BatchNo").Value = recBatchNo

            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(PBS.getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            If Trim(PBSUser) > "" Then PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("DontPost").Value = False
            PbsSet.Fields("Suspended").Value = False

            ' NoGL suppliers, kit-manufacturing suppliers and "DEL DKT" invoices are marked not to
            ' post and left suspended.
            If (Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT") Then
                PbsSet.Fields("DontPost").Value = True
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("Suspended").Value = True
            End If

            ' Rows eligible for GL are tagged with GLStatus "PBS" and filestatus "Y".
            If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False And PBS.getO(pbsO, 1, "InvNo") <> "DEL DKT" Then
                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
            End If

            PbsSet.Fields("EnteredFrom").Value = "GI"
            If PBS.getO(pbsO, 1, "Reference") > "" Then PbsSet.Fields("Reference").Value = PBS.getO(pbsO, 1, "Reference")

            ' For consignment the receiving area and warehouse go to Area and Arrival; otherwise
            ' the warehouse is the Area.
            If CsgnYN Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If
            PbsSet.Fields("GLUpdateStock").Value = True

            If PBS.UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)

            ' Only ordinary postings (DelDocket 0) create a payable row in InvPmt.
            If DelDocket = 0 Then
                If PBS.AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = PBS.getO(pbsO, 1, "BillTo")
                ' Reference is "GI", supplier code, "-" and invoice number, e.g. "GIS01-778", cut
                ' to the column size.
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("GI" & SupplierCode & "-" & Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(PBS.getO(pbsO, 1, "Total"))
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = PBS.getO(pbsO, 1, "GLCode")
                If PBS.UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function

    Private Function PbsupdateSQL() As Boolean


        Return True

    End Function

    ''' <summary>
    ''' For each stock line with a known product, several records are updated, starting with the
    ''' product's quantity, costs, prices and purchase totals. The consignment area's figures,
    ''' product and area graphs, and the supplier-part record follow. Then come the SOInv row, a
    ''' stock transaction row with serial numbers, and job-card statuses. On Recall "R", each line's
    ''' original stock row supplies quantity and cost, so only the difference is posted.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean

        Dim CGPart As String
        Dim RFcQty, SuppQty, OrdQty, AvePrice As Single
        Dim SuppCost, RFcCost, NettCost, FOBCost As Double
        Dim UnitCost As Double
        Dim GrnCost As Double
        Dim ProdCost As Single
        Dim ProdQty As Single
        Dim InStkSuppQty As Single
        Dim InStkRFcQty As Single
        Dim ProdNewQty As Single
        Dim SuppStockVal As Double
        Dim RfcStockVal As Double
        Dim InStkSuppVal As Single
        Dim InStkVal As Single
        Dim InStkQty As Single
        Dim NewInStkVal As Single
        Dim CBOArea, lne As Integer
        Dim CurrArea As String = CsgnList
        Dim SupplierProdCode As String
        Dim ActualQty As Single
        Dim ActualVal As Double
        Dim blnGIAltPrice As Boolean = True
        NSCogs = 0

        Try

            ' Row 0 of stkO is not a line, so lines are numbered from 1. That number is also
            ' stored in the stock row's Lne field.
            For lne = 1 To stkO.Length - 1

                ' Empty or all-space part codes do not compare greater than 20 spaces and are
                ' skipped. Unknown parts are skipped by the NoMatch test.
                If PBS.getO(stkO, lne, "Part") > Space(20) Then

                    CGPart = PBS.getO(stkO, lne, "Part")
                    Prodset.Seek("=", CGPart)
                    If Not Prodset.NoMatch Then

                        ' Supp is the quantity received, Nett the line's total cost and PreTax the
                        ' unit cost before freight.
                        SuppQty = Val(PBS.getO(stkO, lne, "Supp"))
                        SuppCost = Val(PBS.getO(stkO, lne, "Nett"))

                        If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        UnitCost = Val(PBS.getO(stkO, lne, "PreTax"))


                        ' For a recall, the original row's quantity and value are subtracted
                        ' later. e.g. originally 10 at 5 (RFcCost 50), now 12 received, so stock
                        ' moves by +2.
                        RFcQty = 0
                        RFcCost = 0
                        If Recall = "R" Then
                            If Val(PBS.getO(stkO, lne, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(PBS.getO(stkO, lne, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    RFcQty = Val(GIStkSet.Fields("Supp").Value & "")
                                    RFcCost = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")
                                    If Businfoset.Fields("ShowSODate").Value = True Then Prodset.Fields("SuppordDate").Value = DBNull.Value
                                End If
                            End If
                        End If

                        AvePrice = Val(Prodset.Fields("AveCost").Value & "")
                        InStkQty = Val(Prodset.Fields("InStkQty").Value & "")

                        ' Stock changes by the net difference between this receipt and any
                        ' recalled receipt.
                        ProdNewQty = InStkQty + (SuppQty - RFcQty)

                        Prodset.Fields("InstkQty").Value = ProdNewQty

                        If (SuppQty > 0 And KitMfg = 0) Then
                            Prodset.Fields("LastSupp").Value = SupplierCode
                            Prodset.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            Prodset.Fields("LastGIInvoice").Value = Mid(PBS.getO(pbsO, 1, "InvNo"), 1, Prodset.Fields("LastGIInvoice").Size)
                        End If
                        If IsDate(Prodset.Fields("FPurDate").Value) = False Then Prodset.Fields("FpurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBS.getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then Prodset.Fields("PrefSupp").Value = SupplierCode

                        ' Cost, average and price maintenance is skipped for transfers (GITfr 1)
                        ' and kit manufacture.
                        If Not (GITfr = 1) And KitMfg = 0 Then
                            If Not DontUpdateSupplier Then

                                ' Only ZeroStock products contribute to the header's NSCOGS, by
                                ' their net line cost.
                                If Prodset.Fields("ZeroStock").Value = True Then NSCogs += SuppCost - RFcCost
                                PBS.Qrec(Prodset, "PurQtyMtd", "", (SuppQty - RFcQty))
                                PBS.Qrec(Prodset, "PurQtyYtd", "", (SuppQty - RFcQty))
                                PBS.Qrec(Prodset, "PurValMtd", "", (SuppCost - RFcCost))
                                PBS.Qrec(Prodset, "PurValYtd", "", (SuppCost - RFcCost))

                            End If 'DontUpdateSupplier=false

                            ' AllocQty receives the old LastCost, so this must run before LastCost
                            ' is overwritten.
                            If SuppQty > 0 Then Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")

                            If SuppQty > 0 Then
                                ' Line freight is spread per unit, e.g. freight 30 over 10 units
                                ' adds 3. A zero quantity leaves it at 0, avoiding division by
                                ' zero.
                                FOBCost = Val(PBS.getO(stkO, lne, "Freight")) / SuppQty
                            Else
                                FOBCost = 0
                            End If
                            If SuppQty > 0 Then Prodset.Fields("LastCost").Value = UnitCost + FOBCost

                            ' CurrCost changes only when requested. The preferred-supplier rule
                            ' must allow it: no restriction, this supplier, or no preferred
                            ' supplier. The new cost must also be higher unless MarkupHigherOnly
                            ' is off.
                            If UpdateCurrentCost And SuppQty > 0 Then
                                If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Prodset.Fields("PrefSupp").Value & "")) = SupplierCode Or Trim(Prodset.Fields("PrefSupp").Value & "") = "" Then
                                    If UnitCost > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then Prodset.Fields("CurrCost").Value = UnitCost
                                End If
                            End If

                            ' From here on UnitCost includes freight. The averages, area costs,
                            ' supplier cost and the stock row's Price all use this figure.
                            UnitCost = UnitCost + FOBCost

                            ' Re-reads the quantity just written, i.e. ProdNewQty.
                            ProdQty = Val(Prodset.Fields("InStkQty").Value & "")

                            ' With no prior cost or stock below 1, the average restarts at the new
                            ' cost. Otherwise it is weighted, e.g. 10 at 4 plus 5 at 7 gives
                            ' (40+35)/15 = 5.
                            If (AvePrice = 0 Or InStkQty < 1 Or ProdQty < 1) Then
                                Prodset.Fields("AveCost").Value = UnitCost
                            Else
                                If RFcQty = 0 Then
                                    Prodset.Fields("AveCost").Value = ((InStkQty * AvePrice) + (SuppQty * UnitCost)) / ProdQty
                                Else
                                    ' On a recall, the old receipt's value is removed before
                                    ' weighting. e.g. 12 at 5 minus 10 recalled, plus 4 at 6 over
                                    ' 14 units gives 74/14.
                                    SuppStockVal = InStkQty * AvePrice - RFcCost
                                    Prodset.Fields("AveCost").Value = ((SuppStockVal) + (SuppQty * UnitCost)) / ProdQty
                                End If
                            End If

                            ' AllocVal captures the old price level before the line's new prices
                            ' overwrite Price1–Price6.
                            If Infoset.Fields("PriceLvl2").Value = False Then
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "")
                            Else
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                            End If

                            ' PriceUpdated is stamped only when Price1, Price2 or Price3 differ.
                            ' Changes to Price4–Price6 alone do not stamp it.
                            If Val(Prodset.Fields("Price1").Value & "") <> Val(PBS.getO(stkO, lne, "Price1")) Or Val(Prodset.Fields("Price2").Value & "") <> Val(PBS.getO(stkO, lne, "Price2")) Or Val(Prodset.Fields("Price3").Value & "") <> Val(PBS.getO(stkO, lne, "Price3")) Then
                                Prodset.Fields("PriceUpdated").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            End If

                            Prodset.Fields("Price1").Value = Val(PBS.getO(stkO, lne, "Price1"))
                            Prodset.Fields("Price2").Value = Val(PBS.getO(stkO, lne, "Price2"))
                            Prodset.Fields("Price3").Value = Val(PBS.getO(stkO, lne, "Price3"))
                            Prodset.Fields("Price4").Value = Val(PBS.getO(stkO, lne, "Price4"))
                            Prodset.Fields("Price5").Value = Val(PBS.getO(stkO, lne, "Price5"))
                            Prodset.Fields("Price6").Value = Val(PBS.getO(stkO, lne, "Price6"))

                            If Trim(PBS.getO(stkO, lne, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(PBS.getO(stkO, lne, "MU"))

                        End If 'else not GITfr

                        ' Consignment stock is kept per product and area. The receiving area row
                        ' (CsgnList) is created if missing.
                        If CsgnYN Then

                            CsgnSet.Seek("=", CGPart, CurrArea)
                            If Not CsgnSet.NoMatch Then
                                If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If PBS.AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = CGPart
                                CsgnSet.Fields("Area").Value = CurrArea
                            End If

                            ' The area's previous average cost and quantity are captured before
                            ' the Qrec calls change InStkQty.
                            InStkSuppVal = Val(CsgnSet.Fields("AveCost").Value & "")
                            InStkSuppQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            PBS.Qrec(CsgnSet, "PurQtyMtd", "", (SuppQty - RFcQty))
                            PBS.Qrec(CsgnSet, "PurQtyYtd", "", (SuppQty - RFcQty))
                            PBS.Qrec(CsgnSet, "PurValMtd", "", (SuppCost - RFcCost))
                            PBS.Qrec(CsgnSet, "PurValYtd", "", (SuppCost - RFcCost))
                            PBS.Qrec(CsgnSet, "InStkQty", "", (SuppQty - RFcQty))
                            If (SuppQty > 0) Then
                                CsgnSet.Fields("CurrCost").Value = UnitCost
                                CsgnSet.Fields("LastCost").Value = UnitCost
                                ' Holds the area's quantity after the increment. It is the divisor
                                ' for the weighted average below.
                                InStkVal = Val(CsgnSet.Fields("InStkQty").Value & "")

                                If (InStkSuppVal = 0 Or InStkSuppQty < 1 Or InStkVal < 1) Then
                                    CsgnSet.Fields("AveCost").Value = UnitCost
                                Else
                                    If RFcQty = 0 Then
                                        CsgnSet.Fields("AveCost").Value = ((InStkSuppQty * InStkSuppVal) + (SuppQty * UnitCost)) / InStkVal
                                    Else
                                        RfcStockVal = InStkSuppQty * InStkSuppVal - RFcCost
                                        CsgnSet.Fields("AveCost").Value = ((RfcStockVal) + (SuppQty * UnitCost)) / InStkVal
                                    End If
                                End If
                            End If 'suppQty>0

                            ' Area stock value is quantity times average cost; ZeroStock products
                            ' are then zeroed out.
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                            If Prodset.Fields("ZeroStock").Value = True Then
                                CsgnSet.Fields("InStkVal").Value = 0
                                CsgnSet.Fields("InStkQty").Value = 0
                                CsgnSet.Fields("LocalQty").Value = 0
                                CsgnSet.Fields("LocalVal").Value = 0
                                CsgnSet.Fields("AveCost").Value = 0
                                CsgnSet.Fields("LastCost").Value = 0
                            End If

                            CsgnSet.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                            If IsDate(CsgnSet.Fields("FPurDate").Value) = False Then CsgnSet.Fields("FPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                            InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                            ' With location syncing, blank locations become "TBA". The warehouse
                            ' area uses the product's location, and other areas use their own
                            ' row's location.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If CsgnList = CsgnWH Then
                                    If Not updateLcnDAO(CGPart, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), (SuppQty - RFcQty)) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If Not updateLcnDAO(CGPart, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), (SuppQty - RFcQty)) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If 'SyncQty
                            ' The area row must be saved before getInStkQtyDAO walks CsgnSet,
                            ' because that walk moves the recordset.
                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                            CsgnSet.Seek("=", CGPart, CsgnWH)
                            If Not CsgnSet.NoMatch Then
                                InStkVal = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                InStkVal = 0
                            End If
                            ' For consignment, the product quantity becomes the sum over eligible
                            ' areas rather than the ProdNewQty written earlier. Prodset is not
                            ' moved by this call.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(CGPart, "ALL", CsgnYN)
                        Else
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                ' Non-consignment locations are kept with an empty area.
                                If Not updateLcnDAO(CGPart, "", Trim(Prodset.Fields("Location").Value & ""), (SuppQty - RFcQty)) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            InStkVal = Val(Prodset.Fields("InStkQty").Value & "")
                        End If 'CsgnYn
                        ' Product stock value is recomputed from the final quantity and average
                        ' cost.
                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")


                        If Prodset.Fields("ZeroStock").Value = True Then
                            Prodset.Fields("InStkVal").Value = 0
                            Prodset.Fields("InStkQty").Value = 0
                            Prodset.Fields("LocalQty").Value = 0
                            Prodset.Fields("LocalVal").Value = 0
                            Prodset.Fields("AveCost").Value = 0
                            Prodset.Fields("LastCost").Value = 0
                        End If

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo

                        If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        If Recall = "E" Then
                            If Val(PBS.getO(stkO, lne, "UID")) > 0 Then
                                ActualQty = SuppQty
                                If BackOrders = 0 Then
                                    If Val(PBS.getO(stkO, lne, "Ord")) > 0 Then ActualQty = Val(PBS.getO(stkO, lne, "Ord"))
                                End If
                                CBOArea = lne
                            End If
                        End If

                        ' Purchases are graphed by due month for the product and, for consignment,
                        ' for the receiving area too. Transfers, kit manufacture and internal
                        ' postings are excluded.
                        If GITfr = 0 And KitMfg = 0 And Not DontUpdateSupplier Then

                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)
                            PGrphSet.Seek("=", CGPart, Yr, Mth)
                            If Not PGrphSet.NoMatch Then
                                If PBS.EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If PBS.AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                PGrphSet.Fields("Part").Value = CGPart
                                PGrphSet.Fields("Year").Value = Yr
                                PGrphSet.Fields("Month").Value = Mth
                            End If

                            PBS.Qrec(PGrphSet, "PurchQty", "", (SuppQty - RFcQty))
                            PBS.Qrec(PGrphSet, "PurchVal", "", (SuppCost - RFcCost))

                            If PBS.UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                            If CsgnYN Then

                                CsgnGrphSet.Seek("=", CGPart, CurrArea, Yr, Mth)
                                If Not CsgnGrphSet.NoMatch Then
                                    If PBS.EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If PBS.AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    CsgnGrphSet.Fields("Part").Value = CGPart
                                    CsgnGrphSet.Fields("Area").Value = CurrArea
                                    CsgnGrphSet.Fields("Year").Value = Yr
                                    CsgnGrphSet.Fields("Month").Value = Mth
                                End If

                                PBS.Qrec(CsgnGrphSet, "PurchQty", "", (SuppQty - RFcQty))
                                PBS.Qrec(CsgnGrphSet, "PurchVal", "", (SuppCost - RFcCost))

                                If PBS.UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                            End If

                        End If 'DontUpdateSup=false

                        ' Records this supplier's latest cost, date and invoice for the product,
                        ' creating the link row on first receipt.
                        If GITfr = 0 And Val(PBS.getO(stkO, lne, "Supp")) > 0 And Not DontUpdateSupplier Then
                            If Val(PBS.getO(stkO, lne, "Supp")) > 0 Then

                                SupplierProdCode = Prodset.Fields("Part").Value & ""
                                Altset.Seek("=", SupplierProdCode, SupplierCode)
                                If Not Altset.NoMatch Then
                                    If PBS.EditRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If PBS.AddNewRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    Altset.Fields("SuppProd").Value = PBS.getO(stkO, lne, "Part")
                                    Altset.Fields("SuppCode").Value = Mid(SupplierCode, 1, Altset.Fields("SuppCode").Size)
                                End If

                                If PBS.getO(stkO, lne, "SuppPart") > "" Then Altset.Fields("SuppPart").Value = PBS.getO(stkO, lne, "SuppPart")
                                ' Supplier cost includes the per-unit freight. SuppFOB is set only
                                ' when current cost updating is requested.
                                Altset.Fields("SuppCost").Value = UnitCost
                                If UpdateCurrentCost Then Altset.Fields("SuppFOB").Value = UnitCost
                                If PBS.getO(pbsO, 1, "InvNo") > "" Then Altset.Fields("SuppInv").Value = Mid(PBS.getO(pbsO, 1, "InvNo"), 1, Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                                If PBS.UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If 'DontUpdateSupplier=false

                        ' A matching SOInv row keyed by supplier, order number and part is marked
                        ' supplied, with the quantity, pre-tax price and date.
                        If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then
                            SOInvSet.Seek("=", SupplierCode, PBS.getO(pbsO, 1, "OrderNo"), PBS.getO(stkO, lne, "Part"))
                            If Not SOInvSet.NoMatch Then
                                If PBS.EditRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                If PBS.getO(pbsO, 1, "InvNo") > "" Then SOInvSet.Fields("InvoiceNumber").Value = PBS.getO(pbsO, 1, "InvNo")
                                SOInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                SOInvSet.Fields("QtySupplied").Value = Val(PBS.getO(stkO, lne, "Supp"))
                                SOInvSet.Fields("PriceSupplied").Value = Val(PBS.getO(stkO, lne, "PreTax"))
                                SOInvSet.Fields("Status").Value = "GI"
                                If PBS.UpdateRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If

                        ' Added to update line, Batchno, delduedate ordered suppl
                        ''added val to update delduedate when 0 from get out of branch transfers
                        ''added val 0 for ordered  as get in was updating orders
                        If Not (Val(PBS.getO(stkO, lne, "Supp")) = 0 And Val(PBS.getO(stkO, lne, "Ord")) = 0 And Val(PBS.getO(stkO, lne, "UID")) <= 0) Then

                            ' A recalled line edits its original row and adopts that row's batch
                            ' number. That shared value then applies to later lines and to the
                            ' header ID in PbsupdateDAO. A missing original row gets a new row.
                            If Recall = "R" And Val(PBS.getO(stkO, lne, "UID")) > 0 Then

                                GIStkSet.Seek("=", Val(PBS.getO(stkO, lne, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    If PBS.EditRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                                Else
                                    If PBS.AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            Else
                                If PBS.AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If

                            GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                            If PBS.getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(PBS.getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                            GIStkSet.Fields("Reference").Value = SupplierCode
                            GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            If PBS.getO(pbsO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid(PBS.getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)
                            GIStkSet.Fields("TrnType").Value = "GI"
                            If PBS.getO(stkO, lne, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(PBS.getO(stkO, lne, "Part"))
                            If PBS.getO(stkO, lne, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(PBS.getO(stkO, lne, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                            GIStkSet.Fields("Ord").Value = Val(PBS.getO(stkO, lne, "Ord"))
                            GIStkSet.Fields("Supp").Value = Val(PBS.getO(stkO, lne, "Supp"))
                            GIStkSet.Fields("Price").Value = UnitCost
                            GIStkSet.Fields("PreTaxPrice").Value = Val(PBS.getO(stkO, lne, "PreTax"))
                            GIStkSet.Fields("SalesTax").Value = Val(PBS.getO(stkO, lne, "SalesTax"))
                            GIStkSet.Fields("GST").Value = Val(PBS.getO(stkO, lne, "SalesTax"))
                            GIStkSet.Fields("Nett").Value = Val(PBS.getO(stkO, lne, "Nett"))
                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)
                            If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)

                            ' Receipts into an area other than the warehouse take that area's
                            ' location, or blank when the part has no row there.
                            If CsgnList > "" And CsgnList <> CsgnWH Then
                                CsgnSet.Seek("=", Trim(PBS.getO(stkO, lne, "Part")), CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    GIStkSet.Fields("Location").Value = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                Else
                                    GIStkSet.Fields("Location").Value = ""
                                End If
                            End If

                            If PBS.getO(stkO, lne, "PackSlip") > "" Then GIStkSet.Fields("PackSlip").Value = Trim(PBS.getO(stkO, lne, "PackSlip"))
                            If PBS.getO(stkO, lne, "PKSize") > "" Then GIStkSet.Fields("PackSize").Value = Mid(PBS.getO(stkO, lne, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                            If PBS.getO(stkO, lne, "Reference") > "" Then GIStkSet.Fields("LaybyRef").Value = Mid(PBS.getO(stkO, lne, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)
                            ' Snapshots of total and receiving-area stock, taken after the product
                            ' and area updates above.
                            GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(PBS.getO(stkO, lne, "Part"), "ALL", CsgnYN)
                            GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(PBS.getO(stkO, lne, "Part"), CurrArea, CsgnYN)
                            If PBS.getO(stkO, lne, "SuppPart") > "" Then GIStkSet.Fields("SuppPart").Value = PBS.getO(stkO, lne, "SuppPart")
                            If Val(PBS.getO(stkO, lne, "Freight")) <> 0 Then GIStkSet.Fields("Freight").Value = Val(PBS.getO(stkO, lne, "Freight"))
                            GIStkSet.Fields("Lne").Value = lne
                            GIStkSet.Fields("KitUpdated").Value = True
                            If PBSUser > "" Then GIStkSet.Fields("UserID").Value = Mid(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                            GIStkSet.Fields("PartsLabour").Value = "P" ' default to parts
                            GIStkSet.Fields("BatchNo").Value = recBatchNo
                            If CsgnYN = True Then
                                If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                            Else
                                If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                            End If

                            ' update serial numbers if any
                            Dim lstsnstr As String
                            ' Serial numbers arrive comma-separated. SerialNo keeps the first one,
                            ' marked with "+" when there are more, e.g. "A1,A2" stores "A1+".
                            Dim snstr As String = Trim(PBS.getO(stkO, lne, "SerialNo"))
                            If snstr > "" Then
                                Dim snarr1, snarr2() As String
                                Dim snpos As Integer
                                Dim posb As Integer
                                Dim snfirst, snlast As String
                                If InStr(snstr, ",") > 0 Then
                                    snpos = InStr(snstr, ",")
                                    GIStkSet.Fields("SerialNo").Value = Left(Mid(snstr, 1, snpos - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                                Else
                                    GIStkSet.Fields("SerialNo").Value = Left(snstr, GIStkSet.Fields("SerialNo").Size)
                                End If
                                GIStkSet.Fields("SerialNumbers").Value = Left(snstr, GIStkSet.Fields("SerialNumbers").Size)
                                ' With tracking on, the list is scanned character by character.
                                ' Each comma or the last character closes a serial, so "A1,A2"
                                ' adds rows for "A1" and "A2".
                                If Businfoset.Fields("GITrackSerialNumbers").Value = True Then
                                    Dim PbsrecSet2 As DAO.Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                                    Dim index As Integer
                                    lstsnstr = ""
                                    Dim nxtsn As String
                                    For index = 1 To Len(snstr)
                                        nxtsn = Mid(snstr, index, 1)
                                        If nxtsn = "," Or index = Len(snstr) Then
                                            If index = Len(snstr) Then lstsnstr = lstsnstr & nxtsn
                                            PBS.AddNewRec(PbsrecSet2)
                                            PbsrecSet2.Fields("SerialNumber").Value = lstsnstr
                                            PbsrecSet2.Fields("Part").Value = Trim(PBS.getO(stkO, lne, "Part"))
                                            PbsrecSet2.Fields("SuppCode").Value = SupplierCode
                                            PbsrecSet2.Fields("PurchaseDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                            PbsrecSet2.Fields("PurchaseInvoice").Value = PBS.getO(pbsO, 1, "InvNo")
                                            PbsrecSet2.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                                            PBS.UpdateRec(PbsrecSet2)
                                            lstsnstr = ""
                                        Else
                                            lstsnstr = lstsnstr & nxtsn
                                        End If
                                    Next
                                    PbsrecSet2.Close()
                                End If
                            End If

                            If PBS.UpdateRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            ' A line supplied in full (Supp at least Ord and above 0) marks the
                            ' related job-card row ("JC"+PackSlip) and the "CO"+PackSlip row with
                            ' Status "R". Single quotes are doubled inside the SQL literals.
                            If Pbsinfoset.Fields("GIJCActiveTracking").Value = True Then
                                If Val(PBS.getO(stkO, lne, "Supp")) >= Val(PBS.getO(stkO, lne, "Ord")) And Val(PBS.getO(stkO, lne, "Supp")) > 0 Then
                                    ' The job-card row is looked up in trn999DB, the same file
                                    ' that holds Stktrans for this setting.
                                    Dim XSet As DAO.Recordset = Pbsdb.OpenRecordset("Select * from stktrans in " & trn999DB & "  where id = 'JC" & Replace(Trim(PBS.getO(stkO, lne, "PackSlip")), "'", "''") & "' and Part = '" & Replace(Trim(PBS.getO(stkO, lne, "Part")), "'", "''") & "'")
                                    Try
                                        If XSet.RecordCount > 0 Then
                                            If PBS.EditRec(XSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            XSet.Fields("Status").Value = "R"
                                            If PBS.UpdateRec(XSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        End If
                                    Finally
                                        XSet.Close()
                                    End Try
                                    XSet = Pbodb.OpenRecordset("Select * from stktrans where id = 'CO" & Replace(Trim(PBS.getO(stkO, lne, "PackSlip")), "'", "''") & "' and Part = '" & Replace(Trim(PBS.getO(stkO, lne, "Part")), "'", "''") & "'")
                                    Try
                                        If XSet.RecordCount > 0 Then
                                            If PBS.EditRec(XSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            XSet.Fields("Status").Value = "R"
                                            If PBS.UpdateRec(XSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        End If
                                    Finally
                                        XSet.Close()
                                    End Try
                                End If
                            End If
                        End If

                        If Businfoset.Fields("AveVehicleCosts").Value = True Then
                            If Mid(Prodset.Fields("Part").Value & "", 1, 4) = "MCN-" Then
                            End If
                        End If

                    End If 'Not prodset.nomatch

                End If 'Product not = space

            Next ' Lne

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    Private Function StkUpdateSQL() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Returns the next batch number and stores it when UpdateCounter is -1. When a CsgnGI area is
    ''' set and area numbering is on, the count comes from that CsgnArea row; otherwise from
    ''' Info.Recbatchno. e.g. 99 becomes 100. An unknown area returns 0.
    ''' </summary>
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Int64

        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                End If
            Else
                recBatchNo = 0
            End If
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
    ''' SQL version of NextBatchNoDAO. With -1 each counter is incremented and read back in one
    ''' UPDATE … OUTPUT statement, so no separate read is needed. Otherwise the stored value plus
    ''' one is returned without changing anything. Area names have single quotes doubled.
    ''' </summary>
    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Int64

        If CsgnGI > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
            Dim DS As New DataSet
            DS = PBS.getD("Select * from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'")
            If DS.Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    recBatchNo = Val(PBS.getD("Update CsgnArea set BatchNo=BatchNo + 1 output inserted.BatchNo where Area = '" & Replace(CsgnGI, "'", "''") & "'").Tables(0).Rows(0)("BatchNo"))
                Else
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'").Tables(0).Rows(0)("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                recBatchNo = Val(PBS.getD("Update Info set RecBatchNo=RecBatchNo + 1 output inserted.RecBatchNo").Tables(0).Rows(0)("RecBatchNo"))
                ' The Info path also queues a LastPostingUID increment through writeD. "Info" in
                ' the text lets it pass writeD's WHERE check.
                writeD("Update Info set LastPostingUID=LastPostingUID + 1")
            Else
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info").Tables(0).Rows(0)("RecBatchNo")) + 1
            End If
        End If

        Return recBatchNo

    End Function

#Region "GetStock"
    ''' <summary>
    ''' Returns stock on hand for a part. Without consignment it is the product's InStkQty. With
    ''' consignment, "ALL" sums the part's area rows and any other non-empty area returns that one
    ''' row; an empty area returns 0. Prodset or CsgnSet is repositioned, so callers seek again
    ''' afterwards.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim ret As Single = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                ret = Val(Prodset.Fields("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with a Null second key lands on the part's first area row, and the
                ' loop continues while the part code matches.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas containing "#", areas missing from CsgnArea and areas flagged
                        ' Exclude are left out. e.g. MAIN 5, VAN#1 3 and an excluded area give 5.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    ret = ret + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit While
                    End While
                End If

            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then
                    ret = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If

        Return ret

    End Function
#End Region


    ''' <summary>
    ''' Adds qty to the ProdLcn row for part, area and location, creating it when missing, and
    ''' stamps today's date. A blank location is a no-op that still reports success.
    ''' </summary>
    Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try

            If Trim(lcn) = "" Then Return True
            ' The recordset is opened and closed on each call, since this table is not among the
            ' ones OpenRecordsets prepares.
            Dim PbsLcnSet As DAO.Recordset = Pbsdb.OpenRecordset("ProdLcn")
            PbsLcnSet.Index = "Part"
            PbsLcnSet.Seek("=", Part, Area, lcn)
            If Not PbsLcnSet.NoMatch Then
                PBS.EditRec(PbsLcnSet)
            Else
                PBS.AddNewRec(PbsLcnSet)
                PbsLcnSet.Fields("Part").Value = Part
                PbsLcnSet.Fields("CsgnArea").Value = Area
                PbsLcnSet.Fields("Location").Value = lcn
            End If
            PbsLcnSet.Fields("InStkQty").Value = Val(PbsLcnSet.Fields("InStkQty").Value & "") + qty
            PbsLcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            PBS.UpdateRec(PbsLcnSet)
            PbsLcnSet.Close()

            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Queues a SQL statement into w and returns False when rejected. UPDATE or DELETE text without
    ''' "where" is refused unless it mentions "info". These are plain substring tests, so e.g. a
    ''' table name containing "info" also passes.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean

        Try

            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            w.WriteLine(sql & ";")
            Return True

        Catch ex As Exception
            ' The rejection message is dropped here, and PBS.errorMessage is not set, so callers
            ' see only False.
            Return False
        End Try

    End Function

End Class
