' Stand-in for the COM object "WScript.Network" (Windows Script Host): only SetDefaultPrinter, which
' WSPrinting's Form1 calls through CreateObject. It sets this machine's default printer in CUPS.
' Mono's CreateObject finds the class by its ProgId among the .dll/.exe files in the program's folder.

<ComVisible(True), ProgId("WScript.Network")>
Public Class Network

    Public Sub SetDefaultPrinter(ByVal printerName As String)
        Dim info As New ProcessStartInfo("lpoptions", "-d """ & printerName & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            Dim err As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("Cannot set default printer '" & printerName & "': " & err.Trim())
        End Using
        ' Mono keeps the default printer it read at first use; listing the printers reads it again,
        ' so a PrintDocument made after this call prints on the new default.
        Dim reload As Object = Drawing.Printing.PrinterSettings.InstalledPrinters
    End Sub

End Class
