' A company folder with the settings rows, a customer and a product, for posting transactions.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports System.Web

Public Module Company
    ''' <summary>
    ''' Builds a company folder with PBS, PBO and PBSPost files and seeds each settings table with
    ''' one row. Invoices continue from 1000 and credits from 500, and branches are off (CsgnYN 0).
    ''' Tax code G is 10% on tax-exclusive prices. It also adds customer C1 and active product P1
    ''' with 10 in stock at cost 4 and price 9.
    ''' </summary>
    Public Function MakeTradingCompany() As String
        Dim dir = MakeCompany("PBS", "PBO", "PBSPost")
        RunSqlite(Path.Combine(dir, "PBS.Mdb"),
            "INSERT INTO Info (Name, PbsDate, InvoiceNo, CreditNo, CsgnYN) VALUES ('Test Traders', '" & Format(Today, "yyyy-MM-dd") & " 00:00:00', 1000, 500, 0);" &
            "INSERT INTO PBSInfo (TaxRateG, GSTIncPrice) VALUES (10, 0);" &
            "INSERT INTO BusInfo (LastPostingUID) VALUES (0);" &
            "INSERT INTO GLInfo DEFAULT VALUES;" &
            "INSERT INTO Customer (CustCode, BillTo, Name) VALUES ('C1', 'C1', 'First Customer');" &
            "INSERT INTO Product (Part, Descr, InStkQty, AveCost, Price1, Active) VALUES ('P1', 'Brake pad', 10, 4, 9, -1);")
        Return dir
    End Function

    ''' <summary>
    ''' One-line invoice in dx form: names, "~|" then values, and "~~" before the line table. For
    ''' qty 3 at 9 the header carries SubTotal 27, SalesTax 2.7 and Total 1.1 times 27, a tenth to
    ''' match TaxRateG. The run "~_0~_1~_1~_0~_" is Paymethod, Account, AdjustStock and BatchID,
    ''' which tests replace to change those values.
    ''' </summary>
    Public Function InvoiceDX(part As String, qty As Integer, price As Double) As String
        ' Same dd/MM/yyyy text as TodayText, so one Replace of TodayText moves every date of the
        ' invoice.
        Dim d = Format(Today, "dd/MM/yyyy")
        Return "ID~_CustCode~_BillTo~_Name~_InvType~_PbsDate~_DueDate~_EntryDate~_PayDate~_Paymethod~_Account~_AdjustStock~_BatchID~_SubTotal~_SalesTax~_Total" &
            "~|IE~_C1~_C1~_First Customer~_I~_" & d & "~_" & d & "~_" & d & "~_" & d & "~_0~_1~_1~_0~_" & qty * price & "~_" & qty * price / 10 & "~_" & qty * price * 1.1 &
            "~~Lne~_UID~_ApplyUID~_Part~_Desc~_Ord~_Supp~_BOrd~_RefPrice~_Disc~_Price~_Nett~_TaxCode~_UnitCost" &
            "~|1~_0~_0~_" & part & "~_Brake pad~_" & qty & "~_" & qty & "~_0~_" & price & "~_0~_" & price & "~_" & qty * price & "~_G~_4"
    End Function
    ''' <summary>Serves dralerex.aspx of another company on a free localhost port while act runs with its ServerIP
    ''' ("localhost:port"): each of the requests posts its values, by position, to getFunction of this process, answered in UTF-8 as the page answers.</summary>
    Public Sub ServeDraleRexPage(requests As Integer, act As Action(Of String))
        ' Listening on port 0 lets the system choose a free port; the probe is stopped so
        ' HttpListener can register that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using server As New HttpListener()
            server.Prefixes.Add("http://localhost:" & port & "/peltalia/")
            server.Start()
            ' The task answers exactly `requests` requests; GetContext blocks, so if act sends
            ' fewer, the task never ends and the Wait below fails after 10 seconds.
            Dim page = Task.Run(Sub()
                                    For n = 1 To requests
                                        Dim ctx = server.GetContext()
                                        ' Field names are ignored: values fill rp in posted order,
                                        ' the way the page reads them by position; rp has 13
                                        ' slots, so a form with more fields throws.
                                        Dim form = HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream).ReadToEnd())
                                        Dim rp(12) As String
                                        For i = 0 To form.Count - 1
                                            rp(i) = form(i)
                                        Next
                                        ' Encoding the reply as UTF-8 keeps accented text intact
                                        ' on its way back to the caller.
                                        Dim reply = Text.Encoding.UTF8.GetBytes(New DraleRex.DraleRex().getFunction(rp))
                                        ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                                        ctx.Response.Close()
                                    Next
                                End Sub)
            act("localhost:" & port)
            Assert.True(page.Wait(10000))
        End Using
    End Sub
End Module
