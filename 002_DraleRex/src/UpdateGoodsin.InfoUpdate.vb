' Builds the goods-in line list for one transaction and hands it to SQL Server, and manages the
' DAO recordsets and batch numbering used by the older Access path. CreateTrnList turns each entry
' of the stkO order array into a DataTable row, then deletes the TrnList rows for trnID and calls
' GenTrnList with the table, both inside one transaction. InfoUpdateSQL assigns recBatchNo and
' trnID, which CreateTrnList reads, so it has to run before the list is built. OpenRecordsets
' fills the shared recordset fields that CloseRecordsets later closes, so the two must be called
' as a pair and in that order.
Imports System.Data.SqlClient

Partial Public Class UpdateGoodsin
    'Pbo Recordsets

    Public Function CreateTrnList() As Boolean
        Try
            ' The SELECT supplies the first columns of the table passed as a table-valued
            ' parameter, and the added columns follow them. SQL Server matches such a table to its
            ' type by column position, so a column inserted out of order here would shift every
            ' later value.
            Dim GIL As New DataTable
            s = "SELECT "
            s += "ID, Lne,Part,[Desc],Ord,Supp,BkOrd,TaxCode,"
            s += "RefPrice,Disc,Price,Nett, Cost, Profit, SerialNo, RefNote, PartsLabour,FOB,PreTaxPrice,TaxPrice,Freight,SalesTax"
            s += " from STKTRANS where ID ='Z1'"
            GIL = PBS.getD(s).Tables(0)

            'Add additional columns
            GIL.Columns.Add("RefPart", GetType(System.String))
            GIL.Columns.Add("DutyRate", GetType(System.Double))
            GIL.Columns.Add("Markup", GetType(System.String))
            GIL.Columns.Add("Price1", GetType(System.Double))
            GIL.Columns.Add("Price2", GetType(System.Double))
            GIL.Columns.Add("Price3", GetType(System.Double))
            GIL.Columns.Add("Price4", GetType(System.Double))
            GIL.Columns.Add("Price5", GetType(System.Double))
            GIL.Columns.Add("Price6", GetType(System.Double))
            GIL.Columns.Add("StktransUID", GetType(System.Double))
            GIL.Columns.Add("ProductUID", GetType(System.Double))
            GIL.Columns.Add("ProdGrphUID", GetType(System.Double))
            GIL.Columns.Add("ProdAltUID", GetType(System.Double))
            GIL.Columns.Add("ProdCsgnUID", GetType(System.Double))
            GIL.Columns.Add("ProdLcnUID", GetType(System.Double))
            GIL.Columns.Add("CsgnGrphUID", GetType(System.Double))
            GIL.Columns.Add("KitCost", GetType(System.Double))
            GIL.Columns.Add("PkSize", GetType(System.String))
            GIL.Columns.Add("PackSlip", GetType(System.String)) 'eg {Y=1,C=2,0=3}

            Dim new_row As DataRow
            Dim Indx As Integer = 1
            Dim TPC As Single       'Tax Percentage Code : eg 12%=1.12
            Dim insertCount As Integer

            ' Index 0 of stkO is skipped, so an array of length 0 or 1 gives an empty list. A
            ' Nothing array throws on Length and ends in the Catch, which returns False.
            For x As Integer = 1 To stkO.Length - 1
                new_row = GIL.NewRow
                new_row.Item("ID") = trnID
                ' Appending "" turns a Nothing value into an empty string, and Val then yields 0.
                ' Val also reads only the leading number, so "12abc" becomes 12.
                new_row.Item("Lne") = Val(PBS.getO(stkO, x, "Lne") & "")
                new_row.Item("Part") = Trim(PBS.getO(stkO, x, "Part") & "")
                new_row.Item("Desc") = Trim(PBS.getO(stkO, x, "Desc") & "")
                new_row.Item("Ord") = Val(PBS.getO(stkO, x, "Ord") & "")
                new_row.Item("Supp") = Val(PBS.getO(stkO, x, "Supp") & "")
                new_row.Item("BkOrd") = Val(PBS.getO(stkO, x, "BOrd") & "")

                new_row.Item("TaxCode") = Trim(PBS.getO(stkO, x, "TaxCode") & "")
                TPC = CSng(TaxPCSQL(PBS.getO(stkO, x, "TaxCode")))
                new_row.Item("RefPrice") = 0
                new_row.Item("Disc") = ""
                new_row.Item("Price") = Val(PBS.getO(stkO, x, "PreTax"))
                new_row.Item("Nett") = Val(PBS.getO(stkO, x, "Nett"))
                new_row.Item("Cost") = 0
                new_row.Item("Profit") = 0
                new_row.Item("SerialNo") = Trim(PBS.getO(stkO, x, "SerialNo") & "")
                new_row.Item("RefNote") = Trim(PBS.getO(stkO, x, "CustomerPart") & "")
                new_row.Item("PartsLabour") = Trim(PBS.getO(stkO, x, "PartsLabour") & "")

                new_row.Item("FOB") = 0
                new_row.Item("PreTaxPrice") = Val(PBS.getO(stkO, x, "PreTax"))
                new_row.Item("TaxPrice") = 0
                new_row.Item("Freight") = Val(PBS.getO(stkO, x, "Freight") & "")
                new_row.Item("SalesTax") = Val(PBS.getO(stkO, x, "SalesTax"))
                new_row.Item("RefPart") = PBS.getO(stkO, x, "SuppPart")

                new_row.Item("DutyRate") = 0
                new_row.Item("Markup") = PBS.getO(stkO, x, "MU")

                new_row.Item("Price1") = Val(PBS.getO(stkO, x, "Price1"))
                new_row.Item("Price2") = Val(PBS.getO(stkO, x, "Price2"))
                new_row.Item("Price3") = Val(PBS.getO(stkO, x, "Price3"))
                new_row.Item("Price4") = Val(PBS.getO(stkO, x, "Price4"))
                new_row.Item("Price5") = Val(PBS.getO(stkO, x, "Price5"))
                new_row.Item("Price6") = Val(PBS.getO(stkO, x, "Price6"))

                new_row.Item("StktransUID") = Val(PBS.getO(stkO, x, "UID") & "")
                new_row.Item("ProductUID") = 0
                new_row.Item("ProdGrphUID") = 0
                new_row.Item("ProdAltUID") = 0
                new_row.Item("ProdCsgnUID") = 0
                new_row.Item("ProdLcnUID") = 0
                new_row.Item("CsgnGrphUID") = 0

                new_row.Item("KitCost") = (-1)

                new_row.Item("PkSize") = Trim(PBS.getO(stkO, x, "PkSize") & "")
                new_row.Item("PackSlip") = Trim(PBS.getO(stkO, x, "PackSlip") & "")
                GIL.Rows.Add(new_row)
            Next
            'Ready to insert into TRNList table
            'First Delete any existing items from trnList
            s = "Delete TrnList where ID = '" & Replace(trnID, "'", "''") & "'"
            ' The delete and the procedure run on one connection in a shared transaction.
            ' If GenTrnList fails, the transaction is rolled back, the old list is kept and
            ' the function returns False.
            Using con As New SqlConnection(PBS.SQLConnectionString)
                ' The transaction opened below is bound to this connection, and both commands are
                ' enlisted in it. A command that used the connection without the transaction would
                ' fail.
                con.Open()
                Using tran As SqlTransaction = con.BeginTransaction()
                    Using delCmd As New SqlCommand(s, con, tran)
                        ' UpdatedRecords holds the number of TrnList rows removed for this ID,
                        ' which is 0 when the list is new.
                        UpdatedRecords = delCmd.ExecuteNonQuery()
                    End Using

                    Using cmd As SqlCommand = New SqlCommand("GenTrnList", con, tran)
                        cmd.CommandType = CommandType.StoredProcedure
                        Dim param As SqlParameter
                        ' AddWithValue given a DataTable creates a Structured parameter, which is
                        ' the form GenTrnList receives as @trn.
                        param = cmd.Parameters.AddWithValue("@trn", GIL)
                        insertCount = cmd.ExecuteNonQuery()
                    End Using
                    tran.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Unlike the other methods here, which put the message in errorMessage, this one
            ' writes it to the error log.
            PBS.logError("CreateTrnList", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both Access files are opened from dbLocation with the same password. Each Index assignment
    ''' below selects the key that later Seek calls on that recordset use.
    ''' </summary>
    Private Sub OpenRecordsets()
        'Pbs DataBases and recordsets
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")

        ' The activation flag is read from the BusInfo record the recordset sits on when it is
        ' opened.
        Activated999 = CBool(Businfoset.Fields("Activated999").Value)          'Get Current Activation Status
        If Activated999 Then trn999DB = "PBO.MDB" Else trn999DB = "PBS.MDB"
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")

        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")

        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")  'Plan Order
        KitInvSet = Pbsdb.OpenRecordset("Kit")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")


        csgnareaset.Index = "Area"

        StkOrderSet.Index = "UID"
        SOInvSet.Index = "SOPart"

        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        KitInvSet.Index = "KitCode"
        InvPmtSet.Index = "Reference"
        ' Moving to the first record lets the single-record settings tables be read straight from
        ' their fields.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        'General Ledger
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
    ''' The recordsets are closed before their databases. If any close throws, the rest are skipped
    ''' and the function returns False. Calling this without a prior OpenRecordsets throws on the
    ''' first Nothing field, which is also caught.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            PbsSet.Close()
            GIStkSet.Close()
            PGrphSet.Close()
            CsgnGrphSet.Close()
            SGrphset.Close()
            Altset.Close()
            CsgnSet.Close()
            InvPmtSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            KitInvSet.Close()
            csgnareaset.Close()
            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()

            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function InfoUpdateDAO() As Boolean
        Try
            ' When DelDocket is 2, recBatchNo keeps its current value and no new batch number is
            ' taken.
            If DelDocket = 2 Then Return True
            'Calculate next batch no
            recBatchNo = NextBatchNoDAO(-1)
            Return True

        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function InfoUpdateSQL() As Boolean
        Try
            ' As in the DAO version, DelDocket 2 reuses the existing recBatchNo. The ID below is
            ' built in either case.
            If DelDocket <> 2 Then recBatchNo = NextBatchNoSQL(-1)
            ' Str puts a leading space before a positive number, and Trim removes it. For example,
            ' recBatchNo 57 gives Str " 57" and trnID "GI57".
            trnID = "GI" & Trim(Str(recBatchNo))
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
