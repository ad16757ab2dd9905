' Deletes a supplier order, named by the ID in dxTransaction, from either two Access databases
' through DAO or SQL Server, and reverses the on-order quantities the order had added to products.
' ProcessTransaction is the entry point: it moves to the dbLocation folder, picks the path by
' whether dbLocation is "sqlserver", and then restores the folder. Each path runs in one
' transaction. In it, the order's SOInv lines are marked DEL, Product and (when consignment is on)
' ProdCsgn SuppOrdQty and SuppOrdVal are reduced, the StkTrans lines and PbsTrans header are
' deleted, and BusInfo.LastPostingUID is incremented into PostingUID. Deletion reports progress
' and failures only through Status, with failures prefixed by "!".
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Math

Public Class DeleteSupplierOrder
    ''' <summary>
    ''' Raised by the Status setter, and only when the new text differs from the current one.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' Either the folder that holds PBS.Mdb and PBO.Mdb, or the word sqlserver in any letter case;
    ''' ProcessTransaction and OpenRecordsets both read it.
    ''' </summary>
    Private _dbLocation As String
    ''' <summary>
    ''' Holds the ID of the order to delete; after a successful DAO delete it is rewritten to
    ''' "Delete~_" followed by that ID.
    ''' </summary>
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String

    ''' <summary>
    ''' Scratch text for the SQL path, reset before each statement is built.
    ''' </summary>
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private pbsO() As String
    Private stkO() As String

    Private PBSDateDT As DateTime
    Private DueDateDT As DateTime
    Private EntryDateDT As DateTime
    Private PayDateDT As DateTime

    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private SupplierDS As New DataSet

    Private s As String
    Private c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""

    Private dbPwd As String = "<db-password>"
    Private dbOpen As Boolean = False

    Private DBEngine As DAO.DBEngine = New DAO.DBEngine

    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private PboSet As DAO.Recordset
    Private Suppset As DAO.Recordset
    Private Altset As DAO.Recordset
    Private ProdCsgnSet As DAO.Recordset
    Private SOInvSet As DAO.Recordset
    Private StkOrderSet As DAO.Recordset
    Private csgnareaset As DAO.Recordset

    ''' <summary>
    ''' -1 while a transaction is open, 0 otherwise; the catch blocks roll back only when it is -1.
    ''' </summary>
    Private DBBeginTrans As Integer

    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnIE As String
    Private CsgnIEFrom As String
    Private CsgnList As String
    Private CsgnFrom As String
    Private Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private SupplierCode As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    Private recBatchNo As Double
    Private SupplierOrdNo As Double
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
    Private PayDays As Integer
    Private COQT As String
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
    Private GSTIncPrice As Boolean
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
    Private PostingID As String


    Public Property dbLocation As String
        Get
            dbLocation = _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Public Property dxTransaction As String
        Get
            dxTransaction = _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Status = _Status
        End Get
        Set(ByVal value As String)
            ' Because of this check, repeated identical messages raise the event once, such as the
            ' two "Finalising Update ..." assignments in the DAO path.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Public Property TransactionID As String
        Get
            TransactionID = _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Public Property PostingUID As Double
        Get
            PostingUID = _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' Changes the process-wide current folder and drive for the DAO path, calls the matching
    ''' delete, then changes them back; all errors end up in Status rather than being thrown.
    ''' </summary>
    Public Sub ProcessTransaction()
        Try
            Dim aString As String
            Dim aCurdir As String
            aString = _dxTransaction
            ' Saved so the folder can be restored once the delete has run.
            aCurdir = CurDir()
            If LCase(dbLocation) <> "sqlserver" Then
                ChDir(dbLocation)
            End If
            ' ChDir does not switch the current drive, so for a path such as D:\Data the drive is
            ' also changed; "sqlserver" has no colon in the second position and skips this.
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive((Mid(dbLocation, 1, 1)))
            End If
            ' Any non-empty ID proceeds; Nothing compares equal to "" in VB, so it also only sets
            ' the empty-transaction status.
            If aString > "" Then
                If LCase(dbLocation) = "sqlserver" Then
                    DeleteSupplierOrderSQL(aString)
                Else
                    DeleteSupplierOrderDAO(aString)
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(aCurdir, 2, 1) = ":" Then
                ChDrive(Mid(aCurdir, 1, 1))
            End If
            ChDir(aCurdir)
        Catch ex As Exception
            ' Not rethrown; callers detect failure from the "!" prefix on Status.
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Works on table recordsets opened by OpenRecordsets, so the Seek calls depend on the indexes
    ''' set there; every change, the deletes and the posting number happen inside one DBEngine
    ''' transaction.
    ''' </summary>
    Private Sub DeleteSupplierOrderDAO(ByVal dxID As Object)
        Dim Orders As String
        Dim ProdFilter As String
        Dim BOQty As Double
        Dim aSOQty As Double
        Dim rsReturnCode As Boolean
        Dim SOSet As DAO.Recordset = Nothing
        Dim LaybySet As DAO.Recordset = Nothing
        Try
            ' Cleared before the recordsets open, so a failure while opening does not call
            ' Rollback when no transaction was started.
            DBBeginTrans = 0
            OpenRecordsets()

            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Deleting Order..."
            'delete the supplierorder
            PboSet.Seek("=", dxID)
            ' An unknown ID aborts before anything has been changed; the catch still rolls back
            ' the empty transaction.
            If PboSet.NoMatch Then
                Throw New Exception("Error Matching ID:" & dxID)
            End If
            ProdFilter = ""
            BOQty = 0
            Dim aSupplierCode As String = Trim(PboSet("SuppCode").Value & "")
            Dim Area As String = Trim(PboSet("Area").Value & "")
            ' Characters 3 to 12 of the ID form the order number, so ID "SO001234" gives "001234",
            ' and Val turns that into 1234.
            Dim aLaybyRef As String = Mid(Trim(dxID), 3, 10)
            SupplierOrdNo = Val(aLaybyRef)
            Dim IfLaybyOrder As Boolean = False
            ' Option Strict Off lets this text convert implicitly to Boolean.
            CsgnYN = Infoset("CsgnYN").Value & ""

            ' Single quotes are doubled so the ID stays inside the SQL string literal.
            Orders = "Select * from Stktrans where ID = '" & Replace(dxID, "'", "''") & "'"

            SOSet = Pbodb.OpenRecordset(Orders)
            ' to find out ifit is a lay by order
            LaybySet = Pbodb.OpenRecordset("Select * from Stktrans where ID Like 'CO*' and  LaybyOrd = '" & Replace(aLaybyRef, "'", "''") & "'")
            ' Any customer order (ID beginning CO) whose LaybyOrd equals this order number makes
            ' the order a layby supply, which triggers the per-part clearing further down.
            If LaybySet.RecordCount > 0 Then
                IfLaybyOrder = True
            Else
                IfLaybyOrder = False
            End If

            LaybySet.Close()
            If SOSet.RecordCount > 0 Then
                SOSet.MoveFirst()

                Do While SOSet.EOF = False
                    ProdFilter = Trim(SOSet("Part").Value & "")
                    ' SOInv is keyed by supplier code, order number as text and part; Trim on the
                    ' Double yields "1234", not the zero-padded "001234" taken from the ID.
                    SOInvSet.Seek("=", aSupplierCode, Trim(SupplierOrdNo), ProdFilter)
                    If SOInvSet.NoMatch = False Then
                        PBS.EditRec(SOInvSet)
                        SOInvSet("Status").Value = "DEL"
                        PBS.UpdateRec(SOInvSet)
                    End If
                    ' The line's ordered quantity, which is undone from every on-order total
                    ' below.
                    aSOQty = Trim(SOSet("Ord").Value & "")
                    If ProdFilter > "" Then
                        Prodset.Seek("=", ProdFilter)
                        If Prodset.NoMatch = False Then
                            PBS.EditRec(Prodset)
                            ' The value is rebuilt from the reduced quantity: SuppOrdQty 10, Ord 4
                            ' and LastCost 2.5 give 6 and 15.
                            Prodset("SuppOrdQty").Value = Val(Prodset("SuppOrdQty").Value & "") - aSOQty
                            Prodset("SuppOrdVal").Value = Val(Prodset("SuppOrdQty").Value & "") * Val(Prodset("LastCost").Value & "")
                            PBS.UpdateRec(Prodset)
                        End If
                        ' Consignment stock is held per area, so only the row for the order's own
                        ' area changes.
                        If CsgnYN = True And Area > "" Then
                            'update stock for Area markets here 
                            ProdCsgnSet.Seek("=", ProdFilter, Area)
                            If ProdCsgnSet.NoMatch = False Then
                                If PBS.EditRec(ProdCsgnSet) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                                ProdCsgnSet("SuppOrdQty").Value = Val(ProdCsgnSet("SuppOrdQty").Value & "") - aSOQty
                                ' The consignment value borrows the product's LastCost, so it is
                                ' recomputed only when the Product seek above found the part.
                                If Prodset.NoMatch = False Then
                                    ProdCsgnSet("SuppOrdVal").Value = Val(ProdCsgnSet("SuppOrdQty").Value & "") * Val(Prodset("LastCost").Value & "")
                                End If

                                If PBS.UpdateRec(ProdCsgnSet) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        End If
                    End If

                    ' Customer-order lines for this part that are still open or blank and point at
                    ' this order lose their Status, LaybyOrd and LaybyRef links.
                    If IfLaybyOrder = True Then
                        ' to make it clear the StkTran Record for layby order
                        Orders = "Select * from Stktrans where Part = '" & Replace(ProdFilter, "'", "''") & "' "
                        Orders = Orders & " and (isnull(StkTrans.Status) or StkTrans.Status='O*') "
                        Orders = Orders & " and LaybyOrd = '" & Replace(aLaybyRef, "'", "''") & "'"
                        ' LaybySet is reused, which is why it was closed after the layby check
                        ' above.
                        LaybySet = Pbodb.CreateDynaset(Orders)
                        If LaybySet.RecordCount > 0 Then
                            LaybySet.MoveFirst()
                            Do While LaybySet.EOF = False
                                PBS.EditRec(LaybySet)
                                LaybySet("Status").Value = ""
                                LaybySet("LaybyOrd").Value = ""
                                LaybySet("LaybyRef").Value = ""
                                PBS.UpdateRec(LaybySet)
                                LaybySet.MoveNext()
                            Loop
                        End If
                        LaybySet.Close()
                    End If

                    ' Deleting the current row and then calling MoveNext is how DAO walks past a
                    ' deleted record.
                    PBS.DeleteRec(SOSet)
                    SOSet.MoveNext()
                Loop
            End If
            SOSet.Close()

            ' The header goes last, after all its lines have been handled.
            PBS.DeleteRec(PboSet)

            _TransactionID = dxID
            _dxTransaction = "Delete~_" & dxID

            'Update Busines info with last posting uid and get next transaction number
            Status = "Finalising Update ..."
            If PBS.EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If
            ' Incremented inside the transaction, so the new posting number rolls back with the
            ' delete if anything after it fails.
            Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields("LastPostingUID").Value
            If PBS.UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."
            ' Cleared right after the commit so a failed commit calls Rollback, and a failure when
            ' closing afterwards does not call Rollback on a committed transaction.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0
            ' A close failure happens after the commit, so the delete stays posted and only Status
            ' shows the error.
            rsReturnCode = CloseRecordsets()
            If rsReturnCode = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If
            Status = "Completed..."
        Catch ex As Exception
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' SOSet and LaybySet are local, so CloseRecordsets does not reach them and they are
            ' closed here.
            PBS.CloseAll(SOSet, LaybySet)
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Does the same work as the DAO path as set-based statements inside a named server
    ''' transaction; PBS.UpdateD returning -1 is treated as a failure that rolls everything back.
    ''' </summary>
    Private Sub DeleteSupplierOrderSQL(ByVal dxID As Object)
        Try
            PBS.UpdateD("BEGIN TRAN T1")
            DBBeginTrans = -1
            sqlUpdate = ""
            sqlFields = ""
            ' Both expressions read the pre-update SuppOrdQty, so the subtraction is repeated for
            ' the value: 10 minus 4 at AveCost 3 gives 6 and 18. The DAO path prices with LastCost
            ' instead.
            sqlFields += "Product.SuppOrdQty = IsNull(Product.SuppOrdQty,0) - Stktrans.Ord"
            sqlFields += ",Product.SuppOrdVal = (IsNull(Product.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"
            sqlUpdate = "Update Product set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
            sqlUpdate = sqlUpdate & " where Stktrans.id ='" & Replace(dxID, "'", "''") & "'"
            If PBS.UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & PBS.errorMessage)
            End If
            ' The consignment flag is read from the first Info row and converted implicitly to
            ' Boolean.
            CsgnYN = PBS.getD("Select CsgnYN from Info").Tables(0).Rows(0).Item("CsgnYN") & ""
            If CsgnYN = True Then

                sqlFields = ""
                sqlFields += "ProdCsgn.SuppOrdQty = IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord"
                sqlFields += ",ProdCsgn.SuppOrdVal = (IsNull(ProdCsgn.SuppOrdQty,0) - Stktrans.Ord) * Product.AveCost"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from Product inner Join Stktrans on Product.Part = Stktrans.Part"
                sqlUpdate = sqlUpdate & " inner Join ProdCsgn on ProdCsgn.Part = Product.Part"
                ' Consignment quantities change only for the area of the order in Pbstrans.
                sqlUpdate = sqlUpdate & " where Stktrans.id ='" & Replace(dxID, "'", "''") & "' and ProdCsgn.Area = (Select Area from Pbstrans where ID ='" & Replace(dxID, "'", "''") & "')"
                If PBS.UpdateD(sqlUpdate) = -1 Then
                    Throw New Exception("Order Delete:" & PBS.errorMessage)
                End If
            End If
            sqlUpdate = ""
            ' Here the supplier code comes from Stktrans.Reference and the order number from
            ' Stktrans.OrderNo, not from the PbsTrans header and the ID.
            sqlUpdate = sqlUpdate & " Update SOInv set SOInv.Status='DEL' from SOInv inner Join Stktrans on SOInv.SuppCode = Stktrans.Reference"
            sqlUpdate = sqlUpdate & " where Stktrans.id ='" & Replace(dxID, "'", "''") & "' and SOInv.OrderNo=Stktrans.OrderNo and SOInv.Part=Stktrans.Part"
            If PBS.UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & PBS.errorMessage)
            End If

            sqlUpdate = ""
            ' Lines are deleted only after the updates that join to them. The header is deleted
            ' after that because the ProdCsgn area lookup reads it.
            sqlUpdate = sqlUpdate & " Delete Stktrans where ID = '" & Replace(dxID, "'", "''") & "'"
            If PBS.UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & PBS.errorMessage)
            End If
            sqlUpdate = ""
            sqlUpdate = sqlUpdate & " Delete Pbstrans where ID = '" & Replace(dxID, "'", "''") & "'"
            If PBS.UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & PBS.errorMessage)
            End If

            'Update Busines info with last posting uid and get next transaction number
            Status = "Finalising Update ..."
            PBS.UpdateD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
            ' Read back within the same transaction, so PostingUID gets the value this statement
            ' just wrote.
            _PostingUID = Val(PBS.getD("Select LastPostingUID from BusInfo").Tables(0).Rows(0).Item("LastPostingUID") & "")

            If DBBeginTrans = -1 Then
                PBS.UpdateD("COMMIT TRAN T1")
                DBBeginTrans = 0
            End If
            Status = "Completed..."
        Catch ex As Exception
            ' Reached from any failed statement, including the BusInfo ones, while T1 is still
            ' open.
            If DBBeginTrans = -1 Then
                PBS.UpdateD("ROLLBACK TRAN T1")
            End If
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens both Access databases under dbLocation with the shared password, opens the table
    ''' recordsets both DAO methods use, and sets the indexes that Seek needs.
    ''' </summary>
    Private Sub OpenRecordsets()
        ' Open your databases here
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        'open recordsets
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")

        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")

        ' set index for recordsets
        csgnareaset.Index = "Area"
        ' Seek on a table recordset uses its current Index, and the Seek calls pass their values
        ' in that index's field order, for example Part then Area for ProdCsgn.
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        ProdCsgnSet.Index = "Part"
        Altset.Index = "ProdSupp"
        ' Info, PBSInfo and BusInfo are read and edited through their first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' The first Close that fails stops the remaining recordset closes, both databases are still
    ''' closed, and the method returns False with the message in PBS.errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        ' Close recordsets here.
        Try
            Infoset.Close()

            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            Altset.Close()
            ProdCsgnSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            csgnareaset.Close()
            Pbsdb.Close()
            Pbodb.Close()
            ' The DAO delete treats False as an error and reports it through Status.
            Return True
        Catch ex As Exception
            PBS.CloseAll(Pbsdb, Pbodb)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stamps the current Suppset record with the last invoice number from Info and a replace-to
    ''' date. It needs the recordsets opened by OpenRecordsets and Suppset positioned on the right
    ''' supplier.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean

        Try
            ' The date is taken from the ReplaceToDate entry of pbsO, and nothing is written
            ' unless it parses as a date.
            If IsDate(Trim(PBS.getO(pbsO, 1, "ReplaceToDate"))) Then
                Dim rDate As Date = CDate(Trim(PBS.getO(pbsO, 1, "ReplaceToDate")))
                If PBS.EditRec(Suppset) = False Then
                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                End If
                Suppset("LastROInvoice").Value = Val(Infoset("InvoiceNo").Value & "")
                ' Stored as text in day, abbreviated month name and four-digit year form, with the
                ' month name following the current culture.
                Suppset("LastRODate").Value = rDate.ToString("dd/MMM/yyyy")

                If PBS.UpdateRec(Suppset) = False Then
                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                End If
            End If
            ' Also returns True when there was no valid date and nothing changed; only exceptions
            ' give False, with the message in PBS.errorMessage.
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
