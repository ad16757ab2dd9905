' Prepares the saved line list for a transaction and allocates invoice, credit and transfer
' numbers. CreateTrnList turns the in-memory line array stkO into a table of computed prices, tax
' and profit. It then replaces the TrnList lines for trnID through the GenTrnList stored procedure
' inside one transaction. The two NextNumberSeries methods choose a per-consignment-area counter
' or the global counter, and either commit the increment (UpdateCounter = -1) or only preview the
' next number; both also set the shared recBatchNo. One works through record sets with
' Seek/EditRec/UpdateRec and the other through SQL statements, while TaxpcDAO maps a one-letter
' tax code to its configured rate.
Imports System.Data.SqlClient

Partial Public Class UpdateInvoice

#Region "Trnlist modules"
    ''' <summary>
    ''' Returns True once the new lines are committed. Any exception is logged under "CreateTrnList"
    ''' and gives False, and in that case no TrnList rows change because the commit was not reached.
    ''' </summary>
    Public Function CreateTrnList() As Boolean
        Try
            Dim stktrans As New DataTable
            ' The STKTRANS query supplies the column layout for the table sent to the stored
            ' procedure; the columns added after it complete the shape that GenTrnList receives.
            s = ("SELECT ")
            s = (s & "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,")
            s = (s & "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax")
            s = (s & " from STKTRANS where ID ='Z1'")
            stktrans = PBS.getD(s).Tables(0)
            stktrans.Columns.Add("RefPart", Type.GetType("System.String"))
            stktrans.Columns.Add("DutyRate", Type.GetType("System.Double"))
            stktrans.Columns.Add("Markup", Type.GetType("System.String"))
            stktrans.Columns.Add("Price1", Type.GetType("System.Double"))
            stktrans.Columns.Add("Price2", Type.GetType("System.Double"))
            stktrans.Columns.Add("Price3", Type.GetType("System.Double"))
            stktrans.Columns.Add("Price4", Type.GetType("System.Double"))
            stktrans.Columns.Add("Price5", Type.GetType("System.Double"))
            stktrans.Columns.Add("Price6", Type.GetType("System.Double"))
            stktrans.Columns.Add("StktransUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("ProductUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("ProdGrphUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("ProdAltUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("ProdCsgnUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("ProdLcnUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("CsgnGrphUID", Type.GetType("System.Double"))
            stktrans.Columns.Add("KitCost", Type.GetType("System.Double"))
            stktrans.Columns.Add("PkSize", Type.GetType("System.String"))

            Dim Supp As Single
            Dim Price As Double
            Dim Cost As Double
            Dim Nett As Double
            Dim SalesTax As Double
            Dim TaxPC As Double
            Dim Profit As Double
            Dim FOB As Double
            Dim PreTaxPrice As Double
            Dim TaxPrice As Double
            Dim Freight As Double

            Dim rowAdj As Integer = 1 '.../ adjustment row to determine whether direct or credit
            ' For a credit, the supplied quantity and Nett are negated, so tax and profit come out
            ' negative too; Price and Cost keep their sign.
            If InvType = "C" Then rowAdj = -1

            Dim RecordsAffected As Integer
            ' Index 0 of stkO is skipped and lines run 1 to Length-1, so an array of length 1 adds
            ' no rows but still deletes the existing TrnList lines.
            Dim MaxItems As Integer = stkO.Length - 1
            For ln = 1 To MaxItems
                Supp = CSng(Val(PBS.getO(stkO, ln, "Supp"))) * rowAdj
                Cost = Val(PBS.getO(stkO, ln, "UnitCost"))
                Price = Val(PBS.getO(stkO, ln, "Price"))
                Nett = Val(PBS.getO(stkO, ln, "Nett")) * rowAdj
                TaxPC = CDbl(TaxPCSQL(PBS.getO(stkO, ln, "TaxCode")))
                ' GSTInvPrice 0 means line prices exclude tax. Example: Nett 200 at TaxPC 15 gives
                ' SalesTax 30 and TaxPrice = Price * 1.15. A TaxNumber of "EXEMPT" zeroes the tax
                ' and leaves TaxPrice equal to Price.
                If GSTInvPrice = 0 Then
                    SalesTax = (Nett * TaxPC / 100)
                    If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
                    Profit = (Supp * (Price - Cost))
                    PreTaxPrice = Price
                    TaxPrice = Price * (100 + TaxPC) / 100
                    If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then TaxPrice = Price
                    Nett = Nett
                Else
                    ' Otherwise prices include tax and the tax is backed out. Example: Nett 230 at
                    ' 15 gives 230 / 1.15 * 0.15 = 30, so Nett becomes 200 and PreTaxPrice = Price
                    ' / 1.15. Profit also subtracts the tax; for EXEMPT the tax is 0 and Nett is
                    ' unchanged.
                    SalesTax = (Nett / ((100 + TaxPC) / 100)) * TaxPC / 100
                    If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
                    Profit = ((Supp * (Price - Cost)) - SalesTax)
                    PreTaxPrice = Price / ((100 + TaxPC) / 100)
                    TaxPrice = Price
                    If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PreTaxPrice = Price
                    Nett = Nett - SalesTax
                End If

                Dim newRow As DataRow = stktrans.NewRow

                newRow.Item("ID") = trnID
                newRow.Item("Lne") = Val(PBS.getO(stkO, ln, "Lne") & "")
                newRow.Item("Part") = Trim(PBS.getO(stkO, ln, "Part") & "")
                newRow.Item("Desc") = Trim(PBS.getO(stkO, ln, "Desc") & "")
                newRow.Item("Ord") = Val(PBS.getO(stkO, ln, "Ord") & "")
                ' This column takes the line's Supp without the credit sign, while Profit above
                ' used the sign-adjusted quantity.
                newRow.Item("Supp") = Val(PBS.getO(stkO, ln, "Supp") & "")
                newRow.Item("BkOrd") = Val(PBS.getO(stkO, ln, "BOrd") & "")
                newRow.Item("TaxCode") = Trim(PBS.getO(stkO, ln, "TaxCode") & "")
                newRow.Item("RefPrice") = Val(PBS.getO(stkO, ln, "RefPrice") & "")
                ' A zero RefPrice falls back to the line's Retail value when that value is
                ' positive.
                If Val(PBS.getO(stkO, ln, "RefPrice") & "") = 0 And Val(PBS.getO(stkO, ln, "Retail") & "") > 0 Then newRow.Item("RefPrice") = Val(PBS.getO(stkO, ln, "Retail") & "")
                newRow.Item("Disc") = Trim(PBS.getO(stkO, ln, "Disc") & "")
                newRow.Item("Price") = Price
                newRow.Item("Nett") = Nett
                newRow.Item("Cost") = Cost
                newRow.Item("Profit") = Profit
                newRow.Item("SerialNo") = Trim(PBS.getO(stkO, ln, "SerialNo") & "")
                newRow.Item("RefNote") = Trim(PBS.getO(stkO, ln, "CustomerPart") & "")
                newRow.Item("RefPart") = Trim(PBS.getO(stkO, ln, "CustomerPart") & "")
                newRow.Item("PartsLabour") = Trim(PBS.getO(stkO, ln, "PartsLabour") & "")
                ' FOB defaults to the computed Price when the line's FOB is zero or not numeric.
                If Not Val(PBS.getO(stkO, ln, "FOB") & "") = 0 Then
                    newRow.Item("FOB") = Val(PBS.getO(stkO, ln, "FOB") & "")
                Else
                    newRow.Item("FOB") = Price
                End If
                newRow.Item("PreTaxPrice") = PreTaxPrice
                newRow.Item("TaxPrice") = TaxPrice
                newRow.Item("Freight") = Val(PBS.getO(stkO, ln, "Freight") & "")
                newRow.Item("SalesTax") = SalesTax
                newRow.Item("StktransUID") = Val(PBS.getO(stkO, ln, "UID") & "") '...setting of the unique IDs ...
                ' Every row sends the product-related UIDs as 0 and KitCost as -1.
                newRow.Item("ProductUID") = 0
                newRow.Item("ProdGrphUID") = 0
                newRow.Item("ProdAltUID") = 0
                newRow.Item("ProdCsgnUID") = 0
                newRow.Item("ProdLcnUID") = 0
                newRow.Item("CsgnGrphUID") = 0
                newRow.Item("KitCost") = -1
                newRow.Item("PkSize") = Trim(PBS.getO(stkO, ln, "PkSize") & "")

                stktrans.Rows.Add(newRow)
            Next
            '...delete all related lines in the Trnlist table which contain the same Transaction ID
            s = "Delete TrnList where ID = '" & Replace(trnID, "'", "''") & "'"

            '...This part is for calling the Stored Procedure
            Using cnn As SqlConnection = New SqlConnection(PBS.SQLConnectionString)
                cnn.Open()
                ' The delete and the procedure call share one transaction, so the old lines are
                ' kept unless the new ones are saved.
                Using trn As SqlTransaction = cnn.BeginTransaction()
                    Using delCmd As New SqlCommand(s, cnn, trn)
                        ' UpdatedRecords keeps the count of deleted lines on the instance after
                        ' the call.
                        Me.UpdatedRecords = delCmd.ExecuteNonQuery()
                    End Using
                    ' A result of -1 from the delete is treated as failure. The exception is caught below,
                    ' logged, and the method returns False.
                    If Me.UpdatedRecords = -1 Then
                        Throw New System.Exception("Error Deleting TRNList ")
                    End If
                    Using cmd As New SqlCommand("GenTrnList", cnn, trn)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' The whole stktrans table goes as one table-valued parameter, so all
                        ' lines are inserted by a single procedure call. Its columns map to the
                        ' procedure's table type by position, so adding or reordering columns
                        ' above must match that type.
                        Dim paramTvp As SqlParameter = cmd.Parameters.AddWithValue("@trn", stktrans)
                        RecordsAffected = cmd.ExecuteNonQuery()
                    End Using
                    ' Commit happens only after both commands succeed; an exception before this
                    ' point leaves the Using block to dispose trn without committing, which rolls
                    ' the delete back.
                    trn.Commit()
                End Using
            End Using

            Return True
        Catch ex As Exception
            PBS.logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' QOI "I", "C" or "X" selects the invoice, credit or transfer counter. UpdateCounter -1
    ''' increments and saves that counter and the batch number, and any other value only previews
    ''' the next number. Any other QOI returns number 0, although on commit the batch number still
    ''' advances.
    ''' </summary>
    Public Function NextNumberSeriesDAO(QOI As String, UpdateCounter As Integer) As String
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        Dim InvoiceNo As Double
        ' Per-area numbering applies only when CsgnList is non-empty and the business record
        ' enables CsgnInvoiceNumbers; otherwise the global Infoset counters are used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' A transfer is numbered from the area it leaves (CsgnFrom), while invoices and
            ' credits use CsgnList.
            If QOI = "X" Then
                Me.CsgnAreaSet.Seek("=", Me.CsgnFrom)
            Else
                Me.CsgnAreaSet.Seek("=", Me.CsgnList)
            End If
            If Not Me.CsgnAreaSet.NoMatch Then
                If UpdateCounter = -1 Then
                    ' EditRec and UpdateRec bracket the writes. The counter is incremented in the
                    ' record and read back, so the returned number equals the stored one; for
                    ' example, a stored InvoiceNo of 1040 becomes 1041 and 1041 is returned.
                    PBS.EditRec(Me.CsgnAreaSet)
                    If QOI = "I" Then
                        Me.CsgnAreaSet.Fields("InvoiceNo").Value = Val(Me.CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                        InvoiceNo = Val(Me.CsgnAreaSet.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        Me.CsgnAreaSet.Fields("CreditNo").Value = Val(Me.CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                        InvoiceNo = Val(Me.CsgnAreaSet.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        Me.CsgnAreaSet.Fields("TransferNo").Value = Val(Me.CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        InvoiceNo = Val(Me.CsgnAreaSet.Fields("TransferNo").Value & "")
                    End If
                    ' Batchno advances once per committed number, and its new value is left in
                    ' recBatchNo for the caller.
                    recBatchNo = Val(Me.CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    Me.CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(Me.CsgnAreaSet)
                Else
                    ' Preview returns the stored value + 1 and sets recBatchNo the same way
                    ' without saving, so repeated previews give the same number.
                    If QOI = "I" Then InvoiceNo = Val(Me.CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then InvoiceNo = Val(Me.CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then InvoiceNo = Val(Me.CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                    recBatchNo = Val(Me.CsgnAreaSet.Fields("Batchno").Value & "") + 1
                End If
            Else
                ' An area that is not found yields number 0 in a preview. Committing a number for
                ' an unknown area is refused.
                If UpdateCounter = -1 Then Throw New Exception("Consignment area not found: " & IIf(QOI = "X", CsgnFrom, CsgnList))
                InvoiceNo = 0
            End If
        Else
            ' These are the same steps against the global Infoset, whose batch field is
            ' Recbatchno.
            If UpdateCounter = -1 Then
                PBS.EditRec(Me.Infoset)
                If QOI = "I" Then
                    Me.Infoset.Fields("InvoiceNo").Value = Val(Me.Infoset.Fields("InvoiceNo").Value & "") + 1
                    InvoiceNo = Val(Me.Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Me.Infoset.Fields("CreditNo").Value = Val(Me.Infoset.Fields("CreditNo").Value & "") + 1
                    InvoiceNo = Val(Me.Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Me.Infoset.Fields("TransferNo").Value = Val(Me.Infoset.Fields("TransferNo").Value & "") + 1
                    InvoiceNo = Val(Me.Infoset.Fields("TransferNo").Value & "")
                End If
                recBatchNo = Val(Me.Infoset.Fields("Recbatchno").Value & "") + 1
                Me.Infoset.Fields("Recbatchno").Value = recBatchNo
                PBS.UpdateRec(Me.Infoset)
            Else
                If QOI = "I" Then InvoiceNo = Val(Me.Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then InvoiceNo = Val(Me.Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then InvoiceNo = Val(Me.Infoset.Fields("TransferNo").Value & "") + 1
                recBatchNo = Val(Me.Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        ' Str puts a leading space before a positive number, which Trim removes; for example,
        ' prefix "INV" with 1041 gives "INV1041". A previewed unknown area gives the prefix
        ' followed by "0".
        Return Trim(Me.Businfoset.Fields("Prefix").Value & "") & Trim(Str(InvoiceNo))
    End Function
    ''' <summary>
    ''' Keeps the same contract as NextNumberSeriesDAO, but reads and writes through SQL statements
    ''' via PBS.getD.
    ''' </summary>
    Public Function NextNumberSeriesSQL(QOI As String, UpdateCounter As Integer) As String
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        Dim InvoiceNo As Double
        Dim CsgnArea As String
        Dim CsgnInfoDs As New DataSet

        ' Per-area numbering is chosen when CsgnList is non-empty and the CsgnInvoiceNumbers value
        ' in the first BusInfo row is not False.
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") <> False Then
            '...try Invoice numbers by consignment
            If QOI = "X" Then
                CsgnArea = CsgnFrom
            Else
                CsgnArea = CsgnList
            End If
            ' Quotes in the area name are doubled before the name is embedded in the statements
            ' below.
            CsgnArea = Replace(CsgnArea, "'", "''")
            ' The existence check comes first, so a commit for an unknown area throws instead of
            ' reading row 0 of an empty result.
            If PBS.getD("Select * from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    '...Try Update first 
                    If QOI = "I" Then
                        ' UPDATE with OUTPUT inserted increments the counter and BatchNo and
                        ' returns the new counter in one statement, so the number returned is the
                        ' one written.
                        InvoiceNo = Val(PBS.getD("Update CsgnArea set InvoiceNo=InvoiceNo + 1,BatchNo=BatchNo + 1 output inserted.InvoiceNo where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("InvoiceNo"))
                    End If
                    If QOI = "C" Then
                        InvoiceNo = Val(PBS.getD("Update CsgnArea set CreditNo=CreditNo + 1,BatchNo=BatchNo + 1 output inserted.CreditNo where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("CreditNo"))
                    End If
                    If QOI = "X" Then
                        InvoiceNo = Val(PBS.getD("Update CsgnArea set TransferNo=TransferNo + 1,BatchNo=BatchNo + 1 output inserted.TransferNo where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("TransferNo"))
                    End If
                    ' BatchNo is read back by a separate query after the update, not taken from
                    ' the OUTPUT.
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("BatchNo"))
                Else
                    If QOI = "I" Then InvoiceNo = Val(PBS.getD("Select InvoiceNo from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("InvoiceNo")) + 1
                    If QOI = "C" Then InvoiceNo = Val(PBS.getD("Select CreditNo from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("CreditNo")) + 1
                    If QOI = "X" Then InvoiceNo = Val(PBS.getD("Select TransferNo from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("TransferNo")) + 1
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & CsgnArea & "'").Tables(0).Rows(0).Item("BatchNo")) + 1
                End If
            Else
                If UpdateCounter = -1 Then Throw New Exception("Consignment area not found: " & IIf(QOI = "X", CsgnFrom, CsgnList))
                InvoiceNo = 0
            End If
        Else
            ' The Info updates have no WHERE clause, so every Info row is incremented, and row 0
            ' of the output supplies the number.
            If UpdateCounter = -1 Then
                If QOI = "I" Then
                    InvoiceNo = Val(PBS.getD("Update Info set InvoiceNo=InvoiceNo + 1,RecBatchNo=RecBatchNo + 1 output inserted.InvoiceNo").Tables(0).Rows(0).Item("InvoiceNo"))
                End If
                If QOI = "C" Then
                    InvoiceNo = Val(PBS.getD("Update Info set CreditNo=CreditNo + 1,RecBatchNo=RecBatchNo + 1 output inserted.CreditNo").Tables(0).Rows(0).Item("CreditNo"))
                End If
                If QOI = "X" Then
                    InvoiceNo = Val(PBS.getD("Update Info set TransferNo=TransferNo + 1,RecBatchNo=RecBatchNo + 1 output inserted.TransferNo").Tables(0).Rows(0).Item("TransferNo"))
                End If
                ' The same as the area case: RecBatchNo is read back after the update by a
                ' separate query.
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info").Tables(0).Rows(0).Item("RecBatchNo"))
            Else
                If QOI = "I" Then InvoiceNo = Val(PBS.getD("Select InvoiceNo from Info").Tables(0).Rows(0).Item("InvoiceNo")) + 1
                If QOI = "C" Then InvoiceNo = Val(PBS.getD("Select CreditNo from Info").Tables(0).Rows(0).Item("CreditNo")) + 1
                If QOI = "X" Then InvoiceNo = Val(PBS.getD("Select TransferNo from Info").Tables(0).Rows(0).Item("TransferNo")) + 1
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info").Tables(0).Rows(0).Item("RecBatchNo")) + 1
            End If
        End If
        ' Prefix is read fresh from BusInfo on each call, unlike the record-set version, which
        ' uses Businfoset.
        Return Trim(PBS.getD("Select Prefix from BusInfo").Tables(0).Rows(0).Item("Prefix") & "") & Trim(Str(InvoiceNo))
    End Function

    ''' <summary>
    ''' Codes "A" to "H" map to TaxRateA through TaxRateH in Pbsinfoset. Any other code, including
    ''' lower case or empty, gives "0". The rate passes through Single, so the returned text is the
    ''' Single's string form.
    ''' </summary>
    Public Function TaxpcDAO(Cde As String) As String
        Dim PC As Single = 0
        If Cde = "A" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateA").Value))
        If Cde = "B" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateB").Value))
        If Cde = "C" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateC").Value))
        If Cde = "D" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateD").Value))
        If Cde = "E" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateE").Value))
        If Cde = "F" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateF").Value))
        If Cde = "G" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateG").Value))
        If Cde = "H" Then PC = CSng(Val(Pbsinfoset.Fields("TaxRateH").Value))
        Return CStr(PC)
    End Function
#End Region

End Class
