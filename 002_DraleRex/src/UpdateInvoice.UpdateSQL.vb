' Posts one invoice, credit, transfer-type sale or consignment grade to SQL Server. Settings come
' from the Info, PbsInfo and BusInfo tables via getD, and the entered invoice values come from
' getO on pbsO. The update statements are queued with writeD between a fresh StringWriter in w and
' a single UpdateD call, framed by BEGIN TRAN T1 and COMMIT TRAN T1. InfoUpdateSQL must run first,
' because it sets trnID, which the recost statement and the later steps rely on. The DAO region
' opens and closes the Access recordsets and allocates numbers through NextNumberSeriesDAO.
Option Strict Off
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports DAO

Partial Public Class UpdateInvoice

    ''' <summary>
    ''' Any exception in a step, including a step returning False, ends the method with Status set
    ''' to "!" plus the message. No further statements are queued after that point, and UpdateD is
    ''' not reached.
    ''' </summary>
    Private Sub UpdateInvoiceSQL()
        Try
            Dim Watch As New Stopwatch
            Watch.Start()

            ' Only row 0 of each settings table is read below, so each table is treated as a
            ' single settings row.
            InfoDS = getD("Select PbsDate,CsgnWH,CsgnYN,RoundTo,BOSystem,CutYN,PeriodNo,YearNo,COSupply,AutoKit,KitFromCsgn from Info")
            PbsinfoDS = getD("Select GSTIncPrice,SupressKitTrn,ActivePartsOnly,EnforceInvoiceSalesperson,GLSalesYN,IndustryStyle,KitCheckStockLvl,TaxRateA,TaxRateB,TaxRateC,TaxRateD,TaxRateE,TaxRateG,TaxRateG,TaxRateH,KitCheckStockLvl from PbsInfo")
            BusinfoDS = getD("Select TrackSerialNumbers,ReCostItem,SyncLocationQty,SalesIncludeUsage,TIUsage,IECOZero,RewardPointsperDollar,CsgnInvoiceNumbers,CsgnLocalCosts,POSRounding,CsgnTfrCO from BusInfo")

            ' Concatenating with "" turns a DBNull column into an empty string before Trim, and
            ' Val of an empty string gives 0.
            PbsDate = Trim(InfoDS.Tables(0).Rows(0).Item("PbsDate") & "")
            CsgnYN = CBool(InfoDS.Tables(0).Rows(0).Item("CsgnYN"))
            CsgnWH = Trim(InfoDS.Tables(0).Rows(0).Item("CsgnWH") & "")
            RoundTo = CSng(Val(InfoDS.Tables(0).Rows(0).Item("RoundTo") & ""))
            PrimaryGSTRate = CSng(Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & ""))
            GSTInvPrice = Val(PbsinfoDS.Tables(0).Rows(0).Item("GSTIncPrice") & "")
            ' Any non-zero stored value counts as tracking serial numbers.
            TrackSerialNumbers = (Val(BusinfoDS.Tables(0).Rows(0).Item("TrackSerialNumbers")) <> 0)
            CsgnIE = getO(pbsO, 1, "CsgnIE")
            CsgnList = getO(pbsO, 1, "CsgnList")

            PBSUser = Trim(getO(pbsO, 1, "UserID"))
            Recall = getO(pbsO, 1, "Recall")
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            Scan = Val(getO(pbsO, 1, "Scan"))
            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(getO(pbsO, 1, "FreightSalesTax"))
            Tendered = Val(getO(pbsO, 1, "Tendered"))
            Change = Val(getO(pbsO, 1, "Change"))
            RoundingAmount = 0
            ' Rounding applies only to cash payments (Paymethod 1) where something was tendered.
            ' For example, Total 10.02, Tendered 20 and Change 10.00 give RoundingAmount -0.02 and
            ' Total 10.00.
            If BusinfoDS.Tables(0).Rows(0).Item("POSRounding") = True Then
                If Paymethod = 1 And Tendered <> 0 Then
                    'If cash then recalculate sales total to take into account rounding to 5 cent
                    RoundingAmount = Tendered - Change - Total 'Rounding Amount including Change if any
                    Total = Tendered - Change 'Sales total 
                End If
            End If

            InvPaid = Val(getO(pbsO, 1, "InvPaid")) 'InvFullyPaid, InvPart, InvNoPaid
            Note = Trim(getO(pbsO, 1, "Note"))
            DueDateDT = getO(pbsO, 1, "DueDate")
            EntryDateDT = getO(pbsO, 1, "EntryDate")
            ' CDate throws on a null or non-date PbsDate, which ends the update with a "!" status.
            PBSDateDT = CDate(InfoDS.Tables(0).Rows(0).Item("PbsDate"))
            ' PayDateDT is assigned only when the entered value parses as a date; otherwise it
            ' keeps whatever value it already had.
            If IsDate(getO(pbsO, 1, "PayDate")) Then PayDateDT = getO(pbsO, 1, "PayDate")
            COReference = Trim(getO(pbsO, 1, "COReference"))
            InvType = Trim(getO(pbsO, 1, "InvType")) 'I Invoice, C Credit, X Con Grade
            If InvType = "X" Then 'CG
                CsgnFrom = getO(pbsO, 1, "CsgnFrom") 'Location for CG if updated together with CO
                CsgnTo = CsgnList 'CG to consignment not common warehouse
                ' A result of -1 (True in VB) sends the grade to the "TRNST" location instead of
                ' the consignment list.
                If isTransitAreaSQL(CsgnFrom, CsgnList) = -1 Then
                    CsgnTo = "TRNST"
                End If
            Else
                CsgnFrom = CsgnList 'Location for Sales (or credits of sales) at CsgnWH
                CsgnTo = "" 'For no CG (transfer between consignments only leave Transfer From Field
            End If

            ApplyInvoiceNo = Trim(getO(pbsO, 1, "ApplyInvoiceNo"))
            Status = "Updating..."
            w = New StringWriter
            ' With XACT_ABORT ON, a runtime error anywhere in the batch rolls back the whole T1
            ' transaction in SQL Server.
            writeD("SET XACT_ABORT ON")
            writeD("BEGIN TRAN T1")
            writeD("SET ANSI_WARNINGS OFF") 'Prevent updating errors on long Note or Supply Code
            ' -1 is VB True, marking that the SQL transaction has been opened.
            DBBeginTrans = -1
            If Not InfoUpdateSQL() Then Throw New Exception("Error-InfoUpdate " & errorMessage)
            If Not CreateTrnList() Then Throw New Exception("Error Creating TrnList...")
            ' Kit expansion runs only when AutoKit is set, after TrnList exists and before
            ' recosting, so kit component lines can also be recosted.
            If InfoDS.Tables(0).Rows(0).Item("AutoKit") = True Then
                If Not UpdateKitsSQL() Then Throw New Exception("Error-KitUpdate " & errorMessage)
            End If
            ' Recosts the lines of this transaction from the product's average cost. For example,
            ' Supp 3, AveCost 2 and PreTaxPrice 5 give Cost 6 and Profit 15 - 6 = 9. Lines with
            ' Supp 0 or less, or AveCost 0 or less, keep their existing cost.
            sqlUpdate = "Update TrnList set TrnList.Cost = Product.AveCost*TrnList.Supp, TrnList.Profit= (TrnList.PreTaxPrice*Supp) - (Product.AveCost*TrnList.Supp)"
            sqlUpdate &= " from TrnList inner Join Product on Product.Part = TrnList.Part"
            ' Single quotes in trnID are doubled so the value stays one SQL string literal.
            sqlUpdate &= " where  TrnList.id ='" & Replace(trnID & "", "'", "''") & "' and TrnList.Supp > 0 and  Product.AveCost > 0 "
            If Not writeD(sqlUpdate) Then Throw New Exception("Product ReCost:" & errorMessage)
            ' A consignment grade updates consignment stock and skips the customer update. It
            ' deletes the order only when BusInfo.CsgnTfrCO is set.
            If InvType = "X" Then
                Status = "Updating Transactions..."
                If Not TrnUpdateSQL("CG") Then Throw New Exception("Error Updating  Stktrans..." & errorMessage)
                Status = "Updating Products..."
                If Not CsgnStkUpdateSQL() Then Throw New Exception("Error-CsgnUpdate " & errorMessage)
                Status = "Updating PBS Transactions..."
                If Not PbsUpdateSQL() Then Throw New Exception("Error-PBSUpdate " & errorMessage)
                If BusinfoDS.Tables(0).Rows(0).Item("CsgnTfrCO") = True Then
                    Status = "Deleting Order ..."
                    If Not OrderUpdateSQL() Then Throw New Exception("Error-Order Update " & errorMessage)
                End If
            Else
                Status = "Updating Transactions..."
                ' Transfer invoices post stock transactions under "TI". Invoices, credits and any
                ' other type post under "IE", matching the trnID prefixes set in InfoUpdateSQL.
                If InvType = "T" Then
                    If Not TrnUpdateSQL("TI") Then Throw New Exception("Error Updating  Stktrans..." & errorMessage)
                Else
                    If Not TrnUpdateSQL("IE") Then Throw New Exception("Error Updating  Stktrans..." & errorMessage)
                End If
                Status = "Updating Products."
                If Not StkUpdateSQL() Then Throw New Exception("Error-StkUpdate " & errorMessage)
                Status = "Updating PBS Transactions..."
                If Not PbsUpdateSQL() Then Throw New Exception("Error-PBSUpdate " & errorMessage)
                Status = "Updating Customers..."
                If Not CustomerUpdateSQL() Then Throw New Exception("Error-CustUpdate " & errorMessage)
                Status = "Deleting Order ..."
                If Not OrderUpdateSQL() Then Throw New Exception("Error-Order Update " & errorMessage)
            End If

            ' The posting counter is incremented inside the same transaction, so it advances only
            ' if the whole batch commits.
            writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")

            writeD("COMMIT TRAN T1")

            ' Rebuilds the queued text line by line with CRLF separators. Each line is prefixed by
            ' a line break, so the batch starts with a blank line.
            Dim sReader As New StringReader(w.ToString)
            s = ""
            Dim i As Integer
            While sReader.Peek >= 0
                s &= vbCrLf & sReader.ReadLine
                i += 1
            End While
            sReader.Close()
            w.Close()
            UpdatedRecords = UpdateD(s)
            ' UpdateD returning -1 is treated as a failed batch; any other value is kept as the
            ' updated record count.
            If UpdatedRecords = -1 Then Throw New Exception("Error Updating SQL " & errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub

#Region "DAO Methods"

    Private Sub OpenRecordsets()
        ' Both Access files share one password. PBS.Mdb holds the master tables, and PBO.Mdb holds
        ' the order-side PbsTrans and Stktrans.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")

        Activated999 = Businfoset.Fields("Activated999").Value
        ' When Activated999 is set, the main PbsTrans and Stktrans recordsets come from PBO.Mdb,
        ' and trn999DB records which file they came from.
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"

        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Markupset = Pbsdb.OpenRecordset("Markup")
        Grpset = Pbsdb.OpenRecordset("Group")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        ' BOSet and COrderSet open the same PBO Stktrans table but with different indexes (Part
        ' and UID), so each can Seek by its own key.
        BOSet = Pbodb.OpenRecordset("StkTrans")
        KitInvset = Pbsdb.OpenRecordset("Kit")
        COrderSet = Pbodb.OpenRecordset("Stktrans")
        ' A DAO table recordset needs its Index set before Seek can be used. That is why each
        ' lookup table is given one here.
        COrderSet.Index = "UID"
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"
        LcnSet = Pbsdb.OpenRecordset("ProdLcn")
        LcnSet.Index = "Part"
        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        StkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        Altset.Index = "ProdSupp"
        Markupset.Index = "Code"
        Grpset.Index = "Code"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"
        ' The settings recordsets are positioned on their first row so their fields can be read
        ' directly.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"
    End Sub

    ''' <summary>
    ''' Closes the recordsets and then both databases in a fixed order. If any Close throws, the
    ''' remaining ones stay open, errorMessage holds the message and the result is False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            PbsSet.Close()
            StkSet.Close()
            Custset.Close()
            PGrphSet.Close()
            CsgnSet.Close()
            CsgnGrphSet.Close()
            CGrphset.Close()
            Altset.Close()
            Markupset.Close()
            PrceSet.Close()
            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()
            PboSet.Close()
            Grpset.Close()
            InvPmtSet.Close()
            COInvSet.Close()
            BOSet.Close()
            KitInvset.Close()
            LcnSet.Close()
            COrderSet.Close()
            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function InfoUpdateDAO() As Boolean ' Gets the next invoice number
        Try
            Infoset.MoveFirst()
            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesDAO("I", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If
            If InvType = "T" Then
                InvoiceNo = NextNumberSeriesDAO("I", -1)
                trnID = "TI" & Trim(InvoiceNo)
            End If
            If InvType = "X" Then 'CG
                InvoiceNo = NextNumberSeriesDAO("X", -1)
                trnID = "CG" & Trim(InvoiceNo)
            End If
            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If

            Infoset.MoveFirst()
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "SQL Server Methods"


    ''' <summary>
    ''' Uses the same type-to-series and prefix mapping as InfoUpdateDAO, but through
    ''' NextNumberSeriesSQL. It runs first in UpdateInvoiceSQL so that trnID is set before TrnList
    ''' is built and recosted.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean ' Gets the next invoice number
        Try

            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesSQL("I", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If
            If InvType = "T" Then
                InvoiceNo = NextNumberSeriesSQL("I", -1)
                trnID = "TI" & Trim(InvoiceNo)
            End If
            If InvType = "X" Then 'CG
                InvoiceNo = NextNumberSeriesSQL("X", -1)
                trnID = "CG" & Trim(InvoiceNo)
            End If
            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesSQL("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
