Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Drawing.Imaging
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI
Imports ICSharpCode.SharpZipLib
Imports GemBox.Spreadsheet
Imports M4USMS

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes a "~"-separated list of StkTrans UIDs and handles each one in turn. For each line it
    ''' reverses the line's effect on the Product and ProdCsgn running totals and on its PbsTrans
    ''' header, chosen by TrnType. Supplier and customer order lines also get their SOInv or COInv
    ''' row marked "DEL". The StkTrans row is then deleted, unless it is a CO line whose header
    ''' shows a non-zero Paid. The result is "Success", or "!" followed by the exception text.
    ''' </summary>
    Public Function deleteOrderLinesDX(ByVal dxUID As String, ByVal DBLocation As String) As String
        ' String.Split always returns at least one element, so an empty dxUID gives one empty
        ' part; Val turns it into 0 and the loop skips it.
        Dim xPart() As String = dxUID.Split("~")
        If xPart.Length = 0 Then Return "!No Order UID's to delete..."

        Dim db As New DAO.DBEngine
        Dim DB1 As DAO.Database = Nothing
        Dim DB2 As DAO.Database = Nothing
        Try
            ' DB1 holds the master tables (Info, Product, ProdCsgn, COInv, SOInv) and DB2 holds
            ' the transaction tables (PbsTrans, StkTrans); both open with the shared dbPwd.
            DB1 = db.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            DB2 = db.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            Dim InfoRs As DAO.Recordset
            Dim StkRs As DAO.Recordset
            Dim StkTranRs As DAO.Recordset
            Dim ProdRs As DAO.Recordset
            Dim ProdCsgRs As DAO.Recordset
            Dim CoInvRs As DAO.Recordset
            Dim SoInvRs As DAO.Recordset

            InfoRs = DB1.OpenRecordset("Info")
            ProdRs = DB1.OpenRecordset("Product")
            ProdCsgRs = DB1.OpenRecordset("ProdCsgn")
            StkTranRs = DB2.OpenRecordset("PbsTrans")
            StkRs = DB2.OpenRecordset("StkTrans")
            CoInvRs = DB1.OpenRecordset("COInv")
            SoInvRs = DB1.OpenRecordset("SOInv")

            ' Seek on a table recordset needs an Index first. The keys match the Seek calls below:
            ' one value for Part, ID and UID, Part plus area for ProdCsgn, and three values for
            ' COPart and SOPart.
            ProdRs.Index = "Part"
            ProdCsgRs.Index = "Part"
            StkTranRs.Index = "ID"
            StkRs.Index = "UID"
            CoInvRs.Index = "COPart"
            SoInvRs.Index = "SOPart"

            Dim i As Integer
            Dim sUID As Double
            Dim CsgnArea As String = ""
            ' Read once from the current Info row and compared with True under Option Strict Off,
            ' so the stored value is coerced for the test.
            Dim CsgnYN As String = InfoRs.Fields("CsgnYN").Value
            For i = 0 To xPart.Length - 1
                ' Val keeps only a leading number, so "12x" gives 12 and "abc" gives 0;
                ' non-positive values are skipped without error.
                sUID = Val(xPart(i))
                If sUID > 0 Then
                    StkRs.Seek("=", sUID)
                    If StkRs.NoMatch = False Then
                        ' Only the CO branch can clear this flag, so lines of every other type,
                        ' including unrecognised TrnType values, are always deleted.
                        Dim DeleteIt As Boolean = True

                        ' When consignment is off, CsgnArea is never assigned and stays empty for
                        ' the whole call, so no ProdCsgn row is touched.
                        If CsgnYN = True Then CsgnArea = StkRs.Fields("FromArea").Value & ""

                        ' Back-order line: subtracts BkOrd and BkOrd*Price from the product's
                        ' back-order totals. For example, BkOrdQty 10 and BkordVal 30, with BkOrd
                        ' 4 at Price 2.5, become 6 and 20.
                        If StkRs.Fields("TrnType").Value = "BO" Then
                            ProdRs.Seek("=", StkRs.Fields("Part").Value & "")
                            If ProdRs.NoMatch = False Then
                                ' Each field change is bracketed by EditRec and UpdateRec on the
                                ' recordset still positioned by the Seek above.
                                EditRec(ProdRs)
                                ProdRs.Fields("BkOrdQty").Value = Val(ProdRs.Fields("BkOrdQty").Value & "") - Val(StkRs.Fields("BkOrd").Value & "")
                                ProdRs.Fields("BkordVal").Value = Val(ProdRs.Fields("BkordVal").Value & "") - (Val(StkRs.Fields("BkOrd").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                ' Clamps the totals at zero, so a line larger than the stored
                                ' total leaves 0 rather than a negative figure.
                                If Val(ProdRs.Fields("BkOrdQty").Value & "") < 0 Then ProdRs.Fields("BkOrdQty").Value = 0
                                If Val(ProdRs.Fields("BkordVal").Value & "") < 0 Then ProdRs.Fields("BkordVal").Value = 0
                                UpdateRec(ProdRs)

                                If CsgnArea > "" Then
                                    ProdCsgRs.Seek("=", StkRs.Fields("Part").Value & "", CsgnArea)
                                    If ProdCsgRs.NoMatch = False Then
                                        EditRec(ProdCsgRs)
                                        ProdCsgRs.Fields("BkOrdQty").Value = Val(ProdCsgRs.Fields("BkOrdQty").Value & "") - Val(StkRs.Fields("BkOrd").Value & "")
                                        ProdCsgRs.Fields("BkordVal").Value = Val(ProdCsgRs.Fields("BkordVal").Value & "") - (Val(StkRs.Fields("BkOrd").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                        If Val(ProdCsgRs.Fields("BkOrdQty").Value & "") < 0 Then ProdCsgRs.Fields("BkOrdQty").Value = 0
                                        If Val(ProdCsgRs.Fields("BkordVal").Value & "") < 0 Then ProdCsgRs.Fields("BkordVal").Value = 0
                                        UpdateRec(ProdCsgRs)
                                    End If
                                End If
                            End If
                        End If

                        ' Supplier order line: uses Ord rather than BkOrd against the SuppOrd
                        ' totals. The header and SOInv updates sit inside the product-found
                        ' branch, so a line whose part is missing from Product skips them but is
                        ' still deleted.
                        If StkRs.Fields("TrnType").Value = "SO" Then
                            ProdRs.Seek("=", StkRs.Fields("Part").Value & "")
                            If ProdRs.NoMatch = False Then
                                EditRec(ProdRs)
                                ProdRs.Fields("SuppOrdQty").Value = Val(ProdRs.Fields("SuppOrdQty").Value & "") - Val(StkRs.Fields("Ord").Value & "")
                                ProdRs.Fields("SuppOrdVal").Value = Val(ProdRs.Fields("SuppOrdVal").Value & "") - (Val(StkRs.Fields("Ord").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                If Val(ProdRs.Fields("SuppOrdQty").Value & "") < 0 Then ProdRs.Fields("SuppOrdQty").Value = 0
                                If Val(ProdRs.Fields("SuppOrdVal").Value & "") < 0 Then ProdRs.Fields("SuppOrdVal").Value = 0
                                UpdateRec(ProdRs)

                                If CsgnArea > "" Then
                                    ProdCsgRs.Seek("=", StkRs.Fields("Part").Value & "", CsgnArea)
                                    If ProdCsgRs.NoMatch = False Then
                                        EditRec(ProdCsgRs)
                                        ProdCsgRs.Fields("SuppOrdQty").Value = Val(ProdCsgRs.Fields("SuppOrdQty").Value & "") - Val(StkRs.Fields("Ord").Value & "")
                                        ProdCsgRs.Fields("SuppOrdVal").Value = Val(ProdCsgRs.Fields("SuppOrdVal").Value & "") - (Val(StkRs.Fields("Ord").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                        If Val(ProdCsgRs.Fields("SuppOrdQty").Value & "") < 0 Then ProdCsgRs.Fields("SuppOrdQty").Value = 0
                                        If Val(ProdCsgRs.Fields("SuppOrdVal").Value & "") < 0 Then ProdCsgRs.Fields("SuppOrdVal").Value = 0
                                        UpdateRec(ProdCsgRs)
                                    End If
                                End If

                                ' The header is keyed by the line's trimmed ID. With PreTaxPrice
                                ' 10, Ord 3 and SalesTax 4.5, SubTotal drops 30, SalesTax and GST
                                ' each drop 4.5, and Total drops 34.5. Header totals are not
                                ' clamped at zero.
                                StkTranRs.Seek("=", Trim(StkRs.Fields("ID").Value & ""))
                                If StkTranRs.NoMatch = False Then
                                    EditRec(StkTranRs)
                                    StkTranRs.Fields("SubTotal").Value = Val(StkTranRs.Fields("SubTotal").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & ""))
                                    StkTranRs.Fields("SalesTax").Value = Val(StkTranRs.Fields("SalesTax").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                    StkTranRs.Fields("GST").Value = Val(StkTranRs.Fields("GST").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                    StkTranRs.Fields("Total").Value = Val(StkTranRs.Fields("Total").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & "")) - Val(StkRs.Fields("SalesTax").Value & "")
                                    UpdateRec(StkTranRs)
                                End If

                                ' The invoice line is matched on Reference, OrderNo and Part, and
                                ' is flagged "DEL" rather than removed.
                                SoInvRs.Seek("=", StkRs.Fields("Reference").Value, StkRs.Fields("OrderNo").Value, StkRs.Fields("Part").Value)
                                If SoInvRs.NoMatch = False Then
                                    EditRec(SoInvRs)
                                    SoInvRs.Fields("Status").Value = "DEL"
                                    UpdateRec(SoInvRs)
                                End If
                            End If
                        End If

                        ' Customer order line: a matching header with any non-zero Paid value
                        ' keeps the line and leaves every total unchanged.
                        If StkRs.Fields("TrnType").Value = "CO" Then

                            StkTranRs.Seek("=", Trim(StkRs.Fields("ID").Value & ""))
                            If StkTranRs.NoMatch = False Then
                                If Not Val(StkTranRs.Fields("Paid").Value & "") = 0 Then
                                    DeleteIt = False
                                End If
                            End If

                            ' Reached only for unpaid lines or lines whose header is missing. The
                            ' header adjustment and COInv flag again depend on the product being
                            ' found.
                            If DeleteIt = True Then

                                ProdRs.Seek("=", StkRs.Fields("Part").Value & "")
                                If ProdRs.NoMatch = False Then
                                    EditRec(ProdRs)
                                    ProdRs.Fields("CustOrdQty").Value = Val(ProdRs.Fields("CustOrdQty").Value & "") - Val(StkRs.Fields("Ord").Value & "")
                                    ProdRs.Fields("CustOrdVal").Value = Val(ProdRs.Fields("CustOrdVal").Value & "") - (Val(StkRs.Fields("Ord").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                    If Val(ProdRs.Fields("CustOrdQty").Value & "") < 0 Then ProdRs.Fields("CustOrdQty").Value = 0
                                    If Val(ProdRs.Fields("CustOrdVal").Value & "") < 0 Then ProdRs.Fields("CustOrdVal").Value = 0
                                    UpdateRec(ProdRs)

                                    If CsgnArea > "" Then
                                        ProdCsgRs.Seek("=", StkRs.Fields("Part").Value & "", CsgnArea)
                                        If ProdCsgRs.NoMatch = False Then
                                            EditRec(ProdCsgRs)
                                            ProdCsgRs.Fields("CustOrdQty").Value = Val(ProdCsgRs.Fields("CustOrdQty").Value & "") - Val(StkRs.Fields("Ord").Value & "")
                                            ProdCsgRs.Fields("CustOrdVal").Value = Val(ProdCsgRs.Fields("CustOrdVal").Value & "") - (Val(StkRs.Fields("Ord").Value & "") * Val(StkRs.Fields("Price").Value & ""))
                                            If Val(ProdCsgRs.Fields("CustOrdQty").Value & "") < 0 Then ProdCsgRs.Fields("CustOrdQty").Value = 0
                                            If Val(ProdCsgRs.Fields("CustOrdVal").Value & "") < 0 Then ProdCsgRs.Fields("CustOrdVal").Value = 0
                                            UpdateRec(ProdCsgRs)
                                        End If
                                    End If

                                    StkTranRs.Seek("=", Trim(StkRs.Fields("ID").Value & ""))
                                    If StkTranRs.NoMatch = False Then
                                        EditRec(StkTranRs)
                                        StkTranRs.Fields("SubTotal").Value = Val(StkTranRs.Fields("SubTotal").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & ""))
                                        StkTranRs.Fields("SalesTax").Value = Val(StkTranRs.Fields("SalesTax").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                        StkTranRs.Fields("GST").Value = Val(StkTranRs.Fields("GST").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                        StkTranRs.Fields("Total").Value = Val(StkTranRs.Fields("Total").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & "")) - Val(StkRs.Fields("SalesTax").Value & "")
                                        UpdateRec(StkTranRs)
                                    End If

                                    ' COInv is matched on PackSlip, where SOInv uses OrderNo.
                                    CoInvRs.Seek("=", StkRs.Fields("Reference").Value, StkRs.Fields("PackSlip").Value, StkRs.Fields("Part").Value)
                                    If CoInvRs.NoMatch = False Then
                                        EditRec(CoInvRs)
                                        CoInvRs.Fields("Status").Value = "DEL"
                                        UpdateRec(CoInvRs)
                                    End If

                                End If
                            End If
                        End If

                        ' Quote line: only the header totals are reduced; quotes carry no product
                        ' order quantities.
                        If StkRs.Fields("TrnType").Value = "QT" Then
                            StkTranRs.Seek("=", Trim(StkRs.Fields("ID").Value & ""))
                            If StkTranRs.NoMatch = False Then
                                EditRec(StkTranRs)
                                StkTranRs.Fields("SubTotal").Value = Val(StkTranRs.Fields("SubTotal").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & ""))
                                StkTranRs.Fields("SalesTax").Value = Val(StkTranRs.Fields("SalesTax").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                StkTranRs.Fields("GST").Value = Val(StkTranRs.Fields("GST").Value & "") - (Val(StkRs.Fields("SalesTax").Value & ""))
                                StkTranRs.Fields("Total").Value = Val(StkTranRs.Fields("Total").Value & "") - (Val(StkRs.Fields("PreTaxPrice").Value & "") * Val(StkRs.Fields("Ord").Value & "")) - Val(StkRs.Fields("SalesTax").Value & "")
                                UpdateRec(StkTranRs)
                            End If
                        End If

                        ' Runs last, after the adjustments have read the line's fields; deleting
                        ' earlier would leave StkRs without a current record.
                        If DeleteIt = True Then DeleteRec(StkRs)

                    End If
                End If
            Next


            ' No transaction wraps the loop, so lines processed before an exception keep their
            ' changes. The error path only hands both databases to PBS.CloseAll.
            InfoRs.Close()
            ProdRs.Close()
            ProdCsgRs.Close()
            StkTranRs.Close()
            StkRs.Close()
            CoInvRs.Close()
            SoInvRs.Close()

            DB1.Close()
            DB2.Close()

            Return "Success"

        Catch ex As Exception
            PBS.CloseAll(DB1, DB2)
            Return "!" & ex.Message
        End Try
    End Function
End Class
