' Uploads exported Product.txt and Customer.txt files over FTP, converts country names to
' two-letter codes, and drives several form controls. btnSend2FTP_Click checks each selected file,
' asks about stale ones, and passes the folder and file name to sendftp. sendftp builds the target
' URL from txtFTPAddress and cboOrderDef and reports back through lblFTPStatus. The tick, wait and
' error pictures hold each upload's outcome, and the final status reads them. All work runs on the
' UI thread, so Application.DoEvents is called after status changes to let the labels repaint.
Imports System
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Threading.Thread

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Trims and upper-cases the input, then runs a fixed chain of substring replacements and
    ''' returns what is left. Replace matches anywhere in the text, so a name that contains a
    ''' shorter listed name must be replaced first. For example, " france " becomes "FRANCE" and
    ''' then "FR". An unlisted name comes back trimmed and upper-cased, unchanged. Extra words
    ''' around a listed name survive: "REPUBLIC OF KENYA" gives "REPUBLIC OF KE".
    ''' </summary>
    Function countryCode(ByVal Country As String) As String
        ' Strings.Trim returns an empty string for Nothing, so a null Country yields "" rather
        ' than an exception.
        Dim ucCountry As String = UCase(Trim(Country) + "")

        ucCountry = ucCountry.Replace("AFGHANISTAN", "AF")
        ucCountry = ucCountry.Replace("ALBANIA", "AL")
        ucCountry = ucCountry.Replace("ALGERIA", "DZ")
        ucCountry = ucCountry.Replace("ANDORRA", "AD")
        ucCountry = ucCountry.Replace("ANGOLA", "AO")
        ucCountry = ucCountry.Replace("ANGUILLA", "AI")

        ucCountry = ucCountry.Replace("ANTIGUA AND BARBUDA", "AG")
        ucCountry = ucCountry.Replace("ARGENTINA", "AR")
        ucCountry = ucCountry.Replace("ARMENIA", "AM")
        ' Must run before the ARUBA and NETHERLANDS steps below, or this name would be split into
        ' partial codes.
        ucCountry = ucCountry.Replace("NETHERLANDS ANTILLES AND ARUBA", "AN")
        ucCountry = ucCountry.Replace("ARUBA", "AW")
        ucCountry = ucCountry.Replace("ASCENSION AND ST HELENA", "SH")
        ucCountry = ucCountry.Replace("AUSTRALIA", "AU")
        ucCountry = ucCountry.Replace("AUSTRIA", "AT")
        ucCountry = ucCountry.Replace("AZERBAIJAN", "AZ")
        ucCountry = ucCountry.Replace("BAHAMAS", "BS")
        ucCountry = ucCountry.Replace("BAHRAIN", "BH")
        ucCountry = ucCountry.Replace("BANGLADESH", "BD")
        ucCountry = ucCountry.Replace("BARBADOS", "BB")

        ucCountry = ucCountry.Replace("BELARUS", "BY")
        ucCountry = ucCountry.Replace("BELGIUM", "BE")
        ucCountry = ucCountry.Replace("BELIZE", "BZ")
        ucCountry = ucCountry.Replace("BENIN", "BJ")
        ucCountry = ucCountry.Replace("BERMUDA", "BM")
        ucCountry = ucCountry.Replace("BHUTAN", "BT")
        ucCountry = ucCountry.Replace("BOLIVIA", "BO")
        ucCountry = ucCountry.Replace("BOSNIA-HERZEGOVINA", "BA")
        ucCountry = ucCountry.Replace("BOTSWANA", "BW")
        ucCountry = ucCountry.Replace("BRAZIL", "BR")
        ' Runs long before the INDIA step, so "INDIAN" here is consumed as IO and not turned into
        ' "INOCEAN...".
        ucCountry = ucCountry.Replace("BRITISH INDIAN OCEAN TERRITORY", "IO")

        ucCountry = ucCountry.Replace("BRUNEI DARUSSALAM", "BN")
        ucCountry = ucCountry.Replace("BULGARIA", "BG")
        ucCountry = ucCountry.Replace("BURKINA FASO", "BF")
        ucCountry = ucCountry.Replace("BURUNDI", "BI")
        ucCountry = ucCountry.Replace("CAMBODIA", "KH")
        ucCountry = ucCountry.Replace("CAMEROON", "CM")
        ucCountry = ucCountry.Replace("CANADA", "CA")
        ucCountry = ucCountry.Replace("CAPE VERDE", "CV")
        ucCountry = ucCountry.Replace("CAYMAN ISLANDS", "KY")
        ucCountry = ucCountry.Replace("CENTRAL AFRICAN REPUBLIC", "CF")

        ucCountry = ucCountry.Replace("CHAD", "TD")
        ucCountry = ucCountry.Replace("CHILE", "CL")
        ucCountry = ucCountry.Replace("CHINA, PEOPLE'S REPUBLIC", "CN")
        ucCountry = ucCountry.Replace("COLOMBIA", "CO")
        ucCountry = ucCountry.Replace("COMOROS", "KM")
        ' The longer Congo name has to come before plain CONGO, or it would turn into "CG,
        ' DEMOCRATIC REPUBLIC OF".
        ucCountry = ucCountry.Replace("CONGO, DEMOCRATIC REPUBLIC OF", "CD")
        ucCountry = ucCountry.Replace("CONGO", "CG")
        ucCountry = ucCountry.Replace("COOK ISLANDS", "CK")
        ucCountry = ucCountry.Replace("COSTA RICA", "CR")
        ucCountry = ucCountry.Replace("CÔTE D'IVOIRE", "CI")

        ucCountry = ucCountry.Replace("ISRAEL", "IL")
        ucCountry = ucCountry.Replace("ITALY", "IT")
        ucCountry = ucCountry.Replace("JAMAICA", "JM")
        ucCountry = ucCountry.Replace("JAPAN", "JP")
        ucCountry = ucCountry.Replace("JORDAN", "JO")
        ucCountry = ucCountry.Replace("KAZAKHSTAN", "KZ")
        ucCountry = ucCountry.Replace("KENYA", "KE")
        ucCountry = ucCountry.Replace("KIRIBATI", "KI")
        ucCountry = ucCountry.Replace("KOREA, DEMOCRATIC PEOPLE'S REPUBLIC", "KP")
        ucCountry = ucCountry.Replace("KOREA, REPUBLIC", "KR")
        ucCountry = ucCountry.Replace("KUWAIT", "KW")
        ucCountry = ucCountry.Replace("KYRGYZSTAN", "KG")
        ucCountry = ucCountry.Replace("LAO, PEOPLE'S DEMOCRATIC REPUBLIC", "LA")
        ucCountry = ucCountry.Replace("LATVIA", "LV")
        ucCountry = ucCountry.Replace("LEBANON", "LB")
        ucCountry = ucCountry.Replace("LESOTHO", "LS")
        ucCountry = ucCountry.Replace("LIBERIA", "LR")
        ucCountry = ucCountry.Replace("LIECHTENSTEIN", "LI")
        ucCountry = ucCountry.Replace("LITHUANIA", "LT")
        ucCountry = ucCountry.Replace("LUXEMBOURG", "LU")
        ucCountry = ucCountry.Replace("MACAO", "MO")
        ' The search text includes the comma, so only input that has a comma right after MACEDONIA
        ' is converted.
        ucCountry = ucCountry.Replace("MACEDONIA,", "MK")
        ucCountry = ucCountry.Replace("MADAGASCAR", "MG")
        ucCountry = ucCountry.Replace("MALAWI", "MW")
        ucCountry = ucCountry.Replace("MALAYSIA", "MY")
        ucCountry = ucCountry.Replace("MALDIVES", "MV")
        ' SOMALIA contains MALI, so it must come before the MALI step; reversed, "SOMALIA" would
        ' become "SOMLA".
        ucCountry = ucCountry.Replace("SOMALIA", "SO")
        ucCountry = ucCountry.Replace("MALI", "ML")
        ucCountry = ucCountry.Replace("LIBYAN ARAB JAMAHIRIYA", "LY")
        ucCountry = ucCountry.Replace("MALTA", "MT")
        ucCountry = ucCountry.Replace("MARIANA ISLANDS", "MP")
        ucCountry = ucCountry.Replace("MARSHALL ISLANDS", "MH")
        ucCountry = ucCountry.Replace("MARTINIQUE", "MQ")
        ucCountry = ucCountry.Replace("MAURITANIA", "MR")
        ucCountry = ucCountry.Replace("MAURITIUS", "MU")
        ucCountry = ucCountry.Replace("MAYOTTE", "YT")
        ucCountry = ucCountry.Replace("MEXICO", "MX")
        ucCountry = ucCountry.Replace("MICRONESIA, FEDERATED STATES OF", "FM")
        ucCountry = ucCountry.Replace("MOLDOVA", "MD")
        ucCountry = ucCountry.Replace("MONACO", "MC")
        ucCountry = ucCountry.Replace("MONGOLIA", "MN")
        ucCountry = ucCountry.Replace("MONTENEGRO", "ME")
        ucCountry = ucCountry.Replace("MONTSERRAT", "MS")
        ucCountry = ucCountry.Replace("MOROCCO", "MA")
        ucCountry = ucCountry.Replace("MOZAMBIQUE", "MZ")
        ucCountry = ucCountry.Replace("MYANMAR", "MM")
        ucCountry = ucCountry.Replace("NAMIBIA", "NA")
        ucCountry = ucCountry.Replace("NAURU", "NR")
        ucCountry = ucCountry.Replace("NEPAL", "NP")
        ' Safe only because the "NETHERLANDS ANTILLES AND ARUBA" step has already consumed that
        ' longer name.
        ucCountry = ucCountry.Replace("NETHERLANDS", "NL")
        ucCountry = ucCountry.Replace("SWITZERLAND", "CH")
        ucCountry = ucCountry.Replace("SYRIAN ARAB REPUBLIC", "SY")
        ucCountry = ucCountry.Replace("TAIWAN", "TW")
        ucCountry = ucCountry.Replace("TAJIKISTAN", "TJ")
        ucCountry = ucCountry.Replace("TANZANIA", "TZ")
        ucCountry = ucCountry.Replace("THAILAND", "TH")
        ucCountry = ucCountry.Replace("TOGO", "TG")
        ucCountry = ucCountry.Replace("TOKELAU", "TK")
        ucCountry = ucCountry.Replace("TONGA", "TO")
        ucCountry = ucCountry.Replace("TRINIDAD AND TOBAGO", "TT")
        ucCountry = ucCountry.Replace("TRISTAN DA CUNHA", "TA")
        ucCountry = ucCountry.Replace("TUNISIA", "TN")
        ucCountry = ucCountry.Replace("TURKEY", "TR")
        ucCountry = ucCountry.Replace("TURKMENISTAN", "TM")
        ucCountry = ucCountry.Replace("TURKS AND CAICOS ISLANDS", "TC")
        ucCountry = ucCountry.Replace("TUVALU", "TV")
        ucCountry = ucCountry.Replace("UGANDA", "UG")
        ucCountry = ucCountry.Replace("UKRAINE", "UA")
        ucCountry = ucCountry.Replace("CROATIA", "HR")
        ucCountry = ucCountry.Replace("CUBA", "CU")
        ucCountry = ucCountry.Replace("CYPRUS", "CY")
        ucCountry = ucCountry.Replace("CZECH REPUBLIC", "CZ")
        ucCountry = ucCountry.Replace("DENMARK", "DK")
        ucCountry = ucCountry.Replace("DJIBOUTI", "DJ")
        ' DOMINICAN REPUBLIC contains DOMINICA, so it is replaced first; otherwise it would become
        ' "DMN REPUBLIC".
        ucCountry = ucCountry.Replace("DOMINICAN REPUBLIC", "DO")
        ucCountry = ucCountry.Replace("DOMINICA", "DM")
        ucCountry = ucCountry.Replace("EAST TIMOR (TIMOR-LESTE)", "TP")
        ucCountry = ucCountry.Replace("ECUADOR", "EC")
        ucCountry = ucCountry.Replace("EGYPT", "EG")
        ucCountry = ucCountry.Replace("EL SALVADOR", "SV")
        ucCountry = ucCountry.Replace("EQUATORIAL GUINEA", "GQ")
        ucCountry = ucCountry.Replace("ERITREA", "ER")
        ucCountry = ucCountry.Replace("ESTONIA", "EE")
        ucCountry = ucCountry.Replace("ETHIOPIA", "ET")
        ucCountry = ucCountry.Replace("FALKLAND ISLANDS", "FK")
        ucCountry = ucCountry.Replace("FAROE ISLANDS", "FO")
        ucCountry = ucCountry.Replace("FIJI", "FJ")
        ucCountry = ucCountry.Replace("FINLAND", "FI")
        ucCountry = ucCountry.Replace("FRANCE", "FR")
        ucCountry = ucCountry.Replace("FRENCH GUIANA", "GF")
        ucCountry = ucCountry.Replace("FRENCH POLYNESIA", "PF")
        ucCountry = ucCountry.Replace("GABON", "GA")
        ucCountry = ucCountry.Replace("GAMBIA", "GM")
        ucCountry = ucCountry.Replace("GEORGIA", "GE")
        ucCountry = ucCountry.Replace("GERMANY", "DE")
        ucCountry = ucCountry.Replace("GHANA", "GH")
        ucCountry = ucCountry.Replace("GIBRALTAR", "GI")
        ucCountry = ucCountry.Replace("GREECE", "GR")
        ucCountry = ucCountry.Replace("GREENLAND", "GL")
        ucCountry = ucCountry.Replace("GRENADA", "GD")
        ucCountry = ucCountry.Replace("GUADELOUPE", "GP")
        ucCountry = ucCountry.Replace("GUAM", "GU")
        ucCountry = ucCountry.Replace("GUATEMALA", "GT")
        ' GUINEA-BISSAU, PAPUA NEW GUINEA and EQUATORIAL GUINEA are all handled before plain
        ' GUINEA, which would otherwise claim part of each name.
        ucCountry = ucCountry.Replace("GUINEA-BISSAU", "GW")
        ucCountry = ucCountry.Replace("PAPUA NEW GUINEA", "PG")
        ucCountry = ucCountry.Replace("GUINEA", "GN")
        ucCountry = ucCountry.Replace("GUYANA", "GY")
        ucCountry = ucCountry.Replace("HAITI", "HT")
        ucCountry = ucCountry.Replace("HOLY SEE (VATICAN CITY STATE)", "VA")
        ucCountry = ucCountry.Replace("HONDURAS", "HN")
        ucCountry = ucCountry.Replace("HONG KONG", "HK")
        ucCountry = ucCountry.Replace("HUNGARY", "HU")
        ucCountry = ucCountry.Replace("ICELAND", "IS")
        ucCountry = ucCountry.Replace("INDIA", "IN")
        ucCountry = ucCountry.Replace("INDONESIA", "ID")
        ucCountry = ucCountry.Replace("IRAN, ISLAMIC REPUBLIC", "IR")
        ucCountry = ucCountry.Replace("IRAQ", "IQ")
        ucCountry = ucCountry.Replace("IRELAND", "IE")

        ucCountry = ucCountry.Replace("NEW CALEDONIA", "NC")
        ucCountry = ucCountry.Replace("NEW ZEALAND", "NZ")
        ucCountry = ucCountry.Replace("NICARAGUA", "NI")
        ' NIGERIA before NIGER; in the other order "NIGERIA" would become "NEIA".
        ucCountry = ucCountry.Replace("NIGERIA", "NG")
        ucCountry = ucCountry.Replace("NIGER", "NE")
        ucCountry = ucCountry.Replace("NIUE ISLAND", "NU")
        ucCountry = ucCountry.Replace("NORWAY", "NO")
        ' ROMANIA contains OMAN, so it has to run before the OMAN step.
        ucCountry = ucCountry.Replace("ROMANIA", "RO")
        ucCountry = ucCountry.Replace("OMAN", "OM")
        ucCountry = ucCountry.Replace("PAKISTAN", "PK")
        ucCountry = ucCountry.Replace("PALAU, REPUBLIC OF", "PW")
        ucCountry = ucCountry.Replace("PANAMA, REPUBLIC OF", "PA")
        ucCountry = ucCountry.Replace("PARAGUAY", "PY")
        ucCountry = ucCountry.Replace("PERU", "PE")
        ucCountry = ucCountry.Replace("PHILIPPINES", "PH")
        ucCountry = ucCountry.Replace("PITCAIRN ISLANDS", "PN")
        ucCountry = ucCountry.Replace("POLAND, REPUBLIC OF", "PL")
        ucCountry = ucCountry.Replace("PORTUGAL", "PT")
        ucCountry = ucCountry.Replace("PUERTO RICO", "PR")
        ucCountry = ucCountry.Replace("QATAR", "QA")
        ucCountry = ucCountry.Replace("REUNION", "RE")
        ucCountry = ucCountry.Replace("RUSSIAN FEDERATION", "RU")
        ucCountry = ucCountry.Replace("RWANDA", "RW")
        ucCountry = ucCountry.Replace("SAINT CHRISTOPHER (ST KITTS) AND NEVIS", "KN")
        ucCountry = ucCountry.Replace("SAMOA, AMERICAN", "AS")
        ucCountry = ucCountry.Replace("SAMOA, WESTERN", "WS")
        ucCountry = ucCountry.Replace("SAN MARINO", "SM")
        ucCountry = ucCountry.Replace("SAO TOME AND PRINCIPE", "ST")
        ucCountry = ucCountry.Replace("SAUDI ARABIA, KINGDOM OF", "SA")
        ucCountry = ucCountry.Replace("SENEGAL", "SN")
        ucCountry = ucCountry.Replace("SERBIA", "RS")
        ucCountry = ucCountry.Replace("SEYCHELLES", "SC")
        ucCountry = ucCountry.Replace("SIERRA LEONE", "SL")
        ucCountry = ucCountry.Replace("SINGAPORE", "SG")
        ucCountry = ucCountry.Replace("SLOVAKIA", "SK")
        ucCountry = ucCountry.Replace("SLOVENIA", "SI")
        ucCountry = ucCountry.Replace("SOLOMON ISLANDS", "SB")
        ucCountry = ucCountry.Replace("SOUTH AFRICA", "ZA")
        ucCountry = ucCountry.Replace("SPAIN", "ES")
        ucCountry = ucCountry.Replace("SRI LANKA", "LK")
        ucCountry = ucCountry.Replace("ST LUCIA", "LC")
        ucCountry = ucCountry.Replace("ST PIERRE AND MIQUELON", "PM")
        ucCountry = ucCountry.Replace("ST VINCENT AND THE GRENADINES", "VC")
        ucCountry = ucCountry.Replace("SUDAN", "SD")
        ucCountry = ucCountry.Replace("SURINAME", "SR")
        ucCountry = ucCountry.Replace("SWAZILAND", "SZ")
        ucCountry = ucCountry.Replace("SWEDEN", "SE")
        ucCountry = ucCountry.Replace("UNITED ARAB EMIRATES", "AE")
        ' The minor outlying islands name contains UNITED STATES, so it is handled before that
        ' step.
        ucCountry = ucCountry.Replace("UNITED KINGDOM", "GB")
        ucCountry = ucCountry.Replace("UNITED STATES MINOR OUTLYING ISLANDS", "UM")
        ucCountry = ucCountry.Replace("UNITED STATES", "US")
        ucCountry = ucCountry.Replace("URUGUAY", "UY")
        ucCountry = ucCountry.Replace("UZBEKISTAN", "UZ")
        ucCountry = ucCountry.Replace("VANUATU", "VU")
        ucCountry = ucCountry.Replace("VENEZUELA", "VE")
        ucCountry = ucCountry.Replace("VIETNAM", "VN")
        ucCountry = ucCountry.Replace("VIRGIN ISLANDS, BRITISH", "VG")
        ucCountry = ucCountry.Replace("VIRGIN ISLANDS, USA", "VI")
        ucCountry = ucCountry.Replace("WALLIS AND FUTUNA ISLANDS", "WF")
        ucCountry = ucCountry.Replace("YEMEN", "YE")
        ucCountry = ucCountry.Replace("ZAMBIA", "ZM")
        ucCountry = ucCountry.Replace("ZIMBABWE", "ZW")

        Return ucCountry

    End Function

    ''' <summary>
    ''' Asks for confirmation, clears all six indicator pictures, then handles Product and Customer
    ''' in turn when their checkboxes are ticked. A file that is missing, or stale and declined,
    ''' gets its error picture without any upload. The button is enabled again at the end whether or
    ''' not the user confirmed.
    ''' </summary>
    Private Sub btnSend2FTP_Click(sender As System.Object, e As System.EventArgs) Handles btnSend2FTP.Click
        If MsgBox("Send the current exported files to FTP?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ' Disabled while uploading because DoEvents inside sendftp processes clicks, which
            ' could otherwise start a second transfer.
            btnSend2FTP.Enabled = False
            lblFTPStatus.ForeColor = Color.White
            picPWait.Visible = False
            picPTick.Visible = False
            picPErr.Visible = False
            picCWait.Visible = False
            picCTick.Visible = False
            picCErr.Visible = False

            ' Both sections share these flags; each section resets preq to True before testing it,
            ' so the Product answer does not carry over to Customer.
            Dim result As Boolean = False
            Dim preq As Boolean = False

            If chkFTPProd.Checked = True Then
                If File.Exists(Trim(txtProdExportLocation.Text & "\Product.txt")) = True Then
                    preq = True
                    ' A file whose last write is 24 or more hours old by DateDiff's hour count is
                    ' treated as stale; one written 25 hours ago triggers the prompt.
                    If (DateDiff(DateInterval.Hour, File.GetLastWriteTime(Trim(txtProdExportLocation.Text & "\Product.txt")), Now) >= 24) Then
                        If MsgBox("Product file exported more than a day ago and is not current... continue with FTP Transfer?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            preq = False
                            picPErr.Visible = True
                        End If
                    End If

                    ' preq is still True here unless the user declined the stale-file prompt.
                    If preq = True Then
                        picPWait.Visible = True
                        ' sendftp catches its own exceptions and returns False, so a failed upload
                        ' only switches this section to the error picture.
                        result = sendftp(Trim(txtProdExportLocation.Text), "Product.txt")
                        picPWait.Visible = False
                        If result = True Then picPTick.Visible = True Else picPErr.Visible = True
                    End If

                Else
                    ' A missing file is marked as an error directly, with no prompt.
                    picPErr.Visible = True
                End If
            End If

            If chkFTPCust.Checked = True Then
                If File.Exists(Trim(txtCustExportLocation.Text & "\Customer.txt")) = True Then
                    ' Same steps as the Product section, applied to Customer.txt in the customer
                    ' export folder.
                    preq = True

                    If (DateDiff(DateInterval.Hour, File.GetLastWriteTime(Trim(txtCustExportLocation.Text & "\Customer.txt")), Now) >= 24) Then
                        If MsgBox("Customer file exported more than a day ago and is not current... continue with FTP Transfer?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            preq = False
                            picCErr.Visible = True
                        End If
                    End If

                    If preq = True Then
                        picCWait.Visible = True
                        result = sendftp(Trim(txtCustExportLocation.Text), "Customer.txt")
                        picCWait.Visible = False
                        If result = True Then picCTick.Visible = True Else picCErr.Visible = True
                    End If

                Else
                    picCErr.Visible = True
                End If
            End If

            ' Success is reported only when both tick pictures show. If only one checkbox is
            ' ticked, the label reads "Finished with errors..." even when that single upload
            ' worked.
            If picPTick.Visible And picCTick.Visible Then lblFTPStatus.Text = "Files Sent Successfully..." Else lblFTPStatus.Text = "Finished with errors..."
            Application.DoEvents()
        End If
        btnSend2FTP.Enabled = True
    End Sub

    ''' <summary>
    ''' Uploads path\flename to the address in the form and returns True when the data has been
    ''' written, the stream closed and the server has accepted the transfer. Any exception is
    ''' shown to the user, written to the status label, and turned into False, so callers never
    ''' see the exception.
    ''' </summary>
    Function sendftp(ByVal path As String, ByVal flename As String) As Boolean
        ' Get the object used to communicate with the server.
        Try

            Dim full As String
            Dim ftpstr As String
            full = path & "\" & flename
            ftpstr = txtFTPAddress.Text
            If LCase(cboOrderDef.Text) = "neto" Then
                If InStr(LCase(flename), "product") Then ftpstr = ftpstr & "/product"
                If InStr(LCase(flename), "customer") Then ftpstr = ftpstr & "/customer"
            End If

            ' DirectCast throws if the address is not an ftp URL, because WebRequest.Create
            ' returns another request type; the Catch then turns this into False.
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ftpstr & "/" & flename), FtpWebRequest)
            request.Credentials = New NetworkCredential(txtFTPUsername.Text, txtFTPPwd.Text)
            request.Method = System.Net.WebRequestMethods.Ftp.UploadFile

            lblFTPStatus.Text = "Connecting FTP  ..."
            Application.DoEvents()
            Dim fileContents() As Byte
            ' The whole file is read into memory before the request stream is opened, so an
            ' unreadable file fails before any data connection starts.
            fileContents = System.IO.File.ReadAllBytes(full)
            Dim request_strm As Stream
            ' GetRequestStream is where FtpWebRequest logs in and starts the upload, so connection
            ' and credential errors surface here.
            request_strm = request.GetRequestStream
            ' The Finally closes the stream even if Write throws; closing the stream is what ends
            ' the data transfer before the response is requested.
            Try
                request_strm.Write(fileContents, 0, fileContents.Length)
                lblFTPStatus.Text = "Sending File ..."
                Application.DoEvents()
            Finally
                request_strm.Close()
                request_strm.Dispose()
            End Try
            ' The server's reply to the completed transfer is read here, so a rejected upload
            ' raises an error instead of counting as sent.
            request.GetResponse().Close()
            lblFTPStatus.Text = "File Sent ..."
            Application.DoEvents()
            ' Assigning to the function name sets the return value without leaving the function.
            sendftp = True
        Catch ex As Exception
            MsgBox(ex.Message)
            lblFTPStatus.Text = ex.Message
            Application.DoEvents()
            sendftp = False
        End Try
    End Function

    Private Sub txtBusinessName_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtBusinessName.TextChanged

    End Sub

    Private Sub GroupBox4_Enter(sender As System.Object, e As System.EventArgs) Handles GroupBox4.Enter

    End Sub

    ''' <summary>
    ''' Keeps the customer-code and bill-to options exclusive: ticking one enables its text box and
    ''' unticks and locks the other. CheckedChanged fires only when the value really changes, so the
    ''' two handlers setting each other do not loop forever.
    ''' </summary>
    Private Sub chkCustCode_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkCustCode.CheckedChanged
        If chkCustCode.Checked = True Then
            txtCustCode.Enabled = True
            chkBillTo.Enabled = False
            ' If chkBillTo was ticked, this runs chkBillTo_CheckedChanged's Else branch, which
            ' disables txtBillTo and enables chkCustCode again.
            chkBillTo.Checked = False
        Else
            txtCustCode.Enabled = False
            chkBillTo.Enabled = True
        End If
    End Sub

    Private Sub chkBillTo_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkBillTo.CheckedChanged
        If chkBillTo.Checked = True Then
            txtBillTo.Enabled = True
            chkCustCode.Enabled = False
            chkCustCode.Checked = False
        Else
            txtBillTo.Enabled = False
            chkCustCode.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, writes a CSV to C:\WebExport\eParcel.csv: one heading line, then one
    ''' line per row returned by share.pdb.GetDS. Messages and lblProdStatus report an empty result
    ''' or a missing table.
    ''' </summary>
    Private Sub lnkAustPost_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        If MsgBox("Create Aust Post ePartcel CSV for all Active Web orders?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        Dim fileName As String = "C:\WebExport\eParcel.csv"
        ' FileMode.Create truncates any existing file, so each run replaces the previous export
        ' entirely. FileShare.ReadWrite lets other processes open it while it is being written.
        Dim oFStream As New System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
        Dim streamToPrint As IO.StreamWriter = New IO.StreamWriter(oFStream)

        Try

            LoadingWaiting()
            share.establishDBConnection()

            Dim strHeading As String
            ' The heading is built in three pieces but written as a single line, with a space
            ' after each comma.
            strHeading = "merchantCnsgneeCode, cnsgneeName, cnsgneeBusName, cnsgneeAddrLine1, cnsgneeAddrLine2, cnsgneeAddrLine3, "
            strHeading = strHeading + "cnsgneeAddrLine4, cnsgneeSuburb, cnsgneeStateCode, cnsgneePcode, cnsgneeCntryCode, cnsgneeFaxNbr, "
            strHeading = strHeading + "cnsgneePhoneNbr, cnsgneeMobile, cnsgneeEmail, cnsgneeDelivyInstrn, cnsgneeCmnts"
            streamToPrint.WriteLine(strHeading)

            Dim stock As DataSet
            Dim sql As String
            sql = ""

            sql = "select packslip, orderno, name, address1, address2, address3, "

            sql = sql + " where userid = 'qualenia'"

            stock = New DataSet
            stock = share.pdb.GetDS(sql, share.pbsDB, "product")

            ' A result with no table is reported as a read error. A table with no rows is reported
            ' as nothing to export, and only the heading is written.
            If stock.Tables.Count > 0 Then
                If stock.Tables(0).Rows.Count > 0 Then
                    Dim strDetails As String = ""

                    Dim loopCounter As Integer = 0
                    Dim ln As DataRow


                    For loopCounter = 0 To stock.Tables(0).Rows.Count - 1

                        ln = stock.Tables(0).Rows(loopCounter)
                        ' Concatenating "" turns a DBNull column into an empty string, so Trim
                        ' never sees a null.
                        strDetails = Trim(ln("Part") & "") + ","
                        ' Commas are removed from text fields so that they cannot shift later CSV
                        ' columns; Part, grpcode, subgroup and weight are written without this
                        ' stripping.
                        strDetails = strDetails + Trim(ln("descr") & "").Replace(",", "") + ","
                        strDetails = strDetails + Trim(ln("barcode") & "").Replace(",", "") + ","
                        strDetails = strDetails + Trim(ln("brand") & "").Replace(",", "") + ","
                        strDetails = strDetails + Trim(ln("grpcode") & "") + ","
                        strDetails = strDetails + Trim(ln("grpname") & "").Replace(",", "") + ","
                        strDetails = strDetails + Trim(ln("subgroup") & "") + ","
                        strDetails = strDetails + Trim(ln("subname") & "").Replace(",", "") + ","
                        ' Val returns 0 for an empty or non-numeric value. The format always gives
                        ' at least one integer digit and at most two decimals.
                        strDetails = strDetails + Format(Val(ln("price1") & ""), "####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("price2") & ""), "#####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("price3") & ""), "#####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("price4") & ""), "#####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("price5") & ""), "#####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("price6") & ""), "#####0.#0") + ","
                        strDetails = strDetails + Format(Val(ln("currcost") & ""), "#####0.#0") + ","

                        strDetails = strDetails + Trim(ln("weight") & "") + ","
                        strDetails = strDetails + Trim(ln("notes") & "").Replace(",", "") + ","
                        ' The last column is an image path built from the Part value, with no
                        ' check that the file exists.
                        strDetails = strDetails + "C:\Pbsvb\PeltaLia\Pics\" + Trim(ln("Part") & "") + ".jpg"

                        ' Embedded CR and LF characters are removed so each record stays on one
                        ' physical line of the CSV.
                        strDetails = strDetails.Replace(vbLf, "").Replace(vbCr, "")

                        streamToPrint.WriteLine(strDetails)
                        strDetails = ""
                    Next
                    ' The Finally below closes the writer again; this closes it on the normal path
                    ' so the file is complete before the status text is set.
                    streamToPrint.Close()
                    lblProdStatus.Text = "Completed Export...  Total Lines: " & stock.Tables(0).Rows.Count
                    Application.DoEvents()

                Else
                    MsgBox("No Products to Export...", MsgBoxStyle.Exclamation)
                    lblProdStatus.Text = "No Products to Export..."
                    Application.DoEvents()
                End If
            Else
                MsgBox("Error reading Product Table...", MsgBoxStyle.Exclamation)
                lblProdStatus.Text = "Error reading Product Table..."
                Application.DoEvents()
            End If

            ' Sits inside the Try, so it is skipped when an exception jumps to the Catch.
            LoadingFinished()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.DoEvents()
        Finally
            streamToPrint.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Resets the panels to a default layout (print button shown, every panel hidden), then shows
    ''' the set that matches the chosen definition. The comparison is lower-cased, so "NETO" and
    ''' "neto" behave the same. Any value not listed shows only pnlOrdersAfter. sendftp also reads
    ''' this combo's text to choose upload folders.
    ''' </summary>
    Private Sub cboOrderDef_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboOrderDef.SelectedIndexChanged
        pnlTransType.Visible = False
        btnPrintOrders.Visible = True
        pnlOrdersAfter.Visible = False
        pnlDates.Visible = False
        pnlNetManDate.Visible = False

        Select Case LCase(cboOrderDef.Text)
            Case "neto"
                pnlTransType.Visible = True
                btnPrintOrders.Visible = False
                pnlDates.Visible = True
            Case "netoman"
                pnlNetManDate.Visible = True
                pnlTransType.Visible = True
                btnPrintOrders.Visible = False
                pnlDates.Visible = False
            ' Both spellings "magneto" and "magento" are accepted and get the same layout.
            Case "oapweb", "4wdweb", "magneto", "magento"
                pnlTransType.Visible = True
                pnlOrdersAfter.Visible = True
            Case Else
                pnlOrdersAfter.Visible = True
        End Select

    End Sub

    ''' <summary>
    ''' Copies the text raised by the StatusChanged event into lblStatus, and pumps messages so the
    ''' label repaints before control returns to the code that raised it.
    ''' </summary>
    Private Sub IEStatusChanged(ByVal newValue As String) Handles IE.StatusChanged
        Me.lblStatus.Text = newValue
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Same relay as IEStatusChanged, for the StatusChanged event of the other handled object.
    ''' </summary>
    Private Sub COStatusChanged(ByVal newValue As String) Handles CO.StatusChanged
        Me.lblStatus.Text = newValue
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns False and warns when another process with the same executable name is running. For
    ''' example, "app.exe" becomes "app", and two matches mean a second copy exists. The current
    ''' process is included in the list, so the test is greater than one rather than greater than
    ''' zero. A copy started under a different file name is not counted.
    ''' </summary>
    Function DetectApp() As Boolean

        Dim moduleName As String = Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName
        Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(moduleName)
        If Diagnostics.Process.GetProcessesByName(processName).Length > 1 Then
            MsgBox("Cannont Import orders - becuase this Program is already running for another user...", MsgBoxStyle.Exclamation)
            Return False
        Else
            Return True
        End If
    End Function

End Class
