Imports System
Imports System.io.Ports
Imports System.Web
Imports System.Web.Mail
Imports System.web.UI
Imports System.web.UI.WebControls
Imports System.web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Web.UI.Page

Imports System.Math

Imports GemBox.Spreadsheet
Imports System.Web.Services
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Imports System.Runtime.InteropServices



Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Recomputes the minimum and maximum stock levels for each product that the options string
    ''' selects, and writes them back. It returns an empty string on success, or a message that
    ''' starts with "!" on failure, so callers can tell the two apart by the first character.
    ''' </summary>
    Private Function GenerateMinMaxLevels(ByVal strOptions As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim ErrMsg As String = ""

        Dim ws As DAO.DBEngine
        ws = New DAO.DBEngine

        Dim rsPh As DAO.Recordset
        Dim rsSupplier As DAO.Recordset
        Dim rsProdCsgn As DAO.Recordset
        Dim rsCsgnGrph As DAO.Recordset
        Dim rsInfo As DAO.Recordset
        Dim Count As Double

        ' Holds one quantity for each month found in the history scan, filled from index 1 upward.
        ' Index 0 is left unused, and at most 24 months are stored.
        Dim MonthUsage(25) As Double
        Dim dbs As DAO.Database = Nothing
        Dim newdir As String = ""

        Try
            Dim DBLockMessage As String = getLockStatus(DBLocation, "READ")
            ' A lock status beginning with "!" is returned unchanged, before the options are
            ' parsed or the database is opened.
            If Mid(DBLockMessage, 1, 1) = "!" Then Return (DBLockMessage)

            Dim GenerateArray() As String
            Dim strTemp As String

            ' Each two-character marker is swapped for a single character so the text can be split
            ' on one Char. The split uses the character that replaced "~|", so that marker divides
            ' the elements of GenerateArray.
            strTemp = Chr(149)
            strOptions = strOptions.Replace("~~", strTemp)
            strTemp = Chr(151)
            strOptions = strOptions.Replace("~_", strTemp)
            strTemp = Chr(155)
            strOptions = strOptions.Replace("~|", strTemp)

            GenerateArray = strOptions.Split(CChar(strTemp)) ' PbsStockLevels record (Intelligent Stock Levels)

            ' Traced location rules: "." becomes the application base folder, and "./data/pbs"
            ' becomes the base folder plus "data\pbs". "abc", with no backslash and no dot,
            ' becomes "\abc", and "data.pbs" becomes "data\pbs". An empty value falls back to
            ' c:\pbsvb. A trailing backslash is then ensured in every case.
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


            ' The current folder and drive are switched to the database location. The old folder
            ' is kept in newdir so that both the normal path and the error path can restore it.
            newdir = CurDir()
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))

            ' Opened shared and writable, because the level fields are edited further down.
            dbs = ws.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, False, ";pwd=" & dbPwd)
            rsInfo = dbs.OpenRecordset("Info")


            rsProdCsgn = dbs.OpenRecordset("ProdCsgn")
            ' Seek calls need an index set first. ProdCsgn is sought by part and area, and
            ' Supplier by supplier code.
            rsProdCsgn.Index = "Part"

            rsSupplier = dbs.OpenRecordset("Supplier")
            rsSupplier.Index = "SuppCode"

            Dim TempStr1 As String
            ' A blank CsgnArea keeps the levels on the Product row and reads history from
            ' Prodgrph. A named area reads Csgngrph history for that area and writes to a ProdCsgn
            ' row for the part and area. TempStr1 picks both branches later, so it must stay
            ' unchanged for the whole loop.
            TempStr1 = Trim(getO(GenerateArray, 1, "CsgnArea"))
            If TempStr1 = "" Then
                rsCsgnGrph = dbs.OpenRecordset("Prodgrph")
            Else
                rsCsgnGrph = dbs.OpenRecordset("Csgngrph")
            End If
            rsCsgnGrph.Index = "Part"

            Dim ProqtSQL As String = ""


            ' Part > '.' leaves out rows with blank part numbers, and each filter below is added
            ' only when its option is filled. Single quotes are doubled so a value containing an
            ' apostrophe stays inside its SQL literal.
            ProqtSQL = "Select * from Product where Part >'.' "
            If Trim(getO(GenerateArray, 1, "PrefSupp")) > "" Then
                ProqtSQL = ProqtSQL & " and PrefSupp = '" & Trim(getO(GenerateArray, 1, "PrefSupp")).Replace("'", "''") & "'"
            End If
            If Trim(getO(GenerateArray, 1, "PrefSupp2")) > "" Then
                ProqtSQL = ProqtSQL & " and PrefSupp2 = '" & Trim(getO(GenerateArray, 1, "PrefSupp2")).Replace("'", "''") & "'"
            End If
            If Trim(getO(GenerateArray, 1, "GrpCode")) > "" Then
                ProqtSQL = ProqtSQL & " and GrpCode = '" & Trim(getO(GenerateArray, 1, "GrpCode")).Replace("'", "''") & "'"
            End If
            If Trim(getO(GenerateArray, 1, "SubGroup")) > "" Then
                ' ExcludeSubGroup turns the subgroup filter from a match into an exclusion.
                If fnTrue(getO(GenerateArray, 1, "ExcludeSubGroup")) = False Then
                    ProqtSQL = ProqtSQL & " and SubGroup = '" & Trim(getO(GenerateArray, 1, "SubGroup")).Replace("'", "''") & "'"
                Else
                    ProqtSQL = ProqtSQL & " and SubGroup <> '" & Trim(getO(GenerateArray, 1, "SubGroup")).Replace("'", "''") & "'"
                End If

            End If

            If Trim(getO(GenerateArray, 1, "Location")) > "" Then
                ProqtSQL = ProqtSQL & " and Location = '" & Trim(getO(GenerateArray, 1, "Location")).Replace("'", "''") & "'"
            End If
            If Trim(getO(GenerateArray, 1, "Category")) > "" Then
                ProqtSQL = ProqtSQL & " and Category = '" & Trim(getO(GenerateArray, 1, "Category")).Replace("'", "''") & "'"
            End If

            ProqtSQL = ProqtSQL & " Order by Part"
            rsPh = dbs.OpenRecordset(ProqtSQL)


            If rsPh.RecordCount > 0 Then
                ' DAO only knows the full record count after MoveLast, so the cursor goes to the
                ' end and back before the rows are walked.
                rsPh.MoveLast()

                rsPh.MoveFirst()
                Do While Not rsPh.EOF


                    ' Only products without manual repeat ordering get new levels. For the others,
                    ' the If below is skipped and the loop goes straight to MoveNext.
                    Count = Count + 1
                    ' check fields to generate levels, if cannot use next one
                    If (rsPh.Fields("ROManual").Value) = False Then ' if Repeat order manual not ticked.

                        Dim AvePeriod As Double
                        Dim MinWeeks As Double
                        Dim MaxWeeks As Double

                        AvePeriod = Val(getO(GenerateArray, 1, "AvePeriod"))
                        MinWeeks = Val(getO(GenerateArray, 1, "MinWeeks"))
                        MaxWeeks = Val(getO(GenerateArray, 1, "MaxWeeks"))

                        ' Supplier values replace the option values only when they are positive,
                        ' so a zero on the supplier keeps the option setting. The sea values win
                        ' over the general ones when both Info.AirSea and the product's Sea flag
                        ' are set.
                        If fnTrue(getO(GenerateArray, 1, "UsePrefSuppSettings")) = True Then
                            ' The supplier is looked up through PrefSupp2 when the PrefSupp2
                            ' filter was given, otherwise through PrefSupp.
                            If Trim(getO(GenerateArray, 1, "PrefSupp2")) > "" Then
                                rsSupplier.Seek("=", rsPh.Fields("PrefSupp2").Value & "")
                            Else
                                rsSupplier.Seek("=", rsPh.Fields("PrefSupp").Value & "")
                            End If
                            If rsSupplier.NoMatch = False Then
                                If Val(rsSupplier.Fields("MinStk").Value & "") > 0 Then MinWeeks = Val(rsSupplier.Fields("MinStk").Value & "")
                                If Val(rsSupplier.Fields("MaxStk").Value & "") > 0 Then MaxWeeks = Val(rsSupplier.Fields("MaxStk").Value & "")
                                If rsInfo.Fields("AirSea").Value = True And rsPh.Fields("Sea").Value = True Then
                                    If Val(rsSupplier.Fields("MinSea").Value & "") > 0 Then MinWeeks = Val(rsSupplier.Fields("MinSea").Value & "")
                                    If Val(rsSupplier.Fields("MaxSea").Value & "") > 0 Then MaxWeeks = Val(rsSupplier.Fields("MaxSea").Value & "")
                                End If
                                If Val(rsSupplier.Fields("Averaging").Value & "") > 0 Then AvePeriod = Val(rsSupplier.Fields("Averaging").Value & "")
                            End If
                        End If

                        ' The period is capped at 24 because the scan below only reaches back 24
                        ' months. Zero settings fall back to 24 months, 4 weeks minimum and 8
                        ' weeks maximum.
                        If AvePeriod = 0 Then AvePeriod = 24
                        If AvePeriod > 24 Then AvePeriod = 24
                        If MinWeeks = 0 Then MinWeeks = 4
                        If MaxWeeks = 0 Then MaxWeeks = 8

                        Dim DTLastStk As Date
                        Dim CurMonth, CurYear As Integer
                        DTLastStk = rsInfo.Fields("PbsDate").Value
                        ' The scan ends at the month before the month of PbsDate, so that month
                        ' itself is left out. January rolls back to December of the year before.
                        CurMonth = Month(DTLastStk) - 1
                        CurYear = Year(DTLastStk)
                        If CurMonth = 0 Then CurMonth = 12 : CurYear = CurYear - 1

                        Dim SaveMonth As Integer                                                ' Loop thru previous months (adjusted to average period months) and calculate running monthly average
                        Dim SaveYear As Integer                                                 ' this will NOT be adjusted to a factor of 365 days.
                        Dim MonthCount, Count2 As Integer
                        Dim AvePeriodQty, MinPeriodAvg, MaxPeriodAvg As Double
                        SaveMonth = CurMonth
                        SaveYear = CurYear - 2
                        AvePeriodQty = 0
                        MonthCount = 0
                        MinPeriodAvg = 0
                        MaxPeriodAvg = 0
                        ' The scan starts 24 months before CurMonth and steps forward one month at
                        ' a time, ending on CurMonth. A month is used only if it lies fewer than
                        ' AvePeriod months back. For example, with AvePeriod 12 and CurMonth 6,
                        ' months 7 of the year before through 6 of this year are used, twelve in
                        ' all.
                        For Count2 = 1 To 24
                            SaveMonth += 1
                            If SaveMonth > 12 Then
                                SaveMonth = 1
                                SaveYear += 1

                            End If
                            If (CurYear * 12 + CurMonth) - (SaveYear * 12 + SaveMonth) < AvePeriod Then
                                If Trim(TempStr1) = "" Then
                                    rsCsgnGrph.Seek("=", rsPh.Fields("Part").Value, SaveYear, SaveMonth)
                                Else
                                    rsCsgnGrph.Seek("=", rsPh.Fields("Part").Value, TempStr1, SaveYear, SaveMonth)
                                End If
                                ' Months with no history record are not counted in MonthCount, but
                                ' they still count in the AvePeriod divisor below, so they act as
                                ' zero usage.
                                If rsCsgnGrph.NoMatch = False Then
                                    MonthCount = MonthCount + 1
                                    ' The monthly quantity is sales plus usage, sales only, or
                                    ' usage only, depending on which option flag is set.
                                    If fnTrue(getO(GenerateArray, 1, "SalesUSage")) Then
                                        MonthUsage(MonthCount) = Val(rsCsgnGrph.Fields("SalesQty").Value & "") + Val(rsCsgnGrph.Fields("UsageQty").Value & "")
                                        AvePeriodQty = AvePeriodQty + Val(rsCsgnGrph.Fields("SalesQty").Value & "") + Val(rsCsgnGrph.Fields("UsageQty").Value & "")
                                    End If
                                    If fnTrue(getO(GenerateArray, 1, "SalesOnly")) Then
                                        MonthUsage(MonthCount) = Val(rsCsgnGrph.Fields("SalesQty").Value & "")
                                        AvePeriodQty = AvePeriodQty + Val(rsCsgnGrph.Fields("SalesQty").Value & "")
                                    End If
                                    If fnTrue(getO(GenerateArray, 1, "UsageOnly")) Then
                                        MonthUsage(MonthCount) = Val(rsCsgnGrph.Fields("UsageQty").Value & "")
                                        AvePeriodQty = AvePeriodQty + Val(rsCsgnGrph.Fields("UsageQty").Value & "")
                                    End If
                                    ' The first month found seeds both the highest and the lowest
                                    ' value, so later months are compared against a real figure
                                    ' rather than the starting zero.
                                    If MonthUsage(MonthCount) > MaxPeriodAvg Or MonthCount = 1 Then MaxPeriodAvg = MonthUsage(MonthCount)
                                    If MonthUsage(MonthCount) < MinPeriodAvg Or MonthCount = 1 Then MinPeriodAvg = MonthUsage(MonthCount)
                                End If
                            End If
                        Next
                        Dim AvMonths As Double
                        ' Average monthly quantity across the whole period, with missing months
                        ' counted as zero.
                        AvMonths = AvePeriodQty / AvePeriod
                        ' Smoothing drops the highest and lowest recorded months. For example, six
                        ' months of 10, 20, 30, 40, 50 and 90 total 240, an average of 40. Less 90
                        ' and 10 this leaves 140, and over 4 months that gives 35.
                        If fnTrue(getO(GenerateArray, 1, "SmoothAverage")) And AvePeriod > 3 Then
                            AvePeriodQty = AvePeriodQty - MaxPeriodAvg - MinPeriodAvg
                            AvMonths = AvePeriodQty / (AvePeriod - 2)
                        End If
                        ' calculate min and max levels in weeks to quantity 
                        If TempStr1 = "" Then 'running prodqt
                            EditRec(rsPh)
                            ' Weeks are turned into months by dividing by 4, and the result is
                            ' truncated. An average of 20 a month with 4 and 8 weeks gives levels
                            ' of 20 and 40.
                            rsPh.Fields("MinLvlQty").Value = Int(AvMonths * MinWeeks / 4)
                            rsPh.Fields("MaxLvlQty").Value = Int(AvMonths * MaxWeeks / 4)
                            ' LowestMin and LowestMax act as floors on the computed levels. If a
                            ' level is still below 1 and the busiest month exceeded
                            ' DefaultMinSalesQty, the level is raised to 1.
                            If rsPh.Fields("MinlvlQty").Value < Val(getO(GenerateArray, 1, "LowestMin")) Then rsPh.Fields("MinlvlQty").Value = Val(getO(GenerateArray, 1, "LowestMin"))
                            If rsPh.Fields("MaxlvlQty").Value < Val(getO(GenerateArray, 1, "LowestMax")) Then rsPh.Fields("MaxlvlQty").Value = Val(getO(GenerateArray, 1, "LowestMax"))
                            If rsPh.Fields("MinLvlQty").Value < 1 And Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) > 0 And MaxPeriodAvg > Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) Then
                                rsPh.Fields("MinLvlQty").Value = 1
                            End If
                            If rsPh.Fields("MaxLvlQty").Value < 1 And Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) > 0 And MaxPeriodAvg > Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) Then
                                rsPh.Fields("MaxlvlQty").Value = 1
                            End If
                            UpdateRec(rsPh)
                        Else
                            ' When the part has no ProdCsgn row for this area, one is added with
                            ' its part and area filled in before the levels are written.
                            rsProdCsgn.Seek("=", rsPh.Fields("Part").Value & "", TempStr1)
                            If rsProdCsgn.NoMatch = False Then

                                EditRec(rsProdCsgn)
                            Else
                                AddNewRec(rsProdCsgn)
                                rsProdCsgn.Fields("Part").Value = rsPh.Fields("Part").Value & ""
                                rsProdCsgn.Fields("Area").Value = TempStr1
                            End If
                            rsProdCsgn.Fields("MinLvlQty").Value = Int(AvMonths * MinWeeks / 4)
                            rsProdCsgn.Fields("MaxLvlQty").Value = Int(AvMonths * MaxWeeks / 4)

                            If rsProdCsgn.Fields("MinlvlQty").Value < Val(getO(GenerateArray, 1, "LowestMin")) Then rsProdCsgn.Fields("MinlvlQty").Value = Val(getO(GenerateArray, 1, "LowestMin"))
                            If rsProdCsgn.Fields("MaxlvlQty").Value < Val(getO(GenerateArray, 1, "LowestMax")) Then rsProdCsgn.Fields("MaxlvlQty").Value = Val(getO(GenerateArray, 1, "LowestMax"))
                            If rsProdCsgn.Fields("MinLvlQty").Value < 1 And Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) > 0 And MaxPeriodAvg > Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) Then
                                rsProdCsgn.Fields("MinLvlQty").Value = 1
                            End If
                            If rsProdCsgn.Fields("MaxLvlQty").Value < 1 And Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) > 0 And MaxPeriodAvg > Val(getO(GenerateArray, 1, "DefaultMinSalesQty")) Then
                                rsProdCsgn.Fields("MaxlvlQty").Value = 1
                            End If

                            UpdateRec(rsProdCsgn)
                        End If
                    End If

                    rsPh.MoveNext()
                Loop

            End If
            ' Every recordset and the database are closed before the original folder and drive are
            ' restored.
            rsInfo.Close()
            rsProdCsgn.Close()
            rsSupplier.Close()
            rsCsgnGrph.Close()
            rsPh.Close()
            dbs.Close()

            ChDir(newdir)
            If Mid(newdir, 2, 1) = ":" Then ChDrive(Mid(newdir, 1, 1))
            GenerateMinMaxLevels = ErrMsg
        Catch ex As Exception
            ' Any failure returns the message prefixed with "!", then closes the database and
            ' returns to the saved folder.
            GenerateMinMaxLevels = "!" & ex.Message
            PBS.CloseAll(dbs)
            PBS.RestoreDirQuiet(newdir)
        End Try
    End Function


End Class
