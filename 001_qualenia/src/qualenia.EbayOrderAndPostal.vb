Imports System.IO
Imports Microsoft.Reporting.WinForms
Imports Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.ComponentModel

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "eBay Order Import"
    ''' <summary>
    ''' Reads one pipe-delimited eBay order file into the shared order tables. It fills the first
    ''' row of PbstransDT as the order header, adds one StktransDT item for each line that has a
    ''' part, and adds one row to each postal table. PbstransDT.TableName also carries the outcome:
    ''' a value starting with "!" says why the import stopped, and any rows already filled stay in
    ''' the tables.
    ''' </summary>
    Public Sub importeBayOrder(ByVal OrderFilename)

        ' Guards the postal tables so a file gets only one consignment row, even when the order
        ' has several item lines.
        Dim postalAdded = False
        Dim fs As FileStream = Nothing

        Try
            ' FileShare.ReadWrite lets the file open even while another process still has it open
            ' for writing.
            fs = New FileStream(OrderFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sr As StreamReader = New StreamReader(fs)

            Dim srLine As String = ""
            Dim fields As String()
            Dim custCode As String = ""
            Dim custCodeFound As Boolean = False

            ' Stays "False" unless the country on the first data line is not "(AUS)". It is passed
            ' as a string to both the customer lookup and the totals routine.
            Dim gstExempt As String = "False"

            Do While sr.Peek() >= 0

                ' Upper-casing on read is what lets the later "AU $" replaces and the "(AUS)"
                ' comparison match.
                srLine = UCase(sr.ReadLine())

                Dim compareStr As String
                compareStr = "SALES RECORD NUMBER|USER ID|BUYER FULLNAME"

                ' Comparing with Nothing is true only for a non-empty line. The header line is
                ' recognised by its first three column names joined with pipes, and it is skipped.
                If srLine > Nothing And InStr(UCase(srLine), compareStr) = 0 Then

                    fields = srLine.Split("|")

                    ' A line with fewer than 34 fields stops the whole file, not just that line.
                    If fields.Length < 34 Then
                        PbstransDT.TableName = "!Format Incorrect"
                        Exit Do
                    Else

                        ' Only a field 23 that parses as a date is checked. An order dated on or
                        ' before the cutoff picker stops the import, while an unreadable date lets
                        ' the line through.
                        If IsDate(xtrim(fields(23))) Then
                            If xtrim(fields(23)) <= dateOnlyAfter.Value Then
                                PbstransDT.TableName = "!Before Date Range"
                                Exit Do
                            End If
                        End If

                        Dim delAddress1 As String      'Street Address 1 -  - [5]
                        Dim delAddress2 As String      '                    - [6]
                        Dim delSuburb As String        'Suburb           - [7]
                        Dim delState As String         'State            - [8]
                        Dim delPostcode As String      'Postcode         - [9]
                        Dim delCountry As String       'Country          - [10]
                        Dim delCountryCode As String

                        Dim neworder As String

                        ' Each address part is cut to 40 characters before trimming, so spaces
                        ' exposed by the cut are also removed.
                        delAddress1 = Trim(Mid(fields(5), 1, 40) & "")
                        delAddress2 = Trim(Mid(fields(6), 1, 40) & "")
                        delSuburb = Trim(Mid(fields(7), 1, 40) & "")
                        delState = Trim(Mid(fields(8), 1, 40) & "")
                        delPostcode = Trim(Mid(fields(9), 1, 40) & "")
                        delCountry = Trim(Mid(fields(10), 1, 40) & "")

                        ' The raw country is kept for the countryCode lookup, while delCountry
                        ' takes the AbvCity form used in the address lines and the GST test.
                        delCountryCode = delCountry
                        delCountry = AbvCity(delCountry)

                        neworder = Trim(fields(0) & "")

                        ' This runs on every data line, and a match on any line stops the file
                        ' with "!Order Exists".
                        If CheckIfOrderExists(neworder) Then
                            PbstransDT.TableName = "!Order Exists"
                            Exit Do
                        End If

                        ' The customer lookup runs once per file, on the first data line, so that
                        ' line's country alone decides GST exemption.
                        If Not custCodeFound Then
                            If UCase(delCountry) <> "(AUS)" Then
                                gstExempt = "True"
                            End If

                            custCode = CheckCustomerExistseBayMethod(fields, gstExempt)
                            custCodeFound = True

                            ' The customer routine reports failure as text beginning with "!".
                            ' That text is shown and copied into the table name. The reader is
                            ' closed here because Exit Sub skips the normal close after the loop.
                            If Mid(custCode, 1, 1) = "!" Then
                                MsgBox(custCode)
                                PbstransDT.TableName = custCode
                                sr.Close()
                                Exit Sub
                            End If
                        End If

                        'Record in Australia Post CSV

                        If Not postalAdded Then
                            Dim tmpRow = postalDT_AP.NewRow

                            Dim tmpCustCode = custCode
                            ' When chkCustCode is ticked, the order number becomes the consignment
                            ' code in both postal tables instead of the customer code.
                            If chkCustCode.Checked = True Then
                                tmpCustCode = neworder
                            End If

                            tmpRow("merchantCnsgneeCode") = tmpCustCode                          'Merchant Consignment Code (Unique identifier)**
                            tmpRow("cnsgneeName") = UCase(Trim(fields(2) & ""))                  'Consignee Name**
                            tmpRow("cnsgneeBusName") = ""                                        'Consignee Business Name**
                            tmpRow("cnsgneeAddrLine1") = UCase(delAddress1)                      'Consignee Address Line 1**
                            tmpRow("cnsgneeAddrLine2") = UCase(delAddress2)                      'Consignee Address Line 2
                            tmpRow("cnsgneeAddrLine3") = ""                                      'Consignee Address Line 3
                            tmpRow("cnsgneeAddrLine4") = ""                                      'Consignee Address Line 4
                            tmpRow("cnsgneeSuburb") = UCase(delSuburb)                           'Consignee Suburb
                            tmpRow("cnsgneeStateCode") = AbvCity(delState)                       'Consignee State Code**
                            tmpRow("cnsgneePcode") = UCase(delPostcode)                          'Consignee Postcode**
                            tmpRow("cnsgneeCntryCode") = UCase(countryCode(delCountryCode))      'Consignee Country Code**
                            tmpRow("cnsgneeFaxNbr") = ""                                         'Consignee Fax Number
                            tmpRow("cnsgneePhoneNbr") = LCase(Trim(fields(3) & ""))              'Consignee Phone Number
                            tmpRow("cnsgneeMobile") = ""                                         'Consignee Mobile Number
                            tmpRow("cnsgneeEmail") = LCase(Trim(fields(4) & ""))                 'Consignee Email Address
                            tmpRow("cnsgneeDelivyInstrn") = ""
                            tmpRow("cnsgneeCmnts") = ""

                            postalDT_AP.Rows.Add(tmpRow)

                            'Record in FastWays CSV

                            tmpRow = postalDT_FW.NewRow

                            tmpRow("Account_Number") = tmpCustCode                                    'Account Number
                            tmpRow("Company_Name") = ""                                               'Company Name
                            tmpRow("Contact_Name") = UCase(Trim(fields(8) & ""))                      'Contact Name
                            tmpRow("Address_1") = UCase(delAddress1)                                  'Address 1
                            tmpRow("Address_2") = UCase(delAddress2)                                  'Address 2
                            tmpRow("Suburb") = ""                                                     'Suburb
                            tmpRow("City N/A") = ""                                                   'City
                            tmpRow("Phone") = UCase(delSuburb)                                        'Phone
                            tmpRow("Mobile") = AbvCity(delState)                                      'Mobile
                            tmpRow("Email_Address") = UCase(delPostcode)                              'Email Address
                            tmpRow("Special_Instructions_1") = UCase(countryCode(delCountryCode))     'Special Instructions 1
                            tmpRow("Special_Instructions_2") = ""                                     'Special Instructions 2
                            tmpRow("Special_Instructions_3") = ""                                     'Special Instructions 3

                            postalDT_FW.Rows.Add(tmpRow)

                            postalAdded = True
                        End If

                        'Record in PBS Order Header

                        Dim thisRow As DataRow = PbstransDT.Rows(0)
                        ' Every data line writes into the same first row of PbstransDT, so that
                        ' table must already hold a row. With several lines, the last line's
                        ' values are the ones kept.
                        thisRow("UID") = 0
                        thisRow("CustCode") = custCode
                        thisRow("BillTo") = custCode
                        thisRow("Name") = Trim(Mid(fields(2), 1, 40) & "")
                        thisRow("Address1") = Trim(StrConv(delAddress1, VbStrConv.Uppercase) & "")
                        thisRow("Address2") = Trim(StrConv(delAddress2 & " " & delSuburb, VbStrConv.Uppercase) & "")
                        thisRow("Address3") = Trim(StrConv(AbvCity(delState) & " " & delPostcode & " " & delCountry, VbStrConv.Uppercase) & "")

                        ' When suburb plus Address2 runs past 40 characters but Address3 still has
                        ' room, the suburb moves to the front of Address3. For example, a
                        ' 30-character street and a 15-character suburb make 46 characters, so the
                        ' street stays alone in Address2. Both lines are then cut to 40 below.
                        If Len(thisRow("Address2")) > 40 And Len(thisRow("Address3")) < 40 Then
                            thisRow("Address2") = StrConv(delAddress2, VbStrConv.Uppercase)
                            thisRow("Address3") = StrConv(delSuburb & " " & AbvCity(delState) & " " & delPostcode & " " & UCase(delCountry), VbStrConv.Uppercase)
                        End If

                        If Len(thisRow("Address2")) > 40 Then thisRow("Address2") = Mid(thisRow("Address2"), 1, 40)
                        If Len(thisRow("Address3")) > 40 Then thisRow("Address3") = Mid(thisRow("Address3"), 1, 40)

                        thisRow("DelName") = thisRow("Name")
                        thisRow("DelAd1") = thisRow("Address1")
                        thisRow("DelAd2") = thisRow("Address2")
                        thisRow("DelAd3") = thisRow("Address3")

                        thisRow("OrderNo") = Trim(Mid(fields(0), 1, 40) & "")
                        ' Both the order date and the due date are the day of import, not the eBay
                        ' sale date.
                        thisRow("Date") = Format(Now.Date, "dd/MMM/yyyy")
                        thisRow("DueDate") = Format(Now.Date, "dd/MMM/yyyy")
                        thisRow("SalesMan") = UCase(cboOrderDef.SelectedItem)

                        Dim PayPalID As String
                        PayPalID = xtrim(fields(13))

                        ' Field 11 is the fallback transaction id when field 13 is blank.
                        If xtrim(PayPalID) = "" Then PayPalID = xtrim(fields(11))

                        thisRow("Message") = "Paid On: " & xtrim(fields(25)) & " | TransID: " & PayPalID & " | PayPal ID: " & xtrim(fields(22)) & " | eBay ID: " & xtrim(fields(1))

                        thisRow("SubTotal") = 0

                        Dim shipPrice As Double
                        ' "AU $12.50" becomes "12.50", then 12.5. Val returns 0 for text it cannot
                        ' read, so a missing price gives zero freight.
                        shipPrice = Val(fields(17).Replace("AU $", "") & "")

                        If FreightGstInc = True Then
                            ' Takes out 10% GST when freight is entered GST-inclusive, so 11.00
                            ' becomes 10.
                            shipPrice = Val(shipPrice / 1.1 & "")
                        End If

                        thisRow("Freight") = shipPrice
                        thisRow("GST") = 0
                        thisRow("Total") = Val(fields(20).Replace("AU $", "") & "")
                        thisRow("Status") = "F"
                        thisRow("UserID") = "qualenia"
                        thisRow("Paid") = 0

                        thisRow("PmtMethod") = xtrim(Mid(fields(21), 1, 10))

                        Dim FreightCarrier As String
                        ' Traced through these steps, "AUSTRALIA POST PARCEL POST PARCEL" becomes
                        ' "australia post parcel", then "aust post parcel", then "AUST POST
                        ' PARCEL". Any result is cut to 20 characters.
                        FreightCarrier = LCase(xtrim(fields(27)))
                        FreightCarrier = FreightCarrier.Replace("australia post parcel post parcel", "australia post parcel")
                        FreightCarrier = FreightCarrier.Replace("australia", "aust")
                        FreightCarrier = UCase(Mid(FreightCarrier, 1, 20))

                        thisRow("Courier") = FreightCarrier
                        thisRow("EDIPartnerAdd") = LCase(xtrim(fields(4)))
                        thisRow("Reference") = LCase(xtrim(fields(4)))

                        'Record in PBS Order Item

                        If xtrim(fields(12)) <> "" Then

                            ' Only lines with a part number in field 12 make an item row. Lne is
                            ' always 1, so several item lines in one file all carry line number 1.
                            Dim insertItemRow As DataRow = StktransDT.NewRow

                            insertItemRow("UID") = 0
                            insertItemRow("Lne") = 1
                            insertItemRow("Part") = xtrim(fields(12))
                            insertItemRow("RefPart") = xtrim(fields(11))
                            insertItemRow("Description") = xtrim(Mid(fields(14), 1, 200))
                            insertItemRow("Status") = "F"
                            insertItemRow("Ord") = Val(fields(15) & "")
                            insertItemRow("Supp") = Val(fields(15) & "")
                            insertItemRow("B/O") = 0

                            Dim refPrice As Double
                            refPrice = Val(fields(16).Replace("AU $", "") & "")

                            insertItemRow("RefPrice") = refPrice
                            insertItemRow("Disc") = "0"
                            insertItemRow("Price") = refPrice
                            insertItemRow("Nett") = 0
                            ' StoreID takes the first 10 characters of the order number.
                            insertItemRow("StoreID") = Trim(Mid(fields(0), 1, 10) & "")

                            StktransDT.Rows.Add(insertItemRow)

                        End If

                    End If

                End If

            Loop

            sr.Close()

            ' Totals are calculated whenever the loop ends without an exception or a customer
            ' failure. This includes an Exit Do that has set a "!" status.
            CalcPbstransTotals(PbstransDT, StktransDT, gstExempt)

        Catch ex As Exception
            ' On any exception the underlying stream is closed. The status becomes "!Format
            ' Incorrect" whatever the actual cause was.
            If fs IsNot Nothing Then fs.Close()
            MsgBox(ex.Message, vbCritical)
            PbstransDT.TableName = "!Format Incorrect"
            Exit Sub
        End Try

    End Sub
#End Region

#Region "Export Australia Post CSV File"
    ''' <summary>
    ''' Writes postalDT_AP to Exports\eParcel.csv under the import folder, creating the folder
    ''' through checkExportDirectories first.
    ''' </summary>
    Public Sub exportPostalCSV()

        checkExportDirectories(Trim(txtOrderImportLocation.Text) & "\Exports")

        Dim resFile As String
        Dim reFilerename As String

        resFile = Trim(txtOrderImportLocation.Text) & "\Exports\eParcel.csv"

        If File.Exists(resFile) Then
            ' A previous export is renamed with the current tick count appended, so earlier files
            ' are kept rather than overwritten.
            reFilerename = resFile.Replace("\eParcel.csv", "\eParcel_" & Now.Ticks & ".csv")
            File.Move(resFile, reFilerename)
        End If

        ' The stream opens outside the Try, so a failure to create the file goes back to the
        ' caller instead of the message box.
        Dim fs = New FileStream(resFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw = New StreamWriter(fs)

        Try

            If postalDT_AP.Rows.Count > 0 Then

                Dim row As Integer = 0
                Dim strLine As String

                For row = 0 To postalDT_AP.Rows.Count - 1

                    strLine = ""

                    ' The header is written together with the first row, so an empty table leaves
                    ' an empty file.
                    If row = 0 Then
                        strLine = "merchantCnsgneeCode,cnsgneeName,cnsgneeBusName,cnsgneeAddrLine1,cnsgneeAddrLine2,cnsgneeAddrLine3,"
                        strLine = strLine & "cnsgneeAddrLine4,cnsgneeSuburb,cnsgneeStateCode,cnsgneePcode,cnsgneeCntryCode,cnsgneeFaxNbr,cnsgneePhoneNbr,"
                        strLine = strLine & "cnsgneeMobile,cnsgneeEmail,cnsgneeDelivyInstrn,cnsgneeCmnts"
                        sw.WriteLine(strLine)
                    End If

                    ' convDataRowToString puts the delimiter after every value, so a row of A and
                    ' B comes back as "A,B," and loses its final comma below.
                    strLine = convDataRowToString(postalDT_AP.Rows(row), ",")

                    'Get rid of last comma

                    strLine = Mid(strLine, 1, strLine.Length - 1)

                    sw.WriteLine(strLine)

                Next

                txtOrderStatus.AppendText(">>> Created Australia Post CSV: " & resFile & vbCrLf)
                Application.DoEvents()


            End If

        Catch ex As Exception
            MsgBox("Error Exporting Aust Post CSV: " & ex.Message, vbCritical)
        End Try

        ' The writer, and with it the file, is closed even after an error. The postal table is not
        ' cleared here.
        sw.Close()

    End Sub
#End Region

#Region "Export Fastway XLS File"
    ''' <summary>
    ''' Writes postalDT_FW as a comma-separated file, following the same rename, header and
    ''' trailing-comma steps as the eParcel export.
    ''' </summary>
    Public Sub exportFastWaysXLS()

        ' Shares the Exports folder with the eParcel export.
        checkExportDirectories(Trim(txtOrderImportLocation.Text) & "\Exports")

        Dim resFile As String
        Dim reFilerename As String

        resFile = Trim(txtOrderImportLocation.Text) & "\Exports\FastWays.csv"

        If File.Exists(resFile) Then
            reFilerename = resFile.Replace("\FastWays.csv", "\FastWays_" & Now.Ticks & ".csv")
            File.Move(resFile, reFilerename)
        End If

        Dim fs = New FileStream(resFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw = New StreamWriter(fs)

        Try

            If postalDT_FW.Rows.Count > 0 Then

                Dim row As Integer = 0
                Dim strLine As String

                For row = 0 To postalDT_FW.Rows.Count - 1

                    strLine = ""

                    If row = 0 Then
                        ' This header text is written as it stands and is not built from the
                        ' table's columns.
                        strLine = "Account_Number, Company_Name, Contact_Name, Address_1, Address_2, Suburb, City N/A, Postcode, "
                        strLine = strLine & "Phone, Mobile, Email_Address, Special_Instructions_1, Special_Instructions_2, Special_Instructions_3"
                        sw.WriteLine(strLine)
                    End If

                    strLine = convDataRowToString(postalDT_FW.Rows(row), ",")

                    'Get rid of last comma

                    strLine = Mid(strLine, 1, strLine.Length - 1)

                    sw.WriteLine(strLine)

                Next

                txtOrderStatus.AppendText(">>> Created FastWays CSV: " & resFile & vbCrLf)
                Application.DoEvents()

            End If

        Catch ex As Exception
            MsgBox("Error Exporting FastWays CSV: " & ex.Message, vbCritical)
        End Try

        sw.Close()

    End Sub
#End Region

#Region "Download From FTP"
    ''' <summary>
    ''' Returns True when any FTP setting is blank, treating that as nothing to download, and after
    ''' a completed run. It returns False only when an FTP call throws.
    ''' </summary>
    Function downloadFTPOrders() As Boolean
        If txtFTPAddress.Text = "" Or txtFTPUsername.Text = "" Or txtFTPPwd.Text = "" Then
            Return True
        Else

            txtOrderStatus.AppendText("########### Start Downloading Orders from FTP - " & Now.ToLongTimeString & vbCrLf)
            txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbCrLf)
            Application.DoEvents()

            Dim totalOrders As Integer = 0

            Dim request As System.Net.FtpWebRequest
            Dim reader As StreamReader
            Dim address As String

            ' Orders are listed, fetched and deleted under the "/orders/" folder of the configured
            ' address.
            address = txtFTPAddress.Text & "/orders/"

            request = DirectCast(System.Net.WebRequest.Create(address), System.Net.FtpWebRequest)
            request.Credentials = New System.Net.NetworkCredential(txtFTPUsername.Text, txtFTPPwd.Text)
            request.KeepAlive = True
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectory
            request.Proxy = Nothing
            ' Explicit SSL and passive mode are set on the listing request. The download and
            ' delete requests below set SSL themselves.
            request.EnableSsl = True
            request.UsePassive = True

            Try

                reader = New StreamReader(request.GetResponse().GetResponseStream())

                Dim allOrderFiles As String = reader.ReadToEnd
                reader.Close()

                Dim files As String()
                Dim filename As String
                Dim fileData As String

                ' The listing is split on CR only. Trim then strips the LF left at the start of
                ' each name, and the following test skips empty entries.
                files = allOrderFiles.Split(vbCr)

                For Each file In files

                    filename = file

                    filename = filename.Trim

                    If filename > "" Then

                        ' GetFullPath resolves segments such as "..", so a listed name that would
                        ' land outside the import folder is skipped and never downloaded or
                        ' deleted.
                        Dim localFolder As String = Path.GetFullPath(xtrim(txtOrderImportLocation.Text) & "\")
                        Dim localFile As String = Path.GetFullPath(xtrim(txtOrderImportLocation.Text) & "\" & filename)

                        If Not localFile.StartsWith(localFolder, StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If

                        txtOrderStatus.AppendText(">>> Downloading Order: " & filename & vbCrLf)
                        Application.DoEvents()

                        Dim requestFileDownload As System.Net.FtpWebRequest
                        Dim readerFileDownload As StreamReader
                        Dim fileAddress As String

                        fileAddress = address & filename

                        requestFileDownload = DirectCast(System.Net.WebRequest.Create(fileAddress), System.Net.FtpWebRequest)
                        ' Each per-file request reuses the credentials from the listing request.
                        requestFileDownload.Credentials = request.Credentials
                        requestFileDownload.KeepAlive = True
                        requestFileDownload.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
                        requestFileDownload.Proxy = Nothing
                        requestFileDownload.EnableSsl = True

                        ' The whole order file is read into memory as text before anything is
                        ' written locally.
                        readerFileDownload = New StreamReader(requestFileDownload.GetResponse().GetResponseStream())
                        fileData = readerFileDownload.ReadToEnd

                        'Save to File

                        Dim fs = New FileStream(localFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                        Dim sw = New StreamWriter(fs)

                        ' WriteLine adds one extra line break after the downloaded text.
                        sw.WriteLine(fileData)

                        sw.Close()

                        readerFileDownload.Close()

                        ' Counts each file once it has been saved, before the server delete is
                        ' attempted.
                        totalOrders = totalOrders + 1

                        Dim requestDeleteOrderFile As System.Net.FtpWebRequest
                        Dim readerDeleteOrderFil As StreamReader
                        Dim fileAddressDeleteOrder As String
                        fileAddressDeleteOrder = address & filename

                        ' The server copy is deleted only after the local file is written and
                        ' closed, so an exception during the save leaves it on the server.
                        requestDeleteOrderFile = DirectCast(System.Net.WebRequest.Create(fileAddressDeleteOrder), System.Net.FtpWebRequest)
                        requestDeleteOrderFile.Credentials = request.Credentials
                        requestDeleteOrderFile.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
                        requestDeleteOrderFile.EnableSsl = True

                        ' The delete response is opened only to complete the request, then closed.
                        ' Any exception here ends the loop: files handled earlier stay deleted
                        ' remotely and saved locally.
                        readerDeleteOrderFil = New StreamReader(requestDeleteOrderFile.GetResponse().GetResponseStream())
                        readerDeleteOrderFil.Close()


                    End If

                Next

                txtOrderStatus.AppendText(vbCrLf)
                ' This summary appears only when every listed file has been handled without an
                ' exception.
                txtOrderStatus.AppendText("Total Orders Downloaded: " & totalOrders & vbCrLf & vbCrLf)
                txtOrderStatus.AppendText("########### Finished Downloading Order(s) from FTP - " & Now.ToLongTimeString & vbCrLf)
                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbCrLf & vbCrLf)
                Application.DoEvents()


            Catch ex As Exception
                ' The summary lines are skipped on error, and the caller receives False.
                MsgBox("!FTP Error: " & ex.Message, vbExclamation)
                Return False
            End Try

        End If

        Return True

    End Function
#End Region

End Class
