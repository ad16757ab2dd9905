' The job "print one job file" of WSPrinting, run as a user runs it: the program is started from its
' folder (or another one) with wsprint.ini set to watch a print folder (Auto Print ticked starts
' watching, as Start does); a prodlbl file dropped there is read, its label is printed on the cups-pdf
' queue (004_WSPrinting/start-printer.sh) and the file moves to Processed, also after a job that fails.
Public Class PrintJobTests
    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    Public Sub WatchedFolder_JobFileIsPrintedAndMovedToProcessed(fromOtherFolder As Boolean, withBadJob As Boolean)
        Using script = Process.Start(New ProcessStartInfo("bash", Path.Combine(RepoRoot(), "004_WSPrinting", "start-printer.sh")) With {.UseShellExecute = False})
            script.WaitForExit()
            Assert.Equal(0, script.ExitCode)
        End Using
        Dim pdfFolder = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim pdfsBefore = If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf").Length, 0)
        Dim printFolder = MakeCompany()
        Dim programFolder = AppDomain.CurrentDomain.BaseDirectory
        ' printers, layout, Auto Print, timer seconds, print folder, ..., bar height (wsprint.ini lines 1-21)
        File.WriteAllLines(Path.Combine(programFolder, "wsprint.ini"), {"PDF", "PDF", "PDF", "PDF", "pdaLabel.rdl", "", "", "", "True", "1",
                           printFolder, "", "localhost", "0.25", "1", "True", "False", "", "", "30", "False"})
        ' a 13-character barcode prints as EAN13, which takes digits only: this job's line fails
        If withBadJob Then File.WriteAllText(Path.Combine(printFolder, "bad.txt"), "prodlbl^" & printFolder & "^P101^Brake pad^93006012345XX^A1^12.50^1" & vbLf)

        Using program = Process.Start(New ProcessStartInfo("mono", Path.Combine(programFolder, "WSPrinting.exe")) With {.UseShellExecute = False, .WorkingDirectory = If(fromOtherFolder, Path.GetTempPath(), programFolder)})
            Try
                Dim deadline = Now.AddSeconds(60)
                While File.Exists(Path.Combine(printFolder, "bad.txt")) AndAlso Not program.HasExited AndAlso Now < deadline
                    Threading.Thread.Sleep(200)
                End While
                File.WriteAllText(Path.Combine(printFolder, "prodlbl.txt"), "prodlbl^" & printFolder & "^P100^Brake pad^9300601234561^A1^12.50^1" & vbLf)
                While File.Exists(Path.Combine(printFolder, "prodlbl.txt")) AndAlso Not program.HasExited AndAlso Now < deadline
                    Threading.Thread.Sleep(200)
                End While
                Assert.True(File.Exists(Path.Combine(printFolder, "Processed", "prodlbl.txt")))
                Assert.False(File.Exists(Path.Combine(printFolder, "prodlbl.txt")))
                Assert.Equal(withBadJob, File.Exists(Path.Combine(printFolder, "Processed", "bad.txt")))
                ' cups-pdf writes each printed job as a PDF in its Out folder
                While (Not Directory.Exists(pdfFolder) OrElse Directory.GetFiles(pdfFolder, "*.pdf").Length = pdfsBefore) AndAlso Now < deadline
                    Threading.Thread.Sleep(200)
                End While
                Assert.True(Directory.GetFiles(pdfFolder, "*.pdf").Length > pdfsBefore)
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub
End Class
