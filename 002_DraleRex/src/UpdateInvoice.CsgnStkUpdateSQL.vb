' Moves consignment stock for one transaction from area CsgnFrom to area CsgnTo by running a fixed
' sequence of SQL statements through writeD. Each part on the TrnList lines with id trnID first
' gets a ProdCsgn row in the source area if it lacks one, and is then deducted there. The 'CG'
' Stktrans rows for InvoiceNo are then refreshed, after which the same parts are added to the
' destination area. When the SyncLocationQty setting is on, matching ProdLcn location rows are
' created and adjusted alongside each area. Shared class fields carry the inputs, the SQL text and
' errorMessage.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports GemBox.Spreadsheet
Imports System.Math
Imports M4US

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Returns True only when every statement succeeds. The first failing writeD call stops the
    ''' sequence, and statements already run are not undone here.
    ''' </summary>
    Private Function CsgnStkUpdateSQL() As Boolean
        Try
            '*** Try to update if the Product Area is not exist and then update the stock if Area is exist
            sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlQuote(CsgnFrom) & "' from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
            ' Part > '.' skips lines whose part code is empty or sorts at or below '.'. The insert
            ' guarantees the join-based UPDATE below finds a row, so a part new to the area is
            ' still deducted.
            sqlUpdate &= " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn "
            sqlUpdate &= " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlQuote(CsgnFrom) & "')"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & errorMessage)
            End If

            '*** Update the ProdCsgn
            sqlFields = ""
            sqlFields &= " ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp"
            ' SQL Server evaluates each SET expression against the row's values from before the
            ' update, so the quantity formula is repeated instead of reading the new InStkQty.
            ' Example: InStkQty 20, Supp 5 and AveCost 3 give InStkQty 15 and InStkVal 45.
            sqlFields &= " ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) - TrnList.Supp) * Product.AveCost"
            sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlQuote(CsgnFrom) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("TrnList Update:" & errorMessage)
            End If

            ' Stktrans rows for this invoice use the id 'CG' plus the trimmed invoice number.
            ' InStkQty is copied from the product-wide Product.InStkQty, which this method does
            ' not change.
            sqlUpdate = "Update Stktrans set Stktrans.InStkQty = Product.InStkQty from Stktrans inner Join Product on Stktrans.Part = Product.Part"
            sqlUpdate &= " where Stktrans.id ='CG" & SqlQuote(Trim(InvoiceNo)) & "' "
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans.InStkQty:" & errorMessage)
            End If

            ' Runs after the source deduction, so WHQty records the source area's quantity after
            ' the move. The destination area is never written to Stktrans.
            sqlUpdate = "Update Stktrans set Stktrans.WHQty = ProdCsgn.inStkQty from Stktrans inner Join ProdCsgn on Stktrans.Part = ProdCsgn.Part "
            sqlUpdate &= "  where StkTrans.id ='CG" & SqlQuote(Trim(InvoiceNo)) & "' and ProdCsgn.Area = '" & SqlQuote(CsgnFrom) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("Stktrans.WHQty Update:" & errorMessage)
            End If

            ' Location rows are kept in step only when the first business-info row has
            ' SyncLocationQty set.
            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                '*** Update the ProdLcn 
                sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlQuote(CsgnFrom) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                sqlUpdate &= " where TrnList.ID ='" & SqlQuote(trnID) & "'"
                sqlUpdate &= " and TrnList.Part >'.' and ProdCsgn.Area = '" & SqlQuote(CsgnFrom) & "' and not exists (Select ProdLcn.Part from ProdLcn"
                sqlUpdate &= " where ProdLcn.Part = TrnList.Part and ProdLcn.Location = ProdCsgn.Location and ProdLcn.Area = '" & SqlQuote(CsgnFrom) & "'  )"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Location Update:" & errorMessage)
                End If

                ' A missing location quantity counts as zero. LastUpdated is stamped with today's
                ' date as text in dd/MMM/yyyy form.
                sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) - TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate &= " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = ProdCsgn.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlQuote(trnID) & "' and ProdLcn.Location = ProdCsgn.Location and ProdLcn.Area = ProdCsgn.Area and ProdCsgn.Area = '" & SqlQuote(CsgnFrom) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Location Update:" & errorMessage)
                End If
            End If


            '*** Try to update if the Product Area “To” does not exist.  
            '*** Update second times after data deduced from ProdCsgn and ProdLcn
            sqlUpdate = "Insert Into ProdCsgn (Part, Area) Select TrnList.Part, '" & SqlQuote(CsgnTo) & "' from TrnList where TrnList.id ='" & SqlQuote(trnID) & "'"
            sqlUpdate &= " and TrnList.Part >'.' and not exists (Select ProdCsgn.Part from ProdCsgn "
            sqlUpdate &= " where ProdCsgn.Part = TrnList.Part and ProdCsgn.Area ='" & SqlQuote(CsgnTo) & "')"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("ProdCsgn Update:" & errorMessage)
            End If

            '*** Update the ProdCsgn
            sqlFields = ""
            ' Mirrors the source step with Supp added. For example, a null quantity with Supp 5
            ' and AveCost 3 becomes 5 valued at 15.
            sqlFields &= " ProdCsgn.InStkQty = IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp"
            sqlFields &= " ,ProdCsgn.InStkVal = (IsNull(ProdCsgn.InStkQty,0) + TrnList.Supp) * Product.AveCost"
            sqlUpdate = "Update ProdCsgn set " & sqlFields & " from TrnList inner Join ProdCsgn on ProdCsgn.Part = TrnList.Part inner Join Product on Product.Part = TrnList.Part"
            sqlUpdate &= " where TrnList.id ='" & SqlQuote(trnID) & "' and TrnList.Part >'.' and Area ='" & SqlQuote(CsgnTo) & "'"
            If writeD(sqlUpdate) = False Then
                Throw New Exception("TrnList Update:" & errorMessage)
            End If

            If BusinfoDS.Tables(0).Rows(0).Item("SyncLocationQty") = True Then
                '*** Update the ProdLcn 
                sqlUpdate = "Insert Into ProdLcn (Part, Area, Location) Select Distinct TrnList.Part, '" & SqlQuote(CsgnTo) & "', ProdCsgn.Location from TrnList inner join ProdCsgn On ProdCsgn.Part=TrnList.Part "
                sqlUpdate &= " where TrnList.ID ='" & SqlQuote(trnID) & "'"
                sqlUpdate &= " and TrnList.Part >'.' and ProdCsgn.Area = '" & SqlQuote(CsgnTo) & "' and not exists (Select ProdLcn.Part from ProdLcn"
                sqlUpdate &= " where ProdLcn.Part = TrnList.Part and ProdLcn.Location = ProdCsgn.Location and ProdLcn.Area = '" & SqlQuote(CsgnTo) & "'  )"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Location Update:" & errorMessage)
                End If

                ' Uses the same ProdCsgn location and area join as the deduction, so the added
                ' quantity lands on the destination's recorded location.
                sqlUpdate = "Update ProdLcn set ProdLcn.InStkQty = isNull(ProdLcn.InStkQty,0) + TrnList.Supp, LastUpdated = '" & Now.Date.ToString("dd/MMM/yyyy") & "'"
                sqlUpdate &= " from ProdCsgn inner Join TrnList on ProdCsgn.Part=TrnList.Part inner Join ProdLcn on ProdLcn.Part = ProdCsgn.Part"
                sqlUpdate &= " where TrnList.id ='" & SqlQuote(trnID) & "' and ProdLcn.Location = ProdCsgn.Location and ProdLcn.Area = ProdCsgn.Area and ProdCsgn.Area = '" & SqlQuote(CsgnTo) & "'"
                If writeD(sqlUpdate) = False Then
                    Throw New Exception("Location Update:" & errorMessage)
                End If
            End If

            Return True
        Catch ex As Exception
            ' The message holds the failing step's label followed by writeD's errorMessage, so
            ' callers read errorMessage after a False return.
            errorMessage = ex.Message
            Return False
        End Try
    End Function


End Class
