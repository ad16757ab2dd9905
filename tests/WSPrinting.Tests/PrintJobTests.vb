' The job "print one job file" of WSPrinting: with Start pressed, a prodlbl file in the print folder
' is read, its label is printed on the cups-pdf queue (004_WSPrinting/start-printer.sh) and the file
' moves to Processed.
Public Class PrintJobTests
    <Fact>
    Public Sub Start_PrintsJobFileLabelAndMovesFileToProcessed()
        Dim script As New ProcessStartInfo("bash", Path.Combine(RepoRoot(), "004_WSPrinting", "start-printer.sh")) With {.UseShellExecute = False}
        Using p = Process.Start(script)
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim pdfFolder = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        Dim pdfsBefore = If(Directory.Exists(pdfFolder), Directory.GetFiles(pdfFolder, "*.pdf").Length, 0)
        Dim printFolder = MakeCompany()
        File.WriteAllText(Path.Combine(printFolder, "prodlbl.txt"), "prodlbl^" & printFolder & "^P100^Brake pad^9300601234561^A1^12.50^1" & vbCrLf)

        Dim failure As Exception = Nothing
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(s, e) failure = e.Exception
        AddHandler Application.ThreadException, onError
        Try
            Using f As New Global.WSPrinting.Form1
                f.Show()
                Find(f, "txtPrintFolder").Text = printFolder
                CType(Find(f, "cboProdLab"), ComboBox).SelectedItem = "PDF"
                CType(Find(f, "btnStart"), Button).PerformClick()
                Dim deadline = Now.AddSeconds(60)
                While failure Is Nothing AndAlso File.Exists(Path.Combine(printFolder, "prodlbl.txt")) AndAlso Now < deadline
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                End While
                CType(Find(f, "btnStop"), Button).PerformClick()
            End Using
        Finally
            RemoveHandler Application.ThreadException, onError
        End Try

        Assert.Null(failure)
        Assert.True(File.Exists(Path.Combine(printFolder, "Processed", "prodlbl.txt")))
        Assert.False(File.Exists(Path.Combine(printFolder, "prodlbl.txt")))
        ' cups-pdf writes each printed job as a PDF in its Out folder
        Dim pdfDeadline = Now.AddSeconds(30)
        While (Not Directory.Exists(pdfFolder) OrElse Directory.GetFiles(pdfFolder, "*.pdf").Length = pdfsBefore) AndAlso Now < pdfDeadline
            Threading.Thread.Sleep(200)
        End While
        Assert.True(Directory.GetFiles(pdfFolder, "*.pdf").Length > pdfsBefore)
    End Sub

    Private Shared Function Find(f As Form, name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function
End Class
