' Copies one source invoice's unmarked stock lines into the other company's files as a "TI"
' transaction, and takes the invoiced quantities out of that company's stock. Lines come from
' pbs.mdb, or from pbo.mdb when Activated999 is True. The method writes one Pbstrans header from
' the first line, one Stktrans row per line, and cuts InStkQty in Product and in ProdCsgn for the
' line's part and area. Each source line is then flagged InterCo, so a later call skips it. All
' work runs in a single DBEngine transaction: any failure rolls back, sets PBS.errorMessage and
' returns False, and all four databases are closed either way.
Partial Public Class UpdateInvoice

    'genererate reversal transaction for PO-TI
    Public Function generateIntercoTI(ByVal ID As String, ByVal fromFolder As String, ByVal ToFolder As String) As Boolean
        'derived in datasync from ops-ti
        Dim PBSDB As DAO.Database = DBEngine.OpenDatabase(fromFolder + "\" + "pbs.mdb")
        ' Each path is opened as plain text, so a folder "C:\A" gives "C:\A\pbs.mdb"; a trailing
        ' backslash on the folder would give a doubled separator.
        Dim PBODB As DAO.Database = DBEngine.OpenDatabase(fromFolder + "\" + "pbo.mdb")
        Dim PBSIntercoDB As DAO.Database = DBEngine.OpenDatabase(ToFolder + "\" + "pbs.mdb")
        Dim PBOIntercoDB As DAO.Database = DBEngine.OpenDatabase(ToFolder + "\" + "pbo.mdb")

        Dim stktrans As DAO.Recordset
        Dim stktransInterco As DAO.Recordset
        Dim pbstransInterco As DAO.Recordset

        Dim SQL As String
        Dim currentArea As String
        Dim currentPart As String
        Dim currentSupp As Single
        Dim supplierPart As DAO.Recordset
        Dim supplierPartToArea As DAO.Recordset

        Dim partQuantity As Single

        Try
            ' BeginTrans on DBEngine covers its default workspace, which holds all four databases
            ' opened above. The commit or rollback therefore applies to the source flags and the
            ' target rows together.
            DBEngine.BeginTrans()
            'derived from generateIED IED and IER in datasync.ied and ied.ier 
            SQL = "Select * from stktrans where id = " + "'" + Replace(ID, "'", "''") + "'" + " and interco=false"

            'IER takes information from top file, which should be pbo file
            'This is because we are using the orders in pbo to make our invoice, so should be at the time of invoice and not current
            If Activated999 = False Then
                ' The target recordsets open by table name, which makes them table-type. Index
                ' must be set before Seek or AddNew, and here each target table is given the index
                ' named UID.
                stktrans = PBSDB.OpenRecordset(SQL)
                pbstransInterco = PBSIntercoDB.OpenRecordset("Pbstrans")
                pbstransInterco.Index = "UID"
                stktransInterco = PBSIntercoDB.OpenRecordset("Stktrans")
                stktransInterco.Index = "UID"
            Else
                stktrans = PBODB.OpenRecordset(SQL)
                pbstransInterco = PBOIntercoDB.OpenRecordset("Pbstrans")
                pbstransInterco.Index = "UID"
                stktransInterco = PBOIntercoDB.OpenRecordset("Stktrans")
                stktransInterco.Index = "UID"
            End If
            ' Product and ProdCsgn always come from the target pbs.mdb, whichever source file is
            ' chosen above, so stock is never adjusted in the target pbo.mdb.
            supplierPart = PBSIntercoDB.OpenRecordset("Product")
            supplierPart.Index = "Part"
            supplierPartToArea = PBSIntercoDB.OpenRecordset("ProdCsgn")
            supplierPartToArea.Index = "Part"

            ' Counts lines read, so that the header is written only for the first line. Every line
            ' of one ID is taken to share the header values of that first line.
            Dim intercoRecordCounter As Integer = 0

            ' With no matching lines, nothing is written, the empty transaction is committed and
            ' the method still returns True. A second call for an ID already processed takes this
            ' path, because the filter keeps only rows with interco=false.
            If stktrans.RecordCount > 0 Then
                stktrans.MoveFirst()
                While stktrans.EOF <> True
                    intercoRecordCounter = intercoRecordCounter + 1
                    'go to interco and check pbstrans
                    If intercoRecordCounter = 1 Then
                        'add or edit pbstrans ?
                        If PBS.AddNewRec(pbstransInterco) = False Then
                            Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                        End If
                        ' The & operator turns a Null Invno into an empty string, so the ID
                        ' becomes just "TI" instead of raising an error; invoice 1234 gives
                        ' "TI1234". Header and lines share this ID.
                        pbstransInterco.Fields("ID").Value = "TI" & stktrans.Fields("Invno").Value
                        pbstransInterco.Fields("Trntype").Value = "TI"
                        pbstransInterco.Fields("DueDate").Value = stktrans.Fields("DueDate").Value
                        ' Reference fills both CustCode and BillTo. Each optional text field is
                        ' copied only when its trimmed value is not blank, so blank sources leave
                        ' the target's default in place.
                        If Trim(stktrans.Fields("Reference").Value & "") > "" Then
                            pbstransInterco.Fields("CustCode").Value = Trim(stktrans.Fields("Reference").Value & "")
                        End If
                        If Trim(stktrans.Fields("Reference").Value & "") > "" Then
                            pbstransInterco.Fields("BillTo").Value = Trim(stktrans.Fields("Reference").Value & "")
                        End If
                        If Trim(stktrans.Fields("InvNo").Value & "") > "" Then
                            pbstransInterco.Fields("InvNo").Value = Trim(stktrans.Fields("InvNo").Value & "")
                        End If
                        If Trim(stktrans.Fields("OrderNo").Value & "") > "" Then
                            pbstransInterco.Fields("OrderNo").Value = Trim(stktrans.Fields("OrderNo").Value & "")
                        End If
                        If Trim(stktrans.Fields("Salesman").Value & "") > "" Then
                            pbstransInterco.Fields("Salesman").Value = Trim(stktrans.Fields("Salesman").Value & "")
                        End If
                        If Trim(stktrans.Fields("FromArea").Value & "") > "" Then
                            pbstransInterco.Fields("Area").Value = Trim(stktrans.Fields("FromArea").Value & "")
                        End If
                        If Trim(stktrans.Fields("PackSlip").Value & "") > "" Then
                            pbstransInterco.Fields("PackSlip").Value = Trim(stktrans.Fields("PackSlip").Value & "")
                        End If

                        ' Each PBS helper reports failure by returning False. Every such failure
                        ' is raised as an exception so the Catch block rolls back the whole
                        ' transaction.
                        If PBS.UpdateRec(pbstransInterco) = False Then
                            Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                        End If
                    End If

                    ' These values are read again for each line and drive the stock step further
                    ' down. The area is the source FromArea, so stock is reduced at the area the
                    ' goods left.
                    currentPart = Trim(stktrans.Fields("Part").Value & "")
                    ' Val returns 0 for a Null or non-numeric Supp, so such a line leaves stock
                    ' quantities unchanged.
                    currentSupp = Val(stktrans.Fields("Supp").Value & "")
                    currentArea = Trim(stktrans.Fields("FromArea").Value & "")
                    partQuantity = 0

                    'update stktrans TI in interco
                    If PBS.AddNewRec(stktransInterco) = False Then
                        Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                    End If
                    stktransInterco.Fields("ID").Value = "TI" & stktrans.Fields("Invno").Value
                    stktransInterco.Fields("TrnType").Value = "TI"
                    stktransInterco.Fields("EnteredFrom").Value = "TI"
                    stktransInterco.Fields("DueDate").Value = stktrans.Fields("DueDate").Value
                    If Trim(stktrans.Fields("Reference").Value & "") > "" Then
                        stktransInterco.Fields("Reference").Value = Trim(stktrans.Fields("Reference").Value & "")
                    End If
                    If Trim(stktrans.Fields("PackSlip").Value & "") > "" Then
                        stktransInterco.Fields("PackSlip").Value = Trim(stktrans.Fields("PackSlip").Value & "")
                    End If
                    If Trim(stktrans.Fields("FromArea").Value & "") > "" Then
                        stktransInterco.Fields("FromArea").Value = Trim(stktrans.Fields("FromArea").Value & "")
                    End If
                    If Trim(stktrans.Fields("ToArea").Value & "") > "" Then
                        stktransInterco.Fields("ToArea").Value = Trim(stktrans.Fields("ToArea").Value & "")
                    End If
                    If Trim(stktrans.Fields("Part").Value & "") > "" Then
                        stktransInterco.Fields("Part").Value = Trim(stktrans.Fields("Part").Value & "")
                    End If
                    If Trim(stktrans.Fields("PartsLabour").Value & "") > "" Then
                        stktransInterco.Fields("PartsLabour").Value = Trim(stktrans.Fields("PartsLabour").Value & "")
                    End If
                    If Trim(stktrans.Fields("Desc").Value & "") > "" Then
                        stktransInterco.Fields("Desc").Value = Trim(stktrans.Fields("Desc").Value & "")
                    End If
                    If Trim(stktrans.Fields("InvNo").Value & "") > "" Then
                        stktransInterco.Fields("InvNo").Value = Trim(stktrans.Fields("InvNo").Value & "")
                    End If
                    If Trim(stktrans.Fields("Salesman").Value & "") > "" Then
                        stktransInterco.Fields("Salesman").Value = Trim(stktrans.Fields("Salesman").Value & "")
                    End If
                    If Trim(stktrans.Fields("Orderno").Value & "") > "" Then
                        stktransInterco.Fields("Orderno").Value = Trim(stktrans.Fields("Orderno").Value & "")
                    End If
                    ' Numeric fields are always written, because Val turns Null or blank text into
                    ' 0. Text fields are written only when non-blank.
                    stktransInterco.Fields("Ord").Value = Val(stktrans.Fields("Ord").Value & "")
                    stktransInterco.Fields("Supp").Value = Val(stktrans.Fields("Supp").Value & "")
                    stktransInterco.Fields("BkOrd").Value = Val(stktrans.Fields("BkOrd").Value & "")
                    stktransInterco.Fields("RefPrice").Value = Val(stktrans.Fields("RefPrice").Value & "")
                    stktransInterco.Fields("Price").Value = Val(stktrans.Fields("Price").Value & "")
                    ' Disc is copied as trimmed text, not passed through Val like the other
                    ' amounts, so its stored form is kept as it is.
                    If Trim(stktrans.Fields("Disc").Value & "") > "" Then
                        stktransInterco.Fields("Disc").Value = Trim(stktrans.Fields("Disc").Value & "")
                    End If
                    stktransInterco.Fields("TaxPerc").Value = Val(stktrans.Fields("TaxPerc").Value & "")
                    stktransInterco.Fields("Nett").Value = Val(stktrans.Fields("Nett").Value & "")
                    stktransInterco.Fields("PreTaxPrice").Value = Val(stktrans.Fields("PreTaxPrice").Value & "")
                    stktransInterco.Fields("TaxPrice").Value = Val(stktrans.Fields("TaxPrice").Value & "")
                    stktransInterco.Fields("GST").Value = Val(stktrans.Fields("GST").Value & "")
                    stktransInterco.Fields("SalesTax").Value = Val(stktrans.Fields("SalesTax").Value & "")
                    stktransInterco.Fields("Cost").Value = Val(stktrans.Fields("Cost").Value & "")
                    stktransInterco.Fields("Profit").Value = Val(stktrans.Fields("Profit").Value & "")
                    If Trim(stktrans.Fields("UserID").Value & "") > "" Then
                        stktransInterco.Fields("UserID").Value = Trim(stktrans.Fields("UserID").Value & "")
                    End If
                    stktransInterco.Fields("Lne").Value = Val(stktrans.Fields("Lne").Value & "")
                    stktransInterco.Fields("BatchNo").Value = Val(stktrans.Fields("BatchNo").Value & "")
                    If Trim(stktrans.Fields("DeptCode").Value & "") > "" Then
                        stktransInterco.Fields("DeptCode").Value = Trim(stktrans.Fields("DeptCode").Value & "")
                    End If
                    stktransInterco.Fields("Hour").Value = Val(stktrans.Fields("Hour").Value & "")
                    'adjust stock availability
                    'source supp
                    If currentPart > "." Then
                        ' An empty part fails the test above, so Seek runs only for a real part
                        ' code. When the part is not in Product, ProdCsgn is left untouched as
                        ' well.
                        supplierPart.Seek("=", currentPart)
                        If supplierPart.NoMatch = False Then
                            'update quantity in stock
                            If PBS.EditRec(supplierPart) = False Then
                                Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                            End If
                            ' The supplied quantity is subtracted, not set: with InStkQty 10 and
                            ' Supp 3 the product drops to 7, and partQuantity becomes 7.
                            supplierPart.Fields("InStkQty").Value = supplierPart.Fields("InStkQty").Value - currentSupp
                            ' partQuantity is reset for each line. When a part is skipped or
                            ' not found, the line gets 0.
                            partQuantity = Val(supplierPart.Fields("InStkQty").Value & "")
                            If PBS.UpdateRec(supplierPart) = False Then
                                Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                            End If

                            'update productcsgn
                            supplierPartToArea.Seek("=", currentPart, currentArea)
                            ' The Seek passes the part and then the area, so the index named Part
                            ' on ProdCsgn is keyed on those two fields in that order.
                            If supplierPartToArea.NoMatch = False Then
                                If PBS.EditRec(supplierPartToArea) = False Then
                                    Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                                End If
                            Else
                                ' A missing part-and-area row is created keyed on currentPart and
                                ' currentArea, so every area touched by an invoice line gets a
                                ' ProdCsgn row.
                                If PBS.AddNewRec(supplierPartToArea) = False Then
                                    Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                                End If
                                supplierPartToArea.Fields("Part").Value = currentPart
                                supplierPartToArea.Fields("Area").Value = currentArea
                            End If
                            ' The same Supp is taken from the area row, so the product total and
                            ' the area quantity both drop by the same amount on each line.
                            supplierPartToArea.Fields("InStkQty").Value = supplierPartToArea.Fields("InStkQty").Value - currentSupp
                            Dim partToAreaQuantity As Single = Val(supplierPartToArea.Fields("InStkQty").Value & "")
                            If PBS.UpdateRec(supplierPartToArea) = False Then
                                Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                            End If
                        End If
                    End If

                    ' The TI line stores the product-wide stock left after this line, not the area
                    ' figure, in both InStkQty and WHQty. Two lines of the same part see 7 and
                    ' then 4 when each supplies 3 from 10.
                    stktransInterco.Fields("InStkQty").Value = partQuantity
                    stktransInterco.Fields("WHQty").Value = partQuantity
                    If PBS.UpdateRec(stktransInterco) = False Then
                        Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                    End If
                    ' The source line is marked only after its TI line is saved. All changes run
                    ' in one transaction, so a failure undoes header, line and stock changes
                    ' together with the marks.
                    If PBS.EditRec(stktrans) = False Then
                        Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                    End If
                    ' Setting InterCo to True is what keeps the line out of the interco=false
                    ' filter on any later call for the same ID.
                    stktrans.Fields("InterCo").Value = True
                    If PBS.UpdateRec(stktrans) = False Then
                        Throw New Exception("Error GenerateTI " + PBS.errorMessage)
                    End If

                    ' EditRec and UpdateRec on the current row do not move the cursor, so MoveNext
                    ' steps to the next source line until EOF.
                    stktrans.MoveNext()
                End While
            End If

            ' Commit comes before the recordsets close, so a failure in the Close calls still ends
            ' up in the Catch block.
            DBEngine.CommitTrans()
            stktrans.Close()
            pbstransInterco.Close()
            stktransInterco.Close()
            supplierPartToArea.Close()
            supplierPart.Close()

            Return True
        Catch ex As Exception
            ' The message tells the caller that the primary invoice is kept, because that update
            ' sits outside this method's transaction.
            PBS.errorMessage = "!The primary invoice has updated but the TI transaction was not processed..." + ex.Message
            ' Rollback clears the header, every TI line, the stock changes and the InterCo flags
            ' made in this call.
            DBEngine.Rollback()
            Return False
        Finally
            ' Finally closes all four databases on success and on failure alike.
            PBSDB.Close()
            PBODB.Close()
            PBSIntercoDB.Close()
            PBOIntercoDB.Close()
        End Try
    End Function
End Class
