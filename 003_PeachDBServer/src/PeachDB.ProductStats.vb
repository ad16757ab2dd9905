' Posts one sale line to a product's running sales, profit and stock figures in a DAO database,
' and returns "Success" or the error text prefixed with "!". UpdateProductStats reads the current
' record of the caller's recordset and adds its figures to the Product row, to a monthly ProdGrph
' row and, when the Info record's consignment flag is on, to the store's ProdCsgn row and a
' monthly CsgnGrph row. Records are changed through EditRec, AddNewRec and UpdateRec, and a False
' return from any of them is turned into an exception that carries the shared errorMessage text.
Partial Public Class PeachDB

    ''' <summary>
    ''' Every lookup uses the trimmed Part from ps as its key. The recordsets it opens are closed on
    ''' both the success and failure paths. Each UpdateRec is its own save, so a failure part-way
    ''' leaves earlier rows saved and later ones untouched.
    ''' </summary>
    Private Function UpdateProductStats(ByVal StoreCode As String, ByVal pbsdb As DAO.Database, ByVal ps As DAO.Recordset) As String
        Dim SalVal As Double, PftVal As Double, PftPc As Double
        Dim WHQty As Double
        Dim WHCode As String = ""
        Dim HasCsgn As Boolean

        ' Info is not moved, so its flags and PbsDate come from whichever record it is on when
        ' opened.
        Dim Info As DAO.Recordset = pbsdb.OpenRecordset("Info")
        Dim P As DAO.Recordset = pbsdb.OpenRecordset("Product")
        ' Seek only works once Index is set, so each keyed recordset gets its index before any
        ' Seek.
        P.Index = "Part"
        Dim PG As DAO.Recordset = pbsdb.OpenRecordset("ProdGrph")
        Dim SG As DAO.Recordset = pbsdb.OpenRecordset("CsgnGrph")
        PG.Index = "Part"
        SG.Index = "Part"
        ' PC stays Nothing unless the consignment branch opens it, which lets the Catch block tell
        ' whether PC needs closing.
        Dim PC As DAO.Recordset = Nothing

        Try
            ' The flag is read from the current Info record. HasCsgn gates the store stock update.
            ' WHCode is blank when the flag is off, which also skips the store history.
            If Info.Fields("CsgnYN").Value = True Then
                HasCsgn = True
                WHCode = Trim(Info.Fields("CsgnWH").Value & "")
            Else
                HasCsgn = False
                WHCode = ""
            End If
            Dim Part As String = Trim(ps.Fields("Part").Value & "")

            P.Seek("=", Part)
            If Not P.NoMatch Then 'Part already in file
                If EditRec(P) = False Then Throw New Exception("Error-Edit " & P.Name & "-" & errorMessage)
                If Trim(P.Fields("GrpCode").Value & "") <> Trim(ps.Fields("GrpCode").Value & "") Then
                    If Trim(P.Fields("GrpCode").Value & "") > "" Then
                    End If
                End If
            Else
                ' A new product is stamped with the store code and group "PX".
                If AddNewRec(P) = False Then Throw New Exception("Error-AddNew " & P.Name & "-" & errorMessage)
                P.Fields("Part").Value = Trim(ps.Fields("Part").Value & "")
                ' Left cuts the description to the Descr field's Size, so a 50-character text in a
                ' 40-character field keeps its first 40 characters.
                If Trim(ps.Fields("Desc").Value & "") > "" Then P.Fields("Descr").Value = Left(Trim(ps.Fields("Desc").Value & ""), P.Fields("Descr").Size)
                P.Fields("CodeField").Value = StoreCode
                P.Fields("GrpCode").Value = "PX"
            End If

            ' Appending "" before Val turns a Null field into 0, so a new or blank row starts its
            ' totals from zero. Supp is added as the quantity sold.
            P.Fields("SalQtyMtd").Value = Val(P.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            P.Fields("SalQtyYtd").Value = Val(P.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
            ' Sales value is net of tax: Nett 115 with SalesTax 15 adds 100.
            P.Fields("SalValMtd").Value = Val(P.Fields("SalValMtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            P.Fields("SalValYtd").Value = Val(P.Fields("SalValYtd").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            P.Fields("PftValMtd").Value = Val(P.Fields("PftValMtd").Value & "") + Val(ps.Fields("profit").Value & "")
            P.Fields("PftValYtd").Value = Val(P.Fields("PftValYtd").Value & "") + Val(ps.Fields("profit").Value & "")

            SalVal = Val(P.Fields("SalValMtd").Value & "")
            PftVal = Val(P.Fields("PftValMtd").Value & "")
            PftPc = 0
            ' Margin percent from the running totals: PftVal 25 on SalVal 100 gives 25. A zero
            ' sales value leaves 0 and avoids dividing by zero.
            If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
            P.Fields("PftPcMtd").Value = PftPc

            SalVal = Val(P.Fields("SalValYtd").Value & "")
            PftVal = Val(P.Fields("PftValYtd").Value & "")
            PftPc = 0
            If SalVal <> 0 Then PftPc = PftVal * 100 / SalVal
            P.Fields("PftPcYtd").Value = PftPc

            ' The last-sale date is always replaced. The first-sale date is set only while it is
            ' not yet a valid date.
            P.Fields("LSaleDate").Value = ps.Fields("duedate").Value
            If Not IsDate(P.Fields("FSaleDate").Value & "") Then P.Fields("FSaleDate").Value = ps.Fields("duedate").Value
            P.Fields("LastModified").Value = Info.Fields("PbsDate").Value

            If HasCsgn = True Then
                PC = pbsdb.OpenRecordset("ProdCsgn")
                PC.Index = "Part"
                ' ProdCsgn is keyed on part and area, so this finds the selling store's row.
                PC.Seek("=", Part, StoreCode)
                If Not PC.NoMatch Then
                    If EditRec(PC) = False Then Throw New Exception("Error-Edit " & PC.Name & "-" & errorMessage)
                Else
                    If AddNewRec(PC) = False Then Throw New Exception("Error-AddNew " & PC.Name & "-" & errorMessage)
                    PC.Fields("Part").Value = Part
                    PC.Fields("Area").Value = StoreCode
                End If
                ' Stock on hand drops by the quantity sold: InStkQty 10 and Supp 3 leaves 7.
                PC.Fields("InStkQty").Value = Val(PC.Fields("InStkQty").Value & "") - Val(ps.Fields("Supp").Value & "")

                PC.Fields("SalQtyMtd").Value = Val(PC.Fields("SalQtyMtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                ' Unlike the Product and monthly rows, the store row adds Nett without subtracting
                ' SalesTax.
                PC.Fields("SalValMtd").Value = Val(PC.Fields("SalValMtd").Value & "") + Val(ps.Fields("Nett").Value & "")
                PC.Fields("PftValMtd").Value = Val(PC.Fields("PftValMtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                PC.Fields("SalQtyYtd").Value = Val(PC.Fields("SalQtyYtd").Value & "") + Val(ps.Fields("Supp").Value & "")
                PC.Fields("SalValYtd").Value = Val(PC.Fields("SalValYtd").Value & "") + Val(ps.Fields("Nett").Value & "")
                PC.Fields("PftValYtd").Value = Val(PC.Fields("PftValYtd").Value & "") + Val(ps.Fields("Profit").Value & "")
                ' The store row inherits the product's cost only while its own cost is 0 and the
                ' product's is positive, so an existing store cost is kept.
                If Val(PC.Fields("AveCost").Value & "") = 0 And Val(P.Fields("AveCost").Value & "") > 0 Then PC.Fields("AveCost").Value = Val(P.Fields("AveCost").Value & "")
                If Val(PC.Fields("LastCost").Value & "") = 0 And Val(P.Fields("LastCost").Value & "") > 0 Then PC.Fields("LastCost").Value = Val(P.Fields("LastCost").Value & "")
                PC.Fields("InStkVal").Value = Val(PC.Fields("InStkQty").Value & "") * Val(PC.Fields("AveCost").Value & "")

                ' Local quantity is stock less customer orders: 7 in stock with 2 on order gives
                ' 5, priced at AveCost below.
                PC.Fields("LocalQty").Value = Val(PC.Fields("InStkQty").Value & "") - Val(PC.Fields("CustOrdQty").Value & "")
                PC.Fields("LocalVal").Value = Val(PC.Fields("LocalQty").Value & "") * Val(PC.Fields("AveCost").Value & "")
                PC.Fields("LSaleDate").Value = ps.Fields("duedate").Value
                If Not IsDate(PC.Fields("FSaleDate").Value) Then PC.Fields("FSaleDate").Value = ps.Fields("duedate").Value 'don't owerwrite with 30/12/99
                ' The store row must be saved before the next Seek, because that Seek moves PC off
                ' the edited record.
                If UpdateRec(PC) = False Then Throw New Exception("Error-Update " & PC.Name & "-" & errorMessage)

                ' The warehouse row is looked up with the same part. With no row, warehouse stock
                ' counts as 0. If WHCode equals StoreCode, this reads the row just saved.
                PC.Seek("=", Part, WHCode)
                If Not PC.NoMatch Then
                    WHQty = Val(PC.Fields("InstkQty").Value & "")
                Else
                    WHQty = 0
                End If
                ' The product's local quantity uses warehouse stock, not the store's, less the
                ' product's own customer orders.
                P.Fields("LocalQty").Value = WHQty - Val(P.Fields("CustOrdQty").Value & "")
                P.Fields("InStkQty").Value = addCsgn(Part, pbsdb) 'overall quantity for IA display only
                P.Fields("LocalVal").Value = Val(P.Fields("LocalQty").Value & "") * Val(P.Fields("AveCost").Value & "")
                P.Fields("InStkVal").Value = Val(P.Fields("InStkQty").Value & "") * Val(P.Fields("AveCost").Value & "")
                ' These figures are written back into the caller's sale record. Nothing here calls
                ' Update on ps.
                ps.Fields("InStkQty").Value = Val(P.Fields("InStkQty").Value & "")
                ps.Fields("WHQty").Value = WHQty

                ' Setting PC to Nothing after closing keeps the Catch block from closing it a
                ' second time.
                PC.Close()
                PC = Nothing
            End If
            ' The Product row is saved only after the consignment block, so the stock fields set
            ' there are included.
            If UpdateRec(P) = False Then Throw New Exception("Error-Update " & P.Name & "-" & errorMessage)

            Dim saleYear As Integer = Year(ps.Fields("duedate").Value & "")
            Dim saleMonth As Integer = Month(ps.Fields("duedate").Value)

            ' ProdGrph holds one row per part, year and month. A sale due in month 3 adds to that
            ' year's Month 3 row, or creates it.
            PG.Seek("=", Part, saleYear, saleMonth)
            If Not PG.NoMatch Then 'Part already in file
                If EditRec(PG) = False Then Throw New Exception("Error-Edit " & PG.Name & "-" & errorMessage)
            Else
                If AddNewRec(PG) = False Then Throw New Exception("Error-AddNew " & PG.Name & "-" & errorMessage)
                PG.Fields("Part").Value = Part
                PG.Fields("Year").Value = saleYear
                PG.Fields("Month").Value = saleMonth
            End If
            PG.Fields("SalesQty").Value = Val(PG.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
            PG.Fields("SalesVal").Value = Val(PG.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
            PG.Fields("ProfitVal").Value = Val(PG.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
            If UpdateRec(PG) = False Then Throw New Exception("Error-Update " & PG.Name & "-" & errorMessage)

            If WHCode > "" Then
                saleYear = Year(ps.Fields("duedate").Value & "")
                saleMonth = Month(ps.Fields("duedate").Value & "")
                ' The store history is keyed on StoreCode, even though WHCode decides whether it
                ' runs.
                SG.Seek("=", Part, StoreCode, saleYear, saleMonth)
                If Not SG.NoMatch Then 'Part already in file
                    If EditRec(SG) = False Then Throw New Exception("Error-Edit " & SG.Name & "-" & errorMessage)
                Else
                    If AddNewRec(SG) = False Then Throw New Exception("Error-AddNew " & SG.Name & "-" & errorMessage)
                    SG.Fields("Part").Value = Part
                    SG.Fields("Area").Value = StoreCode
                    SG.Fields("Year").Value = saleYear
                    SG.Fields("Month").Value = saleMonth
                End If
                SG.Fields("SalesQty").Value = Val(SG.Fields("SalesQty").Value & "") + Val(ps.Fields("Supp").Value & "")
                SG.Fields("SalesVal").Value = Val(SG.Fields("SalesVal").Value & "") + (Val(ps.Fields("Nett").Value & "") - Val(ps.Fields("SalesTax").Value & ""))
                SG.Fields("ProfitVal").Value = Val(SG.Fields("ProfitVal").Value & "") + Val(ps.Fields("profit").Value & "")
                If UpdateRec(SG) = False Then Throw New Exception("Error-Update " & SG.Name & "-" & errorMessage)
            End If

            Info.Close()
            P.Close()
            PG.Close()
            SG.Close()
            Return "Success"

        Catch ex As Exception
            ' Closing here drops any record still held by EditRec or AddNewRec. Rows already saved
            ' by UpdateRec stay saved.
            Info.Close()
            P.Close()
            PG.Close()
            SG.Close()
            If PC IsNot Nothing Then PC.Close()

            ' The leading "!" marks failure to the caller, in place of "Success".
            Return "!" & ex.Message
        End Try
    End Function

End Class
