' Posts a goods-in total against a supplier in two forms: SuppUpdateDAO edits records through the
' Suppset and SGrphset recordsets, and SuppUpdateSQL builds Update and Insert statements and runs
' them through writeD. Both add the Total from pbsO to the supplier's month-to-date and
' year-to-date purchase values. Both also add it to one ageing bucket, chosen by comparing the due
' month with the posting month, on the bill-to supplier when one exists. When GLYN is set they do
' the same for the GL buckets using GLDateDT, and both add the total to the supplier's SuppGrph
' row for the due month. Nothing is written when the supplier has NoGL set or DontUpdateSupplier
' is true, and each method returns False with PBS.errorMessage set when an exception is caught.
Partial Public Class UpdateGoodsin

    ''' <summary>
    ''' Returns True even when SupplierCode is not found, since every write sits inside the match
    ''' check; a False from any PBS record call is turned into an exception so the single Catch
    ''' reports it.
    ''' </summary>
    Function SuppUpdateDAO() As Boolean

        Try

            ' The cursor moves several times below and is returned to SupplierCode before the
            ' graph step.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch = False Then

                If Suppset.Fields("NoGL").Value = False And DontUpdateSupplier = False Then
                    If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' Appending an empty string before Val turns a Null field into zero, so an
                    ' empty running total starts from 0.
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    ' This edit is saved before the next Seek because, in DAO, moving to another
                    ' record discards a pending edit.
                    If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' The ageing buckets belong to the bill-to account when one is set and found,
                    ' so the cursor is moved there before the second edit.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                        ' When the bill-to code is not on file, the buckets fall back to the
                        ' supplier's own record.
                        If Suppset.NoMatch Then Suppset.Seek("=", SupplierCode)
                    Else
                        Suppset.Seek("=", SupplierCode)
                    End If

                    If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' GET MONTH OF GOODSIN
                    '*******************************************************************
                    Dim DueMth As Long = DueDateDT.Year * 12 + DueDateDT.Month
                    Dim PostMth As Long = PBSDateDT.Year * 12 + PBSDateDT.Month

                    ' F remains only when the due month is later than the posting month; C is the
                    ' same month, T one month earlier, S two months earlier and N three or more.
                    Dim days As String = "F"
                    If DueMth = PostMth Then
                        days = "C"
                    ElseIf DueMth = PostMth - 1 Then
                        days = "T"
                    ElseIf DueMth = PostMth - 2 Then
                        days = "S"
                    ElseIf DueMth <= (PostMth - 3) Then
                        days = "N"
                    End If
                    If days = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    ' Future amounts go into Future alone and are kept out of Total.
                    If days <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                    ' The GL buckets land on the same record the ageing step used, bill-to or
                    ' supplier, but are aged against GLDateDT instead of PBSDateDT.
                    If Infoset.Fields("GLYN").Value = True Then
                        If PBS.EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        ' GET MONTH OF GoodsIn
                        '*******************************************************************
                        DueMth = DueDateDT.Year * 12 + DueDateDT.Month
                        PostMth = GLDateDT.Year * 12 + GLDateDT.Month

                        days = "F"
                        If DueMth = PostMth Then
                            days = "C"
                        ElseIf DueMth = PostMth - 1 Then
                            days = "T"
                        ElseIf DueMth = PostMth - 2 Then
                            days = "S"
                        ElseIf DueMth <= (PostMth - 3) Then
                            days = "N"
                        End If

                        If days = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If days = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If days = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If days = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If days = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If days <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                        If PBS.UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    End If
                    ' Leaves Suppset on the supplier's own record again, as it was after the first
                    ' Seek.
                    Suppset.Seek("=", SupplierCode)
                    '*******************************************************************
                    ' Goodsin By Month
                    '*******************************************************************
                    Yr = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 7, 4))
                    ' Yr and Mth are cut from the DueDate text by position, which fits a
                    ' dd/mm/yyyy form: for 15/03/2024, characters 7 to 10 give 2024 and characters
                    ' 4 to 5 give 03, which Val reads as 3.
                    Mth = Val(Mid(PBS.getO(pbsO, 1, "DueDate"), 4, 2))
                    ' The graph row is keyed on SupplierCode, not the bill-to code; a missing row
                    ' is created with its key fields, and PurchVal is then added to in either
                    ' case.
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    If SGrphset.NoMatch = False Then
                        If PBS.EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If PBS.AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Val(PBS.getO(pbsO, 1, "Total"))
                    If PBS.UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Makes the same postings as SuppUpdateDAO but as SQL text. It reads the supplier from the
    ''' first row of SupplierDS, so that table needs at least one row, and it reads GLYN from the
    ''' first row of InfoDS.
    ''' </summary>
    Function SuppUpdateSQL() As Boolean

        Try


            If SupplierDS.Tables(0).Rows(0).Item("NoGL") = False And DontUpdateSupplier = False Then
                s = "Update Supplier Set"
                ' The Total passes through Val, so the statement carries a plain numeric literal
                ' and a non-numeric Total becomes 0.
                s = s + " PurValMtd = PurValMtd + " & Val(PBS.getO(pbsO, 1, "Total"))
                s = s + ",PurValYtd = PurValYtd + " & Val(PBS.getO(pbsO, 1, "Total"))
                ' LastModified is written as text in a form like 05/Mar/2024, and the database is
                ' left to convert it.
                s = s + ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s + ",BatchNo =" & recBatchNo
                ' Single quotes in the code are doubled so that the value stays inside the quoted
                ' literal.
                s = s + " where SuppCode ='" & Replace(SupplierCode, "'", "''") & "'"
                writeD(s)
                Dim Suppcode As String
                If Trim(SupplierDS.Tables(0).Rows(0).Item("Billto") & "") > "" Then
                    Suppcode = Trim(SupplierDS.Tables(0).Rows(0).Item("Billto") & "")
                    Dim RsSupplier As DataSet
                    ' This query only confirms that the bill-to supplier exists; if it does not,
                    ' the bucket update falls back to SupplierCode.
                    RsSupplier = PBS.getD("Select SuppCode, Billto from Supplier where SuppCode ='" & Replace(Suppcode, "'", "''") & "'")
                    If RsSupplier.Tables(0).Rows.Count = 0 Then
                        Suppcode = SupplierCode
                    End If
                Else
                    Suppcode = SupplierCode
                End If
                ' GET MONTH OF GOODSIN
                '*******************************************************************
                Dim DueMth As Long = DueDateDT.Year * 12 + DueDateDT.Month
                Dim PostMth As Long = PBSDateDT.Year * 12 + PBSDateDT.Month

                Dim days As String = "F"
                If DueMth = PostMth Then
                    days = "C"
                ElseIf DueMth = PostMth - 1 Then
                    days = "T"
                ElseIf DueMth = PostMth - 2 Then
                    days = "S"
                ElseIf DueMth <= (PostMth - 3) Then
                    days = "N"
                End If
                ' Exactly one bucket clause follows with no leading comma, so every later clause
                ' can start with one.
                s = "Update Supplier Set"
                If days = "C" Then s = s + " [Current] = [Current] + " & Val(PBS.getO(pbsO, 1, "Total"))
                If days = "T" Then s = s + " ThirtyDays = ThirtyDays + " & Val(PBS.getO(pbsO, 1, "Total"))
                If days = "S" Then s = s + " SixtyDays = SixtyDays + " & Val(PBS.getO(pbsO, 1, "Total"))
                If days = "N" Then s = s + " NinetyDays = NinetyDays + " & Val(PBS.getO(pbsO, 1, "Total"))
                If days = "F" Then s = s + " Future = Future + " & Val(PBS.getO(pbsO, 1, "Total"))
                If days <> "F" Then s = s + ",Total = Total + " & Val(PBS.getO(pbsO, 1, "Total"))


                ' LastModified, BatchNo and, when GLYN is True, the GL bucket columns all go into
                ' this one statement, so they land on the row chosen above.
                s = s + ",LastModified ='" & PBSDateDT.ToString("dd/MMM/yyyy") & "'"
                s = s + ",BatchNo =" & recBatchNo
                If InfoDS.Tables(0).Rows(0).Item("GLYN") = True Then
                    ' GET MONTH OF GoodsIn
                    '*******************************************************************
                    DueMth = DueDateDT.Year * 12 + DueDateDT.Month
                    PostMth = GLDateDT.Year * 12 + GLDateDT.Month

                    days = "F"
                    If DueMth = PostMth Then
                        days = "C"
                    ElseIf DueMth = PostMth - 1 Then
                        days = "T"
                    ElseIf DueMth = PostMth - 2 Then
                        days = "S"
                    ElseIf DueMth <= (PostMth - 3) Then
                        days = "N"
                    End If
                    If days = "C" Then s = s + ",GLCurrent = GLCurrent + " & Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "T" Then s = s + ",GL30Days = GL30Days + " & Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "S" Then s = s + ",GL60Days = GL60Days + " & Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "N" Then s = s + ",GL90Days = GL90Days + " & Val(PBS.getO(pbsO, 1, "Total"))
                    If days = "F" Then s = s + ",GLInvFuture = GLInvFuture + " & Val(PBS.getO(pbsO, 1, "Total"))
                    If days <> "F" Then s = s + ",GLTotal = GLTotal + " & Val(PBS.getO(pbsO, 1, "Total"))
                End If

                s = s + " where SuppCode ='" & Replace(Suppcode, "'", "''") & "'"
                writeD(s)
                '*******************************************************************
                ' Goodsin By Month
                '*******************************************************************
                Yr = DueDateDT.Year
                ' Here the graph month comes straight from DueDateDT rather than from the DueDate
                ' text.
                Mth = DueDateDT.Month
                Dim SupGraphDS As New DataSet
                SupGraphDS = PBS.getD("Select * from SuppGrph where SuppCode = '" & Replace(SupplierCode, "'", "''") & "' and Year = " & Yr & " and Month =  " & Mth)
                ' A row holding only the key fields is inserted when missing, so the single Update
                ' below serves both new and existing months.
                If SupGraphDS.Tables(0).Rows.Count = 0 Then


                    writeD("Insert into SuppGrph (SuppCode, Year, Month) Values ('" & Replace(SupplierCode, "'", "''") & "'," & Yr & "," & Mth & ")")

                End If
                s = "Update SuppGrph Set"
                s = s + " PurchVal = PurchVal + " & Val(PBS.getO(pbsO, 1, "Total"))
                s = s + " where SuppCode = '" & Replace(SupplierCode, "'", "''") & "' and Year = " & Yr & " and Month =  " & Mth
                writeD(s)

            End If
            Return True
        Catch ex As Exception
            ' Errors from writeD or getD also end as False with the message kept in
            ' PBS.errorMessage; statements writeD has already run are not undone here.
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
End Class
