' Works out a customer's unit price for one product from a price-level code, the product's price
' and cost fields, and setup flags. CalcPrice takes a base figure either from one of six price
' columns less a percentage, or from a cost column plus a markup. For cost-based codes it may add
' tax through TaxPC, and it may lower the price to a quantity-break price. Besides returning the
' price, it sets the shared CRefPrice and CustomerDisc and appends to QtyPriceLevels, so callers
' read those after each call.
Imports System.Math


Partial Public Class PeachDB

    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, _
    ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset, ByVal PricingQty As Single) As Double
        Dim CDisc As String
        Dim Markup As Double
        Dim PICode As String
        Dim NomPrice, TaxPercent As Double
        Dim ppricenormal As Double

        CDisc = ""
        Cprice = 0
        ' The first character of PriceLvl picks the price column, and characters 2 to 6 give a
        ' percentage; "B10" gives PICode "B" and Markup 10.
        PICode = Mid(PriceLvl, 1, 1)
        Markup = Val(Mid(PriceLvl, 2, 5))

        ' When PriceLvl starts with a digit, its first five characters become both the percentage
        ' and CDisc; "15" gives Markup 15 and CDisc "15", and NomPrice stays Price1 because no
        ' letter matches.
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            Markup = Val(Mid(PriceLvl, 1, 5))
            CDisc = Trim(Mid(PriceLvl, 1, 5))
        End If

        NomPrice = Val(ps.Fields("Price1").Value & "")
        If PICode = "A" Then NomPrice = Val(ps.Fields("Price1").Value & "")
        If PICode = "B" Then NomPrice = Val(ps.Fields("Price2").Value & "")
        If PICode = "C" Then NomPrice = Val(ps.Fields("Price3").Value & "")
        If PICode = "D" Then NomPrice = Val(ps.Fields("Price4").Value & "")
        If PICode = "E" Then NomPrice = Val(ps.Fields("Price5").Value & "")
        If PICode = "F" Then NomPrice = Val(ps.Fields("Price6").Value & "")
        ' For codes starting "CD", the higher of Price4 and Price3 is used.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps.Fields("Price4").Value & "") > Val(ps.Fields("Price3").Value & "") Then NomPrice = Val(ps.Fields("Price4").Value & "")
        ' CRefPrice is Price1 when PrntRetail is set. It becomes Price2 when RefpriceB is set and
        ' the customer's own level doesn't start with "A". Otherwise it is the chosen NomPrice.
        If Infoset.Fields("PrntRetail").Value = True Then
            CRefPrice = Val(ps.Fields("Price1").Value & "")
            If pbsinfoset.Fields("RefpriceB").Value = True And Left(custset.Fields("PriceLvl").Value & "", 1) <> "A" Then CRefPrice = ps.Fields("Price2").Value & ""
        Else
            CRefPrice = NomPrice
        End If

        ' For letter and digit codes the percentage is taken off; Price2 of 20.00 with "B10" gives
        ' 18.00. The cost codes below overwrite this with a markup instead.
        Cprice = NomPrice * (100 - Markup) / 100

        If PICode = "X" Then
            ' "X25" with CurrCost 8 and LastCost 6 uses the higher CurrCost, giving 10.00;
            ' CurrentCostAsBase forces CurrCost.
            If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + Markup) / 100
            Else
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Markup) / 100
            End If
            ' BaseCost forces CurrCost, but falls back to Price4 when the result is zero or
            ' exceeds Price4 or Price5.
            If Infoset.Fields("BaseCost").Value = True Then
                Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + Markup) / 100
                If Val(ps.Fields("Price4").Value & "") < Cprice Or Val(ps.Fields("Price5").Value & "") < Cprice Or Cprice = 0 Then Cprice = Val(ps.Fields("Price4").Value & "")
            End If
            ' Cost-based codes carry no customer discount text.
            CDisc = ""
        End If

        If PICode = "V" Then
            Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + Markup) / 100
            CDisc = ""
        End If

        If PICode = "L" Or PICode = "M" Then
            Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Markup) / 100
            CDisc = ""
        End If

        ' Tax is added only to cost-based prices, only when prices include GST and the customer's
        ' GSTExempt value converts to False.
        If pbsinfoset.Fields("GSTIncPrice").Value = True Then
            If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                If PICode = "X" Or PICode = "V" Or PICode = "L" Or PICode = "M" Then
                    TaxPercent = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                    Cprice = Cprice * ((100 + TaxPercent) / 100)
                End If
            End If
        End If

        If Infoset.Fields("QtyPrice").Value = True Then

            ppricenormal = Cprice

            ' Each break quantity above 1 is appended as text.
            If Val(ps.Fields("pqty1").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty1").Value & "")) & " , "
            If Val(ps.Fields("pqty2").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty2").Value & "")) & " , "
            If Val(ps.Fields("pqty3").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty3").Value & "")) & " , "
            If Val(ps.Fields("pqty4").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty4").Value & "")) & " , "
            If Val(ps.Fields("pqty5").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty5").Value & "")) & " , "
            If Val(ps.Fields("pqty6").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty6").Value & "")) & " , "

            ' Tiers are checked 1 to 6, so the last one whose threshold PricingQty meets wins;
            ' thresholds below 0.01 are skipped.
            If PricingQty >= Val(ps.Fields("pqty1").Value & "") And Val(ps.Fields("PQty1").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price1").Value & "")
            If PricingQty >= Val(ps.Fields("pqty2").Value & "") And Val(ps.Fields("PQty2").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price2").Value & "")
            If PricingQty >= Val(ps.Fields("pqty3").Value & "") And Val(ps.Fields("pqty3").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price3").Value & "")
            If PricingQty >= Val(ps.Fields("pqty4").Value & "") And Val(ps.Fields("pqty4").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price4").Value & "")
            If PricingQty >= Val(ps.Fields("pqty5").Value & "") And Val(ps.Fields("pqty5").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price5").Value & "")
            If PricingQty >= Val(ps.Fields("pqty6").Value & "") And Val(ps.Fields("pqty6").Value & "") >= 0.01 Then ppricenormal = Val(ps.Fields("Price6").Value & "")

            ' A break price replaces the computed price only if it is positive and lower.
            If ppricenormal > 0 And ppricenormal < Cprice Then Cprice = ppricenormal

        End If

        CustomerDisc = CDisc

        ' The price is rounded with a 0.01 step before it is returned.
        Cprice = Rounding(Cprice, 0.01)
        CalcPrice = Cprice

    End Function

    Private Function TaxPC(ByVal TaxCode As String, ByVal PBSInfoset As DAO.Recordset) As Double

        ' Tax code "F" gives zero, and every other code gives TaxRateG.
        TaxPC = Val(PBSInfoset.fields("TaxRateG").Value & "")
        If TaxCode = "F" Then TaxPC = 0
        If TaxCode = "G" Then TaxPC = Val(PBSInfoset.fields("TaxRateG").Value & "")

    End Function


End Class
