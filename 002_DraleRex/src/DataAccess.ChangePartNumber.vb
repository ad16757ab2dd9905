' Renames or merges a stock part across the PBS Access database, returning "Success" or a message
' starting with "!" on any refusal or error. changePartNumber first checks the write lock,
' switches the working folder to the database folder and reads switches from Info, BusInfo and
' PbsInfo. A plain rename rewrites the Product row and every table keyed by part. A merge instead
' adds the source part's numbers onto the existing target, recomputes a weighted average cost, and
' deletes the source. Both paths write a 'STChange' stock transaction and a ProdAlt row linking
' the new number to the old one.
Imports System.IO
Imports System.IO.File
Imports System.Math

Partial Public Module DataAccess
    'PBS REAL DLL vs PBSSERV DLL
    Public Function changePartNumber(ByVal partFrom As String, _
                                           ByVal partTo As String, _
                                           ByVal mergeYN As Boolean, _
                                           ByVal DBLocation As String) As String

        Dim mDb As DAO.Database
        Dim dbengine As New DAO.DBEngine
        Dim rts As DAO.Recordset
        Dim rts2 As DAO.Recordset
        Dim sql As String = ""
        Dim CurPath As String = ""

        Try
            ' A status beginning with "!" is a refusal or error from the lock check and is passed
            ' back unchanged, matching this function's own "!" convention for failures.
            Dim status As String = getLockStatus(DBLocation, "WRITE")
            If Mid(status, 1, 1) = "!" Then Return status
            ' Quotes are doubled only for the SQL literals below, so O'Ring becomes O''Ring; Seek
            ' calls keep using the raw partFrom and partTo.
            Dim sqlPartFrom As String = Strings.Replace(partFrom, "'", "''")
            Dim sqlPartTo As String = Strings.Replace(partTo, "'", "''")
            Dim pbsDBstr As String = "pbs.mdb"
            ' The path is lower-cased before the prefix test, so "./Data" becomes the application
            ' base folder plus "data", with forward slashes turned into backslashes.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim pbsPic As String
            ' ChDir makes relative names resolve against the database folder. This covers the
            ' PBS.MDB existence check.
            CurPath = CurDir()
            ChDir(DBLocation)
            ' A path such as "d:\pbs" has ":" as its second character, so the current drive is
            ' switched to "d" as well as the folder.
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            ' Opened non-exclusive and writable, with the module's dbPwd in the connect string.
            mDb = dbengine.OpenDatabase(DBLocation & "\" & pbsDBstr, False, False, ";pwd=" & dbPwd)

            'Get tables for trns and cmp access
            rts = mDb.OpenRecordset("Info")
            ' CsgnYN later decides whether duplicate consignment rows are merged, and PbsDate
            ' dates the audit transaction and ProdAlt entry.
            Dim csgnYN As Object = rts.Fields("CsgnYN").Value
            Dim PbsDate As DateTime = rts.Fields("PbsDate").Value
            rts.Close()
            rts = mDb.OpenRecordset("Select Activated999 from BusInfo")
            ' Activated999 selects whether StkTrans is addressed through the pbo or the pbs
            ' qualifier in the SQL below.
            Dim hasOnlineDB As Boolean = rts.Fields("Activated999").Value
            rts.Close()
            rts = mDb.OpenRecordset("Select PictureDB from PbsInfo")
            pbsPic = "PBS"
            ' pbsPic stays "PBS" unless PictureDB is non-blank and PBS.MDB exists in the database
            ' folder; it prefixes ProdPict in later updates.
            If Trim(rts.Fields("PictureDB").Value & "") > "" Then
                If System.IO.File.Exists(pbsPic & ".MDB") Then
                    pbsPic = Trim(rts.Fields("PictureDB").Value & "")
                End If
            End If
            rts.Close()
            rts = mDb.OpenRecordset("Product")
            ' Seek needs a table-type recordset with an index set; every Seek on rts below looks
            ' up the Part index.
            rts.Index = "Part"
            rts2 = mDb.OpenRecordset("ProdAlt")
            rts.Seek("=", partFrom)
            If rts.NoMatch = True Then
                rts.Close()
                mDb.Close()
                Return "!Part: " & partFrom & " not found..."
            End If
            ' Rename path: the new number must not exist yet, otherwise the Product key would
            ' collide.
            If Not mergeYN Then
                rts.Seek("=", partTo)
                If rts.NoMatch = False Then
                    rts.Close()
                    mDb.Close()
                    Return "!Part: " & partTo & " already exists and merge was not selected..."
                End If
                ' After a failed Seek the current record is undefined in DAO, so the source row is
                ' sought again before editing.
                rts.Seek("=", partFrom)
                PBS.EditRec(rts)
                rts.Fields("Part").Value = partTo
                ' OEM is renamed too, but only when its trimmed value equals the old part number.
                If Trim(rts.Fields("OEM").Value & "") = Trim(partFrom) Then rts.Fields("OEM").Value = partTo
                PBS.UpdateRec(rts)
                ' In the rename path only one StkTrans qualifier is updated, chosen by
                ' hasOnlineDB; the merge path updates both.
                If hasOnlineDB Then sql = "UPDATE pbo.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'" Else sql = "UPDATE pbs.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdLcn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdGrph Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdALT Set SuppProd = '" & sqlPartTo & "' WHERE SuppProd = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE Kit Set KitPart = '" & sqlPartTo & "' WHERE KitPart = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE Kit Set KitCode = '" & sqlPartTo & "' WHERE KitCode = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE CustPrce Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdCsgn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE CsgnGrph Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE CsgnStat Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdStat Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE " & pbsPic & ".ProdPict Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                ' The IN clause reaches StkTrans inside the separate PBSTRN.MDB file, found
                ' relative to the database folder set by ChDir.
                sql = "UPDATE StkTrans in PBSTRN.MDB Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                If hasOnlineDB Then
                    ' Inserts a marker transaction (ID 'STChange', type 'ST') for the new part
                    ' whose description names the old one; the date is written in invariant
                    ' dd/MMM/yyyy form inside # delimiters so the day and month are not swapped
                    ' under other cultures.
                    sql = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sql = sql & "('STChange', 'ST',#" & PbsDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                Else
                    sql = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sql = sql & "('STChange', 'ST',#" & PbsDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                End If
                mDb.Execute(sql)
                ' ProdAlt gets SuppProd = new part and SuppPart = old part; SuppBCode uses the
                ' current culture's dd/MM/yy.
                PBS.AddNewRec(rts2)
                rts2.Fields("SuppProd").Value = partTo
                rts2.Fields("SuppPart").Value = partFrom
                rts2.Fields("SuppBCode").Value = "Change:" & PbsDate.ToString("dd/MM/yy")
                PBS.UpdateRec(rts2)
                rts.Close()
                rts2.Close()
                mDb.Close()
            Else
                ' Case-insensitive, so "ab1" into "AB1" is refused as a self-merge.
                If String.Compare(partFrom, partTo, True) = 0 Then
                    rts.Close()
                    rts2.Close()
                    mDb.Close()
                    Return "!Part: " & partTo & " cannot be merged into itself..."
                End If
                rts.Seek("=", partTo)
                If rts.NoMatch = True Then
                    rts.Close()
                    rts2.Close()
                    mDb.Close()
                    Return "!Part: " & partTo & " not found..."
                End If
                'Check graph for merge
                Dim rtsTemp As DAO.Recordset = mDb.OpenRecordset("Select * from Prodgrph where Part ='" & sqlPartFrom & "'")
                Dim rtsGrph As DAO.Recordset = mDb.OpenRecordset("Prodgrph")
                rtsGrph.Index = "Part"
                ' Each ProdGrph period of the source is added onto the target's row for the same
                ' Year and Month, creating that row when the target has none.
                If rtsTemp.RecordCount > 0 Then
                    rtsTemp.MoveFirst()
                    Do While Not rtsTemp.EOF
                        Dim nMonth As Integer = rtsTemp.Fields("Month").Value
                        Dim nYear As Integer = rtsTemp.Fields("Year").Value
                        ' The Part index on ProdGrph is sought with part, year and month, in that
                        ' order.
                        rtsGrph.Seek("=", partTo, nYear, nMonth)
                        If rtsGrph.NoMatch = True Then
                            PBS.AddNewRec(rtsGrph)
                            rtsGrph.Fields("Part").Value = partTo
                            rtsGrph.Fields("Year").Value = nYear
                            rtsGrph.Fields("Month").Value = nMonth
                        Else
                            PBS.EditRec(rtsGrph)
                        End If
                        For ff As Integer = 0 To rtsGrph.Fields.Count - 1
                            ' Every column except the key columns is summed, e.g. source 3 plus
                            ' target 4 gives 7; a newly added target row contributes Val("") = 0.
                            If LCase(rtsGrph.Fields(ff).Name) <> "uid" _
                            And LCase(rtsGrph.Fields(ff).Name) <> "part" _
                            And LCase(rtsGrph.Fields(ff).Name) <> "month" _
                            And LCase(rtsGrph.Fields(ff).Name) <> "year" Then
                                rtsGrph.Fields(rtsGrph.Fields(ff).Name).Value = Val(rtsTemp.Fields(rtsGrph.Fields(ff).Name).Value & "") + Val(rtsGrph.Fields(ff).Value & "")
                            End If
                        Next
                        PBS.UpdateRec(rtsGrph)
                        rtsTemp.MoveNext()
                    Loop
                End If
                ' The source Product row is re-sought because the earlier Seek on partTo moved the
                ' current record.
                rts.Seek("=", partFrom)
                ' Values and names are captured in field order so the target pass below can pair
                ' each field with index ff.
                Dim oldValues() As String = New String(rts.Fields.Count) {}
                Dim fldNames() As String = New String(rts.Fields.Count) {}
                Dim nfieldName As String = ""
                For ff As Integer = 0 To rts.Fields.Count - 1
                    oldValues(ff) = Trim(rts.Fields(ff).Value & "")
                    fldNames(ff) = rts.Fields(ff).Name
                Next
                Dim fcostqty1 As Double = Val(rts.Fields("InStkQty").Value & "")
                Dim fcostVal1 As Double = Val(rts.Fields("AveCost").Value & "")
                rts.Seek("=", partTo)
                PBS.EditRec(rts)
                Dim fcostqty2 As Double = Val(rts.Fields("InStkQty").Value & "")
                Dim fcostVal2 As Double = Val(rts.Fields("AveCost").Value & "")
                For ff As Integer = 0 To rts.Fields.Count - 1
                    nfieldName = fldNames(ff)
                    ' Numeric fields whose name contains QTY or VAL are summed; other numeric
                    ' fields take the source value only when the source is positive and the target
                    ' is zero.
                    If rts.Fields(nfieldName).Type = DAO.DataTypeEnum.dbCurrency Or rts.Fields(nfieldName).Type = DAO.DataTypeEnum.dbSingle Or rts.Fields(nfieldName).Type = DAO.DataTypeEnum.dbDouble Then
                        If (InStr(UCase(nfieldName), "QTY") + InStr(UCase(nfieldName), "VAL")) > 0 Then
                            rts.Fields(nfieldName).Value = Val(rts.Fields(nfieldName).Value & "") + Val(oldValues(ff) & "")
                        Else
                            If Val(oldValues(ff) & "") > 0 And Val(rts.Fields(nfieldName).Value & "") = 0 Then
                                rts.Fields(nfieldName).Value = Val(oldValues(ff) & "")
                            End If
                        End If
                    Else
                        ' Date and text fields are filled from the source only when the target is
                        ' blank, so existing target text always wins.
                        If rts.Fields(nfieldName).Type = DAO.DataTypeEnum.dbDate Or rts.Fields(nfieldName).Type = DAO.DataTypeEnum.dbText Then
                            If Trim(oldValues(ff) & "") > "" And Trim(rts.Fields(nfieldName).Value & "") = "" Then
                                rts.Fields(nfieldName).Value = Trim(oldValues(ff) & "")
                            End If
                        End If
                    End If
                Next
                Dim fCost As Double = 0
                ' InStkQty contains "QTY", so when it is numeric the loop has already summed it.
                ' With 10 at 5.00 and 30 at 7.00 the cost is (50 + 210) / 40 = 6.5; a merged
                ' quantity of zero or less gives 0.
                If Val(rts.Fields("InStkQty").Value & "") > 0 Then
                    fCost = ((fcostqty1 * fcostVal1) + (fcostqty2 * fcostVal2)) / Val(rts.Fields("InStkQty").Value & "")
                End If
                rts.Fields("AveCost").Value = fCost
                ' The merged target is always left active.
                rts.Fields("Active").Value = True
                PBS.UpdateRec(rts)
                sql = "UPDATE pbo.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE pbs.StkTrans Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdALT Set SuppProd = '" & sqlPartTo & "' WHERE SuppProd = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE Kit Set KitPart = '" & sqlPartTo & "' WHERE KitPart = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE Kit Set KitCode = '" & sqlPartTo & "' WHERE KitCode = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE CustPrce Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE ProdCsgn Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                ' Str always writes a period decimal point, so the cost literal parses in SQL
                ' whatever the culture.
                sql = "UPDATE ProdCsgn Set AveCost = " & Str(fCost) & " WHERE Part = '" & sqlPartTo & "'"
                mDb.Execute(sql)
                sql = "UPDATE " & pbsPic & ".ProdPict Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                ' ProdStat rows of the source are deleted rather than merged, and its ProdGrph
                ' rows are deleted only after being summed into the target above.
                sql = "DELETE from ProdStat WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "DELETE from ProdGrph WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                ' The source Product row is removed only after every referencing table has been
                ' repointed.
                sql = "DELETE from Product WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                sql = "UPDATE StkTrans in PBSTRN.MDB Set Part = '" & sqlPartTo & "' WHERE Part = '" & sqlPartFrom & "'"
                mDb.Execute(sql)
                If hasOnlineDB Then
                    sql = "Insert into pbo.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sql = sql & "('STChange', 'ST',#" & PbsDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                Else
                    sql = "Insert into pbs.StkTrans (ID, Trntype, DueDate,Part,[Desc]) Values "
                    sql = sql & "('STChange', 'ST',#" & PbsDate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#,'" & sqlPartTo & "','Change:" & sqlPartFrom & "')"
                End If
                mDb.Execute(sql)
                PBS.AddNewRec(rts2)
                rts2.Fields("SuppProd").Value = partTo
                rts2.Fields("SuppPart").Value = partFrom
                rts2.Fields("SuppBCode").Value = "Change:" & PbsDate.ToString("dd/MM/yy")
                PBS.UpdateRec(rts2)
                If csgnYN = True Then
                    Dim rtsCsgnFrom As DAO.Recordset
                    Dim rtsCsgnTo As DAO.Recordset
                    ' ProdCsgn rows were already renamed at this point, so all consignment rows
                    ' now carry partTo, and ordering by Area makes duplicate areas adjacent.
                    Dim sqlCsgn As String = "Select * from prodcsgn where Part = '" & sqlPartTo & "' Order by Area"
                    rtsCsgnFrom = mDb.CreateDynaset(sqlCsgn)
                    rtsCsgnTo = mDb.OpenTable("Prodcsgn")
                    rtsCsgnTo.Index = "Part"
                    ' Part starts as partFrom, which no selected row carries, so the first row
                    ' always starts a new run.
                    Dim Part As String = ""
                    Dim Area As String = ""
                    Part = partFrom
                    If rtsCsgnFrom.RecordCount > 0 Then
                        rtsCsgnFrom.MoveFirst()
                        Do While Not rtsCsgnFrom.EOF
                            ' A row matching the remembered Part and Area is a duplicate: its
                            ' quantities and values are added onto the record that the Part index
                            ' Seek finds for that key, and the duplicate is deleted; any other row
                            ' starts a new run.
                            If Trim(rtsCsgnFrom.Fields("Part").Value & "") = Part And Trim(rtsCsgnFrom.Fields("Area").Value & "") = Area Then
                                rtsCsgnTo.Seek("=", Part, Area)
                                If rtsCsgnTo.NoMatch = False Then
                                    PBS.EditRec(rtsCsgnTo)
                                    rtsCsgnTo.Fields("InStkQty").Value = Val(rtsCsgnTo.Fields("InStkQty").Value & "") + Val(rtsCsgnFrom.Fields("InStkQty").Value & "")
                                    rtsCsgnTo.Fields("SalQtyMtd").Value = Val(rtsCsgnTo.Fields("SalQtyMtd").Value & "") + Val(rtsCsgnFrom.Fields("SalQtyMtd").Value & "")
                                    rtsCsgnTo.Fields("SalQtyYtd").Value = Val(rtsCsgnTo.Fields("SalQtyYtd").Value & "") + Val(rtsCsgnFrom.Fields("SalQtyYtd").Value & "")
                                    rtsCsgnTo.Fields("PurQtyMtd").Value = Val(rtsCsgnTo.Fields("PurQtyMtd").Value & "") + Val(rtsCsgnFrom.Fields("PurQtyMtd").Value & "")
                                    rtsCsgnTo.Fields("PurQtyYtd").Value = Val(rtsCsgnTo.Fields("PurQtyYtd").Value & "") + Val(rtsCsgnFrom.Fields("PurQtyYtd").Value & "")
                                    rtsCsgnTo.Fields("SalValMtd").Value = Val(rtsCsgnTo.Fields("SalValMtd").Value & "") + Val(rtsCsgnFrom.Fields("SalValMtd").Value & "")
                                    rtsCsgnTo.Fields("SalValYtd").Value = Val(rtsCsgnTo.Fields("SalValYtd").Value & "") + Val(rtsCsgnFrom.Fields("SalValYtd").Value & "")
                                    rtsCsgnTo.Fields("PurValMtd").Value = Val(rtsCsgnTo.Fields("PurValMtd").Value & "") + Val(rtsCsgnFrom.Fields("PurValMtd").Value & "")
                                    rtsCsgnTo.Fields("PurValYtd").Value = Val(rtsCsgnTo.Fields("PurValYtd").Value & "") + Val(rtsCsgnFrom.Fields("PurValYtd").Value & "")
                                    rtsCsgnTo.Fields("PftValMtd").Value = Val(rtsCsgnTo.Fields("PftValMtd").Value & "") + Val(rtsCsgnFrom.Fields("PftValMtd").Value & "")
                                    rtsCsgnTo.Fields("PftValYtd").Value = Val(rtsCsgnTo.Fields("PftValYtd").Value & "") + Val(rtsCsgnFrom.Fields("PftValYtd").Value & "")
                                    PBS.UpdateRec(rtsCsgnTo)
                                End If
                                PBS.DeleteRec(rtsCsgnFrom)
                            Else
                                Part = Trim(rtsCsgnFrom.Fields("Part").Value & "")
                                Area = Trim(rtsCsgnFrom.Fields("Area").Value & "")
                            End If
                            rtsCsgnFrom.MoveNext()
                        Loop 'file
                    End If
                    rtsCsgnFrom.Close()
                    rtsCsgnTo.Close()
                End If
                rts.Close()
                rts2.Close()
                rtsTemp.Close()
                rtsGrph.Close()
                mDb.Close()
            End If
            Return "Success"
        Catch ex As Exception
            ' CloseAll is given only the database; recordsets opened before the failure are not
            ' closed individually here.
            PBS.CloseAll(mDb)
            PBS.logError("Function:ChangePartNumber Part=" & partFrom & ":" & partTo, ex.Message)
            Return "!" & ex.Message
        Finally
            ' Runs on every exit, early returns included, restoring the drive and folder saved in
            ' CurPath; when the failure came before CurPath was captured it is empty and nothing
            ' is changed.
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            If CurPath <> "" Then ChDir(CurPath)
        End Try
    End Function

End Module
