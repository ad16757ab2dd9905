' Works out a customer's special price for one stock item by scanning that customer's price rows
' in dvCustPrce against the item row dr and the settings tables. Each row that is in date and for
' this customer can apply a discount on a price level, a fixed price, or a part-specific discount
' or price. The matched rule gives a base price or cost markup, with tax added for cost-based
' levels. The last row that passes the quantity test sets the returned price, and side values go
' into CustomerPLvl, QtyPriceLevels, CustomerRefPrice and CustomerDisc.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Web.UI.WebControls.WebControl
Imports System.Security.Cryptography
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.Services
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Web.UI.Page
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.Caching
Imports System.Text.Encoding
Imports System.Net.Mail
Imports System.Dynamic
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "Customer Specific Prices / Discounts - Look Up Return Price - Added 27/05/2014"

    ''' <summary>
    ''' Returns 0 when no row applies, so callers can read zero as "no special price". The incoming
    ''' PriceLvl is ignored and recomputed below, and only the first cRows rows of dvCustPrce are
    ''' read.
    ''' </summary>
    Private Function getCustomerPriceArrayDR(CustomerCode As String, PriceLvl As String, _
                                            Cprice As Double, dtInfo As DataTable, dr As DataRowView, dtCustomer As DataTable, dtPBSInfo As DataTable, _
                                            dtBUSInfo As DataTable, dvCustPrce As DataView, CQty As Integer, cRows As Integer) As Double

        ' Column ordinals in dvCustPrce, read by position rather than by name, so the view's
        ' column order must match these numbers.
        Dim CCode As Integer = 0
        Dim PrcLvl As Integer = 1
        Dim PrcTempLvl As Integer = 2
        Dim PrcDiscLvl As Integer = 3
        Dim PrcCost As Integer = 4
        Dim PrcPartNumber As Integer = 5
        Dim PrcPartCost As Integer = 6
        Dim PrcUseQty As Integer = 7
        Dim PrcPrefSup As Integer = 8
        Dim PrcFrom As Integer = 9
        Dim PrcTo As Integer = 10

        Dim CostP As Double = 0
        Dim Price As Double = 0
        Dim stwatchGCSP As New Stopwatch
        stwatchGCSP.Start()
        Dim rowc As Integer
        Dim CustomerGroup As String
        Dim PriceCost As String = ""
        Dim PriceL As String
        Dim PriceDisc As Double
        Dim BasePrice As Double
        Dim Lvlx As String = ""
        Dim ToDate As Date
        Dim FromDate As Date

        ' Default level letter from the first character of the customer's PriceLVL; any matched
        ' rule overwrites it before it is used.
        PriceL = Mid(dtCustomer.Rows(0)("PriceLVL") & "", 1, 1)

        ' Chooses which item field the rule's level column is matched against: the item's own
        ' PriceLvl, its preferred supplier, or its group code, in that priority.
        If dtInfo.Rows(0)("PriceLvl") = True Then
            PriceLvl = Trim(dr("PriceLvl") & "")
        ElseIf dtPBSInfo.Rows(0)("PriceBySupplier") = True Then
            PriceLvl = Trim(dr("PrefSupp") & "")
        Else
            PriceLvl = Trim(dr("GrpCode") & "")
        End If

        CustomerGroup = Trim(dr("SubGroup") & "")

        BasePrice = 0
        Dim blnUpd As Boolean = False
        ' Reference date for rule validity, with day-level comparison through DateDiff.
        Dim MyPBSDate As Date = dtInfo.Rows(0)("pbsdate")
        Dim MyPartNo As String = Trim(dr("Part") & "")
        ' Price1 is the base that discount rules start from unless a level letter later selects
        ' another price column.
        Dim MyPartPrice As Double = Val(dr("Price1") & "")
        Dim CD As Boolean = False

        Price = 0

        ' State is reset per row, so each row is judged alone; a later qualifying row overwrites
        ' Price from an earlier one.
        For rowc = 0 To cRows - 1
            CostP = 0
            CD = False
            blnUpd = False
            BasePrice = 0
            PriceCost = ""

            ' A To date earlier than pbsdate marks the row expired; a blank or non-date To leaves
            ' it open-ended.
            If IsDate(dvCustPrce(rowc)(PrcTo)) Then
                ToDate = CDate(dvCustPrce(rowc)(PrcTo))
                If DateDiff("d", MyPBSDate, ToDate) < 0 Then blnUpd = True
            End If

            ' A From date after pbsdate means the rule has not started yet.
            If IsDate(dvCustPrce(rowc)(PrcFrom)) Then
                FromDate = CDate(dvCustPrce(rowc)(PrcFrom))
                If DateDiff("d", MyPBSDate, FromDate) > 0 Then blnUpd = True
            End If

            If blnUpd = False And Trim(dvCustPrce(rowc)(CCode) & "") = CustomerCode Then


                'Check CustomerPriceLvl (If Customer Price Level Entered 
                'Price Lvl Entered And Lvl Entered - Add It if Same As Row Lvl
                If Trim(dvCustPrce(rowc)(PrcLvl) & "") > "" And Trim(dvCustPrce(rowc)(PrcDiscLvl) & "") > "" And Trim(dvCustPrce(rowc)(PrcLvl) & "") = Trim(PriceLvl) Then
                    ' A blank subgroup on the rule applies to every customer group; otherwise it
                    ' must equal the item's SubGroup.
                    If Trim(dvCustPrce(rowc)(PrcTempLvl) & "") = "" Or Trim(dvCustPrce(rowc)(PrcTempLvl) & "") = Trim(CustomerGroup) Then
                        CD = True
                        BasePrice = MyPartPrice
                        PriceL = Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 1)
                        ' Discount code is a level letter plus percent, e.g. "B10" gives PriceL
                        ' "B" and 10%. If the first character is a nonzero digit, e.g. "15", the
                        ' whole code is the percent (15) and PriceL becomes "1", which selects no
                        ' price column.
                        PriceDisc = Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 2, 5))
                        If Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 1)) > 0 Then
                            PriceDisc = Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 5))
                        End If
                        PriceCost = PriceDisc
                        Lvlx = Trim(dvCustPrce(rowc)(PrcPrefSup) & "")

                        CustomerPLvl = Trim(dvCustPrce(rowc)(PrcDiscLvl))
                    End If
                End If


                'Price Lvl Entered With Price - Add It if Price Lower Than Current Price
                If Trim(dvCustPrce(rowc)(PrcLvl) & "") > "" And Val(dvCustPrce(rowc)(PrcCost) & "") > 0 And Trim(dvCustPrce(rowc)(PrcLvl) & "") = PriceLvl Then
                    ' A fixed level price replaces the current base only if none is set or it is
                    ' lower. Because the discount rule above sets BasePrice to Price1 first, a
                    ' fixed price on the same row must beat Price1.
                    If Trim(dvCustPrce(rowc)(PrcTempLvl) & "") = "" Or Trim(dvCustPrce(rowc)(PrcTempLvl) & "") = CustomerGroup Then
                        If BasePrice = 0 Or Val(dvCustPrce(rowc)(PrcCost) & "") < BasePrice Then
                            CD = True
                            BasePrice = Val(dvCustPrce(rowc)(PrcCost) & "")
                            PriceL = ""
                            PriceDisc = 0
                            PriceCost = 0
                            Lvlx = Trim(dvCustPrce(rowc)(PrcPrefSup) & "")
                        End If
                    End If
                End If

                'Part Number Entered on Price
                If Trim(dvCustPrce(rowc)(PrcPartNumber) & "") > "" And Trim(dvCustPrce(rowc)(PrcPartNumber) & "") = MyPartNo Then
                    If Trim(dvCustPrce(rowc)(PrcDiscLvl) & "") > "" Then
                        CD = True
                        BasePrice = MyPartPrice
                        PriceL = Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 1)
                        PriceDisc = Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 2, 5))
                        If Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 1)) > 0 Then
                            PriceDisc = Val(Mid(dvCustPrce(rowc)(PrcDiscLvl) & "", 1, 5))
                        End If

                        PriceCost = PriceDisc
                        CustomerPLvl = Trim(dvCustPrce(rowc)(PrcDiscLvl))
                    End If
                    'Price Entered
                    If Val(dvCustPrce(rowc)(PrcPartCost) & "") > 0 Then
                        CD = True
                        BasePrice = Val(dvCustPrce(rowc)(PrcPartCost) & "")
                        PriceL = ""
                        PriceDisc = 0
                        PriceCost = 0
                    End If

                    Lvlx = Trim(dvCustPrce(rowc)(PrcPrefSup) & "")
                End If

                If CD Then

                    ' Letters A to F swap the base for Price1 to Price6; e.g. "B10" with Price2 =
                    ' 50 gives 50 * 90 / 100 = 45 below.
                    If PriceL = "A" Then
                        BasePrice = Val(dr("Price1") & "")
                    End If

                    If PriceL = "B" Then
                        BasePrice = Val(dr("Price2") & "")
                    End If

                    If PriceL = "C" Then
                        BasePrice = Val(dr("Price3") & "")
                    End If

                    If PriceL = "D" Then
                        BasePrice = Val(dr("Price4") & "")
                    End If

                    If PriceL = "E" Then
                        BasePrice = Val(dr("Price5") & "")
                    End If

                    If PriceL = "F" Then
                        BasePrice = Val(dr("Price6") & "")
                    End If


                    ' With no discount (fixed prices set PriceDisc to 0) this leaves CostP equal
                    ' to BasePrice.
                    CostP = BasePrice * (100 - PriceDisc) / 100

                    PriceCost = PriceDisc

                    ' For cost-based letters the percent is a markup on cost, not a discount:
                    ' CurrCost 10 with "X20" gives 12.
                    If PriceL = "X" Then
                        ' Current cost is used when it is not below last cost, or when the
                        ' settings force current cost as the base.
                        If Val(dr("CurrCost") & "") >= Val(dr("LastCost") & "") Or dtPBSInfo.Rows(0)("CurrentCostAsBase") = True Then
                            CostP = Val(dr("CurrCost") & "") * (100 + PriceDisc) / 100
                        Else
                            CostP = Val(dr("LastCost") & "") * (100 + PriceDisc) / 100
                        End If

                        ' With BaseCost set, the markup uses current cost and is capped at Price4,
                        ' and Price4 is also used when the marked-up cost is 0.
                        If dtInfo.Rows(0)("BaseCost") = True Then
                            CostP = Val(dr("CurrCost") & "") * (100 + PriceDisc) / 100
                            If Val(dr("Price4") & "") < CostP Or CostP = 0 Then
                                CostP = Val(dr("Price4") & "")
                            End If
                            PriceCost = ""
                        End If
                    End If

                    If PriceL = "V" Then
                        CostP = (Val(dr("AveCost") & "")) * (100 + PriceDisc) / 100
                        PriceCost = ""
                    End If

                    If PriceL = "L" Or PriceL = "M" Then
                        CostP = Val(dr("LastCost") & "") * (100 + PriceDisc) / 100
                        PriceCost = ""
                    End If

                    If dtPBSInfo.Rows(0)("GSTIncPrice") = True Then
                        If Trim(UCase(dtCustomer.Rows(0)("GSTExempt"))) = False Then
                            ' Only cost-derived prices get tax added, and only when prices are
                            ' shown tax-inclusive and the customer's GSTExempt does not compare as
                            ' True.
                            If PriceL = "X" Or PriceL = "V" Or PriceL = "L" Or PriceL = "M" Then
                                Dim dTaxPC As Double = TaxPCDR(dr("TaxCode") & "", dtPBSInfo)
                                CostP = CostP * (100 + dTaxPC) / 100
                            End If
                        End If
                    End If

                    If CostP > 0 Then
                        ' Rules with a quantity break are recorded in QtyPriceLevels as
                        ' comma-separated "qty:price" pairs. An existing entry for the same
                        ' quantity gets the new price, e.g. "10:4.50" becomes "10:4.20"; otherwise
                        ' a new pair is appended.
                        If Val(dvCustPrce(rowc)(PrcUseQty) & "") >= 1 Then
                            Dim Ct As Integer = 0
                            Dim Ctx As Integer = -1
                            Dim QtyPriceArray() As String = QtyPriceLevels.Split(","c)
                            Dim uTo As Integer = QtyPriceArray.Length - 1
                            For Ct = 0 To uTo
                                If Val(QtyPriceArray(Ct).Split(":"c)(0)) = Val(dvCustPrce(rowc)(PrcUseQty) & "") Then
                                    Ctx = Ct
                                    QtyPriceArray(Ct) = Val(dvCustPrce(rowc)(PrcUseQty) & "") & ":" & Format(CostP, "0.00")
                                End If
                            Next
                            If Ctx = -1 Then
                                If QtyPriceLevels > "" Then QtyPriceLevels &= " , "
                                QtyPriceLevels &= Val(dvCustPrce(rowc)(PrcUseQty) & "") & ":" & Format(CostP, "0.00")
                            Else
                                QtyPriceLevels = Join(QtyPriceArray, ",")
                            End If
                        End If
                        ' A break row sets the price only once the ordered quantity reaches it.
                        ' Breaks of 1 or less always apply, so a 10-unit break with CQty 5 is
                        ' listed but not charged.
                        If CQty >= Val(dvCustPrce(rowc)(PrcUseQty) & "") Or Val(dvCustPrce(rowc)(PrcUseQty) & "") <= 1 Then

                            Price = CostP
                            CustomerRefPrice = Lvlx

                            ' The discount percent is kept for display only when it is positive
                            ' and the level is A, a numeric code, or retail printing is off.
                            If (PriceL = "A" Or Val(PriceL) > 0 Or dtInfo.Rows(0)("PrntRetail") = False) And PriceDisc > 0 Then CustomerDisc = PriceDisc
                        End If
                    End If

                End If


            End If

        Next

        Return Price
    End Function

#End Region

End Class
