Imports DraleRex
Imports PeachDBServer
Imports System.IO

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    Public Sub SplitEbayOrderFile()

        Try

            Dim ordFullFilePath As String
            Dim ordImportFile As Integer
            Dim ordOriginalFileName As String
            Dim ordMergedString As String = ""
            Dim ordFields() As String
            Dim ordRowCount As Integer
            Dim ordDR As DataRow
            Dim ordCharPos As Integer
            Dim dtRows As Integer
            '------------------------------------------------
            Dim strSourceFolder As String = Trim(txtOrderImportLocation.Text & "\Original")
            '------------------------------------------------
            checkExportDirectories(strSourceFolder)
            '------------------------------------------------
            Dim ordFiles() As String = System.IO.Directory.GetFiles(Trim(txtOrderImportLocation.Text))
            If ordFiles.Length = 0 Then Exit Sub
            '------------------------------------------------
            txtOrderStatus.Clear()
            txtOrderStatus.AppendText("########### Start Conversion Process - " & Now.ToLongTimeString + vbNewLine)
            lblFileCount.Text = "Checking files for conversion: " & ordFiles.Length & " Files"
            txtOrderStatus.AppendText(">>> " & lblFileCount.Text + vbNewLine)
            txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" & vbNewLine)
            ' DoEvents lets the status box repaint during the long loop.
            Application.DoEvents()

            ordImportFile = 0
            ' GetFiles lists only the top folder, so the Original subfolder is not scanned again.
            For Each ordFullFilePath In ordFiles
                ordOriginalFileName = Path.GetFileName(ordFullFilePath)
                ' any file that starts with prefix should be the ebay import file
                If LCase(Mid(ordOriginalFileName, 1, 22)) = "fileexchange_response_" Then
                    ' Found one
                    txtOrderStatus.AppendText("# Converting: " & ordOriginalFileName + vbNewLine)
                    Application.DoEvents()

                    Dim ordSFNTemp() As String = ordOriginalFileName.Split("_")
                    ' The third underscore-separated part names the output files, so
                    ' FileExchange_Response_123.csv gives 123. The ".csv" replace is
                    ' case-sensitive.
                    Dim ordStatusFileName As String = xtrim(ordSFNTemp(2).Replace(".csv", ""))

                    ' open it 
                    Dim ordOrigOrderFile As New FileStream(ordFullFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim ordImportOrderFile As New StreamReader(ordOrigOrderFile)
                    '------------------------------------------------------------
                    Dim ordAllDataLines As New List(Of String)
                    '------------------------------------------------------------
                    ' split each line into seperate lines id list
                    Do While ordImportOrderFile.Peek >= 0
                        ' Lines are upper-cased on read, so all output is upper case.
                        ordAllDataLines.Add(UCase(ordImportOrderFile.ReadLine()))
                    Loop

                    ' Closing the reader also closes the file stream, and that must happen before
                    ' the file is moved away.
                    ordImportOrderFile.Close()

                    '------------------------------------------------------------
                    Dim ordDT As New DataTable
                    ordDT = CreateMultiEBAYOrdersDT()
                    '------------------------------------------------------------

                    Dim ordLineToParse As String = ""

                    Dim ordquotecommaquote As String = ","","
                    Dim ordquotecommameetquote As String = ""","""
                    Dim ordquotecommaqu As String = ""","
                    Dim ordquotecommameetqu As String = ","""
                    Dim ordqucommaspace As String = ", "
                    Dim ordsqcommaspace As String = " ,"
                    Dim ordqucomma As String = ","


                    ' process each line and add to the dt
                    For ordRowCount = 0 To ordAllDataLines.Count - 1

                        ordLineToParse = UCase(ordAllDataLines.Item(ordRowCount))
                        '------------------------------------------------------------
                        ordCharPos = 1
                        Dim ordQuotePos As New List(Of String)

                        ' Character positions are counted from 1 so they can be passed straight to
                        ' Mid.
                        For Each ordChar As Char In ordLineToParse
                            If ordChar = Chr(34) Then
                                ordQuotePos.Add(ordCharPos)
                            End If
                            ordCharPos += 1
                        Next

                        '------------------------------------------------------------

                        Dim lineSeg As String = ""
                        Dim lineRebuilt As String = ""

                        Dim lineChangeCount As Integer = 0

                        If ordQuotePos.Count > 0 Then

                            ' Text before the first quote is kept as it is.
                            lineRebuilt = Mid(ordLineToParse, 1, ordQuotePos.Item(0) - 1)

                            For lineChangeCount = 0 To ordQuotePos.Count - 2

                                ' The span from one quote to the next, quotes included, loses its
                                ' commas so a quoted value is not split. For A,"B,C",D the quotes
                                ' sit at 3 and 7, so Mid(3, 5) gives "B,C" which becomes "B C",
                                ' and the line becomes A,B C,D.
                                lineSeg = Mid(ordLineToParse, ordQuotePos.Item(lineChangeCount), ordQuotePos.Item(lineChangeCount + 1) - ordQuotePos.Item(lineChangeCount) + 1)
                                lineSeg = lineSeg.Replace(",", " ").Replace(Chr(34), "")

                                lineRebuilt &= lineSeg

                                If lineChangeCount = ordQuotePos.Count - 2 Then
                                    lineRebuilt &= Mid(ordLineToParse, ordQuotePos.Item(lineChangeCount + 1) + 1)
                                Else
                                    lineRebuilt &= Mid(ordLineToParse, ordQuotePos.Item(lineChangeCount + 1) + 1, ordQuotePos.Item(lineChangeCount + 2) - ordQuotePos.Item(lineChangeCount + 1) - 1)

                                End If
                                lineChangeCount += 1


                            Next
                            ordLineToParse = lineRebuilt

                        End If
                        ' Any tilde in the data becomes a space first, because "~" is used below
                        ' as a temporary marker for comma-space; a real tilde would otherwise come
                        ' out as ", ".
                        ordLineToParse = ordLineToParse.Replace("~", " ")

                        ' Quote and comma combinations become the pipe delimiter; the longer
                        ' patterns must go before the bare comma so no stray quotes are left stuck
                        ' to values.
                        ordLineToParse = ordLineToParse.Replace(ordquotecommaquote, Chr(124))
                        ordLineToParse = ordLineToParse.Replace(ordquotecommameetquote, Chr(124))
                        ordLineToParse = ordLineToParse.Replace(ordquotecommaqu, Chr(124))
                        ordLineToParse = ordLineToParse.Replace(ordquotecommameetqu, Chr(124))
                        ' Comma-space and space-comma are parked as "~" before bare commas turn
                        ' into pipes, so they stay inside a value as ", " rather than splitting
                        ' it; this must run before the bare-comma replace.
                        ordLineToParse = ordLineToParse.Replace(ordqucommaspace, Chr(126))
                        ordLineToParse = ordLineToParse.Replace(ordsqcommaspace, Chr(126))
                        ordLineToParse = ordLineToParse.Replace(ordqucomma, Chr(124))
                        ordLineToParse = ordLineToParse.Replace(Chr(126), ", ")
                        ordLineToParse = ordLineToParse.Replace(Chr(34), "")
                        '------------------------------------------------------------

                        If ordLineToParse > Nothing Then
                            ordFields = ordLineToParse.Split(Chr(124))
                            ordDR = ordDT.NewRow
                            dtRows = 0
                            For dtRows = 0 To ordFields.Length - 1
                                ' Fields beyond the table's columns are dropped, and missing
                                ' fields keep the row's defaults.
                                If dtRows < ordDR.ItemArray.Length Then
                                    ordDR(dtRows) = xtrim(ordFields(dtRows))
                                End If
                            Next
                            ordDT.Rows.Add(ordDR)
                        End If

                    Next

                    '----------------------------------------------------------------------------
                    Dim ordLoop As Integer = 1
                    ' Starts at 1 so the header row is not prefixed; order 12345 becomes EB12345.
                    For ordLoop = 1 To ordDT.Rows.Count - 1
                        ordDT.Rows(ordLoop).Item(0) = "EB" & ordDT.Rows(ordLoop).Item(0)
                    Next

                    DataGridView1.DataSource = ordDT

                    Dim ordCurrentOrderNum As String = ""
                    For ordRowCount = 1 To ordDT.Rows.Count - 1
                        ordDR = ordDT.Rows.Item(ordRowCount)
                        ' Shared details are copied only from the row directly above, so lines of
                        ' one order must be adjacent; a run of lines picks them up in turn.
                        ' Columns 11 to 16 and 23 keep each line's own values.
                        If ordCurrentOrderNum = xtrim(ordDR.Item(0)) Then
                            Dim ordPrevRows As DataRow = ordDT.Rows.Item(ordRowCount - 1)
                            ' Note there is zero column cash column in original file so not all col# are found
                            ordDR.Item(1) = xtrim(ordPrevRows.Item(1))
                            ordDR.Item(2) = xtrim(ordPrevRows.Item(2))
                            ordDR.Item(3) = xtrim(ordPrevRows.Item(3))
                            ordDR.Item(4) = xtrim(ordPrevRows.Item(4))
                            ordDR.Item(5) = xtrim(ordPrevRows.Item(5))
                            ordDR.Item(6) = xtrim(ordPrevRows.Item(6))
                            ordDR.Item(7) = xtrim(ordPrevRows.Item(7))
                            ordDR.Item(8) = xtrim(ordPrevRows.Item(8))
                            ordDR.Item(9) = xtrim(ordPrevRows.Item(9))
                            ordDR.Item(10) = xtrim(ordPrevRows.Item(10))
                            ordDR.Item(17) = xtrim(ordPrevRows.Item(17))
                            ordDR.Item(18) = xtrim(ordPrevRows.Item(18))
                            ordDR.Item(19) = xtrim(ordPrevRows.Item(19))
                            ordDR.Item(20) = xtrim(ordPrevRows.Item(20))
                            ordDR.Item(21) = xtrim(ordPrevRows.Item(21))
                            ordDR.Item(22) = xtrim(ordPrevRows.Item(22))
                            ordDR.Item(24) = xtrim(ordPrevRows.Item(24))
                            ordDR.Item(25) = xtrim(ordPrevRows.Item(25))
                            ordDR.Item(26) = xtrim(ordPrevRows.Item(26))
                            ordDR.Item(27) = xtrim(ordPrevRows.Item(27))


                            Dim tempOrd As String = convDataRowToString(ordDR, Chr(124))
                            tempOrd = tempOrd


                        End If
                        ordCurrentOrderNum = xtrim(ordDR.Item(0))
                    Next
                    ' rewrite ordDR as a string that can be written by stream writer
                    '--------------------------------------------
                    ' get unique order #
                    ordCurrentOrderNum = ""

                    Dim ordOrderFileString As String = ""

                    For ordRowCount = 1 To ordDT.Rows.Count - 1
                        ordDR = ordDT.Rows.Item(ordRowCount)


                        ' Every output file starts with row 0 of the table as its header line.
                        If xtrim(ordOrderFileString) = "" Then
                            ordOrderFileString = convDataRowToString(ordDT.Rows(0), Chr(124)) + vbNewLine
                        End If

                        ' An empty current order only happens on the first data row; after a file
                        ' is written the current order is already set to the new row.
                        If ordCurrentOrderNum = xtrim(ordDR.Item(0)) Or ordCurrentOrderNum = "" Then

                            ordOrderFileString &= convDataRowToString(ordDR, Chr(124)) & vbCrLf

                            ordCurrentOrderNum = xtrim(ordDR.Item(0))
                        Else

                            '--------------------------------------------
                            Dim ordNewOrderFile As New FileStream(xtrim(txtOrderImportLocation.Text) & "\eBay_" & ordStatusFileName & "_" & ordCurrentOrderNum & ".csv", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim ordFileWriter As New StreamWriter(ordNewOrderFile)
                            ' WriteLine adds one more line break after the buffer's trailing CRLF,
                            ' so each file ends with a blank line.
                            ordFileWriter.WriteLine(ordOrderFileString)
                            ordFileWriter.Close()
                            '-----------------------------------------------------------------
                            txtOrderStatus.AppendText(">>> Created: eBay_" & ordStatusFileName & "_" & ordCurrentOrderNum & ".csv" + vbNewLine)
                            Application.DoEvents()

                            ordOrderFileString = ""
                            ' Stepping back one row makes the row that started a new order run
                            ' again, so it opens the next file with the header instead of being
                            ' lost.
                            ordRowCount -= 1
                        End If

                        ' The last row flushes whatever is buffered, since no later order change
                        ' would write it.
                        If ordRowCount = ordDT.Rows.Count - 1 Then

                            Dim ordNewOrderFile As New FileStream(xtrim(txtOrderImportLocation.Text) & "\eBay_" & ordStatusFileName & "_" & ordCurrentOrderNum & ".csv", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                            Dim ordFileWriter As New StreamWriter(ordNewOrderFile)
                            ordFileWriter.WriteLine(ordOrderFileString)
                            ordFileWriter.Close()

                            '-----------------------------------------------------------------
                            txtOrderStatus.AppendText(">>> Created: eBay_" & ordStatusFileName & "_" & ordCurrentOrderNum & ".csv" + vbNewLine)
                            Application.DoEvents()

                        End If

                        ordCurrentOrderNum = xtrim(ordDR.Item(0))

                    Next

                    ' The source file is moved only after all of its order files have been
                    ' written.
                    fileOrderAway(ordFullFilePath, "#E")

                    '-----------------------------------------------------------------
                    txtOrderStatus.AppendText("---------------------------------------------------------------------------------------------" + vbNewLine)
                    Application.DoEvents()
                End If

            Next

        Catch ex As Exception
            ' Any error stops the remaining files, while files already split stay moved and their
            ' outputs stay written.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Every value is followed by the delimiter, so A and B give "A|B|" with a trailing pipe.
    ''' </summary>
    Public Function convDataRowToString(dr As DataRow, delim As String) As String
        Dim temp As String = ""
        Dim cnt As Integer = 0
        For cnt = 0 To dr.Table.Columns.Count - 1
            temp &= xtrim(dr.Item(cnt)) & delim
        Next
        Return temp
    End Function


End Class
