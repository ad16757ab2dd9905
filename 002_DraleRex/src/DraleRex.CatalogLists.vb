Imports System
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Security.Cryptography
Imports System.Net.Dns


Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' This returns a header "1~_Catalog~_Lines", then one record per .mdb file in the folder
    ''' (except icat.mdb) containing a running number, the name before the first dot, and the size
    ''' in bytes. Errors return "!" and the message.
    ''' </summary>
    Private Function GetCatalogListDX(ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            ' A location with no backslash is treated as a dotted path: dots become backslashes,
            ' and a leading backslash is added when there is no dot. For example, "data.cat"
            ' becomes "data\cat\" and "cat" becomes "\cat\".
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"

            Dim DBNames As String = ""
            Dim loDirInfo As New IO.DirectoryInfo(DBLocation)
            Dim loFileInfo As IO.FileInfo() = loDirInfo.GetFiles("*.mdb")
            Dim fi As System.IO.FileInfo
            Dim j As Integer
            Dim h As Integer = 0
            GetCatalogListDX = ""


            GetCatalogListDX = "1~_Catalog~_Lines"

            For Each fi In loFileInfo
                Dim nm As String = fi.Name
                ' icat.mdb is skipped case-insensitively. h counts only listed files, so the
                ' numbering runs 1, 2, 3 without gaps.
                If LCase(nm) <> "icat.mdb" Then
                    j = InStr(nm, ".")
                    If GetCatalogListDX > "" Then GetCatalogListDX &= "~|"
                    nm = nm.Replace(vbNullChar, " ")
                    h = h + 1
                    ' The name is cut at the first dot, so "Ford.Parts.mdb" is listed as "Ford".
                    GetCatalogListDX &= Trim(Str(h)) & "~_" & Mid(nm, 1, j - 1) & "~_" & fi.Length
                End If
            Next

        Catch ex As Exception
            GetCatalogListDX = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' This builds the same list format as GetCatalogListDX for .pdf files, with header
    ''' "1~_pdfname~_size" and no excluded names.
    ''' </summary>
    Private Function GetPDFListDX(ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"

            Dim DBNames As String = ""
            Dim loDirInfo As New IO.DirectoryInfo(DBLocation)
            Dim loFileInfo As IO.FileInfo() = loDirInfo.GetFiles("*.pdf")
            Dim fi As System.IO.FileInfo
            Dim j As Integer
            Dim h As Integer = 0
            GetPDFListDX = ""
            GetPDFListDX = "1~_pdfname~_size"

            For Each fi In loFileInfo
                Dim nm As String = fi.Name
                j = InStr(nm, ".")
                If GetPDFListDX > "" Then GetPDFListDX &= "~|"
                nm = nm.Replace(vbNullChar, " ")
                h = h + 1
                GetPDFListDX &= Trim(Str(h)) & "~_" & Mid(nm, 1, j - 1) & "~_" & fi.Length
            Next

        Catch ex As Exception
            GetPDFListDX = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' This runs any SQL against a Jet database and returns it as "~_"-joined fields and
    ''' "~|"-joined records. The header holds the row count and then the column names. Field 0 is
    ''' set once, so every data record also starts with the row count.
    ''' </summary>
    Public Function GetCDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        Dim ds As New DataSet
        Dim ConStr As String
        Dim i As Integer
        Dim CDX As String
        Dim BasePDIR As String = System.AppDomain.CurrentDomain.BaseDirectory

        Try

            Dim cmd As New System.Data.OleDb.OleDbCommand
            If Left(DBLocation, 2) = "./" Then
                DBLocation = BasePDIR & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "/" Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then DBLocation = BasePDIR
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")
            db = db.Replace("^", "&")
            db = db.Replace("`", "<")
            SrchSQL = SrchSQL.Replace("^", "&")
            SrchSQL = SrchSQL.Replace("`", "<")
            SrchSQL = SrchSQL.Replace("&gt;", ">")

            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation + "\"

            ' Here db names a file directly under DBLocation, not under a Catalog subfolder as in
            ' GetCatalogCDX.
            ConStr = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=<database-password>;Mode = Read;"
            Dim Con As OleDb.OleDbConnection = New OleDb.OleDbConnection(ConStr)
            Dim iTrackIdx As Integer = 0 'TrackIdx 0=multiple, 1+ specific field to return
            Dim strSQL As String = SrchSQL
            Dim adSQL As OleDb.OleDbDataAdapter
            adSQL = New OleDb.OleDbDataAdapter(strSQL, Con)
            adSQL.Fill(ds, "tbl")
            adSQL.Dispose()

            Con.Dispose()

            Dim collCount As Integer
            Dim rowCount As Integer
            Dim Ccnt As Integer
            Dim Rcnt As Integer
            collCount = ds.Tables(0).Columns.Count
            rowCount = ds.Tables(0).Rows.Count
            Dim resFLD(collCount) As String
            Dim resRow(rowCount) As String
            If iTrackIdx > 0 Then
                resFLD(0) = iTrackIdx
            Else
                resFLD(0) = rowCount
            End If
            For Ccnt = 0 To collCount - 1
                resFLD(Ccnt + 1) = ds.Tables(0).Columns(Ccnt).ColumnName
            Next
            resRow(0) = String.Join("~_", resFLD)
            For Rcnt = 0 To rowCount - 1
                For Ccnt = 0 To collCount - 1
                    ' Appending "" turns DBNull values into empty fields.
                    resFLD(Ccnt + 1) = ds.Tables(0).Rows(Rcnt)(Ccnt) & ""
                Next
                resRow(Rcnt + 1) = String.Join("~_", resFLD)
            Next
            CDX = String.Join("~|", resRow)
            ds.Clear()
            Return CDX

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Part data is fetched from the server holding the parts list. It is then optionally paired
    ''' with local stock, and the result is returned in the same DX format.
    ''' </summary>
    Public Function GetPOLPartsDX(ByVal SrchSQL As String, ByVal POLDBLocation As String, ByVal POLdb As String, _
    ByVal POLServerIP As String, ByVal LocalDBLocation As String) As String

        Try
            Dim url = "http://" & POLServerIP & "/peltalia/dralerex.aspx"

            Dim [cstr] As String = ""
            Dim args As String
            ' Any LocalDBLocation that sorts after "." sends the query by HTTP POST to the remote
            ' server's getpbsdatadx handler. An empty or "." location calls GetPBSDataDX
            ' in-process instead.
            If LocalDBLocation > "." Then
                args = "f=getpbsdatadx&sql=" & formValue(SrchSQL) & "&lcn=" & formValue(POLDBLocation) & "&db=" & formValue(POLdb)
                ' The proxy is switched off, the form body is sent as UTF-8, and the reply is
                ' decoded as UTF-8 into the same DX text the in-process call returns.
                Using wc As New Net.WebClient : wc.Proxy = Nothing
                    wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    ' Convert your String to an array of Byte.
                    Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(args)
                    ' Upload and retrieve the response as a Byte array.
                    Dim retData() As Byte = wc.UploadData(New Uri(url), "POST", data)
                    [cstr] = System.Text.Encoding.UTF8.GetString(retData)
                End Using
            Else    ' working on POL server so don't use HTTP...
                [cstr] = GetPBSDataDX(SrchSQL, POLDBLocation, POLdb, 0, False, "", "", False)
            End If


            Dim tbl As New DataTable
            tbl = CreateDataTableFromDX([cstr])
            ' newtbl is a reduced part table for the local stock lookup. Supplier is taken from
            ' MfgCode, and the price, cost and stock columns stay empty.
            Dim newtbl As New DataTable
            newtbl.Columns.Add("Part")
            newtbl.Columns.Add("BarCode")
            newtbl.Columns.Add("SKU")
            newtbl.Columns.Add("Brand")
            newtbl.Columns.Add("Supplier")
            newtbl.Columns.Add("RefPrice")
            newtbl.Columns.Add("Price")
            newtbl.Columns.Add("Cost")
            newtbl.Columns.Add("InStkQty")
            newtbl.Columns.Add("Available")
            Dim irow As Integer = 0
            Dim nrow As DataRow

            For irow = 0 To tbl.Rows.Count - 1
                nrow = newtbl.NewRow
                nrow("Part") = tbl.Rows(irow)("Part")
                nrow("BarCode") = tbl.Rows(irow)("BarCode")
                nrow("SKU") = tbl.Rows(irow)("SKU")
                nrow("Brand") = tbl.Rows(irow)("Brand")
                nrow("Supplier") = tbl.Rows(irow)("MfgCode")
                newtbl.Rows.Add(nrow)    'NOTE pricing rules are disregarded here
            Next

            ' Local in-stock quantities are copied back by row position. This relies on
            ' GetProductPADX returning the same rows in the same order.
            If LocalDBLocation > "." Then    'get avail
                Dim partdx As String = CreateDXFromDataTable(newtbl, 0)
                partdx = GetProductPADX(partdx, "", "", "", LocalDBLocation, False, True)
                newtbl = CreateDataTableFromDX(partdx)
                tbl.Columns.Add("InStkQty")
                For irow = 0 To tbl.Rows.Count - 1
                    tbl.Rows(irow)("InStkQty") = newtbl.Rows(irow)("InStkQty")
                Next
            End If

            ' Val reads the leading number of the reply's header field and stops at "~". For
            ' example, "125~_Part..." gives 125. That number is passed on as the original count in
            ' the rebuilt DX string.
            Dim origcount As Double = Val(Mid([cstr], 1, 6))
            Return CreateDXFromDataTable(tbl, origcount)

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

End Class
