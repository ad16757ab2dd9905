' Writes a supplier order into the Pbstrans table. The function first makes sure a target row
' exists: a recalled order's row is checked, and a new order gets an inserted row keyed "SO" plus
' the supplier order number. It then builds one UPDATE from pbsO row 1 and the class's order
' fields. Failures are reported through PBS.errorMessage and a False result. SqlText escapes the
' text values spliced into the SQL.
Partial Public Class UpdateSupplierOrder
#Region "Update PBS"
#Region "Old Updates.. since 20-06-09"

#End Region
    Private Function PbsupdateSQL() As Boolean
        Try
            Dim OrderNo As String = "SO" & Trim(SupplierOrdNo)
            ' A recalled order with an ID must already have a row; otherwise a bare row is
            ' inserted so the UPDATE below has something to match.
            If Recall > "" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                Dim SQLChk As String
                Dim ds As New DataSet
                SQLChk = "Select UID, ID, DueDate from Pbstrans where ID = '" & SqlText(Trim(PBS.getO(pbsO, 1, "ID"))) & "'"
                ds = PBS.getD(SQLChk)
                ' This throw lands in the Catch, so the function returns False and no update is
                ' run.
                If ds.Tables(0).Rows.Count = 0 Then Throw New Exception("Order not found with ID " & Trim(PBS.getO(pbsO, 1, "ID")))
            Else
                PBS.UpdateD("Insert Into PBStrans (ID) Values ('" & SqlText(OrderNo) & "')")
            End If
            s = "Update Pbstrans Set"
            s += " ID = 'SO" & SqlText(Trim(SupplierOrdNo)) & "'"
            s += ",TrnType = 'SO'"
            s += ",SuppCode ='" & SqlText(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
            s += ",BillTo ='" & SqlText(Trim(PBS.getO(pbsO, 1, "BillTo"))) & "'"
            s += ",Name ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Name"))) & "'"
            s += ",Address1 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Address1"))) & "'"
            s += ",Address2 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Address2"))) & "'"
            s += ",Address3 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Address3"))) & "'"

            s += ",DelNme ='" & SqlText(Trim(PBS.getO(pbsO, 1, "DelNme1"))) & "'"
            s += ",DelAd1 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "DelAd1"))) & "'"
            s += ",DelAd2 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "DelAd2"))) & "'"
            s += ",DelAd3 ='" & SqlText(Trim(PBS.getO(pbsO, 1, "DelAd3"))) & "'"

            s += ",OrderNo ='" & SqlText(Trim(SupplierOrdNo)) & "'"
            s += ",Reference ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Reference"))) & "'"
            s += ",Ship ='" & SqlText(Trim(PBS.getO(pbsO, 1, "Ship"))) & "'"

            ' Ship date and due date both take DueDateDT, written as day, abbreviated month name
            ' and four-digit year.
            s += ",ShipDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"

            s += ",DueDate ='" & DueDateDT.ToString("dd/MMM/yyyy") & "'"

            s += ",EnterBy ='" & SqlText(Trim(PBS.getO(pbsO, 1, "EnterBy"))) & "'"
            s += ",UserID ='" & SqlText(Trim(PBS.getO(pbsO, 1, "UserID"))) & "'"
            s += ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
            s += ",Message ='" & SqlText(Note) & "'"
            ' The entry date, date and time columns are written only when the loaded UID is 0; any
            ' other UID leaves them unchanged.
            If Trim(PBS.getO(pbsO, 1, "UID")) = 0 Then
                s += ",EntryDate = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                s += ",Date = '" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                s += ",EntryTime = '" & PBSDateDT.ToString("dd/MMM/yyyy HH:mm:ss") & "'"
            End If
            ' With CsgnFrom set, Area is the source, CsgnList fills both ToArea and CustCode, and
            ' EnteredFrom is 'TO'; otherwise CsgnList is the Area and EnteredFrom is 'SO'.
            If CsgnFrom > "" Then
                s += ",Area ='" & SqlText(CsgnFrom) & "'"
                s += ",ToArea ='" & SqlText(CsgnList) & "'"
                s += ",EnteredFrom ='TO'"
                s += ",CustCode ='" & SqlText(CsgnList) & "'"
            Else
                s += ",Area ='" & SqlText(CsgnList) & "'"
                s += ",EnteredFrom ='SO'"
            End If
            ' An empty AuthCode leaves the existing SalesMan value untouched.
            If AuthCode > "" Then
                s += ",SalesMan ='" & SqlText(AuthCode) & "'"
            End If
            ' Val turns the text amounts into unquoted numbers, reading only a leading numeric
            ' part, so "12.5x" gives 12.5 and "x" gives 0. GST repeats SalesTax.
            s += ",Subtotal = " & Val(SubTotal)
            s += ",SalesTax = " & Val(SalesTax)
            s += ",GST = " & Val(SalesTax)
            s += ",Total = " & Val(Total)

            s += " where ID = '" & SqlText(OrderNo) & "'"
            PBS.UpdateD(s)
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and each single quote is doubled (it's becomes it''s), so
    ''' the value stays inside its quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
#End Region
End Class
