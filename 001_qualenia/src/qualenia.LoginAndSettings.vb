' Handles the form's startup and shutdown. On load it restores settings from an ini file beside
' the executable and shows a full-window login panel; started with the EXPORTPRODUCT argument, it
' logs in, exports products and ends without dialogs. Login checks for PBS.MDB in the chosen
' folder, unlocks the tabs, loads business and tax settings into shared fields and creates the
' export and import folders. Closing writes the settings back in the same fixed line order that
' reading expects and saves any order status text to a dated log. The autoExport flag set on load
' is what keeps StartLogin silent.
Imports System.IO
Imports System.Data.OleDb
Imports PeachDBServer
Imports Microsoft
Imports DraleRex

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    '----------------------------------------------------------------------------'
    ' Start Login
    '----------------------------------------------------------------------------'
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        StartLogin()
    End Sub
    ''' <summary>
    ''' Login succeeds only when PBS.MDB exists in the folder typed in txtLoginLcn. Callers learn of
    ''' success only through TabControl1.Enabled, which Form1_Load checks before exporting.
    ''' </summary>
    Sub StartLogin()

        ' find the machine type
        DetectApp()

        If File.Exists(Trim(txtLoginLcn.Text & "\PBS.MDB")) = True Then
            Me.Cursor = Cursors.WaitCursor
            txtDBLcn.Text = Trim(txtLoginLcn.Text & "")
            TabControl1.Enabled = True
            pnlLoginBox.Visible = False
            ' Each call removes whatever page is at index 2 and keeps it in hiddenTab. tabMissing
            ' marks that it is out of the control.
            hiddenTab = TabControl1.TabPages(2)
            TabControl1.Controls.Remove(TabControl1.TabPages(2))
            tabMissing = True
            If File.Exists(Trim(txtDBLcn.Text & "\PBS.MDB")) = True Then
                Dim dbP As String = Trim(txtDBLcn.Text) & "\pbs.mdb"
                Dim tmpInfo As New DataTable
                ' The four tables are listed with no join, so the result is their cross product.
                ' Only Rows(0) is read below, so each table supplies its first row.
                Dim sqltxt As String = "Select info.name, gstincprice, posfreightincgst, taxrateg, salesctrl, CsgnYn, CsgnWH, Activated999 from info, pbsinfo, businfo, glinfo"
                tmpInfo = pdb.GetDS(sqltxt, dbP, "info").Tables(0)
                If tmpInfo.Rows.Count > 0 Then
                    frmLoaded = True
                    ' A null in either GST flag leaves its current value. The other fields turn
                    ' null into "".
                    txtBusinessName.Text = tmpInfo.Rows(0).Item("Name") & ""
                    If Not IsDBNull(tmpInfo.Rows(0).Item("gstincprice")) Then gstInc = tmpInfo.Rows(0).Item("gstincprice")
                    If Not IsDBNull(tmpInfo.Rows(0).Item("posfreightincgst")) Then FreightGstInc = tmpInfo.Rows(0).Item("posfreightincgst")
                    ' Val turns text into a number and yields 0 for null (made "" here) or
                    ' non-numeric text, e.g. "10" gives 10 and "" gives 0.
                    GSTRate = Val(tmpInfo.Rows(0).Item("taxRateG") & "")
                    GLSalesCtrl = Trim(tmpInfo.Rows(0).Item("salesctrl") & "")
                    csgnActive = Trim(tmpInfo.Rows(0).Item("CsgnYn") & "")
                    PrimaryArea = Trim(tmpInfo.Rows(0).Item("CsgnWH") & "")
                    isSplit = Trim(tmpInfo.Rows(0).Item("Activated999") & "")
                End If

                ' make sure the export folders exist.
                checkExportDirectories("C:\WebExport")
                ' A blank location is skipped by checkExportDirectories. With the default
                ' C:\WEBExport\Orders these calls create History, Error and the four Error
                ' subfolders beneath it.
                checkExportDirectories(Trim(txtProdExportLocation.Text))
                checkExportDirectories(Trim(txtCustExportLocation.Text))
                checkExportDirectories(Trim(txtOrderImportLocation.Text))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\History"))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error"))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\BadFormat"))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\Duplicate"))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\TooOld"))
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\Error\Deleted"))

            Else
                txtBusinessName.Text = "Database not found..."
            End If

            ' Focus goes to the order status box, whose text saveLogFile writes out when the form
            ' closes.
            txtOrderStatus.Select()
        Else
            ' In the command-line run autoExport is true, so a missing database fails without a
            ' message and Form1_Load finds the tabs still disabled.
            If Not autoExport Then MsgBox("Database does not exist...", MsgBoxStyle.Exclamation)
            txtLoginLcn.Select()
        End If
        ' Runs on both branches, though the wait cursor is set only when the database is found.
        Me.Cursor = Cursors.Default

    End Sub

    '----------------------------------------------------------------------------'
    ' Form Load...
    '----------------------------------------------------------------------------'
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The tabs stay disabled until StartLogin finds the database, so nothing can be used
        ' before login.
        TabControl1.Enabled = False
        pnlLoginBox.Enabled = True
        pnlLoginBox.BringToFront()
        btnLogin.Select()

        ' read in the ini file
        readiniFile()

        ' show the login box
        pnlLoginBox.Visible = True
        ' Filling the form keeps the login panel over every other control until login hides it.
        pnlLoginBox.Dock = DockStyle.Fill

        ' if we've got the command to export products, just export and quit
        ' as it could be running off a timer event
        If UCase(Command()) = "EXPORTPRODUCT" Then
            autoExport = True    ' don't popup any windows
            StartLogin()         ' get the login confirmed
            ' End stops the process at once, so in this run FormClosing does not fire and neither
            ' the ini file nor the log is written.
            If TabControl1.Enabled Then exportProducts()     ' export any products
            End
        End If

    End Sub

    ''' <summary>
    ''' The handler has no body, so timer ticks have no effect.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub

    '----------------------------------------------------------------------------'
    ' just quit
    '----------------------------------------------------------------------------'
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' store the ini file
        storeiniFile()

        ' store the log file
        saveLogFile()

    End Sub

    '----------------------------------------------------------------------------'
    ' Read the ini file.
    '----------------------------------------------------------------------------'
    Sub readiniFile()
        ' Each line of the file maps by position to one control, in exactly the order storeiniFile
        ' writes. ReadLine gives Nothing past the end, which leaves a text box empty or a check
        ' box cleared.
        If File.Exists(Application.StartupPath & "\qualenia.ini") = True Then
            Dim fs As New FileStream(Application.StartupPath & "\qualenia.ini", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sr As New StreamReader(fs)
            Dim strDate As String
            ' Any failed conversion, such as a line that isn't a Boolean, jumps to the empty
            ' Catch. Later lines, the date and both defaults below are then left unapplied.
            Try
                txtLoginLcn.Text = sr.ReadLine
                txtProdExportLocation.Text = sr.ReadLine
                txtGrpCode.Text = sr.ReadLine
                txtPrefSupp.Text = sr.ReadLine
                ' Check box lines hold "True" or "False" as written by storeiniFile and are
                ' converted implicitly.
                chkPriceList.Checked = sr.ReadLine
                chkActiveOnly.Checked = sr.ReadLine
                txtQtyMask.Text = sr.ReadLine
                chkExportProdHeaders.Checked = sr.ReadLine
                chkNegStkAsZero.Checked = sr.ReadLine
                ' The date is held and applied only after every line is read. It is the tenth
                ' line.
                strDate = sr.ReadLine
                cboOrderDef.SelectedItem = sr.ReadLine
                txtCustExportLocation.Text = sr.ReadLine
                txtMktCode.Text = sr.ReadLine
                chkExportCustHeaders.Checked = sr.ReadLine
                txtFTPAddress.Text = sr.ReadLine
                txtFTPUsername.Text = sr.ReadLine
                txtFTPPwd.Text = sr.ReadLine
                chkFTPProd.Checked = sr.ReadLine
                chkFTPCust.Checked = sr.ReadLine
                chkCustCode.Checked = sr.ReadLine
                txtCustCode.Text = sr.ReadLine
                chkBillTo.Checked = sr.ReadLine
                txtBillTo.Text = sr.ReadLine
                chkAlternates.Checked = sr.ReadLine
                chkAccount.Checked = sr.ReadLine
                txtOrderImportLocation.Text = sr.ReadLine
                radOrder.Checked = sr.ReadLine
                radInvoice.Checked = sr.ReadLine

                ' An empty date line leaves the picker at its current value. Otherwise the text is
                ' parsed in the current culture, as it was written.
                If strDate <> "" Then
                    dateOnlyAfter.Value = strDate
                End If

                ' The value "..." counts as unset and is replaced by the default database folder.
                If txtLoginLcn.Text = "..." Then
                    txtLoginLcn.Text = "C:\Pbsvb"
                End If

                If Trim(txtOrderImportLocation.Text) = "" Then
                    txtOrderImportLocation.Text = "C:\WEBExport\Orders"
                End If


            Catch ex As Exception
            End Try
            ' Closing the reader also closes the FileStream beneath it.
            sr.Close()
        End If

    End Sub

    '----------------------------------------------------------------------------'
    ' Store the details in the .ini file
    '----------------------------------------------------------------------------'
    Sub storeiniFile()
        ' FileMode.Create empties any existing file first. A new setting must be added at the same
        ' position here and in readiniFile.
        Dim fs As New FileStream(Application.StartupPath & "\qualenia.ini", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(fs)

        sw.WriteLine(txtLoginLcn.Text)
        sw.WriteLine(txtProdExportLocation.Text)
        sw.WriteLine(txtGrpCode.Text)
        sw.WriteLine(txtPrefSupp.Text)
        sw.WriteLine(chkPriceList.Checked)
        sw.WriteLine(chkActiveOnly.Checked)
        sw.WriteLine(txtQtyMask.Text)
        sw.WriteLine(chkExportProdHeaders.Checked)
        sw.WriteLine(chkNegStkAsZero.Checked)
        ' The date is written with the current culture's format, which readiniFile relies on when
        ' parsing it back.
        sw.WriteLine(dateOnlyAfter.Value)
        sw.WriteLine(cboOrderDef.Text)
        sw.WriteLine(txtCustExportLocation.Text)
        sw.WriteLine(txtMktCode.Text)
        sw.WriteLine(chkExportCustHeaders.Checked)
        sw.WriteLine(txtFTPAddress.Text)
        sw.WriteLine(txtFTPUsername.Text)
        sw.WriteLine(txtFTPPwd.Text)
        sw.WriteLine(chkFTPProd.Checked)
        sw.WriteLine(chkFTPCust.Checked)
        sw.WriteLine(chkCustCode.Checked)
        sw.WriteLine(txtCustCode.Text)
        sw.WriteLine(chkBillTo.Checked)
        sw.WriteLine(txtBillTo.Text)
        sw.WriteLine(chkAlternates.Checked)
        sw.WriteLine(chkAccount.Checked)
        sw.WriteLine(txtOrderImportLocation.Text)
        sw.WriteLine(radOrder.Checked)
        sw.WriteLine(radInvoice.Checked)

        sw.Close()
    End Sub

    Sub saveLogFile()
        Try
            ' The string comparison is true for any non-empty text, so an empty status box writes
            ' no log.
            If txtOrderStatus.Text > "" Then
                checkExportDirectories(Trim(txtOrderImportLocation.Text & "\LogFiles"))
                ' Slashes are not allowed in file names, so the culture's short date becomes e.g.
                ' qualeniaOrderLog_<date>.txt.
                Dim lg As String = txtOrderImportLocation.Text & "\LogFiles\qualeniaOrderLog_" & Now.ToShortDateString.Replace("/", "-") & ".txt"

                ' see if the logfile exists....
                If IO.File.Exists(lg) = True Then
                    ' rename it old one....
                    IO.File.Move(lg, lg.Replace(".txt", "_old_") & Now.Ticks & ".txt")
                End If

                ' Any log from the same day has already been renamed to
                ' qualeniaOrderLog_<date>_old_<ticks>.txt, so each close keeps a separate file.
                Dim fs As New FileStream(lg, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim sw As New StreamWriter(fs)
                sw.WriteLine(txtOrderStatus.Text)
                sw.Close()
            End If
        Catch ex As Exception
            ' The error is shown, not rethrown, so the form still closes.
            MsgBox("Error saving log file: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' DoEvents lets the wait cursor paint before a long call blocks the UI thread. LoadingFinished
    ''' undoes it.
    ''' </summary>
    Public Sub LoadingWaiting()
        ' waiting for a function to execute...
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
    End Sub

    Public Sub LoadingFinished()
        ' a function has completed...
        Me.Cursor = Cursors.Default
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The parameter is untyped, so &gt; "" compares as a string and skips Nothing or "".
    ''' CreateDirectory also makes any missing parent folders, e.g. the Error folder for
    ''' Error\BadFormat.
    ''' </summary>
    Public Sub checkExportDirectories(ByVal folder)
        If folder > "" Then
            If Directory.Exists(folder) = False Then
                ' create it, it's missing.
                Directory.CreateDirectory(folder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the same exportProducts as the command-line path, but with message boxes allowed.
    ''' </summary>
    Private Sub btnExportProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportProducts.Click
        exportProducts()
    End Sub

End Class
