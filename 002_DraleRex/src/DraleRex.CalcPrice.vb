' Works out one product's unit price for a customer from a price-level code and DAO recordsets for
' the product, the customer and settings. The code's first character picks one of six list prices
' or a cost base, and the digits after it give a percent discount off list prices or a markup on
' costs. Fixed-price products skip this and take a list price directly unless the customer's
' OverRideF8 flag is set. A quantity-break table can then lower the price. The method also sets
' CRefPrice, CustomerPLvl, CustomerDisc and QtyPriceLevels on the class before rounding to cents.
Imports System.Web
Imports System.Web.UI.WebControls

Imports System.Data.SqlClient
Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Cprice is passed ByVal and reset to zero below, so the result comes back only through the
    ''' return value.
    ''' </summary>
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal businfoset As DAO.Recordset, ByVal PricingQty As Single) As Double
        Dim sw As New Stopwatch
        sw.Start()
        Dim TaxRate As Double
        Dim PLvl As String
        Dim CACPrice As Double
        Dim DicPriceLvl As String = ""
        Dim StdPrice As Double
        Cprice = 0


        ' For "B10", PLvl is "B" and CACPrice is 10. For a code starting with a digit, such as
        ' "15", the whole code becomes the percentage and the discount label, and PLvl "1" matches
        ' no letter, so Price1 stays the base.
        PLvl = Mid(PriceLvl, 1, 1)
        CACPrice = Val(Mid(PriceLvl, 2, 5))
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            CACPrice = Val(Mid(PriceLvl, 1, 5))
            DicPriceLvl = Trim(Mid(PriceLvl, 1, 5))
        End If

        ' Price1 is the default for any level letter not listed below.
        StdPrice = Val(ps!Price1 & "")
        PLvl = UCase(PLvl)
        If PLvl = "A" Then StdPrice = Val(ps!Price1 & "")
        If PLvl = "B" Then StdPrice = Val(ps!Price2 & "")
        If PLvl = "C" Then StdPrice = Val(ps!Price3 & "")
        If PLvl = "D" Then StdPrice = Val(ps!Price4 & "")
        If PLvl = "E" Then StdPrice = Val(ps!Price5 & "")
        If PLvl = "F" Then StdPrice = Val(ps!Price6 & "")
        ' For a "CD" code the base is Price3, raised to Price4 when Price4 is higher; Val stops at
        ' the "D", so the percentage is zero.
        If Mid(PriceLvl, 1, 2) = "CD" And Val(ps!Price4 & "") > Val(ps!Price3 & "") Then
            StdPrice = Val(ps!Price4 & "")
        End If
        sw.Stop()
        'do the fixprice
        If ps!Fixprice = True And custset!OverRideF8 = False Then
            CRefPrice = Val(ps!Price1 & "")
            ' The fixed price starts from Price1, or Price2 when PriceLvl2 is set, and no
            ' percentage is applied. Levels C to F switch it only when FixedPriceUsePriceLvl is
            ' on.
            If Infoset!PriceLvl2 = False Then
                CRefPrice = Val(ps!Price1 & "")
                Cprice = Val(ps!Price1 & "")
            Else
                CRefPrice = Val(ps!Price2 & "")
                Cprice = Val(ps!Price2 & "")
            End If
            If PLvl = "A" Then Cprice = Val(ps!Price1 & "")
            If PLvl = "B" Then Cprice = Val(ps!Price2 & "")
            If businfoset!FixedPriceUsePriceLvl = True Then
                If PLvl = "C" Then Cprice = Val(ps!Price3 & "")
                If PLvl = "D" Then Cprice = Val(ps!Price4 & "")
                If PLvl = "E" Then Cprice = Val(ps!Price5 & "")
                If PLvl = "F" Then Cprice = Val(ps!Price6 & "")
            End If
            ' This is a string comparison, so only single letters A to F count as list levels
            ' here.
            If PLvl >= "A" And PLvl <= "F" Then
                CustomerPLvl = PLvl
                DicPriceLvl = ""
                CustomerDisc = PLvl
            Else
                CustomerPLvl = ""
                DicPriceLvl = ""
                CustomerDisc = ""
            End If
            'Done the fixprice


        Else
            ' The reference price is normally the level's own price; for retail printing or levels
            ' past F it is Price1, or Price2 for non-A customers when RefpriceB is set.
            If Infoset!PrntRetail = True Or PLvl > "F" Then
                CRefPrice = Val(ps!Price1 & "")
                If pbsinfoset!RefpriceB = True And Left(custset!PriceLvl & "", 1) <> "A" Then
                    CRefPrice = ps!Price2 & ""
                End If
            Else
                CRefPrice = StdPrice
            End If
            ' Example: StdPrice 20 with "B10" gives 20 * 90 / 100 = 18. Cost levels below replace
            ' this value.
            Cprice = StdPrice * (100 - CACPrice) / 100
            If PLvl = "X" Then
                ' Example: CurrCost 8, LastCost 10, "X25" and CurrentCostAsBase off gives last
                ' cost, 10 * 125 / 100 = 12.5.
                If Val(ps!CurrCost & "") >= Val(ps!LastCost & "") Or pbsinfoset!CurrentCostAsBase = True Then
                    Cprice = Val(ps!CurrCost & "") * (100 + CACPrice) / 100
                Else
                    Cprice = Val(ps!LastCost & "") * (100 + CACPrice) / 100
                End If
                If Infoset!BaseCost = True Then
                    Cprice = Val(ps!CurrCost & "") * (100 + CACPrice) / 100
                    ' With BaseCost, the marked-up current cost falls back to Price4 when it
                    ' exceeds Price4 or Price5, or when it is zero.
                    If Val(ps!Price4 & "") < Cprice Or Val(ps!Price5 & "") < Cprice Or Cprice = 0 Then
                        Cprice = Val(ps!Price4 & "")
                    End If
                End If
                DicPriceLvl = ""
            End If
            If PLvl = "V" Then
                Cprice = Val(ps!AveCost & "") * (100 + CACPrice) / 100
                DicPriceLvl = ""
            End If
            If PLvl = "L" Or PLvl = "M" Then
                Cprice = Val(ps!LastCost & "") * (100 + CACPrice) / 100
                DicPriceLvl = ""
            End If
            ' Tax is added only to cost-based levels; list-price levels are not changed here.
            If pbsinfoset!GSTIncPrice = True Then
                If Trim(UCase(custset!GSTExempt)) = False Then 'Not gstExempt
                    If PLvl = "X" Or PLvl = "V" Or PLvl = "L" Or PLvl = "M" Then
                        TaxRate = TaxPC(ps!TaxCode & "", pbsinfoset)
                        Cprice *= (100 + TaxRate) / 100
                    End If
                End If
            End If
        End If
        If Infoset!QtyPrice = True Then
            Dim TLvlPrice As Double = 0
            TLvlPrice = Cprice
            ' Each break above one unit appends "qty:price," to QtyPriceLevels, which is never
            ' cleared in this method.
            If Val(ps!pqty1 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty1 & "")) & ":" & Val(ps!Price1 & "") & ","
            End If
            If Val(ps!pqty2 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty2 & "")) & ":" & Val(ps!Price2 & "") & ","
            End If
            If Val(ps!pqty3 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty3 & "")) & ":" & Val(ps!Price3 & "") & ","
            End If
            If Val(ps!pqty4 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty4 & "")) & ":" & Val(ps!Price4 & "") & ","
            End If
            If Val(ps!pqty5 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty5 & "")) & ":" & Val(ps!Price5 & "") & ","
            End If
            If Val(ps!pqty6 & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps!pqty6 & "")) & ":" & Val(ps!Price6 & "") & ","
            End If
            ' Later tiers overwrite earlier ones, and tiers whose quantity is below 0.01 are
            ' skipped. Example: pqty2 10, pqty3 50 and PricingQty 20 select Price2.
            If PricingQty >= Val(ps!pqty1 & "") And Val(ps!PQty1 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price1 & "")
            End If
            If PricingQty >= Val(ps!pqty2 & "") And Val(ps!PQty2 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price2 & "")
            End If
            If PricingQty >= Val(ps!pqty3 & "") And Val(ps!pqty3 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price3 & "")
            End If
            If PricingQty >= Val(ps!pqty4 & "") And Val(ps!pqty4 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price4 & "")
            End If
            If PricingQty >= Val(ps!pqty5 & "") And Val(ps!pqty5 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price5 & "")
            End If
            If PricingQty >= Val(ps!pqty6 & "") And Val(ps!pqty6 & "") >= 0.01 Then
                TLvlPrice = Val(ps!Price6 & "")
            End If

            ' A quantity price only ever lowers the price, never raises it.
            If TLvlPrice > 0 And TLvlPrice < Cprice Then Cprice = TLvlPrice
        End If


        ' These run on every path, so CustomerPLvl always ends as the full code and CustomerDisc
        ' as the discount label, which the fixed-price and cost branches clear.
        CustomerDisc = DicPriceLvl
        CustomerPLvl = PriceLvl
        Cprice = Rounding(Cprice, 0.01)

        sw.Stop()
        Return Cprice
    End Function


End Class
