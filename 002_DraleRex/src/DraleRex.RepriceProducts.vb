' Reprices product rows in an Access database through DAO in up to three passes, run in this order
' when their code argument is non-empty: group discounts, price-level discounts, then markup over
' cost. Each pass selects Product rows by its code, by "(ALL)" for every row, or by a single part.
' It seeks the matching rule row in the Group, PriceLvl or Markup table and recomputes Price1 to
' Price6. In bulk mode the rows are written back between EditRec and UpdateRec. With a part given,
' nothing is written and the computed prices come back as a "~_" and "~|" delimited string.
' OpenFilteredRecordset binds every filter value as a query parameter.
Imports System
Imports System.Math
Imports System.IO
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Reporting.WebForms
Imports Microsoft.Office.Interop
Imports System.Drawing.Printing
Imports GemBox.Spreadsheet
Imports M4USMS

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The non-zero price argument replaces the stored Price1 as the base for every pass, and a
    ''' positive cost replaces the derived cost in the markup pass. The return value is the last
    ''' result string built by any pass, "Success" if none was built, or "!" followed by the error
    ''' message.
    ''' </summary>
    Public Function repriceProducts(ByVal dbLocation As String, ByVal GrpCode As String, ByVal PLvlCode As String, ByVal markupCode As String, Optional ByVal part As String = "", Optional ByVal price As Double = 0, Optional ByVal cost As Double = 0) As String
        Try
            Dim db As DAO.DBEngine = New DAO.DBEngine
            Dim mydb As DAO.Database
            Dim rs As DAO.Recordset
            Dim stockSQL As String = "", results As String = ""
            Dim filterValue As String = Nothing
            'Connect db
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Microsoft.VisualBasic.Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Microsoft.VisualBasic.Mid(dbLocation, 3, Len(dbLocation) - 2)
                'backslashes in file path for VB
                dbLocation = dbLocation.Replace("/", "\")
            End If

            ' A bare name with no backslash is treated as a root-relative folder: "pbsvb" becomes
            ' "\pbsvb", while a dotted name such as "data.shop" has its dots turned into
            ' backslashes, giving "data\shop".
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                'append root path
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                'backslashes in file path for VB
                dbLocation = dbLocation.Replace(".", "\")
            End If
            ' An empty location falls back to the default folder.
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            ' A trailing backslash is ensured so the database file name can be appended directly.
            If Microsoft.VisualBasic.Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
            mydb = db.OpenDatabase(dbLocation & "\pbs.mdb")
            ' These working values are shared by all three passes and are reloaded from each row
            ' before use, so nothing carries over between products.
            Dim Pricing1Ex, PriDisc1Ex, PriDisc2Ex, PriDisc3Ex, PriDisc4Ex, PriDisc5Ex As Double
            Dim price2Ex, price3Ex, price4Ex, price5Ex, price6Ex, CurrCostEx, LastCostEx, AveCostEx As Double

            ' Group pass: derives Price2 to Price6 as percentage discounts off Price1 using the
            ' product's group row.
            If GrpCode > "" Then
                Dim tGroup As DAO.Recordset = mydb.OpenRecordset("Group")
                ' Seek works only with an index set, and Code is the single key used by the Seek
                ' below.
                tGroup.Index = "Code"
                stocksql = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost from Product"
                filterValue = Nothing
                ' A part filter takes precedence over the group code, and "(ALL)" adds no where
                ' clause, so every product is visited in part order.
                If part = "" Then
                    If GrpCode <> "(ALL)" Then
                        stocksql = stocksql & " where GrpCode = [pFilter]"
                        filterValue = GrpCode
                    End If
                    stocksql = stocksql & " Order by Part"
                Else
                    stocksql = stocksql & " where part = [pFilter]"
                    filterValue = part
                End If
                rs = OpenFilteredRecordset(mydb, stocksql, filterValue)

                ' An empty selection skips the loop, so no field is read from a recordset
                ' positioned past its end.
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Do Until rs.EOF                     'processing rs
                        Dim tGrpCode As String
                        ' In part mode the caller's group code is used instead of the row's own
                        ' GrpCode, so a part can be previewed under a different group.
                        If part > "" Then tGrpCode = Trim(GrpCode) Else tGrpCode = Trim(rs.Fields("GrpCode").Value & "")
                        If tGrpCode > "" Then
                            tGroup.Seek("=", tGrpCode)
                            If tGroup.NoMatch = False Then
                                ' A zero price argument means "use the stored Price1" as the
                                ' discount base.
                                If price = 0 Then
                                    Pricing1Ex = Val(rs.Fields("Price1").Value & "")
                                Else
                                    Pricing1Ex = price
                                End If
                                price2Ex = Val(rs.Fields("Price2").Value & "")
                                price3Ex = Val(rs.Fields("Price3").Value & "")
                                price4Ex = Val(rs.Fields("Price4").Value & "")
                                price5Ex = Val(rs.Fields("Price5").Value & "")
                                price6Ex = Val(rs.Fields("Price6").Value & "")
                                CurrCostEx = Val(rs.Fields("CurrCost").Value & "")
                                LastCostEx = Val(rs.Fields("LastCost").Value & "")

                                AveCostEx = Val(rs.Fields("AveCost").Value & "")
                                ' A discount only applies when it is above zero, otherwise the
                                ' stored price is kept. For example, Price1 100 with PriceDisc1 15
                                ' gives Price2 = 100 * 85 / 100 = 85.
                                If Val(tGroup.Fields("PriceDisc1").Value & "") > 0 Then price2Ex = Pricing1Ex * (100 - Val(tGroup.Fields("PriceDisc1").Value & "")) / 100
                                If Val(tGroup.Fields("PriceDisc2").Value & "") > 0 Then price3Ex = Pricing1Ex * (100 - Val(tGroup.Fields("PriceDisc2").Value & "")) / 100
                                If Val(tGroup.Fields("PriceDisc3").Value & "") > 0 Then price4Ex = Pricing1Ex * (100 - Val(tGroup.Fields("PriceDisc3").Value & "")) / 100
                                If Val(tGroup.Fields("PriceDisc4").Value & "") > 0 Then price5Ex = Pricing1Ex * (100 - Val(tGroup.Fields("PriceDisc4").Value & "")) / 100
                                If Val(tGroup.Fields("PriceDisc5").Value & "") > 0 Then price6Ex = Pricing1Ex * (100 - Val(tGroup.Fields("PriceDisc5").Value & "")) / 100

                                ' The preview string is a header row, the "~|" row separator, then
                                ' one data row. Str$ gives non-negative numbers a leading space,
                                ' and that space is all that separates the three prices inside
                                ' each "~_" field.
                                If part > "" Then
                                    results = "Part~_GrpCode~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6"
                                    results = results & "~|"
                                    results = results & "~_" & rs.Fields("Part").Value + "~_" + GrpCode
                                    results = results & "~_" & Str$(Pricing1Ex) & Str$(price2Ex) & Str$(price3Ex)
                                    results = results & "~_" & Str$(price4Ex) & Str$(price5Ex) & Str$(price6Ex)
                                    ' The preview stops at the first matching row, leaving it as
                                    ' the current record.
                                    Exit Do
                                Else
                                    ' Prices in this pass are stored exactly as computed, without
                                    ' the cent rounding used by the other two passes.
                                    EditRec(rs)
                                    rs.Fields("Price1").Value = Pricing1Ex
                                    rs.Fields("Price2").Value = price2Ex
                                    rs.Fields("Price3").Value = price3Ex
                                    rs.Fields("Price4").Value = price4Ex
                                    rs.Fields("Price5").Value = price5Ex
                                    rs.Fields("Price6").Value = price6Ex
                                    UpdateRec(rs)
                                End If
                            End If
                        End If
                        rs.MoveNext()                                   'next item of rs
                    Loop
                End If
                rs.Close()
                tGroup.Close()
            End If

            ' Price-level pass: recomputes Price2 to Price6 and CurrCost from Price1 using the
            ' discount rules of the product's price level.
            If PLvlCode > "" Then
                Dim tPLevel As DAO.Recordset
                Dim MultiPLvl As Boolean
                Dim PriceIncTax As Boolean
                Dim DateinPbsDate As Date
                Dim NoCostDecimal As Boolean
                Dim TaxPercent As Single
                Dim TaxRate As Single
                ' System settings are read from the first row of the joined Info, PbsInfo and
                ' BusInfo tables.
                rs = mydb.OpenRecordset("Select PbsDate,MultiPlvl,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                rs.MoveFirst()
                PriceIncTax = rs.Fields("GSTIncPrice").Value
                TaxPercent = Val(rs.Fields("TaxRateG").Value & "")
                MultiPLvl = rs.Fields("MultiPlvl").Value
                DateinPbsDate = rs.Fields("PbsDate").Value
                NoCostDecimal = rs.Fields("RoundPrice2").Value
                rs.Close()
                tPLevel = mydb.OpenRecordset("PriceLvl")
                ' With multiple price levels the table is keyed by supplier and level, matching
                ' the two-value Seek below. Otherwise it is keyed by level code alone.
                If MultiPLvl Then
                    tPLevel.Index = "SuppCode"
                Else
                    tPLevel.Index = "Code"
                End If
                stocksql = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                stocksql = stocksql & ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated from Product"
                filterValue = Nothing
                If part = "" Then
                    If PLvlCode <> "(ALL)" Then
                        stocksql = stocksql & " where PriceLvl = [pFilter]"
                        filterValue = PLvlCode
                    End If
                    stocksql = stocksql & " Order by Part"
                Else
                    stocksql = stocksql & " where part = [pFilter]"
                    filterValue = part
                End If
                rs = OpenFilteredRecordset(mydb, stocksql, filterValue)

                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Do Until rs.EOF
                        Dim tPLvlCode As String
                        ' As in the group pass, part mode uses the caller's level code in place of
                        ' the row's PriceLvl.
                        If part > "" Then tPLvlCode = Trim(PLvlCode) Else tPLvlCode = Trim(rs.Fields("PriceLvl").Value & "")
                        If tPLvlCode > "" Then
                            If MultiPLvl Then
                                tPLevel.Seek("=", Trim(rs.Fields("PrefSupp").Value & ""), tPLvlCode)
                            Else
                                tPLevel.Seek("=", tPLvlCode)
                            End If
                            If tPLevel.NoMatch = False Then
                                If price = 0 Then
                                    Pricing1Ex = Val(rs.Fields("Price1").Value & "")
                                Else
                                    Pricing1Ex = price
                                End If
                                price2Ex = Val(rs.Fields("Price2").Value & "")
                                price3Ex = Val(rs.Fields("Price3").Value & "")
                                price4Ex = Val(rs.Fields("Price4").Value & "")
                                price5Ex = Val(rs.Fields("Price5").Value & "")
                                price6Ex = Val(rs.Fields("Price6").Value & "")
                                CurrCostEx = Val(rs.Fields("CurrCost").Value & "")
                                LastCostEx = Val(rs.Fields("LastCost").Value & "")

                                AveCostEx = Val(rs.Fields("AveCost").Value & "")
                                TaxRate = 0
                                ' TaxRate here is a percentage, the stored TaxRateG, and it
                                ' applies only to tax code "G". Every other code passes 0 to
                                ' CalcTaxPrice.
                                If Trim(rs.Fields("TaxCode").Value & "") = "G" Then TaxRate = TaxPercent

                                ' Discount rules are passed to CalcTaxPrice as trimmed text. Any
                                ' non-blank value triggers a recompute, including "0", unlike the
                                ' numeric above-zero test in the group pass.
                                If Trim(tPLevel.Fields("PriceDisc1").Value & "") > "" Then price2Ex = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("PriceDisc1").Value & ""), TaxRate)
                                If Trim(tPLevel.Fields("PriceDisc2").Value & "") > "" Then price3Ex = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("PriceDisc2").Value & ""), TaxRate)
                                If Trim(tPLevel.Fields("PriceDisc3").Value & "") > "" Then price4Ex = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("PriceDisc3").Value & ""), TaxRate)
                                If Trim(tPLevel.Fields("PriceDisc4").Value & "") > "" Then price5Ex = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("PriceDisc4").Value & ""), TaxRate)
                                If Trim(tPLevel.Fields("PriceDisc5").Value & "") > "" Then price6Ex = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("PriceDisc5").Value & ""), TaxRate)

                                ' CurrCost is also derived from the Price1 base when the level
                                ' defines a CostDisc rule.
                                If Trim(tPLevel.Fields("CostDisc").Value & "") > "" Then CurrCostEx = CalcTaxPrice(Pricing1Ex, Trim(tPLevel.Fields("CostDisc").Value & ""), TaxRate)

                                If part > "" Then
                                    results = "Part~_PriceLvl~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                    results = results & "~|"
                                    results = results & "~_" & rs.Fields("Part").Value + "~_" + PLvlCode
                                    results = results & "~_" & Str$(Pricing1Ex) & Str$(price2Ex) & Str$(price3Ex)
                                    results = results & "~_" & Str$(price4Ex) & Str$(price5Ex) & Str$(price6Ex)
                                    results = results & "~_" & Str$(CurrCostEx)
                                    Exit Do
                                Else
                                    ' Prices are stored through Rounding with a 0.01 step, while
                                    ' CurrCost is stored as computed.
                                    EditRec(rs)
                                    rs.Fields("Price1").Value = Rounding(Pricing1Ex, 0.01)
                                    rs.Fields("Price2").Value = Rounding(price2Ex, 0.01)
                                    rs.Fields("Price3").Value = Rounding(price3Ex, 0.01)
                                    rs.Fields("Price4").Value = Rounding(price4Ex, 0.01)
                                    rs.Fields("Price5").Value = Rounding(price5Ex, 0.01)
                                    rs.Fields("Price6").Value = Rounding(price6Ex, 0.01)
                                    rs.Fields("CurrCost").Value = CurrCostEx
                                    UpdateRec(rs)
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    Loop

                End If
                'display the result of the 1st record (to get the price onscreen)
                If part > "" Then
                    ' In part mode this replaces any string built in the loop with one built from
                    ' the current row's stored fields, so this pass reports the prices as held in
                    ' the table.
                    results = "Part~PriceLvl~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6"
                    results = results & "~|"
                    results = results & "~_" & rs.Fields("Part").Value + "~_" + PLvlCode
                    results = results & "~_" & Str$(Val(rs.Fields("Price1").Value & "")) & Str$(Val(rs.Fields("Price2").Value & "")) & Str$(Val(rs.Fields("Price3").Value & ""))
                    results = results & "~_" & Str$(Val(rs.Fields("Price4").Value & "")) & Str$(Val(rs.Fields("Price5").Value & "")) & Str$(Val(rs.Fields("Price6").Value & ""))
                End If
                rs.Close()
                tpLevel.Close()
            End If

            ' Markup pass: builds prices up from a cost figure using the percentages and rounding
            ' rule of the product's Markup row.
            If markupCode > "" Then
                Dim tMarkup As DAO.Recordset = mydb.OpenRecordset("Markup")
                tMarkup.Index = "Code"
                Dim PriceIncTax As Boolean
                ' Unlike the previous pass, TaxRate here is a multiplier, with 1 meaning no tax
                ' added.
                Dim TaxPercent As Single = 0, TaxRate As Single = 1
                Dim sysDate As Date
                Dim markupNewCost As Double, markupinHigher As Double
                Dim MKOnCurrentCost As Boolean
                Dim NoCostDecimal As Boolean
                Dim MKHigherOnly As Boolean
                Dim MKRoundTo As String
                ' These settings decide which cost is marked up, whether Price1 may only rise, and
                ' whether Price2 is also rounded.
                rs = mydb.OpenRecordset("Select PbsDate,MarkupCurrentCost,MarkupHigherOnly,TaxRateG,GSTIncPrice,RoundPrice2 from Info,PbsInfo,BusInfo")
                rs.MoveFirst()
                PriceIncTax = rs.Fields("GSTIncPrice").Value
                TaxPercent = Val(rs.Fields("TaxRateG").Value & "")
                sysDate = rs.Fields("PbsDate").Value                ''9dec2014
                MKOnCurrentCost = rs.Fields("MarkupCurrentCost").Value
                MKHigherOnly = rs.Fields("MarkupHigherOnly").Value
                NoCostDecimal = rs.Fields("RoundPrice2").Value
                rs.Close()

                stocksql = "Select Part,GrpCode,PriceLvl, Markup, Price1,Price2,Price3,Price4,Price5,Price6,AveCost, LastCost,CurrCost"
                stocksql = stocksql & ",TaxCode,FixPrice,OldPrice1,OldPrice2,OldPrice3,OldPrice4,OldPrice5,OldPrice6,PriceUpdated from Product"
                filterValue = Nothing
                If part = "" Then
                    If markupCode <> "(ALL)" Then
                        stocksql = stocksql & " where Markup = [pFilter]"
                        filterValue = markupCode
                    End If
                    stocksql = stocksql & " Order by Part"
                Else
                    stocksql = stocksql & " where part = [pFilter]"
                    filterValue = part
                End If
                rs = OpenFilteredRecordset(mydb, stocksql, filterValue)

                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Do Until rs.EOF
                        Dim tmarkupCode As String
                        If part > "" Then tmarkupCode = Trim(markupCode) Else tmarkupCode = Trim(rs.Fields("Markup").Value & "")
                        If tmarkupCode > "" Then
                            ' The seek key is always the row's own Markup field; tmarkupCode only
                            ' decides whether a seek happens.
                            tMarkup.Seek("=", Trim(rs.Fields("Markup").Value & ""))
                            If tMarkup.NoMatch = False Then
                                If price = 0 Then
                                    Pricing1Ex = Val(rs.Fields("Price1").Value & "")
                                Else
                                    Pricing1Ex = price
                                End If
                                price2Ex = Val(rs.Fields("Price2").Value & "")
                                price3Ex = Val(rs.Fields("Price3").Value & "")
                                price4Ex = Val(rs.Fields("Price4").Value & "")
                                price5Ex = Val(rs.Fields("Price5").Value & "")
                                price6Ex = Val(rs.Fields("Price6").Value & "")
                                CurrCostEx = Val(rs.Fields("CurrCost").Value & "")
                                LastCostEx = Val(rs.Fields("LastCost").Value & "")
                                AveCostEx = Val(rs.Fields("AveCost").Value & "")
                                ' The cost base is the highest of LastCost, AveCost and CurrCost.
                                ' With last 8, average 9 and current 7 it is 9. MarkupCurrentCost
                                ' forces 7, and a positive cost argument overrides both.
                                markupNewCost = Val(rs.Fields("lastCost").Value & "")
                                If Val(rs.Fields("AveCost").Value & "") > markupNewCost Then markupNewCost = Val(rs.Fields("AveCost").Value & "")
                                If Val(rs.Fields("CurrCost").Value & "") > markupNewCost Then markupNewCost = Val(rs.Fields("CurrCost").Value & "")
                                If MKOnCurrentCost = True Then markupNewCost = Val(rs.Fields("CurrCost").Value & "")
                                If cost > 0 Then markupNewCost = cost
                                ' The tax multiplier applies only when stored prices include tax
                                ' and the product's tax code is "G". For example, TaxRateG 10
                                ' gives (100 + 10) / 100 = 1.1.
                                If PriceIncTax = True Then
                                    If Trim(rs.Fields("TaxCode").Value & "") = "G" Then TaxRate = (100 + TaxPercent) / 100 Else TaxRate = 1          '9dec2014
                                Else
                                    TaxRate = 1
                                End If
                                ' Fixed-price products skip the whole computation, so in bulk mode
                                ' they are not written, and in part mode they produce no preview.
                                If rs.Fields("FixPrice").Value = False Then                 '9dec2014
                                    ' Only percentages above zero replace a price. With cost 9,
                                    ' Pc1 50 and multiplier 1.1, Price1 = 9 * 150 / 100 * 1.1 =
                                    ' 14.85.
                                    If Val(tMarkup.Fields("Pc1").Value & "") > 0 Then Pricing1Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc1").Value & "")) / 100 * TaxRate
                                    If Val(tMarkup.Fields("Pc2").Value & "") > 0 Then price2Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc2").Value & "")) / 100 * TaxRate
                                    If Val(tMarkup.Fields("Pc3").Value & "") > 0 Then price3Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc3").Value & "")) / 100 * TaxRate
                                    If Val(tMarkup.Fields("Pc4").Value & "") > 0 Then price4Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc4").Value & "")) / 100 * TaxRate
                                    If Val(tMarkup.Fields("Pc5").Value & "") > 0 Then price5Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc5").Value & "")) / 100 * TaxRate
                                    If Val(tMarkup.Fields("Pc6").Value & "") > 0 Then price6Ex = markupNewCost * (100 + Val(tMarkup.Fields("Pc6").Value & "")) / 100 * TaxRate
                                    ' The Roundto rule is kept as text and interpreted by MURound.
                                    MKRoundTo = Trim(tMarkup.Fields("Roundto").Value & "")

                                    ' When MarkupHigherOnly is set, the rounded Price1 is taken
                                    ' only if it exceeds the stored Price1. If that test fails,
                                    ' Pricing1Ex keeps its unrounded computed value. Price2 gets
                                    ' the same rounding only when RoundPrice2 is set.
                                    If MKHigherOnly = False Or Val(rs.Fields("Price1").Value & "") < MURound(Pricing1Ex, MKRoundTo) Then
                                        Pricing1Ex = MURound(Pricing1Ex, MKRoundTo)
                                        If NoCostDecimal Then price2Ex = MURound(price2Ex, MKRoundTo)
                                    End If

                                    ' The preview returns computed prices and CurrCost before any
                                    ' cent rounding and ends the scan at the first matching row.
                                    If part > "" Then
                                        results = "Part~_Markup~_Price1~_Price2~_Price3~_Price4~_Price5~_Price6~_CurrCost"
                                        results = results & "~|"
                                        results = results & "~_" & rs.Fields("Part").Value + "~_" + markupCode
                                        results = results & "~_" & Str$(Pricing1Ex) & Str$(price2Ex) & Str$(price3Ex)
                                        results = results & "~_" & Str$(price4Ex) & Str$(price5Ex) & Str$(price6Ex)
                                        results = results & "~_" & Str$(CurrCostEx)
                                        Exit Do
                                    Else
                                        EditRec(rs)
                                        ' The current prices are saved into the OldPrice fields
                                        ' before being overwritten, so the change test below can
                                        ' compare against them.
                                        rs.Fields("oldPrice1").Value = Val(rs.Fields("price1").Value & "")
                                        rs.Fields("oldPrice2").Value = Val(rs.Fields("price2").Value & "")
                                        rs.Fields("oldPrice3").Value = Val(rs.Fields("price3").Value & "")
                                        rs.Fields("oldPrice4").Value = Val(rs.Fields("price4").Value & "")
                                        rs.Fields("oldPrice5").Value = Val(rs.Fields("price5").Value & "")
                                        rs.Fields("oldPrice6").Value = Val(rs.Fields("price6").Value & "")
                                        ' Prices are stored through Rounding with a 0.01 step.
                                        ' CurrCost is written back with the value read from the
                                        ' row, since this pass never changes it.
                                        rs.Fields("Price1").Value = Rounding(Pricing1Ex, 0.01)
                                        rs.Fields("Price2").Value = Rounding(price2Ex, 0.01)
                                        rs.Fields("Price3").Value = Rounding(price3Ex, 0.01)
                                        rs.Fields("Price4").Value = Rounding(price4Ex, 0.01)
                                        rs.Fields("Price5").Value = Rounding(price5Ex, 0.01)
                                        rs.Fields("Price6").Value = Rounding(price6Ex, 0.01)
                                        rs.Fields("CurrCost").Value = CurrCostEx
                                        ' The just-assigned Price1 is pushed up to a multiple of
                                        ' 0.05. For 14.86: (14.86 + 0.049) * 20 = 298.18, Int
                                        ' gives 298, and 298 / 20 = 14.90. An exact 14.85 stays at
                                        ' 14.85.
                                        markupinHigher = Int((Val(rs.Fields("price1").Value & "") + 0.049) * 20) / 20
                                        ' PriceUpdated is stamped with the system date only when
                                        ' that figure moved by at least 0.05 from the old Price1.
                                        ' Old 14.80 against 14.85 is stamped, while smaller
                                        ' changes leave the date alone.
                                        If Math.Abs(Val(markupinHigher) - (rs.Fields("oldPrice1").Value & "")) >= 0.05 Then rs.Fields("PriceUpdated").Value = sysDate
                                        UpdateRec(rs)
                                    End If
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                End If
                rs.Close()
                tMarkup.Close()
            End If

            ' The database is closed only on the normal path; the error handler returns the
            ' message without reaching this line.
            mydb.Close()
            If results > "" Then
                repriceProducts = results
            Else
                repriceProducts = "Success"
            End If
        Catch ex As Exception
            repriceProducts = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A filter value of Nothing opens the SQL exactly as given. Any other value is bound to the
    ''' [pFilter] placeholder, so codes or part numbers containing quotes never alter the SQL text.
    ''' </summary>
    Private Function OpenFilteredRecordset(ByVal mydb As DAO.Database, ByVal sqlText As String, ByVal filterValue As String) As DAO.Recordset
        If filterValue Is Nothing Then Return mydb.OpenRecordset(sqlText)
        ' An empty name makes a temporary QueryDef that is not saved in the database. The
        ' PARAMETERS clause declares pFilter as text of up to 255 characters.
        Dim qd As DAO.QueryDef = mydb.CreateQueryDef("", "PARAMETERS pFilter Text ( 255 ); " & sqlText)
        qd.Parameters.Item("pFilter").Value = filterValue
        Return qd.OpenRecordset()
    End Function

End Class
