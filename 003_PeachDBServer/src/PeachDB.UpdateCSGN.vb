' Posts a supply quantity for one part into a DAO product database and returns "Success" or an
' error text prefixed with "!". The Product row for the part is found or created. When the Info
' table marks consignment as active, the Supp quantity moves from the store's ProdCsgn row to the
' consignment warehouse row. The Product row stays open for editing through the whole routine and
' is committed once at the end, after its totals are refreshed from the consignment rows. The new
' totals are also written into the caller's ps row.
Imports System.Data.SqlClient
Partial Public Class PeachDB

    Private Function UpdateCSGN(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim psc As DAO.Recordset = Nothing
        Dim StoreCode2 As String = ""
        Dim IsCsgnYN As Boolean
        Dim Qty As Double
        Dim pbsinfo As DAO.Recordset = Nothing
        Dim rsPROD As DAO.Recordset = Nothing, rsPG As DAO.Recordset = Nothing
        Dim msg As String, Part As String
        Try

            pbsinfo = pbsdb.OpenRecordset("Info")
            rsPROD = pbsdb.OpenRecordset("Product")
            rsPROD.Index = "Part"
            rsPG = pbsdb.OpenRecordset("ProdGrph")
            rsPG.Index = "Part"

            ' Info is read at its current (first) record, and CsgnWH names the warehouse area that
            ' receives consignment stock.
            If pbsinfo.Fields("CsgnYN").Value = True Then
                IsCsgnYN = True
                StoreCode2 = Trim(pbsinfo.Fields("CsgnWH").Value & "")
            Else
                IsCsgnYN = False
                StoreCode2 = ""
            End If

            Part = Trim(ps.Fields("Part").Value & "")

            ' The Product row opened here stays in edit or add mode until UpdateRec near the end,
            ' so every later assignment to rsPROD, including the consignment totals, is committed
            ' together.
            rsPROD.Seek("=", Part)
            If Not rsPROD.NoMatch Then
                If EditRec(rsPROD) = False Then Throw New Exception("Error-Edit " & rsPROD.Name & "-" & errorMessage)
            Else
                If AddNewRec(rsPROD) = False Then Throw New Exception("Error-AddNew " & rsPROD.Name & "-" & errorMessage)

                rsPROD.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                ' Description is only written when non-empty, and it is cut to the Descr field's
                ' size so the value fits the column.
                If Trim(ps.Fields("Desc").Value & "") > "" Then rsPROD.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), rsPROD.Fields("Descr").Size)
                rsPROD.Fields("CodeField").Value = StoreCode
                rsPROD.Fields("GrpCode").Value = "PX"
            End If

            If IsCsgnYN = True Then
                psc = pbsdb.OpenRecordset("ProdCsgn")
                psc.Index = "Part"
                ' The Part index on ProdCsgn is sought with both part and area; this row holds the
                ' store's own stock of the part.
                psc.Seek("=", Part, StoreCode)
                If Not psc.NoMatch Then
                    If EditRec(psc) = False Then Throw New Exception("Error-Edit " & psc.Name & "-" & errorMessage)
                Else
                    If AddNewRec(psc) = False Then Throw New Exception("Error-AddNew " & psc.Name & "-" & errorMessage)
                    psc.Fields("Part").Value = Part
                    psc.Fields("Area").Value = StoreCode
                End If
                ' Supp leaves the store area here and is added to the warehouse area below;
                ' appending "" makes a null field read as 0 through Val. Example: Supp 5 and store
                ' InStkQty 20 give 15; with CustOrdQty 3 and AveCost 2, LocalQty becomes 12 and
                ' LocalVal 24.
                psc.Fields("InStkQty").Value = Val(psc.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")
                psc.Fields("LocalQty").Value = Val(psc.Fields("InStkQty").Value & "") - Val(psc.Fields("CustOrdQty").Value & "")
                psc.Fields("LocalVal").Value = Val(psc.Fields("LocalQty").Value & "") * Val(psc.Fields("AveCost").Value & "")
                psc.Fields("InStkVal").Value = Val(psc.Fields("InStkQty").Value & "") * Val(psc.Fields("AveCost").Value & "")
                If UpdateRec(psc) = False Then Throw New Exception("Error-Update " & psc.Name & "-" & errorMessage)


                psc.Seek("=", Part, StoreCode2)
                If Not psc.NoMatch Then
                    If EditRec(psc) = False Then Throw New Exception("Error-Edit " & psc.Name & "-" & errorMessage)
                Else
                    If AddNewRec(psc) = False Then Throw New Exception("Error-AddNew " & psc.Name & "-" & errorMessage)
                    psc.Fields("Part").Value = Part
                    psc.Fields("Area").Value = StoreCode2

                End If
                psc.Fields("InStkQty").Value = Val(psc.Fields("InStkQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                psc.Fields("LocalQty").Value = Val(psc.Fields("InStkQty").Value & "") - Val(psc.Fields("CustOrdQty").Value & "")
                psc.Fields("LocalVal").Value = Val(psc.Fields("LocalQty").Value & "") * Val(psc.Fields("AveCost").Value & "")
                psc.Fields("InStkVal").Value = Val(psc.Fields("InStkQty").Value & "") * Val(psc.Fields("AveCost").Value & "")
                If UpdateRec(psc) = False Then Throw New Exception("Error-Update " & psc.Name & "-" & errorMessage)

                ' After Update, DAO does not make an added row current, so the warehouse row is
                ' sought again before its quantity is read.
                psc.Seek("=", Part, StoreCode2)
                If Not psc.NoMatch Then
                    Qty = Val(psc.Fields("InstkQty").Value & "")
                Else
                    Qty = 0
                End If

                ' The product's LocalQty follows the warehouse quantity only, while InStkQty is
                ' taken from addCsgn.
                rsPROD.Fields("LocalQty").Value = Qty - Val(rsPROD.Fields("CustOrdQty").Value & "")
                rsPROD.Fields("InStkQty").Value = addCsgn(Part, pbsdb)
                rsPROD.Fields("LocalVal").Value = Val(rsPROD.Fields("LocalQty").Value & "") * Val(rsPROD.Fields("AveCost").Value & "")
                rsPROD.Fields("InStkVal").Value = Val(rsPROD.Fields("InStkQty").Value & "") * Val(rsPROD.Fields("AveCost").Value & "")
                ' Assigning to ps requires the caller to have put ps into edit or add mode.
                ps.Fields("InStkQty").Value = Val(rsPROD.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = Qty
                ' psc is only opened inside this branch, so it is closed here rather than with the
                ' other recordsets.
                psc.Close()
            End If



            ' This runs whether or not consignment is active, so every processed Product row is
            ' stamped with the Info date.
            rsPROD.Fields("LastModified").Value = pbsinfo.Fields("PbsDate").Value

            If UpdateRec(rsPROD) = False Then Throw New Exception("Error-Update " & rsPROD.Name & "-" & errorMessage)


            pbsinfo.Close()
            rsPROD.Close()
            rsPG.Close()
            msg = "Success"
        Catch ex As Exception
            ' Any recordset passed to CloseQuietly may still be Nothing if the failure came before
            ' it was opened.
            msg = "!" & ex.Message
            CloseQuietly(pbsinfo, rsPROD, rsPG, psc)
        End Try
        Return msg
    End Function

End Class
