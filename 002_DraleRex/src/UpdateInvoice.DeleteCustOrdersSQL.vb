' Reverses outstanding customer-order stock transactions for the current pack slip. Each matching
' stktrans row is subtracted from its product's totals, then those rows are deleted. Returns False
' with the error text in PBS.errorMessage if anything throws.
Imports GemBox.Spreadsheet

Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class UpdateInvoice

    Private Function DeleteCustOrdersSQL() As Boolean
        'Delete outstanding customer orders for this Order number
        Try
            ' Skipped when BOSystem is off or the pack slip is a back order; both count as
            ' success.
            If InfoDS.Tables(0).Rows(0)("BOSystem") = False Or Trim(PBS.getO(pbsO, 1, "PackSlip")) = "BackOrder" Then Return True
            Dim MyOrdDS As New DataSet
            Dim i As Integer
            Dim Rate As Single
            BackOrders = 0
            ' Only a pack slip with a value above zero is looked up; its key is 'CO' plus the
            ' trimmed slip.
            If Val(PBS.getO(pbsO, 1, "PackSlip")) > 0 Then
                MyOrdDS = PBS.getD("SELECT * FROM stktrans WHERE ID = 'CO" & Replace(Trim(PBS.getO(pbsO, 1, "PackSlip")), "'", "''") & "' and Ord > 0 ")
                If MyOrdDS.Tables(0).Rows.Count > 0 Then BackOrders = -1 '= True
            Else
                Return True
            End If
            If BackOrders = -1 Then
                For i = 0 To MyOrdDS.Tables(0).Rows.Count - 1
                    ' For example, Ord 3 at Price 10 takes 3 off CustOrdQty and LocalQty and 30
                    ' off CustOrdVal.
                    Rate = Val(MyOrdDS.Tables(0).Rows(i)("Ord") & "")
                    s = "Update Product Set"
                    s = s & " CustOrdQty = CustOrdQty - " & Rate
                    s = s & ",CustOrdVal = CustOrdVal - " & (Rate * Val(MyOrdDS.Tables(0).Rows(i)("Price") & ""))
                    s = s & ",LocalQty = LocalQty - " & Rate
                    s = s & ",LocalVal = LocalQty * AveCost"
                    s = s & " where Part ='" & Replace(MyOrdDS.Tables(0).Rows(i)("Part") & "", "'", "''") & "'"
                    writeD(s)
                Next
                ' Deletes with the same filter as the select, after every product row has been
                ' updated.
                writeD("Delete from Stktrans WHERE ID = 'CO" & Replace(Trim(PBS.getO(pbsO, 1, "PackSlip")), "'", "''") & "' and Ord > 0")
            End If
            'OK'ed customer orders
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
