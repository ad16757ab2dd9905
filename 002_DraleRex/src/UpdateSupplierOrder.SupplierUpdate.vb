' Writes a supplier order's header data back to storage, with a recordset (DAO) version and an SQL
' version of each step. The InfoUpdate functions check the Recall value in the first row of pbsO
' to decide whether the order is an existing one or a new one. For a new order they draw the next
' "O" series number into SupplierOrdNo, which PbsupdateDAO later writes as OrderNo and as the
' "SO"-prefixed ID. The SupplierUpdate functions stamp the supplier master record,
' StkDeleteRowsDAO backs out on-order quantities for removed stock lines and deletes them, and
' PbsupdateDAO adds or edits the header record. Each function reports failure by putting the
' message in errorMessage and returning False, so callers must test the result.
Option Strict Off
Option Explicit On

Partial Public Class UpdateSupplierOrder

#Region "Transaction Variables"

#End Region

#Region "File Variables"

#End Region

#Region "Field Variables"

#End Region


#Region "Update Info"

    ''' <summary>
    ''' Besides choosing recall or new, a recall recovers recBatchNo from the stock order line whose
    ''' uid is in the first row of stkO.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        'Also loads ordNo from PBS info Table

        Try
            Infoset.MoveFirst()


            ' Any non-blank trimmed string compares greater than "", so this test means "Recall
            ' was supplied".
            If Trim(PBS.getO(pbsO, 1, "Recall")) > "" Then
                'Update existing Transaction


                If stkO.Length > 1 Then
                    ' Val gives 0 for blank or non-numeric text, so a missing uid skips the seek
                    ' below.
                    Dim iuid As Double = Val(PBS.getO(stkO, 1, "uid"))
                    If iuid > 0 Then
                        StkOrderSet.Seek("=", iuid)

                        If StkOrderSet.NoMatch = False Then
                            ' Appending "" turns a DBNull field into "" so Val returns 0 instead
                            ' of failing.
                            recBatchNo = Val(StkOrderSet.Fields("BatchNo").Value & "")
                        End If
                    End If
                End If

            Else
                'Create New Transaction, No existing Fields

                SupplierOrdNo = NextNumberSeriesDAO("O", -1)
                ' Puts Infoset back on its first record after numbering, so later reads of Infoset
                ' start from the first row.
                Infoset.MoveFirst()

            End If

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Unlike the DAO version, this does not recover a batch number, but it sets trnID on both
    ''' paths.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean


        Try

            If Trim(PBS.getO(pbsO, 1, "Recall")) > "" Then
                'Update existing Transaction


            Else
                'Create New Transaction, No existing Fields

                SupplierOrdNo = NextNumberSeriesSQL("O", -1)

            End If

            ' For example, an order number of 1234 gives trnID "SO1234"; on a recall,
            ' SupplierOrdNo keeps the value it already held.
            trnID = "SO" & Trim(SupplierOrdNo)

            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False

        End Try


    End Function

#End Region

