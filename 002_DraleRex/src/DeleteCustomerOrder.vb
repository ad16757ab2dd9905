' Deletes one customer order, named by a transaction ID, after first taking its quantities and
' values back off the product stock-on-order figures, and then raises a business-wide posting
' counter. ProcessTransaction makes dbLocation the current directory and drive. It then takes the
' SQL path when getSLQConnectionString returns a non-empty string, and otherwise the DAO path over
' two Access files. Each path runs its work inside one transaction that is rolled back if an
' exception occurs after the transaction has begun. Progress goes out through Status, where a
' message starting with "!" signals failure, and the results come back in TransactionID,
' PostingUID and dxTransaction.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.DataRow
Imports System.Math
Imports DraleRex.PBS
''' <summary>
''' Additional Class in PBS OrderMaintenance
''' </summary>
Public Class DeleteCustomerOrder

    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Dim pbsO(), stkO() As String
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Dim PbsinfoDS, InfoDS, BusinfoDS, CustomerDS As New DataSet
    Dim s, c, CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Dim dbOpen As Boolean = False
    Dim DBEngine As DAO.DBEngine = New DAO.DBEngine
    Dim Pbsdb, Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset, Prodset, PboSet, Custset, ProdCsgnSet, COInvSet, StkOrderSet, CsgnAreaSet As DAO.Recordset
    Dim DBBeginTrans, Mth, Yr, Account, BackOrders, Scan, StockOrder As Integer
    Dim PbsDate, CsgnWH, CsgnIE, CsgnFrom, CsgnList, CurrArea, Recall, PBSUser, DueDate, AuthCode, CustomerCode, OrderNo, RefNote, OrderStatus, SalesMan As String
    Dim CsgnYN, rc, GSTIncPrice As Boolean
    Dim recBatchNo, PackSlipNo As Double
    Dim PrimaryGSTRate As Single
    Dim PostingID As String
    Dim PayDays, Paymethod, AllowCashDisc, BackOrderYN, DontJump, Jobactivated, RetrievedFromQuote As Integer
    Dim QOType, PayDate As String
    Dim RetailTax, SalesTaxInc, RoundTo As Single
    Dim KitUpdating, PromoLine, Items As Integer
    Dim SubTotal, Freight, SalesTax, PartSalesTax, LabourSalesTax, Total, COGS, NSCOGS, Labour, FreightSalesTax, InvPaid, Invcost, _
    InvProfit, Invlabour, InvParts As Double
    Dim CashDiscRate, CashDiscAmount, Commrate, CommAmount, Tendered, Change As Double
    Dim GSTInvPrice As Boolean
    Dim ApplyInvoiceNo, InvType, LastRODate, LastROInvoice As String
    Dim CsgnQty As Single
    Dim EntryDate, COReference, Note As String
    Public Event StatusChanged(ByVal value As String)
    Public Property dbLocation As String
    Public Property dxTransaction As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The new value is compared with the old one before it is stored, so StatusChanged
            ' fires only on a real change, and a handler that reads Status during the event still
            ' sees the previous text.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _Status As String
    Public Property TransactionID As String
    Public Property PostingUID As Double
    ''' <summary>
    ''' Entry point, and the only public method. dbLocation and dxTransaction must be set before it
    ''' is called.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim startCurDir As String
        Try
            Dim TransID As String = _dxTransaction
            startCurDir = CurDir()
            ChDir(dbLocation)
            ' Only a path whose second character is a colon, such as C:\Data, names a drive. For
            ' that path ChDrive is called with its first letter, C.
            If (Mid(dbLocation, 2, 1) = ":") Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            ' A string compares greater than "" only when it is non-empty. VB treats Nothing as ""
            ' in this comparison, so an unset property also ends in the "Empty dxTransaction"
            ' status.
            If TransID > "" Then
                If getSLQConnectionString() > "" Then
                    DeleteCustomerOrderSQL(TransID)
                Else
                    DeleteCustomerOrderDAO(TransID)
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            ' Reached only when nothing above threw; the Catch block sets Status but does not
            ' restore the starting directory or drive.
            If (Mid(startCurDir, 2, 1) = ":") Then
                ChDrive(Mid(startCurDir, 1, 1))
            End If
            ChDir(startCurDir)
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Reverses each order line against Product, and against ProdCsgn when consignment is on. It
    ''' marks the matching COInv rows as DEL, deletes the lines and the header, then increments
    ''' LastPostingUID, all in one DAO transaction.
    ''' </summary>
    Private Sub DeleteCustomerOrderDAO(ByVal dxID As Object)

        Dim sqlselect, prod, cust, area, dd As String
        Dim qty As Double = 0

        Try
            ' Reset before OpenRecordsets, so a failure while opening the databases reaches the
            ' Catch without a Rollback; it becomes -1 only once BeginTrans has run.
            DBBeginTrans = 0
            OpenRecordsets()
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Deleting Order..."

            ' This Seek relies on the "ID" index that OpenRecordsets sets on PboSet; a missing
            ' header aborts before anything is changed.
            PboSet.Seek("=", dxID)
            If (PboSet.NoMatch) Then
                Throw New Exception("Error Matching ID:" & dxID)
            End If

            prod = ""
            qty = 0
            cust = Trim(PboSet.Fields.Item("CustCode").Value & "")
            area = Trim(PboSet.Fields.Item("Area").Value & "")
            ' Characters 3 to 12 of the trimmed ID form the second key of the COInv "COPart"
            ' index, next to customer and part. For example, the ID "SO1234567890" gives
            ' "1234567890".
            dd = Mid(Trim(dxID), 3, 10)
            Dim CustOrder As Boolean = False

            CsgnYN = (Infoset.Fields.Item("CsgnYN").Value & "")

            ' Single quotes are doubled so the ID stays inside the SQL string literal.
            sqlselect = "Select * from Stktrans where ID = '" & Replace(dxID & "", "'", "''") & "'"
            Dim StkTset As DAO.Recordset
            StkTset = Pbodb.OpenRecordset(sqlselect)

            ' Guards MoveFirst, which fails on an empty recordset; an order with no lines still
            ' has its header deleted.
            If StkTset.RecordCount > 0 Then

                StkTset.MoveFirst()
                While Not StkTset.EOF

                    prod = Trim(StkTset.Fields.Item("Part").Value & "")
                    'Delete Coinv
                    COInvSet.Seek("=", cust, Trim(dd), prod)
                    If Not COInvSet.NoMatch Then
                        EditRec(COInvSet)
                        ' COInv rows are flagged with status DEL rather than removed.
                        COInvSet.Fields.Item("Status").Value = "DEL"
                        UpdateRec(COInvSet)
                    End If

                    'Stktrans update 
                    qty = Trim(StkTset.Fields.Item("Ord").Value & "")

                    ' A line with a blank part has no product to adjust, but it is still deleted
                    ' below.
                    If prod > "" Then

                        Prodset.Seek("=", prod)

                        If Not Prodset.NoMatch Then
                            EditRec(Prodset)
                            ' Suspended lines were counted under the JC fields, and all other
                            ' lines under the CustOrd fields. For example, Ord 5 at Price 2.5
                            ' takes 5 off the quantity and 12.5 off the value.
                            If StkTset.Fields.Item("Suspended").Value = True Then
                                Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") - qty
                                Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdVal").Value & "") - qty * Val(StkTset.Fields.Item("Price").Value & "")
                            Else
                                Prodset.Fields.Item("CustOrdQty").Value = Val(Prodset.Fields.Item("CustOrdQty").Value & "") - qty
                                Prodset.Fields.Item("CustOrdVal").Value = Val(Prodset.Fields.Item("CustOrdVal").Value & "") - qty * Val(StkTset.Fields.Item("Price").Value & "")
                            End If
                            ' LocalQty is rebuilt from the updated fields. For example, InStkQty
                            ' 20, CustOrdQty 3 and JCOrdQty 2 give a LocalQty of 15.
                            Prodset.Fields.Item("LocalQty").Value = Val(Prodset.Fields.Item("InStkQty").Value & "") - Val(Prodset.Fields.Item("CustOrdQty").Value & "") _
                                                                - Val(Prodset.Fields.Item("JCOrdQty").Value & "")
                            UpdateRec(Prodset)
                        End If

                        'Prodcsgn
                        If (CsgnYN And area > "") Then
                            ' The two-value Seek matches part and area on the "Part" index. Only
                            ' the CustOrd fields are reduced here, whatever the line's Suspended
                            ' flag.
                            ProdCsgnSet.Seek("=", prod, area)
                            If Not ProdCsgnSet.NoMatch Then
                                ' Unlike the Prodset update above, a failed edit or update of
                                ' ProdCsgn aborts the whole delete.
                                If EditRec(ProdCsgnSet) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If

                                ProdCsgnSet.Fields.Item("CustOrdQty").Value = Val(ProdCsgnSet.Fields.Item("CustOrdQty").Value & "") - qty
                                ProdCsgnSet.Fields.Item("CustOrdVal").Value = Val(ProdCsgnSet.Fields.Item("CustOrdVal").Value & "") - qty * Val(StkTset.Fields.Item("Price").Value & "")
                                ProdCsgnSet.Fields.Item("LocalQty").Value = Val(ProdCsgnSet.Fields.Item("InStkQty").Value & "") - Val(ProdCsgnSet.Fields.Item("CustOrdQty").Value & "") _
                                                                            - Val(ProdCsgnSet.Fields.Item("JCOrdQty").Value & "")
                                If UpdateRec(ProdCsgnSet) = False Then
                                    Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If

                            End If
                        End If

                    End If

                    'DeleteRec Stktrans
                    DeleteRec(StkTset)
                    ' After DeleteRec, MoveNext steps from the deleted line to the next one.
                    StkTset.MoveNext()

                End While

            End If

            StkTset.Close()

            'Delete Order Header 
            DeleteRec(PboSet)

            TransactionID = dxID
            ' The caller can read the "Delete~_" prefix back from dxTransaction; both values are
            ' set before the commit.
            _dxTransaction = "Delete~_" & dxID

            'Update Businfo
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & errorMessage)
            End If
            ' Val turns a null counter into 0, so the first posting gets the UID 1.
            Businfoset.Fields.Item("LastPostingUID").Value = Val(Businfoset.Fields.Item("LastPostingUID").Value & "") + 1
            _PostingUID = Businfoset.Fields.Item("LastPostingUID").Value
            If UpdateRec(Businfoset) = False Then
                Throw New Exception("Error BusInfo Update " & errorMessage)
            End If

            Status = "Finalising Update ..."
            ' Cleared right after the commit so a failed commit calls Rollback, and a later failure
            ' in CloseRecordsets does not call Rollback on committed work.
            DBEngine.CommitTrans()
            DBBeginTrans = 0

            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            Status = "Completed..."

        Catch ex As Exception

            ' Rolls back only when BeginTrans has run and CommitTrans has not yet cleared the
            ' flag.
            If (DBBeginTrans = -1) Then
                DBEngine.Rollback()
            End If
            ' The Boolean result is ignored here, so Status keeps the message of the original
            ' exception.
            CloseRecordsets()
            Status = "!" & ex.Message

        End Try

    End Sub
    ''' <summary>
    ''' The same delete done with set-based T-SQL statements through UpdateD and getD, wrapped in
    ''' the named transaction T1.
    ''' </summary>
    Private Sub DeleteCustomerOrderSQL(ByVal dxID As Object)

        Dim sqlselect As String
        ' Escaped once and reused in every statement below.
        Dim idSql As String = Replace(dxID & "", "'", "''")

        Try

            UpdateD("BEGIN TRAN T1")
            DBBeginTrans = -1
            ' Reads the first Info row; the string result is converted to Boolean on assignment.
            CsgnYN = (getD("Select CsgnYN from Info").Tables(0).Rows(0).Item("CsgnYN") & "")

            sqlUpdate = ""
            sqlFields = ""

            'Stktrans update - Must be first and on pbs.Product table

            sqlFields += "Product.CustOrdQty = IsNull(Product.CustOrdQty,0) - Stktrans.Ord"
            sqlFields += ",Product.CustOrdVal = IsNull(Product.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
            ' Each joined Stktrans line reduces CustOrdQty and CustOrdVal; for example, Ord 4 at
            ' Price 10 takes 4 and 40. No column here separates suspended lines or recomputes
            ' LocalQty.
            sqlUpdate = "Update Product set " & sqlFields & " from Product inner Join Stktrans on Stktrans.Part = Product.Part"
            sqlUpdate = sqlUpdate & " where Stktrans.id ='" & idSql & "'"

            ' A result of -1 counts as failure, with errorMessage giving the reason.
            If UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & errorMessage)
            End If

            If CsgnYN Then

                sqlFields = ""
                sqlFields += "ProdCsgn.CustOrdQty = IsNull(ProdCsgn.CustOrdQty,0) - Stktrans.Ord"
                sqlFields += ",ProdCsgn.CustOrdVal = IsNull(ProdCsgn.CustOrdVal,0) - Stktrans.Ord*Stktrans.Price"
                sqlUpdate = "Update ProdCsgn set " & sqlFields & " from ProdCsgn inner Join Stktrans on Stktrans.Part = ProdCsgn.Part"
                ' The area is the order header's, as in DeleteCustomerOrderDAO.
                sqlUpdate = sqlUpdate & " where Stktrans.id ='" & idSql & "' and Area = (Select Area from Pbstrans where ID ='" & idSql & "')"

                If UpdateD(sqlUpdate) = -1 Then
                    Throw New Exception("Order Delete:" & errorMessage)
                End If

            End If

            'Delete Coinv based on PackSlip number from Stktrans
            sqlUpdate = ""
            ' COInv rows are matched on CustCode equal to Stktrans.Reference, together with
            ' PackSlip and Part.
            sqlUpdate &= " Update COInv set COInv.Status='DEL' from COInv inner Join Stktrans on COInv.CustCode = Stktrans.Reference"
            sqlUpdate &= " where Stktrans.id ='" & idSql & "' and COInv.PackSlip=Stktrans.PackSlip and COInv.Part=Stktrans.Part"

            If UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & errorMessage)
            End If

            'Delete Stktrans records
            sqlUpdate = ""
            ' Runs after every statement that joins to Stktrans, because those statements find
            ' nothing once these rows are gone.
            sqlUpdate = sqlUpdate & " Delete Stktrans where ID = '" & idSql & "'"

            If UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & errorMessage)
            End If

            'Delete Order Header (Pbstrans)
            sqlUpdate = ""
            ' The header goes last, because the ProdCsgn area subquery reads it.
            sqlUpdate = sqlUpdate & " Delete Pbstrans where ID = '" & idSql & "'"

            If UpdateD(sqlUpdate) = -1 Then
                Throw New Exception("Order Delete:" & errorMessage)
            End If

            'Update Businfo
            Status = "Finalising Update ..."
            ' Incremented and read back inside T1, so the value read is the one this delete
            ' produced.
            UpdateD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
            _PostingUID = Val(getD("Select LastPostingUID from BusInfo").Tables(0).Rows(0).Item("LastPostingUID") & "")

            ' Clearing the flag after COMMIT keeps the Catch from issuing a ROLLBACK on committed
            ' work.
            If (DBBeginTrans = -1) Then
                UpdateD("COMMIT TRAN T1")
                DBBeginTrans = 0
            End If

            Status = "Completed..."

        Catch ex As Exception

            If (DBBeginTrans = -1) Then
                UpdateD("ROLLBACK TRAN T1")
            End If
            Status = "!" & ex.Message

        End Try
    End Sub
    ''' <summary>
    ''' Opens PBS.Mdb and PBO.Mdb under the database password, then sets the indexes that every Seek
    ''' in DeleteCustomerOrderDAO depends on. It moves Info, PBSInfo and BusInfo to their first
    ''' record, which the DAO path then reads or edits.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\" & "PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\" & "PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        COInvSet.Index = "COPart"
        Prodset.Index = "Part"
        ProdCsgnSet.Index = "Part"
        Custset.Index = "CustCode"
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' Closes the recordsets and then both databases. The first failure stops the sequence, stores
    ''' its message in PBS.errorMessage and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Custset.Close()
            Prodset.Close()
            ProdCsgnSet.Close()
            COInvSet.Close()

            PboSet.Close()
            StkOrderSet.Close()
            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
