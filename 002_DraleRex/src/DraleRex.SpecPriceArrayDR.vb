' Works out a special price for one stock row by trying customer price lookups in turn, then sets
' a reference price from a code string. getCustomerPriceArrayDR is called up to three times: for
' the PriceAS2 account, the PriceAS account, and the customer's own code. The last positive result
' is kept, together with the CustomerDisc and CustomerRefPrice values read straight after that
' call. The price is then rounded, CRefPrice is chosen and adjusted, CustomerDisc is written back
' to the class, and the base price is returned.
Imports GemBox.Spreadsheet
Imports System
Imports System.Data
Imports System.Data.SqlClient


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    Private Function SpecPriceArrayDR(ByVal PriceLvl As String, ByVal CpriceIn As Double, ByVal dtInfo As DataTable, ByVal dr As System.Data.DataRowView, ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dvCustPrce As DataView, ByVal CQty As Integer, ByVal cRows As Integer) As Double
        Dim dc_PriceAS2 As Integer = 0
        Dim dc_CustCode As Integer = 1
        Dim dc_PriceLvl As Integer = 2
        Dim dc_BrnchLocNo As Integer = 3
        Dim dc_SpecPriceLvl As Integer = 4
        Dim dc_StockCode As Integer = 5
        Dim dc_Contract As Integer = 6
        Dim dc_SDate As Integer = 7
        Dim dc_EDate As Integer = 8
        Dim dc_Price As Integer = 9
        Dim dc_Qty As Integer = 10

        Dim sw As New Stopwatch()
        sw.Start()

        Dim L1 As String
        Dim cPrice As Double = 0
        Dim BPrice As Double = 0
        Dim bd As Date = dtInfo.Rows(0).Item("pbsdate")
        Dim CD As String = ""
        Dim CR As String = ""
        ' Lookups run only when the row is not fixed-priced or the customer overrides fixed
        ' prices; otherwise BPrice stays 0 and CD and CR stay empty.
        If dr("Fixprice") = False Or (dtCustomer.Rows(0).Item("OverRideF8") = True) Then

            If Trim(dtCustomer.Rows(0).Item("PriceAS2") & "") > "" Then
                ' Later successful lookups overwrite earlier ones, so the customer's own code
                ' beats PriceAS, which beats PriceAS2; a result of zero or less keeps the previous
                ' price.
                cPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs2") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", CpriceIn, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows)
                If cPrice > 0 Then
                    BPrice = cPrice
                    CD = CustomerDisc
                    CR = CustomerRefPrice
                End If
            End If

            ' PriceAS is skipped when it equals the customer's own code, since the final lookup
            ' covers that code anyway.
            If Trim(dtCustomer.Rows(0).Item("PriceAS") & "") > "" And Trim(dtCustomer.Rows(0).Item("PriceAS") & "") <> Trim(dtCustomer.Rows(0).Item("CustCode") & "") Then
                cPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", CpriceIn, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows)
                If cPrice > 0 Then
                    BPrice = cPrice
                    CD = CustomerDisc
                    CR = CustomerRefPrice
                End If
            End If

            cPrice = getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("CustCode") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", CpriceIn, dtInfo, dr, dtCustomer, dtPBSInfo, dtBUSInfo, dvCustPrce, CQty, cRows)
            If cPrice > 0 Then
                BPrice = cPrice
                CD = CustomerDisc
                CR = CustomerRefPrice
            End If
        End If

        ' An empty CustomerPLvl gives an empty L1, which does not compare greater than "F".
        L1 = UCase(Mid(CustomerPLvl, 1, 1))


        If dtPBSInfo.Rows(0).Item("PriceDecimal") = False Then BPrice = Rounding(BPrice, 0.01)
        ' The default reference is Price1 for retail printing or a level letter after F, such as
        ' "G"; RefpriceB switches it to Price2 unless the price level starts with A.
        If dtInfo.Rows(0).Item("PrntRetail") = True Or L1 > "F" Then

            CRefPrice = Val(dr("Price1") & "")
            If dtPBSInfo.Rows(0).Item("RefpriceB") = True And (Left(dtCustomer.Rows(0).Item("PriceLvl") & "", 1) <> "A") Then
                CRefPrice = Val(dr("Price2") & "")
            End If
        Else

        End If


        If CR > "" Then
            ' A numeric code is used directly, so "12.5" gives 12.5; "P10" parses to 0 and falls
            ' to the letter branch.
            If Val(CR) > 0 Then
                CRefPrice = Val(CR)
            Else
                ' The letter picks a base and the next five characters give a percentage: "P20"
                ' with BPrice 50 gives 60, and "C15" with Price3 40 gives 34.
                Dim L As Object = Mid(CR, 1, 1)
                Dim V As Object = Val(Mid(CR, 2, 5))
                If L = "P" Then
                    CRefPrice = (BPrice * (100 + V)) / 100
                End If
                If L = "X" Then
                    ' Current cost is the base when POS is on and it is not below last cost, or
                    ' when CurrentCostAsBase is set; otherwise last cost is used.
                    If (dtPBSInfo.Rows(0).Item("POS") = True And (Val(dr("CurrCost") & "") >= Val(dr("LastCost") & ""))) Or dtPBSInfo.Rows(0).Item("CurrentCostAsBase") = True Then
                        CRefPrice = (Val(dr("CurrCost") & "") * (100 + V)) / 100
                    Else
                        CRefPrice = (Val(dr("LastCost") & "") * (100 + V)) / 100
                    End If
                End If
                If L = "A" Then
                    CRefPrice = (Val(dr("Price1") & "") * (100 - V)) / 100
                End If
                If L = "B" Then
                    CRefPrice = (Val(dr("Price2") & "") * (100 - V)) / 100
                End If
                If L = "C" Then
                    CRefPrice = (Val(dr("Price3") & "") * (100 - V)) / 100
                End If
                If L = "D" Then
                    CRefPrice = (Val(dr("Price4") & "") * (100 - V)) / 100
                End If
                If L = "E" Then
                    CRefPrice = (Val(dr("Price5") & "") * (100 - V)) / 100
                End If
                If L = "F" Then
                    CRefPrice = (Val(dr("Price6") & "") * (100 - V)) / 100
                End If

            End If

        End If

        ' CustomerDisc is cleared when no lookup succeeded, while CRefPrice keeps any value set
        ' earlier.
        CustomerDisc = CD
        sw.Stop()
        Return BPrice


    End Function


End Class
