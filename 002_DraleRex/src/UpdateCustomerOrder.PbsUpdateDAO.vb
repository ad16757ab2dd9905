' Saves one customer order or quote header into the PboSet recordset, either editing the record
' found by the ID in pbsO or adding a new one. It first totals the stock lines' Nett values per
' tax code A to H. It then checks that the customer exists in Custset and copies non-blank values
' from pbsO, class members and the customer record, splitting tax off labour and freight. Finally
' it commits the record with PBS.UpdateRec. It relies on class state prepared beforehand, such as
' the totals, PackSlipNo, QOType and recordsets with a seek index set. Failures are reported
' through PBS.errorMessage and a False result rather than an exception.
Imports System.Web.Mail
Imports DAO
Imports System.Data.OleDb

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' Returns True only after PBS.UpdateRec succeeds; any exception raised inside, including the
    ''' ones thrown deliberately below, is turned into False with its message kept in
    ''' PBS.errorMessage.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Try

            ' One running total per tax code; these end up in the TaxA to TaxH fields of the saved
            ' record.
            Dim TaxA As Double = 0
            Dim TaxB As Double = 0
            Dim TaxC As Double = 0
            Dim TaxD As Double = 0
            Dim TaxE As Double = 0
            Dim TaxF As Double = 0
            Dim TaxG As Double = 0
            Dim TaxH As Double = 0
            Dim ValueAdjust As Double
            Dim TaxCode As String

            ' Rows are read from index 1, so element 0 of stkO is never added into the tax totals.
            For n As Integer = 1 To stkO.Length - 1
                TaxCode = Trim$(PBS.getO(stkO, n, "TaxCode"))
                ' Val yields 0 for empty or non-numeric text, so such lines add nothing to any
                ' total.
                ValueAdjust = Val(PBS.getO(stkO, n, "Nett"))
                ' This is a string comparison, so an empty code, lowercase letters or codes such
                ' as "X" fall into G; a multi-letter code such as "AB" sorts inside the range yet
                ' equals none of the single letters, so its value is added to no total.
                If TaxCode < "A" Or TaxCode > "H" Then
                    TaxCode = "G"
                End If
                If TaxCode = "A" Then TaxA = TaxA + ValueAdjust
                If TaxCode = "B" Then TaxB = TaxB + ValueAdjust
                If TaxCode = "C" Then TaxC = TaxC + ValueAdjust
                If TaxCode = "D" Then TaxD = TaxD + ValueAdjust
                If TaxCode = "E" Then TaxE = TaxE + ValueAdjust
                If TaxCode = "F" Then TaxF = TaxF + ValueAdjust
                If TaxCode = "G" Then TaxG = TaxG + ValueAdjust
                If TaxCode = "H" Then TaxH = TaxH + ValueAdjust
            Next

            ' The edit path needs both Recall and the header ID to be non-blank; otherwise a new
            ' record is started. Seek relies on PboSet already having its index chosen, and an
            ' unknown ID returns False before any edit begins.
            If Recall > "" And Trim$(PBS.getO(pbsO, 1, "ID")) > "" Then
                PboSet.Seek("=", Trim$(PBS.getO(pbsO, 1, "ID")))
                If PboSet.NoMatch Then
                    PBS.errorMessage = "ID: " & Trim$(PBS.getO(pbsO, 1, "ID")) & " not found..."
                    Return False
                End If
                If PBS.EditRec(PboSet) = False Then
                    Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                End If
            Else
                If PBS.AddNewRec(PboSet) = False Then
                    Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                End If
            End If

            ' The customer is checked after Edit or AddNew has begun, so CancelUpdate is needed to
            ' leave PboSet out of edit mode when the lookup fails.
            Custset.Seek("=", CustomerCode)
            If Custset.NoMatch Then
                PBS.errorMessage = "Customer " & CustomerCode & " not found..."
                PboSet.CancelUpdate()
                Return False
            End If

            ' Each text value is cut to the column's Size so the assignment never exceeds the
            ' field width.
            PboSet.Fields("CustCode").Value = Left(CustomerCode, PboSet.Fields("CustCode").Size)

            ' Blank inputs leave the field untouched, so on the edit path the stored value
            ' survives, and on a new record it keeps its default.
            If Trim$(PBS.getO(pbsO, 1, "BillTo")) > "" Then
                PboSet.Fields("BillTo").Value = Left(Trim$(PBS.getO(pbsO, 1, "BillTo")), PboSet.Fields("BillTo").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Name")) > "" Then
                PboSet.Fields("Name").Value = Left(Trim$(PBS.getO(pbsO, 1, "Name")), PboSet.Fields("Name").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Address1")) > "" Then
                PboSet.Fields("Address1").Value = Left(Trim$(PBS.getO(pbsO, 1, "Address1")), PboSet.Fields("Address1").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Address2")) > "" Then
                PboSet.Fields("Address2").Value = Left(Trim$(PBS.getO(pbsO, 1, "Address2")), PboSet.Fields("Address2").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Address3")) > "" Then
                PboSet.Fields("Address3").Value = Left(Trim$(PBS.getO(pbsO, 1, "Address3")), PboSet.Fields("Address3").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "DelNme")) > "" Then
                PboSet.Fields("DelNme").Value = Left(Trim$(PBS.getO(pbsO, 1, "DelNme")), PboSet.Fields("DelNme").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "DelAd1")) > "" Then
                PboSet.Fields("DelAd1").Value = Left(Trim$(PBS.getO(pbsO, 1, "DelAd1")), PboSet.Fields("DelAd1").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "DelAd2")) > "" Then
                PboSet.Fields("DelAd2").Value = Left(Trim$(PBS.getO(pbsO, 1, "DelAd2")), PboSet.Fields("DelAd2").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "DelAd3")) > "" Then
                PboSet.Fields("DelAd3").Value = Left(Trim$(PBS.getO(pbsO, 1, "DelAd3")), PboSet.Fields("DelAd3").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Courier")) > "" Then
                PboSet.Fields("Courier").Value = Left(Trim$(PBS.getO(pbsO, 1, "Courier")), PboSet.Fields("Courier").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Weight")) > "" Then
                PboSet.Fields("Weight").Value = Left(Trim$(PBS.getO(pbsO, 1, "Weight")), PboSet.Fields("Weight").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "ConNote")) > "" Then
                PboSet.Fields("ConNote").Value = Left(Trim$(PBS.getO(pbsO, 1, "ConNote")), PboSet.Fields("ConNote").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "Cartons")) > "" Then
                PboSet.Fields("Cartons").Value = Left(Trim$(PBS.getO(pbsO, 1, "Cartons")), PboSet.Fields("Cartons").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "PackedBy")) > "" Then
                PboSet.Fields("PackedBy").Value = Left(Trim$(PBS.getO(pbsO, 1, "PackedBy")), PboSet.Fields("PackedBy").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "BatchID")) > "" Then
                PboSet.Fields("BatchID").Value = Left(Trim$(PBS.getO(pbsO, 1, "BatchID")), PboSet.Fields("BatchID").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                PboSet.Fields("OrderNo").Value = Left(Trim$(PBS.getO(pbsO, 1, "OrderNo")), PboSet.Fields("OrderNo").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "RefNote")) > "" Then
                PboSet.Fields("RefNote").Value = Left(Trim$(PBS.getO(pbsO, 1, "RefNote")), PboSet.Fields("RefNote").Size)
            End If
            If Trim$(OrderStatus) > "" Then
                PboSet.Fields("OrderStatus").Value = Left(OrderStatus, PboSet.Fields("OrderStatus").Size)
            End If
            If Trim$(PBS.getO(pbsO, 1, "SalesMan")) > "" Then
                PboSet.Fields("SalesMan").Value = Left(Trim$(PBS.getO(pbsO, 1, "SalesMan")), PboSet.Fields("SalesMan").Size)
            End If
            ' Dates are written as text in dd/MMM/yyyy form; DueDate and LastModified are written
            ' again further down with the same values.
            PboSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim$(PBS.getO(pbsO, 1, "UserID")) > "" Then
                ' The presence of UserID in pbsO only triggers the write; the value stored is
                ' PBSUser, not the pbsO value.
                PboSet.Fields("UserID").Value = Left(PBSUser, PboSet.Fields("UserID").Size)
            End If
            PboSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim$(PBS.getO(pbsO, 1, "Message")) > "" Then
                ' As with UserID, the pbsO Message only triggers the write, and the text stored
                ' comes from Note.
                PboSet.Fields("Message").Value = Left(Note & "", PboSet.Fields("Message").Size)
            End If
            If Trim$(Custset.Fields("Phone").Value & "") > "" Then
                PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)
            End If

            If Trim$(PackSlipNo) > "" Then
                PboSet.Fields("PackSlip").Value = PackSlipNo
            End If

            ' Cut is set True only when the value is numerically 1; blank or any other number
            ' gives False.
            If Val(PBS.getO(pbsO, 1, "Cut")) = 1 Then
                PboSet.Fields("Cut").Value = True
            Else
                PboSet.Fields("Cut").Value = False
            End If
            ' The ID is rebuilt from the prefix and PackSlipNo on every save, including edits; for
            ' example QOType "O" with PackSlipNo "1234" gives "CO1234", and any other QOType gives
            ' "QT1234".
            If QOType = "O" Then
                PboSet.Fields("ID").Value = "CO" & Trim$(PackSlipNo)
                PboSet.Fields("TrnType").Value = "CO"
            Else
                PboSet.Fields("ID").Value = "QT" & Trim$(PackSlipNo)
                PboSet.Fields("TrnType").Value = "QT"
            End If
            ' PostingID and _TransactionID are read back from the ID just assigned, so they always
            ' match the saved record.
            PostingID = PboSet.Fields("Id").Value
            _TransactionID = PboSet.Fields("Id").Value
            If RefNote > "" Then
                PboSet.Fields("Reference").Value = Left(RefNote, PboSet.Fields("Reference").Size)
            End If
            ' Example at a 10 percent rate: tax-exclusive Labour 100 gives 100 x 0.10 = 10;
            ' tax-inclusive Labour 110 gives 110 / 1.10 x 0.10 = 10, extracting the tax already
            ' inside the price.
            If GSTIncPrice = False Then
                LabourSalesTax = Val(Labour) * (PrimaryGSTRate / 100)
                FreightSalesTax = Val(Freight) * (PrimaryGSTRate / 100)
            Else
                LabourSalesTax = (Val(Labour) / ((100 + PrimaryGSTRate) / 100)) * (PrimaryGSTRate / 100)
                FreightSalesTax = (Val(Freight) / ((100 + PrimaryGSTRate) / 100)) * (PrimaryGSTRate / 100)
            End If
            ' The parts share is what remains of SalesTax after the freight and labour portions,
            ' and it is worked out before any exemption zeroing below.
            PartSalesTax = SalesTax - FreightSalesTax - LabourSalesTax
            ' A GST-exempt customer has every tax amount zeroed, so the stored tax fields and the
            ' inclusive subtotal below carry no tax.
            If Custset.Fields("GSTExempt").Value = True Then
                SalesTax = 0
                FreightSalesTax = 0
                LabourSalesTax = 0
                PartSalesTax = 0
            End If
            ' For inclusive prices the tax is stripped out; e.g. Total 330, Freight 110 with 10
            ' tax, Labour 0 and SalesTax 30 gives Subtotal 330 - 100 - 0 - 30 = 200, which is also
            ' stored as Parts.
            If GSTIncPrice Then
                PboSet.Fields("Subtotal").Value = Total - (Freight - FreightSalesTax) - (Labour - LabourSalesTax) - SalesTax
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)
                PboSet.Fields("Freight").Value = Val(Freight) - FreightSalesTax
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour - LabourSalesTax
                PboSet.Fields("Parts").Value = Total - (Freight - FreightSalesTax) - (Labour - LabourSalesTax) - SalesTax
            Else
                PboSet.Fields("Subtotal").Value = Val(SubTotal)
                PboSet.Fields("SalesTax").Value = Val(SalesTax)
                PboSet.Fields("GST").Value = Val(SalesTax)
                PboSet.Fields("Freight").Value = Val(Freight)
                PboSet.Fields("Labour").Value = Val(Labour) + Invlabour
                PboSet.Fields("Parts").Value = Val(SubTotal)
            End If
            ' A newly saved order starts fully unpaid, and on edit the unpaid amount is reset to
            ' the current total.
            PboSet.Fields("Total").Value = Total
            PboSet.Fields("Unpaid").Value = Total
            PboSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PboSet.Fields("Pbstime").Value = Now
            ' This write can replace the UserID set earlier, whenever PBSUser is non-blank.
            If PBSUser > "" Then
                PboSet.Fields("UserID").Value = Left(PBSUser, PboSet.Fields("UserID").Size)
            End If
            PboSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PboSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            ' EntryDate and EntryTime are set only while empty, so the first save's timestamp is
            ' kept on later edits.
            If IsDBNull(PboSet.Fields("EntryDate").Value) Then
                PboSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                PboSet.Fields("EntryTime").Value = Now
            End If
            PboSet.Fields("Profit").Value = InvProfit
            PboSet.Fields("COGS").Value = COGS
            PboSet.Fields("NSCOGS").Value = COGS
            PboSet.Fields("RetailTax").Value = RetailTax
            PboSet.Fields("TaxA").Value = TaxA
            PboSet.Fields("TaxB").Value = TaxB
            PboSet.Fields("TaxC").Value = TaxC
            PboSet.Fields("TaxD").Value = TaxD
            PboSet.Fields("TaxE").Value = TaxE
            PboSet.Fields("TaxF").Value = TaxF
            PboSet.Fields("TaxG").Value = TaxG
            PboSet.Fields("TaxH").Value = TaxH
            PboSet.Fields("Items").Value = Items
            ' The customer's Phone, Fax and ID are copied into Ship, Arrival and JobStatus
            ' respectively.
            If Trim$(Custset.Fields("Phone").Value & "") > "" Then
                PboSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PboSet.Fields("Ship").Size)
            End If
            If Trim$(Custset.Fields("Fax").Value & "") > "" Then
                PboSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PboSet.Fields("Arrival").Size)
            End If
            If Trim$(Custset.Fields("ID").Value & "") > "" Then
                PboSet.Fields("JobStatus").Value = Left(Custset.Fields("ID").Value & "", PboSet.Fields("JobStatus").Size)
            End If
            PboSet.Fields("Pbstime").Value = Now
            ' When CsgnFrom is set it replaces the Area just taken from CsgnList, and CsgnList
            ' moves to ToArea instead.
            If CsgnList > "" Then
                PboSet.Fields("Area").Value = CsgnList
            End If
            If CsgnFrom > "" Then
                PboSet.Fields("Area").Value = CsgnFrom
                PboSet.Fields("ToArea").Value = CsgnList
            End If
            ' Every save marks the order as not packed, including edits of an order already
            ' packed.
            PboSet.Fields("Packed").Value = False
            ' Note is written here too, now right-trimmed, replacing the earlier Message value.
            If Note > "" Then
                PboSet.Fields("Message").Value = RTrim(Left(Note & "", PboSet.Fields("Message").Size))
            End If
            If Trim$(PBS.getO(pbsO, 1, "HoldReason")) > "" Then
                PboSet.Fields("Reason").Value = RTrim(Left(Trim$(PBS.getO(pbsO, 1, "HoldReason")), PboSet.Fields("Reason").Size))
            End If
            If Val(PBS.getO(pbsO, 1, "Hold")) = 1 Then
                PboSet.Fields("Hold").Value = True
            Else
                PboSet.Fields("Hold").Value = False
            End If
            If Trim$(Custset.Fields("Terms").Value & "") > "" Then
                PboSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PboSet.Fields("Terms").Size)
            End If
            ' The copy count grows by one per qualifying save; a null count becomes "" through
            ' concatenation and Val turns that into 0, giving 1.
            If Val(PBS.getO(pbsO, 1, "POSCopies")) > 0 And Pbsinfoset.Fields("DisableCOPricing").Value = False Then
                PboSet.Fields("PrintedCopies").Value = Val(PboSet.Fields("PrintedCopies").Value & "") + 1
            End If
            If Trim$(Custset.Fields("ABN").Value & "") > "" Then
                PboSet.Fields("ABN").Value = Trim$(Left(Custset.Fields("ABN").Value & "", PboSet.Fields("ABN").Size))
            End If
            ' A non-blank AuthCode replaces any SalesMan value copied from pbsO above.
            If AuthCode > "" Then
                PboSet.Fields("SalesMan").Value = AuthCode
            End If
            ' EnteredFrom is set only when blank, so a record first entered elsewhere keeps its
            ' original source.
            If Trim$(PboSet.Fields("EnteredFrom").Value & "") = "" Then
                PboSet.Fields("EnteredFrom").Value = "CO"
            End If
            ' A failed commit is thrown so the catch below records the message and returns False.
            If PBS.UpdateRec(PboSet) = False Then
                Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If
            Return True

        Catch ex As Exception

            PBS.errorMessage = ex.Message
            Return False

        End Try
    End Function

End Class
