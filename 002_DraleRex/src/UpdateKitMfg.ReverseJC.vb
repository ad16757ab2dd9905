' Backs out job-card on-order totals, the JCOrdQty and JCOrdVal fields, kept on product records
' and, when CsgnYN is set, on per-area consignment records. ReverseJCDAO reads the stored
' transaction lines for one ID, lowers those totals by each line's Ord, and then deletes the
' lines. JCDeleteRowsDAO does the same for rows named in the DeletedRows list, subtracting price
' times Ord from the value, and deletes each row. Both position the shared recordsets Prodset,
' CsgnSet and GIStkSet with Seek, so those must already be open on a suitable index. Each returns
' False and leaves the exception text in PBS.errorMessage on failure.
Partial Public Class UpdateKitMfg

    Private Function ReverseJCDAO(ByVal JCID As String) As Boolean
        Dim JCset As DAO.Recordset = Nothing
        Try
            Dim sqlstr As String
            Dim Part As String
            ' RevSign stays 1 here, so each line's Ord is subtracted from the totals.
            Dim RevSign As Integer = 1
            ' Only completed ('C') lines entered from 'KM' are read for reversal, and the ID is
            ' quoted by doubling single quotes.
            sqlstr = "Select * from Stktrans in " & trn999DB & " where ID = '" & Replace(JCID, "'", "''") & "' and Status ='C' and enteredfrom ='KM'"
            JCset = Pbsdb.OpenRecordset(sqlstr)
            If JCset.RecordCount > 0 Then
                JCset.MoveFirst()
                Do Until JCset.EOF
                    Dim JCLineOrd As Single = Val(JCset.Fields("Ord").Value & "")
                    Prodset.Seek("=", JCset.Fields("Part").Value & "")
                    Part = Trim(JCset.Fields("Part").Value & "")
                    Prodset.Seek("=", Part)
                    ' Blank part codes trim to an empty string, which is not greater than twenty
                    ' spaces, so they are skipped, as are parts with no product record.
                    If Not Prodset.NoMatch And Part > Space(20) Then
                        If PBS.EditRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        ' Example: JCOrdQty 10 and a line Ord of 4 leave 6, and with AveCost 2.5
                        ' the next line sets JCOrdVal to 15. The value is recomputed from the new
                        ' quantity, not reduced by the line's own price.
                        Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - (JCLineOrd * RevSign)
                        Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        ' The area record comes from CsgnList only, and a missing one is created,
                        ' so a reversal can leave a new area row with a negative quantity.
                        If CsgnYN And CsgnList <> "" Then
                            CsgnSet.Seek("=", Part, CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If PBS.EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                            Else
                                If PBS.AddNewRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                                CsgnSet.Fields("Part").Value = Part
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If
                            CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - (JCLineOrd * RevSign)
                            ' The area value also uses the product's AveCost.
                            CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            If PBS.UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If
                        ' The product row is saved only after its consignment row, so an area
                        ' failure leaves the product edit unsaved.
                        If PBS.UpdateRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                    End If
                    JCset.MoveNext()
                Loop
            End If
            JCset.Close()
            JCset = Nothing
            ' The delete drops every 'KM' line for this ID, whatever its status, including lines
            ' the loop skipped.
            Pbsdb.Execute("Delete * from stktrans in " & trn999DB & " where id = '" & Replace(JCID, "'", "''") & "' and enteredfrom = 'KM'")
            PBS.errorMessage = ""
            ReverseJCDAO = True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            If JCset IsNot Nothing Then JCset.Close()
            ReverseJCDAO = False
        End Try
    End Function

    Private Function JCDeleteRowsDAO() As Boolean
        Try
            Dim DeletedRows() As String
            Dim StkPart, FromCgn As String
            ' DeletedRows is a comma-separated list, and an empty or blank value means there is
            ' nothing to undo.
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                DeletedRows = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(",")
                If DeletedRows.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To DeletedRows.Length - 1
                        ' Val reads each entry's leading number, so for "12,x,0,15" only 12 and 15
                        ' are used as GIStkSet keys.
                        If Val(DeletedRows(i)) > 0 Then
                            GIStkSet.Seek("=", Val(DeletedRows(i)))
                            If Not GIStkSet.NoMatch Then
                                StkPart = Trim(GIStkSet.Fields("Part").Value & "")
                                Prodset.Seek("=", StkPart)
                                FromCgn = CsgnList
                                ' A row's own FromArea overrides CsgnList when choosing the
                                ' consignment record.
                                If Trim(GIStkSet.Fields("FromArea").Value & "") > "" Then
                                    FromCgn = Trim(GIStkSet.Fields("FromArea").Value & "")
                                End If
                                If Not Prodset.NoMatch Then
                                    If PBS.EditRec(Prodset) = False Then
                                        Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                    End If
                                    Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(GIStkSet.Fields("Ord").Value & "")
                                    ' Example: Ord 3 at price 5 lowers JCOrdQty by 3 and JCOrdVal
                                    ' by 15.
                                    Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (Val(GIStkSet.Fields("price").Value & "") * Val(GIStkSet.Fields("Ord").Value & ""))
                                    If PBS.UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                    End If

                                    If CsgnYN Then
                                        CsgnSet.Seek("=", StkPart, FromCgn)
                                        ' A missing area record is left alone here rather than
                                        ' created.
                                        If Not CsgnSet.NoMatch Then
                                            If PBS.EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                            End If
                                            CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Val(GIStkSet.Fields("Ord").Value & "")
                                            CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (Val(GIStkSet.Fields("price").Value & "") * Val(GIStkSet.Fields("Ord").Value & ""))
                                            If PBS.UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                            End If
                                        End If
                                    End If
                                End If
                                ' The stock row is deleted even when its part has no product
                                ' record, and its totals then stay as they were.
                                If PBS.DeleteRec(GIStkSet) = False Then
                                    Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' It returns True when the list is empty or holds no usable keys.
            JCDeleteRowsDAO = True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            JCDeleteRowsDAO = False
        End Try
    End Function
End Class
