' Watches a folder for job text files and prints a barcode label for each prodlbl line through an
' RDL report layout on the chosen label printer. The folder timer scans the folder and lists the
' file names in ListBox1. The file timer takes the first listed name, reads and prints that file,
' moves it into Processed and then rescans, so one file is handled per tick. Each label becomes a
' one-row table holding a barcode image; LocalReport renders it to EMF pages in memory streams,
' and PrintDocument draws those streams page by page after the system default printer is switched
' to the label printer. Settings live in wsprint.ini in a fixed line order, and the transaction
' panel writes a job file for a fetched order or invoice into the watched folder, which feeds the
' same path.
Imports System
Imports System.IO
Imports System.Data
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports Microsoft.Reporting.WinForms
Imports System.Xml
Imports Limilabs.Barcode
Imports PeachDBServer.PeachDB

Public Class Form1
    Dim pdb As New DraleRex.DraleRex
    Dim pbsdb, pbodb As String
    Public PbsvbFolder As String
    Dim TransID As String = ""             ' Transaction ID of current Conf or Inv being handled
    Dim rdlFile As String = ""             ' name of rdl file to use (depends on invoice # or Order #)
    Dim PreviewDoc As Boolean = False      ' false if doc is to be printed direct to default printer
    Dim rptStarted As Boolean = False
    Dim rptRendered As Boolean = False
    ''' <summary>
    ''' printReport reads this to pick portrait or landscape, and nothing in this class assigns it
    ''' another value.
    ''' </summary>
    Dim strPageType As String = "Portrait"
    ''' <summary>
    ''' Holds one memory stream per rendered page. CreateStream fills it during Export, and
    ''' PrintPage reads it in order; each Export replaces it, so only the latest report's pages are
    ''' held.
    ''' </summary>
    Private m_streams As IList(Of Stream)
    ''' <summary>
    ''' Index of the next page PrintPage draws; printReport resets it to 0 before each print run.
    ''' </summary>
    Private m_currentPageIndex As Integer
    Dim resX As Integer = 0
    Dim resY As Integer = 0
    Dim dpiX As Integer = 0
    Dim dpiY As Integer = 0
    ''' <summary>
    ''' Captured at start-up, before any print switches the default, so that SetBackDefaultPrinter
    ''' can restore it.
    ''' </summary>
    Dim DefaultPrinterName As String             ' the default printer ( original printer ) in system
    Dim PrinterIsSet As Boolean = False          ' Avoid setting printer if already set
    Dim fileErr As Boolean = True

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All four printer lists are filled before readiniFile runs, because a saved printer name
        ' only becomes the selection if it is already in the list.
        Me.Cursor = Cursors.WaitCursor
        ' used to fix bug when printing report at 1st time
        ReportViewer1.RefreshReport()

        For Each prnnme As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            cboProdLab.Items.Add(prnnme)
            cboLocationLab.Items.Add(prnnme)
            cboOrderCon.Items.Add(prnnme)
            cboInvoice.Items.Add(prnnme)
        Next

        Dim PrinterSetting As New PrinterSettings
        DefaultPrinterName = PrinterSetting.PrinterName
        readiniFile()
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        startChecking()
    End Sub
    Private Sub timerFolder_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerFolder.Tick
        startChecking()
    End Sub
    Private Sub timerFiles_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerFiles.Tick
        ' Read Files and process Printing
        If ListBox1.Items.Count > 0 Then
            ' The file timer stops while one job runs, so no tick starts a second job mid-print.
            ' startChecking rescans afterwards and restarts the timer if files remain.
            timerFilesOff()
            Dim fle As String = ""
            fle = ListBox1.Items(0)
            If fle > "" Then
                readFile(fle)
                startChecking()
            End If
        End If
    End Sub
    Sub startChecking()

        ' The folder timer is stopped during the scan and switched back on at the end only when
        ' auto print is ticked and Start has been pressed, which leaves btnStart disabled.
        Dim prodfolder As String = xTrim(txtPrintFolder.Text)
        If prodfolder > "" Then        ' print prod labels if folder path has been set
            timerFolderOff()
            If createDirectory(prodfolder, False) = False Then
                tlblStatus.Text = "### Folder doesn't exist"
            Else
                ' Processed receives handled job files. GetFiles lists files only, so this
                ' subfolder never shows up as a job.
                createDirectory(prodfolder & "\Processed", True)
                checkForFiles(prodfolder)
            End If
        Else
            tlblStatus.Text = "### Enter Folder Path"
        End If

        If chkAutoPrint.Checked = True And btnStart.Enabled = False Then
            timerFolderOn()                               ' Keep timer on  
        End If

    End Sub
    Sub checkForFiles(ByVal folder As String)
        Try
            ' scan for file count to be printed
            Dim cnt As Integer = 0

            Dim flArr As String()
            ' Every file in the folder counts as a job whatever its extension. Only the names are
            ' listed, and readFile rebuilds the full path from txtPrintFolder.
            flArr = System.IO.Directory.GetFiles(folder)
            ' display file count in text box
            lblFileCount.Text = "Total Print Jobs: " & flArr.Length
            Application.DoEvents()
            Dim filename As String
            ListBox1.Items.Clear()
            For Each fl As String In flArr
                filename = System.IO.Path.GetFileName(fl)
                ListBox1.Items.Add(filename)
            Next

            ' Switching on the file timer here means the first job starts one interval later, not
            ' immediately.
            If ListBox1.Items.Count > 0 Then
                timerFilesOn()
            End If

        Catch ex As Exception
            tlblStatus.Text = "### " + ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Each line is one command with caret-separated fields. The line is uppercased first, so label
    ''' text prints in capitals, and only the command is lowercased again for matching. Example:
    ''' prodlbl^dir^A100^BOLT^12345678^B2^3.5 gives part A100, an 8-digit barcode printed as EAN-8,
    ''' and price 3.5.
    ''' </summary>
    Sub readFile(ByVal fle As String)            ' fle = file to read ( do/sbs ) 
        fle = xTrim(txtPrintFolder.Text) & "\" & fle

        ' The existence check covers a file removed between the scan and the tick; nothing is done
        ' then, and the caller rescans.
        If System.IO.File.Exists(fle) Then
            ' Read Files durectly from text file ( path "C:\Pbs\AutoPrint\prodlbl.txt" ) 
            Dim printfile As New IO.FileStream(fle, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim printReader As New IO.StreamReader(printfile)
            Dim line As String = ""
            Dim arr(9) As String        ' Order-Confirm = "Conf~<ConfID><Sor>", Prod-Labels = "prodlbl~...", Location-Label = "Lcnlbl~"
            Dim fields() As String      ' split parts of the current line
            Dim i As Integer
            Dim cmd As String          ' prodlbl or Lcnlbl etc..
            Dim dir As String          ' directory path
            Dim dat As String          ' data file name or barcode number
            Dim part As String         ' part number
            Dim descr As String        ' product description
            Dim pf As String
            Dim loc As String          ' location
            Dim barW As Integer
            Dim strType As Type
            Dim dblType As Type
            Dim price1 As Double
            Dim fld1, fld2, fld3 As String   ' outer label text
            Dim barH As Integer
            Dim fntH As Double
            Dim outerLabel As String         ' layout to print name
            Try
                While printReader.Peek() >= 0
                    line = UCase(printReader.ReadLine())
                    fields = line.Split("^")
                    ' create array from txt data; fields a line leaves out stay empty, not the line before's
                    arr = New String(9) {}
                    ' arr is recreated for each line with ten slots, so missing trailing fields
                    ' stay Nothing and xTrim turns them into empty strings. A line with more than
                    ' ten fields makes arr(i) throw, which ends the whole file through the Catch
                    ' below, though the file is still moved to Processed.
                    For i = 0 To fields.Length - 1
                        arr(i) = xTrim(fields(i))
                    Next
                    If arr.Length > 0 Then
                        ' The command is compared in lower case; a blank line gives an empty
                        ' command and matches no branch.
                        cmd = LCase(xTrim(arr(0)))      ' get command part of file prodlbl~, prodinv~, Lcnlbl~ 
                        If cmd = "trans" Then
                            dir = xTrim(arr(1))          ' the folder where all executables are
                            dat = xTrim(arr(2))          ' data file ( product file for prodlbl, Location file for Lcnlbl and Trn file for Prodinv )
                            pf = xTrim(arr(3))           ' printer friendly name for directing output
                        ElseIf cmd = "prodlbl" Then
                            dir = xTrim(arr(1))          ' the folder where all executables are
                            part = xTrim(arr(2))         ' part number
                            descr = xTrim(arr(3))        ' product description
                            dat = xTrim(arr(4))          ' barcode number
                            loc = xTrim(arr(5))          ' location
                            ' Val parses the leading number, so 12.50 gives 12.5 and an empty or
                            ' non-numeric field gives 0. Val always reads a dot as the decimal
                            ' separator, which matches the invariant format btnLoadTrans writes.
                            price1 = Val(arr(6) & "")           ' price1
                            fld1 = xTrim(arr(7))            ' outer label
                            fld2 = xTrim(arr(8))            ' outer label
                            fld3 = xTrim(arr(9))            ' outer label

                            Dim ds As New DataSet
                            Dim dt As New DataTable
                            ' The table name is also the report data source name in printReport,
                            ' so the layout must declare a dataset called pdalabel with these
                            ' columns.
                            dt.TableName = "pdalabel"
                            strType = Type.GetType("System.String")
                            dblType = Type.GetType("System.Double")
                            dt.Columns.Add("Part", strType)
                            dt.Columns.Add("Descr", strType)
                            ' A byte array column holds the rendered barcode picture for an image
                            ' item in the report.
                            dt.Columns.Add("Barcode", Type.GetType("System.Byte[]")) ' picture data type
                            dt.Columns.Add("Location", strType)
                            dt.Columns.Add("Price1", dblType)
                            dt.Columns.Add("fld1", strType)
                            dt.Columns.Add("fld2", strType)
                            dt.Columns.Add("fld3", strType)

                            Dim bcd As Limilabs.Barcode.BaseBarcode
                            bcd = BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.Code39)
                            ' The length of the barcode number picks the symbology: 8 characters
                            ' give EAN-8, 13 give EAN-13 and any other length Code 39. Example:
                            ' 5012345678900 has 13 digits, so it is rendered as EAN-13.
                            If Len(dat) = 8 Then bcd = BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.EAN8)
                            If Len(dat) = 13 Then bcd = BarcodeFactory.GetBarcode(Limilabs.Barcode.Symbology.EAN13)
                            bcd.Number = dat
                            ' The check digit and visible-number options come from the Settings
                            ' tab, which is stored in wsprint.ini.
                            bcd.ChecksumAdd = chkAddCheckDigit.Checked
                            bcd.IsNumberVisible = chkNumbersVis.Checked
                            bcd.ForeColor = Color.Black
                            ' will get these values from interface settings - 11/07/15
                            barH = Val(txtBarHeight.Text)
                            ' Each size setting falls back to a default when its box is empty or
                            ' non-numeric, since Val returns 0 then: bar height 30, font height
                            ' 0.25 and narrow bar width 1.
                            If barH = 0 Then barH = 30
                            bcd.Height = barH             ' height in points
                            fntH = Val(txtFontHeight.Text)
                            If fntH = 0 Then fntH = 0.25
                            bcd.FontHeight = fntH
                            barW = Val(txtBarWidth.Text)              ' ok to add borders
                            If barW = 0 Then barW = 1
                            bcd.NarrowBarWidth = barW

                            Dim drw As DataRow = dt.NewRow
                            drw("Part") = part
                            drw("Descr") = descr
                            ' The barcode is rendered as EMF bytes, so the report gets a vector
                            ' image it can scale.
                            drw("Barcode") = bcd.Render(Limilabs.Barcode.ImageType.Emf, 10, 10)
                            drw("Location") = loc
                            drw("Price1") = price1
                            ' Fld1 and Fld2 take the Settings tab texts rather than the file
                            ' fields read above; Fld3 comes from the tenth field of the line.
                            fld1 = txtLeftVT.Text
                            fld2 = txtRightVT.Text
                            drw("Fld1") = fld1
                            drw("Fld2") = fld2
                            drw("Fld3") = fld3

                            dt.Rows.Add(drw)
                            ds.Tables.Add(dt)

                            ' The layout name comes from the Settings tab and is looked up in the
                            ' program folder; with the box empty, pdaLabel.rdl is used.
                            outerLabel = Trim(txtProdLab.Text & "")
                            If outerLabel = "" Then outerLabel = "pdaLabel.rdl"
                            If System.IO.File.Exists(Application.StartupPath & "\" & outerLabel) Then
                                printReport(ds, Application.StartupPath & "\" & outerLabel)
                            Else
                                ' Only this line is skipped; the remaining lines of the file are
                                ' still processed.
                                MsgBox(outerLabel & " not found...", vbExclamation)
                            End If

                        ElseIf cmd = "Lcnlbl" Then
                        ElseIf cmd = "OrdPrg" Then
                            ' print orders
                        End If
                    Else
                        fileErr = True
                    End If
                End While
            Catch ex As Exception
                tlblStatus.Text = "### " + ex.Message
            End Try
            ' The reader and stream are closed before the move, because an open handle on the file
            ' would block File.Move.
            printReader.Close()             ' close file
            printfile.Close()

            Dim NewFileName As String = xTrim(txtPrintFolder.Text) & "\Processed\" & System.IO.Path.GetFileName(fle)
            If System.IO.File.Exists(fle) Then
                ' delete file if doesn't already exist in processed folder
                If System.IO.File.Exists(NewFileName) Then
                    ' A name clash in Processed gets the tick count appended, so prodlbl.txt
                    ' becomes prodlbl-<ticks>.txt. Replace is case-sensitive and removes every
                    ' .txt in the name.
                    NewFileName = NewFileName.Replace(".txt", "") & "-" & Now.Ticks & ".txt"
                End If
                System.IO.File.Move(fle, NewFileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True on every path it completes, and readFile ignores the value. Exceptions from
    ''' loading the layout or rendering propagate to readFile's Catch.
    ''' </summary>
    Function printReport(ByVal ds As DataSet, ByVal reportFileName As String)

        'It seems to have a bug running the report ( ReportViewer1.RefreshReport() )
        ' in Visual studio 2010 for the 1st time,
        ' That is we must rerun the report again ... 
        ' Since running again will cause an error 
        ' ( An arithmetic overflow error occurred during processing ) 
        ' See http://stackoverflow.com/questions/18542804/a-arithmeticoverflow-error-occurred-during-processing-it-works-only-after-a
        ' bug fix: do the dumping proccess at the beginning
        ' Load the page setting from the rdlc file
        Dim report As New LocalReport()
        report.ReportPath = reportFileName   '  
        ' set page pgH = page Height ; pgW = page Width  ( available in new version of rdlc )
        Dim xmlDoc As New XmlDocument()
        ' With no resolver, the layout is read as plain XML without fetching external DTDs or
        ' entities.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(reportFileName)
        Dim pHnlist As XmlNodeList = xmlDoc.GetElementsByTagName("PageHeight")
        Dim pWlist As XmlNodeList = xmlDoc.GetElementsByTagName("PageWidth")
        ' The last PageHeight and PageWidth elements in the file win. Val keeps the leading number
        ' and fractions round to a whole number, so 62mm gives 62. Export always appends mm, so
        ' 4in would be taken as 4 mm. If there is no such element, Item(-1) returns Nothing and
        ' this line throws.
        Dim pgH As Integer = Val(pHnlist.Item(pHnlist.Count - 1).ChildNodes(0).Value.ToString & "")
        Dim pgW As Integer = Val(pWlist.Item(pWlist.Count - 1).ChildNodes(0).Value.ToString & "")

        Dim dtName As String
        Dim dt As New DataTable
        Dim i As Integer
        For i = 0 To ds.Tables.Count - 1
            dtName = ds.Tables(i).TableName
            dt = ds.Tables(i)
            ' The report binds each data source by name, so every table name must match a dataset
            ' declared in the layout.
            report.DataSources.Add(New ReportDataSource(dtName, dt))
        Next

        ' assign default printer for setting page
        ' fix bug for the problem we experienced 
        SetDefaultPrinter()
        ' The selected label printer is already the system default at this point. That order
        ' matters because printDoc below uses default settings and so prints to the system default
        ' printer.
        Export(report, pgH, pgW)                ' Export the report pgH = page Height ; pgW = page Width 
        m_currentPageIndex = 0

        ' A render that produced no pages prints nothing.
        If (m_streams Is Nothing Or m_streams.Count = 0) Then
            Return (True)
        End If


        Dim printDoc As New System.Drawing.Printing.PrintDocument

        ' PrintPage is raised once per page and ends the job by setting HasMorePages to False
        ' after the last stream.
        AddHandler printDoc.PrintPage, AddressOf Me.PrintPage

        ' Set the page orientation (example use with letterhead paper
        If strPageType = "Portrait" Then
            printDoc.DefaultPageSettings.Landscape = False
        Else
            printDoc.DefaultPageSettings.Landscape = True
        End If

        ' Print runs the whole PrintPage loop before it returns, so m_streams must stay unchanged
        ' until then.
        printDoc.Print()


        Return (True)
    End Function

    ' Routine to provide to the report renderer, in order to
    ' save an image for each page of the report.
    Public Sub Export(ByVal report As LocalReport, ByVal pgH As Integer, ByVal pgW As Integer)
        ' set page to pgW x pgH 
        Dim devInfo As String = "<DeviceInfo> <OutputFormat>EMF</OutputFormat> <PageWidth>" & pgW.ToString & "mm</PageWidth> <PageHeight>" & pgH.ToString & "mm</PageHeight> <MarginTop>0cm</MarginTop> <MarginBottom>0cm</MarginBottom> <MarginRight>0cm</MarginRight> <MarginLeft>0cm</MarginLeft></DeviceInfo>"
        ' The device info asks for EMF pages of exactly the layout's size with zero margins; for
        ' example, pgW 100 and pgH 62 give a 100mm by 62mm page.
        Dim warnings() As Warning = Nothing
        m_streams = New List(Of Stream)()
        ' Render calls CreateStream once per page, in page order, before it returns.
        report.Render("Image", devInfo, AddressOf CreateStream, warnings)

        For Each stream As Stream In m_streams
            ' Belangrijk om een stream pointer op positie 0 te zetten
            stream.Position = 0
        Next

    End Sub

    ' Create the stream for each pagina
    Public Function CreateStream() As Stream
        ' Pages are kept in memory rather than on disk and live until the next Export replaces the
        ' list.
        Dim stream As Stream = New MemoryStream()
        m_streams.Add(stream)
        Return stream
    End Function
    ' Handler for PrintPageEvents dat de drawing doet
    Public Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)
        ' In Report a few pages
        Dim pageImage As New Metafile(m_streams.Item(m_currentPageIndex))
        ev.Graphics.DrawImage(pageImage, ev.PageBounds)
        pageImage.Dispose()
        m_currentPageIndex = m_currentPageIndex + 1
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count)

    End Sub

    ' ===================================================================================
    ' FUNCTIONS AND SUBROUTINES
    ' ===================================================================================
    Function createDirectory(ByVal folder, ByVal createYN) As Boolean
        ' create folder if it doesn't exists on C:\pbs\ folder
        ' The folder should be created by installer instead
        If System.IO.Directory.Exists(folder) Then
            ' Returns True when the folder exists or was just created, and False only when it is
            ' missing and createYN is not True. Creation errors such as a malformed path propagate
            ' to the caller.
            Return True
        Else
            If createYN = True Then         ' create if required
                System.IO.Directory.CreateDirectory(folder)
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function xTrim(ByVal s As String) As String
        ' Concatenating with an empty string turns Nothing into an empty string, so xTrim never
        ' returns Nothing.
        s = Trim(s & "")
        Return s
    End Function
    ' ===================================================================================
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoPrint.CheckedChanged
        ' Ticking auto print starts watching at once. This also fires when readiniFile restores
        ' the box.
        If chkAutoPrint.Checked = True Then
            startNow()
        Else
            stopNow()
        End If
    End Sub
    Sub timerFolderOn()
        ' The box holds seconds, and appending 000 turns them into milliseconds; for example, 5
        ' becomes 5000 ms.
        timerFolder.Interval = Val(txtTimerInt.Text & "000")
        timerFolder.Enabled = True
    End Sub
    Sub timerFolderOff()
        timerFolder.Enabled = False
    End Sub
    Sub timerFilesOn()
        ' Uses the same interval as the folder timer, so at most one job starts per interval.
        timerFiles.Interval = Val(txtTimerInt.Text & "000")
        timerFiles.Enabled = True
    End Sub
    Sub timerFilesOff()
        timerFiles.Enabled = False
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' set default printer to original before closing
        SetBackDefaultPrinter()
    End Sub

    Sub GetDefaultPrinter()
        Me.Cursor = Cursors.WaitCursor
        Dim PrinterSetting As New PrinterSettings
        DefaultPrinterName = PrinterSetting.PrinterName
        Me.Cursor = Cursors.Default
    End Sub
    Sub SetDefaultPrinter()
        Me.Cursor = Cursors.WaitCursor
        Try                                  ' set default printer to the one selected
            Dim PrinterSetting As New PrinterSettings
            ' The default is switched only when the names differ, compared trimmed and
            ' case-insensitively, so repeated jobs to the same printer skip the COM call. With no
            ' printer selected, SelectedItem is Nothing, and the exception lands in the Catch with
            ' the current default left in place.
            If LCase(Trim(PrinterSetting.PrinterName.ToString & "")) <> LCase(Trim(cboProdLab.SelectedItem.ToString & "")) Then
                Dim passDoc As New PrintDocument        ' skip the error of null doc
                Dim network As Object
                ' WScript.Network is late-bound through COM, and its SetDefaultPrinter changes the
                ' default printer for the current user system-wide, not only for this program.
                network = CreateObject("WScript.Network")
                ' 23/06/16 uncomment below for Windows 10
                network.SetDefaultPrinter(cboProdLab.SelectedItem.ToString)
                PrinterIsSet = True
            End If
        Catch ex As Exception
            tlblStatus.Text = "###  Err1: Setting default printer"
            PrinterIsSet = False
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Sub SetBackDefaultPrinter()
        Me.Cursor = Cursors.WaitCursor
        Try                                  ' set default printer to the original
            Dim PrinterSetting As New PrinterSettings
            ' Switches back only when the current default differs from the one captured at
            ' start-up.
            If LCase(Trim(PrinterSetting.PrinterName.ToString & "")) <> LCase(Trim(DefaultPrinterName & "")) Then
                Dim passDoc As New PrintDocument        ' skip the error of null doc
                Dim network As Object
                network = CreateObject("WScript.Network")
                ' 23/06/16 uncomment below for Windows 10
                network.SetDefaultPrinter(DefaultPrinterName)
            End If
        Catch ex As Exception
            tlblStatus.Text = "### Err2: Setting Original default printer"
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    ' ===================================================================================
#Region " Controls Section "

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        createDirectory(xTrim(txtPrintFolder.Text), True)
        ' Creates the folder if needed so Explorer has something to open.
        ' Mono opens no folder through the shell: on Linux the desktop's opener, xdg-open, is run.
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            System.Diagnostics.Process.Start("xdg-open", """" & xTrim(txtPrintFolder.Text) & """")
        Else
            System.Diagnostics.Process.Start(xTrim(txtPrintFolder.Text))
        End If
    End Sub

    ' See Tab 1 - Printing controls
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        startNow()
    End Sub
    ''' <summary>
    ''' Starting locks the folder box so the watched path cannot change while the timers run; the
    ''' first scan happens one interval later.
    ''' </summary>
    Sub startNow()
        timerFolderOn()
        btnStart.Enabled = False
        btnStop.Enabled = True
        txtPrintFolder.Enabled = False
    End Sub
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        stopNow()
    End Sub
    Sub stopNow()
        timerFolderOff()        ' turn off 
        timerFilesOff()        ' turn off 
        btnStart.Enabled = True
        btnStop.Enabled = False
        txtPrintFolder.Enabled = True
    End Sub

    ' See Tab 2 - Settings controls
    Private Sub btnStore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStore.Click
        storeiniFile()
    End Sub
    Sub storeiniFile()
        ' The file is rewritten from scratch with one setting per line, in the same order
        ' readiniFile reads them back, so both methods must change together.
        Dim printfile As New IO.FileStream(Application.StartupPath & "\wsprint.ini", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim printWriter As New IO.StreamWriter(printfile)

        ' A SelectedItem of Nothing writes an empty line, which readiniFile restores as no
        ' selection.
        printWriter.WriteLine(cboProdLab.SelectedItem)
        printWriter.WriteLine(cboLocationLab.SelectedItem)
        printWriter.WriteLine(cboOrderCon.SelectedItem)
        printWriter.WriteLine(cboInvoice.SelectedItem)
        printWriter.WriteLine(txtProdLab.Text)
        printWriter.WriteLine(txtLocationLab.Text)
        printWriter.WriteLine(txtOrderCon.Text)
        printWriter.WriteLine(txtInvoice.Text)
        ' Booleans are written as True or False, which CBool parses back.
        printWriter.WriteLine(chkAutoPrint.Checked)
        printWriter.WriteLine(txtTimerInt.Text)
        printWriter.WriteLine(txtPrintFolder.Text)
        printWriter.WriteLine(txtDBLcn.Text)
        printWriter.WriteLine(txtServerIP.Text)
        printWriter.WriteLine(txtFontHeight.Text)               ' group box# 2
        printWriter.WriteLine(txtBarWidth.Text)                 ' group box# 2
        printWriter.WriteLine(chkNumbersVis.Checked)            ' group box# 2
        printWriter.WriteLine(chkAddCheckDigit.Checked)         ' group box# 2
        printWriter.WriteLine(txtLeftVT.Text)
        printWriter.WriteLine(txtRightVT.Text)
        printWriter.WriteLine(txtBarHeight.Text)
        printWriter.WriteLine(chkLabLine.Checked)

        printWriter.Close()             ' close file
    End Sub
    Sub readiniFile()
        If System.IO.File.Exists(Application.StartupPath & "\wsprint.ini") Then
            ' Settings are read line by line in the order they were written. Any failure, such as
            ' a boolean line CBool cannot parse, abandons the rest and leaves the remaining
            ' controls unchanged.
            Dim printfile As New IO.FileStream(Application.StartupPath & "\wsprint.ini", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Dim printReader As New IO.StreamReader(printfile)
            Dim line As String
            Try
                line = ""
                line = printReader.ReadLine()
                cboProdLab.SelectedItem = line
                line = printReader.ReadLine()
                cboLocationLab.SelectedItem = line
                line = printReader.ReadLine()
                cboOrderCon.SelectedItem = line
                line = printReader.ReadLine()
                cboInvoice.SelectedItem = line
                txtProdLab.Text = printReader.ReadLine()
                txtLocationLab.Text = printReader.ReadLine()
                txtOrderCon.Text = printReader.ReadLine()
                txtInvoice.Text = printReader.ReadLine()
                ' Setting this raises CheckedChanged, so a stored True starts the folder timer
                ' here, using the interval txtTimerInt holds before the next line restores it.
                chkAutoPrint.Checked = CBool(printReader.ReadLine())
                txtTimerInt.Text = printReader.ReadLine()

                txtPrintFolder.Text = printReader.ReadLine()
                txtDBLcn.Text = printReader.ReadLine()
                txtServerIP.Text = printReader.ReadLine()
                txtFontHeight.Text = printReader.ReadLine()           ' line 15 ( 1st line on txt ) 
                txtBarWidth.Text = printReader.ReadLine()
                chkNumbersVis.Checked = CBool(printReader.ReadLine())
                chkAddCheckDigit.Checked = CBool(printReader.ReadLine())
                txtLeftVT.Text = printReader.ReadLine()
                txtRightVT.Text = printReader.ReadLine()
                txtBarHeight.Text = printReader.ReadLine()
                chkLabLine.Checked = CBool(printReader.ReadLine())
            Catch err As Exception
            End Try
            printReader.Close()             ' close file
            ' Empty barcode boxes get the same defaults readFile falls back to.
            If txtFontHeight.Text = "" Then txtFontHeight.Text = 0.25
            If txtBarWidth.Text = "" Then txtBarWidth.Text = 1
            If txtBarHeight.Text = "" Then txtBarHeight.Text = 30
        End If
    End Sub
    ''' <summary>
    ''' Test routine that copies a sample job into \pbsvb\AutoPrint and runs one scan; File.Copy
    ''' throws if prodlbl.txt is already there.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' ==== Testing Main Program
        pbsdb = "\pbsvb\pbs.mdb"
        pbodb = PbsvbFolder & "\pbo.mdb"

        Dim sql As String = "select part, picture from prodpict where part = '0000000'"
        Dim pdb As New PeachDBServer.PeachDB
        Dim ds As New DataSet
        ds = pdb.GetDS(sql, pbsdb, "Prodpict")
        System.IO.File.Copy("\pbsvb\AutoPrint\Processed\prodlbl_test.txt", "\pbsvb\AutoPrint\prodlbl.txt")
        startChecking()
    End Sub

    Private Sub btnOpenTrans_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenTrans.Click
        pnlTrans.Visible = True
        pnlTrans.Height = 293
        pnlTrans.Width = 374
        txtTrans.Focus()
        txtTrans.Select()
        getTransactionID()
    End Sub
    Sub getTransactionID()
    End Sub
    Private Sub btnCloseTrans_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseTrans.Click
        pnlTrans.Visible = False
    End Sub
    Private Sub btnLoadTrans_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadTrans.Click
        Cursor.Current = Cursors.WaitCursor
        Dim toID As String = Trim(txtTrans.Text & "")
        Dim ipa As String = Trim(txtServerIP.Text & "")
        ' The database folder and server address come from the Settings tab.
        PbsvbFolder = txtDBLcn.Text
        pbsdb = PbsvbFolder & "\pbs.mdb"
        pbodb = PbsvbFolder & "\pbo.mdb"

        ' An empty number just puts the focus back in the box.
        If toID = "" Then
            txtTrans.Focus()
            txtTrans.Select()
            Cursor.Current = Cursors.Default
            Exit Sub
        End If

        ' read orders and parts from stktrans 
        If radInvoice.Checked = True Then
            ' The ID gets a two-letter prefix by type, so invoice 123 becomes IE123 and anything
            ' else CO123.
            toID = "IE" & toID
        Else
            toID = "CO" & toID
        End If

        Dim sql As String
        sql = "select stktrans.Part, stktrans.Ord, stktrans.Supp, product.descr, "
        sql = sql & "product.barcode, product.price1, product.location, product.labline1  "
        sql = sql & "from stktrans inner join pbs.product on stktrans.part = product.part "
        ' Quotes in the ID are doubled so it stays one SQL string literal.
        sql = sql & "where id = '" & toID.Replace("'", "''") & "' order by stktrans.Part"

        Dim fnc As String
        Dim sqlenc As String = sql
        ' Before the query goes into the request string, & becomes ^ and < becomes `; an
        ' unreplaced & would split the request's name=value pairs.
        sqlenc = sqlenc.Replace("&", "^")
        sqlenc = sqlenc.Replace("<", "`")
        fnc = "f=getpbsdatadx&sql=" & sqlenc & "&lcn=" & PbsvbFolder & "&db=pbs.mdb"
        ' The order option switches the query to pbo.mdb; otherwise pbs.mdb is used.
        If radOrder.Checked = True Then
            fnc = "f=getpbsdatadx&sql=" & sqlenc & "&lcn=" & PbsvbFolder & "&db=pbo.mdb"
        End If
        Dim ds As New DataSet
        ds = DraleRex.DataAccess.getServerData(ipa, fnc)

        ' No table means the request failed, while an empty table means the ID has no parts.
        If ds.Tables.Count = 0 Then
            MsgBox("Error - Cannot load Trans...", vbExclamation)
            Cursor.Current = Cursors.Default
            Exit Sub
        Else
            If ds.Tables(0).Rows.Count = 0 Then
                MsgBox("No Parts on this order...", vbOKOnly)
                Cursor.Current = Cursors.Default
                Exit Sub
            End If
        End If

        If MsgBox("Print Labels for " & ds.Tables(0).Rows.Count & " Products?", vbYesNo) = vbNo Then
            Cursor.Current = Cursors.Default
            Exit Sub
        End If
        ' we have parts on this order 
        If radInvoice.Checked = True Then
            ' The quantity column is Supp for invoices and Ord for orders. Renaming either one to
            ' Qty lets the loop below read a single name.
            ds.Tables(0).Columns("Supp").ColumnName = "Qty"
        Else
            ds.Tables(0).Columns("Ord").ColumnName = "Qty"
        End If

        ' set file name to put in printFolder 
        Dim fle As String = "prodlbl-" & Now.Ticks & ".txt"
        ' A tick-based name keeps each load as a separate job file, which the folder timer later
        ' prints like any other.
        Dim del As String = "^"
        If fle = "" Then fle = Now.Ticks
        ' The file is written straight into the watched folder, where the next scan picks it up.
        Dim fs As New IO.FileStream(txtPrintFolder.Text & "\" & fle, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim sw As New IO.StreamWriter(fs)

        Try
            Dim dr As DataRow
            Dim r As Integer = 0
            Dim q As Integer = 0
            Dim s As Integer = 0

            Dim pf As String
            For r = 0 To ds.Tables(0).Rows.Count - 1
                dr = ds.Tables(0).Rows(r)

                ' With this option ticked, a non-empty LabLine1 replaces the part text on the
                ' label.
                If chkLabLine.Checked = True Then
                    If Trim(dr("LabLine1") & "") > "" Then
                        dr("Part") = Trim(dr("LabLine1") & "")
                    End If
                End If

                If Trim(dr("Part") & "") > "" Then
                    pf = ""
                    ' The line layout matches readFile's prodlbl fields: command, folder, part,
                    ' description, barcode, location and price, followed by 1.
                    pf = "prodlbl" & del & PbsvbFolder & del
                    pf = pf & Trim(dr("Part") & "") & del
                    pf = pf & Trim(dr("Descr") & "") & del
                    pf = pf & Trim(dr("Barcode") & "") & del
                    pf = pf & Trim(dr("Location") & "") & del
                    ' Price goes through the invariant culture both ways so the decimal separator
                    ' is always a dot, which Val in readFile needs. The #.#0 format keeps two
                    ' decimals, so 12.5 becomes 12.50 and 0.5 becomes .50.
                    pf = pf & Val(Convert.ToString(dr("Price1"), Globalization.CultureInfo.InvariantCulture)).ToString("#.#0", Globalization.CultureInfo.InvariantCulture) & del
                    pf = pf & "1"
                    If radQtyLab.Checked = True Then
                        ' In quantity mode one identical line is written per unit, so Qty 3 prints
                        ' three labels and Qty 0 or less writes none. Otherwise each part gets one
                        ' line.
                        q = Val(dr("Qty") & "")
                        For s = 0 To q - 1
                            sw.WriteLine(pf)          ' save to text file
                        Next
                    Else
                        sw.WriteLine(pf)          ' save to text file
                    End If
                End If
            Next
            ' The panel closes only when every line was written. On an error it stays open, and
            ' the partly written file is still closed and left in the folder for printing.
            pnlTrans.Visible = False
        Catch ex As Exception
            MsgBox("Error saving: " + ex.Message, vbExclamation)
        End Try
        sw.Close()             ' close file
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub radOrder_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radOrder.CheckedChanged
        txtTrans.Focus()
        txtTrans.Select()
        getTransactionID()
    End Sub
#End Region

    Private Sub txtTrans_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTrans.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Pressing Enter in the ID box acts like the Load button.
            btnLoadTrans.PerformClick()
        End If
    End Sub

End Class
