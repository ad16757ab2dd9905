Option Strict Off
Imports System.Web.Mail
Imports System.IO
Imports Microsoft.Reporting.WebForms
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.Cryptography
Imports DAO
Imports GemBox.Spreadsheet
Imports M4USMS.API
Imports M4Integrations
Imports System.Runtime.CompilerServices

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Prices one part for one customer straight from PBS.Mdb through DAO. It returns a header
    ''' record and a value record joined by "~|", with the fields in each joined by "~_". A failed
    ''' lock check or any exception returns text that starts with "!".
    ''' </summary>
    Function GetSpecificProductPriceDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        Dim LockErr As String
        LockErr = getLockStatus(DBLocation, "READ")
        ' When the lock status starts with "!", it is passed back unchanged and no database is
        ' opened.
        If Mid$(LockErr, 1, 1) = "!" Then
            GetSpecificProductPriceDX = LockErr
            Exit Function
        End If
        Dim objWs As DBEngine = New DBEngine
        Dim wsInfo, wsPBSI, wsBI, wsProd, wsCustomer, wsCustPrce As Recordset
        Dim SQLStr As String = ""
        Dim PriceBySupp As String = ""
        Dim PicLocation As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim xmlData As String = ""
        Dim wsdb As DAO.Database = Nothing
        ' Maps ^, ` and ~ back to &, < and = before the code is put into any query.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        Try
            ' A "./" prefix is relative to the application base directory. For example
            ' "./data/shop" becomes BaseDirectory & "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is read as dotted form, and each "." becomes "\". For
            ' example "c.pbsvb" becomes "c\pbsvb". With no dot, a leading "\" is added first, so
            ' "shop" becomes "\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' Opens PBS.Mdb non-exclusive and read-only, with dbPwd as the password.
            wsdb = objWs.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, True, ";pwd=" & dbPwd)
            wsInfo = wsdb.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info")
            wsPBSI = wsdb.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            wsBI = wsdb.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo")
            wsProd = wsdb.OpenRecordset("Product")
            ' Seek on wsProd below needs a table recordset with an index set.
            wsProd.Index = "Part"
            wsCustPrce = wsdb.OpenRecordset("ProdCsgn")
            wsCustPrce.Index = "Part"
            ' Slot 0 holds the header and slot 1 the values. A field name and its value share the
            ' same index in both arrays, so a new field needs an entry in both and a larger bound.
            Dim ReturnFieldsCount(1) As Object
            Dim ReturnFieldsData(8) As Object
            ReturnFieldsCount(0) = String.Join("~_", New String() {"1", "part", "orderqty", "refprice", "price", "disc", "qtypricelevels", "customerpricelevel", "customerpart"})
            For i = 0 To ReturnFieldsData.Length - 1
                ReturnFieldsData(i) = ""
            Next

            ' Seek "=" finds only an exact Part match. With no match, slot 1 stays Nothing and
            ' String.Join writes it as empty, so the result is the header followed by "~|".
            wsProd.Seek("=", srchPart)
            If Not wsProd.NoMatch Then
                ReturnFieldsData(0) = 1
                ReturnFieldsData(1) = Trim(wsProd.Fields("Part").Value & "")
                ' The customer's own part code is looked up only when PBSInfo.CustomerPart is set.
                ' It is filled in even when CustCode is empty.
                If wsPBSI.Fields!CustomerPart.Value = True Then
                    Dim obj As Recordset = wsdb.OpenRecordset("Select custpart from custprce where custcode ='" + CustCode.Replace("'", "''") + "' and part ='" + Trim(wsProd.Fields("Part").Value & "").Replace("'", "''") + "'")
                    If obj.RecordCount > 0 Then
                        obj.MoveFirst()
                        ReturnFieldsData(8) = Trim(obj.Fields!CustPart.Value & "")
                    End If
                    obj.Close()
                End If

                ' These are shared fields and not locals. They are cleared so values from an
                ' earlier call are not returned. After the pricing calls they are copied into
                ' slots 5 to 7.
                CustomerDisc = ""
                CustomerPLvl = ""
                QtyPriceLevels = ""
                ' With no customer code, slots 2 to 7 stay as empty strings.
                If CustCode > "" Then
                    Dim CRetail As Double = 0
                    ' An unknown customer code gives an empty recordset. Reading its Fields then
                    ' raises an error, and the Catch returns the "!" text.
                    wsCustomer = wsdb.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8 from Customer where Custcode = '" & CustCode.Replace("'", "''") & "'")
                    ' Price1 is the starting point for both the reference price and the selling
                    ' price.
                    CRefPrice = Val(wsProd.Fields("Price1").Value & "")
                    CRetail = Val(wsProd.Fields("Price1").Value & "")
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    CRetail = CalcPrice(wsCustomer.Fields("PriceLvl").Value & "", CRetail, wsInfo, wsProd, wsCustomer, wsPBSI, wsBI, PricingQty)
                    ' Both prices are replaced by those from the customer's latest IE transaction
                    ' for the part, dated after three months before PbsDate. The month is written
                    ' as text inside the #...# literal, so day and month order cannot be misread.
                    If wsCustomer.Fields("PriceLastInvoiced").Value = True Then
                        Dim wsstktran As Recordset = wsdb.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(wsCustomer.Fields("CustCode").Value & "").Replace("'", "''") & "' and Part ='" & CStr(wsProd.Fields("Part").Value & "").Replace("'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, wsInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                        If wsstktran.RecordCount > 0 Then
                            CRefPrice = Val(wsstktran.Fields("RefPrice").Value & "")
                            CRetail = Val(wsstktran.Fields("Price").Value & "")
                        End If
                        wsstktran.Close()
                    End If
                    Dim CustPLvl As String
                    ' This picks the product field matched against CustPrce.Group: PriceLvl when
                    ' Info.PriceLvl is on, else PrefSupp when PriceBySupplier is on, else GrpCode.
                    If wsInfo.Fields("PriceLvl").Value = True Then
                        CustPLvl = Trim(wsProd.Fields("PriceLvl").Value & "")
                    ElseIf wsPBSI.Fields!PriceBySupplier.Value = True Then
                        CustPLvl = Trim(wsProd.Fields("PrefSupp").Value & "")
                    Else
                        CustPLvl = Trim(wsProd.Fields("GrpCode").Value & "")
                    End If
                    ' This selects rows for the customer or its PriceAs/PriceAs2 codes, matched on
                    ' the exact part or on the group. The group test is added only when CustPLvl
                    ' is not empty.
                    SQLStr = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                    SQLStr = SQLStr & "WHERE ((CustCode = '" & Trim(wsCustomer.Fields("Custcode").Value & "").Replace("'", "''") & "'"

                    If Trim(wsCustomer.Fields("PriceAs").Value & "") > "" Then
                        SQLStr = SQLStr & " or CustCode = '" & CStr(wsCustomer.Fields("PriceAs").Value & "").Replace("'", "''") & "'"
                    End If
                    If Trim(wsCustomer.Fields("PriceAs2").Value & "") > "" Then
                        SQLStr = SQLStr & " or CustCode = '" & CStr(wsCustomer.Fields("PriceAs2").Value & "").Replace("'", "''") & "'"
                    End If
                    SQLStr = SQLStr & ")"
                    SQLStr = SQLStr & " and (Part = '" & Trim(wsProd.Fields("Part").Value & "").Replace("'", "''") & "'"
                    If CustPLvl > "" Then SQLStr = SQLStr & " or Group = '" & CustPLvl.Replace("'", "''") & "'"
                    SQLStr = SQLStr & "))"
                    SQLStr = SQLStr & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"

                    Dim wsCustPrce2 As Recordset = wsdb.OpenRecordset(SQLStr)
                    Dim RecCount As Int32 = 0
                    If wsCustPrce2.RecordCount > 0 Then
                        ' DAO counts only the rows it has visited, so MoveLast makes RecordCount
                        ' the full total. MoveFirst then rewinds, because GetRows reads from the
                        ' current row.
                        wsCustPrce2.MoveLast()
                        wsCustPrce2.MoveFirst()
                        RecCount = wsCustPrce2.RecordCount
                        Dim custPricingInfo = New Object()
                        If RecCount > 0 Then
                            custPricingInfo = wsCustPrce2.GetRows(RecCount)
                            Dim CPrice As Double
                            CPrice = SpecPriceArray(wsCustomer.Fields("PriceLvl").Value & "", CRetail, wsInfo, wsProd, wsCustomer, wsPBSI, wsBI, custPricingInfo, PricingQty, RecCount)
                            ' A zero from SpecPriceArray means no special price applied, so the
                            ' earlier price stands.
                            If CPrice <> 0 Then CRetail = CPrice
                        End If
                    End If

                    wsCustPrce2.Close()

                    ' The promo column is chosen from the first letter of CustomerPLvl as set by
                    ' the pricing calls, not from the customer's PriceLvl field. G to K map to A,
                    ' and any other letter falls back to Promo1 through the default.
                    Dim CPLvl As String = UCase(Mid(CustomerPLvl, 1, 1))
                    Dim CstmPromo As Double = 0
                    If wsCustomer.Fields("NoPromo").Value = False And IsDate(wsProd.Fields("ProstDate").Value & "") And IsDate(wsProd.Fields("ProFinDate").Value & "") Then
                        Dim PromoSt As Date = wsProd.Fields("ProstDate").Value
                        Dim PromoFin As Date = wsProd.Fields("ProFinDate").Value
                        Dim CurDate As Date = wsInfo.Fields("PbsDate").Value & ""
                        ' A promo applies only when PbsDate lies within the promo dates, with both
                        ' ends included.
                        If CurDate >= PromoSt And CurDate <= PromoFin Then
                            If CPLvl > "F" And CPLvl < "L" Then CPLvl = "A"
                            CstmPromo = Val(wsProd.Fields("Promo1").Value & "")
                            If CPLvl = "A" Then CstmPromo = Val(wsProd.Fields("Promo1").Value & "")
                            If CPLvl = "B" Then CstmPromo = Val(wsProd.Fields("Promo2").Value & "")
                            If CPLvl = "C" Then CstmPromo = Val(wsProd.Fields("Promo3").Value & "")
                            If CPLvl = "D" Then CstmPromo = Val(wsProd.Fields("Promo4").Value & "")
                            If CPLvl = "E" Then CstmPromo = Val(wsProd.Fields("Promo5").Value & "")
                            If CPLvl = "F" Then CstmPromo = Val(wsProd.Fields("Promo6").Value & "")
                        End If
                        ' A promo is used only if it is positive and below the current price. It
                        ' clears the discount text, because that text described the price it
                        ' replaces.
                        If CstmPromo > 0 And CstmPromo < CRetail Then
                            CRetail = CstmPromo
                            CustomerDisc = ""
                        End If
                    End If
                    ' The rebate runs after promos, so a promo price is rebated too. Both prices
                    ' are cut and rounded to 0.01. For example, 20.00 at 5% gives 19.00.
                    If RebateYN = True And (Val(wsCustomer.Fields("Rebate").Value & "") <> 0 And Trim(wsProd.Fields("PriceLvl").Value & "") <> "N") Then
                        CRetail = CRetail * (100 - Val(wsCustomer.Fields("Rebate").Value & "")) / 100
                        CRetail = Rounding(CRetail, 0.01)

                        CRefPrice = CRefPrice * (100 - Val(wsCustomer.Fields("Rebate").Value & "")) / 100
                        CRefPrice = Rounding(CRefPrice, 0.01)

                    End If
                    ' Markup runs after the rebate and applies only when a POLData folder exists
                    ' under DBLocation. For example, 19.00 at 10% gives 20.90. The reference price
                    ' is not marked up.
                    If Val(wsProd.Fields("Markup").Value & "") <> 0 And (Trim(wsProd.Fields("PriceLvl").Value & "") = "N" Or Trim(wsProd.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim MyInfo As System.IO.DirectoryInfo = New IO.DirectoryInfo(DBLocation & "\POLData")
                        If MyInfo.Exists = True Then
                            CRetail = CRetail * (100 + Val(wsProd.Fields("Markup").Value & "")) / 100
                            CRetail = Rounding(CRetail, 0.01)
                        End If
                    End If
                    ' The reference price is never returned below the selling price.
                    If CRefPrice < CRetail Then CRefPrice = CRetail
                    ' Str puts a leading space before a non-negative number, and Trim removes it.
                    ReturnFieldsData(2) = Trim(Str(PricingQty))
                    ' Both prices go out as unformatted Doubles, so their decimals follow the
                    ' default number-to-text conversion.
                    ReturnFieldsData(3) = CRefPrice
                    ReturnFieldsData(4) = CRetail
                    ReturnFieldsData(5) = CustomerDisc
                    ReturnFieldsData(6) = QtyPriceLevels
                    ReturnFieldsData(7) = CustomerPLvl
                    wsCustomer.Close()

                End If

                ReturnFieldsCount(1) = String.Join("~_", ReturnFieldsData)
            End If
            xmlData = String.Join("~|", ReturnFieldsCount)
            ' All recordsets are closed before the database that owns them.
            wsInfo.Close()
            wsPBSI.Close()
            wsBI.Close()
            wsCustPrce.Close()
            wsProd.Close()
            wsdb.Close()
            GetSpecificProductPriceDX = xmlData
        Catch ex As Exception
            ' Callers tell an error from data by the leading "!". wsdb is handed to PBS.CloseAll,
            ' and it is still Nothing if the failure came before OpenDatabase.
            GetSpecificProductPriceDX = "!" & ex.Message
            PBS.CloseAll(wsdb)
        End Try
    End Function
End Class
