Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.UI.Page
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports GemBox.Spreadsheet
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Searches the RefPart table of a read-only PBSRef.Mdb and returns matching parts as one
    ''' delimited string. The method checks the lock status, resolves the database folder, counts
    ''' all matches, then reads up to SearchRecords rows. Each row becomes a 31-field record joined
    ''' with "~_", with stock figures taken from WHStock by SKU and a picture flag set when an image
    ''' file exists. Records are joined with "~|" behind a header record of column names. Any
    ''' failure, including a lock, comes back as a string starting with "!".
    ''' </summary>
    Function GetProductPriceRefDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String

        Dim sTmp As String = getLockStatus(DBLocation, "READ")
        ' A lock message starting with "!" is passed through unchanged, using the same error
        ' convention as the Catch block.
        If Mid(sTmp, 1, 1) = "!" Then Return sTmp
        Dim ds As New DataSet
        Dim dbWS As DAO.DBEngine = New DAO.DBEngine
        Dim db As DAO.Database = Nothing
        Dim rs As DAO.Recordset = Nothing
        Dim rs2 As DAO.Recordset = Nothing
        Dim SQLStr As String
        Dim ID As Integer
        Dim sSql As String
        Dim SearchRecs As Integer
        Dim MaxRecs As Integer
        Dim RecNum As Integer
        Dim i As Integer
        Dim j As Integer = 0
        Dim Insql As String = ""

        Try

            ' A "./" prefix is resolved against the application base directory, so "./data"
            ' becomes BaseDirectory & "data" with forward slashes turned into backslashes.
            If Microsoft.VisualBasic.Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is treated as dotted notation: "srv.share" becomes
            ' "srv\share", and a dotless "data" becomes "\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For i = 1 To (Len(DBLocation))
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Opened non-exclusive and read-only, with the password in dbPwd.
            db = dbWS.OpenDatabase(DBLocation + "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)

            ' A table-type recordset with the SKU index set lets each result row be matched to its
            ' stock record with Seek instead of running a query per row.
            rs2 = db.OpenRecordset("WHStock")
            rs2.Index = "SKU"

            ' Callers send "&" as "^" and "<" as "`". These are restored here, and the clause is
            ' then appended verbatim as the WHERE body of both queries.
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")

            ' The count is for all matches, so RecNum can exceed the number of rows returned.
            SQLStr = "Select Count (*) from RefPart Where " + SrchSQL

            rs = db.OpenRecordset(SQLStr)
            If rs.RecordCount > 0 Then
                RecNum = rs.Fields(0).Value
            Else
                RecNum = 0
            End If
            rs.Close()

            ' A SearchRecords value of 0 falls back to 10 rows.
            If Val(SearchRecords) = 0 Then
                MaxRecs = 10
            Else
                MaxRecs = Val(SearchRecords)
            End If

            SQLStr = "Select  top " + Str(MaxRecs)
            Dim ContinueUpdate As Boolean = True
            Dim updateSql As String = ""
            ' Hits is aliased as InStkQty and Superseded as PictureFile, and the row loop reads
            ' these aliases, so they must stay in step.
            SQLStr = SQLStr + " Part,OEM,Brand,[Desc],PriceA,Cost,BarCode,PackSize,SKU,MfgCode,Status,[Group],SubGroup,Category,SubCategory,ReportGroup,MfgCode, Hits as InStkQty,Superseded as PictureFile "
            updateSql = SQLStr

            SQLStr = SQLStr + " from Refpart  "

            SQLStr = SQLStr + "Where " + SrchSQL
            ' Sorting is only applied when more than one row can be returned.
            If MaxRecs > 1 Then SQLStr = SQLStr + " Order By Part "

            rs = db.OpenRecordset(SQLStr)
            Dim retStr As String = ""
            Dim FieldArr(j) As String

            ' RetArr holds 32 slots, but index 31 is never filled, so each joined record ends with
            ' a trailing "~_".
            Dim RetArr(31) As String
            ' The header record carries the total match count in slot 0 and column names in slots
            ' 1 to 30, matching the positions filled for each data row.
            RetArr(0) = Trim(Str(RecNum))
            RetArr(1) = "Part"
            RetArr(2) = "Descr"
            RetArr(3) = "GrpCode"
            RetArr(4) = "OEM"
            RetArr(5) = "Brand"
            RetArr(6) = "RefPrice"
            RetArr(7) = "BarCode"
            RetArr(8) = "PriceExGst"
            RetArr(9) = "PriceIncGst"
            RetArr(10) = "InStkQty"
            RetArr(11) = "Available"
            RetArr(12) = "Status"
            RetArr(13) = "Picture"
            RetArr(14) = "Notes"
            RetArr(15) = "RecordCount"
            RetArr(16) = "AveCost"
            RetArr(17) = "Price1"
            RetArr(18) = "Price2"
            RetArr(19) = "Price3"
            RetArr(20) = "Price4"
            RetArr(21) = "Price5"
            RetArr(22) = "Price6"
            RetArr(23) = "Disc"
            RetArr(24) = "PackSize"
            RetArr(25) = "PictureFile"
            RetArr(26) = "QtyPriceLevels"
            RetArr(27) = "CustOrdQty"
            RetArr(28) = "BkOrdQty"
            RetArr(29) = "ConsolidatedInStkQty"
            RetArr(30) = "TaxCode"
            FieldArr(0) = String.Join("~_", RetArr)
            j = 0
            If rs.RecordCount > 0 Then
                Dim foundDisc As Boolean = False
                rs.MoveFirst()

                While rs.EOF <> True
                    j = j + 1
                    ' Set the upper memory limit.
                    If (j > FieldArr.Length - 1) Then
                        ReDim Preserve FieldArr(j)
                    End If
                    ' This guard stops the loop after MaxRecs rows. j is stepped back so the extra
                    ' slot is dropped by the final ReDim.
                    If (j > MaxRecs) Then
                        'exit this record loop and fill dataset with what s been found securing performance
                        j = j - 1
                        Exit While
                    End If
                    ' Appending "" turns a DBNull field into an empty string before padding.
                    RetArr(1) = (fnPad(rs.Fields("Part").Value & ""))
                    RetArr(2) = fnPad(rs.Fields("Desc").Value & "")
                    RetArr(3) = fnPad(rs.Fields("Group").Value & "")
                    RetArr(4) = fnPad(rs.Fields("OEM").Value & "")
                    RetArr(5) = fnPad(rs.Fields("Brand").Value & "")
                    ' The price is given two decimals, e.g. 12.5 becomes "12.50".
                    RetArr(6) = Format(Val(rs.Fields("PriceA").Value & ""), "#####0.00")
                    RetArr(7) = fnPad(rs.Fields("BarCode").Value & "")
                    ' These class-level fields are reset for each row, and nothing later in this
                    ' method sets them, so Disc and QtyPriceLevels come out empty.
                    CRefPrice = Val(rs.Fields("PriceA").Value & "")
                    CustomerDisc = ""
                    QtyPriceLevels = ""
                    ' Both the ex-GST and inc-GST prices are filled from Cost.
                    RetArr(8) = Format(Val(rs.Fields("Cost").Value & ""), "#####0.00")
                    RetArr(9) = Format(Val(rs.Fields("Cost").Value & ""), "#####0.00")
                    ' Status is the fallback for InStkQty and Status when the SKU has no WHStock
                    ' record.
                    RetArr(10) = Trim(rs.Fields("Status").Value & "")
                    RetArr(11) = ""
                    RetArr(12) = Trim(rs.Fields("Status").Value & "")

                    rs2.Seek("=", Trim(rs.Fields("SKU").Value & ""))
                    Dim outStr As String = ""
                    Dim combStock As String = ""
                    If Not rs2.NoMatch Then
                        ' Builds the combined summary, e.g. "BRI:5,MEL:0,PER:2,Total:7". Val turns
                        ' blank values into 0.
                        combStock += "BRI:" + Trim(Val(rs2.Fields("BRI").Value & ""))
                        combStock += ",MEL:" + Trim(Val(rs2.Fields("MEL").Value & ""))
                        combStock += ",PER:" + Trim(Val(rs2.Fields("PER").Value & ""))
                        combStock += ",Total:" + Trim(Val(rs2.Fields("Total").Value & ""))
                        RetArr(11) = combStock
                        ' A WHArea other than BRI, MEL or PER leaves outStr empty, so a matched
                        ' SKU then gets blank InStkQty and Status.
                        If WHArea = "BRI" Then outStr = (Trim(Val(rs2.Fields("BRI").Value & "")))
                        If WHArea = "MEL" Then outStr = (Trim(Val(rs2.Fields("MEL").Value & "")))
                        If WHArea = "PER" Then outStr = (Trim(Val(rs2.Fields("PER").Value & "")))
                        RetArr(10) = outStr
                        RetArr(12) = outStr

                    End If
                    ' Integer values are stored as "0" in these slots, and TaxCode is always "G".
                    RetArr(27) = 0
                    RetArr(28) = 0
                    RetArr(29) = 0
                    RetArr(30) = "G"

                    Dim picpath As String
                    picpath = AppDomain.CurrentDomain.BaseDirectory & "pics\"

                    ' A .jpg named after the part takes precedence over a .png.
                    If File.Exists(picpath & Trim(rs.Fields("Part").Value) & ".jpg") = True Then
                        RetArr(13) = "Y"
                        RetArr(25) = Trim(rs.Fields("Part").Value) & ".jpg"
                    ElseIf File.Exists(picpath & Trim(rs.Fields("Part").Value) & ".png") = True Then
                        RetArr(13) = "Y"
                        RetArr(25) = Trim(rs.Fields("Part").Value) & ".png"
                    Else
                        RetArr(13) = "N"
                        RetArr(25) = ""
                    End If

                    RetArr(14) = ""
                    ' Str adds a leading space, e.g. " 42", unlike the trimmed count in the
                    ' header.
                    RetArr(15) = Str(Trim(RecNum))
                    RetArr(16) = Format(Val(rs.Fields("Cost").Value & ""), "#####0.00")
                    RetArr(17) = Format(Val(rs.Fields("PriceA").Value & ""), "#####0.00")
                    RetArr(18) = 0
                    RetArr(19) = 0
                    RetArr(20) = 0
                    RetArr(21) = 0
                    RetArr(22) = 0
                    If (CustomerDisc = "0") Then
                        CustomerDisc = ""
                    End If
                    RetArr(23) = CustomerDisc
                    ' A pack size of zero or less is sent as blank.
                    If (Val(rs.Fields("PackSize").Value & "") > 0) Then
                        RetArr(24) = Val(rs.Fields("PackSize").Value & "")
                    Else
                        RetArr(24) = ""
                    End If
                    ' A PictureFile value that sorts above "." and exists in the pics folder
                    ' overrides the part-named image. It is stored untrimmed.
                    If Trim(rs.Fields("PictureFile").Value & "") > "." Then
                        If File.Exists(picpath & Trim(rs.Fields("PictureFile").Value) & "") = True Then
                            RetArr(13) = "Y"
                            RetArr(25) = rs.Fields("PictureFile").Value & ""
                        End If
                    End If
                    RetArr(26) = QtyPriceLevels
                    FieldArr(j) = String.Join("~_", RetArr)
                    rs.MoveNext()
                End While
            End If

            ' Shrinks the array to the header plus j rows, so no matches yields the header record
            ' alone.
            ReDim Preserve FieldArr(j)
            retStr = String.Join("~|", FieldArr)


            rs2.Close()

            rs.Close()

            db.Close()

            Return retStr

        Catch ex As Exception
            ' On any failure, the open objects are handed to PBS.CloseAll and the message is
            ' returned with the "!" prefix that callers test for.
            PBS.CloseAll(rs2, rs, db)
            Return "!" + ex.Message

        End Try

    End Function


End Class
