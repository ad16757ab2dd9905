' Renames a customer code, or merges one customer into another, inside a DAO/Jet database named
' pbs.mdb. It checks a write lock, resolves the folder and opens the database, then takes one of
' two paths. A plain rename updates the code in place. A merge folds the source customer's monthly
' history and account balances into the target row, repoints references and deletes the source
' rows. All results are strings: "Success", or a message starting with "!" that callers can tell
' apart by its first character.
Option Strict Off
Option Explicit On

Imports DAO
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Partial Module DataAccess

    ''' <summary>
    ''' Returns "Success" or a "!"-prefixed message. Every early return closes whatever recordsets
    ''' and the database it opened before leaving. mergeYN picks rename versus merge, and DBLocation
    ''' is a folder that may start with "./".
    ''' </summary>
    Public Function changeCustCode(custFrom As String, custTo As String, mergeYN As Boolean, ByVal DBLocation As String) As String
        Dim dbe As New DAO.DBEngine
        Dim sql As String = ""
        ' Quotes are doubled for the SQL literals built below, so "AB'C" becomes "AB''C". Seek and
        ' the CustPrce QueryDef still use the raw values.
        Dim custFromSql As String = Replace(custFrom, "'", "''")
        Dim custToSql As String = Replace(custTo, "'", "''")

        Try
            Dim lockStatus As String = getLockStatus(DBLocation, "WRITE")
            ' A lock status whose first character is "!" is passed back unchanged as this
            ' function's own failure message.
            If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus

            Dim PBSDb As DAO.Database
            Dim dbName As String = "pbs.mdb"
            ' The path is lowercased before the "./" test, so "./Data" becomes "./data". With a
            ' base directory of "C:\App\" it then resolves to "C:\App\data".
            DBLocation = LCase(DBLocation)

            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim savePath As String = CurDir()
            ChDir(DBLocation)
            ' ChDir sets the folder on its drive, and ChDrive then makes that drive current when
            ' the path has a drive letter such as "d:".
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            PBSDb = dbe.OpenDatabase(DBLocation + "\" + dbName, False, False, ";pwd=" + dbPwd)

            Dim InfoRs As DAO.Recordset = PBSDb.OpenRecordset("Info")
            Dim csgnYN = InfoRs.Fields("CsgnYN").Value
            Dim thisDate As DateTime = InfoRs.Fields("PbsDate").Value
            InfoRs.Close()

            Dim BusInfoRs As DAO.Recordset = PBSDb.OpenRecordset("Select Activated999 from BusInfo")
            Dim Activated999 As Boolean = BusInfoRs.Fields("Activated999").Value
            BusInfoRs.Close()

            Dim CustRs As DAO.Recordset = PBSDb.OpenRecordset("Customer")
            ' Seek needs a table-type recordset with an index set. Here the CustCode index is used
            ' to find the source customer first.
            CustRs.Index = "CustCode"
            CustRs.Seek("=", custFrom)

            If CustRs.NoMatch Then
                CustRs.Close() : PBSDb.Close()
                Return "!CustCode: " + custFrom + " not found..." 'no custCode found
            End If

            ' A rename requires that the target code exists in neither Customer nor, as a Rego, in
            ' Vehicle. Both checks reuse the recordsets opened here.
            If mergeYN = False Then
                CustRs.Seek("=", custTo)

                If CustRs.NoMatch = False Then
                    CustRs.Close() : PBSDb.Close()
                    Return "!CustCode: " + custTo + " already exists and merge was not selected..."
                End If

                CustRs.Close()

                Dim VehRs As DAO.Recordset = PBSDb.OpenRecordset("Vehicle")
                VehRs.Index = "Rego"
                VehRs.Seek("=", custTo)

                If VehRs.NoMatch = False Then
                    VehRs.Close() : PBSDb.Close()
                    Return "!Conflicts with an existing Workshop ID." 'no regoNo found
                End If

                VehRs.Close()
                'now just change custcode ref
                sql = "UPDATE Customer Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE Customer Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' "
                PBSDb.Execute(sql)

                sql = "UPDATE Customer Set PriceAS = '" + custToSql + "' WHERE PriceAS = '" + custFromSql + "' "
                PBSDb.Execute(sql)

                sql = "UPDATE InvPmt Set CustSupp = '" + custToSql + "' WHERE CustSupp = '" + custFromSql + "' "
                PBSDb.Execute(sql)

                ' Transaction rows of type GI or SO keep the old code in PbsTrans and StkTrans.
                ' The same filter repeats for each transaction table below.
                sql = "UPDATE PbsTrans Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE PbsTrans Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE StkTrans Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                'pbs.mdb avoided the above for some effeciency prurpose, but on thinking, maybe not reliable
                'so going ahead with ..

                sql = "UPDATE PbsTrans in PBO.MDB Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                ' The IN clause points the update at a separate file. PBO.MDB and PBSTRN.MDB carry
                ' no folder of their own.
                PBSDb.Execute(sql)

                sql = "UPDATE PbsTrans in PBO.MDB Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE StkTrans in PBO.MDB Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE PbsTrans in PBSTRN.MDB Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI' and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE PbsTrans in PBSTRN.MDB Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                sql = "UPDATE StkTrans in PBSTRN.MDB Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI' and  trntype <> 'SO' )"
                PBSDb.Execute(sql)

                ' In a rename, CustGrph, CustPrce, CustStat, Collect and CustMkt rows keep their
                ' data and simply take the new code.
                sql = "UPDATE CustGrph Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE CustPrce Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE CustStat Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE Collect Set CollCust = '" + custToSql + "' WHERE CollCust = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE CustMkt Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
                PBSDb.Execute(sql)

                sql = "UPDATE Vehicle Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' "
                PBSDb.Execute(sql)

                PBSDb.Close()

            Else  '-----------------------------MergeYn = True ----------------------------------------------
                ' The comparison ignores case, so merging "abc" into "ABC" is rejected as a
                ' self-merge.
                If String.Compare(custFrom, custTo, True) = 0 Then
                    CustRs.Close() : PBSDb.Close()
                    Return "!CustCode: " + custTo + " cannot be merged into itself..."
                End If
                CustRs.Seek("=", custTo)
                If CustRs.NoMatch Then
                    CustRs.Close() : PBSDb.Close()
                    Return "!CustCode: " + custTo + " not found..."
                End If

                ' Each monthly CustGrph row of the source is matched to the target's row for the
                ' same Year and Month. The Seek passes key values in the order custTo, Yr, Mnth
                ' for the CustCode index.
                Dim prevGrphRs As DAO.Recordset = PBSDb.OpenRecordset("Select * from CustGrph where CustCode ='" + custFromSql + "'")
                Dim custGrphRs As DAO.Recordset = PBSDb.OpenRecordset("CustGrph")
                custGrphRs.Index = "CustCode"

                Dim Mnth, Yr As Integer

                ' The RecordCount test keeps MoveFirst from running on an empty result.
                If prevGrphRs.RecordCount > 0 Then
                    prevGrphRs.MoveFirst()
                    While Not prevGrphRs.EOF
                        Mnth = prevGrphRs.Fields("Month").Value
                        Yr = prevGrphRs.Fields("Year").Value
                        custGrphRs.Seek("=", custTo, Yr, Mnth)

                        ' A missing target month gets a new row with its key fields set. An
                        ' existing one is edited. Either way the same summing loop follows.
                        If custGrphRs.NoMatch Then
                            PBS.AddNewRec(custGrphRs)
                            custGrphRs.Fields("CustCode").Value = custTo
                            custGrphRs.Fields("Year").Value = Yr
                            custGrphRs.Fields("Month").Value = Mnth
                        Else
                            PBS.EditRec(custGrphRs)
                        End If

                        Dim i As Integer
                        For i = 0 To custGrphRs.Fields.Count - 1
                            ' Every column except uid, custcode, month and year is added. Null
                            ' becomes "" through & "", and Val("") is 0. So a source value of
                            ' 150.5 into a new, empty target month stores 150.5.
                            If LCase(custGrphRs.Fields(i).Name) <> "uid" And LCase(custGrphRs.Fields(i).Name) <> "custcode" And LCase(custGrphRs.Fields(i).Name) <> "month" And LCase(custGrphRs.Fields(i).Name) <> "year" Then
                                custGrphRs.Fields(custGrphRs.Fields(i).Name).Value = Val(prevGrphRs.Fields(custGrphRs.Fields(i).Name).Value & "") + Val(custGrphRs.Fields(i).Value & "")
                            End If
                        Next
                        PBS.UpdateRec(custGrphRs)
                        prevGrphRs.MoveNext()
                    End While
                End If
                prevGrphRs.Close()
                custGrphRs.Close()

            Dim sumYN As Boolean = False
            CustRs.Seek("=", custFrom)
            Dim i1 As Integer
            ' The arrays get Count+1 slots because a VB array bound is its upper index. Both
            ' arrays are filled by field position from the same table, so index k names the same
            ' column for source and target.
            Dim oldValues(CustRs.Fields.Count) As String
            Dim fldNames(CustRs.Fields.Count) As String
            Dim fldName As String = ""
            Dim k As Integer

            For i1 = 0 To CustRs.Fields.Count - 1
                oldValues(i1) = Trim(CustRs.Fields(i1).Value & "")
                fldNames(i1) = CustRs.Fields(i1).Name
            Next

            ' Seek moves the recordset from the source row to the target row. Only the target row
            ' is edited, and the source row is removed later by DELETE.
            CustRs.Seek("=", custTo)
            PBS.EditRec(CustRs)

            For k = 0 To CustRs.Fields.Count - 1
                fldName = fldNames(k)

                If CustRs.Fields(fldName).Type = DAO.DataTypeEnum.dbCurrency Or CustRs.Fields(fldName).Type = DAO.DataTypeEnum.dbSingle Or CustRs.Fields(fldName).Type = DAO.DataTypeEnum.dbDouble Then
                    ' sumYN is reset for each numeric column, so one match does not carry over to
                    ' the next field.
                    sumYN = False

                    ' Names are matched by substring anywhere, so any currency or float column
                    ' whose name contains MTD, YTD, LY, an ageing bucket, FUTURE, TOTAL, OPEN or CLOS is summed.
                    If InStr(UCase(fldName), "MTD") + InStr(UCase(fldName), "YTD") + InStr(UCase(fldName), "LY") > 0 Then sumYN = True
                    If InStr(UCase(fldName), "CURRENT") + InStr(UCase(fldName), "THIRTY") + InStr(UCase(fldName), "SIXTY") + InStr(UCase(fldName), "NINETY") + InStr(UCase(fldName), "120") + InStr(UCase(fldName), "FUTURE") + InStr(UCase(fldName), "TOTAL") > 0 Then sumYN = True
                    If InStr(UCase(fldName), "OPEN") + InStr(UCase(fldName), "CLOS") > 0 Then sumYN = True

                    If sumYN Then
                        CustRs.Fields(fldName).Value = Val(CustRs.Fields(fldName).Value & "") + Val(oldValues(k) & "")
                    Else
                        ' A numeric column that is not summed takes the source value only when the
                        ' source is positive and the target is zero. A source of 500 fills a
                        ' target of 0, while a target of 200 stays 200.
                        If Val(oldValues(k) & "") > 0 And Val(CustRs.Fields(fldName).Value & "") = 0 Then CustRs.Fields(fldName).Value = Val(oldValues(k) & "")
                    End If
                Else
                    ' Dates and text fill only blank target values, compared as trimmed strings.
                    ' Numeric types other than currency, single and double are left as the target
                    ' had them.
                    If CustRs.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Or CustRs.Fields(fldName).Type = DAO.DataTypeEnum.dbText Then
                        If Trim(oldValues(k) & "") > "" And Trim(CustRs.Fields(fldName).Value & "") = "" Then CustRs.Fields(fldName).Value = Trim(oldValues(k) & "")
                    End If
                End If
            Next

            ' Profit percentages are recomputed from the merged sums rather than combined.
            ' PftValMtd 30 over SalValMtd 120 gives 25, and zero sales gives 0 instead of dividing
            ' by zero.
            If Val(CustRs.Fields("SalValMtd").Value & "") <> 0 Then CustRs.Fields("PftPCMtd").Value = CustRs.Fields("PftValMtd").Value * 100 / CustRs.Fields("SalValMtd").Value Else CustRs.Fields("PftPCMtd").Value = 0
            If Val(CustRs.Fields("SalValYtd").Value & "") <> 0 Then CustRs.Fields("PftPCYtd").Value = CustRs.Fields("PftValYtd").Value * 100 / CustRs.Fields("SalValYtd").Value Else CustRs.Fields("PftPCYtd").Value = 0
            If Val(CustRs.Fields("SalValLY").Value & "") <> 0 Then CustRs.Fields("PftPCLY").Value = CustRs.Fields("PftValLY").Value * 100 / CustRs.Fields("SalValLY").Value Else CustRs.Fields("PftPCLY").Value = 0

            ' The first argument 1 requests a regular update. False leaves the write unforced.
            CustRs.Update(1, False)
            CustRs.Close()

            'now  change custcode ref
            sql = "UPDATE Customer Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' "
            ' CustCode in Customer is not renamed here because the source customer row is deleted
            ' at the end instead.
            PBSDb.Execute(sql)

            sql = "UPDATE Customer Set PriceAS = '" + custToSql + "' WHERE PriceAS = '" + custFromSql + "' "
            PBSDb.Execute(sql)

            sql = "UPDATE InvPmt Set CustSupp = '" + custToSql + "' WHERE CustSupp = '" + custFromSql + "' "
            PBSDb.Execute(sql)

            sql = "UPDATE PbsTrans Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE PbsTrans Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE StkTrans Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            'pbs.mdb avoided the above for some effeciency prurpose, but on thinking, maybe not reliable
            'so going ahead with ..

            sql = "UPDATE PbsTrans in PBO.MDB Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE PbsTrans in PBO.MDB Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE StkTrans in PBO.MDB Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE PbsTrans in PBSTRN.MDB Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "' and (trntype <>'GI' and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE PbsTrans in PBSTRN.MDB Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' and (trntype <>'GI'and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE StkTrans in PBSTRN.MDB Set Reference = '" + custToSql + "' WHERE Reference = '" + custFromSql + "' and (trntype <>'GI' and  trntype <> 'SO' )"
            PBSDb.Execute(sql)

            sql = "UPDATE Collect Set CollCust = '" + custToSql + "' WHERE CollCust = '" + custFromSql + "'"
            PBSDb.Execute(sql)

            ' CustPrce is updated through a parameterized QueryDef. The raw codes are passed as
            ' Text(255) parameters, so no quote doubling applies to them.
            Dim custPrceQuery As DAO.QueryDef = PBSDb.CreateQueryDef("", "PARAMETERS pTo Text ( 255 ), pFrom Text ( 255 ); UPDATE CustPrce Set CustCode = pTo WHERE CustCode = pFrom")
            custPrceQuery.Parameters("pTo").Value = custTo
            custPrceQuery.Parameters("pFrom").Value = custFrom
            custPrceQuery.Execute()

            sql = "UPDATE CustMkt Set CustCode = '" + custToSql + "' WHERE CustCode = '" + custFromSql + "'"
            PBSDb.Execute(sql)

            sql = "UPDATE Vehicle Set Billto = '" + custToSql + "' WHERE Billto = '" + custFromSql + "' "
            PBSDb.Execute(sql)

            ' The source customer row and its CustGrph and CustStat rows are removed. CustGrph
            ' totals were already added into the target, but CustStat rows are deleted without
            ' being carried over.
            sql = "DELETE from Customer WHERE CustCode = '" + custFromSql + "'"
            PBSDb.Execute(sql)

            sql = "DELETE from CustGrph WHERE CustCode = '" + custFromSql + "'"
            PBSDb.Execute(sql)

            sql = "DELETE from CustStat WHERE CustCode = '" + custFromSql + "'"
            PBSDb.Execute(sql)

            PBSDb.Close()

            End If

            ' This is reached after either branch has closed the database.
            Return "Success"
        Catch ex As Exception
            ' The log entry names both codes, and the caller receives the exception text prefixed
            ' with "!".
            PBS.logError("Function:ChangeCustCode Part=" + custFrom + ":" + custTo, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

End Module
