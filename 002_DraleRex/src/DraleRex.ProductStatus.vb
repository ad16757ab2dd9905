Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.InteropServices
Imports GemBox.Spreadsheet
Imports System.IO

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "Peach Web Link"

    ''' <summary>
    ''' Receives an encoded batch of order lines, resolves each line's part through a chain of
    ''' lookups, and prices it for the given customer. Stock, picture and optional fields are
    ''' written back into the same positions of each line, and the whole batch is returned
    ''' re-encoded with the same separators.
    ''' </summary>
    Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean) As String

        ' A lock check that returns a result starting with "!" stops the call, and that result is
        ' returned to the caller unchanged.
        Dim sCheck As String = getLockStatus(DBLocation, "READ")
        If Mid(sCheck, 1, 1) = "!" Then Return sCheck

        Dim db As DAO.Database
        Dim dbO As DAO.Database

        ' These are positions within each "~_"-separated line.
        Dim FldKey As Object = 0
        Dim FldPart As Object = 1
        Dim FldPartSup As Object = 2
        Dim FldDesc As Object = 3
        Dim FldQty As Object = 4
        Dim FldLocated As Object = 5
        Dim FldCost As Object = 6
        Dim FldCRefPrice As Object = 7
        Dim FldCustomerDisc As Object = 8
        Dim FldNetPrice As Object = 9
        Dim FldAvail As Object = 10
        Dim FldInStkQty As Object = 11
        ' This reassignment moves the customer-discount slot from position 8 to position 12, so
        ' position 8 is never written.
        FldCustomerDisc = 12
        Dim FldPictureFile As Object = 13
        Dim FldFeatures As Object = 14
        Dim FldCategory As Object = 15
        Dim FldSuppOrdDate As Object = 16
        Dim FldPackSize As Object = 17
        Dim FldUnitSale As Object = 18

        Try

            Dim dbe As New DAO.DBEngine

            Dim rdf As DAO.Recordset
            Dim rst As DAO.Recordset
            Dim rstC As DAO.Recordset
            Dim rstPBS As DAO.Recordset
            Dim rstBusInfo As DAO.Recordset
            Dim rstCsgn As DAO.Recordset
            Dim rstCat As DAO.Recordset
            Dim rst3 As DAO.Recordset
            Dim rstCustPrce As DAO.Recordset

            Dim sWHArea As String = ""
            Dim WHToCsgn As Boolean

            Dim iCtr As Integer
            Dim dtCustLines As New DataTable
            Dim CustSql As String
            Dim dsCust As New DataSet

            ' The folder is normalised with the same rules as in GetProductSearchDX, except that
            ' here all dots are replaced in one step.
            If Left(DBLocation, 2) = "./" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2) : DBLocation = DBLocation.Replace("/", "\")

            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            db = dbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            dbO = dbe.OpenDatabase(DBLocation & "\PBO.Mdb", False, True, ";pwd=" & dbPwd)


            rst = db.OpenRecordset("Select * From Info")
            rstPBS = db.OpenRecordset("Select * From PBSInfo")
            rstBusInfo = db.OpenRecordset("Select * From BusInfo")
            ' Single quotes in the customer code are doubled so the code can sit inside the quoted
            ' SQL literal.
            rstC = db.OpenRecordset("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
            ' These tables are opened directly so that Seek can be used. Product starts on its
            ' Part index and may switch to BarCode, ProdAlt uses SupPart, ProdCsgn takes a part
            ' together with a warehouse, and Catalog uses Part.
            rdf = db.OpenRecordset("Product")
            rdf.Index = "Part"
            rst3 = db.OpenRecordset("ProdAlt")
            rst3.Index = "SupPart"
            rstCsgn = db.OpenRecordset("ProdCsgn")
            rstCsgn.Index = "Part"
            rstCat = db.OpenRecordset("Catalog")
            rstCat.Index = "Part"

            sWHArea = Trim(rst.Fields("CsgnWH").value & "")
            If Len(Trim(WHArea)) > 1 Then sWHArea = WHArea ' Set by Parameter
            WHToCsgn = Trim(rst.Fields("CsgnYN").value)

            ' An unknown customer closes every open recordset and both databases, then returns an
            ' error without processing any line.
            If rstC.RecordCount = 0 Then
                rst.Close()
                rstPBS.Close()
                rstBusInfo.Close()
                rstC.Close()
                rdf.Close()
                rst3.Close()
                rstCsgn.Close()
                rstCat.Close()
                db.Close()
                dbO.Close()
                Return "! Customer Not Found..."
            End If

            Dim FieldParams() As String
            Dim sPart As String
            Dim sSuppPart As String

            'Parse Info from Passed Field

            Dim Ctr As Integer

            ' The two-character separators are swapped for single placeholder characters so that
            ' String.Split can cut on them. "~~" is replaced first so that it is not read as part
            ' of "~_" or "~|".
            Dim Tabc As String = Chr(149)
            Dim Tild As String = Chr(151)
            Dim SepC As String = Chr(155)

            dx = dx.Replace("~~", Tabc)
            dx = dx.Replace("~_", Tild)
            dx = dx.Replace("~|", SepC)

            Dim Flds() As String
            Flds = dx.Split(SepC)

            ' Element 0 is the header, so processing starts at 1.
            For iCtr = 1 To Flds.GetUpperBound(0)
                'Break Down into fields After first
                FieldParams = Flds(iCtr).Split(Tild)

                ' Every line must have at least 14 fields, because matched lines always write up
                ' to the picture slot at index 13; a shorter line throws, and the whole batch then
                ' returns an error.
                sPart = FieldParams(FldPart)
                sSuppPart = FieldParams(FldPartSup)

                ' Because "Part" and "part" differ in case, this test comes out true whether the
                ' index is Part or BarCode, so every line starts its lookup on the Part index.
                If LCase(rdf.Index <> "part") Then rdf.Index = "Part"
                rdf.Seek("=", sPart)
                ' The lookups run in order, each only while no match has been found: part, then
                ' supplier part (swapping the two fields when it matches), then barcode, then
                ' ProdAlt by part, then ProdAlt by supplier part.
                If rdf.NoMatch And (Trim(LCase(sSuppPart)) <> Trim(LCase(sPart)) And Trim(sSuppPart) > "") Then
                    rdf.Seek("=", sSuppPart)
                    If Not rdf.NoMatch Then
                        FieldParams(FldPart) = sSuppPart
                        FieldParams(FldPartSup) = sPart
                        sPart = FieldParams(FldPart)
                    End If
                End If

                If rdf.NoMatch Then
                    ' The barcode lookup needs at least 10 characters and a numeric first three
                    ' characters; for example "5012345678901" qualifies, while "ABC1234567" does
                    ' not because Val("ABC") is 0.
                    If Len(Trim(sPart)) >= 10 And Val(Mid(sPart, 1, 3)) > 0 Then
                        rdf.Index = "BarCode"
                        rdf.Seek("=", sPart)
                        If Not rdf.NoMatch Then
                            FieldParams(FldPart) = rdf.Fields("Part").value & ""
                            FieldParams(FldPartSup) = sSuppPart
                            sPart = FieldParams(FldPart)
                        End If
                    End If
                End If

                If rdf.NoMatch Then
                    If Len(Trim(sPart)) > 3 Then
                        rst3.Seek("=", sPart)
                        If Not rst3.NoMatch Then
                            rdf.Seek("=", Trim(rst3.Fields("SuppProd").value & ""))
                            If Not rdf.NoMatch Then
                                FieldParams(FldPart) = rdf.Fields("Part").value & ""
                                FieldParams(FldPartSup) = Trim(rst3.Fields("SuppPart").value & "")
                                sPart = FieldParams(FldPart)
                            End If
                        End If
                    End If
                End If

                If rdf.NoMatch Then
                    If Len(Trim(sSuppPart)) > 3 Then
                        rst3.Seek("=", sSuppPart)
                        If Not rst3.NoMatch Then
                            rdf.Seek("=", Trim(rst3.Fields("SuppProd").value & ""))
                            If Not rdf.NoMatch Then
                                FieldParams(FldPart) = rdf.Fields("Part").value & ""
                                FieldParams(FldPartSup) = Trim(rst3.Fields("SuppPart").value & "")
                                sPart = FieldParams(FldPart)
                            End If
                        End If
                    End If
                End If

                ' An unresolved line keeps what the caller sent, except that its description is
                ' set to "Not Found" and its quantity to "X".
                If rdf.NoMatch Then
                    FieldParams(FldDesc) = "Not Found"
                    FieldParams(FldQty) = "X"
                Else
                    FieldParams(FldPart) = fnPad(rdf.Fields("Part").value & "")
                    FieldParams(FldDesc) = fnPad(rdf.Fields("Descr").value & "")
                    FieldParams(FldCRefPrice) = Format(Val(rdf.Fields("Price1").value & ""), "#####0.00")
                    FieldParams(FldCustomerDisc) = ""

                    Dim LastAct As Integer = Val(FieldParams(FldLocated))
                    ' CRefPrice, CustomerDisc and CustomerPLvl are not declared in this method.
                    ' CustomerDisc is cleared before pricing and written into the line once
                    ' pricing is done.
                    CRefPrice = Val(rdf.Fields("Price1").value & "")
                    Dim TempPrice As Double = Val(rdf.Fields("Price1").value & "")

                    CustomerDisc = ""
                    TempPrice = CalcPrice(rstC.Fields("PriceLvl").value & "", TempPrice, rst, rdf, rstC, rstPBS, rstBusInfo, LastAct)

                    ' The group key used to match CustPrce rows is the product's price level, its
                    ' preferred supplier, or its group code, depending on which switch is set in
                    ' Info or PBSInfo.
                    Dim PriceLevel As String
                    If rst.Fields("PriceLvl").value = True Then
                        PriceLevel = Trim(rdf.Fields("PriceLvl").value & "")
                    ElseIf rstPBS.Fields("PriceBySupplier").value = True Then
                        PriceLevel = Trim(rdf.Fields("PrefSupp").value & "")
                    Else
                        PriceLevel = Trim(rdf.Fields("GrpCode").value & "")
                    End If

                    ' Special prices are picked up for the customer or its PriceAs and PriceAs2
                    ' codes, matching either this part or the price group, giving a clause such as
                    ' WHERE ((CustCode='C1' or CustCode='C2') and (Part='X' or Group='G')).
                    CustSql = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate FROM CustPrce "
                    CustSql = CustSql & "WHERE ((CustCode = '" & Replace(Trim(rstC.Fields("Custcode").value & ""), "'", "''") & "'"
                    If Trim(rstC.Fields("PriceAs").value & "") > "" Then CustSql = CustSql & " or CustCode = '" & Replace(rstC.Fields("PriceAs").value & "", "'", "''") & "'"
                    If Trim(rstC.Fields("PriceAs2").value & "") > "" Then CustSql = CustSql & " or CustCode = '" & Replace(rstC.Fields("PriceAs2").value & "", "'", "''") & "'"
                    CustSql = CustSql & ")"

                    CustSql = CustSql & " and (Part = '" & Replace(Trim(rdf.Fields("Part").value & ""), "'", "''") & "'"
                    If PriceLevel > "" Then CustSql = CustSql & " or Group = '" & Replace(PriceLevel, "'", "''") & "'"
                    CustSql = CustSql & "))"
                    CustSql = CustSql & " ORDER BY  Part, [Group] ASC, SubGroup, QtyPrice ASC"
                    rstCustPrce = db.OpenRecordset(CustSql)

                    Dim CustLvl As String
                    Dim Bonus As Double
                    Dim ci As DirectoryInfo

                    ' The special-price rows are passed to SpecPriceArray as a GetRows array; a
                    ' non-zero result replaces the price and zero keeps it.
                    If rstCustPrce.RecordCount > 0 Then
                        rstCustPrce.MoveLast(0)
                        rstCustPrce.MoveFirst()
                        Ctr = rstCustPrce.RecordCount
                        Dim CustLine As Object = New Object
                        If Ctr > 0 Then
                            CustLine = rstCustPrce.GetRows(Ctr)
                            Dim Spot As Double = SpecPriceArray(rstC.Fields("PriceLvl").value & "", TempPrice, rst, rdf, rstC, rstPBS, rstBusInfo, CustLine, LastAct, Ctr)
                            If Spot <> 0 Then TempPrice = Spot
                        End If
                    End If
                    rstCustPrce.Close()

                    CustLvl = UCase(Mid(CustomerPLvl, 1, 1))

                    Bonus = 0
                    ' A promotion applies only for customers not flagged NoPromo and only when
                    ' both promotion dates are valid and Info.PbsDate falls inclusively between
                    ' them.
                    If rstC.Fields("NoPromo").value = False And IsDate(rdf.Fields("ProstDate").value & "") And IsDate(rdf.Fields("ProFinDate").value & "") Then
                        Dim Bstart As Date = rdf.Fields("ProstDate").value
                        Dim BEnd As Date = rdf.Fields("ProFinDate").value
                        Dim BTst As Date = rst.Fields("PbsDate").value & ""
                        If BTst >= Bstart And BTst <= BEnd Then
                            ' Levels G to K are treated as A. Bonus starts from Promo1, so levels
                            ' outside A to K, or a blank level, also take Promo1.
                            If CustLvl > "F" And (CustLvl < "L") Then CustLvl = "A"

                            Bonus = Val(rdf.Fields("Promo1").value & "")
                            If CustLvl = "A" Then Bonus = Val(rdf.Fields("Promo1").value & "")
                            If CustLvl = "B" Then Bonus = Val(rdf.Fields("Promo2").value & "")
                            If CustLvl = "C" Then Bonus = Val(rdf.Fields("Promo3").value & "")
                            If CustLvl = "D" Then Bonus = Val(rdf.Fields("Promo4").value & "")
                            If CustLvl = "E" Then Bonus = Val(rdf.Fields("Promo5").value & "")
                            If CustLvl = "F" Then Bonus = Val(rdf.Fields("Promo6").value & "")
                        End If
                        ' A promotion price wins only if it is positive and below the price
                        ' reached so far.
                        If Bonus > 0 And Bonus < TempPrice Then
                            TempPrice = Bonus
                            CustomerDisc = ""
                        End If
                    End If

                    ' The rebate is applied as a percentage off when requested and the product's
                    ' price level is not "N"; for example 100.00 with a rebate of 5 becomes 95.00.
                    If RebateYN And (Val(rstC.Fields("Rebate").value & "") <> 0 And Trim(rdf.Fields("PriceLvl").value & "") <> "N") Then
                        TempPrice = TempPrice * (100 - Val(rstC.Fields("Rebate").value & "")) / 100
                        TempPrice = Rounding(TempPrice, 0.01)
                    End If

                    ' The markup is applied only when a POLData folder exists and the product's
                    ' price level is "N" or "Y"; for example 50.00 with a markup of 10 becomes
                    ' 55.00.
                    If Val(rdf.Fields("Markup").value & "") <> 0 And (Trim(rdf.Fields("PriceLvl").value & "") = "N" Or Trim(rdf.Fields("PriceLvl").value & "") = "Y") Then
                        Dim di As New DirectoryInfo(DBLocation & "\POLData")
                        If di.Exists Then
                            TempPrice = TempPrice * (100 + Val(rdf.Fields("Markup").value & "")) / 100
                            TempPrice = Rounding(TempPrice, 0.01)
                        End If
                    End If

                    ' When a POLData folder exists, a customer on cycle 1 or 2 takes the matching
                    ' positive Future price, which replaces everything computed above.
                    If Val(rdf.Fields("Future1").value & "") > 0 Or Val(rdf.Fields("Future2").value & "") > 0 Then
                        Dim dl As New DirectoryInfo(DBLocation & "\POLData")
                        If dl.Exists Then
                            If Val(rstC.Fields("Cycle").value & "") = 1 And Val(rdf.Fields("Future1").value & "") > 0 Then TempPrice = Val(rdf.Fields("Future1").value & "")
                            If Val(rstC.Fields("Cycle").value & "") = 2 And Val(rdf.Fields("Future2").value & "") > 0 Then TempPrice = Val(rdf.Fields("Future2").value & "")
                        End If
                    End If

                    ' This step comes last, so any POLData price, including a Future price, is
                    ' raised by 4 percent; for example 55.00 becomes 57.20.
                    ci = New DirectoryInfo(DBLocation & "\POLData")
                    If ci.Exists Then
                        TempPrice = TempPrice * 104 / 100
                        TempPrice = Rounding(TempPrice, 0.01)
                    End If

                    FieldParams(FldNetPrice) = Format(TempPrice, "#####0.00")
                    ' The reference price is rewritten with CRefPrice as it stands after pricing.
                    FieldParams(FldCRefPrice) = Format(CRefPrice, "#####0.00")


                    FieldParams(FldQty) = Format(Val(rdf.Fields("InStkQty").value & ""), "#####0")
                    ' The available quantity also subtracts back orders; for example 20 − 5 − 3 −
                    ' 2 gives "10". It is written with CStr, not with Format.
                    FieldParams(FldInStkQty) = CStr(Val(rdf.Fields("InStkQty").value & "") - Val(rdf.Fields("CustOrdQty").value & "") - Val(rdf.Fields("JCOrdQty").value & "") - Val(rdf.Fields("BkOrdQty").value & ""))
                    FieldParams(FldCustomerDisc) = CustomerDisc

                    ' A warehouse named "ALL", in any case, keeps the product-wide totals; an
                    ' unmatched warehouse reports 0 for both quantities.
                    If WHToCsgn And sWHArea > "" And UCase(sWHArea) <> "ALL" Then
                        rstCsgn.Seek("=", rdf.Fields("Part").value & "", sWHArea)
                        If rstCsgn.NoMatch = False Then
                            FieldParams(FldQty) = CStr(Val(rstCsgn.Fields("Instkqty").value & ""))
                            FieldParams(FldInStkQty) = CStr(Val(rstCsgn.Fields("InStkQty").value & "") - Val(rstCsgn.Fields("CustOrdQty").value & "") - Val(rstCsgn.Fields("JCOrdQty").value & "") - Val(rstCsgn.Fields("BkOrdQty").value & ""))
                        Else
                            FieldParams(FldQty) = CStr(0)
                            FieldParams(FldInStkQty) = CStr(0)
                        End If
                    End If

                    FieldParams(FldPictureFile) = rdf.Fields("PictureFile").value & ""

                    ' A non-blank picture or features entry in Catalog overrides the product's
                    ' picture and fills the features slot.
                    rstCat.Seek("=", Trim(rdf.Fields("Part").value & ""))
                    If rstCat.NoMatch = False Then
                        If Trim(rstCat.Fields("PictureFile").value & "") > "" Then FieldParams(FldPictureFile) = rstCat.Fields("PictureFile").value & ""
                        If Trim(rstCat.Fields("Features").value & "") > "" Then FieldParams(FldFeatures) = rstCat.Fields("Features").value & ""
                    End If

                    ' The trailing fields are written only if the caller sent them: 17 or more
                    ' fields are needed for category and order date, and 19 or more for pack size
                    ' and unit sale.
                    If FieldParams.Length > FldSuppOrdDate Then
                        FieldParams(FldCategory) = Trim(rdf.Fields("Category").value & "")
                        FieldParams(FldSuppOrdDate) = Trim(rdf.Fields("SuppOrdDate").value & "")
                    End If

                    If FieldParams.Length > FldUnitSale Then
                        FieldParams(FldPackSize) = Trim(rdf.Fields("PackSize").value & "")
                        FieldParams(FldUnitSale) = Trim(rdf.Fields("UnitSale").value & "")
                    End If

                End If

                Flds(iCtr) = String.Join("~_", FieldParams)
            Next

            ' The header was never split or rejoined, so its placeholders are turned back into
            ' "~_" here.
            Flds(0) = Flds(0).Replace(Tild, "~_")

            dx = String.Join("~|", Flds)

            rst.Close()
            rstPBS.Close()
            rstBusInfo.Close()
            rstC.Close()
            rdf.Close()
            rst3.Close()
            rstCsgn.Close()
            rstCat.Close()
            db.Close()
            dbO.Close()

            Return dx


        Catch ex As Exception
            PBS.logError("Function:GetProductStatus dx=" & dx, ex.Message)
            ' Closing a database also closes the recordsets opened from it
            PBS.CloseAll(dbO, db)
            ' The error text starts with "! ", with a space after the mark.
            Return "! " & ex.Message

        End Try
    End Function

#End Region

End Class
