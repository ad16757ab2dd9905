' File, mail and page jobs of the web part: the Excel round trip, a transaction mailed as a PDF report,
' the MURound codes, the XLReport spreadsheet's group subtotals and the ad hoc chart's parts.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.UI.WebControls

Public Class FileMailTests
    <Fact>
    Public Sub ExcelFile_SavedFromDx_ReadsBackTheSameRows()
        Dim web As New DraleRex.DraleRex
        ' The third row has an empty first cell; the round trip must keep it, so the columns stay
        ' aligned.
        Dim file = Path.Combine(MakeCompany(), "parts.xls")
        Dim dx = "Part~_Descr~_Qty~|P1~_Brake pad~_3~|P2~_Brake disc~_1~|~_Rotor~_2"
        Assert.Equal("Success", web.saveExcelFileDX(dx, file, "Parts"))
        ' Exact equality also requires numbers to read back as the plain text written ("3", not
        ' "3.0").
        Assert.Equal(dx, web.readExcelFileDX(file, "Parts"))
    End Sub

    <Fact>
    Public Sub EmailDX_MailsThePostedTransactionAsAPdfReport()
        Dim dir = MakeTradingCompany()
        Dim web As New DraleRex.DraleRex
        ' Posts an invoice of 3 P1 at 9; the returned ID names both the mail subject and the
        ' attachment file.
        Dim id = web.UpdateTransactionDX(InvoiceDX("P1", 3, 9), "IE", dir)
        ' The mail server is the company's EmailHost, on the SMTP port; this test's sink listens there.
        Dim host = "127.0.0." & New Random().Next(2, 250)
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE BusInfo SET EmailHost = '" & host & "', EmailFrom = 'shop@test.example', EmailName = 'Test Traders';")
        ' The report layout goes where the code looks for it: BaseDirectory & "PeachReports\<name>.rdl".
        Dim layout = (AppDomain.CurrentDomain.BaseDirectory & "PeachReports\POLInvoice.rdl").Replace("\", "/")
        Directory.CreateDirectory(Path.GetDirectoryName(layout))
        File.Copy(Path.Combine(RepoRoot(), "002_DraleRex", "src", "PeachReports", "POLInvoice.rdl"), layout, True)
        Dim sink As New TcpListener(IPAddress.Parse(host), 25)
        sink.Start()
        Try
            ' The listener is already started, so the mail client's connection waits in its queue
            ' until ReceiveMail accepts it.
            Dim received = Task.Run(Function() ReceiveMail(sink))
            ' The folder as the code's callers write it, with backslashes.
            ' A copy list is written as the To list may be, with semicolons.
            Assert.Equal("Success", web.emailID(id, "POLInvoice", dir.Replace("/", "\"), "customer@test.example", "accounts@test.example;boss@test.example", "Thank you"))
            ' Blocks until the client sends QUIT or closes the connection.
            Dim mail = received.Result
            ' (?im) makes ^ match at each line start and ignores case, so this finds the cc header
            ' line listing both copy addresses in order.
            Assert.Matches("(?im)^cc:.*accounts@test\.example.*boss@test\.example", mail)
            Assert.Contains("Subject: Transaction " & id & " attached from Test Traders", mail)
            ' The base64 body follows the attachment's filename header and a blank line; the
            ' character class stops at the next MIME boundary line.
            Dim attachment = Regex.Match(mail, "filename=" & id & "\.pdf\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)", RegexOptions.IgnoreCase)
            Dim pdf = Encoding.ASCII.GetString(Convert.FromBase64String(attachment.Groups(1).Value))
            Assert.StartsWith("%PDF", pdf)
            Assert.Contains("Brake pad", pdf)
        Finally
            ' Stopping in Finally frees the address and port even when an assert fails.
            sink.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MURound_TakesThePriceToTheCodesCents()
        Dim web As New DraleRex.DraleRex
        ' Worked cases: A takes 9.2 up to 9.95, B takes 9.2 to 9.5 and 9.7 to 9.9, and C takes 9.2
        ' to 9.99. They are compared to 6 decimals.
        Assert.Equal(9.95, web.MURound(9.2, "A"), 6)
        Assert.Equal(9.5, web.MURound(9.2, "B"), 6)
        Assert.Equal(9.9, web.MURound(9.7, "B"), 6)
        Assert.Equal(9.99, web.MURound(9.2, "C"), 6)
    End Sub

    <Fact>
    Public Sub XLReport_PutsEachGroupUnderItsHeadingWithASubtotal_AndAGrandTotal()
        ' Stock values are InStkQty × AveCost: B1 10 × 12.5 = 125 and B2 4 × 55 = 220 give BRAKES
        ' 345; F1 30 × 4.2 = 126 is FILTERS. The grand total is 471.
        Dim month = MakeMonthCompany("xltest-",
            "INSERT INTO Product (Part, Descr, GrpCode, InStkQty, AveCost) VALUES ('B1', 'Brake pad', 'BRAKES', 10, 12.5), ('B2', 'Brake disc', 'BRAKES', 4, 55), ('F1', 'Oil filter', 'FILTERS', 30, 4.2);")
        Dim dir = Path.Combine("/pbsvb", month)
        Try
            Dim xls = Path.Combine(dir, "report.xls")
            File.WriteAllBytes(xls, PostXLReport(month))
            Dim rows = New DraleRex.DraleRex().readExcelFileDX(xls).Split({"~|"}, StringSplitOptions.None).Select(Function(r) r.Split({"~_"}, StringSplitOptions.None)).ToList()
            ' The expected first column: header, group heading, the group's rows, SubTotal, a
            ' blank spacer between groups, then the last group and a final Total.
            Assert.Equal({"GrpCode", "Group: BRAKES", "BRAKES", "BRAKES", "SubTotal", "", "Group: FILTERS", "FILTERS", "SubTotal", "Total"}, rows.Select(Function(r) r(0)))
            ' Column 8 of each total row holds the summed value: 345, 126, then 471.
            Assert.Equal({"345", "126", "471"}, rows.Where(Function(r) r(0).EndsWith("Total")).Select(Function(r) r(8)))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' A month folder of \pbsvb, which the XLReport and chart pages read, named by prefix and a random tail so it is this
    ''' test's own, holding a PBS.Mdb with its Info row and the rows given. Returns the month.
    ''' </summary>
    Private Shared Function MakeMonthCompany(prefix As String, rows As String) As String
        ' Eight hex digits of a new GUID keep parallel or repeated runs from sharing a folder.
        Dim month = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Directory.CreateDirectory(Path.Combine("/pbsvb", month))
        ' The full PBS schema plus an Info row with its PbsDate; the caller's rows are appended to
        ' the same script.
        RunSqlite(Path.Combine("/pbsvb", month, "PBS.Mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", "PBS.sql")) &
            "INSERT INTO Info (Name, PbsDate) VALUES ('Test Traders', '2024-01-31 00:00:00');" & rows)
        Return month
    End Function

    ''' <summary>Answers one SMTP client and returns the message text it sent.</summary>
    Private Shared Function ReceiveMail(listener As TcpListener) As String
        ' Speaks just enough SMTP: a 220 greeting, then 250 for every command. DATA gets 354, and
        ' lines are collected up to a lone "." line.
        Using client = listener.AcceptTcpClient(), stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim message As New StringBuilder
            writer.WriteLine("220 sink")
            Do
                Dim line = reader.ReadLine()
                ' ReadLine returns Nothing once the client closes the stream, which ends the
                ' session like QUIT.
                If line Is Nothing OrElse line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then Exit Do
                If line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    writer.WriteLine("354 end with .")
                    line = reader.ReadLine()
                    While line IsNot Nothing AndAlso line <> "."
                        message.AppendLine(line)
                        line = reader.ReadLine()
                    End While
                End If
                ' The same 250 answers each command and also the end of the message body.
                writer.WriteLine("250 ok")
            Loop
            writer.WriteLine("221 bye")
            Return message.ToString()
        End Using
    End Function

    <Fact>
    Public Sub ChartDetails_AdHoc_ShowsAPartMarked1_OnlyInTheListedYears()
        ' Three ad hoc rows across two years; the chart is expected to list AAA1X and BBB2Z but
        ' not AAA1Y.
        Dim month = MakeMonthCompany("charttest-", "INSERT INTO PpAdHoc (part, YYear, CurrBal) VALUES ('AAA1X', '2007', 11), ('AAA1Y', '2015', 21), ('BBB2Z', '2015', 31);")
        Dim dir = Path.Combine("/pbsvb", month)
        Try
            Dim page As New DraleRex.ChartDetails()
            Dim months As New DropDownList()
            months.Items.Add(month)
            ' Outside a page request, the designer controls do not exist, so each is created and
            ' set on its property by reflection.
            GetType(DraleRex.ChartDetails).GetProperty("cmbMonths", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, months)
            Dim charts As New Dictionary(Of String, System.Web.UI.DataVisualization.Charting.Chart)
            ' Each chart needs one Series and one ChartArea for GenerateReport to fill.
            For Each name In {"chartProduct", "chartProductCurrent", "chartAdHoc"}
                charts(name) = New System.Web.UI.DataVisualization.Charting.Chart()
                charts(name).Series.Add(New System.Web.UI.DataVisualization.Charting.Series())
                charts(name).ChartAreas.Add(New System.Web.UI.DataVisualization.Charting.ChartArea())
                GetType(DraleRex.ChartDetails).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, charts(name))
            Next
            GetType(DraleRex.ChartDetails).GetMethod("GenerateReport", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, Nothing)
            ' Each point's axis label is a part code, so the labels show which ad hoc rows were
            ' charted.
            Assert.Equal({"AAA1X", "BBB2Z"}, charts("chartAdHoc").Series(0).Points.Select(Function(p) p.AxisLabel))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>Runs the XLReport page's postback for the month folder and returns the spreadsheet it sends.</summary>
    Private Shared Function PostXLReport(month As String) As Byte()
        ' HttpContext is built over the captured worker request, so everything the response sends
        ' lands in Body.
        Dim request As New CapturedRequest()
        Dim context As New HttpContext(request)
        Dim page As New DraleRex.XLReport()
        ' A page outside the web host gets its context and response as the host would give them.
        Dim fields = GetType(System.Web.UI.Page).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
        fields.Single(Function(f) f.FieldType Is GetType(HttpContext)).SetValue(page, context)
        fields.Single(Function(f) f.FieldType Is GetType(HttpResponse)).SetValue(page, context.Response)
        ' "Current" comes first and the test month is selected, so XLData reads that month's
        ' folder.
        Dim months As New DropDownList()
        months.Items.Add("Current")
        months.Items.Add(month)
        months.SelectedValue = month
        GetType(DraleRex.XLReport).GetProperty("cmbMonths", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(page, months)
        GetType(DraleRex.XLReport).GetMethod("XLData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page, Nothing)
        ' Holds only the bytes the response sent through SendResponseFromMemory.
        Return request.Body.ToArray()
    End Function

    ''' <summary>
    ''' Worker request whose one override keeps the response body; any other output goes to the
    ''' StringWriter or the base class.
    ''' </summary>
    Private Class CapturedRequest
        Inherits System.Web.Hosting.SimpleWorkerRequest
        Public ReadOnly Body As New MemoryStream()

        Public Sub New()
            MyBase.New("/peltalia", Path.GetTempPath(), "XLReport.aspx", "", New StringWriter())
        End Sub

        Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
            Body.Write(data, 0, length)
        End Sub
    End Class
End Class
