Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.HttpServerUtility

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by every call on this class. It serialises the section below that changes the
    ''' process-wide current directory and drive, so two requests cannot interleave their ChDir and
    ''' ChDrive calls or restore each other's saved folder.
    ''' </summary>
    Private Shared ReadOnly dirLock As New Object


    ''' <summary>
    ''' Rebuilds the per-product movement totals from the stock transactions of the month that holds
    ''' dxDate. dxDate must fall in the same month and year as Info.PbsDate. It returns "Success",
    ''' or a message that starts with "!" when the date check or any database step fails.
    ''' </summary>
    <WebMethod()> _
    Public Function CalcProductReconciliation(ByVal dxDate As String, ByVal dbLocation As String) As String
        'Fwd Trns
        'occurs if Stkcard.Issuedate > PbsDate
        '  Fwd IE, qty & val, SmplQty, ProdQty, IEVal and InStkVal are reduced by their issue
        '  Fwd GI, qty & val, SmplQty, ProdQty, SmplVal, ProdVal and InStkVal are increased by their receipts
        'Stock Level Adjustment
        'From the last Stk Take to the present time:
        'If an IE is encountered: StkLvl = StkLvl + qty issued
        'If a GI is encountered: StkLvl = StkLvl - qty received

        Dim db As New DAO.DBEngine
        Dim statusMessage As String
        Dim daoProduct As DAO.Recordset
        Dim daoStkTrans As DAO.Recordset
        Dim daoTempStkTrans As DAO.Recordset
        Dim daoInfo As DAO.Recordset
        Dim daoBusInfo As DAO.Recordset
        Dim X As Integer = 0

        ' A location of "." means the application's base directory.
        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        ' Relative form: "./data/pbs" becomes BaseDirectory & "data/pbs". Mid from character 3
        ' drops the leading "./", and the slashes are then turned into backslashes.
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A non-empty name with no backslash is treated as a dotted path. For example, "data.pbs"
        ' becomes "data\pbs", and "pbsvb" (no dot) becomes "\pbsvb".
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        '   set to default location
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If

        ' A trailing backslash is required because "pbs.mdb" is appended directly to this path.
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        ' The lock is held for the whole reconciliation, including all database work, so
        ' concurrent calls run one after another.
        SyncLock dirLock
        '1st change folder (must be before changedrive)
        Dim s As String = CurDir()
        ' The previous folder is kept in s so that the Finally block can restore it. The folder is
        ' changed before the drive so that the drive switch lands in the folder just selected.
        ChDir(dbLocation)
        'change the drive
        If Mid(dbLocation, 2, 1) = ":" Then
            ' This applies only to paths with a drive letter. For "c:\pbsvb\", the drive becomes
            ' "c".
            ChDrive(Mid(dbLocation, 1, 1))
        End If

        ' Declared outside the Try so that the Catch block can pass it to PBS.CloseAll even when
        ' OpenDatabase itself failed.
        Dim daoDBLocation As DAO.Database
        Try
        ' Opened non-exclusive and read-write, since Product rows are updated below. The password
        ' comes from dbPwd.
        daoDBLocation = db.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)

        'get pbsdate
        daoInfo = daoDBLocation.OpenRecordset("Select PbsDate from Info")

        ' Activated999 decides which qualifier, pbs or pbo, every stktrans and pbstrans query
        ' below uses.
        daoBusInfo = daoDBLocation.OpenRecordset("Select Activated999 from Businfo")
        Dim in999 As Boolean = CBool(daoBusInfo.Fields("Activated999").Value)
        daoBusInfo.Close()

        ' PbsDate is taken as the last stock-take date. dxDate is the end of the range used for
        ' the forward passes.
        Dim LastStkTakeDate As Date = CDate(daoInfo.Fields("PbsDate").Value)
        Dim lastDayOfStkTake As Date = CDate(dxDate)

        daoInfo.Close()

        ' Both month and year must match. PbsDate in month M of year Y accepts any dxDate in month
        ' M of year Y and rejects the same month in another year.
        If Month(LastStkTakeDate) <> Month(lastDayOfStkTake) Or Year(LastStkTakeDate) <> Year(lastDayOfStkTake) Then
            daoDBLocation.Close()
            ' This early return still runs the Finally block, so the folder and drive are
            ' restored.
            Return "!The date should be in the month of " & LastStkTakeDate.ToString
        End If

        ' Table-type recordset on the Part index, so that the loops below can Seek each
        ' transaction's part directly.
        daoProduct = daoDBLocation.OpenRecordset("Product")
        daoProduct.Index = "Part"

            Dim firstStkTransUID As Double = 0
            ' The day is forced to 01 and the string is parsed back, giving the first day of
            ' dxDate's month. Both dates are then formatted as dd/MMM/yyyy for the #...# date
            ' literals in the SQL.
            Dim currentDate As Date = CDate(Format(lastDayOfStkTake, "01/MMM/yyyy"))
            Dim firstdayOfthisMonth As String = currentDate.ToString("dd/MMM/yyyy")
            Dim lastDayOflastStkTake As String = lastDayOfStkTake.ToString("dd/MMM/yyyy")
            Dim sqlSelectStkTransUID As String
            Dim sqlSelectInvDate As String
            If in999 = False Then
                ' Earliest pbstrans-linked stock transaction dated on or after the month start,
                ' ordered by date and then uid.
                sqlSelectStkTransUID = "SELECT top 1 date,stktrans.uid as stktransuid" &
                                   " ,pbstrans.uid as pbstransuid,pbstrans.duedate " &
                                   " from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id" &
                                   " where date >= #" & firstdayOfthisMonth & "#" &
                                   " order by date asc ,stktrans.uid asc"
                ' Earliest ST-type transaction whose duedate is on or after the month start.
                sqlSelectInvDate = "SELECT  top 1 duedate, uid as stktransuid" &
                                   " from pbs.stktrans where duedate>= #" & firstdayOfthisMonth & "#" &
                                   " and trntype='ST' order by duedate asc ,stktrans.uid asc"
            Else
                sqlSelectStkTransUID = "SELECT top 1 date,stktrans.uid as stktransuid" &
                                   " ,pbstrans.uid as pbstransuid,pbstrans.duedate " &
                                   " from pbo.pbstrans inner join pbo.stktrans on stktrans.id = pbstrans.id" &
                                   " where  date >= #" & firstdayOfthisMonth & "#" &
                                   " order by date asc ,stktrans.uid asc"
                sqlSelectInvDate = "SELECT  top 1 duedate, uid as stktransuid" &
                                   " from pbo.stktrans where duedate>= #" & firstdayOfthisMonth & "#" &
                                   " and trntype='ST' order by duedate asc ,stktrans.uid asc"
            End If
            Dim daoStkTransUID As DAO.Recordset = daoDBLocation.OpenRecordset(sqlSelectStkTransUID)

            Dim daoInvDate As DAO.Recordset = daoDBLocation.OpenRecordset(sqlSelectInvDate)
            ' firstStkTransUID stays 0 when neither query returns a row.
            If daoStkTransUID.RecordCount > 0 Then
                firstStkTransUID = daoStkTransUID.Fields("stktransuid").Value
            End If

            If daoInvDate.RecordCount > 0 Then
                ' The smaller of the two UIDs wins, unless the first query found nothing. For
                ' example, 500 and 480 give 480, and 0 and 480 give 480.
                If daoInvDate.Fields("stktransuid").Value < firstStkTransUID Or firstStkTransUID = 0 Then
                    firstStkTransUID = daoInvDate.Fields("stktransuid").Value
                End If
            End If

            daoStkTransUID.Close()
            daoInvDate.Close()

            ' When no transaction starts the month, the Product table is left untouched and the
            ' call still reports Success.
            If firstStkTransUID > 0 Then
                'Set records in Product table to 0
                Dim sqlProduct As String = "Select"
                ' Selects only products that carry any non-zero movement or forward total, or
                ' whose opening and closing figures disagree with OpenQty, OpenVal or
                ' InStkQty*AveCost by more than 0.01.
                sqlProduct = sqlProduct & " IEQty,GIQty,STQty,TIQty,KTQty,IEVal," &
                                                    " GIVal,STVal,TIVal,KTVal,FwdIEQty," &
                                                    " FwdIEVal,FwdGIQty, FwdGIVal" &
                                                    ", OpeningQty,OpeningVal, ClosingQty,ClosingVal, InStkQty, InStkVal, OpenQty, OpenVal, AveCost "
                sqlProduct = sqlProduct & " from Product"
                sqlProduct = sqlProduct & " where (ieqty <>0 or giqty <>0 or stqty <>0 or ktqty <>0 or tiqty <>0 or ieval <>0 or gival <>0 or stval <>0 or ktval <>0 or tival <>0 or fwdieqty<>0 or fwdieval<>0 or fwdgiqty<>0 or fwdgival<>0"
                sqlProduct = sqlProduct & " or instkqty<>closingqty or openingqty<>openqty  or openingval<>openval or (closingval- (instkqty * avecost) <-.01 or  closingval - (instkqty * avecost) >.01))"
                daoTempStkTrans = daoDBLocation.OpenRecordset(sqlProduct)
                If daoTempStkTrans.RecordCount > 0 Then
                    daoTempStkTrans.MoveFirst()
                    While Not daoTempStkTrans.EOF
                        ' Every selected row is reset before re-accumulation. Movement and forward
                        ' totals go to zero, opening figures are copied from OpenQty and OpenVal,
                        ' and closing figures are taken from the current stock.
                        EditRec(daoTempStkTrans)
                        daoTempStkTrans.Fields("IEQty").Value = 0
                        daoTempStkTrans.Fields("GIQty").Value = 0
                        daoTempStkTrans.Fields("STQty").Value = 0
                        daoTempStkTrans.Fields("TIQty").Value = 0
                        daoTempStkTrans.Fields("KTQty").Value = 0
                        daoTempStkTrans.Fields("IEVal").Value = 0
                        daoTempStkTrans.Fields("GIVal").Value = 0
                        daoTempStkTrans.Fields("STVal").Value = 0
                        daoTempStkTrans.Fields("TIVal").Value = 0
                        daoTempStkTrans.Fields("KTVal").Value = 0
                        daoTempStkTrans.Fields("OpeningQty").Value = 0
                        daoTempStkTrans.Fields("OpeningVal").Value = 0
                        daoTempStkTrans.Fields("ClosingQty").Value = 0
                        daoTempStkTrans.Fields("ClosingVal").Value = 0
                        daoTempStkTrans.Fields("FwdIEQTY").Value = 0
                        daoTempStkTrans.Fields("FwdIEVal").Value = 0
                        daoTempStkTrans.Fields("FwdGIQTY").Value = 0
                        daoTempStkTrans.Fields("FwdGIVal").Value = 0
                        ' Val(x & "") turns a null field into 0. For example, InStkQty 12 and
                        ' AveCost 2.50 give InStkVal and ClosingVal of 30.
                        daoTempStkTrans.Fields("InStkVal").Value = Val(daoTempStkTrans.Fields("InStkQty").Value & "") * Val(daoTempStkTrans.Fields("AveCost").Value & "")
                        daoTempStkTrans.Fields("OpeningQty").Value = Val(daoTempStkTrans.Fields("OpenQty").Value & "")
                        daoTempStkTrans.Fields("OpeningVal").Value = Val(daoTempStkTrans.Fields("OpenVal").Value & "")
                        daoTempStkTrans.Fields("ClosingQty").Value = Val(daoTempStkTrans.Fields("InStkQty").Value & "")
                        daoTempStkTrans.Fields("ClosingVal").Value = Val(daoTempStkTrans.Fields("InStkQty").Value & "") * Val(daoTempStkTrans.Fields("AveCost").Value & "")

                        UpdateRec(daoTempStkTrans)
                        daoTempStkTrans.MoveNext()
                    End While
                End If
                daoTempStkTrans.Close()

                'Calc the In Stk Level in Stktrans and Product tables
                Dim inSelect As String
                ' Second pass. It reads every IE, TI, GI, KM and ST row from firstStkTransUID
                ' onward, in uid order, and adds each into its product's totals.
                If (in999 = False) Then
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"

                    inSelect = inSelect & " where stktrans.UID >= " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                Else
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"

                    inSelect = inSelect & " where stktrans.UID >= " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                End If
                daoStkTrans = daoDBLocation.OpenRecordset(inSelect)
                If daoStkTrans.RecordCount > 0 Then
                    daoStkTrans.MoveFirst()
                    While Not daoStkTrans.EOF

                        ' Transactions whose Part has no Product row are skipped without error.
                        daoProduct.Seek("=", daoStkTrans.Fields("Part").Value & "")
                        If daoProduct.NoMatch = False Then
                            EditRec(daoProduct)
                            ' IE and TI both count as issues. Their value is Supp*Cost, so Supp 4
                            ' at Cost 1.25 adds 5 to IEVal.
                            If daoStkTrans.Fields("Trntype").Value & "" = "IE" Or daoStkTrans.Fields("Trntype").Value & "" = "TI" Then
                                daoProduct.Fields("IEQty").Value = Val(daoProduct.Fields("IEQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                daoProduct.Fields("IEVal").Value = Val(daoProduct.Fields("IEVal").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "") * Val(daoStkTrans.Fields("Cost").Value & "")
                            End If

                            ' GI and ST values come from the transaction's Nett amount, not from
                            ' quantity times cost.
                            If daoStkTrans.Fields("Trntype").Value & "" = "GI" Then
                                daoProduct.Fields("GIQty").Value = Val(daoProduct.Fields("GIQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                daoProduct.Fields("GIVal").Value = Val(daoProduct.Fields("GIVal").Value & "") + Val(daoStkTrans.Fields("Nett").Value & "")
                            End If

                            If daoStkTrans.Fields("Trntype").Value & "" = "ST" Then
                                daoProduct.Fields("STQty").Value = Val(daoProduct.Fields("STQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                daoProduct.Fields("STVal").Value = Val(daoProduct.Fields("STVal").Value & "") + Val(daoStkTrans.Fields("Nett").Value & "")
                            End If

                            ' For KM, a non-blank SuppPart subtracts and a blank one adds. Both
                            ' are valued at the product's AveCost as it stands now, so Supp 3 with
                            ' AveCost 2 moves KTVal by 6.
                            If daoStkTrans.Fields("Trntype").Value & "" = "KM" Then
                                If Trim(daoStkTrans.Fields("SuppPart").Value & "") <> "" Then
                                    daoProduct.Fields("KTQty").Value = Val(daoProduct.Fields("KTQty").Value & "") - Val(daoStkTrans.Fields("Supp").Value & "")
                                    daoProduct.Fields("KTVal").Value = Val(daoProduct.Fields("KTVal").Value & "") - Val(daoProduct.Fields("AveCost").Value & "") * Val(daoStkTrans.Fields("Supp").Value & "")
                                Else
                                    daoProduct.Fields("KTQty").Value = Val(daoProduct.Fields("KTQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                    daoProduct.Fields("KTVal").Value = Val(daoProduct.Fields("KTVal").Value & "") + Val(daoProduct.Fields("AveCost").Value & "") * Val(daoStkTrans.Fields("Supp").Value & "")
                                End If
                            End If
                            UpdateRec(daoProduct)
                        End If
                        daoStkTrans.MoveNext()
                    End While
                End If
                daoStkTrans.Close()

                'Build the FwdTrns
                'FwdTrns contains information between the STkTake date to the present date

                If (in999 = False) Then
                    ' Third pass. Rows before firstStkTransUID whose duedate lies between the
                    ' month start and dxDate are added into the Fwd fields. Only IE, TI and GI
                    ' rows change anything here.
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    inSelect = inSelect & " where (duedate >=# " & firstdayOfthisMonth & "# and duedate <=# " & lastDayOflastStkTake & "#) and stktrans.UID < " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                Else
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    inSelect = inSelect & " where (duedate >=# " & firstdayOfthisMonth & "# and duedate <=# " & lastDayOflastStkTake & "#) and stktrans.UID < " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                End If
                daoStkTrans = daoDBLocation.OpenRecordset(inSelect)
                If daoStkTrans.RecordCount > 0 Then
                    daoStkTrans.MoveFirst()
                    While Not daoStkTrans.EOF
                        daoProduct.Seek("=", daoStkTrans.Fields("Part").Value & "")
                        If daoProduct.NoMatch = False Then
                            EditRec(daoProduct)
                            'qty
                            If daoStkTrans.Fields("Trntype").Value & "" = "IE" Or daoStkTrans.Fields("Trntype").Value & "" = "TI" Then
                                daoProduct.Fields("FwdIEQty").Value = Val(daoProduct.Fields("FwdIEQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                'value
                                daoProduct.Fields("FwdIEVal").Value = Val(daoProduct.Fields("FwdIEVal").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "") * Val(daoStkTrans.Fields("Cost").Value & "")
                            End If

                            If daoStkTrans.Fields("Trntype").Value & "" = "GI" Then
                                daoProduct.Fields("FwdGIQty").Value = Val(daoProduct.Fields("FwdGIQty").Value & "") + Val(daoStkTrans.Fields("Supp").Value & "")
                                daoProduct.Fields("FwdGIVal").Value = Val(daoProduct.Fields("FwdGIVal").Value & "") + Val(daoStkTrans.Fields("Nett").Value & "")
                            End If
                            UpdateRec(daoProduct)
                        End If
                        daoStkTrans.MoveNext()
                    End While
                End If
                daoStkTrans.Close()

                'NOTE: do not need to consider tran changes after the begin of the month.
                'below procedure handle the fwd issues in the future only.
                If (in999 = False) Then
                    ' Fourth pass. Rows from firstStkTransUID onward whose duedate lies outside
                    ' the month start to dxDate range are subtracted from the Fwd fields. For
                    ' example, a GI of 10 due after dxDate is counted in GIQty by the second pass
                    ' and gives FwdGIQty -10 here.
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbs.Stktrans"
                    inSelect = inSelect & " where (duedate<# " & firstdayOfthisMonth & "# or  duedate ># " & lastDayOflastStkTake & "#) and stktrans.UID >= " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                Else
                    inSelect = "Select part,supppart,trntype,supp,cost,price,nett from Pbo.Stktrans"
                    inSelect = inSelect & " where (duedate<# " & firstdayOfthisMonth & "# or  duedate ># " & lastDayOflastStkTake & "#) and stktrans.UID >= " & firstStkTransUID & " and (trntype='IE' or trntype = 'TI' or trntype = 'GI' or trntype ='KM' or trntype = 'ST')"
                    inSelect = inSelect & " order by stktrans.uid"
                End If

                daoStkTrans = daoDBLocation.OpenRecordset(inSelect)
                If daoStkTrans.RecordCount > 0 Then
                    daoStkTrans.MoveFirst()
                    While Not daoStkTrans.EOF
                        daoProduct.Seek("=", daoStkTrans.Fields("Part").Value & "")
                        If daoProduct.NoMatch = False Then
                            EditRec(daoProduct)
                            'qty
                            If daoStkTrans.Fields("Trntype").Value & "" = "IE" Or daoStkTrans.Fields("Trntype").Value & "" = "TI" Then
                                daoProduct.Fields("FwdIEQty").Value = Val(daoProduct.Fields("FwdIEQty").Value & "") - Val(daoStkTrans.Fields("Supp").Value & "")

                                'value
                                daoProduct.Fields("FwdIEVal").Value = Val(daoProduct.Fields("FwdIEVal").Value & "") - (Val(daoStkTrans.Fields("Supp").Value & "") * Val(daoStkTrans.Fields("Cost").Value & ""))

                            End If

                            If daoStkTrans.Fields("Trntype").Value & "" = "GI" Then
                                daoProduct.Fields("FwdGIQty").Value = Val(daoProduct.Fields("FwdGIQty").Value & "") - Val(daoStkTrans.Fields("Supp").Value & "")

                                daoProduct.Fields("FwdGIVal").Value = Val(daoProduct.Fields("FwdGIVal").Value & "") - Val(daoStkTrans.Fields("Nett").Value & "")

                            End If
                            UpdateRec(daoProduct)

                        End If
                        daoStkTrans.MoveNext()
                    End While
                End If
                daoStkTrans.Close()
            End If

            ' Both handles are closed before the folder is restored, so the database file is
            ' released while still addressed from its own folder.
            daoProduct.Close()
            daoDBLocation.Close()

            ChDir(s)
            'change the drive
            If Mid(s, 2, 1) = ":" Then
                ChDrive(Mid(s, 1, 1))
            End If
            statusMessage = Trim("Success")
        Catch ex As Exception
            ' Every handle, whether opened or not, is passed to PBS.CloseAll before the error text
            ' is built.
            PBS.CloseAll(daoInfo, daoBusInfo, daoTempStkTrans, daoStkTrans, daoProduct, daoDBLocation)

            ' The "!" prefix matches the month-check message, so callers can detect any failure
            ' from the first character.
            statusMessage = "!" & ex.Message
        Finally
            ' This runs on every exit path, including the early month-mismatch return and
            ' exceptions, and puts back the folder and drive saved in s.
            ChDir(s)
            'change the drive
            If Mid(s, 2, 1) = ":" Then
                ChDrive(Mid(s, 1, 1))
            End If
        End Try
        End SyncLock
        Return statusMessage
    End Function
End Class
