' Works out the unit price a customer pays for a stock item. It reads the price-level code, the
' item row and the first row of several settings tables. CalcPriceDR decodes the level and picks a
' list price or a cost. It then applies a percentage discount or markup, adds tax to cost-based
' prices through TaxPCDR, and lets a cheaper quantity-break price win before rounding. Besides its
' return value it writes the shared CRefPrice, CustomerPLvl, CustomerDisc and QtyPriceLevels
' fields. TaxPC and TaxPCDR return the same rate, one from a DAO Recordset and one from a
' DataTable.
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Data.OleDb
Imports DAO
Imports System.Math
Imports GemBox


Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The incoming Cprice is reset to 0, so its value is never used. Every settings table is read
    ''' only at Rows(0), so each must hold at least one row. Val(x &amp; "") turns null item fields
    ''' into 0, so a missing price or cost counts as zero.
    ''' </summary>
    Private Function CalcPriceDR(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable, ByVal dr As DataRowView, ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBusInfo As DataTable, ByVal PricingQty As Single) As Double
            Dim Pricinglvl As String

            Dim Cdiscp As Double
            Dim Cprice2 As Double
            Dim CustPDisc As String

Set_Price:  CustPDisc = ""
            Cprice = 0

            ' The first character is the level letter, and up to five following characters are a
            ' percentage, so "B10" gives level B with Cdiscp 10.
            Pricinglvl = Mid$(PriceLvl, 1, 1)

            Cdiscp = Val(Mid$(PriceLvl, 2, 5))

            ' A leading digit marks a plain discount code: "15" gives Cdiscp 15 and CustPDisc
            ' "15". Level "1" matches none of A–F, so Price1 stays the base price.
            If Val(Mid$(PriceLvl, 1, 1)) > 0 Then
                Cdiscp = Val(Mid$(PriceLvl, 1, 5))
                CustPDisc = Trim(Mid$(PriceLvl, 1, 5))
            End If

            'Get Retail amount
            Cprice2 = Val(dr.Item("Price1") & "")

            ' The level is uppercased only after the digit test, so lowercase letters still match
            ' A–F and X, V, L, M below.
            Pricinglvl = UCase(Pricinglvl)

            'Use current level for price
            If Pricinglvl = "A" Then Cprice2 = Val(dr.Item("Price1") & "")
            If Pricinglvl = "B" Then Cprice2 = Val(dr.Item("Price2") & "")
            If Pricinglvl = "C" Then Cprice2 = Val(dr.Item("Price3") & "")
            If Pricinglvl = "D" Then Cprice2 = Val(dr.Item("Price4") & "")
            If Pricinglvl = "E" Then Cprice2 = Val(dr.Item("Price5") & "")
            If Pricinglvl = "F" Then Cprice2 = Val(dr.Item("Price6") & "")

            'If price group 4 then use price 4 for the calculations
            If Mid$(PriceLvl, 1, 2) = "CD" And Val(dr.Item("Price4") & "") > Val(dr.Item("Price3") & "") Then
                Cprice2 = Val(dr.Item("Price4") & "")
            End If

            'if the item has a fixed price then use the first price
            If dr.Item("Fixprice") = True And dtCustomer.Rows(0).Item("OverRideF8") = False Then
                CRefPrice = Val(dr.Item("Price1") & "")  ' record the retail price for next ref price validation
                ' The base is Price1 or Price2 depending on PriceLvl2. Levels A and B always
                ' override it, while C–F override it only when FixedPriceUsePriceLvl is set. Digit
                ' and cost levels keep the base.
                If dtInfo.Rows(0).Item("PriceLvl2") = False Then
                    CRefPrice = Val(dr.Item("Price1") & "")
                    Cprice = Val(dr.Item("Price1") & "")
                Else
                    CRefPrice = Val(dr.Item("Price2") & "")
                    Cprice = Val(dr.Item("Price2") & "")
                End If
                If Pricinglvl = "A" Then Cprice = Val(dr.Item("Price1") & "")
                If Pricinglvl = "B" Then Cprice = Val(dr.Item("Price2") & "")

                If dtBusInfo.Rows(0).Item("FixedPriceUsePriceLvl") = True Then

                    If Pricinglvl = "C" Then
                        Cprice = Val(dr.Item("Price3") & "")
                    End If

                    If Pricinglvl = "D" Then
                        Cprice = Val(dr.Item("Price4") & "")
                    End If

                    If Pricinglvl = "E" Then
                        Cprice = Val(dr.Item("Price5") & "")
                    End If

                    If Pricinglvl = "F" Then
                        Cprice = Val(dr.Item("Price6") & "")
                    End If
                End If

                ' This is a one-character string range test, so only the letters A to F count as a
                ' list level here.
                If Pricinglvl >= "A" And Pricinglvl <= "F" Then
                    CustomerPLvl = Pricinglvl
                    CustPDisc = ""
                    CustomerDisc = Pricinglvl
                Else
                    CustomerPLvl = ""
                    CustPDisc = ""
                    CustomerDisc = ""
                End If
            Else

                'Remember retail price to use as refernce price


                If dtInfo.Rows(0).Item("PrntRetail") = True Or Pricinglvl > "F" Then
                    CRefPrice = Val(dr.Item("Price1") & "")
                    If dtPBSInfo.Rows(0).Item("RefpriceB") = True And Left((dtCustomer.Rows(0).Item("PriceLvl") & ""), 1) <> "A" Then CRefPrice = Val(dr.Item("Price2") & "")
                Else
                    CRefPrice = Cprice2
                End If

                ' Worked example: for "B10" with Price2 = 50, the result is 50 × 90 / 100 = 45.
                ' The cost levels below overwrite this value.
                Cprice = Cprice2 * (100 - Cdiscp) / 100   'Apply discount


                ' For cost levels the percentage is added as a markup. With "X20", CurrCost 10 and
                ' LastCost 8 the price is 12. A zero CurrCost falls back to LastCost.
                If Pricinglvl = "X" Then

                    If (Val(dr.Item("CurrCost") & "") >= Val(dr.Item("LastCost") & "") Or dtPBSInfo.Rows(0).Item("CurrentCostAsBase") = True) And Val(dr.Item("CurrCost") & "") > 0 Then  'use current cost
                        Cprice = Val(dr.Item("CurrCost") & "") * (100 + Cdiscp) / 100
                    Else
                        Cprice = Val(dr.Item("LastCost") & "") * (100 + Cdiscp) / 100 ' Apply discount to last cost
                    End If

                    ' BaseCost forces current cost even when it is zero. The result is capped at
                    ' Price4 when Price4 or Price5 is below it, or when it is 0.
                    If dtInfo.Rows(0).Item("BaseCost") = True Then  'Use freight cost

                        Cprice = Val(dr.Item("CurrCost") & "") * (100 + Cdiscp) / 100

                        'If the cost is more than the discounted price use the level D
                        If Val(dr.Item("Price4") & "") < Cprice Or Val(dr.Item("Price5") & "") < Cprice Or Cprice = 0 Then
                            Cprice = Val(dr.Item("Price4") & "")

                        End If
                    End If
                    CustPDisc = ""
                End If

                ' V marks up average cost; L and M mark up last cost by the same rule.
                If Pricinglvl = "V" Then
                    Cprice = Val(dr.Item("AveCost") & "") * (100 + Cdiscp) / 100
                    CustPDisc = ""
                End If

                If Pricinglvl = "L" Or Pricinglvl = "M" Then
                    Cprice = Val(dr.Item("LastCost") & "") * (100 + Cdiscp) / 100
                    CustPDisc = ""
                End If

                ' Only cost-derived prices get tax added: at a 10% rate, 12 becomes 13.2.
                ' List-price levels and tax code F are left unchanged.
                If dtPBSInfo.Rows(0).Item("GSTIncPrice") = True Then
                    If Trim(UCase(dtCustomer.Rows(0).Item("GSTExempt"))) = False Then
                        If Pricinglvl = "X" Or Pricinglvl = "V" Or Pricinglvl = "L" Or Pricinglvl = "M" Then
                            Cprice *= (100 + TaxPCDR(dr.Item("TaxCode") & "", dtPBSInfo)) / 100
                        End If
                    End If
                End If
            End If

            If dtInfo.Rows(0).Item("QtyPrice") = True Then
                Dim CalcPrice1 As Double

                CalcPrice1 = Cprice

                ' QtyPriceLevels is appended to and never cleared here, so repeated calls
                ' accumulate entries such as "10:9 , ". Only breaks above quantity 1 are listed.
                If Val(dr.Item("pqty1") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty1") & "")) & ":" & Val(dr.Item("Price1") & "") & " , "
                End If
                If Val(dr.Item("pqty2") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty2") & "")) & ":" & Val(dr.Item("Price2") & "") & " , "
                End If
                If Val(dr.Item("pqty3") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty3") & "")) & ":" & Val(dr.Item("Price3") & "") & " , "
                End If
                If Val(dr.Item("pqty4") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty4") & "")) & ":" & Val(dr.Item("Price4") & "") & " , "
                End If
                If Val(dr.Item("pqty5") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty5") & "")) & ":" & Val(dr.Item("Price5") & "") & " , "
                End If
                If Val(dr.Item("pqty6") & "") > 1 Then
                    QtyPriceLevels = QtyPriceLevels & Trim(Val(dr.Item("pqty6") & "")) & ":" & Val(dr.Item("Price6") & "") & " , "
                End If

                ' Breaks are tested from 1 to 6, so the last satisfied break wins, and breaks
                ' below 0.01 are skipped. With pqty2 = 10, Price2 = 9 and PricingQty 12,
                ' CalcPrice1 becomes 9.
                If PricingQty >= Val(dr.Item("pqty1") & "") And Val(dr.Item("PQty1") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price1") & "")
                End If

                If PricingQty >= Val(dr.Item("pqty2") & "") And Val(dr.Item("PQty2") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price2") & "")
                End If

                If PricingQty >= Val(dr.Item("pqty3") & "") And Val(dr.Item("pqty3") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price3") & "")
                End If

                If PricingQty >= Val(dr.Item("pqty4") & "") And Val(dr.Item("pqty4") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price4") & "")
                End If

                If PricingQty >= Val(dr.Item("pqty5") & "") And Val(dr.Item("pqty5") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price5") & "")
                End If

                If PricingQty >= Val(dr.Item("pqty6") & "") And Val(dr.Item("pqty6") & "") >= 0.01 Then
                    CalcPrice1 = Val(dr.Item("Price6") & "")
                End If

                ' A break price is taken only if it is positive and lower, so it can never raise
                ' the price.
                If CalcPrice1 > 0 And CalcPrice1 < Cprice Then
                    Cprice = CalcPrice1
                End If
            End If
setprice:
            ' CustomerDisc receives the numeric discount text, or "" for letter, cost and fixed
            ' levels. CustomerPLvl receives the full code. These final values are what callers
            ' read.
            CustomerDisc = CustPDisc
            CustomerPLvl = PriceLvl
            ' The price is passed through Rounding with a 0.01 step before being returned.
            Cprice = Rounding(Cprice, 0.01)
            Return Cprice
    End Function

    ''' <summary>
    ''' Tax code F gives 0, and every other code, blank included, gets TaxRateG from the recordset's
    ''' current record.
    ''' </summary>
    Private Function TaxPC(ByVal TaxCode As String, ByVal PBSInfoset As Recordset) As Double
            'Purpose: to find the Taxrate which depends on the Taxcode.
            Dim CTaxPC As Double
            CTaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")
            If TaxCode = "F" Then CTaxPC = 0
            If TaxCode = "G" Then CTaxPC = Val(PBSInfoset.Fields("TaxRateG").Value & "")
            TaxPC = CTaxPC
    End Function

    ''' <summary>
    ''' Same rule as TaxPC, read from row 0 of the table; CalcPriceDR uses it to add tax to
    ''' cost-based prices.
    ''' </summary>
    Private Function TaxPCDR(ByVal TaxCode As String, ByVal dtPBSInfo As DataTable) As Double
            'Purpose: to find the Taxrate which depends on the Taxcode.
            Dim CTaxPC As Double
            CTaxPC = Val(dtPBSInfo.Rows(0).Item("TaxRateG") & "")
            If TaxCode = "F" Then CTaxPC = 0
            If TaxCode = "G" Then CTaxPC = Val(dtPBSInfo.Rows(0).Item("TaxRateG") & "")
            TaxPCDR = CTaxPC
    End Function


End Class
