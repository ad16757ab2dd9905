Imports System.Web.Services
Imports System.Web.Services.Protocols
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    Public Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String
        ' An empty dx makes the method fall back to a built-in sample order and data location. The
        ' header block and the lines block are separated by ~~, fields by ~_, and rows by ~|, so
        ' the method can be run without any input.
        If dx = "" Then
            dx = "UID~_CustCode~_BillTo~_Name~_Address1~_Address2~_Address3~_DelName~_DelAd1~_DelAd2~_DelAd3~_PackSlip~_OrderNo~_DueDate~_Reference~_SalesMan~_Courier~_ConNote~_Cartons~_Weight~_Message~_SubTotal~_Freight~_GST~_Total~_Area~_Status~_UserID~_Paid~_PmtMethod~_Tendered~_Change~_InvoicedBy~_PackedBy~_CheckedBy~_CashDiscRate~_CashDiscAmount~_CommRate~_CommAmount~_PayDays~_PayDate~_DeptCode~_GLCode~_Email~|0~_301101~_301101~_Sample Motors Eastside~_ ~_ ~_   ~_Sample Motors Eastside~_ ~_ ~_   ~_~_TEST***~_21/Aug/2009~_~_~_ROAD~_~_~_~_***TEST ONLY ***~_112.12~_0~_11.21~_123.33~_~_Final~_AB301101~_0~_~_0~_0~_~_~_~_~_~_~_~_~_~_~_~_sales@orders.example~~RecordCount~_Part~_RefPart~_Description~_Status~_Ord~_Supp~_RefPrice~_Disc~_Price~_Total~_UID~|0~_Z9Y~_93827621  ~_SPARK PLUG  ~_ORD~_1~_1~_7.99  ~_ ~_4.36  ~_4.36  ~_ ~|1~_AS9V~_9314409032939  ~_ECHLIN CONTACT SET  ~_ORD~_1~_1~_ ~_ ~_3.69  ~_3.69  ~_ ~|2~_Z9Y~_9315466104690  ~_ACL VRS KIT  ~_ORD~_1~_1~_ ~_ ~_115.28  ~_115.28  ~_"
            DBLocation = "d:\freetime"
        End If
        Dim pbs As String
        ' The unmodified text is kept so UpdateCustomerOrder receives the payload exactly as it
        ' arrived, before any character substitution.
        Dim origdx = dx
        ' ^ and ` stand in for & and < in the incoming text, and are turned back into the real
        ' characters before parsing.
        dx = dx.Replace("^", "&").Replace("`", "<")
        Dim delim1 As String = Chr(149)
        Dim delim2 As String = Chr(151)
        Dim delim3 As String = Chr(155)
        ' Each two-character marker is collapsed to one separator character, so a single-character
        ' Split can be used. Chr(149) splits the header from the lines, Chr(151) separates fields,
        ' and Chr(155) separates rows.
        dx = dx.Replace("~~", delim1)
        dx = dx.Replace("~_", delim2)
        dx = dx.Replace("~|", delim3)
        ' Only the first two segments are used: segment 0 holds the single header row and segment
        ' 1 holds the item rows. A payload without ~~ raises an error when dxs(1) is read.
        Dim dxs() As String = dx.Split(delim1)
        pbs = dxs(0)
        dx = dxs(1)

        Dim dt As New System.Data.DataTable
        ' The tables are looked up later by the names Stktrans and Pbstrans, so these names must
        ' not change.
        dt = fnCreateDataTable(dx)
        dt.TableName = "Stktrans"

        Dim dtTmp As New System.Data.DataTable
        dtTmp = fnCreateDataTable(pbs)
        dtTmp.TableName = "Pbstrans"
        Dim ds As DataSet
        ds = New DataSet("CustomerOrder")
        'create pbstrans datatable
        ds.Tables.Add(dtTmp)
        ds.Tables.Add(dt)
        Dim packslip As Double = Val(ds.Tables("Pbstrans").Rows(0).Item("PackSlip"))
        Dim status As String = Trim(ds.Tables("Pbstrans").Rows(0).Item("Status"))
        ' The update result is returned to the caller whatever happens next. A leading "!" marks a
        ' failure, the same convention the export methods use in their Catch blocks.
        Dim res As String = UpdateCustomerOrder(ds, DBLocation, origdx)
        If Mid(res, 1, 1) <> "!" Then
            ' Only successful updates whose status does not start with O (in any case) are
            ' exported. The sample status "Final" starts with F, so it is exported.
            If UCase(Mid(status, 1, 1)) <> "O" Then
                ' Each CSV copy is written only when its folder already exists, and no folder is
                ' created. The export results are ignored, so a failed export never changes res.
                Dim csvPath As String = DBLocation & "\POLData"
                Dim csvDirectory As New System.IO.DirectoryInfo(csvPath)
                Dim csvHistDirectory As New System.IO.DirectoryInfo(csvPath & "\History")
                If csvDirectory.Exists Then
                    UpdateCustomerOrderAsCSV(ds, csvPath, res)
                    If csvHistDirectory.Exists Then
                        UpdateCustomerOrderAsCSV(ds, csvPath & "\History", res)
                    End If
                End If
                '************ check if the directory exists and save it
                Dim fxPath As String = "D:\ExpData"
                Dim fxPathHist As String = "C:\InetPub\wwwroot\peltalia\History"
                Dim fxDirectory As New System.IO.DirectoryInfo(fxPath)
                Dim fxHistDirectory As New System.IO.DirectoryInfo(fxPathHist)
                ' The pipe-delimited file goes to the primary export folder, or, if that is
                ' missing, to the fallback folder. The history copy is written only after one of
                ' these two has been written.
                If fxDirectory.Exists Then
                    UpdateCustomerOrderAsFile(ds, DBLocation, res, fxPath)
                    If fxHistDirectory.Exists Then
                        UpdateCustomerOrderAsFile(ds, DBLocation, res, fxPathHist)
                    End If
                Else
                    fxPath = "c:\ExpData"
                    fxDirectory = New System.IO.DirectoryInfo(fxPath)
                    If fxDirectory.Exists Then
                        UpdateCustomerOrderAsFile(ds, DBLocation, res, fxPath)
                        If fxHistDirectory.Exists Then
                            UpdateCustomerOrderAsFile(ds, DBLocation, res, fxPathHist)
                        End If
                    End If
                End If
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Writes the order as a pipe-delimited .soi file with a type-0 header record and one type-1
    ''' record per exported line. It returns the pack slip number on success, or "!" followed by the
    ''' error message on failure.
    ''' </summary>
    Public Function UpdateCustomerOrderAsFile(ByVal customerorderds As DataSet, ByVal DBLocation As String, ByVal PackSlipNo As String, ByVal orderLocation As String) As String

        Dim pbs As DataTable
        Dim stk As DataTable

        Try

            pbs = customerorderds.Tables("Pbstrans")
            stk = customerorderds.Tables("Stktrans")
            Dim filepathh As String
            Dim masterdoc As String
            Dim filedetail As String

            Dim y As Integer
            Dim ordlines As Integer
            masterdoc = ""
            filedetail = ""
            Dim sep As String = "|"
            ordlines = stk.Rows.Count
            ' DueDate is not written here, but a value that CDate cannot parse still throws and
            ' ends in the "!" return.
            Dim dueDate As Date = CDate(pbs.Rows(0).Item("DueDate"))
            Dim fdate As String = Now.ToString("ddMMyy")
            Dim ftime As String = Now.ToString("HHmmss")
            Dim CustomerCode As String = pbs.Rows(0).Item("CustCode")
            Dim OrderNumber As String = pbs.Rows(0).Item("OrderNo")
            Dim CourierName As String = pbs.Rows(0).Item("Courier")
            Dim orderlocaleStream As System.IO.FileStream
            Dim orderpathstreamWriter As System.IO.StreamWriter
            Dim partnuml() As String
            Dim partnumi As String
            Dim x As Integer
            Dim email As Object = pbs.Rows(0).Item("Email")


            ' Adding 10000000 pads the pack slip to eight digits, and the leading 1 is then
            ' overwritten with 0. Example: 123 becomes 10000123, then "10000123" after Trim strips
            ' the sign space that Str adds, and finally "00000123".
            Dim tempPackSlip As Long = Val(PackSlipNo) + 10000000
            Dim tmp As String = Trim(Str(tempPackSlip))
            Mid(tmp, 1, 1) = "0"

            ' ReDim with the row count gives one spare slot at the end, which is never read.
            ReDim partnuml(stk.Rows.Count)
            x = 0
            For y = 0 To stk.Rows.Count - 1
                partnuml(y) = stk.Rows(y).Item("Part")
            Next
            ' Rows that repeat a part have their Ord added to the first occurrence and set to 0,
            ' so the export filter drops them. Example: parts A, B, A with Ord 1, 2, 3 become 4,
            ' 2, 0. This changes the caller's DataSet. Running it again, as the history export
            ' does, leaves the values unchanged because the duplicates are already 0.
            For y = 0 To stk.Rows.Count - 1
                partnumi = stk.Rows(y).Item("Part")
                For x = y + 1 To stk.Rows.Count - 1
                    If x <> y Then
                        If partnuml(x) = partnumi Then
                            stk.Rows(y).Item("Ord") = Val(stk.Rows(y).Item("Ord")) + Val(stk.Rows(x).Item("Ord"))
                            stk.Rows(x).Item("Ord") = 0
                        End If
                    End If
                Next
            Next
            x = 0
            ' Counts the lines that will be written, using the same filter as the detail loop, so
            ' the header's line count matches the number of detail records.
            For y = 0 To stk.Rows.Count - 1
                If stk.Rows(y).Item("Status") <> "DTS" And stk.Rows(y).Item("Status") <> "X" And Val(stk.Rows(y).Item("Ord")) > 0 Then
                    x = x + 1
                End If
            Next
            filepathh = tmp & ".soi"
            Dim shortordno As String = tmp
            ' The comparison is an ordinal-style string test, so an empty order number fails it
            ' and the prefix stays as the padded pack slip alone. With "TEST***" the prefix
            ' becomes "00000123-TEST***".
            If OrderNumber > "." Then
                shortordno = tmp & "-" & OrderNumber
            End If
            ' FileMode.Create replaces any earlier file for the same pack slip. The time written
            ' below uses a 24-hour clock.
            orderlocaleStream = New System.IO.FileStream(orderLocation & "\" & filepathh, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            orderpathstreamWriter = New System.IO.StreamWriter(orderlocaleStream)
            ' The header fields are, in order: record type 0, line count, date, time, customer,
            ' order prefix, several empty total, weight and carton fields, courier, a fixed
            ' message, email, and a fixed trailing value.
            masterdoc = masterdoc & "0" & sep
            masterdoc = masterdoc & Trim(Str(x)) & sep
            masterdoc = masterdoc & fdate & sep 'despatch date
            masterdoc = masterdoc & ftime & sep 'despatch time
            masterdoc = masterdoc & CustomerCode & sep
            masterdoc = masterdoc & shortordno & sep 'order prefix
            masterdoc = masterdoc & sep 'total minus post dated
            masterdoc = masterdoc & sep 'total order
            masterdoc = masterdoc & sep 'weight
            masterdoc = masterdoc & sep 'cartons
            masterdoc = masterdoc & sep 'cartons total
            masterdoc = masterdoc & sep 'cartons to go
            masterdoc = masterdoc & CourierName & sep 'carriers
            masterdoc = masterdoc & "EDI Order" & sep 'PartMessage
            masterdoc = masterdoc & sep
            masterdoc = masterdoc + email + sep
            masterdoc = masterdoc & sep
            masterdoc = masterdoc & "101270"
            orderpathstreamWriter.WriteLine(masterdoc)

            x = 0
            For y = 0 To stk.Rows.Count - 1
                ' Lines with status DTS or X, and lines whose Ord was zeroed or was never
                ' positive, are skipped.
                If stk.Rows(y).Item("Status") <> "DTS" And stk.Rows(y).Item("Status") <> "X" And Val(stk.Rows(y).Item("Ord")) > 0 Then
                    filedetail = ""
                    x = x + 1
                    Dim partreference As String = stk.Rows(y).Item("RefPart")
                    Dim partlinenumber As String = stk.Rows(y).Item("Part")
                    Dim partordqty As String = Trim(Str(Val(stk.Rows(y).Item("Ord"))))
                    Dim partprice As String = Trim(Str(Val(stk.Rows(y).Item("Price"))))
                    filedetail = filedetail & "1" & sep
                    ' x restarts at 0, so the written lines are numbered 1..n without gaps, even
                    ' when rows are skipped.
                    filedetail = filedetail & (Trim(Str(x))) & sep
                    filedetail = filedetail & partreference & sep
                    filedetail = filedetail & partlinenumber & sep
                    filedetail = filedetail & sep
                    filedetail = filedetail & partordqty & sep
                    filedetail = filedetail & sep
                    filedetail = filedetail & ""
                    orderpathstreamWriter.WriteLine(filedetail)
                End If
            Next

            orderpathstreamWriter.Flush()
            orderpathstreamWriter.Close()
            orderlocaleStream.Close()
            Return PackSlipNo
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Writes a caret-separated text file named CO_&lt;pack slip&gt;.txt with a header row and one
    ''' row per exported item. It returns the pack slip, or "!" followed by the message if anything
    ''' throws.
    ''' </summary>
    Public Function UpdateCustomerOrderAsCSV(ByVal customerorderds As DataSet, ByVal OrderPath As String, ByVal PackSlipNo As String) As String
        Dim pbs As DataTable
        Dim stk As DataTable

        Try
            pbs = customerorderds.Tables("Pbstrans")
            stk = customerorderds.Tables("Stktrans")
            Dim filedetail As String
            Dim sep As String = "^"
            Dim ordlines As Integer
            ordlines = stk.Rows.Count
            Dim dueDate As Date = CDate(pbs.Rows(0).Item("DueDate"))
            Dim fdate As String = Now.ToString("ddMMyy")
            Dim ftime As String = Now.ToString("hhmmss")
            Dim CustomerCode As String = pbs.Rows(0).Item("CustCode")
            Dim OrderNumber As String = pbs.Rows(0).Item("OrderNo")
            Dim CourierName As String = pbs.Rows(0).Item("Courier")
            Dim PartMessage As String = pbs.Rows(0).Item("Message")
            Dim OrderStream As System.IO.FileStream
            Dim OrderStreamWriter As System.IO.StreamWriter
            Dim y As Integer

            ' In UpdateCustomerOrderDX this runs before UpdateCustomerOrderAsFile, so the rows
            ' here have not yet been merged by part and duplicate parts appear as separate rows.
            OrderStream = New System.IO.FileStream(OrderPath & "\" & "CO_" & PackSlipNo & ".txt", IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            OrderStreamWriter = New System.IO.StreamWriter(OrderStream)


            '----------------------WRITE HEADER LINE-------
            filedetail = ""
            filedetail = filedetail & "CustCode" & sep
            filedetail = filedetail & "Date" & sep
            filedetail = filedetail & "OrderNo" & sep
            filedetail = filedetail & "PackSlipNo" & sep
            filedetail = filedetail & "Part" & sep
            filedetail = filedetail & "Qty" & sep
            filedetail = filedetail & "Price" & sep
            filedetail = filedetail & "Message" & ""
            OrderStreamWriter.WriteLine(filedetail)

            For y = 0 To stk.Rows.Count - 1
                ' The part must be non-blank after trimming and the quantity must be positive.
                ' Unlike the .soi export, item status is not checked here.
                If Trim(stk.Rows(y).Item("Part")) > "!" And Val(stk.Rows(y).Item("Ord")) > 0 Then
                    Dim partreference As String
                    Dim partlinenumber As String
                    Dim partordqty As String
                    Dim partprice As String
                    filedetail = ""
                    partreference = stk.Rows(y).Item("RefPart")
                    partlinenumber = stk.Rows(y).Item("Part")
                    partordqty = Trim(Str(Val(stk.Rows(y).Item("Ord"))))
                    partprice = Trim(Str(Val(stk.Rows(y).Item("Price"))))
                    filedetail = ""
                    filedetail = filedetail & CustomerCode & sep
                    ' The date is turned into text by implicit conversion, so its format follows
                    ' the current culture.
                    filedetail = filedetail & dueDate & sep
                    filedetail = filedetail & OrderNumber & sep
                    filedetail = filedetail & PackSlipNo & sep
                    filedetail = filedetail & partlinenumber & sep
                    filedetail = filedetail & partordqty & sep
                    filedetail = filedetail & partprice & sep
                    filedetail = filedetail & PartMessage & ""
                    OrderStreamWriter.WriteLine(filedetail)
                End If
            Next
            OrderStreamWriter.Flush()
            OrderStreamWriter.Close()
            OrderStream.Close()

            Return PackSlipNo
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Entry point for callers that already hold a DataSet. It skips parsing and all file exports
    ''' and returns UpdateCustomerOrder's result unchanged.
    ''' </summary>
    Public Function UpdateCustomerOrderDS(ByVal ds As DataSet, ByVal DBLocation As String, ByVal dxTrn As String) As String
        Return UpdateCustomerOrder(ds, DBLocation, dxTrn)
    End Function

End Class
