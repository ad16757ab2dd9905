Imports System.Data.OleDb
Imports System.Web.HttpServerUtility
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls.DataGrid
Imports System.Web.UI.WebControls
Imports System.Web.Util
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports ICSharpCode.SharpZipLib.Zip


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "LoadData"

    ''' <summary>
    ''' Prices every row of dtProduct for one customer, filling product details, CustomerPrice,
    ''' F8Price and PricingLevels in place, and returns the same table. Settings, the customer and
    ''' special prices come from the local database, or from getServerData when ServerIP is set.
    ''' Product is always read locally by Seek. Failure and an unknown customer are reported by a
    ''' TableName beginning with "!".
    ''' </summary>
    Function GetCustomerPricingDT(dtProduct As DataTable, DBLocation As String, CustCode As String, RebateYN As Boolean, PromoYN As Boolean, Optional F8Only As Boolean = False, Optional ServerIP As String = "", Optional showqtypriceYN As Boolean = False) As DataTable
        'DOESN"T UPDATE QTYPRICELVLS NOR MAXPRICELVL
        Dim dblp As New DAO.DBEngine
        Dim rs_prod As DAO.Recordset
        Dim SQL As String = ""
        ' The three settings queries run before the Try block. A failure here throws to the caller
        ' instead of producing a "!" table name.
        SQL = "Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info"
        Dim dtInfo As DataTable
        If ServerIP = "" Then
            dtInfo = GetPBSData(SQL, "Info", DBLocation).Tables(0)
        Else
            ' The remote request passes the function, SQL, location and database as query-string
            ' pairs, and the first table returned is used just like the local result.
            Dim url As String = "f=getpbsdatadx&sql=" & SQL & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            dtInfo = getServerData(ServerIP, url).Tables(0)
        End If

        SQL = "Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo"
        Dim dtPBSInfo As DataTable
        If ServerIP = "" Then
            dtPBSInfo = GetPBSData(SQL, "PBSInfo", DBLocation).Tables(0)
        Else
            Dim url As String = "f=getpbsdatadx&sql=" & SQL & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            dtPBSInfo = getServerData(ServerIP, url).Tables(0)
        End If

        SQL = "Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo"
        Dim dtBusInfo As DataTable
        If ServerIP = "" Then
            dtBusInfo = GetPBSData(SQL, "BusInfo", DBLocation).Tables(0)
        Else
            Dim url As String = "f=getpbsdatadx&sql=" & SQL & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
            dtBusInfo = getServerData(ServerIP, url).Tables(0)
        End If


        Dim PBSPwd As String = "DB_PASSWORD_PLACEHOLDER"
        Dim db As DAO.Database = Nothing
        Dim SaveDir As String = ""

        Try

            ' DBLocation is normalised as in GetProductPriceDS. A "./" prefix is resolved against
            ' the base directory, dotted names have every dot turned into a backslash, and an
            ' empty location defaults to c:\pbsvb.
            If Mid(DBLocation, 1, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' SaveDir holds the directory to restore on all three exits: customer not found,
            ' normal end and Catch.
            SaveDir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))

            ' PBS.Mdb is opened non-exclusive and read-only even when ServerIP is set, so Product
            ' lookups are always local.
            db = dblp.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & PBSPwd)
            rs_prod = db.OpenRecordset("Product")
            rs_prod.Index = "Part"

            Dim CustDT As DataTable


            ' Only Rows(0) of the customer result is used below. Apostrophes in the code are
            ' doubled to keep the literal intact.
            SQL = "Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'"
            Dim url As String
            'Load and Customer Data and set index
            If ServerIP = "" Then
                CustDT = GetPBSData(SQL, "Customer", DBLocation).Tables(0)
            Else
                url = "f=getpbsdatadx&sql=" & formValue(SQL) & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
                CustDT = getServerData(ServerIP, url).Tables(0)
            End If
            ' An unknown customer returns the input table unchanged apart from its TableName. None
            ' of the pricing columns have been added yet at this point.
            If CustDT.Rows.Count = 0 Then
                rs_prod.Close()
                db.Close()
                ChDir(SaveDir)
                If Mid(SaveDir, 2, 1) = ":" Then ChDrive(Mid(SaveDir, 1, 1))

                dtProduct.TableName = "! Customer not found"

                Return dtProduct
            End If

            Dim CellNum As Integer = 0
            'Add Columns If Needed
            If Not dtProduct.Columns.Contains("CustomerPrice") Then dtProduct.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("F8Price") Then dtProduct.Columns.Add("F8Price", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("F8Found") Then dtProduct.Columns.Add("F8Found", Type.GetType("System.Boolean"))
            If Not dtProduct.Columns.Contains("Price1") Then dtProduct.Columns.Add("Price1", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price1") Then dtProduct.Columns.Add("Price1", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price2") Then dtProduct.Columns.Add("Price2", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price3") Then dtProduct.Columns.Add("Price3", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price4") Then dtProduct.Columns.Add("Price4", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price5") Then dtProduct.Columns.Add("Price5", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("Price6") Then dtProduct.Columns.Add("Price6", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("AveCost") Then dtProduct.Columns.Add("AveCost", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("LastCost") Then dtProduct.Columns.Add("LastCost", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("CurrCost") Then dtProduct.Columns.Add("CurrCost", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("GrpCode") Then dtProduct.Columns.Add("GrpCode", Type.GetType("System.String"))
            If Not dtProduct.Columns.Contains("SubGroup") Then dtProduct.Columns.Add("SubGroup", Type.GetType("System.String"))
            If Not dtProduct.Columns.Contains("PriceLvl") Then dtProduct.Columns.Add("PriceLvl", Type.GetType("System.String"))
            If Not dtProduct.Columns.Contains("FixPrice") Then dtProduct.Columns.Add("FixPrice", Type.GetType("System.Boolean"))
            If Not dtProduct.Columns.Contains("PQty1") Then dtProduct.Columns.Add("PQty1", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("PQty2") Then dtProduct.Columns.Add("PQty2", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("PQty3") Then dtProduct.Columns.Add("PQty3", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("PQty4") Then dtProduct.Columns.Add("PQty4", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("PQty5") Then dtProduct.Columns.Add("PQty5", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("PQty6") Then dtProduct.Columns.Add("PQty6", Type.GetType("System.Double"))
            If Not dtProduct.Columns.Contains("F8PriceLevels") Then dtProduct.Columns.Add("F8PriceLevels", Type.GetType("System.String"))
            If Not dtProduct.Columns.Contains("PricingLevels") Then dtProduct.Columns.Add("PricingLevels", Type.GetType("System.String"))

            ' Promo columns and the promo pricing step exist only when PromoYN is True.
            If PromoYN = True Then
                If Not dtProduct.Columns.Contains("Promo1") Then dtProduct.Columns.Add("Promo1", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("Promo2") Then dtProduct.Columns.Add("Promo2", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("Promo3") Then dtProduct.Columns.Add("Promo3", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("Promo4") Then dtProduct.Columns.Add("Promo4", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("Promo5") Then dtProduct.Columns.Add("Promo5", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("Promo6") Then dtProduct.Columns.Add("Promo6", Type.GetType("System.Double"))
                If Not dtProduct.Columns.Contains("ProStDate") Then dtProduct.Columns.Add("ProStDate", Type.GetType("System.DateTime"))
                If Not dtProduct.Columns.Contains("ProFinDate") Then dtProduct.Columns.Add("ProFinDate", Type.GetType("System.DateTime"))
            End If

            'Get CustPrce Table - Get CUstPrce Table In order or strindex
            Dim SQL3 As String = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,Note FROM CustPrce "
            SQL3 = SQL3 & "WHERE (CustCode = '" & Replace(Trim(CustDT.Rows(0)("CustCode") & ""), "'", "''") & "'"
            If Trim(CustDT.Rows(0)("PriceAs") & "") > "" Then
                SQL3 = SQL3 & " or CustCode = '" & Replace(Trim(CustDT.Rows(0)("PriceAs") & ""), "'", "''") & "'"
            End If
            If Trim(CustDT.Rows(0)("PriceAs2") & "") > "" Then
                SQL3 = SQL3 & " or CustCode = '" & Replace(Trim(CustDT.Rows(0)("PriceAs2") & ""), "'", "''") & "'"
            End If
            SQL3 = SQL3 & ")"
            ' The rows reach SpecPriceArrayDR in this order: part, group, subgroup, then ascending
            ' quantity break.
            SQL3 = SQL3 & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"

            SQL = SQL3
            Dim dvCustPrce As DataView
            If ServerIP = "" Then
                dvCustPrce = GetPBSData(SQL, "CustPrce", DBLocation).Tables(0).DefaultView
            Else
                url = "f=getpbsdatadx&sql=" & formValue(SQL) & "&lcn=" & DBLocation & "&db=pbs.mdb&serverIP=&typData=true"
                dvCustPrce = getServerData(ServerIP, url).Tables(0).DefaultView
            End If

            Dim Price1, Ps1 As Double


            'Look up each line
            Dim F8Price As Double = 0

            ' Each row gets CustomerPrice, PricingLevels and F8Price written at the end of the
            ' pass, even when its part is not found.
            For i = 0 To dtProduct.Rows.Count - 1


                ' The Part value of the input row is looked up through the Product table's Part
                ' index.
                rs_prod.Seek("=", dtProduct.Rows(i)("Part"))
                    If rs_prod.NoMatch = False Then
                        'Grab Additional Fields from Product Table
                        CustomerDisc = ""
                        QtyPriceLevels = ""

                        ' Ratio is fixed at 1 here and passed unchanged to both CalcPriceDR and
                        ' SpecPriceArrayDR.
                        Dim Ratio As Single = 1
                        Price1 = 0
                        F8Price = 0

                        ' Values are written through DefaultView.Item(i) but read back through
                        ' Rows(i). The two address the same row only while the DefaultView has no
                        ' sort or filter applied.
                        Dim drv As DataRowView = dtProduct.DefaultView.Item(i)
                        drv("Price1") = Val(rs_prod.Fields("Price1").Value & "")
                        drv("Price2") = Val(rs_prod.Fields("Price2").Value & "")
                        drv("Price3") = Val(rs_prod.Fields("Price3").Value & "")
                        drv("Price4") = Val(rs_prod.Fields("Price4").Value & "")
                        drv("Price5") = Val(rs_prod.Fields("Price5").Value & "")
                        drv("Price6") = Val(rs_prod.Fields("Price6").Value & "")
                    drv("AveCost") = Val(rs_prod.Fields("AveCost").Value & "")
                    drv("LastCost") = Val(rs_prod.Fields("LastCost").Value & "")
                    drv("CurrCost") = Val(rs_prod.Fields("CurrCost").Value & "")
                        drv("GrpCode") = Trim(rs_prod.Fields("GrpCode").Value & "")
                        drv("SubGroup") = Trim(rs_prod.Fields("SubGroup").Value & "")
                        drv("FixPrice") = rs_prod.Fields("FixPrice").Value

                        ' The promo values and dates are copied into the row so the promo check
                        ' below reads them from dtProduct.
                        If PromoYN = True Then
                            drv("Promo1") = Val(rs_prod.Fields("Promo1").Value & "")
                            drv("Promo2") = Val(rs_prod.Fields("Promo2").Value & "")
                            drv("Promo3") = Val(rs_prod.Fields("Promo3").Value & "")
                            drv("Promo4") = Val(rs_prod.Fields("Promo4").Value & "")
                            drv("Promo5") = Val(rs_prod.Fields("Promo5").Value & "")
                            drv("Promo6") = Val(rs_prod.Fields("Promo6").Value & "")
                            drv("ProStDate") = rs_prod.Fields("ProStDate").Value
                            drv("ProFinDate") = rs_prod.Fields("ProFinDate").Value
                        End If

                        ' if price check then go through pricing rules
                        Price1 = Val(dtProduct.Rows(i)("Price1") & "")
                        Ps1 = CalcPriceDR(CustDT.Rows(0)("PriceLvl") & "", Price1, dtInfo, drv, CustDT, dtPBSInfo, dtBusInfo, Ratio)
                        If Not Ps1 = 0 Then Price1 = Ps1

                        ' The special-price step is skipped when the customer has no CustPrce
                        ' rows. A nonzero F8Price replaces the current price and is also stored in
                        ' its own column.
                        If dvCustPrce.Count > 0 Then
                            F8Price = SpecPriceArrayDR(CustDT.Rows(0)("PriceLvl") & "", Price1, dtInfo, drv, CustDT, dtPBSInfo, dtBusInfo, dvCustPrce, Ratio, dvCustPrce.Count)

                            If Not F8Price = 0 Then Price1 = F8Price
                        End If

                        ' Check if prom price exists and if < normal price then show it
                        If PromoYN = True Then
                            ' CustomerPLvl is read here but not set anywhere in this method. Its
                            ' first letter, upper-cased, selects the promo column.
                            Dim TodaysPriceLevel As String = UCase(Mid(CustomerPLvl, 1, 1))
                            Dim ProPrice As Double = 0


                            ' A promo applies only when the customer's NoPromo is off and both
                            ' promo dates on the row parse as dates.
                            If CustDT.Rows(0)("NoPromo") = False And IsDate(dtProduct.Rows(i)("ProstDate") & "") = True And IsDate(dtProduct.Rows(i)("ProFinDate") & "") = True Then
                                Dim ProStartDate As Date = dtProduct.Rows(i)("ProstDate")
                                Dim ProFinDate As Date = dtProduct.Rows(i)("ProFinDate")
                                ' Today comes from the first Info row's PbsDate, and the promo
                                ' range is inclusive at both ends.
                                Dim TodayPBSDate As Date = dtInfo.Rows(0)("PbsDate") & ""

                                If TodayPBSDate >= ProStartDate And TodayPBSDate <= ProFinDate Then
                                    ' The single letters G to K fall strictly between "F" and "L",
                                    ' so they use Promo1. Promo1 is also the default for any
                                    ' letter outside A to F.
                                    If TodaysPriceLevel > "F" And TodaysPriceLevel < "L" Then
                                        TodaysPriceLevel = "A"
                                    End If
                                    ProPrice = Val(dtProduct.Rows(i)("Promo1") & "")
                                    If TodaysPriceLevel = "A" Then ProPrice = Val(dtProduct.Rows(i)("Promo1") & "")
                                    If TodaysPriceLevel = "B" Then ProPrice = Val(dtProduct.Rows(i)("Promo2") & "")
                                    If TodaysPriceLevel = "C" Then ProPrice = Val(dtProduct.Rows(i)("Promo3") & "")
                                    If TodaysPriceLevel = "D" Then ProPrice = Val(dtProduct.Rows(i)("Promo4") & "")
                                    If TodaysPriceLevel = "E" Then ProPrice = Val(dtProduct.Rows(i)("Promo5") & "")
                                    If TodaysPriceLevel = "F" Then ProPrice = Val(dtProduct.Rows(i)("Promo6") & "")
                                End If
                                ' A promo is used only if positive and below the current price.
                                ' For example, 15.00 against a promo of 13.50 gives 13.50.
                                If ProPrice > 0 And ProPrice < Price1 Then
                                    Price1 = ProPrice
                                    CustomerDisc = ""
                                End If

                            End If
                        End If

                        ' The rebate applies only when RebateYN is set and the customer Rebate is
                        ' nonzero. PriceLvl is read from the input row, which this loop never
                        ' copies from Product, so it holds whatever the caller supplied, or ""
                        ' when empty.
                        If RebateYN = True And Val(CustDT.Rows(0)("Rebate") & "") <> 0 And Not Trim(dtProduct.Rows(i)("PriceLvl") & "") = "N" Then
                            ' For example, 19.99 with a rebate of 10 gives 17.991, and Rounding
                            ' with a 0.01 step gives 17.99.
                            Price1 = Price1 * (100 - Val(CustDT.Rows(0)("Rebate") & "")) / 100
                            Price1 = Rounding(Price1, 0.01)
                        End If

                    Else
                        ' An unknown part gets a price of 0, an F8Price of 0 and empty
                        ' PricingLevels rather than keeping values from the previous row.
                        Price1 = 0
                        F8Price = 0
                        QtyPriceLevels = ""
                    End If
                    ' PricingLevels receives the class-level QtyPriceLevels as it stands after
                    ' this row's pricing calls.
                    dtProduct.Rows(i)("CustomerPrice") = Price1
                    dtProduct.Rows(i)("PricingLevels") = QtyPriceLevels
                    dtProduct.Rows(i)("F8Price") = F8Price


            Next
            ' The normal path closes Product and the database, then restores the saved directory
            ' and drive.
            rs_prod.Close()
            db.Close()

            ChDir(SaveDir)
            If Mid(SaveDir, 2, 1) = ":" Then ChDrive(Mid(SaveDir, 1, 1))

            Return dtProduct
        Catch ex As Exception
            PBS.CloseAll(rs_prod, db)
            PBS.RestoreDirQuiet(SaveDir)
            Dim err As String = ex.Message
            dtProduct.TableName = "!" & Mid(err, 1, 200)
            Return dtProduct
        End Try

    End Function


#End Region


End Class
