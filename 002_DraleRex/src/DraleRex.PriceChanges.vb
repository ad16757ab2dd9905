Imports System.Web.Services
Imports System.Security.Cryptography
Imports System.Web.Mail
Imports GemBox
Imports ICSharpCode
Imports System.IO.Compression


Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "Prices"

    '***************************************
    '* Update a price field of the selected records
    '***************************************
    <WebMethod(Description:="Update price change")>
    Public Function updatePercPriceChange(ByVal dbLocation As String, ByVal selectSQL As String, ByVal updateDX As String, ByVal paramDX As String) As String

#Disable Warning BC42016 ' Conversion from 'Double' to 'String' implied.
        ' Recomputes one price field on every record chosen by selectSQL in pbs.mdb. updateDX
        ' holds four "~_"-separated parts: target field, percent, source field and fixed value.
        ' paramDX is "~|"-separated, and its second part carries nine "~_"-separated option flags
        ' in a fixed order. The base price is either the fixed value or a percentage of the source
        ' field; tax adjustments and rounding follow, and the result is written to the target
        ' field.
        Dim pbsdata As New DAO.DBEngine
#Enable Warning BC42016 ' Conversion from 'Double' to 'String' implied.
        Dim ourdb As DAO.Database = Nothing
        Dim rsInfo As DAO.Recordset = Nothing
        Dim rsdata As DAO.Recordset = Nothing

        Try
            ' Single characters let the two-character separators "~_" and "~|" be split with
            ' String.Split.
            Dim delChar1 As String = Chr(151) '_
            Dim delChar2 As String = Chr(155) '>

            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

            ourdb = pbsdata.OpenDatabase(dbLocation & "\pbs.mdb")

            'taxrate
            rsInfo = ourdb.OpenRecordset("PbsInfo")
            Dim TaxRate As Single
            ' TaxRateG is read from the first PbsInfo row as a percentage, e.g. 10 for 10%. Null
            ' becomes "" and therefore 0.
            TaxRate = Val(rsInfo.Fields("TaxRateG").Value & "")

            rsInfo.Close()

            selectSQL = selectSQL.Replace("^", "&")     'A 7-26-12
            selectSQL = selectSQL.Replace("`", "<")     'A 7-26-12
            updateDX = updateDX.Replace("^", "&")     'A 7-26-12
            updateDX = updateDX.Replace("`", "<")     'A 7-26-12

            rsdata = ourdb.OpenRecordset(selectSQL)

            Dim updateArray() As String = updateDX.Replace("~_", delChar1).Split(delChar1)
            Dim updateCode As String = updateArray(0)
            Dim updatePerc As Double = Val(updateArray(1))    '{PRPriceChange18.Perc}
            Dim updateSelectedPrice As String = updateArray(2)     '{PRPriceChange18.WhichPrice}
            ' updateRound is a String holding Val's result, e.g. "2.5". The <> 0 test below
            ' converts it back to a number.
            Dim updateRound As String = Val(updateArray(3))     '{PRPriceChange18.Rounding}
            Dim updatePrice As Double = 0

            Dim [paramArray]() As String = paramDX.Replace("~|", delChar2).Split(delChar2)

            Dim pChangeOptions() As String = [paramArray](1).Replace("~_", delChar1).Split(delChar1)

            Dim rbSelectProduct As Integer = Val(pChangeOptions(0))
            Dim rbReCalculatePrice As Integer = Val(pChangeOptions(1))
            Dim includeLastCostTax As Integer = Val(pChangeOptions(2))
            Dim excludeLastCostTax As Integer = Val(pChangeOptions(3))
            Dim includeAveCostTax As Integer = Val(pChangeOptions(4))
            Dim excludeAveCostTax As Integer = Val(pChangeOptions(5))
            Dim includeTax As Integer = Val(pChangeOptions(6))
            Dim excludeTax As Integer = Val(pChangeOptions(7))
            Dim fourthDec As Double = Val(pChangeOptions(8))

            ' Field names are normalised: lowercased, spaces removed, and letter suffixes turned
            ' into digits. Example: "Price B" becomes "priceb" and then "price2", and
            ' "Current/FOB" becomes "currcost". The same mapping is repeated for the target field
            ' below.
            updateSelectedPrice = LCase(updateSelectedPrice).Replace(" ", "")
            updateSelectedPrice = updateSelectedPrice.Replace("pricea", "price1")
            updateSelectedPrice = updateSelectedPrice.Replace("priceb", "price2")
            updateSelectedPrice = updateSelectedPrice.Replace("pricec", "price3")
            updateSelectedPrice = updateSelectedPrice.Replace("priced", "price4")
            updateSelectedPrice = updateSelectedPrice.Replace("pricee", "price5")
            updateSelectedPrice = updateSelectedPrice.Replace("pricef", "price6")

            updateSelectedPrice = updateSelectedPrice.Replace("promoa", "promo1")
            updateSelectedPrice = updateSelectedPrice.Replace("promob", "promo2")
            updateSelectedPrice = updateSelectedPrice.Replace("promoc", "promo3")
            updateSelectedPrice = updateSelectedPrice.Replace("promod", "promo4")
            updateSelectedPrice = updateSelectedPrice.Replace("promoe", "promo5")
            updateSelectedPrice = updateSelectedPrice.Replace("promof", "promo6")

            updateSelectedPrice = updateSelectedPrice.Replace("futurea", "future1")
            updateSelectedPrice = updateSelectedPrice.Replace("futureb", "future2")
            updateSelectedPrice = updateSelectedPrice.Replace("futurec", "future3")
            updateSelectedPrice = updateSelectedPrice.Replace("futured", "future4")
            updateSelectedPrice = updateSelectedPrice.Replace("futuree", "future5")
            updateSelectedPrice = updateSelectedPrice.Replace("futuref", "future6")

            updateSelectedPrice = updateSelectedPrice.Replace("current/fob", "currcost")

            updateCode = LCase(updateCode).Replace(" ", "")
            updateCode = updateCode.Replace("pricea", "price1")
            updateCode = updateCode.Replace("priceb", "price2")
            updateCode = updateCode.Replace("pricec", "price3")
            updateCode = updateCode.Replace("priced", "price4")
            updateCode = updateCode.Replace("pricee", "price5")
            updateCode = updateCode.Replace("pricef", "price6")

            updateCode = updateCode.Replace("promoa", "promo1")
            updateCode = updateCode.Replace("promob", "promo2")
            updateCode = updateCode.Replace("promoc", "promo3")
            updateCode = updateCode.Replace("promod", "promo4")
            updateCode = updateCode.Replace("promoe", "promo5")
            updateCode = updateCode.Replace("promof", "promo6")

            updateCode = updateCode.Replace("futurea", "future1")
            updateCode = updateCode.Replace("futureb", "future2")
            updateCode = updateCode.Replace("futurec", "future3")
            updateCode = updateCode.Replace("futured", "future4")
            updateCode = updateCode.Replace("futuree", "future5")
            updateCode = updateCode.Replace("futuref", "future6")

            updateCode = updateCode.Replace("current/fob", "currcost")

            If rsdata.RecordCount > 0 Then
                rsdata.MoveFirst()
                Do While rsdata.EOF = False

                    ' A non-zero fixed value sets the price outright. Zero means a percentage of
                    ' the source field, e.g. price1 20.00 at 110 gives 22.00.
                    If updateRound <> 0 Then
                        updatePrice = updateRound
                    Else
                        updatePrice = Val(rsdata.Fields(updateSelectedPrice).Value & "") * (updatePerc / 100)
                    End If

                    Dim TaxRateSingle As Single
                    Dim lastCostTax As Double = 0
                    Dim aveCostTax As Double = 0

                    ' we use this only on change price per a tax rate of the item.
                    If UCase(rsdata.Fields("TaxCode").Value & "") = "G" Then
                        TaxRateSingle = TaxRate / 100
                    Else
                        TaxRateSingle = 0
                    End If

                    ' increase last cost with the TAX
                    If includeLastCostTax = 1 Then
                        lastCostTax = Val(rsdata.Fields("LastCost").Value & "") * TaxRateSingle
                    End If

                    ' increase ave cost with the TAX
                    If includeAveCostTax = 1 Then
                        lastCostTax = Val(rsdata.Fields("AveCost").Value & "") * TaxRateSingle
                    End If

                    ' increase price with the TAX
                    If includeTax = 1 Then
                        aveCostTax = updatePrice * TaxRateSingle
                    End If

                    ' don't increase last cost with the TAX
                    If excludeLastCostTax = 1 Then
                        ' The exclude options remove the tax share contained in a tax-inclusive
                        ' amount: 11.00 / 1.1 * 0.1 = 1.00, so the adjustment is -1.00.
                        lastCostTax = -(Val(rsdata.Fields("LastCost").Value & "") / (1 + TaxRateSingle) * TaxRateSingle)
                    End If

                    ' don't increase ave cost with the TAX
                    If excludeAveCostTax = 1 Then
                        lastCostTax = -(Val(rsdata.Fields("AveCost").Value & "") / (1 + TaxRateSingle) * TaxRateSingle)
                    End If

                    ' don't increase price with the TAX
                    If excludeTax = 1 Then
                        aveCostTax = -(updatePrice / (1 + TaxRateSingle) * TaxRateSingle)
                    End If

                    ' The ninth option picks the rounding: 0 or 0.01 goes to the cent via
                    ' Rounding, 0.05 or 5 uses Round5cUp, and 0.1 or 10 uses Round10cUp. The tax
                    ' adjustments are added only inside these calls, so any other value leaves the
                    ' base price unrounded and untaxed. Example: 22.00 + 2.20 in 5c mode gives
                    ' 24.20.
                    If fourthDec = 0 Or fourthDec = 0.01 Then updatePrice = Rounding(updatePrice + lastCostTax + aveCostTax, 0.01)
                    If fourthDec = 0.05 Or fourthDec = 5 Then updatePrice = Round5cUp(updatePrice + lastCostTax + aveCostTax)
                    If fourthDec = 0.1 Or fourthDec = 10 Then updatePrice = Round10cUp(updatePrice + lastCostTax + aveCostTax)

                    ' With the first option non-zero, records whose computed price is 0 are left
                    ' as they were; with 0, every selected record is written.
                    If rbSelectProduct = 0 Or updatePrice <> 0 Then
                        EditRec(rsdata)
                        rsdata.Fields(updateCode).Value = updatePrice
                        UpdateRec(rsdata)
                    End If
                    rsdata.MoveNext()
                Loop
            End If

            rsdata.Close()
            ourdb.Close()
            Return "Success"

        Catch myerror As Exception
            ' Closes whatever was opened before returning the error text.
            If Not IsNothing(rsdata) Then rsdata.Close()
            If Not IsNothing(rsInfo) Then rsInfo.Close()
            If Not IsNothing(ourdb) Then ourdb.Close()
            Return "!" & myerror.Message
        End Try

    End Function

    ''' <summary>
    ''' Sets fields on every record chosen by selectSQL. updateDX is a "~|"-separated list of
    ''' entries, each of the form "field~_mode~_value". A mode of "blank" stores Null; otherwise the
    ''' value is converted by DAO field type. Boolean fields go through PBS.fnTrue, types 4 to 7
    ''' (Long, Currency, Single, Double) through Val, and date, text or memo fields take the trimmed
    ''' text. Example: "Price1~_x~_12.5~|Desc~_blank~_" stores 12.5 and Null.
    ''' </summary>
    Public Function updateBulkChange(ByVal dbLocation As String, ByVal selectSQL As String, ByVal updateDX As String) As String
#Disable Warning BC42016 ' Conversion from 'Double' to 'String' implied.
        Dim pbsdata As New DAO.DBEngine
#Enable Warning BC42016 ' Conversion from 'Double' to 'String' implied.
        Dim ourdb As DAO.Database = Nothing
        Dim rsdata As DAO.Recordset = Nothing
        Try
            Dim delChar1 As String = Chr(151) '_
            Dim delChar2 As String = Chr(155) '>

            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

            ourdb = pbsdata.OpenDatabase(dbLocation & "\pbs.mdb")
            selectSQL = selectSQL.Replace("^", "&")     'A 7-26-12
            selectSQL = selectSQL.Replace("`", "<")     'A 7-26-12
            updateDX = updateDX.Replace("^", "&")     'A 7-26-12
            updateDX = updateDX.Replace("`", "<")     'A 7-26-12

            rsdata = ourdb.OpenRecordset(selectSQL)

            Dim q As Integer

            Dim updateArray() As String = updateDX.Replace("~|", delChar2).Split(delChar2)

            If rsdata.RecordCount > 0 Then

                rsdata.MoveFirst()

                Do While rsdata.EOF = False

                    For q = 0 To updateArray.Length - 1
                        Dim updateCode, updateSelectedValue, updateType As String

                        ' Entries with an empty field name are skipped. A non-empty entry needs
                        ' all three parts, otherwise indexing throws and "!" plus the message is
                        ' returned.
                        If Trim(updateArray(q).Replace("~_", delChar1).Split(delChar1)(0)) > "" Then
                            updateCode = Trim(updateArray(q).Replace("~_", delChar1).Split(delChar1)(0))
                            updateSelectedValue = Trim(updateArray(q).Replace("~_", delChar1).Split(delChar1)(1))
                            updateType = Trim(updateArray(q).Replace("~_", delChar1).Split(delChar1)(2))

                            ' Each entry makes its own Edit/Update pass, so one record is saved
                            ' once per entry.
                            EditRec(rsdata)
                            If LCase(updateSelectedValue) = "blank" Then
                                rsdata.Fields(updateCode).Value = System.DBNull.Value
                            Else
                                If rsdata.Fields(updateCode).Type = DAO.DataTypeEnum.dbBoolean Then rsdata.Fields(updateCode).Value = PBS.fnTrue(updateType)
                                If rsdata.Fields(updateCode).Type > 3 And rsdata.Fields(updateCode).Type < 8 Then rsdata.Fields(updateCode).Value = Val(updateType & "")
                                If rsdata.Fields(updateCode).Type = DAO.DataTypeEnum.dbDate Or rsdata.Fields(updateCode).Type = DAO.DataTypeEnum.dbText Or rsdata.Fields(updateCode).Type = DAO.DataTypeEnum.dbMemo Then rsdata.Fields(updateCode).Value = Trim(updateType)
                            End If

                            UpdateRec(rsdata)
                        End If
                    Next
                    rsdata.MoveNext()
                Loop
            End If
            rsdata.Close()
            ourdb.Close()
            Return "Success"

        Catch myerror As Exception
            If Not IsNothing(rsdata) Then rsdata.Close()
            If Not IsNothing(ourdb) Then ourdb.Close()
            Return "!" & myerror.Message
        End Try

    End Function

    '***************************************
    '* Round10cUp
    '***************************************
    Function Round10cUp(ByVal temp As Double)
        ' Scales to tenths, adds 0.99 and truncates, so nearly any fraction of a tenth rounds up.
        ' Example: 1.23 gives 12.3 + 0.99 = 13.29, truncated to 13, so 1.3; 1.20 stays 1.2. With
        ' no As clause the Double is returned as Object.
        Return (Int((temp * 10) + 0.99) / 10)
    End Function

    '***************************************
    '* Round5cUp
    '***************************************
    Function Round5cUp(ByVal temp As Double)
        ' Same scheme in twentieths. Example: 1.23 gives 24.6 + 0.99 = 25.59, truncated to 25, so
        ' 1.25; 1.25 stays 1.25.
        Return (Int((temp * 20) + 0.99) / 20)
    End Function

    '***************************************
    '* MURound from util.asp
    '* mode 1.2 => 9.95 -> 9.99
    '* mode 1.3 => 7.01 -> 7.50
    '***************************************
    <WebMethod(Description:="Given Price and Rounding Code [A,B,C], this will round price")>
    Function MURound(ByVal Price As Double, ByVal RC As String) As Double
        ' Keeps the whole dollars and replaces the cents according to the code: C gives .99, A
        ' gives .95, and B gives .50 or .90. Any other code rounds to a multiple of 5c. t1 and t2
        ' are Integers, so values assigned to them are rounded to whole numbers.
        Dim t1, t2 As Integer

        If RC = "C" Then
            t1 = Int(Price)
            t2 = 99
            Price = t1 + t2 / 100
        End If
        If RC = "B" Then
            t1 = Int(Price)
            ' Cents above 50 give .90, and 50 or below gives .50. Example: 7.60 becomes 7.90 and
            ' 7.30 becomes 7.50.
            t2 = (Price - Int(Price)) * 100
            If t2 > 50 Then
                t2 = 90
            Else
                t2 = 50
            End If
            Price = t1 + t2 / 100
        End If
        If RC = "A" Then
            t1 = Int(Price)
            t2 = Price - Int(Price)
            t2 = 95
            Price = t1 + t2 / 100
        End If

        ' A => 0.95 
        ' B => 0.50 or 0.90
        ' C => 0.99
        ' _ => 5c up
        If RC <> "A" And RC <> "B" And RC <> "C" Then
            ' Adding 0.049 before truncating in twentieths pushes most prices up to the next 5c.
            ' Example: 7.01 gives 7.059 * 20 = 141.18, truncated to 141, so 7.05; 7.00 gives
            ' 140.98, truncated to 140, so 7.00.
            Price = Int((Price + 0.049) * 20) / 20
        End If
        Return Price

    End Function


    ''' <summary>
    ''' Disc is a percentage read by Val, which stops at the trailing sign, so "10+" reads as 10. A
    ''' trailing "-" also removes tax and a "+" adds it. Example: price 100, Disc "10+", rate 10
    ''' gives 90, then 99. An empty Disc returns the price unchanged, and the result is narrowed to
    ''' Single.
    ''' </summary>
    Function CalcTaxPrice(ByVal Price As Double, ByVal Disc As String, ByVal Taxrate As Single) As Single
        ' given price and discount amount, this func calculate price after discount disc. is % value if it has %s

        CalcTaxPrice = Price
        If Trim(Disc) = "" Then
            CalcTaxPrice = Price
        Else
            Price = Price * (100 - Val(Disc)) / 100
            If Right(Trim(Disc), 1) = "-" Then Price = Price / ((100 + Taxrate) / 100)
            If Right(Trim(Disc), 1) = "+" Then Price = Price * ((100 + Taxrate) / 100)

            CalcTaxPrice = Price
        End If

    End Function


#End Region

#Region "Sync"

    '***********************************************
    '*  This function reads the records of a table
    '*  in a db on the server side in uid order and
    '*  returns a string with the uid of every
    '*  maxItems-th record, starting with 0 and
    '*  ending with the last uid, for example:
    '*
    '*  "0,9,14,50,99,100,200,300"
    '*  The , are important, used as break in the string.
    '*
    Public Function getuidarray(ByVal db As String, ByVal tableName As String, ByVal maxItems As Integer) As String
        Try
            Dim pbsdata As New DAO.DBEngine
            ' In DAO's OpenDatabase, the second argument True opens the file exclusively, the
            ' third False allows writes, and the connect string is empty.
            Dim ourdb As DAO.Database = pbsdata.OpenDatabase(db, True, False, "")
            Dim rsdata As DAO.Recordset = ourdb.OpenRecordset(tableName)
            ' Setting Index needs a table-type recordset on a table that has an index named "uid",
            ' so records are read in uid order.
            rsdata.Index = "uid"
            Dim myindex As String
            myindex = "0"
            Dim count As Double = 0
            Dim uidvalue As Double = 0
            ' Example: maxItems 3 with uids 5, 7, 9, 12, 15 gives "0,9,15". When the last record
            ' falls on a multiple, its uid appears twice, as with 5, 7, 9 giving "0,9,9". An empty
            ' table gives "0,0". With maxItems 0 the Double Mod yields NaN, so only 0 and the last
            ' uid are returned.
            If rsdata.RecordCount > 0 Then
                rsdata.MoveFirst()
                While Not rsdata.EOF
                    count += 1
                    ' Str puts a leading space before positive numbers; Trim removes it so the
                    ' list has no blanks after commas.
                    If count Mod maxItems = 0 Then myindex = myindex & "," & Trim(Str(rsdata.Fields("uid").Value))
                    uidvalue = rsdata.Fields("uid").Value
                    rsdata.MoveNext()
                End While
            End If
            ' The last uid seen is always appended, so the list ends with the highest uid even
            ' when the count is not a multiple of maxItems.
            myindex = myindex & "," & Trim(Str(uidvalue))
            rsdata.Close()
            ourdb.Close()
            Return myindex
        Catch ex As Exception
            Return "!getUIDArray:" & ex.Message
        End Try
    End Function

#End Region


End Class
