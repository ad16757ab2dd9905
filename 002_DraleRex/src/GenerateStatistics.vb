Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Passed as the ;pwd= connect string whenever either method opens pbs.mdb.
    ''' </summary>
    Dim dbPwd As String = "<database-password>"
    Dim strSQL As String = ""

    '**********************************************************************************************************************
    'Generate Customer Statistics Records
    '**********************************************************************************************************************
    Public Function GenerateCustomerStatistics(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean,
                                               Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "",
                                               Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        ' Rebuilds the month-to-date, year-to-date and last-year totals on Customer records from
        ' their monthly CustGrph rows, in CustCode order. It returns the code of the last customer
        ' it updated when the maxRecords batch limit stops it early, an empty string once the
        ' table end is reached, or a message starting with "!" on failure.
        Dim dbEngine As DAO.DBEngine = New DAO.DBEngine
        Dim pbsDb As DAO.Database
        Dim Custs As DAO.Recordset
        Dim Info As DAO.Recordset
        Dim BusI As DAO.Recordset
        Dim CustGr As DAO.Recordset
        Dim dbName As String
        Dim pbsDate As Date
        Dim oldDir As String
        Dim itemCount As Integer = 0
        Dim strNext As String = ""

        ' Translates ^ to & and ` to < before fromItem is used as a Seek key.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            ' The database is opened by the relative name pbs.mdb, so the working directory must
            ' first be dbLocation; the previous directory is kept here and restored on the normal
            ' exit path.
            oldDir = CurDir()
            ChDir(dbLocation)
            ' ChDir does not switch drives, so a path that starts with a drive letter such as D:
            ' also needs ChDrive.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            pbsDb = dbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            BusI = pbsDb.OpenRecordset("Select Activated999 from Businfo")
            Info = pbsDb.OpenRecordset("Select PbsDate,YearEndMth from Info")
            pbsDate = CDate(Info("PbsDate").Value)
            ' Moves to the first day of the following month, so a stored PbsDate in March becomes
            ' the 1st of April; the formatted string is converted back into the Date variable.
            If NewPeriodYN = True Then pbsDate = DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy")
            ' A valid currDate replaces both the stored date and any NewPeriodYN adjustment.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            If CBool(BusI("Activated999").Value) = True Then dbName = "pbo.mdb" Else dbName = "pbs.mdb"
            Dim ppmth As Integer = Month(pbsDate)
            Dim ppyr As Integer = Year(pbsDate)
            ' A blank or zero YearEndMth falls back to month 6.
            Dim yeMth As Integer = 6
            If Val(Info("YearEndMth").Value & "") > 0 Then yeMth = Val(Info("YearEndMth").Value & "")
            Dim eMth As Integer
            ' eMth is the year-end month as a single index, year*12+month, for the financial year
            ' that contains pbsDate. With yeMth 6 and pbsDate in September of year Y, 9 > 6 gives
            ' eMth = (Y+1)*12+6. With pbsDate in March of Y, it gives Y*12+6.
            If ppmth > yeMth Then eMth = ((ppyr + 1) * 12) + yeMth Else eMth = ((ppyr + 0) * 12) + yeMth

            ' Both single-row recordsets are read completely above, so they can be closed before
            ' the main loop.
            BusI.Close()
            Info.Close()
            ' Both tables are opened table-type with an Index set, which Seek requires; the
            ' CustGrph index is sought with three values: code, year and month.
            Custs = pbsDb.OpenRecordset("Customer")
            Custs.Index = "CustCode"
            CustGr = pbsDb.OpenRecordset("CustGrph")
            CustGr.Index = "CustCode"

            If fromItem > "" Then
                ' A ">" seek lands on the first code strictly after fromItem, so fromItem means
                ' the last code already processed. That is exactly what an earlier batch returns.
                ' NoMatch means no later code exists and is reported as an error.
                Custs.Seek(">", fromItem)
                If Custs.NoMatch = True Then
                    CustGr.Close()
                    Custs.Close()
                    pbsDb.Close()
                    Return "! CustCode:" & fromItem & "Not found."
                End If
            Else
                Custs.MoveFirst()
            End If

            While Custs.EOF = False
                ' Every field write up to PBS.UpdateRec below applies to the current customer
                ' record.
                PBS.EditRec(Custs)
                ' The totals are accumulated with += below, so they must start at zero; otherwise
                ' each rerun would add to the old figures.
                Custs("SalValMtd").Value = 0
                Custs("PftValMtd").Value = 0
                Custs("SalValYtd").Value = 0
                Custs("PftValYtd").Value = 0
                Custs("SalValLy").Value = 0
                Custs("PftValLy").Value = 0
                Custs("RecMtd").Value = 0
                Custs("RecYtd").Value = 0
                Custs("RecLy").Value = 0
                Custs("TransMtd").Value = 0
                Custs("TransYtd").Value = 0
                Custs("TransLy").Value = 0
                ' Walks back 24 months from pbsDate's month, so it covers the current and previous
                ' financial years.
                Dim mth As Integer = ppmth
                Dim yr As Integer = ppyr
                Dim avSale As Double = 0
                For c As Integer = 1 To 24
                    Dim inLY As Integer = 0
                    Dim inYTD As Integer = 0
                    Dim inMTD As Integer = 0
                    ' Only the starting month is MTD. That month also falls inside YTD, so its
                    ' values are added to both.
                    If mth = ppmth And yr = ppyr Then inMTD = 1
                    ' The distance is eMth minus the month's index. With eMth = (Y+1)*12+6,
                    ' September of Y gives 9, which is YTD. June of Y gives 12 and June of Y-1
                    ' gives 24, so months 12 to 23 back from the year end count as last year.
                    ' Older months count in neither.
                    If (eMth - ((yr * 12) + mth)) < 12 Then inYTD = 1
                    If (eMth - ((yr * 12) + mth) < 24 And eMth - ((yr * 12) + mth) >= 12) Then inLY = 1
                    ' A month with no CustGrph row adds nothing, but the loop still steps past it.
                    CustGr.Seek("=", Custs("CustCode"), yr, mth)
                    If CustGr.NoMatch = False Then
                        If inLY = 1 Then
                            Custs("SalValLy").Value = Val(Custs("SalValLy").Value & "") + Val(CustGr("SalesVal").Value & "")
                            Custs("PftValLy").Value = Val(Custs("PftValLy").Value & "") + Val(CustGr("ProfitVal").Value & "")
                            Custs("RecLy").Value = Val(Custs("RecLy").Value & "") + Val(CustGr("RcptVal").Value & "")
                            Custs("TransLy").Value = Val(Custs("TransLy").Value & "") + Val(CustGr("Trans").Value & "")
                        End If
                        If inYTD = 1 Then
                            Custs("SalValYtd").Value = Val(Custs("SalValYtd").Value & "") + Val(CustGr("SalesVal").Value & "")
                            Custs("PftValYtd").Value = Val(Custs("PftValYtd").Value & "") + Val(CustGr("ProfitVal").Value & "")
                            Custs("RecYtd").Value = Val(Custs("RecYtd").Value & "") + Val(CustGr("RcptVal").Value & "")
                            Custs("TransYtd").Value = Val(Custs("TransYtd").Value & "") + Val(CustGr("Trans").Value & "")
                        End If
                        If inMTD = 1 Then
                            Custs("SalValMtd").Value = Val(Custs("SalValMtd").Value & "") + Val(CustGr("SalesVal").Value & "")
                            Custs("PftValMtd").Value = Val(Custs("PftValMtd").Value & "") + Val(CustGr("ProfitVal").Value & "")
                            Custs("RecMtd").Value = Val(Custs("RecMtd").Value & "") + Val(CustGr("RcptVal").Value & "")
                            Custs("TransMtd").Value = Val(Custs("TransMtd").Value & "") + Val(CustGr("Trans").Value & "")
                        End If
                        ' The average covers the first 12 iterations, the current month and the 11
                        ' before it, whatever the financial year boundary.
                        If c < 13 Then avSale = avSale + Val(CustGr("SalesVal").Value & "")

                    End If
                    ' Month 1 wraps to month 12 of the previous year.
                    mth = mth - 1
                    If mth < 1 Then
                        mth = 12
                        yr = yr - 1
                    End If
                Next

                ' The sum is always divided by 12, so months without a CustGrph row count as zero
                ' sales.
                Custs("AveSale").Value = avSale / 12
                Dim S1 As Double = Val(Custs("SalValMtd").Value & "")
                Dim S2 As Double = Val(Custs("PftValMtd").Value & "")
                Dim percent As Double = 0
                ' Profit is given as a percentage of sales. For example, sales 200 and profit 50
                ' give 25. Zero sales leaves 0 to avoid dividing by zero.
                If S1 <> 0 Then percent = (S2 * 100) / S1
                Custs("PftPcMtd").Value = percent
                S1 = Val(Custs("SalValYtd").Value & "")
                S2 = Val(Custs("PftValYtd").Value & "")
                percent = 0
                If S1 <> 0 Then percent = (S2 * 100) / S1
                Custs("PftPcYTD").Value = percent
                PBS.UpdateRec(Custs)

                ' The code is captured before MoveNext, so strNext holds the last customer
                ' actually updated.
                strNext = Custs("CustCode").Value & ""

                itemCount = itemCount + 1
                Custs.MoveNext()
                ' maxRecords 0 means no limit. The check follows MoveNext, so the EOF test below
                ' tells whether any records remain.
                If maxRecords > 0 And itemCount >= maxRecords Then Exit While
            End While
            ' An empty result signals that the whole table is done. Otherwise the caller passes
            ' strNext back as fromItem to continue after it.
            If Custs.EOF = True Then strNext = ""
            Custs.Close()
            CustGr.Close()
            pbsDb.Close()
            ChDir(oldDir)
            If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Return strNext

        Catch ex As Exception
            ' Callers tell errors from resume codes by the leading "!".
            Return "!" & ex.Message

        End Try

    End Function

    '**********************************************************************************************************************
    'Generate Supplier Statistics Records
    '**********************************************************************************************************************
    Public Function GenerateSupplierStatistics(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean,
                                               Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "",
                                               Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        ' Applies the same 24-month walk to Supplier records from their SuppGrph rows. It fills
        ' purchase, FOB and paid totals and writes no average or percentage fields. Its returns
        ' follow the same convention: the last updated code, an empty string, or "!" plus a
        ' message.
        Dim dbEngine As DAO.DBEngine = New DAO.DBEngine
        Dim pbsDb As DAO.Database
        Dim Supps As DAO.Recordset
        Dim Info As DAO.Recordset
        Dim BusI As DAO.Recordset
        Dim SuppGr As DAO.Recordset
        Dim dbName As String
        Dim pbsDate As Date
        Dim oldDir As String
        Dim itemCount As Integer = 0
        Dim strNext As String = ""

        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            oldDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' Requires the working directory change just above, since the file name is relative.
            pbsDb = dbEngine.OpenDatabase("pbs.mdb", False, False, ";pwd=" & dbPwd)
            BusI = pbsDb.OpenRecordset("Select Activated999 from Businfo")
            Info = pbsDb.OpenRecordset("Select PbsDate,YearEndMth from Info")
            pbsDate = CDate(Info("PbsDate").Value)
            ' Same first-of-next-month advance as in the customer method.
            If NewPeriodYN = True Then pbsDate = DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy")
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            If CBool(BusI("Activated999").Value) = True Then dbName = "pbo.mdb" Else dbName = "pbs.mdb"
            Dim ppmth As Integer = Month(pbsDate)
            Dim ppyr As Integer = Year(pbsDate)
            Dim yeMth As Integer = 6
            If Val(Info("YearEndMth").Value & "") > 0 Then yeMth = Val(Info("YearEndMth").Value & "")
            Dim eMth As Integer
            ' Same year-end index as the customer method. For example, yeMth 6 with pbsDate in
            ' March of Y gives eMth = Y*12+6.
            If ppmth > yeMth Then eMth = ((ppyr + 1) * 12) + yeMth Else eMth = ((ppyr + 0) * 12) + yeMth

            BusI.Close()
            Info.Close()
            Supps = pbsDb.OpenRecordset("Supplier")
            Supps.Index = "SuppCode"
            ' SuppGrph is sought by supplier code, year and month, so it needs the SuppCode index
            ' set here.
            SuppGr = pbsDb.OpenRecordset("SuppGrph")
            SuppGr.Index = "SuppCode"
            ' As with customers, the seek starts after fromItem, so a returned code resumes at the
            ' next supplier.
            If fromItem > "" Then
                Supps.Seek(">", fromItem)
                If Supps.NoMatch = True Then
                    Supps.Close()
                    SuppGr.Close()
                    pbsDb.Close()
                    Return "! SuppCode:" & fromItem & "Not found."
                End If
            Else
                Supps.MoveFirst()
            End If

            While Supps.EOF = False
                PBS.EditRec(Supps)

                ' These nine totals are accumulated below, so they are cleared first to keep
                ' reruns from doubling them.
                Supps("PurValMtd").Value = 0
                Supps("FOBValMtd").Value = 0
                Supps("PaidMtd").Value = 0
                Supps("PurValYtd").Value = 0
                Supps("FOBValYtd").Value = 0
                Supps("PaidYtd").Value = 0

                Supps("PurValLy").Value = 0
                Supps("FOBValLy").Value = 0
                Supps("PaidLy").Value = 0

                Dim mth As Integer = ppmth
                Dim yr As Integer = ppyr
                Dim avSale As Double = 0
                For c As Integer = 1 To 24
                    Dim inLY As Integer = 0
                    Dim inYTD As Integer = 0
                    Dim inMTD As Integer = 0
                    If mth = ppmth And yr = ppyr Then inMTD = 1
                    ' Months fewer than 12 before eMth are YTD. Months 12 to 23 before it are last
                    ' year, as in the customer loop.
                    If (eMth - ((yr * 12) + mth)) < 12 Then inYTD = 1
                    If (eMth - ((yr * 12) + mth) < 24 And eMth - ((yr * 12) + mth) >= 12) Then inLY = 1
                    ' The supplier code is taken from the current record while it is in edit mode.
                    SuppGr.Seek("=", Supps("SuppCode"), yr, mth)
                    If SuppGr.NoMatch = False Then
                        If inLY = 1 Then
                            Supps("PurValLy").Value = Val(Supps("PurValLy").Value & "") + Val(SuppGr("PurchVal").Value & "")
                            Supps("FOBValLy").Value = Val(Supps("FOBValLy").Value & "") + Val(SuppGr("PurchFOB").Value & "")
                            Supps("PaidLy").Value = Val(Supps("PaidLy").Value & "") + Val(SuppGr("PaidVal").Value & "")
                        End If
                        If inYTD = 1 Then
                            Supps("PurValYtd").Value = Val(Supps("PurValYtd").Value & "") + Val(SuppGr("PurchVal").Value & "")
                            Supps("FOBValYtd").Value = Val(Supps("FOBValYtd").Value & "") + Val(SuppGr("PurchFOB").Value & "")
                            Supps("PaidYtd").Value = Val(Supps("PaidYtd").Value & "") + Val(SuppGr("PaidVal").Value & "")
                        End If
                        If inMTD = 1 Then
                            Supps("PurValMtd").Value = Val(Supps("PurValMtd").Value & "") + Val(SuppGr("PurchVal").Value & "")
                            Supps("FOBValMtd").Value = Val(Supps("FOBValMtd").Value & "") + Val(SuppGr("PurchFOB").Value & "")
                            Supps("PaidMtd").Value = Val(Supps("PaidMtd").Value & "") + Val(SuppGr("PaidVal").Value & "")
                        End If
                        If c < 13 Then avSale = avSale + Val(SuppGr("PurchVal").Value & "")
                    End If
                    ' Steps back one month, wrapping month 1 to month 12 of the previous year.
                    mth = mth - 1
                    If mth < 1 Then
                        mth = 12
                        yr = yr - 1
                    End If
                Next
                ' Saves the supplier once, after all 24 months have been added.
                PBS.UpdateRec(Supps)

                strNext = Supps("SuppCode").Value & ""

                itemCount = itemCount + 1
                Supps.MoveNext()
                ' Stops after maxRecords suppliers when the limit is positive.
                If maxRecords > 0 And itemCount >= maxRecords Then Exit While
            End While
            ' A cleared value tells the caller that no suppliers remain.
            If Supps.EOF = True Then strNext = ""
            Supps.Close()
            SuppGr.Close()
            pbsDb.Close()
            ChDir(oldDir)
            If Mid(oldDir, 2, 1) = ":" Then ChDrive(Mid(oldDir, 1, 1))
            Return strNext

        Catch ex As Exception
            ' Returns the exception text with the same "!" prefix the callers test for.
            Return "!" & ex.Message

        End Try


    End Function

End Class
