' Turns a cost into a customer-specific selling price, and rounds prices by a rounding code.
' CalcMU and CalcNewPartMU look up a customer, group and subgroup row in a price table, apply its
' percentage to the cost, add tax when settings say prices include GST, then round. They return 0
' when no row matches or no markup applies. Both move the price recordset's current row with Seek,
' so that recordset needs an index on those three keys. MURound is separate and only adjusts the
' cents of a price it is given.
Imports ICSharpCode.SharpZipLib.Zip
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    Private Function CalcMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal Prodset As DAO.Recordset, ByVal PrceSet As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset)
        Dim mfp As Double = 0.0
        Dim mndisc As Double = 0.0
        ' A blank customer code skips the lookup and returns 0.
        If PriceAsCustCode > "" Then 'Find Disc from PRCE
            Dim GrpCode As String = Trim(Prodset.Fields("GrpCode").Value & "")
            Dim SubGroup As String = Trim(Prodset.Fields("SubGroup").Value & "")
            ' Subgroup fallback order: the product's own subgroup, then "00" if it was blank, then
            ' an empty subgroup, then a null subgroup.
            PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            If PrceSet.NoMatch And SubGroup = "" Then
                SubGroup = "00"
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, "")
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, DBNull.Value)
            End If
            If Not PrceSet.NoMatch Then
                ' Markup applies only to non-fixed-price products whose disc code starts with a
                ' letter after "F". The rest of the code is the percentage, so "M25" on a cost of
                ' 10 gives 12.5.
                If Prodset.Fields("Fixprice").Value = False And UCase(Mid$(PrceSet.Fields("disc").Value & "", 1, 1)) > "F" Then
                    mndisc = Val(Mid$(PrceSet.Fields("disc").Value & "", 2, 10))
                    mfp = MCost * (100 + mndisc) / 100
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        Dim Taxx As String = TaxPC(Prodset.Fields("TaxCode").Value & "", pbsinfoset)
                        ' Taxx is a string that VB converts to a number here; if TaxPC gave "15",
                        ' 12.5 becomes 14.375.
                        mfp = mfp * (100 + Taxx) / 100
                    End If

                    If Roundto90 = True Then
                        ' The 0.9 rounding runs only when a threshold is set and the price is
                        ' above it. Either way, the price is rounded to 0.01 afterwards.
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(mfp) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then
                                mfp = Rounding(mfp, 0.9)
                            End If
                        End If
                    Else
                        mfp = Rounding(mfp, 0.01)
                    End If
                    mfp = Rounding(mfp, 0.01)

                End If
            End If
        End If

        Return mfp
    End Function
    ''' <summary>
    ''' Same steps as CalcMU, but the group and subgroup are passed in and there is no fixed-price
    ''' check.
    ''' </summary>
    Private Function CalcNewPartMU(ByVal PriceAsCustCode As String, ByVal MCost As Double, ByVal Roundto90 As Boolean, ByVal GrpCode As String, ByVal SubGroup As String, ByVal PrceSet As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset)
        Dim mfp As Double = 0.0
        Dim mndisc As Double = 0.0
        If PriceAsCustCode > "" Then 'Find Disc from PRCE

            PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            If PrceSet.NoMatch And SubGroup = "" Then
                SubGroup = "00"
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, SubGroup)
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, "")
            End If
            If PrceSet.NoMatch Then
                PrceSet.Seek("=", PriceAsCustCode, GrpCode, DBNull.Value)
            End If
            If Not PrceSet.NoMatch Then
                If UCase(Mid$(PrceSet.Fields("disc").Value & "", 1, 1)) > "F" Then
                    mndisc = Val(Mid$(PrceSet.Fields("disc").Value & "", 2, 10))
                    mfp = MCost * (100 + mndisc) / 100
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        ' Tax code "G" is used for every new part.
                        Dim Taxx As String = TaxPC("G", pbsinfoset)
                        mfp = mfp * (100 + Taxx) / 100
                    End If

                    If Roundto90 = True Then
                        If Val(pbsinfoset.Fields("90cRoundFrom").Value & "") > 0 Then
                            If Val(mfp) > Val(pbsinfoset.Fields("90cRoundFrom").Value & "") Then
                                mfp = Rounding(mfp, 0.9)
                            End If
                        End If
                    Else
                        mfp = Rounding(mfp, 0.01)
                    End If
                    mfp = Rounding(mfp, 0.01)

                End If
            End If
        End If

        Return mfp
    End Function
    Function MURound(ByVal price As Object, ByVal rc As Object) As Double
        Dim price1 As Double = 0.0
        Dim price2 As Double = 0.0
        ' For "C", 7.40 becomes 7.99. The final step below then raises that to 8.00.
        If rc = "C" Then
            ' Round Up to nearest dollar
            price1 = Int(price)
            price2 = 99
            price = price1 + (price2 / 100)
        End If

        If rc = "B" Then
            ' Set the cents to 50 or 90
            price1 = Int(price)
            price2 = (price - (Int(price))) * 100
            ' For "B", 3.20 becomes 3.50 and 3.70 becomes 3.90.
            If price2 <= 50 Then
                price2 = 50
            Else
                price2 = 90
            End If
            price = price1 + (price2 / 100)
        End If

        ' For "A", the cents are always set to 95, so 4.10 becomes 4.95.
        If rc = "A" Then
            ' Set the cents to 95
            price1 = Int(price)
            price2 = (price - (Int(price)))

            price2 = 95
            price = price1 + (price2 / 100)
        End If

        ' Adding 0.049 and flooring to twentieths moves any price except "A" and "B" up to the
        ' next 0.05: 3.21 becomes 3.25.
        If rc <> "A" And rc <> "B" Then
            price = ((Int(((price + 0.049) * 20))) / 20)
        End If

        Return price
    End Function
End Class
