' Works out a customer's selling price for one stock item. It starts from a base price that is
' passed in, then applies the customer's special-price rows, list-price levels, cost markups, tax
' and product promotions in turn. The special rows come as a two-dimensional array indexed column
' first, row second. They are scanned in two passes: group-level rows first, then stock-code rows,
' so a later match overrides an earlier one. The chosen level is then turned into a price. Besides
' the returned price, the function writes the class members CustomerDisc, CRefPrice and
' QtyPriceLevels for the caller to read afterwards.
Imports DAO 'Must have this for server.
Partial Public Class PeachDB
    ''' <summary>
    ''' Cprice is the starting price as text and is returned, converted to Double, when no rule
    ''' changes it; cRows is the number of rows in custprceset to scan.
    ''' </summary>
    Private Function SpecPriceArray(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As Object(,), ByVal CQty As Integer, ByVal cRows As Integer) As Double
        Dim ADisc As Double
        ' Column indexes into custprceset; column 0 is never read.
        Dim CustGroup As Integer = 1
        Dim CustSubGroup As Integer = 2
        Dim Custpriclvl As Integer = 3
        Dim CustGrpPrice As Integer = 4
        Dim CustStockCode As Integer = 5
        Dim CustPrice As Integer = 6
        Dim custQty As Integer = 7
        Dim CustPriceCode As Integer = 8
        Dim CustEndDate As Integer = 9
        Dim CustStartDate As Integer = 10
        ' Kept as text so cost-based and promotional prices can clear it to "" while numeric
        ' discounts are stored as their text, and fixed prices as "0".
        Dim CustDisc As String = ""
        Dim StartDate As Date
        Dim DateExcluded As Boolean
        Dim CPriceCode As String = ""
        Dim DiscProduct As String
        Dim eDate As Date
        Dim PriceLevel As String
        Dim Promo As Double
        Dim Cuspice As Double
        Dim I As Integer
        Dim EndDate As Date
        Dim ProdSubGroup As String
        Dim Cpercent As Double
        Dim RefDisc As Object
        Dim RefLevel As Object
        Dim SpecDateF As Date
        Dim SpecEndDateF As Date
        ' Fixed-price items skip every rule, so CustomerDisc, CRefPrice and QtyPriceLevels keep
        ' whatever values they already had.
        If ps.Fields("Fixprice").Value = True Then Return Cprice
        ' The customer's default level, first character only; a matching special row can replace
        ' it.
        PriceLevel = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' DiscProduct is the key that group rows are matched against; settings choose, in this
        ' priority, the product's price-level code, its preferred supplier or its group code.
        If Infoset.Fields("PriceLvl").Value = True Then
            DiscProduct = Trim(ps.Fields("PriceLvl").Value & "")
        ElseIf pbsinfoset.Fields("PriceBySupplier").Value = True Then
            DiscProduct = Trim(ps.Fields("PrefSupp").Value & "")
        Else
            DiscProduct = Trim(ps.Fields("GrpCode").Value & "")
        End If
        ProdSubGroup = Trim(ps.Fields("SubGroup").Value & "")
        'Need to find whether the Stock Code is listed on the Customer Special Prices File.
        Cuspice = 0
        DateExcluded = False
        ' The pricing date; every special-row window and the promotion window are compared with it
        ' in whole days.
        eDate = Infoset.Fields("pbsdate").Value
        ' With no rows, Cprice stays as passed in and only the promotion step below can change it.
        If cRows > 0 Then 'Customer has Specials
            For I = 0 To cRows - 1
                ' First pass: rows keyed by product group.
                If Trim(custprceset(CustGroup, I) & "") > "" And Trim(custprceset(CustGroup, I) & "") = Trim(DiscProduct) Then 'Need to look for product code
                    ' True here means the row is excluded, because the pricing
                    ' date falls before its start or after its end. A blank date leaves that side
                    ' open.
                    DateExcluded = False
                    If IsDate(custprceset(CustStartDate, I) & "") Then
                        StartDate = custprceset(CustStartDate, I)
                        ' A negative day count means the row starts after the pricing date, e.g.
                        ' start on the 10th with eDate on the 9th gives -1.
                        If DateDiff("d", StartDate, eDate) < 0 Then DateExcluded = True
                    End If
                    If IsDate(custprceset(CustEndDate, I) & "") Then
                        EndDate = custprceset(CustEndDate, I)
                        If DateDiff("d", EndDate, eDate) > 0 Then DateExcluded = True
                    End If
                    If DateExcluded = False Then 'Within date range
                        ' Quantity breaks above 1 are recorded whatever quantity was ordered, so
                        ' the caller can see every break on offer.
                        If Val(custprceset(custQty, I) & "") > 1 Then
                            If Trim(custprceset(CustGroup, I) & "") > "" And Trim(custprceset(CustGroup, I) & "") = Trim(DiscProduct) Then
                                If Trim(custprceset(CustSubGroup, I) & "") = "" Or Trim(custprceset(CustSubGroup, I) & "") = Trim(ProdSubGroup) Then
                                    ' QtyPriceLevels is a run of "n , " entries; the added leading
                                    ' space stops partial matches: with "15 , " stored, checking 5
                                    ' searches " 5 , " in " 15 , ", finds nothing, and appends "5
                                    ' , ".
                                    If InStr(" " & Me.QtyPriceLevels, " " & Trim(Val(custprceset(custQty, I) & "")) & " , ") = 0 Then Me.QtyPriceLevels = Me.QtyPriceLevels & Trim(Val(custprceset(custQty, I) & "")) & " , "
                                End If
                            End If
                        End If
                        ' A row applies once the ordered quantity reaches its break, or when the
                        ' break is 1 or less (blank gives 0); CQty 6 against a break of 10 is
                        ' skipped.
                        If CQty >= Val(custprceset(custQty, I) & "") Or Val(custprceset(custQty, I) & "") <= 1 Then
                            If Trim(custprceset(CustGroup, I) & "") > "" And Trim(custprceset(Custpriclvl, I) & "") > "" And Trim(custprceset(CustGroup, I) & "") = Trim(DiscProduct) Then
                                If Trim(custprceset(CustSubGroup, I) & "") = "" Or Trim(custprceset(CustSubGroup, I) & "") = Trim(ProdSubGroup) Then
                                    ' Setting Cuspice to Price1 marks that a rule matched; the
                                    ' real base price is picked after both loops from PriceLevel.
                                    Cuspice = Val(ps.Fields("Price1").Value & "")
                                    PriceLevel = Mid(custprceset(Custpriclvl, I) & "", 1, 1)
                                    ' A level code is a letter plus up to five characters of
                                    ' discount: "C5" gives level C and ADisc 5. If the first
                                    ' character is a digit 1 to 9, the whole code is the discount
                                    ' and no level letter matches later, so "15" means 15% off
                                    ' Price1.
                                    ADisc = Val(Mid(custprceset(Custpriclvl, I) & "", 2, 5))
                                    If Val(Mid(custprceset(Custpriclvl, I) & "", 1, 1)) > 0 Then ADisc = Val(Mid(custprceset(Custpriclvl, I) & "", 1, 5))
                                    CustDisc = ADisc
                                    CPriceCode = Trim(custprceset(CustPriceCode, I) & "")
                                End If
                            End If
                            If Trim(custprceset(CustGroup, I) & "") > "" And Val(custprceset(CustGrpPrice, I) & "") > 0 And Trim(custprceset(CustGroup, I) & "") = DiscProduct Then
                                If Trim(custprceset(CustSubGroup, I) & "") = "" Or Trim(custprceset(CustSubGroup, I) & "") = ProdSubGroup Then
                                    ' A group fixed price replaces the current result only if none
                                    ' exists yet or it is lower; clearing PriceLevel and ADisc
                                    ' stops the later step from applying a level or discount to
                                    ' it.
                                    If Cuspice = 0 Or Val(custprceset(CustGrpPrice, I) & "") < Cuspice Then
                                        Cuspice = Val(custprceset(CustGrpPrice, I) & "")
                                        PriceLevel = ""
                                        ADisc = 0
                                        CustDisc = 0
                                        CPriceCode = Trim(custprceset(CustPriceCode, I) & "")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Second pass: stock-code rows. Because it runs after the group pass, a matching stock
            ' row overrides the group result; no subgroup check applies here.
            For I = 0 To cRows - 1
                If Trim(custprceset(CustStockCode, I) & "") > "" Then
                    DateExcluded = False
                    If IsDate(custprceset(CustStartDate, I) & "") Then
                        StartDate = custprceset(CustStartDate, I)
                        If DateDiff("d", StartDate, eDate) < 0 Then DateExcluded = True
                    End If
                    If IsDate(custprceset(CustEndDate, I) & "") Then
                        EndDate = custprceset(CustEndDate, I)
                        If DateDiff("d", EndDate, eDate) > 0 Then DateExcluded = True
                    End If
                    If DateExcluded = False Then
                        If Trim(custprceset(CustStockCode, I) & "") > "" And Trim(custprceset(CustStockCode, I) & "") = Trim(ps.Fields("Part").Value & "") Then
                            If Val(custprceset(custQty, I) & "") > 1 Then
                                If InStr(" " & Me.QtyPriceLevels, " " & Trim(Val(custprceset(custQty, I) & "")) & " , ") = 0 Then Me.QtyPriceLevels = Me.QtyPriceLevels & Trim(Val(custprceset(custQty, I) & "")) & " , "
                            End If
                        End If
                        If CQty >= Val(custprceset(custQty, I) & "") Or Val(custprceset(custQty, I) & "") <= 1 Then
                            If Trim(custprceset(CustStockCode, I) & "") > "" And Trim(custprceset(CustStockCode, I) & "") = Trim(ps.Fields("Part").Value & "") Then
                                If Trim(custprceset(Custpriclvl, I) & "") > "" Then
                                    Cuspice = Val(ps.Fields("Price1").Value & "")
                                    PriceLevel = Mid(custprceset(Custpriclvl, I) & "", 1, 1)
                                    ADisc = Val(Mid(custprceset(Custpriclvl, I) & "", 2, 5))
                                    If Val(Mid(custprceset(Custpriclvl, I) & "", 1, 1)) > 0 Then ADisc = Val(Mid(custprceset(Custpriclvl, I) & "", 1, 5))
                                    CustDisc = ADisc
                                End If
                                ' A fixed price on the row beats the level on the same row, and
                                ' unlike the group pass it replaces an earlier result even when
                                ' higher.
                                If Val(custprceset(CustPrice, I) & "") > 0 Then
                                    Cuspice = Val(custprceset(CustPrice, I) & "")
                                    PriceLevel = ""
                                    ADisc = 0
                                    CustDisc = 0
                                End If
                                ' The price code comes from any matching stock row, even one with
                                ' neither a level nor a price.
                                CPriceCode = Trim(custprceset(CustPriceCode, I) & "")
                            End If
                        End If
                    End If
                End If
            Next
            ' Zero means no row matched; a level row on an item whose Price1 is zero also leaves
            ' this block skipped.
            If Cuspice > 0 Then
                If PriceLevel = "A" Then Cuspice = Val(ps.Fields("Price1").Value & "")
                If PriceLevel = "B" Then Cuspice = Val(ps.Fields("Price2").Value & "")
                If PriceLevel = "C" Then Cuspice = Val(ps.Fields("Price3").Value & "")
                If PriceLevel = "D" Then Cuspice = Val(ps.Fields("Price4").Value & "")
                If PriceLevel = "E" Then Cuspice = Val(ps.Fields("Price5").Value & "")
                If PriceLevel = "F" Then Cuspice = Val(ps.Fields("Price6").Value & "")
                ' E.g. level C with ADisc 5 and Price3 of 20 gives 19. A fixed price has an empty
                ' level and ADisc 0, so it passes through unchanged.
                Cprice = Cuspice * (100 - ADisc) / 100
                CustDisc = ADisc
                ' X marks cost up by ADisc: "X20" with CurrCost 10 and LastCost 8 gives 12.
                ' LastCost is used only when it is higher and CurrentCostAsBase is off.
                If PriceLevel = "X" Then
                    If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + ADisc) / 100
                    Else
                        Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + ADisc) / 100
                    End If
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + ADisc) / 100
                        ' With BaseCost on, Price4 acts as a ceiling and is also used when the
                        ' markup comes to zero.
                        If Val(ps.Fields("Price4").Value & "") < Cprice Or Cprice = 0 Then Cprice = Val(ps.Fields("Price4").Value & "") '(1.1.24.12)
                    End If
                    ' Cost-based prices report no discount.
                    CustDisc = ""
                End If
                If PriceLevel = "V" Then
                    Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + ADisc) / 100
                    CustDisc = ""
                End If
                If PriceLevel = "L" Or PriceLevel = "M" Then
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + ADisc) / 100
                    CustDisc = ""
                End If
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then 'Need to add Tax.
                    If Trim(UCase(custset.Fields("GSTExempt").Value)) = False Then
                        ' Tax is added only to the cost-based levels; list levels and fixed prices
                        ' are not altered here.
                        If PriceLevel = "X" Or PriceLevel = "V" Or PriceLevel = "L" Or PriceLevel = "M" Then
                            Cpercent = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                            Cprice = Cprice * ((100 + Cpercent) / 100)
                        End If
                    End If
                End If
                ' Prices go through Rounding with a 0.01 step only when the price-decimal setting
                ' is off.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then Cprice = Rounding(Cprice, 0.01) '1.2.107(1.3.2.8)
                ' With PrntRetail, the reference price is Price1, or Price2 when RefpriceB is on
                ' and the customer's own level does not start with A. Otherwise it is Cuspice, the
                ' undiscounted list price or the fixed price.
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "")
                    If pbsinfoset.Fields("RefpriceB").Value = True And Not (Left(CStr(custset.Fields("PriceLvl").Value & ""), 1) = "A") Then CRefPrice = Val(ps.Fields("Price2").Value & "")
                Else
                    CRefPrice = Cuspice
                End If
            End If
        End If
        ' The price code from the last matching row overrides CRefPrice; this sits outside the
        ' Cuspice check, so it applies whenever a matching row supplied a code.
        If CPriceCode > "" Then
            If Val(CPriceCode) > 0 Then
                ' A numeric code is taken as the reference price itself.
                CRefPrice = Val(CPriceCode)
            Else
                RefLevel = Mid(CPriceCode, 1, 1)
                RefDisc = Val(Mid(CPriceCode, 2, 5))
                ' P marks up the final price: Cprice 19 with "P10" gives 20.9.
                If RefLevel = "P" Then CRefPrice = (Cprice * (100 + RefDisc)) / 100
                If RefLevel = "X" Then
                    ' And binds tighter than Or, so CurrentCostAsBase alone selects CurrCost;
                    ' otherwise POS must be on and CurrCost must be at least LastCost.
                    If pbsinfoset.Fields("POS").Value = True And (Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "") * (100 + RefDisc)) / 100
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "") * (100 + RefDisc)) / 100
                    End If
                End If
                ' A to F take that list price less RefDisc percent; any other letter leaves
                ' CRefPrice as it was.
                If RefLevel = "A" Then CRefPrice = (Val(ps.Fields("Price1").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "B" Then CRefPrice = (Val(ps.Fields("Price2").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "C" Then CRefPrice = (Val(ps.Fields("Price3").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "D" Then CRefPrice = (Val(ps.Fields("Price4").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "E" Then CRefPrice = (Val(ps.Fields("Price5").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "F" Then CRefPrice = (Val(ps.Fields("Price6").Value & "") * (100 - RefDisc)) / 100
            End If
        End If
        'Note 'start and end date are now string values and need to be converted in order to use as date values.
        Promo = 0
        ' The promotion is checked even when no special row matched, unless the customer's NoPromo
        ' is set; both dates must parse.
        If custset.Fields("NoPromo").Value = False And IsDate(ps.Fields("ProstDate").Value & "") = True And IsDate(ps.Fields("ProFinDate").Value & "") = True Then
            SpecDateF = ps.Fields("ProstDate").Value
            SpecEndDateF = ps.Fields("ProFinDate").Value
            ' The window includes both end dates.
            If eDate >= SpecDateF And eDate <= SpecEndDateF Then
                ' String comparison maps G to K to A; levels X, V, L, M, digits or blank keep the
                ' Promo1 default.
                If PriceLevel > "F" And PriceLevel < "L" Then PriceLevel = "A"
                Promo = Val(ps.Fields("Promo1").Value & "")
                If PriceLevel = "A" Then Promo = Val(ps.Fields("Promo1").Value & "")
                If PriceLevel = "B" Then Promo = Val(ps.Fields("Promo2").Value & "")
                If PriceLevel = "C" Then Promo = Val(ps.Fields("Promo3").Value & "")
                If PriceLevel = "D" Then Promo = Val(ps.Fields("Promo4").Value & "")
                If PriceLevel = "E" Then Promo = Val(ps.Fields("Promo5").Value & "")
                If PriceLevel = "F" Then Promo = Val(ps.Fields("Promo6").Value & "")
            End If
            ' A promotion is taken only when it is positive and below the computed price; outside
            ' the window Promo stays 0, so nothing changes.
            If Promo > 0 And Promo < Cprice Then
                Cprice = Promo
                CustDisc = ""
            End If
        End If
        ' Published for the caller: the discount percent as text, "0" for fixed prices, or "" for
        ' cost-based, promotional or unmatched prices.
        CustomerDisc = CustDisc
        Return Cprice
    End Function

End Class
