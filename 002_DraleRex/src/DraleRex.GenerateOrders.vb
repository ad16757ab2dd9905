Option Strict Off
Imports System.Web.Services
Imports ICSharpCode.SharpZipLib.Zip
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports Microsoft.Reporting.WebForms
Imports M4USMS
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the next document number for a type code (IE, CN, TI, CO, QT, SO, RC, JC, JN): the
    ''' business prefix followed by the stored counter plus one. The counter is only read here and
    ''' nothing is written back.
    ''' </summary>
    Public Function NextNumberSeriesSQL(QOI As String, WHArea As String, DBLocation As String) As String
        Dim fldVal As Double
        Dim Info As New DataSet
        Dim BusInfo As New DataSet
        Dim CsgnArea As New DataSet
        Dim rstTmp As DataSet

        Info = PBS.getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info")
        BusInfo = PBS.getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CsgnLocalCosts from BusInfo")


        ' The prefix comes from the first BusInfo row and is trimmed. A null value becomes empty
        ' through the & "" concatenation.
        Dim sPrefix As String = Trim(PBS.getD("Select Prefix from BusInfo").Tables(0).Rows(0).Item("Prefix") & "")

        ' Per-area numbering applies only when an area is given and BusInfo.CsgnInvoiceNumbers is
        ' not False. Otherwise the shared counters in Info are used.
        If WHArea > "" And BusInfo.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") <> False Then
            ' Apostrophes are doubled so the area can sit inside a quoted SQL literal.
            Dim sArea As String = WHArea.Replace("'", "''")
            rstTmp = PBS.getD("Select * from CsgnArea where Area = '" & sArea & "'")
            ' If the area has no CsgnArea row the number is 0, so the result is the prefix
            ' followed by "0".
            If rstTmp.Tables(0).Rows.Count > 0 Then
                If QOI = "IE" Then fldVal = Val(PBS.getD("Select InvoiceNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("InvoiceNo")) + 1
                If QOI = "CN" Then fldVal = Val(PBS.getD("Select CreditNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("CreditNo")) + 1
                If QOI = "TI" Then fldVal = Val(PBS.getD("Select TransferNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("TransferNo")) + 1
                If QOI = "CO" Then fldVal = Val(PBS.getD("Select PackSlipNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("PackSlipNo")) + 1
                If QOI = "QT" Then fldVal = Val(PBS.getD("Select QuoteNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("QuoteNo")) + 1
                If QOI = "SO" Then fldVal = Val(PBS.getD("Select SuppOrdNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("SuppOrdNo")) + 1
                If QOI = "RC" Then fldVal = Val(PBS.getD("Select RFCNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("RFCNo")) + 1
                If QOI = "JC" Then fldVal = Val(PBS.getD("Select JobNo from CsgnArea where Area = '" & sArea & "'").Tables(0).Rows(0).Item("JobNo")) + 1
                ' Journal numbers come from Info even in the per-area branch.
                If QOI = "JN" Then fldVal = Val(PBS.getD("Select JrnlNo from Info").Tables(0).Rows(0).Item("JrnlNo")) + 1
            Else
                fldVal = 0
            End If

        Else
            ' A code matching none of these tests leaves fldVal at 0.
            If QOI = "IE" Then fldVal = Val(PBS.getD("Select InvoiceNo from Info").Tables(0).Rows(0).Item("InvoiceNo")) + 1
            If QOI = "CN" Then fldVal = Val(PBS.getD("Select CreditNo  from Info").Tables(0).Rows(0).Item("CreditNo")) + 1
            If QOI = "TI" Then fldVal = Val(PBS.getD("Select TransferNo from Info").Tables(0).Rows(0).Item("TransferNo")) + 1
            If QOI = "CO" Then fldVal = Val(PBS.getD("Select PackSlipNo from Info").Tables(0).Rows(0).Item("PackSlipNo")) + 1
            If QOI = "QT" Then fldVal = Val(PBS.getD("Select QuoteNo from Info").Tables(0).Rows(0).Item("QuoteNo")) + 1
            If QOI = "SO" Then fldVal = Val(PBS.getD("Select SuppOrdNo from Info").Tables(0).Rows(0).Item("SuppOrdNo")) + 1
            If QOI = "RC" Then fldVal = Val(PBS.getD("Select RFCNo from Info").Tables(0).Rows(0).Item("RFCNo")) + 1
            If QOI = "JC" Then fldVal = Val(PBS.getD("Select JobNo from Info").Tables(0).Rows(0).Item("JobNo")) + 1
            If QOI = "JN" Then fldVal = Val(PBS.getD("Select JrnlNo from Info").Tables(0).Rows(0).Item("JrnlNo")) + 1
        End If

        ' Str puts a leading space before non-negative numbers, which Trim removes. For example,
        ' prefix "AB" with a stored InvoiceNo of 1041 returns "AB1042".
        Return sPrefix & Trim(Str(fldVal))
    End Function

    ''' <summary>
    ''' Parses a supplier-order request and hands it to one generator chosen by GenerateType,
    ''' returning that generator's string. Any other type returns an empty string.
    ''' </summary>
    Public Function GenerateSupplierOrder(ByVal dxGenerate As String, WHArea As String, DBLocation As String) As String
        Dim sGenerateType As Double
        ' An empty request gets a default. The last of the three assignments replaces the earlier
        ' ones, so the default that takes effect is a GenerateType 3 request.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl~_IncludeTI~_DailyOrder~_StockOrder"
            dxGenerate = dxGenerate & "~|"
            dxGenerate = dxGenerate & "1. MinMax~_WHOSUP~_False~_True~_False"
            dxGenerate = "GenerateType~_SuppCode~_SecondarySupplier~_UpToMin~_UpToMax~_GrpCode~_ExcludeGrpCode~_SubGroup~_ExcludeSubGroup~_Category~_ExcludeCategory~_Location~_ToLocation~_ActiveOnly~_ExcludeZZ~_ConsolidateOrders~_AllCsgnAreas~_AdjustStock~_AdjustCO~_AdjustSO~_FromDate~_ToDate~_FromInvoice~_ToInvoice~_OnlyMinLvl~_IncludeTI~_DailyOrderType~_AdjustBO~_BelowEqualMinLvl~_AdjustNegStk~_Air~_Sea~|3. Replace/Forecast Sales~_13050~_false~_false~_false~_~_false~_~_false~_~_false~_~_~_false~_false~_false~_false~_false~_false~_false~_01/09/2013~_~_~_~_false~_false~_~_false~_false~_false~_false~_false"
        End If

        Dim sLockStatus As String
        sLockStatus = getLockStatus(DBLocation, "READ")
        ' A lock status starting "!" is returned as is, before any parsing or generating.
        If Mid(sLockStatus, 1, 1) = "!" Then
            Return sLockStatus
        End If

        Dim aGenerate() As String
        ' Each two-character delimiter is swapped for a one-character placeholder so Split can cut
        ' on a single character. Replacing "~~" first means a run such as "~~_" is read as the
        ' "~~" pair followed by "_", not as "~" plus a field break.
        Dim ReplaceString1 As String = Chr(149)
        Dim ReplaceString2 As String = Chr(151)
        Dim ReplaceString3 As String = Chr(155)

        dxGenerate = dxGenerate.Replace("~~", ReplaceString1)
        dxGenerate = dxGenerate.Replace("~_", ReplaceString2)
        dxGenerate = dxGenerate.Replace("~|", ReplaceString3)
        ' After the split, element 0 holds the field names and element 1 the values. Options are
        ' read through PBS.getO with row 1 and the field name.
        aGenerate = dxGenerate.Split(ReplaceString3)

        Dim sResult As String = ""
        ' GenerateType holds text such as "3. Replace/Forecast Sales" and is compared as a number
        ' through PBS.fnVal. Types 1 and 2 share one generator, using the SQL version when
        ' PBS.SQLConnectionString is set and the DAO version otherwise.
        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 1 Or PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 2 Then
            If PBS.SQLConnectionString > "" Then
                sResult = GenerateMinMaxOrderSQL(aGenerate, WHArea, DBLocation)
            Else
                sResult = GenerateMinMaxOrder(aGenerate, WHArea, DBLocation)
            End If

        End If
        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 3 Then sResult = GenerateReplaceSales(aGenerate, WHArea, DBLocation)
        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 4 Then sResult = GenerateFillOrders(aGenerate, WHArea, DBLocation)
        Return sResult

    End Function
    ''' <summary>
    ''' Lists parts to move from one consignment area to another. It returns a header plus up to 999
    ''' rows of part, description, stock in each area and quantity to send, with fields joined by
    ''' "~_" and rows by "~|", or "!" plus the message on failure. Type 1 tops up a destination
    ''' below its minimum, type 2 a destination below its maximum, and type 3 sends source stock
    ''' above the source maximum.
    ''' </summary>
    Public Function GenerateBranchTransfer(ByVal dxGenerate As String, ByVal fromArea As String, ByVal toArea As String, ByVal DBLocation As String) As String
        Dim sGenerateType As Double
        ' An empty request defaults to a type 1 request.
        If dxGenerate = "" Then
            dxGenerate = "GenerateType~_PrefSupp~_PrefSupp2~_GrpCode~_SubGroup~_Category~_UpToMin~_UpToMax~_BelowEqualMinLvl~_StockedOnly~_ActiveOnly"
            dxGenerate = dxGenerate & "~|"
            dxGenerate = dxGenerate & "1. Below Min Level~_WHOSUP~_~_16~_~_~_false~_true~_false~_false~_false"

        End If
        Dim sLockStatus As String
        sLockStatus = getLockStatus(DBLocation, "READ")
        If Mid(sLockStatus, 1, 1) = "!" Then
            Return sLockStatus
        End If

        Dim aGenerate() As String
        Dim ReplaceString1 As String = Chr(149)
        Dim ReplaceString2 As String = Chr(151)
        Dim ReplaceString3 As String = Chr(155)
        ' Same delimiter handling as GenerateSupplierOrder: field names end up in element 0 and
        ' values in element 1.
        dxGenerate = dxGenerate.Replace("~~", ReplaceString1)
        dxGenerate = dxGenerate.Replace("~_", ReplaceString2)
        dxGenerate = dxGenerate.Replace("~|", ReplaceString3)
        aGenerate = dxGenerate.Split(ReplaceString3)


        Dim objDBEngine As New DAO.DBEngine
        Dim objRS As DAO.Recordset
        Dim objRSInfo As DAO.Recordset
        Dim objRSProdCsgn As DAO.Recordset

        Dim objDoc As Object
        Dim objDocTable As Object
        Dim strFile As String
        Dim iRow As Integer
        Dim strPicsPath As String

        Dim sResult As String = ""
        Dim sCurPath As String = CurDir()
        Dim objDB As DAO.Database = Nothing
        Try
            strPicsPath = AppDomain.CurrentDomain.BaseDirectory & "pics\"

            ' "." means the application folder itself. Other forms follow the same "./" and
            ' dotted-name rules as getGIPricesDX, and a trailing backslash is then ensured.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' The working directory and drive are switched to the database folder. sCurPath keeps
            ' the original so both the success path and the error path can switch back.
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            Dim objRSPBSInfo As DAO.Recordset
            Dim objRSBusInfo As DAO.Recordset
            ' The database is opened non-exclusive and read-only.
            objDB = objDBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            objRSInfo = objDB.OpenRecordset("Info")
            objRSPBSInfo = objDB.OpenRecordset("PBSInfo")
            objRSBusInfo = objDB.OpenRecordset("BusInfo")
            objRSProdCsgn = objDB.OpenRecordset("ProdCsgn")

            ' The Part index is sought with two keys, part and area, so each seek lands on one
            ' part's stock row in one area.
            objRSProdCsgn.Index = "Part"

            ' The array has room for the header and 1000 rows. The loop stops at 999 data rows,
            ' and the array is trimmed to the used rows before joining.
            Dim sToDataset(1000)
            Dim sResultRow(6)
            sResultRow(0) = "recordcount"

            sResultRow(1) = "part"
            sResultRow(2) = "description"
            sResultRow(3) = "fromareaqty"
            sResultRow(4) = "toareaqty"
            sResultRow(5) = "orderqty"
            sToDataset(0) = String.Join("~_", sResultRow)
            Dim sSQL As String = ""
            ' Each non-blank filter adds an equality test with apostrophes doubled for the SQL
            ' literal. ActiveOnly adds a test on the active flag, and rows come back in part
            ' order.
            sSQL = "Select * from Product where Part  >'.'"

            If Trim(PBS.getO(aGenerate, 1, "PrefSupp")) > "" Then
                sSQL = sSQL & " and PrefSupp = '" & Trim(PBS.getO(aGenerate, 1, "PrefSupp")).Replace("'", "''") & "'"

            End If

            If Trim(PBS.getO(aGenerate, 1, "PrefSupp2")) > "" Then
                sSQL = sSQL & " and PrefSupp2 = '" & Trim(PBS.getO(aGenerate, 1, "PrefSupp2")).Replace("'", "''") & "'"
            End If

            If Trim(PBS.getO(aGenerate, 1, "GrpCode")) > "" Then
                sSQL = sSQL & " and GrpCode = '" & Trim(PBS.getO(aGenerate, 1, "GrpCode")).Replace("'", "''") & "'"
            End If

            If Trim(PBS.getO(aGenerate, 1, "SubGroup")) > "" Then
                sSQL = sSQL & " and SubGroup = '" & Trim(PBS.getO(aGenerate, 1, "SubGroup")).Replace("'", "''") & "'"
            End If

            If Trim(PBS.getO(aGenerate, 1, "Category")) > "" Then
                sSQL = sSQL & " and Category = '" & Trim(PBS.getO(aGenerate, 1, "Category")).Replace("'", "''") & "'"
            End If

            If PBS.fnTrue(PBS.getO(aGenerate, 1, "ActiveOnly")) Then
                sSQL = sSQL & " and active = true  "
            End If

            sSQL = sSQL & " Order by Part"
            objRS = objDB.OpenRecordset(sSQL)

            Dim iFromQty As Double = 0
            Dim iMinLvlQty As Double = 0
            Dim iMaxLvlQty As Double = 0
            Dim iCusOrdQty As Double = 0
            Dim iBkOrdQty As Double = 0
            Dim iSupOrdQty As Double = 0
            Dim iToQty As Double = 0
            Dim iToMinLvlQty As Double = 0
            Dim iToMaxLvlQty As Double = 0
            Dim iToCusOrdQty As Double = 0
            Dim iToBkOrdQty As Double = 0
            Dim iToSupOrdQty As Double = 0
            Dim iQty As Double = 0
            Dim iCount As Integer = 0
            Dim sw As New Stopwatch()
            sw.Start()

            ' DAO RecordCount counts only the rows visited so far, so it is read again after
            ' MoveLast to put the full total in the header. MoveFirst then rewinds for the loop.
            ' On an empty set the header keeps 0 and no rows follow.
            sResultRow(0) = objRS.RecordCount
            sToDataset(0) = String.Join("~_", sResultRow)
            If objRS.RecordCount > 0 Then
                objRS.MoveLast()
                sResultRow(0) = objRS.RecordCount
                sToDataset(0) = String.Join("~_", sResultRow)
                objRS.MoveFirst()
                Dim bInclude As Boolean = False
                Do Until objRS.EOF
                    bInclude = True
                    iQty = 0
                    ' A part is skipped unless it has a ProdCsgn row in both the source and the
                    ' destination area. Negative stock in either area is counted as 0.
                    objRSProdCsgn.Seek("=", Trim(objRS.Fields("Part").Value & ""), fromArea)
                    If objRSProdCsgn.NoMatch = False Then '  FROM CSGN
                        iFromQty = Val(objRSProdCsgn.Fields("InStkQty").Value & "")
                        iMinLvlQty = Val(objRSProdCsgn.Fields("MinLvlQty").Value & "")
                        iMaxLvlQty = Val(objRSProdCsgn.Fields("MaxLvlQty").Value & "")
                        iCusOrdQty = Val(objRSProdCsgn.Fields("CustOrdQty").Value & "") + Val(objRSProdCsgn.Fields("JCOrdQty").Value & "")
                        iBkOrdQty = Val(objRSProdCsgn.Fields("BkOrdQty").Value & "")
                        iSupOrdQty = Val(objRSProdCsgn.Fields("SuppOrdQty").Value & "")
                        If iFromQty < 0 Then iFromQty = 0
                    Else
                        bInclude = False
                    End If
                    objRSProdCsgn.Seek("=", Trim(objRS.Fields("Part").Value & ""), toArea)
                    If objRSProdCsgn.NoMatch = False Then
                        iToQty = Val(objRSProdCsgn.Fields("InStkQty").Value & "")
                        iToMinLvlQty = Val(objRSProdCsgn.Fields("MinLvlQty").Value & "")
                        iToMaxLvlQty = Val(objRSProdCsgn.Fields("MaxLvlQty").Value & "")
                        iToCusOrdQty = Val(objRSProdCsgn.Fields("CustOrdQty").Value & "") + Val(objRSProdCsgn.Fields("JCOrdQty").Value & "")
                        iToBkOrdQty = Val(objRSProdCsgn.Fields("BkOrdQty").Value & "")
                        iToSupOrdQty = Val(objRSProdCsgn.Fields("SuppOrdQty").Value & "")
                        If iToQty < 0 Then iToQty = 0
                    Else
                        bInclude = False
                    End If
                    If bInclude Then
                        Dim fOffset As Single = 0
                        ' With ROBelow set, the minimum test becomes at-or-below. For example, a
                        ' minimum of 5 with destination stock of 5 gives 5 < 6, so the part
                        ' qualifies.
                        If objRSInfo.Fields("ROBelow").Value = True Then fOffset = 1 Else fOffset = 0
                        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 1 Then
                            If iToMinLvlQty > 0 And (iToQty < (iToMinLvlQty + fOffset)) Then ' BELOW MIN
                                ' UpToMax is tested after UpToMin, so when both are set the
                                ' fill-to-maximum quantity wins: a maximum of 12 with stock of 5
                                ' gives 7. StockedOnly then caps the quantity at the source stock,
                                ' so a source holding 4 sends 4.
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "UpToMin")) Then iQty = iToMinLvlQty - iToQty
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "UpToMax")) Then iQty = iToMaxLvlQty - iToQty
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "StockedOnly")) Then
                                    If iFromQty < iQty Then iQty = iFromQty
                                End If
                            End If

                        End If

                        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 2 Then 'MIN MAX BOX
                            ' Type 2 triggers on any destination stock below a positive maximum,
                            ' then applies the same fill and cap rules.
                            If iToMaxLvlQty > 0 And (iToQty < iToMaxLvlQty) Then 'BELOW MAX
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "UpToMin")) Then iQty = iToMinLvlQty - iToQty
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "UpToMax")) Then iQty = iToMaxLvlQty - iToQty
                                If PBS.fnTrue(PBS.getO(aGenerate, 1, "StockedOnly")) Then
                                    If iFromQty < iQty Then iQty = iFromQty
                                End If
                            End If
                        End If
                        If PBS.fnVal(PBS.getO(aGenerate, 1, "GenerateType")) = 3 Then
                            ' Type 3 looks at the source area instead and sends the stock above
                            ' its own positive maximum. For example, 20 held against a maximum of
                            ' 15 gives 5.
                            If iMaxLvlQty > 0 And (iFromQty > iMaxLvlQty) Then
                                iQty = iFromQty - iMaxLvlQty

                            End If
                        End If
                        ' Only positive quantities produce a row, so a fill target at or below
                        ' current stock adds nothing.
                        If iQty > 0 Then


                            ' The cap is checked before the count is incremented, so rows fill
                            ' indexes 1 to 999 at most.
                            If iCount >= 999 Then Exit Do
                            iCount = iCount + 1
                            sResultRow(0) = iCount
                            sResultRow(1) = Trim(objRS.Fields("Part").Value & "")
                            sResultRow(2) = Trim(objRS.Fields("Descr").Value & "")
                            ' Quantities are formatted as whole numbers with no thousands
                            ' separator.
                            sResultRow(3) = Format(iFromQty, "#####0")
                            sResultRow(4) = Format(iToQty, "#####0")
                            sResultRow(5) = Format(iQty, "#####0")
                            sToDataset(iCount) = String.Join("~_", sResultRow)

                        End If
                    End If
                    objRS.MoveNext()
                Loop
            End If

            With sw
                .Stop()
            End With
            ' The array shrinks to the header plus iCount rows, so unused slots never reach the
            ' joined result.
            ReDim Preserve sToDataset(iCount)

            sResult = String.Join("~|", sToDataset)

            objRSInfo.Close()
            objRSPBSInfo.Close()
            objRSBusInfo.Close()

            objRSProdCsgn.Close()
            objRS.Close()
            objDB.Close()
            objDB = Nothing

            ' The caller's working directory and drive are restored before the result is returned.
            ChDir(sCurPath)
            If Mid(sCurPath, 2, 1) = ":" Then ChDrive(Mid(sCurPath, 1, 1))
            GenerateBranchTransfer = sResult
        Catch ex As Exception
            ' The error text is set first. Cleanup failures in the inner Try are ignored so they
            ' cannot replace it.
            GenerateBranchTransfer = "!" & ex.Message
            Try
                If objDB IsNot Nothing Then objDB.Close()
                ChDir(sCurPath)
                If Mid(sCurPath, 2, 1) = ":" Then ChDrive(Mid(sCurPath, 1, 1))
            Catch
            End Try
            Exit Function
        End Try
    End Function

End Class
