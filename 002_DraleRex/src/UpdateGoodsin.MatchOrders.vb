Imports System.Web.Mail
Imports System.Web.UI
Imports DAO
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Convert
Imports System.Data.Odbc
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class UpdateGoodsin

    ''' <summary>
    ''' Posts manual-kit usage for each received line. For a line whose Part has rows in Kit and
    ''' exists in Product, each component's stock and usage figures are reduced or raised by KitQty
    ''' times the supplied quantity, and a KM stock transaction is written. The kit's own cost is
    ''' then set from the summed component costs. Each statement goes out through its own writeD
    ''' call, so a failure part way leaves the earlier changes in place.
    ''' </summary>
    Private Function UpdateKitsSQLOLD() As Boolean
        Try
            Dim Kit As String  'Manual Kit 
            Dim KitQty As Single
            Dim Part As String  'Part
            Dim PartQty As Single
            Dim InStkQty As Single
            Dim NewQty As Single
            Dim KitCost As Double
            Dim KitLoc As String
            Dim KitCost1 As Double
            Dim OldInStk As Single
            Dim OldAveCost As Double
            Dim PartCost As Double
            Dim flag As Integer
            Dim SuppQty As Single


            KitCost = 0
            ' Element 0 of stkO is skipped, as in the other loops over it. KitCost is reset for
            ' every line so each kit's cost is summed only from its own components.
            For j = 1 To stkO.Length - 1
                KitCost = 0
                ' The consignment area whose stock is reduced. An empty CsgnList skips the
                ' ProdCsgn and area steps below even when CsgnYN is set.
                KitLoc = CsgnList
                ' Quotes are doubled so the code can be placed inside the SQL literals below.
                ' Calls that need the raw code read it again from stkO.
                Kit = Trim(getO(stkO, j, "Part")).Replace("'", "''")
                SuppQty = Val(getO(stkO, j, "Supp"))
                ' Compares as strings: an empty code sorts below twenty spaces and is skipped,
                ' while a code such as "A" sorts above it. Lines with a supplied quantity of 0 are
                ' skipped as well.
                If Trim(Kit) > Space(20) And SuppQty <> 0 Then
                    Dim ds As DataSet = New DataSet
                    ds = getD("Select * from Kit where KitCode ='" + Kit + "'")
                    If ds.Tables(0).Rows.Count > 0 Then
                        Dim ds1 As DataSet = New DataSet
                        ' The kit must also exist in Product. Otherwise neither its components nor
                        ' the kit itself are touched.
                        ds1 = getD("Select Part,KitManual,InStkQty,ZeroStock,AveCost,Location from Product where Part ='" + Kit + "'")
                        If ds1.Tables(0).Rows.Count > 0 Then
                            If SuppQty <> 0 Then
                                If ds.Tables(0).Rows.Count > 0 Then
                                    For i = 0 To ds.Tables(0).Rows.Count - 1
                                        ' flag is set to 1 before each use, so every quantity
                                        ' multiplied by it keeps its value.
                                        flag = 1
                                        Part = Trim(ds.Tables(0).Rows(i)("KitPart") & "")
                                        KitQty = Val(ds.Tables(0).Rows(i)("KitQty") & "")

                                        Dim ds2 As DataSet = New DataSet
                                        ' Unlike Kit, Part is placed in these statements as read
                                        ' from the Kit table, with no quote doubling.
                                        ds2 = getD("Select Part, InStkQty, ZeroStock, AveCost, Location from Product where  Part ='" + Part + "'")
                                        If ds2.Tables(0).Rows.Count > 0 And Part > Space(20) Then
                                            PartQty = Val(ds2.Tables(0).Rows(0)("InStkQty") & "")

                                            OldInStk = 0
                                            If ds2.Tables(0).Rows(0)("ZeroStock") = False Or ds2.Tables(0).Rows(0)("ZeroStock") = True Then
                                                s = "Update Product Set"
                                                ' For example, KitQty 3 and SuppQty 2 add 6 to month
                                                ' and year usage and take 6 from stock.
                                                s = s + " UseQtyMtd = UseQtyMtd + " & KitQty * SuppQty * flag
                                                s = s + ",UseQtyYtd = UseQtyYtd + " & KitQty * SuppQty * flag
                                                ' When SalesIncludeUsage is set, the same quantity
                                                ' is also counted as sales.
                                                If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                                                    s = s + ",SalQtyMtd = SalQtyMtd + " & KitQty * SuppQty * flag
                                                    s = s + ",SalQtyYtd = SalQtyYtd + " & KitQty * SuppQty * flag
                                                End If

                                                OldInStk = Val(ds2.Tables(0).Rows(0)("InstkQty") & "")
                                                ' With consignment on, the component is first
                                                ' reduced in its ProdCsgn row for the kit's area.
                                                ' The row is created when it is missing so the
                                                ' update that follows has a row to change.
                                                If CsgnYN = True And KitLoc <> "" Then
                                                    Dim ds3 As DataSet = New DataSet
                                                    ds3 = getD("Select Part, InStkQty, Location from ProdCsgn where Part ='" + Part + "' and Area ='" + KitLoc + "'")
                                                    If ds3.Tables(0).Rows.Count = 0 Then
                                                        writeD("Insert Into ProdCsgn (Part, Area) Values ('" + Part + "','" + KitLoc + "')")
                                                    End If

                                                    c = "Update ProdCsgn Set"
                                                    c = c + " UseQtyMtd= UseQtyMtd + " & KitQty * SuppQty * flag
                                                    c = c + ",UseQtyYtd= UseQtyYtd + " & KitQty * SuppQty * flag
                                                    If BusinfoDS.Tables(0).Rows(0)("SalesIncludeUsage") = True Then
                                                        c = c + ",SalQtyMtd= SalQtyMtd + " & KitQty * SuppQty * flag
                                                        c = c + ",SalQtyYtd= SalQtyYtd + " & KitQty * SuppQty * flag
                                                    End If
                                                    c = c + ",InStkQty = InStkQty - " & KitQty * SuppQty * flag
                                                    ' In SQL Server each SET expression reads the row as
                                                    ' it was before the statement. This value therefore
                                                    ' uses the InStkQty from before the subtraction on
                                                    ' the line above.
                                                    c += ",InStkVal = InStkQty * AveCost"
                                                    ' When SyncLocationQty is set, Location values below
                                                    ' '0' in string order are replaced with 'TBA' for
                                                    ' the component, both in Product and in the CsgnFrom
                                                    ' area row.
                                                    If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                        If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                            writeD("Update ProdCsgn Set Location = 'TBA' where Part ='" + Part + "' and Area ='" + CsgnFrom + "' and Location<'0'")
                                                            writeD("Update Product Set Location = 'TBA' where Part ='" + Part + "' and Location<'0'")
                                                            If KitLoc = CsgnWH Then
                                                            Else
                                                            End If
                                                        End If
                                                    End If
                                                    c = c + " where Part ='" + Part + "' and Area ='" + KitLoc + "'"
                                                    writeD(c)
                                                    ' getInStkQtySQL is called only after the ProdCsgn
                                                    ' update has been written. Its result goes into the
                                                    ' Product statement as a fixed number, not as a
                                                    ' column expression.
                                                    s = s + ",InStkQty = " & getInStkQtySQL(Part, "ALL", CsgnYN)
                                                Else
                                                    If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                        writeD("Update Product Set Location = 'TBA' where Part ='" + Part + "' and Location<'0'")
                                                    End If

                                                    ' Without consignment, Product stock is reduced
                                                    ' directly by the same quantity.
                                                    s = s + ",InStkQty = InStkQty - " & KitQty * SuppQty * flag
                                                End If

                                                s = s + ",InstkVal=InStkQty * AveCost"
                                                If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                                                    s = s + ",Active = 1"
                                                End If

                                                ' Cost of one kit's worth of this component, from
                                                ' its current AveCost. For example, AveCost 4.5 and
                                                ' KitQty 2 add 9 to KitCost.
                                                PartCost = Val(ds2.Tables(0).Rows(0)("AveCost") & "") * KitQty
                                                KitCost = KitCost + PartCost
                                                PartQty = Val(ds2.Tables(0).Rows(0)("InStkQty") & "")
                                                s = s + " where Part ='" + Part + "'"
                                                writeD(s)
                                            End If

                                            ' The monthly graph steps sit outside the Product
                                            ' check above. They run for every kit row and use the
                                            ' month and year of DueDateDT.
                                            Mth = Month(DueDateDT)
                                            Yr = Year(DueDateDT)
                                            Dim rsG As DataSet = New DataSet
                                            ' A ProdGrph row for the part, year and month is
                                            ' created when missing so the increment below always
                                            ' has a row to change.
                                            rsG = getD("Select Part from ProdGrph where Part ='" + Part + "' and Year =" & Yr & " and Month=" & Mth)
                                            If rsG.Tables(0).Rows.Count = 0 Then
                                                writeD("Insert Into ProdGrph (Part, Year, Month) Values ('" + Part + "'," & Yr & "," & Mth & ")")

                                            End If

                                            s = "Update ProdGrph Set "
                                            s = s + "UsageQty = UsageQty + " & KitQty * SuppQty * flag
                                            s = s + " where Part ='" + Part + "' and Year =" & Yr & " and Month=" & Mth
                                            writeD(s)

                                            'Do same for CsgnGrph
                                            If CsgnYN = True Then
                                                ' Same create-then-increment pattern per area, keyed
                                                ' also by KitLoc.
                                                Dim rsCG As DataSet = New DataSet
                                                rsCG = getD("Select Part from CsgnGrph where Part ='" + Part + "' and Area ='" + KitLoc + "' and  Year =" & Yr & " and Month=" & Mth)
                                                If rsCG.Tables(0).Rows.Count = 0 Then
                                                    writeD("Insert Into CsgnGrph (Part,Area,Year,Month) Values ('" + Part + "','" + KitLoc + "'," & Yr & "," & Mth & ")")
                                                End If
                                                s = "Update CsgnGrph Set "
                                                s = s + "UsageQty = UsageQty + " & KitQty * SuppQty * flag
                                                s = s + " where Part ='" + Part + "' and Area ='" + KitLoc + "' and  Year =" & Yr & " and Month=" & Mth
                                                writeD(s)
                                            End If

                                            ' The KM transaction is written unless SupressKitTrn
                                            ' is set.
                                            If PbsinfoDS.Tables(0).Rows(0)("SupressKitTrn") = False Then
                                                s = "Insert Into Stktrans (ID,Reference,OrderNo,InvNo,DueDate,TrnType,Part"
                                                s = s + ",Supp,Cost,InStkQty,WHQty,FromArea,ToArea,BatchNo)"
                                                s = s + " Values ("
                                                ' The ID is "KM" followed by the invoice number from
                                                ' the first pbsO entry. The same number also fills
                                                ' InvNo.
                                                s = s + "'KM" + Trim(getO(pbsO, 1, "InvNo")) + "'"
                                                s = s + ",'" + Trim(getO(pbsO, 1, "SuppCode")) + "'"
                                                s = s + ",'" + Trim(getO(pbsO, 1, "OrderNumber")) + "'"
                                                s = s + ",'" + Trim(getO(pbsO, 1, "InvNo")) + "'"
                                                ' Formatted with the current culture's month
                                                ' abbreviation, so the text depends on the machine's
                                                ' culture settings.
                                                s = s + ",'" & DueDateDT.ToString("dd/MMM/yyyy") & "'"
                                                s = s + ",'KM'"
                                                s = s + ",'" & Part & "'"
                                                ' The quantity is negative because the component
                                                ' leaves stock to make up the kit.
                                                s = s + "," & -KitQty * SuppQty * flag
                                                s = s + "," & PartCost
                                                ' Both stock figures are read after the Product and
                                                ' ProdCsgn updates above were written, so they show
                                                ' the quantities after this use.
                                                s = s + "," & getInStkQtySQL(Part, "ALL", CsgnYN)
                                                s = s + "," & getInStkQtySQL(Part, KitLoc, CsgnYN)
                                                ' FromArea is filled only when InfoDS marks
                                                ' consignment on. ToArea is always empty.
                                                If InfoDS.Tables(0).Rows(0)("CsgnYN") = True Then
                                                    s = s + ",'" + Trim(CsgnList) + "'"
                                                    s = s + ",''"
                                                Else
                                                    s = s + ",''"
                                                    s = s + ",''"
                                                End If
                                                ' Links the transaction to the batch number taken
                                                ' for this receipt.
                                                s = s + "," & recBatchNo
                                                s = s + ")"
                                                writeD(s)
                                            End If
                                        End If

                                    Next
                                End If

                                'Now work on the Part
                                flag = 1
                                If ds1.Tables(0).Rows.Count > 0 Then

                                    ' The kit itself is updated only when ZeroStock is False.
                                    InStkQty = Val(ds1.Tables(0).Rows(0)("InStkQty") & "")
                                    If ds1.Tables(0).Rows(0)("ZeroStock") = False Then
                                        OldAveCost = Val(ds1.Tables(0).Rows(0)("AveCost") & "")
                                        OldInStk = Val(ds1.Tables(0).Rows(0)("InStkQty") & "")
                                        ' New quantity after receiving SuppQty kits, used only to
                                        ' choose and compute the average cost.
                                        NewQty = OldInStk + SuppQty * flag
                                        KitCost1 = KitCost
                                        s = "Update Product Set"
                                        ' With POS set, CurrCost is also set to the summed
                                        ' component cost. LastCost is set either way.
                                        If PbsinfoDS.Tables(0).Rows(0)("POS") = True Then
                                            s = s + " CurrCost = " & KitCost
                                            s = s + ",LastCost = " & KitCost
                                        Else
                                            s = s + " LastCost = " & KitCost
                                        End If
                                        ' Weighted average cost. For example, OldInStk 4 at 10
                                        ' plus 2 kits at 13 gives (40 + 26) / 6 = 11. With no
                                        ' prior cost, at most one in stock, or fewer than one
                                        ' after receipt, AveCost becomes KitCost.
                                        If OldAveCost = 0 Or OldInStk <= 1 Or NewQty < 1 Then
                                            s = s + ",AveCost = " & KitCost
                                        Else
                                            s = s + ",AveCost = " & (OldInStk * OldAveCost + SuppQty * flag * KitCost) / NewQty
                                        End If
                                        s = s + ",InStkVal = InStkQty * AveCost"
                                        'For Consignment system find out Location and review InStkVal
                                        If CsgnYN = True And KitLoc <> "" Then
                                            ' If the kit has no ProdCsgn row for the area, one is
                                            ' inserted and read again, so Rows(0) below exists.
                                            Dim ds1a As DataSet = New DataSet
                                            ds1a = getD("Select Part, InStkQty, Location, AveCost from ProdCsgn where Part ='" + Kit + "' and Area ='" + KitLoc + "'")
                                            If ds1a.Tables(0).Rows.Count = 0 Then
                                                writeD("Insert Into ProdCsgn (Part, Area) Values ('" + Kit + "','" + KitLoc + "')")
                                                ds1a = getD("Select Part, InStkQty, Location, AveCost from ProdCsgn where Part ='" + Kit + "' and Area ='" + KitLoc + "'")
                                            End If
                                            c = "Update ProdCsgn Set"

                                            ' The area row has its own average, found the same way
                                            ' from the area's stock and cost.
                                            Dim CsgnAveCost As Double = Val(ds1a.Tables(0).Rows(0)("AveCost") & "")
                                            Dim CsgnInStk As Double = Val(ds1a.Tables(0).Rows(0)("InStkQty") & "")
                                            Dim CsgnNewQty As Double = CsgnInStk + SuppQty * flag
                                            KitCost1 = KitCost
                                            If PbsinfoDS.Tables(0).Rows(0)("POS") = True Then
                                                c = c + " CurrCost = " & KitCost
                                                c = c + ",LastCost = " & KitCost
                                            Else
                                                c = c + " LastCost = " & KitCost
                                            End If
                                            If CsgnAveCost = 0 Or CsgnInStk <= 1 Or CsgnNewQty < 1 Then
                                                c = c + ",AveCost = " & KitCost
                                            Else
                                                c = c + ",AveCost = " & (CsgnInStk * CsgnAveCost + SuppQty * flag * KitCost) / CsgnNewQty

                                            End If


                                            c = c + ",InStkVal = InStkQty * AveCost"
                                            If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                    writeD("Update ProdCsgn Set Location = 'TBA' where Part ='" + Kit + "' and Area ='" + CsgnFrom + "' and Location<'0'")
                                                    writeD("Update Product Set Location = 'TBA' where Part ='" + Kit + "' and Location<'0'")
                                                    If KitLoc = CsgnWH Then
                                                    Else
                                                    End If
                                                End If
                                            End If

                                            c = c + " where Part ='" + Kit + "' and Area ='" + KitLoc + "'"
                                            writeD(c)
                                            ' The kit's Product stock is set from getInStkQtySQL
                                            ' after the ProdCsgn update, using the raw part code
                                            ' from stkO. Without consignment, the kit's Product
                                            ' InStkQty is not changed by this statement.
                                            s = s + ",InStkQty = " & getInStkQtySQL(Trim(getO(stkO, j, "Part")), "ALL", CsgnYN)
                                        Else
                                            If BusinfoDS.Tables(0).Rows(0)("SyncLocationQty") = True Then
                                                writeD("Update Product Set Location = 'TBA' where Part ='" + Kit + "' and Location<'0'")
                                            End If
                                        End If
                                        If PbsinfoDS.Tables(0).Rows(0)("ActivePartsOnly") = True Then
                                            s = s + ",Active = 1 "
                                        End If
                                        OldAveCost = Val(ds1.Tables(0).Rows(0)("AveCost") & "")
                                        InStkQty = Val(ds1.Tables(0).Rows(0)("InStkQty") & "")
                                        s = s + " where Part ='" + Kit + "'"
                                        writeD(s)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            ' Only the message is kept. Statements already written stay in place.
            errorMessage = ex.Message : Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the next receipt batch number. It is stored back only when UpdateCounter is -1; any
    ''' other value only reads ahead. Any non-empty CsgnList with CsgnInvoiceNumbers set uses a
    ''' per-area counter; otherwise the counter comes from Info.
    ''' </summary>
    Public Function NextBatchNoDAO(UpdateCounter As Integer) As Long
        '****************************************************
        'CREATES NEXT BATCH NO
        '****************************************************
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' Seek needs the "Area" index that OpenRecordsets sets on csgnareaset.
            csgnareaset.Seek("=", CsgnList)
            If csgnareaset.NoMatch = False Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                ' For example, a stored Batchno of 41 gives 42. With -1, the 42 is written back so
                ' the next call gives 43.
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If
            Else
                ' An area that is not found gives batch number 0, and nothing is written.
                recBatchNo = 0
            End If
        Else
            ' A missing Recbatchno is read as 0 through the & "" and Val, so the first number is
            ' 1.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                UpdateRec(Infoset)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Works like NextBatchNoDAO, but runs SQL statements through getD and writeD. recBatchNo is
    ''' also set as a side effect.
    ''' </summary>
    Public Function NextBatchNoSQL(UpdateCounter As Integer) As Long
        '****************************************************
        'CREATES NEXT BATCH NO
        '****************************************************
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
            Dim ds As DataSet = New DataSet
            ' The area must exist. Otherwise the result is 0 and no counter changes.
            If getD("Select * from CsgnArea where Area = '" + CsgnList + "'").Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    ' OUTPUT inserted.BatchNo returns the value after the increment from the same
                    ' UPDATE, so no separate read is needed.
                    recBatchNo = Val(getD("Update CsgnArea set BatchNo=BatchNo + 1 output inserted.BatchNo where Area = '" + CsgnList + "'").Tables(0).Rows(0)("BatchNo"))
                Else
                    ' Read-ahead only: the stored number plus one, with nothing written. A later
                    ' call with -1 can return a different number if the counter has moved in
                    ' between.
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" + CsgnList + "'").Tables(0).Rows(0)("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                ' The UPDATE has no WHERE, so every Info row is incremented. The value is taken
                ' from the first returned row.
                recBatchNo = Val(getD("Update Info set RecBatchNo=RecBatchNo + 1 output inserted.RecBatchNo").Tables(0).Rows(0)("RecBatchNo"))
                ' LastPostingUID moves forward only when a batch number is taken from Info, not
                ' for area counters or read-ahead.
                writeD("Update Info set LastPostingUID=LastPostingUID + 1")
            Else
                ' Read-ahead from Info, as for the area branch.
                recBatchNo = Val(getD("Select RecBatchNo from Info").Tables(0).Rows(0)("RecBatchNo")) + 1
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Links received lines to order stock rows by writing each matching row's UID into stkO. A UID
    ''' of "0" marks a line with no match.
    ''' </summary>
    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Try
            Dim SQL As String
            Dim i As Integer
            ''NO SATISFIES SO ID WITHOUT A UID
            Dim rs As Recordset


            ' All lines start unmatched so that earlier values do not block or skip matches.
            For i = 1 To stkO.Length - 1
                putO(stkO, i, "UID", "0")
            Next
            ' A retry of an accumulated docket ("R" with DelDkt 2) reads the earlier GI batch
            ' rows. These come from PBO.MDB or PBS.MDB through the Jet IN clause, as chosen by
            ' trn999DB.
            If Recall = "R" And Val(getO(pbsO, 1, "DelDkt")) = 2 Then 'Re-try
                SQL = "SELECT * FROM stktrans in " & trn999DB & " WHERE ID = 'GI" & Trim(getO(pbsO, 1, "RecBatchNo")) & "' order by lne asc"
                rs = Pbsdb.OpenRecordset(SQL)
            ElseIf Recall = "E" Then
                ' Recall "E" matches against the SO rows of the given order number in PBO.
                SQL = "SELECT * FROM stktrans WHERE ID = 'SO" & Trim(getO(pbsO, 1, "OrderNo")) & "' order by lne asc"
                rs = Pbodb.OpenRecordset(SQL)
            Else
                ' SO ::=
                ' Reduce Supplier Quantity on order.
                ' The purchase order cannot be written until after 
                ' update of inventory 
                If Pbsinfoset.Fields("GIReduceSO").Value = False Then
                    ' With GIReduceSO off, only the named order is used, and an order number of 0
                    ' or blank leaves all lines unmatched and returns True.
                    If Val(Trim(getO(pbsO, 1, "OrderNo"))) > 0 Then
                        SQL = "SELECT * FROM stktrans WHERE ID = 'SO" & Trim(getO(pbsO, 1, "OrderNo")) & "'"

                    Else
                        Return True
                    End If
                Else
                    ' With GIReduceSO on, every SO row for this supplier is a candidate; * is the
                    ' Jet wildcard for Like.
                    SQL = "SELECT * FROM stktrans WHERE ID Like " & " 'SO*' and Reference = '" & SupplierCode & "'"
                End If
                rs = Pbodb.OpenRecordset(SQL)
            End If
            ' Each stock row is given to the first stkO line with the same StoredPart that is
            ' still unmatched. Exit For stops one row from filling two lines. For example, two
            ' lines for part X and two order rows for X get the first and second UIDs in turn.
            ' Rows with no free line are passed over.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While Not rs.EOF
                    For j = 1 To stkO.Length - 1
                        If Trim(getO(stkO, j, "StoredPart")) = Trim(rs.Fields("Part").Value & "") _
                            And Val(getO(stkO, j, "UID")) = 0 Then
                            ' The UID goes through Val, so a missing value is stored as "0" and
                            ' the line counts as unmatched.
                            putO(stkO, j, "UID", Trim(CStr(Val(rs.Fields("UID").Value & ""))))
                            'cant just reduce stkO Qty - may be more than one record in the order for an item
                            'could be more that one supplier code in order for same part
                            'cant EXIT SUB - may be more than one record in the order for an item
                            Exit For
                        End If
                    Next
                    rs.MoveNext()
                End While
            End If
            rs.Close()
            MatchOrdersDAO = True
        Catch ex As Exception
            errorMessage = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Same matching as MatchOrdersDAO, but the stock rows come only from the given ID, ordered by
    ''' line number.
    ''' </summary>
    Public Function MatchOrdersSQL(ByVal ID As String) As Boolean
        Try
            Dim SQL As String
            Dim i As Integer
            Dim j As Integer
            ''NO SATISFIES SO ID WITHOUT A UID
            Dim ds1 As DataSet = New DataSet

            For j = 1 To stkO.Length - 1
                putO(stkO, j, "UID", "0")
            Next
            ' ID is placed in the statement as given, with no quote doubling.
            SQL = "SELECT * FROM stktrans WHERE ID = '" & ID & "' order by lne asc"
            ds1 = getD(SQL)
            If ds1.Tables(0).Rows.Count > 0 Then
                For i = 0 To ds1.Tables(0).Rows.Count - 1
                    For j = 1 To stkO.Length - 1
                        ' As in the DAO version, the first unmatched line with the same StoredPart
                        ' takes each row's UID.
                        If Trim(getO(stkO, j, "StoredPart")) = Trim(ds1.Tables(0).Rows(i)("Part")) _
                            And Val(getO(stkO, j, "UID")) = 0 Then
                            putO(stkO, j, "UID", CStr(Val(ds1.Tables(0).Rows(i)("UID"))))
                            'cant just reduce stkO Qty - may be more than one record in the order for an item
                            'could be more that one supplier code in order for same part
                            'cant EXIT SUB - may be more than one record in the order for an item
                            Exit For
                        End If
                    Next
                Next
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message : Return False
        End Try
    End Function

End Class
