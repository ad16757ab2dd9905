' Works out a customer-specific selling price for one stock item. It scans the customer's price
' rows, turns the winning rule into a price, then lets a current promotion undercut that price.
' The rows are read in two passes over the same recordset: group and subgroup rules first, then
' part rules, so a matching part row overrides what a group row chose. Every date is judged
' against the system date held in the info recordset. Besides the returned price, the code may set
' CRefPrice and sets CustomerDisc, which callers can read after the call.
Partial Public Class PeachDB

    ''' <summary>
    ''' Cprice is the fallback: it is returned unchanged, or only lowered by a promotion, when no
    ''' price row matches. CQty is the quantity tested against each row's quantity break.
    ''' </summary>
    Private Function SpecPrice(PriceLvl As String, ByVal Cprice As String, Infoset As DAO.Recordset, ps As DAO.Recordset, custset As DAO.Recordset, pbsinfoset As DAO.Recordset, custprceset As DAO.Recordset, CQty As Integer) As Double
        Dim TDisc As String
        Dim Disc As Double
        Dim CustDisc As String = ""
        Dim Retail As Double, Promo As Double
        Dim Pending As Boolean
        Dim pbsdate As Date
        Dim TSGroup As String, TPrefix As String
        Dim priceEndDate As Date, priceStartDate As Date
        Dim TRefPrice As String = "", PromoStart As Date, PromoEnd As Date
        Dim TaxP As Double

        ' Fixed-price items return at once, so CustomerDisc is not assigned on this path.
        If ps.Fields("Fixprice").Value = True Then Return Cprice
        ' The customer's own level letter is the default; it still drives promotion selection when
        ' no price row matches.
        TDisc = Mid(CStr(custset.Fields("PriceLVL").Value & ""), 1, 1)

        ' TPrefix is the key compared with each row's Group column. Flags are tested in order and
        ' the first true one picks the item column.
        If Infoset.Fields("PriceLvl").Value = True Then
            TPrefix = Trim(CStr(ps.Fields("PriceLvl").Value & ""))
        ElseIf pbsinfoset.Fields("PriceBySupplier").Value = True Then
            TPrefix = Trim(CStr(ps.Fields("PrefSupp").Value & ""))
        Else
            TPrefix = Trim(CStr(ps.Fields("GrpCode").Value & ""))
        End If

        TSGroup = Trim(CStr(ps.Fields("SubGroup").Value & ""))
        Retail = 0
        Pending = False
        ' All validity and promotion dates are measured against this stored date.
        pbsdate = CDate(Infoset.Fields("pbsdate").Value)

        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()
            While Not custprceset.EOF
                ' A row is skipped when its end date is before pbsdate or its start date is after
                ' it. For example, a row ending the day before pbsdate gives DateDiff -1, so it is
                ' marked pending.
                Pending = False
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    priceEndDate = CDate(custprceset.Fields("EndDate").Value)
                    If DateDiff("d", pbsdate, priceEndDate) < 0 Then Pending = True
                End If
                If IsDate(custprceset.Fields("StartDate").Value) Then
                    priceStartDate = CDate(custprceset.Fields("StartDate").Value)
                    If DateDiff("d", pbsdate, priceStartDate) > 0 Then Pending = True
                End If

                If Not Pending Then
                    ' A blank or 0/1 quantity break always qualifies; otherwise CQty must reach
                    ' it, e.g. a break of 10 needs CQty of 10 or more.
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then

                        ' A group discount row needs a group, a discount code and a match on
                        ' TPrefix, plus a blank or matching subgroup. Later matching rows
                        ' overwrite earlier ones.
                        If Trim(CStr(custprceset.Fields("Group").Value & "")) > "" And Trim(CStr(custprceset.Fields("Disc").Value & "")) > "" And Trim(CStr(custprceset.Fields("Group").Value & "")) = Trim(TPrefix) Then
                            If Trim(CStr(custprceset.Fields("SubGroup").Value & "")) = "" Or Trim(CStr(custprceset.Fields("SubGroup").Value & "")) = Trim(TSGroup) Then
                                Retail = Val(ps.Fields("Price1").Value & "")
                                TDisc = Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 1)
                                ' The discount text is a level letter plus a percentage, e.g.
                                ' "B10" gives TDisc "B" and Disc 10. If the first character is a
                                ' nonzero digit, e.g. "15", the whole text is the percentage and
                                ' Disc becomes 15.
                                Disc = Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 2, 5))
                                If Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 1)) > 0 Then Disc = Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 5))
                                CustDisc = CStr(Disc)
                                TRefPrice = Trim(CStr(custprceset.Fields("RefPrice").Value & ""))
                            End If
                        End If

                        If Trim(CStr(custprceset.Fields("Group").Value & "")) > "" And Val(custprceset.Fields("GrpPrice").Value & "") > 0 And Trim(CStr(custprceset.Fields("Group").Value & "")) = TPrefix Then
                            If Trim(CStr(custprceset.Fields("SubGroup").Value & "")) = "" Or Trim(CStr(custprceset.Fields("SubGroup").Value & "")) = TSGroup Then
                                ' A group fixed price only replaces the current result if none
                                ' exists yet or it is lower. Setting TDisc to "" means the price
                                ' is used as is.
                                If Retail = 0 Or Val(custprceset.Fields("GrpPrice").Value & "") < Retail Then
                                    Retail = Val(custprceset.Fields("GrpPrice").Value & "")
                                    TDisc = ""
                                    Disc = 0
                                    CustDisc = CStr(0)
                                    TRefPrice = Trim(CStr(custprceset.Fields("RefPrice").Value & ""))
                                End If
                            End If
                        End If
                    End If

                End If
                custprceset.MoveNext()
            End While

            ' The second pass over the same rows handles part-specific rules. Because it runs
            ' after the group pass, a matching part row wins over any group row.
            custprceset.MoveFirst()
            While Not custprceset.EOF

                Pending = False
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    priceEndDate = CDate(custprceset.Fields("EndDate").Value)
                    If DateDiff("d", pbsdate, priceEndDate) < 0 Then Pending = True
                End If
                If IsDate(custprceset.Fields("StartDate").Value) Then
                    priceStartDate = CDate(custprceset.Fields("StartDate").Value)
                    If DateDiff("d", pbsdate, priceStartDate) > 0 Then Pending = True
                End If

                If Not Pending Then
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then

                        If Trim(CStr(custprceset.Fields("Part").Value & "")) > "" And Trim(CStr(custprceset.Fields("Part").Value & "")) = Trim(CStr(ps.Fields("Part").Value & "")) Then
                            If Trim(CStr(custprceset.Fields("Disc").Value & "")) > "" Then
                                Retail = Val(ps.Fields("Price1").Value & "")
                                TDisc = Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 1)
                                Disc = Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 2, 5))
                                If Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 1)) > 0 Then Disc = Val(Mid(CStr(custprceset.Fields("Disc").Value & ""), 1, 5))
                                CustDisc = CStr(Disc)

                            End If
                            ' Within one part row, a positive Price takes precedence over its Disc
                            ' code.
                            If Val(custprceset.Fields("Price").Value & "") > 0 Then
                                Retail = Val(custprceset.Fields("Price").Value & "")
                                TDisc = ""
                                Disc = 0
                                CustDisc = CStr(0)
                            End If
                            TRefPrice = Trim(CStr(custprceset.Fields("RefPrice").Value & ""))
                        End If
                    End If
                End If
                custprceset.MoveNext()
            End While

            ' Retail stays 0 unless some row matched, and then the incoming Cprice is kept.
            If Retail > 0 Then

                If TDisc = "A" Then Retail = Val(ps.Fields("Price1").Value & "")
                If TDisc = "B" Then Retail = Val(ps.Fields("Price2").Value & "")
                If TDisc = "C" Then Retail = Val(ps.Fields("Price3").Value & "")
                If TDisc = "D" Then Retail = Val(ps.Fields("Price4").Value & "")
                If TDisc = "E" Then Retail = Val(ps.Fields("Price5").Value & "")
                If TDisc = "F" Then Retail = Val(ps.Fields("Price6").Value & "")
                ' For example, TDisc "B" with Price2 18 and Disc 10 gives 18 * 90 / 100 = 16.2.
                ' With an empty TDisc, Retail is returned undiscounted.
                Cprice = CStr((Retail * (100 - Disc)) / 100)
                CustDisc = CStr(Disc)

                ' Cost-plus level: Disc is a markup. The current cost is used when it is at least
                ' the last cost or the flag says so, e.g. CurrCost 10 and Disc 25 give 12.5.
                If TDisc = "X" Then
                    If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = CStr(Val(ps.Fields("CurrCost").Value & "") * (100 + Disc) / 100)
                    Else
                        Cprice = CStr(Val(ps.Fields("LastCost").Value & "") * (100 + Disc) / 100)
                    End If

                    ' With BaseCost set, the current cost is always the base. The result is capped
                    ' at Price4, and Price4 is also used when the markup gives 0.
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = CStr(Val(ps.Fields("CurrCost").Value & "") * (100 + Disc) / 100)
                        If Val(ps.Fields("Price4").Value & "") < Cprice Or Cprice = 0 Then
                            Cprice = Val(ps.Fields("Price4").Value & "")
                        End If
                    End If
                    CustDisc = ""
                End If

                If TDisc = "V" Then
                    Cprice = CStr(Val(ps.Fields("AveCost").Value & "") * (100 + Disc) / 100)
                    CustDisc = ""
                End If

                If TDisc = "L" Or TDisc = "M" Then
                    Cprice = CStr(Val(ps.Fields("LastCost").Value & "") * (100 + Disc) / 100)
                    CustDisc = ""
                End If

                ' Only the cost-based levels X, V, L and M have tax added, since the others
                ' already come from stored prices. E.g. 12.5 at a 15 rate becomes 14.375.
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                    If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                        If TDisc = "X" Or TDisc = "V" Or TDisc = "L" Or TDisc = "M" Then
                            TaxP = TaxPC(CStr(ps.Fields("TaxCode").Value & ""), pbsinfoset)
                            Cprice = CStr((CDbl(Cprice) * ((100 + TaxP) / 100)))
                        End If
                    End If
                End If
                ' When decimal prices are off, the price is passed through Rounding with a 0.01
                ' step.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then Cprice = CStr(Rounding(CDbl(Cprice), 0.01))


                ' The reference price is Price1, or Price2 when RefpriceB is set and the
                ' customer's level is not A. Without PrntRetail, it is the matched Retail before
                ' any level swap.
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "")
                    If pbsinfoset.Fields("RefpriceB").Value = True And Not Left(CStr(custset.Fields("PriceLvl").Value & ""), 1) = "A" Then CRefPrice = Val(ps.Fields("Price2").Value & "")
                Else
                    CRefPrice = Retail
                End If
            End If
        End If

        ' A row's RefPrice overrides the reference price: a positive number is used directly,
        ' otherwise it is read as a letter plus a percentage, like the discount code.
        If TRefPrice > "" Then
            If Val(TRefPrice) > 0 Then
                CRefPrice = Val(TRefPrice)
            Else
                Dim RefLevel, RefDisc
                RefLevel = Mid(TRefPrice, 1, 1)
                RefDisc = Val(Mid(TRefPrice, 2, 5))
                ' P marks up the final price, e.g. Cprice 20 with "P10" gives 22. A to F take a
                ' percentage off that level's stored price.
                If RefLevel = "P" Then CRefPrice = (Cprice * (100 + RefDisc)) / 100
                If RefLevel = "X" Then
                    If (pbsinfoset.Fields("POS").Value = True And Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "") * (100 + RefDisc)) / 100
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "") * (100 + RefDisc)) / 100
                    End If
                End If
                If RefLevel = "A" Then CRefPrice = (Val(ps.Fields("Price1").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "B" Then CRefPrice = (Val(ps.Fields("Price2").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "C" Then CRefPrice = (Val(ps.Fields("Price3").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "D" Then CRefPrice = (Val(ps.Fields("Price4").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "E" Then CRefPrice = (Val(ps.Fields("Price5").Value & "") * (100 - RefDisc)) / 100
                If RefLevel = "F" Then CRefPrice = (Val(ps.Fields("Price6").Value & "") * (100 - RefDisc)) / 100
            End If
        End If

        Promo = 0
        ' Promotions apply only if the customer allows them and both item dates are valid. The
        ' range includes both the start and the finish day.
        If custset.Fields("NoPromo").Value = False And IsDate(ps.Fields("ProstDate").Value & "") And IsDate(ps.Fields("ProFinDate").Value & "") Then
            PromoStart = CDate(ps.Fields("ProstDate").Value)
            PromoEnd = CDate(ps.Fields("ProFinDate").Value)

            If pbsdate >= PromoStart And pbsdate <= PromoEnd Then
                ' Letters G to K fall back to level A. Any other code outside A to F, such as X or
                ' blank, keeps the Promo1 default set next.
                If TDisc > "F" And TDisc < "L" Then TDisc = "A"
                Promo = Val(ps.Fields("Promo1").Value & "")

                If TDisc = "A" Then Promo = Val(ps.Fields("Promo1").Value & "")
                If TDisc = "B" Then Promo = Val(ps.Fields("Promo2").Value & "")
                If TDisc = "C" Then Promo = Val(ps.Fields("Promo3").Value & "")
                If TDisc = "D" Then Promo = Val(ps.Fields("Promo4").Value & "")
                If TDisc = "E" Then Promo = Val(ps.Fields("Promo5").Value & "")
                If TDisc = "F" Then Promo = Val(ps.Fields("Promo6").Value & "")
            End If

            ' A promotion only applies when it is positive and cheaper than the price found so
            ' far, and it clears the discount text.
            If Promo > 0 And Promo < Cprice Then
                Cprice = Promo
                CustDisc = ""
            End If
        End If
        ' Callers read the discount text here. It is blank after cost-based pricing or a
        ' promotion, and "0" after a fixed row price.
        Me.CustomerDisc = CustDisc
        Return Cprice

    End Function


End Class
