Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports ICSharpCode

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region " Pricing Functions "

    ''' <summary>
    ''' Works out up to six selling prices for a part from a new cost and returns a two-row text
    ''' table: a header of field names, then one data row (count, part, price1 to price6, uid).
    ''' Fields are joined by "~_" and rows by "~|". The stages run in order (historical PriceA,
    ''' BusInfo price rules, markup code, group discount, price-level discount), and each later
    ''' stage overwrites the prices it sets; failures return "!" plus the message.
    ''' </summary>
    Public Function getCalculatedPricesDX(ByVal srchPart As String, ByVal newCost As Double, ByVal MUCode As String, ByVal MarkupYN As Boolean, ByVal RCTC As Boolean, ByVal PriceDisc As Boolean, ByVal PriceA As Double, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PriceLvl As String, ByVal SuppCode As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim ws As New DAO.DBEngine
        Dim rstInfo, BusInfo, rstBusInfo, rstProduct, rstSupplier, rstCustomer, rstCustPrce, rstMarkup, rstGroup, rstPriceLvl As DAO.Recordset

        Dim rtnMessage As String = ""

        Dim BasePrice0 As Double = 0
        Dim BasePrice1 As Double = 0
        Dim BasePrice2 As Double = 0
        Dim BasePrice3 As Double = 0
        Dim BasePrice4 As Double = 0
        Dim BasePrice5 As Double = 0

        Dim trtn As Double = 0
        Dim rateperc As Double = 1
        Dim BaseCost As Double = 0

        Dim GSTRate1 As Single = 1
        Dim tmp As Single = 0
        Dim db As DAO.Database = Nothing

        Try

            ' "./x/y" becomes the application folder plus "x\y". A bare name has its dots turned
            ' into backslashes one character at a time, e.g. "pbs.co1" becomes "pbs\co1", and
            ' empty falls back to the default folder. No trailing backslash is added because the
            ' file name below starts with one.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim DXresult() As Object
            Dim vFields() As Object

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                Dim cnt As Integer
                For cnt = 1 To Len(DBLocation)
                    If Mid(DBLocation, cnt, 1) = "." Then Mid(DBLocation, cnt, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Opened read-only (third argument True); nothing is written here.
            db = ws.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rstInfo = db.OpenRecordset("Info")
            BusInfo = db.OpenRecordset("PBSInfo")
            rstBusInfo = db.OpenRecordset("BusInfo")
            rstProduct = db.OpenRecordset("Product")
            rstProduct.Index = "Part"
            rstCustomer = db.OpenRecordset("Customer")
            rstCustomer.Index = "CustCode"
            rstSupplier = db.OpenRecordset("Supplier")
            rstSupplier.Index = "SuppCode"
            rstCustPrce = db.OpenRecordset("CustPrce")
            rstCustPrce.Index = "CustGrp"
            rstMarkup = db.OpenRecordset("Markup")
            rstMarkup.Index = "Code"
            rstGroup = db.OpenRecordset("Group")
            rstGroup.Index = "Code"
            rstPriceLvl = db.OpenRecordset("PriceLvl")
            rstPriceLvl.Index = "Code"

            ' The same vFields array builds the header first and is then overwritten for the data
            ' row, so the header must be joined before any values are assigned.
            ReDim DXresult(1)
            ReDim vFields(9)
            vFields(0) = "recordcount"
            vFields(1) = "part"
            vFields(2) = "price1"
            vFields(3) = "price2"
            vFields(4) = "price3"
            vFields(5) = "price4"
            vFields(6) = "price5"
            vFields(7) = "price6"
            vFields(8) = "uid"
            DXresult(0) = String.Join("~_", vFields)

            ' The result always holds exactly one data row.
            vFields(0) = 1
            vFields(1) = srchPart

            'if we have a historical price use this instead of the current price
            BasePrice0 = 0
            ' A non-zero PriceA seeds price1; later stages replace it only where they produce a
            ' value.
            If Not PriceA = 0 Then BasePrice0 = PriceA

            BasePrice1 = 0
            BasePrice2 = 0
            BasePrice3 = 0
            BasePrice4 = 0
            BasePrice5 = 0

            ' With RCTC, each PriceasX rule in BusInfo is passed to CalcNewPartMU with the cost,
            ' and only positive results are stored. Info.PriceLvl2 moves retail to price2 and
            ' trade to price3; when it is on, the Cust3 rule runs after trade and, if positive,
            ' replaces trade in that slot.
            If RCTC Then

                rateperc = 1
                BaseCost = newCost

                'RETAILER PRICE
                If Trim(BusInfo.Fields("PriceasRetail").Value & "") > "" Then
                    ' Retail is the only rule called with True as the third argument.
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasRetail").Value & ""), BaseCost, True, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If rstInfo.Fields("PriceLvl2").Value = True Then
                        If trtn > 0 Then BasePrice1 = trtn
                    Else
                        If trtn > 0 Then BasePrice0 = trtn
                    End If
                End If

                'TRADER PRICE
                If Trim(BusInfo.Fields("PriceasTrade").Value & "") > "" Then
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasTrade").Value & ""), BaseCost, False, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If rstInfo.Fields("PriceLvl2").Value = True Then
                        If trtn > 0 Then BasePrice2 = trtn
                    Else
                        If trtn > 0 Then BasePrice1 = trtn
                    End If
                End If

                'Price for Customer 3
                If Trim(BusInfo.Fields("PriceasCust3").Value & "") > "" Then
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasCust3").Value & ""), BaseCost, False, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If trtn > 0 Then BasePrice2 = trtn
                End If

                'Price for customer 4
                If Trim(BusInfo.Fields("PriceasCust4").Value & "") > "" Then
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasCust4").Value & ""), BaseCost, False, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If trtn > 0 Then BasePrice3 = trtn
                End If

                'Price for customer 5
                If Trim(BusInfo.Fields("PriceasCust5").Value & "") > "" Then
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasCust5").Value & ""), BaseCost, False, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If trtn > 0 Then BasePrice4 = trtn
                End If

                'Price for customer 6
                If Trim(BusInfo.Fields("PriceasCust6").Value & "") > "" Then
                    trtn = CalcNewPartMU(Trim(BusInfo.Fields("PriceasCust6").Value & ""), BaseCost, False, GrpCode, SubGroup, rstCustPrce, BusInfo)
                    If trtn > 0 Then BasePrice5 = trtn
                End If

            End If

            ' Runs only when MarkupYN is set and the code is non-blank and found. Its percentages
            ' then replace RCTC prices at the levels they cover.
            If MarkupYN And Trim(MUCode) > "" Then 'and we have a markup factor

                rstMarkup.Seek("=", MUCode)
                If Not rstMarkup.NoMatch Then

                rateperc = 1
                BaseCost = newCost

                Dim roundTo As String

                'get the tax rate here if prices include tax is selected
                If BusInfo.Fields("GSTIncPrice").Value = True Then
                    rstProduct.Seek("=", srchPart)
                    Dim vrtn As String = TaxPC(If(rstProduct.NoMatch, "", rstProduct.Fields("TaxCode").Value & ""), BusInfo)
                    GSTRate1 = (100 + CDbl(vrtn)) / 100
                Else
                    GSTRate1 = 1
                End If

                roundTo = rstMarkup.Fields("Roundto").Value & ""

                ' price1 = cost × (100 + Pc1) / 100 × tax multiplier, rounded by the markup's
                ' Roundto; e.g. cost 10, Pc1 50 and 1.15 give 17.25 before rounding.
                If Val(rstMarkup.Fields("Pc1").Value & "") > 0 Then BasePrice0 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc1").Value & "")) / 100 * GSTRate1, roundTo)

                ' Unless RoundPrice2 is on, price2 to price6 pass "N" to MURound instead of the
                ' markup's rounding code.
                If BusInfo.Fields("RoundPrice2").Value = False Then roundTo = "N"

                ' Only positive percentages set a price; zero or blank leaves the earlier value.
                If Val(rstMarkup.Fields("Pc2").Value & "") > 0 Then BasePrice1 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc2").Value & "")) / 100 * GSTRate1, roundTo)
                If Val(rstMarkup.Fields("Pc3").Value & "") > 0 Then BasePrice2 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc3").Value & "")) / 100 * GSTRate1, roundTo)
                If Val(rstMarkup.Fields("Pc4").Value & "") > 0 Then BasePrice3 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc4").Value & "")) / 100 * GSTRate1, roundTo)
                If Val(rstMarkup.Fields("Pc5").Value & "") > 0 Then BasePrice4 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc5").Value & "")) / 100 * GSTRate1, roundTo)
                If Val(rstMarkup.Fields("Pc6").Value & "") > 0 Then BasePrice5 = MURound(BaseCost * (100 + Val(rstMarkup.Fields("Pc6").Value & "")) / 100 * GSTRate1, roundTo)
                End If

            End If

            ' Group discounts take a percentage off price1 for price2 to price6, e.g. price1 of 20
            ' with PriceDisc1 of 10 gives 18. They need a group code and a positive price1, and
            ' they replace earlier values wherever a discount is entered.
            If BusInfo.Fields("GroupDiscount").Value = True And GrpCode > "" And BasePrice0 > 0 Then
                'discount the group prices from price 1
                rstGroup.Seek("=", GrpCode)
                If Not rstGroup.NoMatch Then

                    If Trim(rstGroup.Fields("PriceDisc1").Value & "") > "" Then BasePrice1 = BasePrice0 * (100 - Val(rstGroup.Fields("PriceDisc1").Value & "")) / 100
                    If Trim(rstGroup.Fields("PriceDisc2").Value & "") > "" Then BasePrice2 = BasePrice0 * (100 - Val(rstGroup.Fields("PriceDisc2").Value & "")) / 100
                    If Trim(rstGroup.Fields("PriceDisc3").Value & "") > "" Then BasePrice3 = BasePrice0 * (100 - Val(rstGroup.Fields("PriceDisc3").Value & "")) / 100
                    If Trim(rstGroup.Fields("PriceDisc4").Value & "") > "" Then BasePrice4 = BasePrice0 * (100 - Val(rstGroup.Fields("PriceDisc4").Value & "")) / 100
                    If Trim(rstGroup.Fields("PriceDisc5").Value & "") > "" Then BasePrice5 = BasePrice0 * (100 - Val(rstGroup.Fields("PriceDisc5").Value & "")) / 100

                End If

            End If

            If PriceDisc Then

                ' The index must be chosen before Seek, because the number of key values passed
                ' has to match it: supplier plus level with MultiPlvl on, level alone otherwise.
                If BusInfo.Fields("MultiPlvl").Value = True Then
                    rstPriceLvl.Index = "SuppCode"
                Else
                    rstPriceLvl.Index = "Code"
                End If

                ' A group code is required here even though the level lookup does not use it.
                If GrpCode > "" Then

                    If BusInfo.Fields("MultiPlvl").Value = True Then
                        rstPriceLvl.Seek("=", SuppCode, PriceLvl)
                    Else
                        rstPriceLvl.Seek("=", PriceLvl)
                    End If

                    If Not rstPriceLvl.NoMatch Then

                        ' All five are discounted from price1 as it stands after the earlier
                        ' stages; the "G" tax code's rate drives any tax adjustment.
                        trtn = BasePrice0
                        Dim taxrate As String = TaxPC("G", BusInfo)

                        If Trim(rstPriceLvl.Fields("PriceDisc1").Value & "") > "" Then
                            ' Val reads only the leading number, so "10-" is a 10% discount, after
                            ' which a trailing "+" adds tax and "-" removes it. E.g. price1 of
                            ' 115, "10-" and a rate of 15 give 103.5 / 1.15 = 90.
                            BasePrice1 = trtn * (100 - Val(rstPriceLvl.Fields("PriceDisc1").Value & "")) / 100

                            ' reverse tax if the tax has to come off then take it off. For example if the price is inclusive and you need the ex tax.
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc1").Value & ""), 1) = "+" Then BasePrice1 *= (100 + CDbl(taxrate)) / 100
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc1").Value & ""), 1) = "-" Then BasePrice1 /= (100 + CDbl(taxrate)) / 100

                            ' Rounded to the cent only after the tax step.
                            BasePrice1 = Rounding(BasePrice1, 0.01)
                        End If

                        If Trim(rstPriceLvl.Fields("PriceDisc2").Value & "") > "" Then
                            BasePrice2 = trtn * (100 - Val(rstPriceLvl.Fields("PriceDisc2").Value & "")) / 100

                            'reverse tax as necessary
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc2").Value & ""), 1) = "+" Then BasePrice2 *= (100 + CDbl(taxrate)) / 100
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc2").Value & ""), 1) = "-" Then BasePrice2 /= (100 + CDbl(taxrate)) / 100

                            BasePrice2 = Rounding(BasePrice2, 0.01)
                        End If

                        If Trim(rstPriceLvl.Fields("PriceDisc3").Value & "") > "" Then
                            BasePrice3 = trtn * (100 - Val(rstPriceLvl.Fields("PriceDisc3").Value & "")) / 100

                            'reverse tax as necessary
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc3").Value & ""), 1) = "+" Then BasePrice3 *= (100 + CDbl(taxrate)) / 100
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc3").Value & ""), 1) = "-" Then BasePrice3 /= (100 + CDbl(taxrate)) / 100

                            BasePrice3 = Rounding(BasePrice3, 0.01) ' strip out any rounding errors.
                        End If

                        If Trim(rstPriceLvl.Fields("PriceDisc4").Value & "") > "" Then
                            BasePrice4 = trtn * (100 - Val(rstPriceLvl.Fields("PriceDisc4").Value & "")) / 100

                            'reverse tax as necessary
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc4").Value & ""), 1) = "+" Then BasePrice4 *= (100 + CDbl(taxrate)) / 100
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc4").Value & ""), 1) = "-" Then BasePrice4 /= (100 + CDbl(taxrate)) / 100

                            BasePrice4 = Rounding(BasePrice4, 0.01)
                        End If

                        If Trim(rstPriceLvl.Fields("PriceDisc5").Value & "") > "" Then
                            BasePrice5 = trtn * (100 - Val(rstPriceLvl.Fields("PriceDisc5").Value & "")) / 100

                            'reverse tax as necessary
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc5").Value & ""), 1) = "+" Then BasePrice5 *= (100 + CDbl(taxrate)) / 100
                            If Right(Trim(rstPriceLvl.Fields("PriceDisc5").Value & ""), 1) = "-" Then BasePrice5 /= (100 + CDbl(taxrate)) / 100

                            BasePrice5 = Rounding(BasePrice5, 0.01)
                        End If

                    End If

                End If

            End If

            vFields(2) = BasePrice0
            vFields(3) = BasePrice1
            vFields(4) = BasePrice2
            vFields(5) = BasePrice3
            vFields(6) = BasePrice4
            vFields(7) = BasePrice5
            ' The product is sought again for its UID, which is left empty when the part is not in
            ' Product.
            rstProduct.Seek("=", srchPart)
            If rstProduct.NoMatch Then vFields(8) = "" Else vFields(8) = rstProduct.Fields("UID").Value

            DXresult(1) = String.Join("~_", vFields)

            ' Header row first, data row second.
            rtnMessage = String.Join("~|", DXresult)

            rstInfo.Close()
            BusInfo.Close()
            rstBusInfo.Close()
            rstCustomer.Close()
            rstProduct.Close()
            rstSupplier.Close()
            rstCustPrce.Close()
            rstMarkup.Close()
            rstGroup.Close()
            rstPriceLvl.Close()
            db.Close()

            getCalculatedPricesDX = rtnMessage

        Catch ex As Exception

            ' PBS.CloseAll is handed every recordset and the database before the error text is
            ' returned.
            PBS.CloseAll(rstInfo, BusInfo, rstBusInfo, rstCustomer, rstProduct, rstSupplier, rstCustPrce, rstMarkup, rstGroup, rstPriceLvl, db)

            getCalculatedPricesDX = "!" & ex.Message

        End Try

    End Function

#End Region

End Class
