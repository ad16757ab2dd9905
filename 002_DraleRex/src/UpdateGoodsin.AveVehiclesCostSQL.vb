' Two stock-maintenance routines of UpdateGoodsin. AveVehiclesCostSQL finds the vehicle tied to a
' part, then gathers every vehicle of the same make and model whose product holds exactly one
' unit, and sets each of those products' AveCost to their mean cost. DeleteBackOrdersDAO walks the
' current order's "SO" stock transactions through DAO recordsets: it zeroes their ordered
' quantities, takes those quantities back off the product's and, if consignment is on, the
' consignment supplier-order totals, then clears layby links on BO/CO and JC transactions. Both
' report failure by returning False with errorMessage set, and rely on shared members such as PBS,
' Pbodb, Prodset, CsgnSet and pbsO being ready beforehand.
Imports System
Imports System.Web.HttpContext
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System.Net.Mail
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WorksheetExtensions
Imports System.data.sqlclient
Imports System.Data.OleDb


Partial Public Class UpdateGoodsin


    Private Function AveVehiclesCostSQL(ByVal Part As String) As Boolean ' Check if Part has vehicles Aprove sets Average Cost to all vehiles sharing the make model
        Try
            Dim VehicleSet As New DataSet, Sqlstring As String
            ' Single quotes in the part are doubled so the value stays inside the SQL literal.
            Sqlstring = "Select * from Vehicle where StockID ='" & Replace(Part, "'", "''") & "'"
            VehicleSet = PBS.getD(Sqlstring)
            If VehicleSet.Tables(0).Rows.Count > 0 Then
                Dim Make As String = Trim(VehicleSet.Tables(0).Rows(0)("Make") & ""), Model As String = Trim(VehicleSet.Tables(0).Rows(0)("Model") & "")
                Dim TotCost As Double = 0.0, TotInStockAndRego As Integer = 0
                ' Both make and model must be non-blank after trimming, otherwise no grouping is
                ' attempted and the function still returns True.
                If Make > "" And Model > "" Then
                    Dim VehicleSet1 As New DataSet
                    ' StockID > '0' is a string comparison, so vehicles with an empty StockID are
                    ' left out of the group.
                    Sqlstring = "Select * from Vehicle where Make='" & Replace(Make, "'", "''") & "' and Model='" & Replace(Model, "'", "''") & "' and StockID >'0' Order By Rego"
                    VehicleSet1 = PBS.getD(Sqlstring)
                    If VehicleSet1.Tables(0).Rows.Count > 0 Then
                        For x As Integer = 0 To VehicleSet1.Tables(0).Rows.Count - 1
                            Dim PartSet As New DataSet
                            PartSet = PBS.getD("Select Part, INstkQty, AveCost from Product where Part='" & Replace(Trim(VehicleSet1.Tables(0).Rows(x)("StockID") & ""), "'", "''") & "'")
                            If PartSet.Tables(0).Rows.Count > 0 Then
                                ' Only products with exactly one unit in stock count, so AveCost
                                ' times InStkQty here equals AveCost.
                                If Val(PartSet.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                    TotCost += (Val(PartSet.Tables(0).Rows(0)("AveCost") & "") * Val(PartSet.Tables(0).Rows(0)("InStkQty") & ""))
                                    TotInStockAndRego += 1
                                End If
                            End If
                        Next
                        ' At least two qualifying vehicles are needed, so a lone vehicle keeps its
                        ' own cost. For example, costs of 1000, 1200 and 1400 give TotCost 3600
                        ' over 3, and each product becomes 1200.
                        If TotCost > 0 And TotInStockAndRego > 1 Then
                            For x As Integer = 0 To VehicleSet1.Tables(0).Rows.Count - 1
                                Dim PartSet As New DataSet
                                ' Products are read again with the same filter, so the rows
                                ' updated are the ones that were averaged.
                                PartSet = PBS.getD("Select Part, InStkQty, AveCost from Product where Part='" & Replace(Trim(VehicleSet1.Tables(0).Rows(x)("StockID") & ""), "'", "''") & "'")
                                If PartSet.Tables(0).Rows.Count > 0 Then
                                    If Val(PartSet.Tables(0).Rows(0)("InStkQty") & "") = 1 Then
                                        ' The Double average is turned into text by default
                                        ' conversion and placed straight into the UPDATE
                                        ' statement.
                                        writeD("Update Product Set AveCost = " & TotCost / TotInStockAndRego & " where Part='" & Replace(Trim(VehicleSet1.Tables(0).Rows(x)("StockID") & ""), "'", "''") & "'")
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            ' True also covers the cases where no vehicle, make/model or qualifying group was
            ' found.
            Return True
        Catch ex As Exception
            ' The caller reads errorMessage to learn why False came back.
            errorMessage = ex.Message
            Return False
        End Try
    End Function



    Private Function DeleteBackOrdersDAO() As Boolean
        Dim rsODBC As DAO.Recordset = Nothing
        Try
            ' When BackOrders is 1, back orders are kept and nothing is touched.
            If BackOrders = 1 Then
                Return True
            End If
            Dim Nett As Single, CsgnList1 As String = CsgnList
            ' Nothing is done unless the order number is numeric and above zero, and that case
            ' still returns True.
            If Val(getO(pbsO, 1, "OrderNo")) > 0 Then
                ' Sales-order transactions use "SO" plus the order number as ID, and only lines
                ' with something still on order are taken.
                Dim sql As String = "SELECT * FROM stktrans WHERE ID = '" & "SO" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "' and Ord > 0 "
                rsODBC = Pbodb.OpenRecordset(sql)
                If rsODBC.RecordCount > 0 Then
                    rsODBC.MoveFirst()
                    Do While rsODBC.EOF = False
                        ' The ordered quantity is saved before the field is zeroed below, because
                        ' the product totals need it.
                        Nett = CSng(Val(rsODBC.Fields("Ord").Value & ""))
                        ' EditRec must precede field changes and UpdateRec commits them; either
                        ' failing aborts the whole routine.
                        If EditRec(rsODBC) = False Then
                            Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                        End If
                        rsODBC.Fields("Ord").Value = 0
                        rsODBC.Fields("Nett").Value = 0
                        rsODBC.Fields("Supp").Value = 0
                        If UpdateRec(rsODBC) = False Then
                            Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                        End If
                        Prodset.Seek("=", rsODBC.Fields("Part").Value & "")
                        If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then
                                Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                            End If
                            ' Supplier-order value is recomputed from the reduced quantity, e.g.
                            ' qty 10, Nett 4, LastCost 2.5 gives qty 6 and value 15.
                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - Nett
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                            If UpdateRec(Prodset) = False Then
                                Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                            End If
                        End If
                        If CsgnYN = True Then
                            ' Consignment records are located by part together with the
                            ' consignment list copied into CsgnList1.
                            CsgnSet.Seek("=", rsODBC.Fields("Part").Value & "", CsgnList1)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                                End If
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Nett
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                                If UpdateRec(CsgnSet) = False Then
                                    Throw New System.Exception("Error-DeleteBackOrders " & "" & errorMessage)
                                End If
                            End If
                        End If
                        rsODBC.MoveNext()
                    Loop
                End If
                ' The recordset is closed and cleared here, so the error handler will not close it
                ' a second time.
                rsODBC.Close()
                rsODBC = Nothing
                Dim Sqlstring As String = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                ' The * wildcard in these LIKE patterns is Jet/Access syntax.
                Sqlstring = Sqlstring & " where (id" & " like " & "'BO*' or id like 'CO*')"
                Sqlstring = Sqlstring & " and LaybyOrd" & "= '" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
                Sqlstring = Sqlstring & " and LaybyRef" & "= '" & Replace(Trim(getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                Sqlstring = Sqlstring & " and Status" & " = " & "'O*' "
                Pbodb.Execute(Sqlstring)
                Sqlstring = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                Sqlstring = Sqlstring & " where id" & " like " & "'JC*'"
                Sqlstring = Sqlstring & " and LaybyOrd" & "= '" & Replace(Trim(getO(pbsO, 1, "OrderNo")), "'", "''") & "'"
                Sqlstring = Sqlstring & " and LaybyRef" & "= '" & Replace(Trim(getO(pbsO, 1, "SuppCode")), "'", "''") & "'"
                Sqlstring = Sqlstring & " and Status" & " = " & "'O*' "
                ' Job-card links are cleared through Pbsdb, whereas the BO/CO update above goes
                ' through Pbodb.
                Pbsdb.Execute(Sqlstring)
                Return True
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            ' Only a recordset still open from the loop is closed before failure is reported.
            If rsODBC IsNot Nothing Then rsODBC.Close()
            Return False
        End Try
    End Function

End Class
