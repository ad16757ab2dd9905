' Test helper: qualenia's main window as the program runs it. The running window is the default
' instance of form qualenia (share.vb, ViewOrders and PrintOrders read that instance), so each test
' takes a new default instance, logs it in to its company folder and presses buttons on it, answering
' the message boxes Yes as a user would.
Imports System.IO
Imports System.Reflection

' The tests share the one default instance, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module MainWindow
    ''' <summary>A company folder with the settings rows and two products, its PBS.MDB named as the login wants it.</summary>
    Public Function MakeShop() As String
        Dim dir = MakeCompany("PBS", "PBO", "PBSPost", "Online")
        RunSqlite(Path.Combine(dir, "PBS.Mdb"),
            "INSERT INTO Info (Name, PbsDate, InvoiceNo, PackSlipNo) VALUES ('Harbour Spares', '" & Format(Today, "yyyy-MM-dd") & " 00:00:00', 1000, 200);
            INSERT INTO PBSInfo (GSTIncPrice, POSFreightIncGST, TaxRateG) VALUES (0, 0, 10);
            INSERT INTO BusInfo (Activated999) VALUES (0); INSERT INTO GLInfo (SalesCtrl) VALUES ('1-1100');
            INSERT INTO Product (Part, Descr, GrpCode, InStkQty, Price1, CurrCost, AveCost, Weight, Active, TaxCode) VALUES
              ('BP100', 'Brake pad', 'BRK', 150, 49.5, 20, 20, 1.5, -1, 'G'), ('OLD1', 'Old part', 'BRK', 5, 1, 1, 1, 0, 0, 'G');")
        File.Move(Path.Combine(dir, "PBS.Mdb"), Path.Combine(dir, "PBS.MDB"))
        Return dir
    End Function

    ''' <summary>
    ''' A new default instance of the main window, shown and logged in to the folder, with the export
    ''' folders and the order import folder (Orders) inside it.
    ''' </summary>
    Public Function OpenMainWindow(folder As String) As Form
        Dim forms = GetType(Global.qualenia.qualenia).Assembly.GetType("qualenia.My.MyProject").
            GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim instance = forms.GetType().GetProperty("qualenia")
        instance.SetValue(forms, Nothing)
        Dim f As Form = instance.GetValue(forms)
        f.Show()
        Find(f, "txtLoginLcn").Text = folder
        Find(f, "txtProdExportLocation").Text = Path.Combine(folder, "Product")
        Find(f, "txtCustExportLocation").Text = Path.Combine(folder, "Customer")
        Find(f, "txtOrderImportLocation").Text = Path.Combine(folder, "Orders")
        Press(f, "btnLogin")
        Return f
    End Function

    Public Function Find(f As Form, name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    Public Sub Check(f As Form, name As String, value As Boolean)
        Dim c = Find(f, name)
        If TypeOf c Is RadioButton Then CType(c, RadioButton).Checked = value Else CType(c, CheckBox).Checked = value
    End Sub

    ''' <summary>Clicks the button; each message box it shows is answered Yes, or OK.</summary>
    Public Sub Press(f As Form, name As String)
        Dim answered As New HashSet(Of Form)
        Using boxes As New Timer With {.Interval = 100}
            AddHandler boxes.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot f AndAlso o.Visible AndAlso Not answered.Contains(o)).ToList()
                        Dim yes = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes" OrElse b.Text.Replace("&", "") = "OK")
                        If yes IsNot Nothing Then
                            answered.Add(box)
                            box.BeginInvoke(New Action(AddressOf yes.PerformClick))
                        End If
                    Next
                End Sub
            boxes.Start()
            CType(Find(f, name), Button).PerformClick()
        End Using
    End Sub

    ''' <summary>Rows of a query on a company file, read by the program's own PeachDB.</summary>
    Public Function Rows(dbFile As String, sql As String) As DataRowCollection
        Return New PeachDBServer.PeachDB().GetDS(sql, dbFile, "t").Tables(0).Rows
    End Function
End Module
