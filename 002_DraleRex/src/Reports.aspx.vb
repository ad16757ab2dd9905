Imports Microsoft.Reporting.WebForms
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports GemBox
Imports GemBox.Spreadsheet
Imports System.Drawing
Imports M4USMS
Imports System.Xml
Imports System.IO
''' <summary>
''' Web page that, only on postback, builds a report and writes it straight into the response as a
''' PDF or spreadsheet file. The report name, the search value and the database folder arrive as
''' query-string values encoded for xS.
''' </summary>
Public Class Reports
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The first request does nothing. On postback the work runs on its own thread set to a
    ''' single-threaded apartment, because the DAO COM objects used by GetPBSData are created there.
    ''' Join holds the request until that thread has written and closed the response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            Exit Sub
        End If
        Dim t3 As Threading.Thread = New Threading.Thread(AddressOf Me.ShowRemotePDF)
        t3.SetApartmentState(Threading.ApartmentState.STA)
        t3.Start()
        t3.Join()

    End Sub
    ''' <summary>
    ''' The query string is read by position: 0 is the report name, 1 is a transaction ID, a
    ''' complete where clause or the word XLS or PDF, and 2 is the database folder. Each value is
    ''' decoded by xS.
    ''' </summary>
    Sub ShowRemotePDF()
        Dim Warnings As Warning() = Nothing
        Dim StreamIds As String() = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String
        Dim bytes As Byte() = Nothing
        Dim dev_Info As String

        Dim LocReport As LocalReport = New LocalReport
        Dim tbl As String
        Dim DBLoc As String
        Dim sCalledForm As String = ""
        Dim SrchSQL As String
        Dim tblName As String = "Customer"
        Dim oTrans As SqlClient.SqlTransaction
        Dim Sqlstr As String
        Dim ReportPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim CustID As String
        Try
        ' A value without "where" becomes an ID filter with its quotes doubled, so O'B yields
        ' where Pbstrans.ID='O''B'. A value containing "where" anywhere, in any case, is used as
        ' the whole filter.
        If Request.QueryString.Count > 1 Then
            tbl = xS(Request.QueryString(0))
            sCalledForm = xS(Request.QueryString(1))
            If InStr(LCase(sCalledForm), "where") = 0 Then
                SrchSQL = "where Pbstrans.ID='" & Replace(sCalledForm, "'", "''") & "'"
            Else
                SrchSQL = sCalledForm
            End If
            DBLoc = If(Request.QueryString.Count > 2, xS(Request.QueryString(2)), "")
            ' Backorder reports filter on Reference instead of the transaction ID. This replaces
            ' whatever filter was built above, even a full where clause.
            If LCase(tbl) = "backorders" Then SrchSQL = " where Reference = '" & Replace(sCalledForm, "'", "''") & "'"
        Else
            ' With fewer than two parameters, fixed defaults are used. The second SrchSQL
            ' assignment is the one that takes effect.
            tbl = "POLInvoice"
            SrchSQL = " where Pbstrans.ID='CO3593'"
            SrchSQL = " where Pbstrans.ID='IE2318980'"
            DBLoc = "c:\pbsvb"
        End If
        ' An empty value and "p" both select the default folder; GetPBSData applies the same rule
        ' again.
        If DBLoc = "p" Or DBLoc = "" Then DBLoc = "c:\Pbsvb"


        ' When the second parameter is XLS or PDF in any letter case, no report definition is
        ' read. A GemBox workbook is built and sent instead, and SrchSQL and DBLoc go unused.
        If UCase(sCalledForm) = "XLS" Or UCase(sCalledForm) = "PDF" Then
            ' we want an xls or pdf version of the GemBox.
            SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY") ' this is our default licence
            Dim ef As ExcelFile = New ExcelFile
            Dim ws As ExcelWorksheet = ef.Worksheets.Add("Report")
            Dim hf As SheetHeaderFooter = ws.HeadersFooters
            Dim c As Integer
            Dim r As Integer
            Dim cel As ExcelCell
            Dim bPageBreak As Boolean

            ' Fills columns 0 to 7 and rows 0 to 1000 with c*100+r, so row 5 of column 3 holds
            ' 305. Even rows get a WhiteSmoke fill for banding, and every cell gets a thin outline
            ' in the colour 252,1,1.
            For c = 0 To 7
                For r = 0 To 1000
                    cel = ws.Cells(r, c)
                    If r Mod 2 = 0 Then
                        cel.Style.Font.Name = "Arial"
                        cel.Style.FillPattern.SetSolid(Color.WhiteSmoke)
                    Else
                        cel.Style.Font.Name = "Arial"
                    End If
                    cel.Value = c * 100 + r
                    cel.Style.Borders.SetBorders(MultipleBorders.Outside, Color.FromArgb(252, 1, 1), LineStyle.Thin)
                Next
            Next

            ' Set first row to repeat each page.
            ws.NamedRanges.SetPrintTitles(ws.Rows(0), 1)


            ws.ViewOptions.ShowGridLines = True
            ws.PrintOptions.PrintGridlines = True
            ws.PrintOptions.Portrait = False

            ' Fit to printer page by width (also see FitToPage property).
            ws.PrintOptions.HorizontalCentered = True
            ws.PrintOptions.FitWorksheetWidthToPages = 1

            ' Write something at left of header of the first page.
            hf.FirstPage.Header.LeftSection.Append(" This is first page! ")

            ' Add the date at center of every page header except first one.
            hf.DefaultPage.Header.CenterSection.Append(HeaderFooterFieldType.Date)

            ' Add page numbers in center of every footer.
            hf.FirstPage.Footer.CenterSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber) _
                .Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)
            hf.DefaultPage.Footer.CenterSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber) _
                .Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)

            ' Save the workbook to XLS format and send it to the output stream.
            Response.ClearContent()
            ' Clearing the content drops any page markup already buffered. Clearing the headers
            ' leaves only the ones set below.
            Response.ClearHeaders()
            bPageBreak = False
            'is it XLS or is it pdf
            If UCase(sCalledForm) = "PDF" Then
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
            Else
                Response.ContentType = "application/vnd.ms-excel"
            End If
            Response.BufferOutput = True
            ' The extension of the file name passed to Save decides whether GemBox writes PDF or
            ' XLS data.
            If UCase(sCalledForm) = "PDF" Then
                ef.Save(Response, "Test.pdf")
            Else
                ef.Save(Response, "Test.xls")
            End If

            Response.Flush()
            ' Closing the response ends the reply, so none of the page's own rendering follows the
            ' file.
            Response.Close()

        Else

            Try
                ReportPath = AppDomain.CurrentDomain.BaseDirectory
                LocReport = New LocalReport
                ' The definition is found by report name under ValdaVio in the application folder,
                ' so POLInvoice maps to ValdaVio\POLInvoice.rdl. It is opened twice: LocalReport
                ' uses it to render, and the XmlDocument reads its queries.
                LocReport.ReportPath = ReportPath & "ValdaVio\" & tbl & ".rdl"

                Dim doc As New XmlDocument
                ' With no resolver, loading the file fetches no external DTDs or entities.
                doc.XmlResolver = Nothing

                doc.Load(ReportPath & "ValdaVio\" & tbl & ".rdl")


                ' Each CommandText element is one dataset query. The table named after its first "
                ' from " becomes the data source name, so the report's datasets must carry those
                ' table names for LocalReport to bind them.
                Dim nodeList As XmlNodeList = doc.GetElementsByTagName("CommandText")
                Dim subS As Int32
                Dim seperator As Int32
                Dim txt As String
                Dim arr As DataSet
                For Each node As Object In nodeList
                    Sqlstr = node.InnerText
                    ' For "select * from pbs.Customer where x", InStr finds the space before from.
                    ' Mid starts five characters later, Trim and the cut at the next space leave
                    ' pbs.customer, and the prefix removal leaves customer. Names longer than
                    ' about 19 characters are truncated.
                    subS = InStr(LCase(Sqlstr), " from ")
                    txt = LCase(Trim(Mid(Sqlstr, subS + 5, 20)))
                    seperator = InStr(txt, " ")
                    If seperator > 0 Then txt = Mid(txt, 1, seperator - 1)
                    txt = txt.Replace("(pbo.", "")
                    txt = txt.Replace("(pbs.", "")
                    txt = txt.Replace("pbo.", "")
                    txt = txt.Replace("pbs.", "")
                    txt = txt.Replace("(", "")
                    ' Tables whose name contains info get their query unfiltered. Every other
                    ' query has SrchSQL appended, so those queries must end where a where clause
                    ' can follow.
                    If InStr(LCase(txt), "info") = 0 Then Sqlstr = node.InnerText & " " & SrchSQL
                    ' this is the table we are getting the list of fields for 
                    arr = GetPBSData(Sqlstr, txt, DBLoc)
                    ' Only the first table of the returned DataSet is bound, which is the single
                    ' table GetPBSData builds.
                    LocReport.DataSources.Add(New ReportDataSource(txt, arr.Tables(0)))
                Next

                Dim outputType As String = "PDF"

                If outputType = "PDF" Then
                    deviceInfo = Nothing
                    ' A Nothing device info makes Render use its default PDF settings. The whole
                    ' file is returned in memory.
                    bytes = LocReport.Render("PDF", deviceInfo, mimeType, encoding, extension, StreamIds, Warnings)
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                    ' Content-Length comes from the rendered byte array, so the browser knows
                    ' where the inline PDF ends.
                    Response.AddHeader("Content-Length", bytes.Length)
                    Response.BinaryWrite(bytes)
                    Response.Flush()
                    Response.Close()

                End If

                If outputType = "XLS" Then

                    dev_Info = "<DeviceInfo>" + "<SimplePageHeaders>True</SimplePageHeaders>" + "</DeviceInfo>"

                    bytes = LocReport.Render("Excel", dev_Info, mimeType, encoding, extension, StreamIds, Warnings)

                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.AddHeader("Content-Disposition", "inline; filename=test.xls")
                    Response.AddHeader("Content-Length", bytes.Length)
                    Response.BinaryWrite(bytes)
                    Response.Flush()
                    Response.Close()

                End If


            Catch ex As Exception
                ' Failures while loading, querying or rendering are sent as plain text starting
                ' with "!Error in Report:", replacing any partial output.
                Dim error_msg As String = ex.Message

                Response.ClearContent()
                Response.ClearHeaders()
                Response.Write("!Error in Report: " & error_msg)
                Response.Flush()
                Response.Close()
            End Try

        End If
        ' Reading the query string and the spreadsheet branch run on the worker thread too: a failure there
        ' is answered like a report error instead of ending the process.
        Catch ex As Exception
            Response.ClearContent()
            Response.ClearHeaders()
            Response.Write("!Error in Report: " & ex.Message)
            Response.Flush()
            Response.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Builds the same report as a PDF through getBytePDF, attaches it as Order.pdf and sends it
    ''' over SMTP with fixed credentials. Any failure, including one raised inside getBytePDF, is
    ''' logged through PBS.logError and not passed on.
    ''' </summary>
    Sub EmailOrder()
        Dim mail As MailMessage = New MailMessage _
                                      ("orders@company.example", "orders@company.example", "Testing", "This is a test mail")
        Dim strusername As String = " mailer@mail.example"
        Dim strpassword As String = "YOUR_SMTP_PASSWORD"


        Try

            Dim SmtpServer As SmtpClient = New SmtpClient()
            Dim Credential As System.Net.NetworkCredential = New System.Net.NetworkCredential(strusername, strpassword)
            SmtpServer.Host = " smtp.mail.example"
            SmtpServer.UseDefaultCredentials = False
            SmtpServer.Credentials = Credential
            Dim ms As MemoryStream = New MemoryStream(getBytePDF)
            ms.Seek(0, SeekOrigin.Begin)

            Dim excelAttachment As New Attachment(ms, "Order.pdf")
            mail.Attachments.Add(excelAttachment)
            SmtpServer.Send(mail)

        Catch exc As Exception
            PBS.logError("Sub:EmailOrder", exc.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Parses the query string and binds data the same way as ShowRemotePDF, but returns the PDF
    ''' bytes instead of writing the response. It has no spreadsheet branch and no backorder rule,
    ''' and it does not strip "(" from the derived table names.
    ''' </summary>
    Function getBytePDF() As Byte()

        Dim Warnings As Warning() = Nothing
        Dim StreamIds As String() = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String
        Dim bytes As Byte() = Nothing
        Dim dev_Info As String

        Dim LocReport As LocalReport = New LocalReport
        Dim tbl As String
        Dim DBLoc As String
        Dim sCalledForm As String
        Dim SrchSQL As String
        Dim tblName As String = "Customer"
        Dim oTrans As SqlClient.SqlTransaction
        Dim Sqlstr As String
        Dim ReportPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim CustID As String
        If Request.QueryString.Count > 1 Then
            tbl = xS(Request.QueryString(0))
            sCalledForm = xS(Request.QueryString(1))
            If InStr(LCase(sCalledForm), "where") = 0 Then
                SrchSQL = "where Pbstrans.ID='" & Replace(sCalledForm, "'", "''") & "'"
            Else
                SrchSQL = sCalledForm
            End If
            DBLoc = If(Request.QueryString.Count > 2, xS(Request.QueryString(2)), "")
        Else
            tbl = "POLInvoice"
            SrchSQL = " where Pbstrans.ID='CO3593'"
            sCalledForm = "IE299777"
            DBLoc = "c:\pepliv"
            ' In the default case the filter is emptied, so each query runs with only a trailing
            ' space appended, against the c:\pepliv folder.
            SrchSQL = ""
        End If
        If DBLoc = "p" Or DBLoc = "" Then DBLoc = "c:\Pbsvb"

        Try


            ReportPath = AppDomain.CurrentDomain.BaseDirectory
            LocReport = New LocalReport
            LocReport.ReportPath = ReportPath & "ValdaVio\" & tbl & ".rdl"

            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing

            doc.Load(ReportPath & "ValdaVio\" & tbl & ".rdl")


            Dim nodeList As XmlNodeList = doc.GetElementsByTagName("CommandText")
            Dim subS As Int32
            Dim seperator As Int32
            Dim txt As String
            Dim arr As DataSet
            For Each node As Object In nodeList
                Sqlstr = node.InnerText
                subS = InStr(LCase(Sqlstr), " from ")
                txt = LCase(Trim(Mid(Sqlstr, subS + 5, 20)))
                seperator = InStr(txt, " ")
                If seperator > 0 Then txt = Mid(txt, 1, seperator - 1)
                txt = txt.Replace("(pbo.", "")
                txt = txt.Replace("(pbs.", "")
                txt = txt.Replace("pbo.", "")
                txt = txt.Replace("pbs.", "")
                If InStr(LCase(txt), "info") = 0 Then Sqlstr = node.InnerText & " " & SrchSQL
                ' this is the table we are getting the list of fields for 

                arr = GetPBSData(Sqlstr, txt, DBLoc)
                LocReport.DataSources.Add(New ReportDataSource(txt, arr.Tables(0)))
            Next


            dev_Info = "<DeviceInfo>" + "<SimplePageHeaders>True</SimplePageHeaders>" + "</DeviceInfo>"

            bytes = LocReport.Render("PDF", Nothing, mimeType, encoding, extension, StreamIds, Warnings)

            getBytePDF = bytes
        Catch ex As Exception

            ' The rethrow hands the exception to the caller; the assignment before it has no
            ' effect on what the caller receives.
            getBytePDF = bytes
            Throw
        End Try



    End Function
    ''' <summary>
    ''' Opens PBS.Mdb in the given folder through DAO, runs the query and copies the rows into a new
    ''' DataTable named SrchTbl. It returns a DataSet holding that table; a failure closes the DAO
    ''' objects and rethrows.
    ''' </summary>
    Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As DataSet
        Dim ds As New DataSet
        Dim DB As New DAO.DBEngine
        Dim rs As DAO.Recordset = Nothing
        Dim Db1 As DAO.Database = Nothing
        Dim SQL As String
        Dim flds As Integer
        GetPBSData = ds

        Try
            ' A non-empty location without a backslash is read as a dotted path. Every dot becomes
            ' a backslash, so d:.acct becomes d:\acct. A name without dots is first prefixed with
            ' a backslash, so acct becomes \acct, the root of the current drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                Dim i As Integer
                flds = Len(DBLocation)
                For i = 1 To flds
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If
            If DBLocation = "" Or DBLocation = "p" Then DBLocation = "c:\pbsvb"

            Dim fldType As Integer
            Dim fldName As String
            SQL = ""

            ' The process's current directory and drive are switched to the database folder.
            ' OpenDatabase is called with False for exclusive and True for read-only.
            ChDir(DBLocation)
            If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
            Db1 = DB.OpenDatabase(DBLocation & "\PBS.Mdb", False, True)
            ' this is a new addition, so we can compare values 
            If InStr(SrchSQL, "'IE") > 0 Then
                SrchSQL = SrchSQL.Replace("PBO.", "PBS.")
                If InStr(LCase(SrchSQL), "pbstrans") > 0 Or InStr(LCase(SrchSQL), "stktrans") > 0 Then
                    Try
                        Dim Rs1 As DAO.Recordset
                        Dim Active As Boolean
                        Rs1 = Db1.OpenRecordset("Select Activated999 from Pbs.BusInfo")
                        Active = Rs1.Fields("Activated999").Value
                        Rs1.Close()
                        If Active = True Then SrchSQL = sql999(SrchSQL)
                    Catch ex As Exception
                    End Try
                End If

            End If
            rs = Db1.OpenRecordset(SrchSQL)
            ' For a DAO recordset, RecordCount counts only the rows visited so far. Moving to the
            ' last row makes it the full count, which the DataSet name uses: dsPBS12 for 12 rows.
            If rs.RecordCount > 0 Then
                rs.MoveLast(0)
                rs.MoveFirst()
            End If


            Dim fldInc As Integer
            Dim datasetName As String
            datasetName = "dsPBS" & rs.RecordCount.ToString
            ds = New DataSet(datasetName)


            Dim table As DataTable = New DataTable(SrchTbl)
            For Each f As DAO.Field In rs.Fields

                flds = f.Type
                fldName = f.Name
                Dim column As New DataColumn(fldName)
                ' Dates map to DateTime, and long, currency, single and double map to Double.
                ' Booleans map to Boolean, and every other DAO type, integer and byte included,
                ' stays String.
                column.DataType = System.Type.GetType("System.String")
                If rs.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                    column.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldName).Type = DAO.DataTypeEnum.dbLong Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbCurrency Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbSingle Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbDouble Then
                    column.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    column.DataType = System.Type.GetType("System.Boolean")
                End If


                column.ColumnName = fldName
                table.Columns.Add(column)

            Next
            ' CoName is added after the query's own columns and never filled here, so it is empty
            ' in every row. A query that already returns a CoName column makes this Add throw.
            table.Columns.Add("CoName", System.Type.GetType("System.String"))

            ds.Tables.Add(table)

            fldInc = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    fldInc = fldInc + 1
                    Dim row As DataRow = table.NewRow
                    For Each f As DAO.Field In rs.Fields

                        flds = f.Type
                        fldName = f.Name
                        ' Values are copied field by field by name, so each row's columns line up
                        ' with the ones created above.
                        row.Item(fldName) = rs.Fields(fldName).Value
                    Next
                    table.Rows.Add(row)
                    rs.MoveNext()


                Loop
            Else

            End If

            rs.Close()
            Db1.Close()

            GetPBSData = ds
        Catch ex As Exception
            ' rs and Db1 may still be Nothing here if the failure came before they were opened.
            PBS.CloseAll(rs, Db1)
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Each replacement ignores case and covers every occurrence, writing the lower-case text
    ''' given, so FROM StkTrans becomes from pbo.stktrans. The pbs. forms are replaced first, so
    ''' already prefixed names are not matched again by the from, join and bracket patterns.
    ''' </summary>
    Function sql999(ByVal sql As String) As String
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, , CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, , CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, , CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, , CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, , CompareMethod.Text)
        Return sql
    End Function
    ''' <summary>
    ''' Reads the input two characters at a time, puts a 1 in front, takes Val and subtracts 70 to
    ''' get a character code. The pair 30 gives 130 - 70 = 60, and pairs 00 to 99 give codes 30 to
    ''' 129. An empty input returns an empty string.
    ''' </summary>
    Function xS(ByVal s As String) As String
        xS = ""
        Dim v As Integer
        Dim i As Integer
        Dim flds As Integer = Len(s)
        For i = 1 To flds Step 2
            v = Val("1" & Mid(s, i, 2)) - 70
            xS = xS & Chr(v)
        Next

    End Function

  
End Class
