Imports System.Data.OleDb
Imports System.Array
Imports System.Convert
Imports System.Math

Partial Public Class PeachDB
    Dim CustomerDisc As String = ""
    Dim QtyPriceLevels As String = ""
    Dim CRefPrice As Double
    Dim errorMessage As String = ""
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False

    ''' <summary>
    ''' Looks up each requested item in the product table and fills in its description, price,
    ''' discount and stock figures in the first table of the given DataSet, then returns that same
    ''' DataSet; on failure it sets DataSetName to "!" followed by a message instead of throwing.
    ''' </summary>
    Function GetProductStatusDS(ds As DataSet, WHArea As String, CustCode As String, DBLocation As String) As DataSet
        Dim Barcode = 0
        Dim Part = 1
        Dim Ord = 2
        Dim Qty = 3
        Dim Price = 4
        Dim Disc = 5
        Dim Descr = 6
        Dim Avail = 7
        Dim CustItem = 8
        Dim RefPrice = 9
        Dim RefPrice2 = 10
        Dim BarCode2 = 11
        Dim RemarkCd = 12

        Dim oDB As DAO.Database
        Dim pDB As DAO.Database
        Dim ProdPrce As Double
        Dim ItemCount As Integer
        Dim MydbEng As DAO.DBEngine

        Try
            MydbEng = New DAO.DBEngine
            Dim RejStat As String = ""
            ' A "./" prefix is resolved against the application's base folder. For example,
            ' "./data/co1" becomes the base directory followed by "data\co1".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-blank location with no backslash has every dot turned into a folder separator.
            ' "acct.co1" becomes "acct\co1", and a name with no dot, such as "pbsvb", becomes
            ' "\pbsvb".
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Both databases are opened read-only (the third argument) and are expected in the
            ' same folder.
            pDB = MydbEng.OpenDatabase(DBLocation & "\PBS.Mdb", , True)
            oDB = MydbEng.OpenDatabase(DBLocation & "\PBO.Mdb", , True)
            Dim rec As DAO.Recordset = pDB.OpenRecordset("Select * From Info")
            Dim pbsInfo As DAO.Recordset = pDB.OpenRecordset("Select * From PBSInfo")
            Dim custrec As DAO.Recordset            'Customer Record Name
            ' The customer code is passed as a query parameter rather than joined into the SQL
            ' text.
            Dim custQuery As DAO.QueryDef = pDB.CreateQueryDef("", "PARAMETERS pCustCode Text ( 255 ); Select * from Customer where Custcode = pCustCode")
            custQuery.Parameters("pCustCode").Value = CustCode
            custrec = custQuery.OpenRecordset()
            Dim prodrec As DAO.Recordset = pDB.OpenRecordset("Product")
            ' Table-type recordsets are needed here so that Index and Seek can be used in the item
            ' loop.
            prodrec.Index = "BarCode"
            Dim sinvrec As DAO.Recordset = pDB.OpenRecordset("ProdCsgn")
            sinvrec.Index = "Part"
            Dim cWH As String
            cWH = Trim(rec.Fields("CsgnWH").Value & "")
            ' WHArea replaces the configured warehouse only when its trimmed length is at least
            ' two characters.
            If Len(Trim(WHArea)) > 1 Then cWH = WHArea
            Dim cYN As Boolean = Trim(rec.Fields("CsgnYN").Value)
            ' An unknown customer is reported through DataSetName with a leading "!", the same
            ' marker the error path uses, after every opened object is closed.
            If custrec.RecordCount = 0 Then
                rec.Close()
                custrec.Close()
                prodrec.Close()
                pbsInfo.Close()
                sinvrec.Close()
                custQuery.Close()
                pDB.Close()
                oDB.Close()
                ds.DataSetName = "!CustomerNotFound"
                Return ds
            End If
            Dim OrderBy As String = "ASC"
            Dim pricerec As DAO.Recordset
            Dim GetRecs As String
            ' When the customer prices as another account, rows for both codes are loaded. The
            ' sort direction puts the PriceAs code's rows first: with customer "B100" and PriceAs
            ' "C200", DESC gives C200 rows before B100.
            If Trim(custrec.Fields("PriceAs").Value & "") > "" Then
                If Trim(custrec.Fields("PriceAs").Value & "") > Trim(custrec.Fields("Custcode").Value & "") Then
                    OrderBy = "DESC"
                Else
                    OrderBy = "ASC"
                End If
                ' Single quotes in codes are doubled so they stay inside the SQL string literals.
                GetRecs = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice," _
                & "StartDate,EndDate FROM CustPrce WHERE (CustCode = '" & Replace(Trim(custrec.Fields("Custcode").Value & ""), "'", "''") _
                & "'"
                GetRecs = GetRecs & " or CustCode = '" & Replace(custrec.Fields("PriceAs").Value & "", "'", "''") & "')"

            Else
                GetRecs = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice," _
                & "StartDate,EndDate FROM CustPrce WHERE CustCode = '" & Replace(Trim(custrec.Fields("Custcode").Value & ""), "'", "''") _
                & "'"
            End If
            GetRecs = GetRecs & " ORDER BY CustCode " & OrderBy & " ," _
                & " [Group] ASC, QtyPrice ASC"
            pricerec = pDB.OpenRecordset(GetRecs)
            ' Moving to the last record makes RecordCount reflect the full row count before
            ' GetRows uses it.
            If pricerec.RecordCount > 0 Then
                pricerec.MoveLast()
                pricerec.MoveFirst()
            End If
            ItemCount = pricerec.RecordCount
            ' valresult stays a plain Object when no price rows exist, which is why SpecPriceArray
            ' is only called when ItemCount is above zero.
            Dim valresult As Object = New Object
            If ItemCount > 0 Then
                ' GetRows returns a two-dimensional array indexed by field and then by row.
                valresult = pricerec.GetRows(ItemCount)
            End If
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1 Step 1
                Dim FoundOK As Boolean = False
                Dim StkCode As String = Trim(CType(ds.Tables(0).Rows(i).Item("Barcode"), String))
                Dim StkPart As String = Trim(CType(ds.Tables(0).Rows(i).Item("Part"), String))
                Dim PartSeries As Integer = Val(ds.Tables(0).Rows(i).Item("Ord"))
                ' The barcode is tried first, with the part number as a fallback. The index is
                ' reset on every row because an earlier row may have left it on "Part".
                If StkCode > "" Then
                    prodrec.Index = "Barcode"
                    prodrec.Seek("=", StkCode)
                    If prodrec.NoMatch Then
                        If StkPart > "" Then
                            prodrec.Index = "Part"
                            prodrec.Seek("=", StkPart)
                        End If
                    End If
                    If prodrec.NoMatch = False Then
                        FoundOK = True
                    End If
                Else
                    If StkPart > "" Then
                        prodrec.Index = "Part"
                        prodrec.Seek("=", StkPart)
                    End If
                    ' Checking StkPart again stops an empty part from picking up a NoMatch result
                    ' left over from a previous row's seek.
                    If StkPart > "" AndAlso prodrec.NoMatch = False Then
                        FoundOK = True
                    End If
                End If
                If FoundOK = False Then
                    ' For an unmatched item only Description is changed; its other columns keep
                    ' their incoming values.
                    ds.Tables(0).Rows(i).Item("Description") = "Not Found"
                Else
                    ds.Tables(0).Rows(i).Item("Part") = fnPad(prodrec.Fields("Part").Value & "")
                    ds.Tables(0).Rows(i).Item("Description") = fnPad(prodrec.Fields("Descr").Value & "")
                    ' RefPrice is the list price Price1 shown with two decimals, so 12.5 becomes
                    ' "12.50".
                    ds.Tables(0).Rows(i).Item("RefPrice") = Format(Val(prodrec.Fields("Price1").Value & ""), "#####0.00")
                    ds.Tables(0).Rows(i).Item("Disc") = ""
                    PartSeries = Val(ds.Tables(0).Rows(i).Item("Ord"))
                    CRefPrice = Val(prodrec.Fields("Price1").Value & "")
                    ProdPrce = Val(prodrec.Fields("Price1").Value & "")
                    Dim DoRefPrice As Boolean = True
                    ' These shared fields are cleared for each item before the pricing calls.
                    ' Whatever CustomerDisc holds afterwards is written to the Disc column.
                    CustomerDisc = ""
                    QtyPriceLevels = ""
                    ProdPrce = CalcPrice(custrec.Fields("PriceLvl").Value & "", ProdPrce, rec, prodrec, custrec, pbsInfo, pricerec, 0)
                    If ItemCount > 0 Then
                        Dim specPrce As Double = SpecPriceArray(custrec.Fields("PriceLvl").Value & "", ProdPrce, rec, prodrec, custrec, pbsInfo, valresult, 0, ItemCount)
                        ' A special price from the price rows replaces the level price only when
                        ' it is lower.
                        If specPrce < ProdPrce Then ProdPrce = specPrce
                    End If

                    ' The customer rebate is applied last, and never to products whose PriceLvl is
                    ' "N". For example, 80.00 with a rebate of 10 becomes 72.00 before rounding to
                    ' cents.
                    If DoRefPrice And Val(custrec.Fields("Rebate").Value & "") <> 0 And Trim(prodrec.Fields("PriceLvl").Value & "") <> "N" Then
                        ProdPrce = (ProdPrce * (100 - (Val(custrec.Fields("Rebate").Value & "")))) / 100
                        ProdPrce = Rounding(ProdPrce, 0.01)
                    End If
                    ds.Tables(0).Rows(i).Item("Price") = Format(ProdPrce, "#####0.00")
                    ds.Tables(0).Rows(i).Item("InStkQty") = Format(Val(prodrec.Fields("InStkQty").Value & ""), "#####0")
                    ' Available is stock minus customer orders minus back orders, for example 50 -
                    ' 12 - 3 = 35. It can be negative.
                    ds.Tables(0).Rows(i).Item("Available") = Val(prodrec.Fields("InStkQty").Value & "") - Val(prodrec.Fields("CustOrdQty").Value & "") - (Val(prodrec.Fields("BkOrdQty").Value & ""))
                    ds.Tables(0).Rows(i).Item("Disc") = CustomerDisc

                    ' With consignment enabled and a specific warehouse chosen, stock comes from
                    ' that warehouse's record, looked up by part and warehouse. Orders are still
                    ' the product-wide totals. If there is no warehouse record, both figures are
                    ' set to zero.
                    If cYN = True And cWH > "" And UCase(cWH) <> "ALL" Then
                        sinvrec.Seek("=", prodrec.Fields("Part").Value & "", cWH)
                        If sinvrec.NoMatch = False Then
                            ds.Tables(0).Rows(i).Item("InStkQty") = Val(sinvrec.Fields("Instkqty").Value & "")
                            ds.Tables(0).Rows(i).Item("Available") = Val(sinvrec.Fields("InStkQty").Value & "") - Val(prodrec.Fields("CustOrdQty").Value & "") - (Val(prodrec.Fields("BkOrdQty").Value & ""))
                        Else
                            ds.Tables(0).Rows(i).Item("InStkQty") = 0
                            ds.Tables(0).Rows(i).Item("Available") = 0
                        End If
                    End If
                End If
            Next
            ' Recordsets and the query are closed before the databases that own them.
            rec.Close()
            pbsInfo.Close()
            custrec.Close()
            prodrec.Close()
            pricerec.Close()
            sinvrec.Close()
            custQuery.Close()
            pDB.Close()
            oDB.Close()
            Return ds
        Catch ex As Exception
            CloseQuietly(oDB, pDB)
            ' Callers detect failure by the "!" prefix; the message is cut to 49 characters. Rows
            ' already processed keep their filled-in values.
            ds.DataSetName = "!" & Mid(ex.Message, 1, 49)
            Return ds
        End Try
    End Function

End Class
