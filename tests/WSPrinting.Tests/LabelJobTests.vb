' WSPrinting's label jobs run in this process on the main form: the transaction labels job writes the job file for a posted invoice's parts,
' reading them from the DraleRex RPC page at the ServerIP setting; the print job prints a job file, the barcode kind following
' the barcode's length. Both change the current folder, so they share one class and run one after the other.
Imports System.Drawing.Imaging
Imports System.Reflection
Imports ZXing

Public Class LabelJobTests
    <Fact>
    Public Sub TransLabels_PostedInvoice_WritesALabelLinePerUnit()
        Dim dir = MakeTradingCompany()
        RunSqlite(Path.Combine(dir, "PBS.Mdb"), "UPDATE Product SET BarCode = '9300601234561', Location = 'A1' WHERE Part = 'P1';")
        Assert.Equal("IE1001", New DraleRex.DraleRex().UpdateTransactionDX(InvoiceDX("P1", 3, 9), "IE", dir))
        Dim lcn = dir.Replace("/", "\")
        Dim printFolder = MakeCompany()

        ServeDraleRexPage(1, Sub(serverIP)
                                 Dim f As New Global.WSPrinting.Form1
                                 Ctl(Of TextBox)(f, "txtDBLcn").Text = lcn
                                 Ctl(Of TextBox)(f, "txtServerIP").Text = serverIP
                                 Ctl(Of TextBox)(f, "txtPrintFolder").Text = printFolder
                                 Ctl(Of TextBox)(f, "txtTrans").Text = "1001"
                                 Ctl(Of RadioButton)(f, "radInvoice").Checked = True
                                 Ctl(Of RadioButton)(f, "radQtyLab").Checked = True
                                 ' "Print Labels for 1 Products?" is answered Yes
                                 Dim answer As New Timer With {.Interval = 200}
                                 AddHandler answer.Tick, Sub()
                                                             For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(w) w IsNot f).ToList()
                                                                 box.DialogResult = DialogResult.Yes
                                                             Next
                                                         End Sub
                                 answer.Start()
                                 GetType(Global.WSPrinting.Form1).GetMethod("btnLoadTrans_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
                                 answer.Stop()
                             End Sub)

        Dim line = "prodlbl^" & lcn & "^P1^Brake pad^9300601234561^A1^9.00^1"
        Assert.Equal({line, line, line}, File.ReadAllLines(Directory.GetFiles(printFolder, "prodlbl-*.txt").Single()))
    End Sub

    <Fact>
    Public Sub PrintJob_BarcodeKindFollowsLength()
        Using script = Process.Start(New ProcessStartInfo("bash", Path.Combine(RepoRoot(), "004_WSPrinting", "start-printer.sh")) With {.UseShellExecute = False})
            script.WaitForExit()
        End Using
        Dim printFolder = MakeCompany()
        Directory.CreateDirectory(Path.Combine(printFolder, "Processed"))
        Dim f As New Global.WSPrinting.Form1
        Ctl(Of TextBox)(f, "txtPrintFolder").Text = printFolder
        ' The layout is looked for and read beside the running executable (here the test host).
        Dim host = Application.StartupPath & "/"
        Directory.SetCurrentDirectory(host)
        Dim layout = New Uri(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pdaLabel.rdl"))
        Ctl(Of TextBox)(f, "txtProdLab").Text = Uri.UnescapeDataString(New Uri(host).MakeRelativeUri(layout).ToString())
        For Each kind In {("96385074", BarcodeFormat.EAN_8), ("9300601234561", BarcodeFormat.EAN_13), ("930060123456", BarcodeFormat.CODE_39)}
            File.WriteAllText(Path.Combine(printFolder, "job.txt"), "prodlbl^x^P1^Brake pad^" & kind.Item1 & "^A1^9.00")
            f.readFile("job.txt")
            ' the label page just printed, drawn again
            Dim pages = CType(GetType(Global.WSPrinting.Form1).GetField("m_streams", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), IList(Of Stream))
            pages(0).Position = 0
            Using label As New Metafile(pages(0)), bmp As New Bitmap(800, 480)
                Using g = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.DrawImage(label, 0, 0, 800, 480)
                End Using
                Dim read = New MultiFormatReader().decode(New BinaryBitmap(New Common.HybridBinarizer(New BitmapLuminanceSource(bmp))))
                Assert.Equal(kind.Item2, read.BarcodeFormat)
                Assert.Equal(kind.Item1, read.Text)
            End Using
        Next
    End Sub

    Private Shared Function Ctl(Of T As Control)(f As Form, name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function
End Class
