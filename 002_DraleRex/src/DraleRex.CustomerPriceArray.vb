' Works out one customer's contract price for a part by scanning rows of a customer price table
' held in a two-dimensional array indexed as (column, row). Each row that is in date and belongs
' to the customer may match the part's price level, discount level or part code, giving a base
' price and a markup or discount. The result is turned into a price from sell levels, costs or a
' fixed figure, with tax added where set. Along the way it updates the page-level QtyPriceLevels,
' CustomerRefPrice, CustomerDisc and CustomerPLvl.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports Microsoft.Reporting.WebForms
Imports DAO
Imports Microsoft.VisualBasic
Imports System.Math
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "Globals"


#End Region

    ''' <summary>
    ''' Returns the price from the last row whose quantity break CQty reaches, or 0 when no row
    ''' qualifies; cRows must not exceed the array's row count.
    ''' </summary>
    Private Function getCustomerPriceArray(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As Recordset, ByVal ps As Recordset, ByVal custset As Recordset, ByVal pbsinfoset As Recordset, ByVal businfoset As Recordset, ByVal custprceset As Object, ByVal CQty As Integer, ByVal cRows As Integer) As Double
        ' Column indexes into custprceset's first dimension.
        Dim C As Integer = 0
        Dim P As Integer = 1
        Dim PL As Integer = 2
        Dim PLV As Integer = 3
        Dim DIS As Integer = 4
        Dim PC As Integer = 5
        Dim CPRC As Integer = 6
        Dim Qty As Integer = 7
        Dim PT As Integer = 8
        Dim SP As Integer = 9
        Dim FP As Integer = 10
        Dim retp As Double = 0
        Dim TmpPrice As Double = 0
        Dim StartPriceLevel As String
        Dim DiscLevel As String
        Dim CustPriceLvl As String
        Dim Mupval As Double = 0
        Dim BasePrice As Double
        Dim CustPriceFormula As String = ""
        Dim ContPrice As String = ""
        ' The customer's own level is only a starting value; a matching row replaces it before it
        ' is used.
        CustPriceLvl = Mid(custset("PriceLVL").Value & "", 1, 1)
        ' The key compared with column P is the part's PriceLvl, its PrefSupp, or its GrpCode,
        ' chosen by the two settings flags in that order.
        If Infoset("PriceLvl").Value = True Then
            StartPriceLevel = Trim(ps("PriceLvl").Value & "")
        Else
            If pbsinfoset("PriceBySupplier").Value = True Then
                StartPriceLevel = Trim(ps("PrefSupp").Value & "")
            Else
                StartPriceLevel = Trim(ps("GrpCode").Value & "")
            End If
        End If
        DiscLevel = Trim(ps("SubGroup").Value & "")
        BasePrice = 0
        Dim FoundCPLVL As Boolean = False
        ' Reference date for each row's date window.
        Dim SD As Date = Infoset("pbsdate").Value
        Dim EndDate As Date
        Dim StartDate As Date
        Dim CPrt As String = Trim(ps("Part").Value & "")
        Dim Price1 As Double = Val(ps("Price1").Value & "")
        Dim Found As Boolean = False
        TmpPrice = 0
        For Prow = 0 To cRows - 1
            retp = 0
            Found = False
            FoundCPLVL = False
            BasePrice = 0
            CustPriceFormula = ""
            ' A row is skipped when its FP date is before SD or its SP date is after SD; a blank
            ' or non-date column sets no limit.
            If IsDate(custprceset(FP, Prow) & "") Then
                EndDate = custprceset(FP, Prow)
                If DateDiff("d", SD, EndDate) < 0 Then
                    FoundCPLVL = True
                End If
            End If
            If IsDate(custprceset(SP, Prow) & "") Then
                StartDate = custprceset(SP, Prow)
                If DateDiff("d", SD, StartDate) > 0 Then
                    FoundCPLVL = True
                End If
            End If
            ' The match rules below run in order, so a later match in the same row overrides an
            ' earlier one.
            If FoundCPLVL = False And Trim(custprceset(C, Prow) & "") = CustomerCode Then
                If Trim(custprceset(P, Prow) & "") > "" And Trim(custprceset(PLV, Prow) & "") > "" And Trim(custprceset(P, Prow) & "") = Trim(StartPriceLevel) Then
                    If Trim(custprceset(PL, Prow) & "") = "" Or Trim(custprceset(PL, Prow) & "") = Trim(DiscLevel) Then
                        Found = True
                        BasePrice = Price1
                        CustPriceLvl = Mid(custprceset(PLV, Prow) & "", 1, 1)
                        ' PLV holds a level letter and a percentage, so "B10" gives level B and
                        ' 10; when it starts with a digit, as in "15", the whole text is the
                        ' percentage and the level stays "1".
                        Mupval = Val(Mid(custprceset(PLV, Prow) & "", 2, 5))
                        If Val(Mid(custprceset(PLV, Prow) & "", 1, 1)) > 0 Then Mupval = Val(Mid(custprceset(PLV, Prow) & "", 1, 5))
                        ContPrice = Trim(custprceset(PT, Prow) & "")
                        CustomerPLvl = Trim(custprceset(PLV, Prow))
                    End If
                End If
                ' A DIS value above zero is used as the base price directly, with no level and no
                ' markup.
                If Trim(custprceset(P, Prow) & "") > "" And Val(custprceset(DIS, Prow) & "") > 0 And Trim(custprceset(P, Prow) & "") = StartPriceLevel Then
                    If Trim(custprceset(PL, Prow) & "") = "" Or Trim(custprceset(PL, Prow) & "") = DiscLevel Then
                        Found = True
                        BasePrice = Val(custprceset(DIS, Prow) & "")
                        CustPriceLvl = ""
                        Mupval = 0
                        ContPrice = Trim(custprceset(PT, Prow) & "")
                    End If
                End If
                ' Part-code rows win over level rows; a positive CPRC also overrides a PLV level
                ' in the same row.
                If Trim(custprceset(PC, Prow) & "") > "" And Trim(custprceset(PC, Prow) & "") = CPrt Then
                    If Trim(custprceset(PLV, Prow) & "") > "" Then
                        Found = True
                        BasePrice = Price1
                        CustPriceLvl = Mid(custprceset(PLV, Prow) & "", 1, 1)
                        Mupval = Val(Mid(custprceset(PLV, Prow) & "", 2, 5))
                        If Val(Mid(custprceset(PLV, Prow) & "", 1, 1)) > 0 Then Mupval = Val(Mid(custprceset(PLV, Prow) & "", 1, 5))
                        CustomerPLvl = Trim(custprceset(PLV, Prow))
                    End If
                    If Val(custprceset(CPRC, Prow) & "") > 0 Then
                        Found = True
                        BasePrice = Val(custprceset(CPRC, Prow) & "")
                        CustPriceLvl = ""
                        Mupval = 0
                    End If
                    ContPrice = Trim(custprceset(PT, Prow) & "")
                End If

                ' Letters A to F choose Price1 to Price6; any other level keeps the base set
                ' above.
                If Found = True Then
                    If CustPriceLvl = "A" Then BasePrice = Val(ps("Price1").Value & "")
                    If CustPriceLvl = "B" Then BasePrice = Val(ps("Price2").Value & "")
                    If CustPriceLvl = "C" Then BasePrice = Val(ps("Price3").Value & "")
                    If CustPriceLvl = "D" Then BasePrice = Val(ps("Price4").Value & "")
                    If CustPriceLvl = "E" Then BasePrice = Val(ps("Price5").Value & "")
                    If CustPriceLvl = "F" Then BasePrice = Val(ps("Price6").Value & "")
                    ' Sell-price levels take Mupval off as a discount, so Price2 of 50 with "B10"
                    ' gives 45.
                    retp = BasePrice * (100 - Mupval) / 100
                    ' X is cost plus markup: CurrCost when it is not below LastCost or the
                    ' current-cost flag is set, else LastCost.
                    If CustPriceLvl = "X" Then
                        If Val(ps("CurrCost").Value & "") >= Val(ps("LastCost").Value & "") Or pbsinfoset("CurrentCostAsBase").Value() = True Then
                            retp = Val(ps("CurrCost").Value & "") * (100 + Mupval) / 100
                        Else
                            retp = Val(ps("LastCost").Value & "") * (100 + Mupval) / 100
                        End If
                        ' With BaseCost set, the price is CurrCost plus markup capped at Price4,
                        ' so CurrCost 10 at 20 percent gives 12, cut to 11 when Price4 is 11; a
                        ' zero result also falls back to Price4.
                        If Infoset("BaseCost").Value = True Then
                            retp = Val(ps("CurrCost").Value & "") * (100 + Mupval) / 100
                            If Val(ps("Price4").Value & "") < retp Or retp = 0 Then
                                retp = Val(ps("Price4").Value & "")
                            End If
                        End If
                        CustPriceFormula = ""
                    End If
                    ' V builds on AveCost and L or M on LastCost, both with Mupval added as
                    ' markup.
                    If CustPriceLvl = "V" Then retp = Val(ps("AveCost").Value & "") * (100 + Mupval) / 100
                    If CustPriceLvl = "V" Then CustPriceFormula = ""
                    If CustPriceLvl = "L" Or CustPriceLvl = "M" Then retp = Val(ps("LastCost").Value & "") * (100 + Mupval) / 100
                    If CustPriceLvl = "L" Or CustPriceLvl = "M" Then CustPriceFormula = ""
                    ' Only the cost-based levels get tax added, at the percentage TaxPC returns
                    ' for the part's tax code, since sell-price levels are left as they are.
                    If pbsinfoset("GSTIncPrice").Value = True Then
                        Dim GSTEX As String = UCase(custset("GSTExempt").Value)
                        If Trim(GSTEX) = False Then
                            If CustPriceLvl = "X" Or CustPriceLvl = "V" Or CustPriceLvl = "L" Or CustPriceLvl = "M" Then
                                Dim txprc As Double = TaxPC(ps("TaxCode").Value & "", pbsinfoset)
                                retp *= (100 + txprc) / 100
                            End If
                        End If
                    End If
                    If retp > 0 Then
                        ' A row with a quantity of at least 1 records a "qty:price" pair in
                        ' QtyPriceLevels whether or not CQty reaches it.
                        If Val(custprceset(Qty, Prow) & "") >= 1 Then
                            Dim ijk As Integer = 0
                            Dim qfound As Integer = -1
                            ' An existing entry for the same quantity has its price replaced;
                            ' otherwise the pair is appended, so "5:9.00" plus quantity 10 at 8.5
                            ' becomes "5:9.00,10:8.50".
                            Dim llevs() As String = QtyPriceLevels.Split(",")
                            For ijk = 0 To llevs.Length - 1
                                If Val(llevs(ijk).Split(":")(0)) = Val(custprceset(Qty, Prow) & "") Then
                                    qfound = ijk
                                    llevs(ijk) = Val(custprceset(Qty, Prow) & "") & ":" & Format(retp, "0.00")
                                End If
                            Next
                            If qfound = -1 Then
                                If QtyPriceLevels > "" Then QtyPriceLevels = QtyPriceLevels & ","
                                QtyPriceLevels = QtyPriceLevels & Val(custprceset(Qty, Prow) & "") & ":" & Format(retp, "0.00")
                            Else
                                QtyPriceLevels = Join(llevs, ",")
                            End If
                        End If
                        ' The row counts only when the ordered quantity reaches its break or it
                        ' has no break above 1; later qualifying rows replace earlier ones.
                        If CQty >= Val(custprceset(Qty, Prow) & "") Or Val(custprceset(Qty, Prow) & "") <= 1 Then
                            TmpPrice = retp
                            CustomerRefPrice = ContPrice
                            ' CustomerDisc is set only for a positive Mupval, and only when the
                            ' level is A, starts with a digit, or PrntRetail is off.
                            If (CustPriceLvl = "A" Or Val(CustPriceLvl) > 0 Or Infoset("PrntRetail").Value = False) And Mupval > 0 Then CustomerDisc = Mupval
                        End If

                    End If
                End If
            End If
        Next Prow
        ' Zero means no in-date row for this customer gave a positive price that CQty qualifies
        ' for.
        Return TmpPrice
    End Function

End Class
