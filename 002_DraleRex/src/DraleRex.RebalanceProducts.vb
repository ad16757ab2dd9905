Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Runtime
Imports System.Data.OleDb
Imports System.Math
Imports System.Web.Mail
Imports System.Web
Imports GemBox.Spreadsheet


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


#Region "Sync Functions"

    ''' <summary>
    ''' Works in two passes over the open Product recordset. It first zeroes the four forward fields
    ''' on every product, then adds each later stock transaction into its product's totals. The
    ''' result is "Success", or "!" plus the exception message so callers can test the first
    ''' character.
    ''' </summary>
    <WebMethod()> Public Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String) As String
        'Recalculate each product's forward stock figures from the stock transactions due after dxDate
        ' IE and TI transactions go into FwdIEQty/FwdIEVal (at cost)
        ' GI and ST transactions go into FwdGIQty/FwdGIVal (at price)

        Dim db As New DAO.DBEngine  'Create the DBEngine class
        Dim pdb As DAO.Database
        Dim rsProd As DAO.Recordset
        Dim rsStktrAll As DAO.Recordset
        Dim rsBusInfo As DAO.Recordset
        Dim strSQL As String
        Dim errCode As Integer = 0

        ' Normalises the folder before use. "." means the application folder; "./data/shop"
        ' becomes the application folder plus "data\shop". A bare name with no backslash has a
        ' backslash prefixed if it holds no dot, and its dots turned into backslashes, so "pbsvb"
        ' becomes "\pbsvb". Empty falls back to "c:\pbsvb", and a trailing backslash is always
        ' ensured.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        ' These steps run before the Try, so a failure here leaves the method as an exception
        ' rather than as a "!" message.
        pdb = db.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
        rsBusInfo = pdb.OpenRecordset("Select Activated999 from Businfo")
        ' The Activated999 flag decides which file holds Stktrans: pbo.mdb when set, otherwise
        ' pbs.mdb. Product is always read from pbs.mdb.
        Dim is999 As Boolean = rsBusInfo.Fields("Activated999").Value
        rsBusInfo.Close()
        Dim stkdb As String
        If is999 Then
            stkdb = "pbo.mdb"
        Else
            stkdb = "pbs.mdb"
        End If
        ' This is a table-type recordset with the Part index, so the Seek calls below can find
        ' products by part.
        rsProd = pdb.OpenRecordset("Product")
        rsProd.Index = "Part"

        Dim dxdat As Date

        ' get Stktrans records due after dxdat
        Try
            ' A dxDate that CDate cannot parse throws here and is returned as a "!" message.
            dxdat = CDate(dxDate)

            ' The IN clause reads Stktrans from the chosen file through the already open pbs.mdb.
            ' The date is written with a month name between # marks so Jet cannot swap day and
            ' month. Because the test is ">", transactions due on dxDate itself are left out.
            strSQL = "Select * from Stktrans in '" & dbLocation & stkdb & "'"
            strSQL = strSQL & " where DueDate >#" & Format(dxdat, "dd/MMM/yyyy") & "#"  'for Access MDB "#" around the date part
            ' if trntype = "IE" then part = of ProdPart and actual qty will go into FwdIEQty
            strSQL = strSQL & " order by DueDate"
            rsStktrAll = pdb.OpenRecordset(strSQL)
            ' The totals must be zeroed before accumulation; otherwise each run would add onto the
            ' previous results. When there are no products, the transaction pass is skipped as
            ' well.
            If rsProd.RecordCount > 0 Then
                rsProd.MoveFirst()
                Do While Not rsProd.EOF
                    EditRec(rsProd)
                    rsProd.Fields("FwdIEQTY").Value = 0
                    rsProd.Fields("FwdIEVal").Value = 0
                    rsProd.Fields("FwdGIQTY").Value = 0
                    rsProd.Fields("FwdGIVal").Value = 0
                    UpdateRec(rsProd)
                    rsProd.MoveNext()
                Loop

                If rsStktrAll.RecordCount > 0 Then
                    rsStktrAll.MoveFirst()
                    Do While Not rsStktrAll.EOF
                        ' The & "" turns a Null part into an empty string before the Seek.
                        ' Transactions whose part has no product are passed over.
                        rsProd.Seek("=", rsStktrAll.Fields("Part").Value & "")
                        If rsProd.NoMatch = False Then
                            EditRec(rsProd)
                            ' Stock from IE and TI transactions is valued at cost. For example,
                            ' Supp 5 at Cost 2.40 adds 5 to FwdIEQty and 12 to FwdIEVal. Val
                            ' treats an empty or Null field as 0.
                            If rsStktrAll.Fields("Trntype").Value & "" = "IE" Or rsStktrAll.Fields("Trntype").Value & "" = "TI" Then
                                rsProd.Fields("FwdIEQty").Value = Val(rsProd.Fields("FwdIEQty").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "")
                                rsProd.Fields("FwdIEVal").Value = Val(rsProd.Fields("FwdIEVal").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "") * Val(rsStktrAll.Fields("Cost").Value & "")
                            End If
                            ' GI and ST stock is valued at Price instead of cost; both branches
                            ' add to the same GI fields.
                            If rsStktrAll.Fields("Trntype").Value & "" = "GI" Then
                                rsProd.Fields("FwdGIQty").Value = Val(rsProd.Fields("FwdGIQty").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "")
                                rsProd.Fields("FwdGIVal").Value = Val(rsProd.Fields("FwdGIVal").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "") * Val(rsStktrAll.Fields("Price").Value & "")
                            End If
                            If rsStktrAll.Fields("Trntype").Value & "" = "ST" Then
                                rsProd.Fields("FwdGIQty").Value = Val(rsProd.Fields("FwdGIQty").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "")
                                rsProd.Fields("FwdGIVal").Value = Val(rsProd.Fields("FwdGIVal").Value & "") + Val(rsStktrAll.Fields("Supp").Value & "") * Val(rsStktrAll.Fields("Price").Value & "")
                            End If
                            UpdateRec(rsProd)
                        Else

                        End If
                        rsStktrAll.MoveNext()
                    Loop
                End If
            End If

            ' The recordsets are closed before the database that owns them.
            rsProd.Close()
            rsStktrAll.Close()
            pdb.Close()
            Return Trim("Success")
        Catch ex As Exception
            ' On failure the recordsets and the database are still closed, and the message comes
            ' back with a "!" prefix.
            If errCode = -1 Then db.Rollback()
            If rsStktrAll IsNot Nothing Then rsStktrAll.Close()
            rsProd.Close()
            pdb.Close()
            Return "!" & ex.Message
        End Try

    End Function
#End Region


End Class
