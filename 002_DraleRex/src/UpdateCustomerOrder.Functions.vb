Imports DAO

Partial Public Class UpdateCustomerOrder

    ''' <summary>
    ''' SQL twin of NextNumberSeriesDAO: gives the next pack slip number (QOI "O") or quote number
    ''' (QOI "Q") of the area (CsgnFrom, else CsgnList) or of Info, prefixed with BusInfo's Prefix.
    ''' With UpdateCounter -1 the counter and batch number are advanced at once, outside the batch,
    ''' and recBatchNo is set.
    ''' </summary>
    Public Function NextNumberSeriesSQL(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' Stays 0 when QOI is neither "O" nor "Q" or when no area row is found, so the result is
        ' then the prefix followed by "0".
        Dim NextNumber As Double
        Dim Counter As String = ""
        If QOI = "O" Then Counter = "PackSlipNo"
        If QOI = "Q" Then Counter = "QuoteNo"

        ' The area counters are used only when a consignment list is set and the business flag
        ' CsgnInvoiceNumbers is on; otherwise the shared counters in Info are used.
        If CsgnList > "" And BusinfoDS.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") <> False Then
            ' CsgnFrom takes priority over CsgnList when choosing which area row supplies the
            ' counters.
            Dim AreaDS As DataSet = PBS.getParamD("Select * from CsgnArea where Area = @p0", If(CsgnFrom > "", CsgnFrom, CsgnList))
            If AreaDS.Tables(0).Rows.Count > 0 Then
                Dim r As DataRow = AreaDS.Tables(0).Rows(0)
                ' The counters advance and their values before it come back in one statement.
                If UpdateCounter = -1 Then r = PBS.getD("Update CsgnArea set " & If(Counter > "", Counter & "=" & Counter & " + 1,", "") & "Batchno=Batchno + 1 output deleted.* where UID = " & r.Item("UID")).Tables(0).Rows(0)
                ' Because output deleted.* returns the values from before the update, adding 1
                ' gives the stored new number, e.g. PackSlipNo 41 becomes 42 and 42 is returned;
                ' without UpdateCounter -1 the same 42 is only previewed and nothing is reserved.
                If Counter > "" Then NextNumber = Val(r.Item(Counter) & "") + 1
                ' recBatchNo is changed only when the counters were actually advanced.
                If UpdateCounter = -1 Then recBatchNo = Val(r.Item("Batchno") & "") + 1
            End If
        Else
            ' With UpdateCounter -1 the Info counters are incremented and the pre-update row is
            ' read back in the same statement; otherwise a plain select previews the values
            ' without changing them.
            Dim r As DataRow = PBS.getD(If(UpdateCounter = -1, "Update Info set " & If(Counter > "", Counter & "=" & Counter & " + 1,", "") & "Recbatchno=Recbatchno + 1 output deleted.*", "Select * from Info")).Tables(0).Rows(0)
            If Counter > "" Then NextNumber = Val(r.Item(Counter) & "") + 1
            If UpdateCounter = -1 Then recBatchNo = Val(r.Item("Recbatchno") & "") + 1
        End If

        ' The prefix is read fresh from BusInfo rather than from BusinfoDS, and Str gives a
        ' leading space for positive numbers, which Trim removes, so prefix "A" and 42 yield
        ' "A42".
        Return Trim(PBS.getD("Select Prefix from BusInfo").Tables(0).Rows(0).Item("Prefix") & "") & Trim(Str(NextNumber))
    End Function

    ''' <summary>
    ''' Reads the rate for codes "A" to "H" from the cached PbsinfoDS row; any other code returns
    ''' "0", and the Single is converted to a string on return.
    ''' </summary>
    Function TaxPCSQL(ByVal Cde As String) As String
        Dim result As Single = 0
        If Cde = "A" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        If Cde = "B" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        If Cde = "C" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        If Cde = "D" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        If Cde = "E" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        If Cde = "F" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        If Cde = "G" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        If Cde = "H" Then result = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        Return result
    End Function

    ''' <summary>
    ''' DAO counterpart of TaxPCSQL: reads the rate from the current record of Pbsinfoset, and any
    ''' code outside "A" to "H" gives "0".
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

    ''' <summary>
    ''' Stock on hand of a part: Product.InStkQty, or with consignment the ProdCsgn row of the area,
    ''' or for "ALL" the sum over the areas not excluded in CsgnArea.
    ''' </summary>
    Function getInStkQtyDAO(ByVal CGPart As String,
                            ByVal Area As String,
                            ByVal CsgnYN As Boolean) As Single
        ' Starting at 0 means a missing part, an unmatched area or an empty Area all return 0.
        getInStkQtyDAO = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with the part and a null area places the cursor on the first row
                ' for that part, so the loop can walk its areas until Part changes.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas whose name contains "#" are left out of the total.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then
                                ' An area counts only if it exists in CsgnArea and is not
                                ' excluded; areas missing there are skipped.
                                If CsgnAreaSet.Fields("Exclude").Value = False Then
                                    getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' Leaving at EOF stops the Part comparison from reading fields past the
                        ' last record.
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
            End If
        End If
    End Function

    ''' <summary>
    ''' Delegate signature for handlers that receive a single string value.
    ''' </summary>
    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

End Class
