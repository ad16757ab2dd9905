Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports GemBox.Spreadsheet
Imports ICSharpCode.SharpZipLib.Zip
Imports peachtree
Imports ICSharpCode.SharpZipLib.Core
Imports System.Web.HttpServerUtility

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Looks up one product by part code and returns its six sell prices recalculated for a
    ''' proposed new cost. The result is a header row plus at most one data row, with fields joined
    ''' by "~_" and rows by "~|". Any failure returns "!" plus the message. Four pricing passes run
    ''' in order (price-as mapping, markup code, maintained margin, supplier-group discount), and
    ''' each can overwrite prices set by the passes before it.
    ''' </summary>
    Public Function getGIPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, _
                                 ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, ByVal maintainMargin As Boolean, _
                                 ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        ' The lock check runs before anything is opened. A status starting with "!" is handed back
        ' unchanged as this method's result.
        Dim sLockStatus As String = getLockStatus(DBLocation, "READ")

        getGIPricesDX = ""
        If Mid(sLockStatus, 1, 1) = "!" Then getGIPricesDX = sLockStatus : Return getGIPricesDX
        Dim db1 As New DAO.DBEngine
        Dim infoRS, pbsinfoRS, busRS, custRS, suppRS, prodRS, markupRS, custPriceRS, groupRS As DAO.Recordset
        Dim uPrice1, uPrice2, uPrice3, uPrice4, uPrice5, uPrice6 As Double
        uPrice1 = 0 : uPrice2 = 0 : uPrice3 = 0 : uPrice4 = 0 : uPrice5 = 0 : uPrice6 = 0
        Dim unitQty As Double = 1, iCost As Double = 0, tPrice As Double
        Dim tkePC As Single = 1, margin As Single = 0
        Dim cDB As DAO.Database = Nothing

        Try


            ' A path starting "./" is taken as relative to the application folder, with forward
            ' slashes turned into backslashes. For example, "./data/shop" becomes the base
            ' directory plus "data\shop".
            If Left$(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid$(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A non-empty location with no backslash is read as a dotted name. Without any dot it
            ' gets a leading backslash ("shop" becomes "\shop"). Every dot is then turned into a
            ' backslash ("pbs.shop" becomes "pbs\shop").
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation

                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid$(DBLocation, i, 1) = "\"
                Next
            End If

            ' An empty location falls back to c:\pbsvb, and PBS.Mdb in that folder is opened next
            ' with the password in dbPwd.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The two Boolean arguments of DAO OpenDatabase open the file non-exclusive and
            ' read-only.
            cDB = db1.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' Info, PBSInfo and BusInfo are settings tables. Only the record each recordset is
            ' positioned on after opening is read below, so they need no index or seek.
            infoRS = cDB.OpenRecordset("Info")
            pbsinfoRS = cDB.OpenRecordset("PBSInfo")
            busRS = cDB.OpenRecordset("BusInfo")

            'Open Tables
            prodRS = cDB.OpenRecordset("Product", , , )
            ' Each lookup table gets an index because DAO Seek on a table-type recordset needs an
            ' Index set first.
            prodRS.Index = "Part"
            custRS = cDB.OpenRecordset("Customer", , , )
            custRS.Index = "CustCode"
            suppRS = cDB.OpenRecordset("Supplier", , , )
            suppRS.Index = "SuppCode"
            custPriceRS = cDB.OpenRecordset("CustPrce", , , )
            custPriceRS.Index = "CustGrp"
            markupRS = cDB.OpenRecordset("Markup", , , )
            markupRS.Index = "Code"
            groupRS = cDB.OpenRecordset("Group", , , ) ' Add on 18 Aug Ver 1.7.7.7
            groupRS.Index = "Code" ' Add on 18 Aug Ver 1.7.7.7

            ' tbDetail(0) holds the column names and tbDetail(1) the product row. rowStr is
            ' reused, first for the names and then overwritten with the values, so value slots
            ' must keep the same order as the names. Its last slot is never filled, so each joined
            ' row ends with an empty field after "~_".
            Dim tbDetail(1) As Object
            Dim rowStr(9) As Object
            rowStr(0) = "recordcount"
            rowStr(1) = "part"
            rowStr(2) = "price1"
            rowStr(3) = "price2"
            rowStr(4) = "price3"
            rowStr(5) = "price4"
            rowStr(6) = "price5"
            rowStr(7) = "price6"
            rowStr(8) = "uid"
            tbDetail(0) = String.Join("~_", rowStr)
            ' This is an exact-match seek on the Part index. On a miss tbDetail(1) stays Nothing,
            ' which String.Join writes as empty, so the caller gets only the header followed by
            ' "~|".
            prodRS.Seek("=", srchPart)
            If Not prodRS.NoMatch Then

                rowStr(0) = 1
                rowStr(1) = Trim(prodRS.Fields("Part").Value & "")
                ' The stored prices are the starting point, and each later pass replaces only the
                ' levels it computes.
                uPrice1 = Val(prodRS.Fields("Price1").Value) 'Added on 18 Aug Ver 1.7.7.7 - START
                uPrice2 = Val(prodRS.Fields("Price2").Value)
                uPrice3 = Val(prodRS.Fields("Price3").Value)
                uPrice4 = Val(prodRS.Fields("Price4").Value)
                uPrice5 = Val(prodRS.Fields("Price5").Value)
                uPrice6 = Val(prodRS.Fields("Price6").Value) 'Added on 18 Aug Ver 1.7.7.7 - END

                ' The price-as pass (RCTC) needs a product that is not FixPrice. The business
                ' setting must allow repricing from any supplier, or the given supplier must be
                ' the preferred one (trimmed, case-insensitive). With MarkupHigherOnly set, the
                ' new cost must also be at least the current cost.
                If RCTC And prodRS.Fields("FixPrice").Value = False Then
                    If busRS.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(prodRS.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If pbsinfoRS.Fields("MarkupHigherOnly").Value = False Or newCost >= Val(prodRS.Fields("Currcost").Value & "") Then
                            ' Units per purchase come from PackSize unless ROUnitQty is set, in
                            ' which case they come from UnitQty. With PackConversion on and more
                            ' than one unit, the cost is spread per unit: a new cost of 24 for a
                            ' pack of 12 gives an iCost of 2.
                            If pbsinfoRS.Fields("ROUnitQty").Value = False Then unitQty = Val(prodRS.Fields("PackSize").Value & "") Else unitQty = Val(prodRS.Fields("UnitQty").Value & "")
                            iCost = newCost
                            If pbsinfoRS.Fields("PackConversion").Value = True And unitQty > 1 Then iCost = iCost / unitQty 'Ver 1.7.7.7 - Start
                            ' Each PriceasX setting is passed to CalcMU with the unit cost. A
                            ' blank setting leaves that level alone, and a result of zero or less
                            ' never replaces a price.
                            If Trim(pbsinfoRS.Fields("PriceasRetail").Value & "") > "" Then
                                tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasRetail").Value & ""), iCost, True, prodRS, custPriceRS, pbsinfoRS)
                                ' With PriceLvl2 set, the retail and trade results move one level
                                ' down: retail fills price 2 and trade fills price 3, instead of
                                ' prices 1 and 2.
                                If infoRS.Fields("PriceLvl2").Value = True Then
                                    If tPrice > 0 Then uPrice2 = tPrice
                                Else
                                    If tPrice > 0 Then uPrice1 = tPrice
                                End If
                            End If
                            If Trim(pbsinfoRS.Fields("PriceasTrade").Value & "") > "" Then
                                tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasTrade").Value & ""), iCost, False, prodRS, custPriceRS, pbsinfoRS)
                                If infoRS.Fields("PriceLvl2").Value = True Then
                                    If tPrice > 0 Then uPrice3 = tPrice
                                Else
                                    If tPrice > 0 Then uPrice2 = tPrice
                                End If
                            End If
                            ' The Cust3 to Cust6 settings always target levels 3 to 6. So with
                            ' PriceLvl2 set, a Cust3 result overwrites the trade price just placed
                            ' in price 3.
                            If Trim(pbsinfoRS.Fields("PriceasCust3").Value & "") > "" Then tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasCust3").Value & ""), iCost, False, prodRS, custPriceRS, pbsinfoRS) : If tPrice > 0 Then uPrice3 = tPrice
                            If Trim(pbsinfoRS.Fields("PriceasCust4").Value & "") > "" Then tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasCust4").Value & ""), iCost, False, prodRS, custPriceRS, pbsinfoRS) : If tPrice > 0 Then uPrice4 = tPrice
                            If Trim(pbsinfoRS.Fields("PriceasCust5").Value & "") > "" Then tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasCust5").Value & ""), iCost, False, prodRS, custPriceRS, pbsinfoRS) : If tPrice > 0 Then uPrice5 = tPrice
                            If Trim(pbsinfoRS.Fields("PriceasCust6").Value & "") > "" Then tPrice = CalcMU(Trim(pbsinfoRS.Fields("PriceasCust6").Value & ""), iCost, False, prodRS, custPriceRS, pbsinfoRS) : If tPrice > 0 Then uPrice6 = tPrice 'Added on 18 Aug Ver 1.7.7.7 - END
                        End If
                    End If
                End If

                ' The markup-code pass needs MarkupYN, a non-blank code found in the Markup table
                ' and a non-FixPrice product. It also applies the same higher-cost and
                ' preferred-supplier tests as the price-as pass.
                If MarkupYN And Trim(MUCode) > "" And prodRS.Fields("FixPrice").Value = False Then

                    markupRS.Seek("=", MUCode)
                    If Not markupRS.NoMatch And (pbsinfoRS.Fields("MarkupHigherOnly").Value = False Or newCost >= Val(prodRS.Fields("Currcost").Value & "")) Then
                        If busRS.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(prodRS.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                            If pbsinfoRS.Fields("ROUnitQty").Value = False Then unitQty = Val(prodRS.Fields("PackSize").Value & "") Else unitQty = Val(prodRS.Fields("UnitQty").Value & "")
                            iCost = newCost
                            If pbsinfoRS.Fields("PackConversion").Value = True And unitQty > 1 Then iCost = iCost / unitQty 'Ver 1.7.7.7 - End
                            ' With GSTIncPrice set, tkePC becomes (100 + tax rate) / 100, for
                            ' example 1.15 for a rate of 15. Otherwise it is 1.
                            If pbsinfoRS.Fields("GSTIncPrice").Value = True Then tkePC = (100 + TaxPC(prodRS.Fields("TaxCode").Value & "", pbsinfoRS)) / 100 Else tkePC = 1
                            Dim RoundingTo As String = markupRS.Fields("Roundto").Value & ""

                            ' Each level with a positive percentage is cost plus that percentage,
                            ' times the tax factor, then rounded. For example, iCost 10, Pc1 40
                            ' and tkePC 1.15 give 10 × 140 / 100 × 1.15 = 16.1 before MURound.
                            If Val(markupRS.Fields("Pc1").Value & "") > 0 Then uPrice1 = MURound(iCost * (100 + Val(markupRS.Fields("Pc1").Value & "")) / 100 * tkePC, RoundingTo)
                            ' Price 1 always uses the markup's own Roundto code. Unless
                            ' RoundPrice2 is set, levels 2 to 6 are passed code "N" instead.
                            If pbsinfoRS.Fields("RoundPrice2").Value = False Then RoundingTo = "N"
                            If Val(markupRS.Fields("Pc2").Value & "") > 0 Then uPrice2 = MURound(iCost * (100 + Val(markupRS.Fields("Pc2").Value & "")) / 100 * tkePC, RoundingTo)
                            If Val(markupRS.Fields("Pc3").Value & "") > 0 Then uPrice3 = MURound(iCost * (100 + Val(markupRS.Fields("Pc3").Value & "")) / 100 * tkePC, RoundingTo)
                            If Val(markupRS.Fields("Pc4").Value & "") > 0 Then uPrice4 = MURound(iCost * (100 + Val(markupRS.Fields("Pc4").Value & "")) / 100 * tkePC, RoundingTo)
                            If Val(markupRS.Fields("Pc5").Value & "") > 0 Then uPrice5 = MURound(iCost * (100 + Val(markupRS.Fields("Pc5").Value & "")) / 100 * tkePC, RoundingTo)
                            If Val(markupRS.Fields("Pc6").Value & "") > 0 Then uPrice6 = MURound(iCost * (100 + Val(markupRS.Fields("Pc6").Value & "")) / 100 * tkePC, RoundingTo) 'Added on 18 Aug Ver 1.7.7.7 - END
                        End If
                    End If
                End If

                ' The maintain-margin pass scales every stored price by the ratio of new unit cost
                ' to current cost, so the percentage markup over cost is kept.
                If maintainMargin And prodRS.Fields("FixPrice").Value = False Then
                    If busRS.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(prodRS.Fields("PrefSupp").Value & "")) = UCase(Trim(SuppCode)) Then
                        If pbsinfoRS.Fields("ROUnitQty").Value = False Then unitQty = Val(prodRS.Fields("PackSize").Value & "") Else unitQty = Val(prodRS.Fields("UnitQty").Value & "")
                        iCost = newCost
                        If pbsinfoRS.Fields("PackConversion").Value = True And unitQty > 1 Then iCost = iCost / unitQty ' Ver 1.7.7.7
                        Dim RoundingTo As Single = Val(infoRS.Fields("RoundTo").Value & "")
                        ' Unlike the earlier passes, the higher-only test here compares the
                        ' pack-converted cost rather than newCost.
                        If pbsinfoRS.Fields("MarkupHigherOnly").Value = False Or iCost >= Val(prodRS.Fields("Currcost").Value & "") Then
                            ' Both costs must be positive, which also keeps the ratio clear of
                            ' division by zero. For example, CurrCost 8 and iCost 10 give a margin
                            ' of 1.25, so a Price1 of 20 becomes 25.
                            If iCost > 0 And Val(prodRS.Fields("CurrCost").Value & "") > 0 Then
                                margin = iCost / Val(prodRS.Fields("CurrCost").Value & "")
                                uPrice1 = Val(prodRS.Fields("Price1").Value & "") * margin
                                ' Only price 1 is rounded, using the numeric Info.RoundTo and only
                                ' when above 0.5. Levels 2 to 6 keep the raw scaled value.
                                If uPrice1 > 0.5 Then uPrice1 = Rounding(uPrice1, RoundingTo)
                                uPrice2 = Val(prodRS.Fields("Price2").Value & "") * margin
                                uPrice3 = Val(prodRS.Fields("Price3").Value & "") * margin
                                uPrice4 = Val(prodRS.Fields("Price4").Value & "") * margin
                                uPrice5 = Val(prodRS.Fields("Price5").Value & "") * margin
                                uPrice6 = Val(prodRS.Fields("Price6").Value & "") * margin
                            End If
                        End If
                    End If
                End If

                ' The group-discount pass runs last and does not test FixPrice. It looks up the
                ' preferred supplier code in the Group table and derives levels 2 to 6 from
                ' whatever price 1 the earlier passes left.
                If pbsinfoRS.Fields("GroupDiscount").Value = True And Trim(prodRS.Fields("PrefSupp").Value & "") > "" And uPrice1 > 0 Then 'Added on 18 Aug Ver 1.7.7.7 - START
                    groupRS.Seek("=", Trim(prodRS.Fields("PrefSupp").Value & ""))
                    If Not groupRS.NoMatch Then
                        ' Each non-blank PriceDisc is a percentage off price 1. For example, a
                        ' price 1 of 25 with PriceDisc1 of 10 gives a price 2 of 22.5. A blank
                        ' discount keeps the earlier value.
                        If Trim(groupRS.Fields("PriceDisc1").Value & "") > "" Then uPrice2 = uPrice1 * (100 - Val(groupRS.Fields("PriceDisc1").Value & "")) / 100
                        If Trim(groupRS.Fields("PriceDisc2").Value & "") > "" Then uPrice3 = uPrice1 * (100 - Val(groupRS.Fields("PriceDisc2").Value & "")) / 100
                        If Trim(groupRS.Fields("PriceDisc3").Value & "") > "" Then uPrice4 = uPrice1 * (100 - Val(groupRS.Fields("PriceDisc3").Value & "")) / 100
                        If Trim(groupRS.Fields("PriceDisc4").Value & "") > "" Then uPrice5 = uPrice1 * (100 - Val(groupRS.Fields("PriceDisc4").Value & "")) / 100
                        If Trim(groupRS.Fields("PriceDisc5").Value & "") > "" Then uPrice6 = uPrice1 * (100 - Val(groupRS.Fields("PriceDisc5").Value & "")) / 100
                    End If
                End If 'Added on 18 Aug Ver 1.7.7.7 - END

                ' rowStr(0) already holds the record count of 1 set when the part was found.
                rowStr(2) = uPrice1
                rowStr(3) = uPrice2
                rowStr(4) = uPrice3
                rowStr(5) = uPrice4
                rowStr(6) = uPrice5
                rowStr(7) = uPrice6
                rowStr(8) = prodRS.Fields("UID").Value
                tbDetail(1) = String.Join("~_", rowStr)
            End If

            ' Recordsets and the database are closed only after the result is built. The catch
            ' path closes them through PBS.CloseAll instead.
            getGIPricesDX = String.Join("~|", tbDetail)
            infoRS.Close()
            pbsinfoRS.Close()
            busRS.Close()
            custRS.Close()
            prodRS.Close()
            suppRS.Close()
            custPriceRS.Close()
            markupRS.Close()
            groupRS.Close()  ' Add on 18 Aug Ver 1.7.7.7
            cDB.Close()
        Catch ex As Exception
            PBS.CloseAll(infoRS, pbsinfoRS, busRS, custRS, prodRS, suppRS, custPriceRS, markupRS, groupRS, cDB)
            ' Errors are returned in-band as "!" plus the exception text, the same prefix the lock
            ' check uses.
            Return "!" & ex.Message
        End Try

    End Function
End Class
