' Decides customer-specific pricing for a stock item on this page. One routine scans a customer
' price table. It reports whether any row, matched by the item's level key or by its part code and
' valid on the production date, carries a sales level or a positive discount. The other asks
' getCustomerPriceArray for a price under up to three customer codes and keeps the last positive
' one. It then fills the shared CRefPrice field with a reference price and sets CustomerDisc to
' match the kept price.
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reference price written by SpecPriceArray as a side effect; it is only assigned on some
    ''' branches, so otherwise it keeps its value from the previous call.
    ''' </summary>
    Private CRefPrice As Double

    Private Function isSpecialPriceDR(ByVal dtInfo As DataTable, ByVal dr As DataRowView, ByVal dtPBSInfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dtCustPrce As DataTable, ByVal cRows As Integer) As Boolean
        ' Column positions in dtCustPrce; only the level key, sales group, sales level, discount,
        ' part and the two date columns are read here.
        Const colLvl As Integer = 0
        Const colPrice As Integer = 1
        Const colSalesGrp As Integer = 2
        Const colSalesLvl As Integer = 3
        Const coldiscount As Integer = 4
        Const colPart As Integer = 5
        Const colDiscGroup As Integer = 6
        Const colCustDiscGrp As Integer = 7
        Const colMechCode As Integer = 8

        Const colStartDate As Integer = 9
        Const colEndDate As Integer = 10


        Dim strlvl, strGrpCode As String
        Dim dDisc As Double

        Dim Elidgable As Boolean = False

        'Now Check if Special Price based on Production Date
        Dim strPart As String
        Dim lPrice As Double

        Dim strProd As String = ""

        ' The key matched against the price column comes from the row's PriceLvl, its preferred
        ' supplier, or its group code, chosen in that order by the settings flags.
        If dtInfo.Rows(0)("PriceLvl") = True Then
            strlvl = Trim(dr("PriceLvl") & "")
        ElseIf dtPBSInfo.Rows(0)("PriceBySupplier") = True Then
            strlvl = Trim(dr("PrefSupp") & "")
        Else
            strlvl = Trim(dr("GrpCode") & "")
        End If


        strGrpCode = Trim(dr("SubGroup") & "")
        dDisc = 0
        Dim IsOutSideDateRange As Boolean = False
        Dim Prodate As Date = dtInfo.Rows(0)("pbsdate")
        Dim endDate, startDate As Date

        strPart = Trim(dr("Part") & "")
        lPrice = Val(dr("Price1") & "")
        'rows
        If cRows > 0 Then
            For lCnt As Integer = 0 To cRows - 1
                'sort Level, check date
                If Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") > "" And Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") = Trim(strlvl) Then
                    IsOutSideDateRange = False
                    ' The date window is inclusive: DateDiff in days from the production date to
                    ' an end date one day earlier gives -1 and excludes the row, while equal dates
                    ' give 0 and keep it. A missing or non-date value leaves that bound open.
                    If IsDate(dtCustPrce.Rows(lCnt)(colEndDate)) Then
                        endDate = dtCustPrce.Rows(lCnt)(colEndDate)
                        If DateDiff("d", Prodate, endDate) < 0 Then
                            IsOutSideDateRange = True
                        End If
                    End If
                    If IsDate(dtCustPrce.Rows(lCnt)(colStartDate)) Then
                        startDate = dtCustPrce.Rows(lCnt)(colStartDate)
                        If DateDiff("d", Prodate, startDate) > 0 Then
                            IsOutSideDateRange = True
                        End If
                    End If
                    If IsOutSideDateRange = False Then
                        ' A level row qualifies when it has a sales level or a positive discount,
                        ' and its sales group is blank (any subgroup) or equals the item's
                        ' SubGroup.
                        If Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") > "" And Trim(dtCustPrce.Rows(lCnt)(colSalesLvl) & "") > "" And Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") = Trim(strlvl) Then
                            If Trim(dtCustPrce.Rows(lCnt)(colSalesGrp) & "") = "" Or Trim(dtCustPrce.Rows(lCnt)(colSalesGrp) & "") = Trim(strGrpCode) Then
                                Elidgable = True
                            End If
                        End If

                        If Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") > "" And Val(dtCustPrce.Rows(lCnt)(coldiscount) & "") > 0.0 And Trim(dtCustPrce.Rows(lCnt)(colPrice) & "") = strlvl Then
                            If Trim(dtCustPrce.Rows(lCnt)(colSalesGrp) & "") = "" Or Trim(dtCustPrce.Rows(lCnt)(colSalesGrp) & "") = strGrpCode Then
                                Elidgable = True
                            End If
                        End If
                    End If
                End If
            Next
            'sort part
            For lCnt As Integer = 0 To cRows - 1
                ' Part rows are matched on the part code alone, with no sales group test, and
                ' qualify within the same date window when they have a sales level or a positive
                ' discount.
                If Trim(dtCustPrce.Rows(lCnt)(colPart) & "") > "" And Trim(dtCustPrce.Rows(lCnt)(colPart) & "") = strPart Then
                    'check dated productio
                    IsOutSideDateRange = False
                    If IsDate(dtCustPrce.Rows(lCnt)(colEndDate)) Then
                        endDate = dtCustPrce.Rows(lCnt)(colEndDate)
                        If DateDiff("d", Prodate, endDate) < 0 Then
                            IsOutSideDateRange = True
                        End If
                    End If
                    If IsDate(dtCustPrce.Rows(lCnt)(colStartDate)) Then
                        startDate = dtCustPrce.Rows(lCnt)(colStartDate)
                        If DateDiff("d", Prodate, startDate) > 0 Then
                            IsOutSideDateRange = True
                        End If
                    End If

                    If IsOutSideDateRange = False Then
                        If Trim(dtCustPrce.Rows(lCnt)(colPart) & "") > "" And Trim(dtCustPrce.Rows(lCnt)(colPart) & "") = strPart Then
                            If Trim(dtCustPrce.Rows(lCnt)(colSalesLvl) & "") > "" Then
                                Elidgable = True
                            End If
                            If Val(dtCustPrce.Rows(lCnt)(coldiscount) & "") > 0 Then
                                Elidgable = True
                            End If
                        End If
                    End If
                End If
            Next
        End If

        isSpecialPriceDR = Elidgable

    End Function

    Private Function SpecPriceArray(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal businfoset As DAO.Recordset, ByVal custprceset As Object, ByVal CQty As Integer, ByVal cRows As Integer) As Double
        Const colLvl As Integer = 0
        Const colPrice As Integer = 1
        Const colSalesGrp As Integer = 2
        Const colSalesLvl As Integer = 3
        Const coldiscount As Integer = 4
        Const colPart As Integer = 5
        Const colDiscGroup As Integer = 6
        Const colCustDiscGrp As Integer = 7
        Const colMechCode As Integer = 8

        Const colStartDate As Integer = 9
        Const colEndDate As Integer = 10
        Dim watch As New Stopwatch
        watch.Start()
        Dim strlvl As String
        Dim SpecPrice As Double = 0.0
        Dim SpecDR As Double = 0.0

        Dim Prodate As Date = Infoset.Fields("pbsdate").Value
        Dim oCDisc As String = ""
        Dim strLvlM As String = ""

        ' Customer prices are only looked up when the item is not fixed-price or the customer
        ' overrides that; otherwise the result is 0.
        If ps.Fields("Fixprice").Value = False Or custset.Fields("OverRideF8").Value = True Then
            If Trim(custset.Fields("PriceAS2").Value & "") > "" Then ' added on 03/08/2016
                ' Each positive result overwrites the earlier one, so the customer's own code
                ' (looked up last) beats PriceAS, which beats PriceAS2. The discount and reference
                ' string read right after that call are saved alongside it.
                SpecPrice = getCustomerPriceArray(custset.Fields("PriceAs2").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows)
                If SpecPrice > 0 Then
                    SpecDR = SpecPrice
                    oCDisc = CustomerDisc
                    strLvlM = CustomerRefPrice
                End If
            End If

            If Trim(custset.Fields("PriceAS").Value & "") > "" Then
                SpecPrice = getCustomerPriceArray(custset.Fields("PriceAs").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows)
                If SpecPrice > 0 Then
                    SpecDR = SpecPrice
                    oCDisc = CustomerDisc
                    strLvlM = CustomerRefPrice
                End If
            End If

            SpecPrice = getCustomerPriceArray(custset.Fields("CustCode").Value & "", custset.Fields("PriceLvl").Value & "", Cprice, Infoset, ps, custset, pbsinfoset, businfoset, custprceset, CQty, cRows)
            If SpecPrice > 0 Then
                SpecDR = SpecPrice
                oCDisc = CustomerDisc
                strLvlM = CustomerRefPrice
            End If
        End If

        ' Only the first character of CustomerPLvl, upper-cased, is compared; a letter after F,
        ' such as G, selects the list-price reference below.
        strlvl = UCase(Mid(CustomerPLvl, 1, 1))


        ' When decimal prices are off, the kept price is passed through Rounding with a 0.01 step
        ' before it is returned or used for a P markup.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            SpecDR = Rounding(SpecDR, 0.01)
        End If

        ' The reference defaults to Price1, or to Price2 when RefpriceB is set and the customer's
        ' level does not start with A. If neither condition holds, CRefPrice is not reset here.
        If Infoset.Fields("PrntRetail").Value = True Or strlvl > "F" Then
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            If (pbsinfoset.Fields("RefpriceB").Value = True And Left(custset.Fields("PriceLvl").Value & "", 1) <> "A") Then
                CRefPrice = Val(ps.Fields("Price2").Value & "")
            End If
        Else

        End If

        If strLvlM > "" Then
            ' A numeric string is used as the reference price itself; a letter-led string like P25
            ' gives a Val of 0 and falls to the percentage branch.
            If Val(strLvlM) > 0 Then
                CRefPrice = Val(strLvlM)
            Else
                Dim pfx As Object = Mid(strLvlM, 1, 1)
                ' Up to five characters after the prefix give the percentage. For example, P25 on
                ' a kept price of 20 yields 20 * 125 / 100 = 25. An unknown prefix leaves
                ' CRefPrice unchanged.
                Dim pVal As Object = Val(Mid(strLvlM, 2, 5))
                If pfx = "P" Then
                    CRefPrice = ((SpecDR * (100 + pVal)) / 100)
                End If
                If pfx = "X" Then
                    ' And binds tighter than Or, so current cost is the base when POS is on and
                    ' current cost is at least last cost, or whenever CurrentCostAsBase is set.
                    ' X10 on a base cost of 50 gives 55.
                    If pbsinfoset.Fields("POS").Value = True And Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = ((Val(ps.Fields("CurrCost").Value & "") * (100 + pVal)) / 100)
                    Else
                        CRefPrice = ((Val(ps.Fields("LastCost").Value & "") * (100 + pVal)) / 100)
                    End If
                End If
                If pfx = "A" Then
                    ' Letters A to F mark down Price1 to Price6 by the percentage: A15 on a Price1
                    ' of 40 gives 40 * 85 / 100 = 34.
                    CRefPrice = ((Val(ps.Fields("Price1").Value & "") * (100 - pVal)) / 100)
                End If
                If pfx = "B" Then
                    CRefPrice = ((Val(ps.Fields("Price2").Value & "") * (100 - pVal)) / 100)
                End If
                If pfx = "C" Then
                    CRefPrice = ((Val(ps.Fields("Price3").Value & "") * (100 - pVal)) / 100)
                End If
                If pfx = "D" Then
                    CRefPrice = ((Val(ps.Fields("Price4").Value & "") * (100 - pVal)) / 100)
                End If
                If pfx = "E" Then
                    CRefPrice = ((Val(ps.Fields("Price5").Value & "") * (100 - pVal)) / 100)
                End If
                If pfx = "F" Then
                    CRefPrice = ((Val(ps.Fields("Price6").Value & "") * (100 - pVal)) / 100)
                End If
            End If
        End If
        ' CustomerDisc ends as the discount saved with the kept price, or empty when no lookup
        ' returned a positive price.
        CustomerDisc = oCDisc
        watch.Stop()
        SpecPriceArray = SpecDR
    End Function
End Class
