' Imports order files from the folder in txtOrderImportLocation, one file at a time, using the
' importer that matches the order definition picked in cboOrderDef. After checking the selection
' and folder, it runs a preparation step for some definitions (splitting a combined file, or
' downloading by FTP first) and asks the user to confirm. For each file it resets the form-level
' tables, calls the importer, and reads the result. A PbstransDT.TableName starting with "!" means
' a rejected file, which is filed away with a reason code; otherwise the rows are written as
' orders or invoices. Counters, addNewParts and the postal tables gather results for the closing
' summary, the postal exports and the log file.
Imports System.IO
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    Private Sub btnImportOrders_Click(sender As Object, e As EventArgs) Handles btnImportOrders.Click
        Dim fileCount As Integer

        ' DetectApp is skipped for the Magento definition in both spellings; for every other
        ' definition a False result returns here, before the Try, so the buttons and
        ' LoadingFinished at ExitEarly2 are not touched.
        If LCase(cboOrderDef.Text) <> "magneto" And LCase(cboOrderDef.Text) <> "magento" Then
            If DetectApp() = False Then
                Return
            End If
        End If

        Try
            txtOrderStatus.Clear()

            ' Index 0 is treated as the unselected placeholder entry, so a real definition must be
            ' chosen before anything runs.
            If cboOrderDef.SelectedIndex = 0 Then
                MsgBox("Select Order Definition first...", MsgBoxStyle.Exclamation)
                cboOrderDef.DroppedDown = True
                GoTo ExitEarly2
            End If

            If Trim(txtOrderImportLocation.Text & "") = "" Then
                MsgBox("Set Orders folder first...", MsgBoxStyle.Exclamation)
                txtOrderImportLocation.Select()
                GoTo ExitEarly2
            End If

            ' These preparation steps run before the folder is listed, so files they split or
            ' download are counted and imported in this run.
            If LCase(cboOrderDef.Text) = "ebay" Then
                SplitEbayOrderFile()
            End If

            If LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "4wdweb" Or LCase(cboOrderDef.Text) = "netoman" Then
                ' The AusPost and Fastways postal tables are rebuilt only for these three
                ' definitions; they are read again after the loop to decide whether to export.
                postalDT_AP = CreatePostalDT_AusPost()
                postalDT_FW = CreatePostalDT_Fastways()
            End If


            If LCase(cboOrderDef.Text) = "neto" Then
                ' For "neto" the file is split only when the FTP download reports success, while
                ' "netoman" splits whatever is already in the folder.
                If downloadFTPOrders() = True Then
                    SplitNetoOrderFile()
                End If
            End If

            If LCase(cboOrderDef.Text) = "netoman" Then
                SplitNetoOrderFile()
            End If
            If LCase(cboOrderDef.Text) = "channeladvisor" Then
                SplitChanneladVisorOrderFile()
            End If
            ' Cleared once per run. It builds up the comma-separated list of newly added parts
            ' that is summarised after the loop.
            addNewParts = ""

            'Now start the import process
            Dim debugStr As String = ""
            Dim successOrder As Integer = 0
            Dim existOrder As Integer = 0
            Dim oldOrder As Integer = 0
            Dim errorOrder As Integer = 0
            Dim incorrectOrder As Integer = 0

            Dim filearray() As String
            ' This first listing only feeds the confirmation prompt; the folder is listed again
            ' after confirmation.
            filearray = Directory.GetFiles(Trim(txtOrderImportLocation.Text))
            lblFileCount.Text = "Total Files: " & filearray.Length

            If filearray.Length = 0 Then
                MsgBox("No Orders to import...", MsgBoxStyle.Exclamation)
                GoTo ExitEarly2
            End If

            If MsgBox("       Import " & filearray.Length & " Orders?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Disabling the import button stops a second run from starting while
                ' Application.DoEvents lets other clicks through. StopOrderProcess is reset so
                ' that an earlier stop does not abort this run.
                btnStopProcess.Enabled = True
                btnImportOrders.Enabled = False
                Application.DoEvents()
                StopOrderProcess = False
                Call LoadingWaiting()
                establishDBConnection()

                ' Called for the import folder and its History subfolder before any file is handed
                ' to fileOrderAway.
                checkExportDirectories(Trim(txtOrderImportLocation.Text))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\History"))

                ' For eBay the status box was already cleared at the start, before
                ' SplitEbayOrderFile, so anything written to it since then is kept.
                If LCase(cboOrderDef.Text) <> "ebay" Then txtOrderStatus.Clear()


                txtOrderStatus.AppendText("########### Start Import Process - " & Now.ToLongTimeString & vbNewLine)
                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                Application.DoEvents()
                fileCount = 0

                ' Listed again so the loop sees the folder as it is now. Directory.GetFiles
                ' returns files only, so the History subfolder is never picked up.
                filearray = Directory.GetFiles(Trim(txtOrderImportLocation.Text))
                lblFileCount.Text = "Total Files: " & filearray.Length
                Application.DoEvents()
                For Each filePath As String In filearray

                    ' Checked once at the start of each file, so a stop request takes effect
                    ' between files, never partway through one.
                    If StopOrderProcess = True Then
                        txtOrderStatus.AppendText(" ###### ! ABORTED IMPORT PROCESS ! ######" & vbNewLine)
                        txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                        GoTo ExitEarly2
                    End If

                    Dim fileName As String = Path.GetFileName(filePath)
                    ' Names whose first 22 characters match this prefix are skipped completely:
                    ' they are not counted, not imported and not moved.
                    If LCase(Mid(fileName, 1, 22)) <> "fileexchange_response_" Then 'eliminate output files
                        txtOrderStatus.AppendText("  - Reading File: " & fileName & vbNewLine)

                        Application.DoEvents()
                        ' The dataset and the three tables are cleared and rebuilt for every file,
                        ' so no rows carry over from the previous file. Clearing the dataset also
                        ' lets the tables be added again below without a duplicate-name error.
                        UpdateOrderDS.Reset()
                        PbstransDT.Reset()
                        StktransDT.Reset()
                        CustomerDT.Reset()
                        PbstransDT = CreatePbstransDT()
                        StktransDT = CreateStktransDT()
                        CustomerDT = CreateCustomerDT()
                        ' A definition that matches none of the branches below still counts as
                        ' processed.
                        If LCase(cboOrderDef.SelectedIndex) > 0 Then

                            If LCase(cboOrderDef.Text) = "ebay" Then importeBayOrder(filePath)

                            If LCase(cboOrderDef.Text) = "neto" Then importNetoOrder(filePath)
                            If LCase(cboOrderDef.Text) = "netoman" Then importNetoOrderAlternateMethod(filePath)

                            If LCase(cboOrderDef.Text) = "4wdweb" Then import4WDOrder(filePath)

                            If LCase(cboOrderDef.Text) = "fsweb" Then importFSWebOrder(filePath)

                            If LCase(cboOrderDef.Text) = "magneto" Or LCase(cboOrderDef.Text) = "magento" Then
                                importMagnetoOrder(filePath)
                            End If

                            If LCase(cboOrderDef.Text) = "foxweb" Then importFoxWebOrder(filePath)

                            If LCase(cboOrderDef.Text) = "oapweb" Then importISWOrder(filePath)
                            If LCase(cboOrderDef.Text) = "channeladvisor" Then importChannelAdvisorOrder(filePath)


                            ' fileCount counts only files passed to an importer, so it can be
                            ' lower than the total file count shown.
                            fileCount = fileCount + 1
                            lblFileCount.Text = "Orders Processed: " & fileCount & " / " & filearray.Length
                            Application.DoEvents()
                        Else
                            MsgBox("Order Def not Valid...", MsgBoxStyle.Exclamation)
                            cboOrderDef.DroppedDown = True
                            GoTo ExitEarly2
                        End If

                        Dim moveToError As String = ""
                        ' The importers report a rejected file by giving PbstransDT a name
                        ' beginning with "!". A "!" name not handled below leaves moveToError
                        ' empty and adds to no counter, but the file is still filed away.
                        If Mid(PbstransDT.TableName, 1, 1) = "!" Then

                            Dim orderType As String = "ORDER"
                            ' The invoice wording is used only when the transaction-type panel is
                            ' visible and Invoice is selected; the same test picks invoice
                            ' importing further down.
                            If pnlTransType.Visible = True And radInvoice.Checked = True Then orderType = "INVOICE"

                            If PbstransDT.TableName = "!Order Exists" Then
                                txtOrderStatus.AppendText(" ###### ! " & orderType & " ALREADY PROCESSED ######" & vbNewLine)
                                existOrder = existOrder + 1
                                moveToError = "#1"
                            End If
                            If PbstransDT.TableName = "!Before Date Range" Then
                                ' Both branches count the file as old and use code #2; only the
                                ' wording differs for "neto".
                                If LCase(cboOrderDef.Text) = "neto" Then
                                    txtOrderStatus.AppendText(" ###### ! " & orderType & " - OUTSIDE DATE RANGE ######" & vbNewLine)
                                    oldOrder = oldOrder + 1
                                    moveToError = "#2"
                                Else
                                    txtOrderStatus.AppendText(" ###### ! OLD " & orderType & " - CREATED BEFORE ABOVE DATE ######" & vbNewLine)
                                    oldOrder = oldOrder + 1
                                    moveToError = "#2"
                                End If

                            End If
                            If PbstransDT.TableName = "!Format Incorrect" Then
                                txtOrderStatus.AppendText(" ###### ! FORMAT NOT VALID ######" & vbNewLine)
                                incorrectOrder = incorrectOrder + 1
                                moveToError = "#3"
                            End If
                            txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                            ' Reason codes: #1 already processed, #2 outside the date range, #3
                            ' bad format, and #0 on success below.
                            fileOrderAway(filePath, moveToError)

                        Else
                            ' The grids find the tables by the names "pbstrans" and "stktrans", so
                            ' the Create functions must give the tables those names.
                            UpdateOrderDS.Tables.Add(PbstransDT)
                            UpdateOrderDS.Tables.Add(StktransDT)
                            UpdateOrderDS.DataSetName = "UpdateOrders"
                            DataGridView1.DataSource = UpdateOrderDS.Tables("pbstrans")
                            DataGridView2.DataSource = UpdateOrderDS.Tables("stktrans")

                            Dim updateResult As String = ""
                            If pnlTransType.Visible = True And radInvoice.Checked = True Then
                                If UCase(cboOrderDef.Text) = "NETO" Then updateResult = importNetoInvoice()
                                If UCase(cboOrderDef.Text) = "NETOMAN" Then updateResult = importNetoInvoice()

                                If UCase(cboOrderDef.Text) = "OAPWEB" Then updateResult = importISWInvoice()
                                If UCase(cboOrderDef.Text) = "4WDWEB" Then updateResult = import4WDInvoice()

                                If UCase(cboOrderDef.Text) = "MAGNETO" Or UCase(cboOrderDef.Text) = "MAGENTO" Then updateResult = importMagnetoInvoice()
                                If UCase(cboOrderDef.Text) = "CHANNELADVISOR" Then updateResult = importChannelAdvisorInvoice()

                            Else

                                ' With the DX method, product checking runs only when alternates
                                ' are ticked. The other path always checks products before writing
                                ' through pdb with pbsvbLcn.
                                If chkDXMethod.Checked = True Then

                                    If chkAlternates.Checked = True Then
                                        checkProductsExist(UpdateOrderDS)
                                    End If

                                    updateResult = importCustomerOrderDX()
                                Else
                                    checkProductsExist(UpdateOrderDS) 'Check Existing Parts & Add if not there...
                                    updateResult = pdb.UpdateCustomerOrderDS(UpdateOrderDS, pbsvbLcn)
                                End If


                            End If
                            ' Each write routine returns a string that starts with "!" on failure,
                            ' or the new pack slip or invoice number on success.
                            If Mid(updateResult, 1, 1) = "!" Then
                                txtOrderStatus.AppendText(" > ###### ! - ERROR IMPORTING - ! ###### " & updateResult & vbNewLine)
                                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                                ' A failed file is not passed to fileOrderAway, so it stays in the
                                ' import folder. OK moves on to the next file and Cancel ends the
                                ' run.
                                errorOrder = errorOrder + 1

                                If (MsgBox("Update Error: " & updateResult, MsgBoxStyle.OkCancel)) = MsgBoxResult.Cancel Then
                                    txtOrderStatus.AppendText(" ###### ! ABORTED IMPORT PROCESS ! ######" & vbNewLine)
                                    txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                                    GoTo ExitEarly2
                                End If
                            Else
                                Dim orderType As String = "PackSlip No: "
                                If pnlTransType.Visible = True And radInvoice.Checked = True Then orderType = "Invoice No: "
                                txtOrderStatus.AppendText(" >>> Imported Successfully - " & orderType & updateResult & vbNewLine)
                                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
                                successOrder = successOrder + 1
                                ' Only successful writes are filed with code #0.
                                fileOrderAway(filePath, "#0")
                            End If


                        End If

                    End If
                Next
                'Export unknown postcodes to check
                If (LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "4wdweb" Or LCase(cboOrderDef.Text) = "netoman") And postalDT_AP.Rows.Count > 0 Then
                    ' The AusPost export runs only for the definitions that rebuilt the table at
                    ' the start, and only if it gained rows during the run.
                    exportPostalCSV()
                End If

                ' Fastways rows are exported for eBay and netoman only, even though the table is
                ' also rebuilt for 4wdweb.
                If (LCase(cboOrderDef.Text) = "ebay" Or LCase(cboOrderDef.Text) = "netoman") And postalDT_FW.Rows.Count > 0 Then
                    exportFastWaysXLS()
                End If

                ' This catches a folder that was emptied between the confirmation prompt and the
                ' second listing.
                If filearray.Length = 0 Then
                    txtOrderStatus.AppendText("************* No Files found!" & vbNewLine)
                End If
                Dim detailExtract As String = ""

                Dim partsAdded As Integer = 0
                ' Counts the new parts after trimming a trailing ", ". For example, "A1, B2, "
                ' becomes "A1, B2", and splitting on commas gives 2; a single part with no comma
                ' counts as 1.
                If addNewParts.Length > 1 Then
                    If Mid(addNewParts, addNewParts.Length - 1, 2) = ", " Then
                        addNewParts = Mid(addNewParts, 1, addNewParts.Length - 2)
                    End If
                    If InStr(addNewParts, ",") > 0 Then
                        partsAdded = addNewParts.Split(","c).Length
                    Else
                        partsAdded = 1
                    End If
                End If
                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine & vbNewLine)
                txtOrderStatus.AppendText("########### Finished Processing " & fileCount & " Orders - " & Now.ToLongTimeString & vbNewLine)
                txtOrderStatus.AppendText(vbNewLine)
                txtOrderStatus.AppendText("         >>>>>             SUCCESSFUL :   " & successOrder & vbNewLine)
                txtOrderStatus.AppendText(vbNewLine)
                txtOrderStatus.AppendText("         >>>>>             ALREADY EXISTED :  " & existOrder & vbNewLine)
                txtOrderStatus.AppendText(vbNewLine)

                If LCase(cboOrderDef.Text) = "neto" Then
                    txtOrderStatus.AppendText("         >>>>>             OUTSIDE DATE RANGE :  " & oldOrder & vbNewLine)
                Else
                    txtOrderStatus.AppendText("         >>>>>             BEFORE CREATE DATE :  " & oldOrder & vbNewLine)
                End If
                txtOrderStatus.AppendText(vbNewLine)
                txtOrderStatus.AppendText("         >>>>>             FORMAT INCORRECT :  " & incorrectOrder & vbNewLine)
                txtOrderStatus.AppendText(vbNewLine)
                txtOrderStatus.AppendText("         >>>>>             ERROR PROCESSING :  " & errorOrder & vbNewLine)
                txtOrderStatus.AppendText(vbNewLine)
                txtOrderStatus.AppendText("         >>>>>             ADD NEW PARTS :  " & partsAdded & vbNewLine)
                If addNewParts.Length > 0 Then
                    ' Only the commas are replaced, so "A1, B2" is shown as "A1 |  B2" with the
                    ' original space kept.
                    addNewParts = addNewParts.Replace(",", " | ")
                    txtOrderStatus.AppendText(" *****  " & addNewParts & "  *****" & vbNewLine)
                    txtOrderStatus.AppendText(vbNewLine)

                End If
                txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------")
                ' Written only when the run was confirmed and finished without an early exit.
                saveLogFile()
            End If
        Catch pbsError As Exception
            ' Any exception during validation, preparation or the loop ends the run here with its
            ' message, then falls through to ExitEarly2.
            MsgBox(pbsError.Message, MsgBoxStyle.Exclamation)
        End Try
' Every GoTo exit, the Catch and normal completion meet here to restore the buttons.
' LoadingFinished also runs when validation failed before LoadingWaiting was ever called.
ExitEarly2:
        btnStopProcess.Enabled = False
        btnImportOrders.Enabled = True

        Call LoadingFinished()
    End Sub


End Class
