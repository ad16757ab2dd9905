Imports System.Web
Imports System.Web.Services
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.Runtime.CompilerServices
Imports System.Web.Mail
Imports M4U
Imports VB = Microsoft.VisualBasic
Imports DAO
Imports PDS
Imports System.Web.UI.WebControls
Imports System.Drawing.Printing
Imports System.Web.UI
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Recomputes minimum and maximum stock levels for each product that matches the filters, using
    ''' up to 24 months of history. It writes them to the Product row, or to that area's ProdCsgn
    ''' row when a consignment area is given. It returns an empty string on success, or a message
    ''' starting with "!" on failure, the same convention it checks on getLockStatus's result;
    ''' WHArea is not read.
    ''' </summary>
    Private Function GenerateBTMinMaxLevels(ByVal strOptions As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim db As New DAO.DBEngine
        Dim MyTbl As DAO.Recordset, PrefSuppTbl As DAO.Recordset, RefTbl As DAO.Recordset, mystkTbl As DAO.Recordset
        Dim InfoTbl As DAO.Recordset = Nothing, CurrDB As DAO.Database = Nothing
        Dim savDir As String = ""
        Try
            Dim ReturnString As String = ""
            Dim lngCount As Double

            ' A lock status starting with "!" is passed straight back, so nothing is opened or
            ' changed.
            Dim strRet As String = getLockStatus(DBLocation, "READ")
            If Mid(strRet, 1, 1) = "!" Then
                Return strRet
            End If
            ' Escaped separators become single characters before the split. "~~" is replaced
            ' first, so in "~~|" the pair is taken as one escape and the "|" is not read as an
            ' option separator; options are then split on what was "~|".
            Dim chr149 As String = Chr(149), chr151 As String = Chr(151), chr155 As String = Chr(155)
            strOptions = strOptions.Replace("~~", chr149)
            strOptions = strOptions.Replace("~_", chr151)
            strOptions = strOptions.Replace("~|", chr155)
            Dim strOption() As String = strOptions.Split(chr155)
            ' Normalizes the folder: "." becomes the application folder, "./data/x" becomes the
            ' application folder plus "data\x", and a bare name has its dots turned into
            ' backslashes, e.g. "pbs.co1" becomes "pbs\co1" and "co1" becomes "\co1". Empty falls
            ' back to the default folder, and a trailing backslash is added.
            Dim dbLoc As String = DBLocation
            If dbLoc = "." Then dbLoc = AppDomain.CurrentDomain.BaseDirectory
            If Left$(dbLoc, 2) = "./" Then
                dbLoc = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLoc, 3, Len(dbLoc) - 2)
                dbLoc = dbLoc.Replace("/", "\")
            End If
            If dbLoc > "" And InStr(dbLoc, "\") = 0 Then
                If InStr(dbLoc, ".") = 0 Then dbLoc = "\" & dbLoc
                dbLoc = dbLoc.Replace(".", "\")
            End If
            If dbLoc = "" Then dbLoc = "c:\pbsvb"
            If Right$(dbLoc, 1) <> "\" Then dbLoc = dbLoc & "\"
            ' ChDir and ChDrive change the process-wide current directory, not one per request, so
            ' the old one is saved here and restored both on success and in the Catch block.
            savDir = CurDir()
            ChDir(dbLoc)
            If Mid$(dbLoc, 2, 1) = ":" Then ChDrive(Mid$(dbLoc, 1, 1))
            ' Opened non-exclusive and writable, since the level fields are updated in place.
            CurrDB = db.OpenDatabase(dbLoc & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            InfoTbl = CurrDB.OpenRecordset("Info")
            mystkTbl = CurrDB.OpenRecordset("ProdCsgn")
            mystkTbl.Index = "Part"
            PrefSuppTbl = CurrDB.OpenRecordset("Supplier")
            PrefSuppTbl.Index = "SuppCode"
            '
            Dim CsgnArea As String = Trim$(PBS.getO(strOption, 1, "CsgnArea"))
            If Trim$(CsgnArea) = "" Then
                RefTbl = CurrDB.OpenRecordset("Prodgrph")
            Else
                RefTbl = CurrDB.OpenRecordset("Csgngrph")
            End If
            RefTbl.Index = "Part"
            Dim StrSQL1 As String
            ' Part > '.' drops blank parts and any that sort at or below "."; every filter value
            ' has its single quotes doubled so it stays inside its SQL string literal.
            StrSQL1 = ("Select * from Product where Part >'.' ")
            If Trim$(PBS.getO(strOption, 1, "PrefSupp")) > "" Then StrSQL1 = StrSQL1 + (" and PrefSupp = '" + Replace(Trim$(PBS.getO(strOption, 1, "PrefSupp")), "'", "''") + "'")
            If Trim$(PBS.getO(strOption, 1, "PrefSupp2")) > "" Then StrSQL1 = StrSQL1 + (" and PrefSupp2 = '" + Replace(Trim$(PBS.getO(strOption, 1, "PrefSupp2")), "'", "''") + "'")
            If Trim$(PBS.getO(strOption, 1, "GrpCode")) > "" Then StrSQL1 = StrSQL1 + (" and GrpCode = '" + Replace(Trim$(PBS.getO(strOption, 1, "GrpCode")), "'", "''") + "'")
            If Trim$(PBS.getO(strOption, 1, "SubGroup")) > "" Then
                ' ExcludeSubGroup turns the subgroup filter from a match into an exclusion.
                If Not PBS.fnTrue(PBS.getO(strOption, 1, "ExcludeSubGroup")) Then
                    StrSQL1 = StrSQL1 + (" and SubGroup = '" + Replace(Trim$(PBS.getO(strOption, 1, "SubGroup")), "'", "''") + "'")
                Else
                    StrSQL1 = StrSQL1 + (" and SubGroup <> '" + Replace(Trim$(PBS.getO(strOption, 1, "SubGroup")), "'", "''") + "'")
                End If
            End If
            If Trim$(PBS.getO(strOption, 1, "Location")) > "" Then
                StrSQL1 = StrSQL1 + (" and Location = '" + Replace(Trim$(PBS.getO(strOption, 1, "Location")), "'", "''") + "'")
            End If
            If Trim$(PBS.getO(strOption, 1, "Category")) > "" Then
                StrSQL1 = StrSQL1 + (" and Category = '" + Replace(Trim$(PBS.getO(strOption, 1, "Category")), "'", "''") + "'")
            End If

            StrSQL1 = StrSQL1 + (" Order by Part")
            MyTbl = CurrDB.OpenRecordset(StrSQL1)
            If MyTbl.RecordCount > 0 Then
                Dim monthcount As Integer, month As Integer, year As Integer, startMonth As Integer, startYear As Integer
                Dim itemcount As Integer
                Dim PeriodArray(25) As Double, Maximum As Double, Minimum As Double
                Dim TotalQty As Double
                ' Moving to the last record and back makes DAO fetch the whole result before the
                ' loop walks it.
                MyTbl.MoveLast()
                MyTbl.MoveFirst()
                While Not MyTbl.EOF
                    lngCount += 1
                    ' Products flagged ROManual keep their levels and are only skipped.
                    If MyTbl.Fields("ROManual").Value = False Then
                        Dim Period As Double
                        Dim myMinWeeks As Double, myMaxWeeks As Double
                        ' Re-read for every product because the supplier settings below can
                        ' replace them, and the next product must start again from the request's
                        ' values.
                        Period = Val(PBS.getO(strOption, 1, "AvePeriod"))
                        myMinWeeks = Val(PBS.getO(strOption, 1, "MinWeeks"))
                        myMaxWeeks = Val(PBS.getO(strOption, 1, "MaxWeeks"))
                        ' A supplier's positive MinStk and MaxStk replace the weeks, then MinSea
                        ' and MaxSea override those for sea items when Info.AirSea is on, and a
                        ' positive Averaging replaces the period. The supplier looked up is
                        ' PrefSupp2 when a PrefSupp2 filter is in use, otherwise PrefSupp; no
                        ' match leaves the request values.
                        If PBS.fnTrue(PBS.getO(strOption, 1, "UsePrefSuppSettings")) Then
                            If Trim(PBS.getO(strOption, 1, "PrefSupp2")) > "" Then
                                PrefSuppTbl.Seek("=", MyTbl.Fields("PrefSupp2").Value & "")
                            Else
                                PrefSuppTbl.Seek("=", MyTbl.Fields("PrefSupp").Value & "")
                            End If
                            If Not PrefSuppTbl.NoMatch Then
                                If Val(PrefSuppTbl.Fields("MinStk").Value & "") > 0 Then myMinWeeks = Val(PrefSuppTbl.Fields("MinStk").Value & "")
                                If Val(PrefSuppTbl.Fields("MaxStk").Value & "") > 0 Then myMaxWeeks = Val(PrefSuppTbl.Fields("MaxStk").Value & "")
                                If InfoTbl.Fields("AirSea").Value = True And MyTbl.Fields("Sea").Value = True Then
                                    If Val(PrefSuppTbl.Fields("MinSea").Value & "") > 0 Then myMinWeeks = Val(PrefSuppTbl.Fields("MinSea").Value & "")
                                    If Val(PrefSuppTbl.Fields("MaxSea").Value & "") > 0 Then myMaxWeeks = Val(PrefSuppTbl.Fields("MaxSea").Value & "")
                                End If
                                If Val(PrefSuppTbl.Fields("Averaging").Value & "") > 0 Then Period = Val(PrefSuppTbl.Fields("Averaging").Value & "")
                            End If
                        End If
                        ' Defaults are 24 months, 4 weeks and 8 weeks. The period is capped at 24
                        ' because only 24 months are scanned and PeriodArray is filled at indexes
                        ' 1 to 24.
                        If Period = 0 Then Period = 24
                        If Period > 24 Then Period = 24
                        If myMinWeeks = 0 Then myMinWeeks = 4
                        If myMaxWeeks = 0 Then myMaxWeeks = 8

                        ' The window ends with the month before PbsDate: for March 2024, month=2
                        ' and year=2024; for January 2024 it becomes December 2023. Starting at
                        ' that month two years back and incrementing before each use, the loop
                        ' visits March 2022 through February 2024.
                        Dim CurrentDate As DateTime = InfoTbl.Fields("PbsDate").Value
                        month = Microsoft.VisualBasic.DateAndTime.Month(CurrentDate) - 1
                        year = Microsoft.VisualBasic.DateAndTime.Year(CurrentDate)
                        If month = 0 Then
                            month = 12
                            year -= 1
                        End If
                        startMonth = month
                        startYear = year - 2
                        TotalQty = 0
                        itemcount = 0
                        Maximum = 0
                        Minimum = 0
                        For monthcount = 1 To 24
                            startMonth += 1
                            If startMonth > 12 Then
                                startMonth = 1
                                startYear += 1
                            End If
                            ' Counts how many months the visited month lies before the window's
                            ' last month, and admits only the latest Period months. E.g. Period 6
                            ' admits differences 0 to 5, September 2023 to February 2024.
                            If (year * 12) + month - ((startYear * 12) + startMonth) < Period Then
                                If Trim(CsgnArea) = "" Then
                                    RefTbl.Seek("=", MyTbl.Fields("Part").Value, startYear, startMonth)
                                Else
                                    RefTbl.Seek("=", MyTbl.Fields("Part").Value, CsgnArea, startYear, startMonth)
                                End If
                                ' Months with no history row are not counted in itemcount but
                                ' still count in Period, so they average in as zero.
                                If Not RefTbl.NoMatch Then
                                    itemcount += 1
                                    ' The three quantity options are tested independently; with
                                    ' more than one set, each adds its quantity to TotalQty while
                                    ' PeriodArray keeps the last one assigned.
                                    If PBS.fnTrue(PBS.getO(strOption, 1, "SalesUSage")) Then
                                        PeriodArray(itemcount) = Val(RefTbl.Fields("SalesQty").Value & "") + Val(RefTbl.Fields("UsageQty").Value & "")
                                        TotalQty = TotalQty + Val(RefTbl.Fields("SalesQty").Value & "") + Val(RefTbl.Fields("UsageQty").Value & "")
                                    End If
                                    If PBS.fnTrue(PBS.getO(strOption, 1, "SalesOnly")) Then
                                        PeriodArray(itemcount) = Val(RefTbl.Fields("SalesQty").Value & "")
                                        TotalQty = TotalQty + Val(RefTbl.Fields("SalesQty").Value & "")
                                    End If
                                    If PBS.fnTrue(PBS.getO(strOption, 1, "UsageOnly")) Then
                                        PeriodArray(itemcount) = Val(RefTbl.Fields("UsageQty").Value & "")
                                        TotalQty = TotalQty + Val(RefTbl.Fields("UsageQty").Value & "")
                                    End If
                                    ' The first month found seeds both Maximum and Minimum; later
                                    ' months widen them.
                                    If PeriodArray(itemcount) > Maximum Or itemcount = 1 Then Maximum = PeriodArray(itemcount)
                                    If PeriodArray(itemcount) < Minimum Or itemcount = 1 Then Minimum = PeriodArray(itemcount)
                                End If
                            End If
                        Next monthcount
                        ' E.g. Period 6 with four months found of 5, 10, 15 and 30 gives 60 / 6 =
                        ' 10 per month.
                        Dim AvePeriod As Double = TotalQty / Period
                        ' Smoothing drops the highest and lowest months and divides by two fewer
                        ' months, so the same data gives (60 - 30 - 5) / 4 = 6.25. Period must
                        ' exceed 3 so the divisor stays at least 2.
                        If PBS.fnTrue(PBS.getO(strOption, 1, "SmoothAverage")) And Period > 3 Then
                            TotalQty = TotalQty - Maximum - Minimum
                            AvePeriod = TotalQty / (Period - 2)
                        End If

                        ' Weeks become months by dividing by 4, and Int truncates the result. An
                        ' average of 10 with 4 and 8 weeks gives levels 10 and 20; 6.25 with 4
                        ' weeks gives 6.
                        If CsgnArea = "" Then
                            EditRec(MyTbl)
                            MyTbl.Fields("MinLvlQty").Value = Int(AvePeriod * myMinWeeks / 4)
                            MyTbl.Fields("MaxLvlQty").Value = Int(AvePeriod * myMaxWeeks / 4)
                            ' LowestMin and LowestMax act as floors; blank options read as 0 and
                            ' raise nothing.
                            If MyTbl.Fields("MinlvlQty").Value < Val(PBS.getO(strOption, 1, "LowestMin")) Then
                                MyTbl.Fields("MinlvlQty").Value = Val(PBS.getO(strOption, 1, "LowestMin"))
                            End If
                            If MyTbl.Fields("MaxlvlQty").Value < Val(PBS.getO(strOption, 1, "LowestMax")) Then
                                MyTbl.Fields("MaxlvlQty").Value = Val(PBS.getO(strOption, 1, "LowestMax"))
                            End If
                            ' A level still below 1 is set to 1 when DefaultMinSalesQty is
                            ' positive and the busiest month in the period exceeded it.
                            If MyTbl.Fields("MinLvlQty").Value < 1 And Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) > 0 And Maximum > Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) Then
                                MyTbl.Fields("MinLvlQty").Value = 1
                            End If
                            If MyTbl.Fields("MaxLvlQty").Value < 1 And Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) > 0 And Maximum > Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) Then
                                MyTbl.Fields("MaxlvlQty").Value = 1
                            End If
                            UpdateRec(MyTbl)
                        Else
                            ' A missing ProdCsgn row for the part and area is added with its key
                            ' fields before the levels are written, so each area keeps its own
                            ' levels.
                            mystkTbl.Seek("=", MyTbl.Fields("Part").Value & "", CsgnArea)
                            If Not mystkTbl.NoMatch Then
                                EditRec(mystkTbl)
                            Else
                                AddNewRec(mystkTbl)
                                mystkTbl.Fields("Part").Value = MyTbl.Fields("Part").Value & ""
                                mystkTbl.Fields("Area").Value = CsgnArea
                            End If
                            mystkTbl.Fields("MinLvlQty").Value = Int(AvePeriod * myMinWeeks / 4)
                            mystkTbl.Fields("MaxLvlQty").Value = Int(AvePeriod * myMaxWeeks / 4)
                            If mystkTbl.Fields("MinlvlQty").Value < Val(PBS.getO(strOption, 1, "LowestMin")) Then
                                mystkTbl.Fields("MinlvlQty").Value = Val(PBS.getO(strOption, 1, "LowestMin"))
                            End If
                            If mystkTbl.Fields("MaxlvlQty").Value < Val(PBS.getO(strOption, 1, "LowestMax")) Then
                                mystkTbl.Fields("MaxlvlQty").Value = Val(PBS.getO(strOption, 1, "LowestMax"))
                            End If
                            If mystkTbl.Fields("MinLvlQty").Value < 1 And Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) > 0 And Maximum > Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) Then
                                mystkTbl.Fields("MinLvlQty").Value = 1
                            End If
                            If mystkTbl.Fields("MaxLvlQty").Value < 1 And Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) > 0 And Maximum > Val(PBS.getO(strOption, 1, "DefaultMinSalesQty")) Then
                                mystkTbl.Fields("MaxlvlQty").Value = 1
                            End If
                            UpdateRec(mystkTbl)
                        End If
                    End If
                    MyTbl.MoveNext()
                End While
            End If
            ' Closes everything, then puts back the directory saved before the database was
            ' opened.
            InfoTbl.Close()
            mystkTbl.Close()
            PrefSuppTbl.Close()
            RefTbl.Close()
            MyTbl.Close()
            CurrDB.Close()
            ChDir(savDir)
            If Mid$(savDir, 2, 1) = ":" Then ChDrive(Mid$(savDir, 1, 1))

            ' Success returns the empty ReturnString.
            Return ReturnString
        Catch ex As Exception
            ' PBS.CloseAll is handed every recordset and the database. The directory restore sits
            ' in its own Try so a failure there cannot replace the original error message.
            PBS.CloseAll(InfoTbl, mystkTbl, PrefSuppTbl, RefTbl, MyTbl, CurrDB)
            Try
                If savDir <> "" Then
                    ChDir(savDir)
                    If Mid$(savDir, 2, 1) = ":" Then ChDrive(Mid$(savDir, 1, 1))
                End If
            Catch
            End Try
            Return "!" & ex.Message
        End Try
    End Function
End Class