#Region "Master File Updates"

    ''' <summary>
    ''' If no supplier matches SupplierCode, nothing is written and the function still returns True.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean
        Try

            Suppset.Seek("=", SupplierCode)


            If Suppset.NoMatch = False Then
                ' EditRec and UpdateRec failures are turned into exceptions so the Catch below
                ' records them in errorMessage.
                If PBS.EditRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                ' Copies InvoiceNo from the current Infoset record unchanged; a blank value is
                ' stored as 0.
                Suppset.Fields("LastROInvoice").Value = Val(Infoset.Fields("InvoiceNo").Value & "")
                ' The date is stored as text: a two-digit day, the abbreviated month name and a
                ' four-digit year.
                Suppset.Fields("LastRODate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
            End If

            Return True

        Catch ex As Exception

            errorMessage = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds a single UPDATE statement as text; if no supplier row matches, the statement changes
    ''' nothing and the function still returns True.
    ''' </summary>
    Public Function SupplierUpdateSQL() As Boolean

        Try


            s = "Update Supplier Set"


            ' Writes the first InfoDS row's InvoiceNo plus one, e.g. 57 becomes "58" and a blank
            ' becomes "1"; Trim removes the leading space Str adds to positive numbers.
            s = s & " LastROInvoice = '" & Trim(Str(Val(InfoDS.Tables(0).Rows(0).Item("InvoiceNo") & "") + 1)) & "'"

            s = s & ",LastRODate = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            ' Doubling single quotes keeps the code inside the SQL literal, e.g. AB'C becomes
            ' AB''C.
            s = s & " where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"

            ' UpdateD returning -1 is treated as failure; any other count, including zero rows,
            ' counts as success.
            If PBS.UpdateD(s) = -1 Then Throw New Exception("Supplier Update:" & errorMessage)

            Return True

        Catch ex As Exception

            errorMessage = ex.Message
            Return False

        End Try
    End Function

#End Region

#Region "Delete StkOrder and Supplier On Order Quantities"

    ''' <summary>
    ''' Takes the comma-separated uids in DeletedRows and reverses each line's effect on the product
    ''' and area on-order totals before deleting the line.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean

        Dim sCsgn As String
        Dim sPart As String

        If CsgnFrom = "" Then
            sCsgn = CsgnList
        Else
            sCsgn = CsgnList
        End If

        Try

            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                Dim s() As String
                Dim i As Integer

                ' An input such as "12,,15" yields an empty middle entry; the Val check below
                ' skips it.
                s = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(","c)

                If s.Length > 0 Then

                    For i = 0 To s.Length - 1

                        ' Zero, blank and non-numeric entries are ignored.
                        If Val(s(i)) > 0 Then

                            StkOrderSet.Seek("=", Val(s(i)))
                            If StkOrderSet.NoMatch = False Then

                                sPart = Trim(StkOrderSet.Fields("Part").Value & "")

                                'Update Product Records Settings
                                Prodset.Seek("=", sPart)

                                If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then
                                    ' sCsgn is reset for each row, so a row with no FromArea
                                    ' uses the list area.
                                    sCsgn = Trim(StkOrderSet.Fields("FromArea").Value & "")
                                Else
                                    sCsgn = CsgnList
                                End If

                                ' A missing product skips only the product totals; the area update
                                ' and the deletion of the line still go ahead.
                                If Prodset.NoMatch = False Then
                                    If PBS.EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)


                                    ' For example, SuppOrdQty 10 minus Ord 4 leaves 6, and with
                                    ' LastCost 2.5 the value is recomputed as 6 × 2.5 = 15 rather
                                    ' than reduced by the old line value.
                                    Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                    Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                    ' The month and year transaction counts drop by one for each
                                    ' deleted line, whatever its quantity.
                                    Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") - 1
                                    Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") - 1

                                    If PBS.UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If

                                If CsgnYN = True Then
                                    ' The area record is keyed on part plus area, so the area
                                    ' chosen above decides which record is reduced.
                                    ProdCsgnSet.Seek("=", sPart, sCsgn)

                                    If ProdCsgnSet.NoMatch = False Then

                                        If PBS.EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                        ProdCsgnSet.Fields("SuppOrdQty").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                        ' The cost for the area value comes from the product
                                        ' record's LastCost.
                                        ProdCsgnSet.Fields("SuppOrdVal").Value = Val(ProdCsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")

                                        If PBS.UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If

                                ' The line is deleted last because its Part, FromArea and Ord are
                                ' read above while computing the reversals.
                                PBS.DeleteRec(StkOrderSet)

                            End If
                        End If
                    Next i
                End If
            End If


            Return True
        Catch ex As Exception

            errorMessage = ex.Message
            Return False

        End Try

    End Function

#End Region


#Region "PboUpdate"

    ''' <summary>
    ''' Edits the existing header only when Recall and an ID are both present; otherwise it adds a
    ''' new record. A missing ID returns False with a message and does not throw.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean


        Try

            'Update existing Transactions


            If Recall > "" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                'Update Recall

                PboSet.Seek("=", Trim(PBS.getO(pbsO, 1, "ID")))

                If PboSet.NoMatch = True Then
                    errorMessage = "No Matching ID: " & Trim(PBS.getO(pbsO, 1, "ID"))
                    Return False
                End If

                If PBS.EditRec(PboSet) = False Then Throw New Exception("Error EditRec(PboSet) " & errorMessage)
            Else
                If PBS.AddNewRec(PboSet) = False Then Throw New Exception("Error AddNewRec(PboSet) " & errorMessage)
            End If

            ' SuppCode is always written, cut to the field size; the text fields below are written
            ' only when non-blank, so on a recall a blank input keeps the stored value.
            PboSet.Fields("SuppCode").Value = Left(SupplierCode, PboSet.Fields("SuppCode").Size)

            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then
                PboSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PboSet.Fields("Name").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then
                PboSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PboSet.Fields("Address1").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then
                PboSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PboSet.Fields("Address2").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then
                PboSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PboSet.Fields("Address3").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then
                PboSet.Fields("DelNme").Value = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), PboSet.Fields("DelNme").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then
                PboSet.Fields("DelAd1").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), PboSet.Fields("DelAd1").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then
                PboSet.Fields("DelAd2").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), PboSet.Fields("DelAd2").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then
                PboSet.Fields("DelAd3").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), PboSet.Fields("DelAd3").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then
                PboSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PboSet.Fields("Reference").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "Ship")) > "" Then
                PboSet.Fields("Ship").Value = Left(Trim(PBS.getO(pbsO, 1, "Ship")), PboSet.Fields("Ship").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then
                PboSet.Fields("EnterBy").Value = Left(Trim(PBS.getO(pbsO, 1, "EnterBy")), PboSet.Fields("EnterBy").Size)
            End If

            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then
                PboSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PboSet.Fields("BatchID").Size)
            End If


            ' DueDate and ShipDate both come from DueDateDT.
            PboSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            PboSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If PBSUser > "" Then
                PboSet.Fields("UserID").Value = Left(PBSUser, PboSet.Fields("UserID").Size)
            End If

            PboSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

            If Note > "" Then
                PboSet.Fields("Message").Value = Left(Note & "", PboSet.Fields("Message").Size)
            End If

            PboSet.Fields("OrderNo").Value = SupplierOrdNo

            ' This ID has the same "SO" plus order number form as trnID, and it is read back into
            ' PostingID and _TransactionID.
            PboSet.Fields("ID").Value = "SO" & Trim(SupplierOrdNo)
            PostingID = PboSet.Fields("Id").Value
            _TransactionID = PboSet.Fields("Id").Value

            PboSet.Fields("TrnType").Value = "SO" 'Sales Order

            PboSet.Fields("SubTotal").Value = Val(SubTotal)

            PboSet.Fields("GST").Value = 0
            PboSet.Fields("GST").Value = Val(SalesTax)   'Variable tax as of 23/12/07
            PboSet.Fields("Total").Value = Val(Total)

            'Date Original Entered remains the same for older entries
            If IsDBNull(PboSet.Fields("Date").Value) Then
                ' Only a record with no Date yet gets dates here, which also overwrites the
                ' DueDate set above with the posting date; older entries keep their original
                ' dates.
                PboSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                PboSet.Fields("duedate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If

            PboSet.Fields("Pbstime").Value = Now
            ' Area starts as CsgnList, and a non-empty CsgnFrom below replaces it.
            PboSet.Fields("Area").Value = CsgnList

            If Trim(CsgnList) > "" Then
                PboSet.Fields("Area").Value = CsgnList
            End If
            PboSet.Fields("EnteredFrom").Value = "SO"

            If CsgnFrom > "" Then
                PboSet.Fields("Area").Value = CsgnFrom
                'fills the ToArea Field as well

                PboSet.Fields("ToArea").Value = CsgnList
                ' With a source area the entry becomes a transfer: the source goes in Area, and
                ' the list area goes in both ToArea and CustCode.
                PboSet.Fields("EnteredFrom").Value = "TO"
                PboSet.Fields("CustCode").Value = CsgnList

            End If

            If AuthCode > "" Then
                PboSet.Fields("SalesMan").Value = AuthCode
            End If

            ' One UpdateRec commits either the new record or the edit started above.
            If PBS.UpdateRec(PboSet) = False Then Throw New Exception("Error UpdateRec(PboSet) " & errorMessage)


            Return True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
