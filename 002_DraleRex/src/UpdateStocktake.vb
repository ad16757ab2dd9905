''' <summary>
''' Applies a stocktake batch, passed in as one encoded string, to Access databases opened through
''' DAO, setting product and consignment-area stock quantities and writing one stock transaction row
''' for each counted part. ProcessTransaction decodes the string into header rows (pbsO) and line
''' rows (stkO), moves the working directory to dbLocation and calls UpdateStocktake.
''' UpdateStocktake opens the recordsets, checks the header date against the server date, then runs
''' StocktakeUpdate and the posting-counter increment inside one DBEngine transaction. Progress and
''' errors reach the caller only through Status, with errors prefixed by "!". The recordset fields
''' are shared state, so the helper methods need OpenRecordsets to have run first.
''' </summary>
Public Class UpdateStocktake
#Region "  Class level "

    Public Event StatusChanged(ByVal value As String)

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
            ' The event fires before the field is stored, so a handler that reads Status still
            ' sees the old text; setting the same text twice raises only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' Set inside the transaction from the incremented BusInfo LastPostingUID, so it holds the
    ''' number given to the latest run.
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
    ''' Ends up holding the batch number of the last stock transaction row written; it is left
    ''' unchanged when no line matches a product.
    ''' </summary>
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
    ''' Header rows and line rows split from dxTransaction; getO is called with row index 1 and up,
    ''' so row 0 is never read as data here.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private PrimaryGSTRate As Single
    Private CustomerEmail As String = ""
    Private dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Private dbOpen As Boolean = False
    Private DBEngine As New DAO.DBEngine
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private ProdSet As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    Private StkSet As DAO.Recordset
    Private csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Holds -1 only between BeginTrans and CommitTrans, so the error path rolls back only a
    ''' transaction that was actually started.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnArea As String
    Private CsgnList As String
    Private PBSUser As String
    Private CsgnYN As Boolean
    Private recBatchNo As Double
    Private InvoiceNo As Double
    Private PostingID As String
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""

#End Region

#Region " Process Transaction "

    Public Sub ProcessTransaction()
        ' Saved so the Finally block can restore both the drive and the directory, even when
        ' processing throws.
        Dim CurrentDir As String = CurDir()
        Try
            Dim dx_Transaction As String = _dxTransaction
            Dim dxParts() As String
            ChDir(dbLocation)
            ' A path such as "D:\data" has ":" as its second character, so the drive is changed as
            ' well as the directory.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' VB treats Nothing as "" here, so both a null and an empty string give the "Empty"
            ' status and nothing is opened.
            If dx_Transaction > "" Then           'process pbs as atomic transaction
                ' The order of replacements matters: "~~" is decoded before "~_" and "~|", so the
                ' text "~~|" becomes a table separator followed by "|".
                dx_Transaction = dx_Transaction.Replace("^", "&")
                dx_Transaction = dx_Transaction.Replace("~~", PBS.splitTables)
                dx_Transaction = dx_Transaction.Replace("~_", PBS.splitColumns)
                dx_Transaction = dx_Transaction.Replace("~|", PBS.splitRows)
                dxParts = dx_Transaction.Split(PBS.splitTables)
                pbsO = dxParts(0).Split(PBS.splitRows)
                ' A string with no table separator leaves dxParts with a single element, and the
                ' resulting index error is reported through Status by the Catch.
                stkO = dxParts(1).Split(PBS.splitRows)
                UpdateStocktake()
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            Status = "!" & ex.Message
        Finally
            If Mid(CurrentDir, 2, 1) = ":" Then ChDrive(Mid(CurrentDir, 1, 1))
            ChDir(CurrentDir)
        End Try
    End Sub
#End Region
#Region " UpdateStocktake "

    Private Sub UpdateStocktake()
        Try
            ' Cleared before anything is opened, so a failure in OpenRecordsets does not trigger a
            ' rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Infoset.Fields("PbsDate").Value
            ' The field is joined with "" and converted to Boolean, so it must hold text that
            ' converts; otherwise the conversion throws and the Catch reports it.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            PbsDateDT = CDate(Infoset.Fields("PbsDate").Value)
            DueDateDT = CDate(Infoset.Fields("PbsDate").Value)
            ' Checked before BeginTrans, so a mismatch aborts with no writes; for example, a
            ' server date of 01/Mar/2020 against a header date of 02/Mar/2020 throws. The check is
            ' skipped when the header date does not parse.
            If IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then If PbsDateDT <> CDate(PBS.getO(pbsO, 1, "PbsDate")) Then Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & "is different to the Menu Date:" & CDate(PBS.getO(pbsO, 1, "PbsDate")).ToString("dd/MMM/yyyy"))
            ' Everything from here to CommitTrans (stock lines, the batch counter bumped by
            ' NextBatchNo, and LastPostingUID) is committed or rolled back as one unit.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Stocktake..."
            If Not StocktakeUpdate() Then Throw New Exception("Error-Supplier Batch Invoice Update " & PBS.errorMessage)
            If PBS.EditRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            ' For example, a stored value of 41 becomes 42, and PostingUID then reports 42.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            Status = "Finalising Update ..."
            DBEngine.CommitTrans(0)
            ' Reset right after commit, so a failure while closing does not attempt a rollback of
            ' committed work.
            DBBeginTrans = 0
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            ' The result of CloseRecordsets is ignored here, so the original error message is the
            ' one reported.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub OpenRecordsets()
        ' Both files are opened shared and writable with the same password.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"
        ' Activated999 decides whether stock transactions go to PBO.Mdb or PBS.Mdb; all other
        ' tables come from PBS.Mdb either way.
        If Not Activated999 Then
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        ProdSet = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        ' Seek needs an index: ProdCsgn's "Part" index is sought with a part and an area, and
        ' ProdLcn's with a part, an area and a location.
        ProdSet.Index = "Part"
        CsgnSet.Index = "Part"
        csgnareaset.Index = "Area"
        ' The settings tables are read from their first record for the whole run.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    Private Function CloseRecordsets() As Boolean
        Return PBS.CloseAll(Infoset, Pbsinfoset, Businfoset, ProdSet, CsgnSet, StkSet, csgnareaset, Pbsdb, Pbodb)
    End Function

    ''' <summary>
    ''' Reports failure by returning False with PBS.errorMessage set rather than throwing;
    ''' UpdateStocktake turns that into an exception so the rollback runs.
    ''' </summary>
    Private Function StocktakeUpdate() As Boolean
        Try
            Dim TransComment As String = PBS.getO(pbsO, 1, "Comment")
            ' BatchStatus is the batch header value. "T" means add the counted qty to stock on
            ' hand, and any other value means replace stock on hand with it.
            Dim BatchStatus As String = PBS.getO(pbsO, 1, "Status")
            Dim GLCode As String = PBS.getO(pbsO, 1, "GLCode")
            Dim CGPart As String = ""
            Dim StkQty As Double = 0
            Dim InstkQty As Double = 0
            Dim CurQty As Double = 0
            Dim Location As String = ""
            CsgnArea = PBS.getO(pbsO, 1, "CsgnArea")
            PBSUser = PBS.getO(pbsO, 1, "PbsUser")
            ' Passing -1 writes the counter back, so every run uses up a batch number even when no
            ' line matches, and every row in the run shares it.
            recBatchNo = NextBatchNo(-1)
            PbsDateDT = CDate(Infoset.Fields("PBSDate").Value)
            DueDateDT = CDate(Infoset.Fields("PBSDate").Value)
            Dim idx As Integer = stkO.Length - 1
            ' Lines with a blank part, or a part not found in Product, are skipped without error.
            For i As Integer = 1 To idx
                CGPart = Trim(PBS.getO(stkO, i, "Part"))
                StkQty = Val(PBS.getO(stkO, i, "Qty"))
                If CGPart > "" Then
                    ProdSet.Seek("=", CGPart)
                    If Not ProdSet.NoMatch Then
                        If PBS.EditRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        'update csgn location qty
                        If CsgnArea > "" And CsgnYN Then
                            CsgnSet.Seek("=", CGPart, CsgnArea)
                            If Not CsgnSet.NoMatch Then
                                If PBS.EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Location = Trim(CsgnSet.Fields("Location").Value & "")
                                InstkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            Else
                                ' A part with no row for this area gets a new one, starting from 0
                                ' with location "TBA".
                                If PBS.addNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Area").Value = CsgnArea
                                CsgnSet.Fields("Part").Value = CGPart
                                Location = "TBA"
                                InstkQty = 0
                                If Businfoset.Fields("SyncLocationQty").Value = True Then CsgnSet.Fields("Location").Value = "TBA"
                            End If
                            If BatchStatus = "T" Then
                                CsgnSet.Fields("Instkqty").Value = Val(CsgnSet.Fields("Instkqty").Value & "") + StkQty
                            Else
                                CsgnSet.Fields("Instkqty").Value = StkQty
                            End If
                            ' Value is quantity times average cost, for example 4 × 2.50 = 10.
                            CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("Instkqty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                            CurQty = Val(CsgnSet.Fields("Instkqty").Value & "")
                            CsgnSet.Fields("STUpdated").Value = DueDateDT
                            If PBS.UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            ' Recomputed as the sum over the part's areas only after CsgnSet is
                            ' saved, because getInStkQtyDAO moves the CsgnSet cursor.
                            ProdSet.Fields("InStkQty").Value = getInStkQtyDAO(CGPart, "ALL", CsgnYN)
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                ' The location receives the change in quantity, not the new total,
                                ' matching the Supp value written to the transaction row.
                                If updateLcnDAO(CGPart, CsgnArea, Location, If(BatchStatus = "T", StkQty, StkQty - InstkQty)) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        Else
                            Location = Trim(ProdSet.Fields("Location").Value & "")
                            InstkQty = Val(ProdSet.Fields("InStkQty").Value & "")
                            If BatchStatus = "T" Then
                                ProdSet.Fields("Instkqty").Value = Val(ProdSet.Fields("Instkqty").Value & "") + StkQty
                            Else
                                ProdSet.Fields("Instkqty").Value = StkQty
                            End If
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If updateLcnDAO(CGPart, "", Location, If(BatchStatus = "T", StkQty, StkQty - InstkQty)) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        End If 'CsgnArea > "" And CsgnYN
                        ' Uses the product quantity left by whichever branch ran, so the value
                        ' follows the new total.
                        ProdSet.Fields("InstkVal").Value = Val(ProdSet.Fields("Instkqty").Value & "") * Val(ProdSet.Fields("AveCost").Value & "")
                        ProdSet.Fields("STUpdated").Value = DueDateDT
                        ProdSet.Fields("LastModified").Value = DueDateDT
                        ProdSet.Fields("BatchNo").Value = recBatchNo
                        If PBS.UpdateRec(ProdSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        If PBS.addNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        ' The ID is "ST" followed by the new row's UID value.
                        StkSet.Fields("ID").Value = "ST" & Trim(StkSet.Fields("UID").Value & "")
                        StkSet.Fields("Part").Value = ProdSet.Fields("Part").Value & ""
                        ' The description is cut to the column's defined size so the write does
                        ' not overflow the field.
                        If Trim(ProdSet.Fields("Descr").Value) > "" Then StkSet.Fields("Desc").Value = Left(ProdSet.Fields("Descr").Value & "", StkSet.Fields("Desc").Size)
                        If CsgnArea > "" And CsgnYN Then StkSet.Fields("OrderNo").Value = Left(CsgnArea, 10)
                        StkSet.Fields("Reference").Value = "STOCKTAKE"
                        ' With GL sales posting on an accrual basis, the row is tagged
                        ' "STOCKTAKE+" and given GLStatus "PBS".
                        If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then
                            StkSet.Fields("Reference").Value = "STOCKTAKE+"
                            StkSet.Fields("GLStatus").Value = "PBS"
                        End If
                        StkSet.Fields("BatchNo").Value = recBatchNo
                        StkSet.Fields("Price").Value = Val(ProdSet.Fields("AveCost").Value & "")
                        If BatchStatus = "T" Then
                            StkSet.Fields("Supp").Value = StkQty
                            StkSet.Fields("Nett").Value = StkQty * Val(ProdSet.Fields("AveCost").Value & "")
                        Else
                            StkSet.Fields("Supp").Value = StkQty - InstkQty
                            StkSet.Fields("Nett").Value = (StkQty - InstkQty) * Val(ProdSet.Fields("AveCost").Value & "")
                        End If
                        StkSet.Fields("TrnType").Value = "ST"
                        StkSet.Fields("PartsLabour").Value = "P"
                        StkSet.Fields("DueDate").Value = DueDateDT
                        If TransComment > "" Then StkSet.Fields("RefNote").Value = Left(TransComment, StkSet.Fields("Refnote").Size)
                        ' Instkqty records the product total after the update; WHqty records the
                        ' area quantity set in the consignment branch.
                        StkSet.Fields("Instkqty").Value = Val(ProdSet.Fields("instkqty").Value & "")
                        StkSet.Fields("WHqty").Value = CurQty
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Mid(PBSUser, 1, StkSet.Fields("UserID").Size)
                        If GLCode > "" Then StkSet.Fields("GLCode").Value = GLCode
                        If CsgnArea > "" Then StkSet.Fields("FromArea").Value = CsgnArea
                        _TransactionID = StkSet.Fields("BatchNo").Value
                        If PBS.UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                End If
            Next i
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Has three modes: the product quantity when consignment is off, the sum over all areas for
    ''' "ALL", or a single named area. An empty area gives 0.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim qty As Single = 0
        If CsgnYN = False Then
            ProdSet.Seek("=", CGPart)
            If Not ProdSet.NoMatch Then qty = Val(ProdSet.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then ' loop thru all csgnareas
                ' Seeking ">=" with a null area lands on the part's first area row; the loop then
                ' walks forward while the part still matches.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas containing "#", areas missing from CsgnArea and areas with Exclude
                        ' set are left out. For example, A=5, excluded B=3 and C#=2 give a total
                        ' of 5.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    qty += Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then qty = Val(CsgnSet.Fields("InStkQty").Value & "")
            End If
        End If
        Return qty
    End Function
    ''' <summary>
    ''' Adds qty to the ProdLcn row for this part, area and location, creating the row if needed. A
    ''' blank location does nothing and returns True.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try
            If Trim(lcn) = "" Then Return True
            ' Opens its own recordset on each call and closes it on success, separate from the
            ' shared recordsets.
            Dim lcnset As DAO.Recordset = Pbsdb.OpenRecordset("ProdLcn")
            lcnset.Index = "Part"
            lcnset.Seek("=", Part, Area, lcn)
            If Not lcnset.NoMatch Then
                If PBS.EditRec(lcnset) = False Then Throw New Exception(PBS.errorMessage)
            Else
                If PBS.addNewRec(lcnset) = False Then Throw New Exception(PBS.errorMessage)
                lcnset.Fields("Part").Value = Part
                lcnset.Fields("CsgnArea").Value = Area
                lcnset.Fields("Location").Value = lcn
            End If
            lcnset.Fields("InStkQty").Value = Val(lcnset.Fields("InStkQty").Value & "") + qty
            ' Stored as the text of today's date, not as a date value.
            lcnset.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If PBS.UpdateRec(lcnset) = False Then Throw New Exception(PBS.errorMessage)
            lcnset.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the next number from the area's own counter when an area is given and
    ''' CsgnInvoiceNumbers is on; otherwise it uses Info's Recbatchno. Only UpdateCounter = -1
    ''' writes the counter back; any other value just previews the number.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        If CsgnArea > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnArea)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                End If
            Else
                ' An unknown area gives 0 and leaves every counter unchanged.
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
    ''' Maps a tax code from A to H to the matching TaxRate field; any other code gives 0, and the
    ''' number is returned converted to text.
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim Pc As Single = 0
        If Cde = "A" Then Pc = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then Pc = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then Pc = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then Pc = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then Pc = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then Pc = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then Pc = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then Pc = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return Pc
    End Function

#End Region

End Class
