' Runs one kit-manufacture posting against a stock database that is found on disk or through a SQL
' connection string. ProcessTransaction decodes the delimited dxTransaction text into a header
' table (pbsO) and a stock-line table (stkO). It then sends them down the DAO path or the SQL
' path. Both paths read their inputs from these shared arrays and class fields and report progress
' only through Status. A failure ends up as a Status value prefixed with "!", not as an exception.
Imports DraleRex.PBS
Imports DraleRex.Rpt
Imports System.IO
Partial Public Class UpdateKitMfg
    ''' <summary>
    ''' Raised with the new text each time Status changes value; setting the same text twice raises
    ''' it only once.
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler
    Public Property dbLocation As String
    Public Property dxTransaction As String
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event fires before _Status is stored, so a handler that reads Status still sees
            ' the previous value.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property
    Public Property TransactionID As String
    Public Property PostingUID As Double
    ''' <summary>
    ''' Callers set dbLocation and dxTransaction first. Afterwards they read Status, where a leading
    ''' "!" marks failure, and PostingUID.
    ''' </summary>
    Public Sub ProcessTransaction()
        ' The working directory is saved so the Finally block can restore it, even when decoding
        ' or posting throws.
        Dim currDir = CurDir()
        Try

            Dim dxT = _dxTransaction
            ChDir(dbLocation)

            ' A path such as "D:\Data" has ":" as its second character, so the drive "D" is
            ' switched as well. UNC or relative paths skip the drive change.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' String comparison with "" is true for any non-empty text. A Nothing or empty
            ' transaction falls to the "Empty dxTransaction" status.
            If dxT > "" Then
                '' check the format is ok
                dxT = dxT.Replace("^", "&").Replace("`", "<")
                ' The "~~" table marker is replaced before the two-character column and row
                ' markers. Each escape becomes the separator that the splits below and getO rely
                ' on.
                dxT = dxT.Replace("~~", splitTables)
                dxT = dxT.Replace("~_", splitColumns)
                dxT = dxT.Replace("~|", splitRows)
                ' Part 0 holds the header values and part 1 holds the stock lines. With fewer than
                ' two parts, dxParts(1) throws and the Catch turns this into a "!" status.
                Dim dxParts() As String = dxT.Split(splitTables)
                pbsO = dxParts(0).Split(splitRows)
                stkO = dxParts(1).Split(splitRows)

                ' Any non-empty SQL connection string selects the SQL path. Otherwise the DAO
                ' recordsets are used.
                If getSLQConnectionString() > "" Then
                    UpdateKitMfgSQL()
                Else
                    UpdateKitMfgDAO()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            Status = "!" + ex.Message
        Finally
            ' The drive is restored before ChDir, so the saved path is applied on the right drive.
            If Mid(currDir, 2, 1) = ":" Then ChDrive(Mid(currDir, 1, 1))
            ChDir(currDir)
        End Try
    End Sub

    'DAO section------------------------------------------------------------------------------------------
    Private w As StringWriter
    ''' <summary>
    ''' Used as the ID of every TrnList row built by CreateTrnList and of the Delete that clears
    ''' earlier rows.
    ''' </summary>
    Private trnID As String
    ''' <summary>
    ''' Holds the result of UpdateD; -1 signals a failed statement in both places where it is
    ''' checked.
    ''' </summary>
    Private UpdatedRecords As Integer
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private sqlInsertFields As String = ""
    Private pbsO() As String
    Private stkO() As String
    ''' <summary>
    ''' GLDateDT is assigned only when GLInfo holds a valid date, so otherwise it keeps its earlier
    ''' or default value.
    ''' </summary>
    Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date, GLDateDT As Date
    Private PbsinfoDS As New DataSet, InfoDS As New DataSet, BusinfoDS As New DataSet, GLInfoDS As New DataSet, SupplierDS As New DataSet
    ''' <summary>
    ''' Shared scratch strings. CreateTrnList fills s with its queries, and UpdateKitMfgSQL later
    ''' overwrites s with the full batch text. The two must not run interleaved.
    ''' </summary>
    Private s, c, q As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbPwd As String = "YOUR_DB_PASSWORD"
    Private dbOpen As Boolean = False
    Private DBEngine As DAO.DBEngine = New DAO.DBEngine
    Private Pbsdb, Pbodb As DAO.Database
    Private Infoset, Pbsinfoset, Businfoset, Prodset, PGrphSet, CsgnGrphSet As DAO.Recordset
    Private KitInvSet, GIStkSet, CsgnSet, csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Transaction flag: -1 while a DAO transaction or SQL batch is open, 0 otherwise. Catch blocks
    ''' test it to decide whether a rollback applies.
    ''' </summary>
    Private DBBeginTrans As Integer, Mth, Yr As Integer
    Private PbsDate, CsgnWH, CsgnGI, CsgnIE, CsgnIEFrom, CsgnList, CsgnFrom, Recall, PBSUser, DueDate, AuthCode, CustomerCode As String
    Private DelDocket, KitMfg, GITfr, BackOrders As Integer
    Private CsgnYN, DontUpdateSupplier, UpdateCurrentCost, rc As Boolean
    Private GSTIncPrice As Boolean
    Private RoundTo, PrimaryGSTRate As Single
    Private recBatchNo As Double, NSCogs As Double
    Private PostingID As String
    Private JobNo As String = ""

    'SQL section------------------------------------------------------------------------------------------
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""


    ''' <summary>
    ''' Opens the recordsets and checks that the server date matches the menu date. It then posts
    ''' the kit inside one DAO transaction and bumps LastPostingUID. The flag is cleared after
    ''' CommitTrans, so a later failure in CloseRecordsets cannot roll back committed work.
    ''' </summary>
    Private Sub UpdateKitMfgDAO()
        Try
            ' Reset first, so an exception raised by OpenRecordsets or the date check does not
            ' trigger a Rollback when no transaction was begun.
            DBBeginTrans = 0
            OpenRecordsets()
            '---------------------------------------------------------------------------
            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "PBSUser")
            DelDocket = Val(getO(pbsO, 1, "DelDocket"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            PBSDateDT = Infoset.Fields("PbsDate").Value
            DueDateDT = getO(pbsO, 1, "DueDate")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            CustomerCode = Trim(getO(pbsO, 1, "CustCode"))
            ' The check runs only when both values parse as dates. For example, a server date of
            ' 01/Mar and a menu date of 02/Mar abort the run before any transaction begins.
            If IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim ServerPbsDate, MenuPbsDate As Date
                ServerPbsDate = PBSDateDT
                MenuPbsDate = getO(pbsO, 1, "PbsDate")
                If ServerPbsDate <> MenuPbsDate Then
                    Throw New Exception("Server Date:" & ServerPbsDate.ToString("dd/MMM/yyyy") _
                        & "is different to the Menu Date:" & MenuPbsDate.ToString("dd/MMM/yyyy"))
                End If
            End If
            '---------------------------------------------------------------------------
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            '----------------------------------------------------------------------------------------
            Status = "Updating Kits..."
            ' A blank KitPart routes to UpdateKitsDAO. Any KitPart value routes to StkUpdateDAO
            ' instead.
            If Trim(getO(pbsO, 1, "KitPart")) = "" Then
                If Not UpdateKitsDAO() Then
                    Throw New Exception("Error-UpdateKits " & errorMessage)
                End If
            Else
                If Not StkUpdateDAO() Then '' only one kit member
                    Throw New Exception("Error-StkUpdate " & errorMessage)
                End If
            End If
            '----------------------------------------------------------------------------------------
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)
            ' Appending "" lets a Null field pass through Val as 0, so the first posting gets UID
            ' 1. The incremented value is copied to PostingUID for the caller.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & errorMessage)

            '----------------------------------------------------------------------------------------
            Status = "Finalising Update ..."
            DBEngine.CommitTrans()
            DBBeginTrans = 0
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & errorMessage)
            End If
            '---------------------------------------------------------------
            Status = "Completed..."
        Catch ex As Exception
            ' Rolls back only while the flag is -1. Recordsets are closed on every failure path.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings rows and the supplier record, then parses the header flags. Statements go
    ''' to writeD into the StringWriter w as one script wrapped in BEGIN/COMMIT TRAN T1. UpdateD
    ''' sends the script once at the end, so nothing queued reaches the server before that call.
    ''' </summary>
    Private Sub UpdateKitMfgSQL()
        Try
            DBBeginTrans = 0
            ' Each settings query takes row 0 of its first table below, so these tables must
            ' return at least one row.
            InfoDS = getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PriceLvl2,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn,BaseCost,GLYN from Info")
            PbsinfoDS = getD("Select GSTIncPrice,SupressKitTrn,MarkupHigherOnly,ROUnitQty,GIJCActiveTracking,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl,CodefieldasPart from PbsInfo")
            BusinfoDS = getD("Select TrackSerialNumbers,AveVehicleCosts,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CurrCostOnlyPrefSupp from BusInfo")
            GLInfoDS = getD("Select GLDate from GLInfo")

            ' CustomerCode holds the supplier code on this path. Doubling single quotes keeps a
            ' code such as O'Neil valid inside the literal.
            CustomerCode = Trim(getO(pbsO, 1, "SuppCode"))
            q = "Select SuppCode,BillTo,PurValMtd, PurValYtd, LastModified,BatchNo"
            q &= ",Phone,Fax,Account,[Current],ThirtyDays,SixtyDays,NinetyDays"
            q &= ",Future,GLCurrent,GL30Days,GL60Days,GL90Days,GLInvFuture,Total,NOGL,KitMfg"
            q &= " from Supplier where SuppCode ='" & Replace(CustomerCode, "'", "''") & "'"
            SupplierDS = getD(q)
            ' An unknown supplier stops the run before any statement is queued.
            If SupplierDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Supplier " & CustomerCode & " not found...")

            PbsDate = Trim(InfoDS.Tables(0).Rows(0)("PbsDate"))
            CsgnYN = Trim(InfoDS.Tables(0).Rows(0)("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0)("CsgnWH"))
            RoundTo = Val(InfoDS.Tables(0).Rows(0)("RoundTo"))
            PrimaryGSTRate = Val(PbsinfoDS.Tables(0).Rows(0)("TaxRateG"))
            ' Any non-zero numeric setting, such as 1 or -1, counts as GST-inclusive pricing. Text
            ' that Val reads as 0 counts as exclusive.
            GSTIncPrice = IIf(Val(PbsinfoDS.Tables(0).Rows(0)("GSTIncPrice")) <> 0, True, False)
            DueDateDT = getO(pbsO, 1, "DueDate")
            PBSDateDT = InfoDS.Tables(0).Rows(0)("PbsDate")
            If IsDate(GLInfoDS.Tables(0).Rows(0)("GLDate")) Then GLDateDT = GLInfoDS.Tables(0).Rows(0)("GLDate")

            '------------------------------------------
            CsgnGI = getO(pbsO, 1, "CsgnList")
            CsgnList = getO(pbsO, 1, "CsgnList")
            CsgnFrom = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "UserID")
            DelDocket = Val(getO(pbsO, 1, "DelDocket"))
            Recall = getO(pbsO, 1, "Recall")
            KitMfg = Val(getO(pbsO, 1, "KitMfg"))
            GITfr = Val(getO(pbsO, 1, "GITfr"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))

            ' Only "1" or "true" in any letter case turns the flag on. Values such as "yes" or "Y"
            ' leave it False.
            If getO(pbsO, 1, "DontUpdateSupplier") = "1" Or LCase(getO(pbsO, 1, "DontUpdateSupplier")) = "true" Then
                DontUpdateSupplier = True
            Else
                DontUpdateSupplier = False
            End If

            If getO(pbsO, 1, "UpdateCurrentCost") = "1" Or LCase(getO(pbsO, 1, "UpdateCurrentCost")) = "true" Then
                UpdateCurrentCost = True
            Else
                UpdateCurrentCost = False
            End If
            ' A fresh writer is created per run, so statements from an earlier call are not
            ' carried into this batch.
            w = New StringWriter

            ' With XACT_ABORT ON, a runtime error in any statement aborts the batch and rolls back
            ' all of T1. ANSI_WARNINGS OFF stops warnings such as string truncation from being
            ' raised as errors.
            writeD("SET XACT_ABORT ON")
            writeD("BEGIN TRAN T1")
            writeD("SET ANSI_WARNINGS OFF")
            DBBeginTrans = -1

            '-----------------------------------------------------
            Status = "Updating Info..."
            If Not InfoUpdateSQL() Then
                Throw New Exception("Error-InfoUpdate " & errorMessage)
            End If
            ' CreateTrnList runs its Delete and the GenTrnList procedure at once, not through
            ' writeD. Its changes are therefore already applied and sit outside T1 if the batch
            ' later fails.
            If Not CreateTrnList() Then
                Throw New Exception("Error Creating TrnList...")
            End If
            '-----------------------------------------------------
            Status = "Updating Kits..."
            If Not UpdateKitsSQL() Then
                Throw New Exception("Error-UpdateKits " & errorMessage)
            End If
            Status = "Updating Trn ..."
            If Not TrnUpdateSQL() Then
                Throw New Exception("Error-TrnUpdate " & errorMessage)
            End If
            '-----------------------------------------------------
            Status = "Updating Products..."
            If Not StkUpdateSQL() Then
                Throw New Exception("Error-StkUpdate " & errorMessage)
            End If
            '-----------------------------------------------------------------------------------------------------------------------------
            Status = "Updating Transaction..."
            '-----------------------------------------------------------------------------------------------------------------------------
            Status = "Updating Supplier..."
            '-----------------------------------------------------------------------------------------------------------------------------
            Status = "Updating Supplier Orders..."

            '----------------------------------------------------------------------------------------
            Status = "Finalising Update ..."

            ' Queued inside T1, so the posting counter only advances when the whole batch commits.
            ' PostingUID is not set on this path.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")

            '----------------------------------------------------------------------------------------
            DBBeginTrans = 0
            '-----------------------------------------------------
            writeD("COMMIT TRAN T1")
            '-----------------------------------------------------
            Dim reader As StringReader = New StringReader(w.ToString())
            ' The script is rebuilt one line at a time, each line prefixed by a newline, and
            ' passed to UpdateD as a single string.
            s = ""
            Dim count As Integer = 0
            While Not (reader.Peek() < 0)
                s += vbNewLine + reader.ReadLine()
                count += 1
            End While
            reader.Close()
            w.Close()
            UpdatedRecords = UpdateD(s)
            ' -1 from UpdateD signals failure. With XACT_ABORT the server-side transaction is not
            ' left half applied.
            If UpdatedRecords = -1 Then
                Throw New Exception("Error Updating SQL " & errorMessage)
            End If
            '---------------------------------------------------------------
            Status = "Completed..."
        Catch ex As Exception
            ' No client-side rollback is issued here. Before UpdateD nothing queued has reached
            ' the server, and after it the batch settles its own transaction.
            If DBBeginTrans = -1 Then
            End If
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds an in-memory table of the stock lines and replaces the TrnList rows for trnID through
    ''' the GenTrnList stored procedure. It returns False after logging, rather than throwing, on
    ''' any failure.
    ''' </summary>
    Public Function CreateTrnList() As Boolean
        Try
            Dim trn As New DataTable
            Dim rec As DataRow
            Dim RecsUpdated As Integer
            ' This query supplies the STKTRANS column layout that the extra columns below extend.
            ' Rows it returns for ID 'Z1' stay in the table and are sent with the new lines.
            s = "SELECT "
            s &= "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s &= "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s &= " from STKTRANS where ID ='Z1'"
            trn = getD(s).Tables(0)

            ' The column order matters: a DataTable passed as a table-valued parameter is matched
            ' to the server table type by position, not by name.
            trn.Columns.Add("RefPart", Type.GetType("System.String"))
            trn.Columns.Add("DutyRate", Type.GetType("System.Double"))
            trn.Columns.Add("Markup", Type.GetType("System.String"))
            trn.Columns.Add("Price1", Type.GetType("System.Double"))
            trn.Columns.Add("Price2", Type.GetType("System.Double"))
            trn.Columns.Add("Price3", Type.GetType("System.Double"))
            trn.Columns.Add("Price4", Type.GetType("System.Double"))
            trn.Columns.Add("Price5", Type.GetType("System.Double"))
            trn.Columns.Add("Price6", Type.GetType("System.Double"))
            trn.Columns.Add("StktransUID", Type.GetType("System.Double"))
            trn.Columns.Add("ProductUID", Type.GetType("System.Double"))
            trn.Columns.Add("ProdGrphUID", Type.GetType("System.Double"))
            trn.Columns.Add("ProdAltUID", Type.GetType("System.Double"))
            trn.Columns.Add("ProdCsgnUID", Type.GetType("System.Double"))
            trn.Columns.Add("ProdLcnUID", Type.GetType("System.Double"))
            trn.Columns.Add("CsgnGrphUID", Type.GetType("System.Double"))

            trn.Columns.Add("KitCost", Type.GetType("System.Double"))
            trn.Columns.Add("PkSize", Type.GetType("System.String"))
            trn.Columns.Add("PackSlip", Type.GetType("System.String"))

            Dim Lne As Integer = 1
            Dim PreTax As Single
            ' Index 0 of stkO is not read as a line. Lines are taken from index 1 to the last
            ' element, so a stkO with one element yields no rows.
            For x As Integer = 1 To stkO.Length - 1
                rec = trn.NewRow
                rec.Item("ID") = trnID
                ' Val turns missing or non-numeric text into 0. For example, "3 units" gives 3 and
                ' "abc" gives 0.
                rec.Item("Lne") = Val(getO(stkO, x, "Lne") & "")
                rec.Item("Part") = Trim(getO(stkO, x, "Part") & "")
                rec.Item("Desc") = Trim(getO(stkO, x, "Desc") & "")
                rec.Item("Ord") = Val(getO(stkO, x, "Ord") & "")
                rec.Item("Supp") = Val(getO(stkO, x, "Supp") & "")
                rec.Item("BkOrd") = Val(getO(stkO, x, "BOrd") & "")
                rec.Item("TaxCode") = Trim(getO(stkO, x, "TaxCode") & "")
                PreTax = TaxPCSQL(getO(stkO, x, "TaxCode"))

                rec.Item("RefPrice") = 0
                rec.Item("Disc") = ""
                ' Price and PreTaxPrice are both loaded from the same PreTax field of the line.
                rec.Item("Price") = Val(getO(stkO, x, "PreTax"))
                rec.Item("Nett") = Val(getO(stkO, x, "Nett"))
                rec.Item("Cost") = 0
                rec.Item("Profit") = 0
                rec.Item("SerialNo") = Trim(getO(stkO, x, "SerialNo") & "")
                rec.Item("RefNote") = Trim(getO(stkO, x, "CustomerPart") & "")
                rec.Item("PartsLabour") = Trim(getO(stkO, x, "PartsLabour") & "")
                rec.Item("FOB") = 0
                rec.Item("PreTaxPrice") = Val(getO(stkO, x, "PreTax"))
                rec.Item("TaxPrice") = 0
                rec.Item("Freight") = Val(getO(stkO, x, "Freight") & "")
                rec.Item("SalesTax") = Val(getO(stkO, x, "SalesTax"))

                rec.Item("RefPart") = getO(stkO, x, "SuppPart")
                rec.Item("DutyRate") = 0
                rec.Item("Markup") = getO(stkO, x, "MU")
                rec.Item("Price1") = Val(getO(stkO, x, "Price1"))
                rec.Item("Price2") = Val(getO(stkO, x, "Price2"))
                rec.Item("Price3") = Val(getO(stkO, x, "Price3"))
                rec.Item("Price4") = Val(getO(stkO, x, "Price4"))
                rec.Item("Price5") = Val(getO(stkO, x, "Price5"))
                rec.Item("Price6") = Val(getO(stkO, x, "Price6"))
                ' The UIDs of the line's STKTRANS rows come from the input. Product, group,
                ' alternate, consignment and location UIDs all start at 0.
                rec.Item("StktransUID") = Val(getO(stkO, x, "UID") & "")
                rec.Item("ProductUID") = 0
                rec.Item("ProdGrphUID") = 0
                rec.Item("ProdAltUID") = 0
                rec.Item("ProdCsgnUID") = 0
                rec.Item("ProdLcnUID") = 0
                rec.Item("CsgnGrphUID") = 0
                rec.Item("KitCost") = -1
                rec.Item("PkSize") = Trim(getO(stkO, x, "PkSize") & "")

                rec.Item("PackSlip") = Trim(getO(stkO, x, "PackSlip") & "")
                trn.Rows.Add(rec)
            Next
            ' Existing rows for this trnID are removed first, so a repeated run does not leave
            ' duplicate lines. This delete runs immediately through UpdateD.
            s = "Delete TrnList where ID = '" & Replace(trnID, "'", "''") & "'"
            UpdatedRecords = UpdateD(s)
            If UpdatedRecords = -1 Then
                Throw New Exception("Error Deleting TRNList ")
            End If


            Using connection As New SqlClient.SqlConnection(SQLConnectionString)
                Using command As New SqlClient.SqlCommand("GenTrnList", connection)
                    connection.Open()
                    command.CommandType = CommandType.StoredProcedure
                    ' AddWithValue with a DataTable sends it as a structured table-valued
                    ' parameter named @trn.
                    Dim param As SqlClient.SqlParameter = command.Parameters.AddWithValue("@trn", trn)
                    RecsUpdated = command.ExecuteNonQuery()


                End Using
            End Using
            Return True
        Catch ex As Exception
            logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function

End Class
