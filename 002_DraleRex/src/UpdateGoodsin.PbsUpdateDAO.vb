' Records a goods-in ("GI") transaction for the supplier in SupplierCode and reports success as a
' Boolean. It first requires that supplier to exist in Suppset. It may remove a matching "SO"
' order from PboSet, then either edits a recalled PbsSet record found by UID or adds a new one.
' The record is filled from row 1 of pbsO (read through PBS.getO), from the supplier record and
' from shared class state such as recBatchNo, DueDateDT, DelDocket and the consignment settings.
' Unless the goods-in is a delivery docket, it then adds a matching InvPmtSet row. Any thrown
' error is caught, its text is left in PBS.errorMessage, and the method returns False, so callers
' must check the result rather than catch.
Partial Public Class UpdateGoodsin
    Private Function PbsupdateDAO() As Boolean
        Try
            ' The Seek uses whatever index Suppset already has; a miss stops everything before any
            ' record is touched.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then
                Throw New System.Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")
            End If
            ' On an "E" recall with no back orders, the sales order is removed, keyed as "SO" plus
            ' the trimmed order number (for example OrderNo "1001" seeks "SO1001"). An order that
            ' is not found is skipped silently.
            If Recall = "E" And BackOrders = 0 Then
                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(PBS.getO(pbsO, 1, "OrderNo")))
                    If PboSet.NoMatch = False Then
                        If PBS.DeleteRec(PboSet) = False Then
                            Throw New System.Exception("Error PbsUpdate " & PBS.errorMessage)
                        End If
                    End If
                End If
            End If
            ' An "R" recall with a positive UID must edit the existing record, and a missing UID
            ' is an error. Every other case adds a new record, so all the field writes below land
            ' on either the edited or the new row.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
                If PbsSet.NoMatch = False Then
                    If PBS.EditRec(PbsSet) = False Then
                        Throw New System.Exception("!Error PbsUpdate " & PBS.errorMessage)
                    End If
                Else
                    Throw New System.Exception("Error PbsUpdate - Del Dkt with UID " & Trim(PBS.getO(pbsO, 1, "UID")) & " not found...")
                End If
            Else
                If PBS.AddNewRec(PbsSet) = False Then
                    Throw New System.Exception("!Error PbsUpdate " & PBS.errorMessage)
                End If
            End If
            ' The text fields below are written only when the input is non-empty, so an edited
            ' record keeps its old values for blank inputs. Mid truncates to the column size; a
            ' 40-character name in a 30-character field keeps the first 30.
            PbsSet.Fields("SuppCode").Value = SupplierCode
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then
                PbsSet.Fields("BillTo").Value = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then
                PbsSet.Fields("Name").Value = Mid(Trim(PBS.getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then
                PbsSet.Fields("Address1").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then
                PbsSet.Fields("Address2").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then
                PbsSet.Fields("Address3").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                PbsSet.Fields("OrderNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then
                PbsSet.Fields("InvNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then
                PbsSet.Fields("EnterBy").Value = Mid(Trim(PBS.getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then
                PbsSet.Fields("GLCode").Value = Mid(Trim(PBS.getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)
            End If
            ' A non-empty "Reference" input later overwrites the SOReference written here.
            If Trim(PBS.getO(pbsO, 1, "SOReference")) > "" Then
                PbsSet.Fields("Reference").Value = Mid(Trim(PBS.getO(pbsO, 1, "SOReference")), 1, PbsSet.Fields("Reference").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then
                PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            End If
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' Str puts a leading space before positive numbers and Trim removes it, so batch 1234
            ' gives ID "GI1234". Both PostingID and _TransactionID keep this ID for later use.
            PbsSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("Trntype").Value = "GI"
            ' Val reads leading digits and gives 0 for text without them, so "12.50abc" stores
            ' 12.5 and a blank entry stores 0.
            PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "SubTotal"))
            PbsSet.Fields("NSCOGS").Value = NSCogs
            PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))
            PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("GST").Value = 0
            PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Total"))
            PbsSet.Fields("NoGL").Value = False
            ' A supplier with GL who is being updated carries the full total as unpaid (Total 115
            ' gives Unpaid 115, Paid 0). Otherwise the total is stored as already paid and the
            ' record is flagged NoGL.
            If Suppset.Fields("NoGL").Value = False And Not DontUpdateSupplier Then
                PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Total"))
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Internal").Value = False
            Else
                PbsSet.Fields("Unpaid").Value = 0
                PbsSet.Fields("Paid").Value = Val(PBS.getO(pbsO, 1, "Total"))
                PbsSet.Fields("NoGL").Value = True
            End If
            ' Runs after the paid/unpaid split so that kit manufacture and delivery dockets end
            ' with zero money fields; SalesTax, GST and NSCOGS keep their values.
            If KitMfg = 1 Or DelDocket = 1 Then
                PbsSet.Fields("SubTotal").Value = 0
                PbsSet.Fields("Freight").Value = 0
                PbsSet.Fields("Total").Value = 0
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Unpaid").Value = 0
            End If
            If DontUpdateSupplier Then
                PbsSet.Fields("Internal").Value = True
            End If
            PbsSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' Appending "" turns a Null supplier field into an empty string before the checks and
            ' truncation.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then
                PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
            End If
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then
                PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
            End If
            If Trim(Suppset.Fields("Account").Value & "") > "" Then
                PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)
            End If
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then
                PbsSet.Fields("GLCode").Value = Mid(PBS.getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            End If
            If Trim(PBSUser) > "" Then
                PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)
            End If
            PbsSet.Fields("DontPost").Value = False
            PbsSet.Fields("Suspended").Value = False
            ' "DEL DKT" must match the raw invoice number exactly, with no trimming. Any of these
            ' three conditions holds the record back from posting and suspends it.
            If Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                PbsSet.Fields("DontPost").Value = True
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("Suspended").Value = True
            End If
            ' Only runs when GL is enabled in Infoset, the supplier uses GL and the entry is not a
            ' delivery docket; it then marks the record for GL posting.
            If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False And PBS.getO(pbsO, 1, "InvNo") <> "DEL DKT" Then
                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
            End If
            PbsSet.Fields("EnteredFrom").Value = "GI"
            If PBS.getO(pbsO, 1, "Reference") > "" Then
                PbsSet.Fields("Reference").Value = PBS.getO(pbsO, 1, "Reference")
            End If
            ' With consignment on, Area holds the list and Arrival the warehouse; without it the
            ' warehouse goes into Area.
            If CsgnYN = True Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If
            PbsSet.Fields("GLUpdateStock").Value = True
            ' The record is saved only here, so a failure at any earlier step leaves nothing saved
            ' by this call.
            If PBS.UpdateRec(PbsSet) = False Then
                Throw New System.Exception("Error PbsUpdate " & PBS.errorMessage)
            End If
            ' Delivery dockets get no invoice/payment row; every other goods-in gets one dated on
            ' the due date.
            If DelDocket = 0 Then

                If PBS.AddNewRec(InvPmtSet) = False Then
                    Throw New System.Exception("Error PbsUpdate " & PBS.errorMessage)
                End If
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = PBS.getO(pbsO, 1, "BillTo")
                ' Builds the reference as "GI", the supplier code, "-" and the invoice number, cut
                ' to the column size; supplier "ABC" with invoice "778" gives "GIABC-778".
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("GI" & SupplierCode & "-" & Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(PBS.getO(pbsO, 1, "Total"))
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))

                InvPmtSet.Fields("Batch").Value = recBatchNo
                If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then
                    InvPmtSet.Fields("GLCode").Value = PBS.getO(pbsO, 1, "GLCode")
                End If
                If PBS.UpdateRec(InvPmtSet) = False Then
                    Throw New System.Exception("Error PbsUpdate " & PBS.errorMessage)
                End If

            End If
            Return True
        Catch ex As Exception
            ' Replaces any earlier PBS.errorMessage with the caught text. The messages thrown
            ' above already contain the PBS error, so callers read one complete message from
            ' there.
            PBS.errorMessage = ex.Message

            Return False
        End Try
    End Function
End Class
