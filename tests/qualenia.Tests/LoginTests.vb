' The login job on qualenia's main form: a company folder shows its business name and opens the
' tabs; a folder without PBS.MDB leaves the login panel up.
Public Class LoginTests
    <Fact>
    Public Sub Login_ShowsBusinessNameAndOpensTabs()
        Dim dir = MakeCompany("PBS")
        RunSqlite(IO.Path.Combine(dir, "PBS.Mdb"), "INSERT INTO Info (Name) VALUES ('Harbour Spares');
            INSERT INTO PBSInfo (GSTIncPrice, POSFreightIncGST, TaxRateG) VALUES (-1, 0, 10);
            INSERT INTO BusInfo (Activated999) VALUES (0); INSERT INTO GLInfo (SalesCtrl) VALUES ('1-1100');")
        ' The login looks for PBS.MDB (qualenia.LoginAndSettings.vb:21), and Linux file names keep their case.
        IO.File.Move(IO.Path.Combine(dir, "PBS.Mdb"), IO.Path.Combine(dir, "PBS.MDB"))
        Using f As New Global.qualenia.qualenia
            f.Show()
            LogIn(f, dir)
            Assert.Equal("Harbour Spares", Find(f, "txtBusinessName").Text)
            Assert.True(Find(f, "TabControl1").Enabled)
            Assert.False(Find(f, "pnlLoginBox").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Login_FolderWithoutCompanyKeepsLoginPanel()
        Dim dir = MakeCompany()
        Using f As New Global.qualenia.qualenia
            f.Show()
            LogIn(f, dir)
            Assert.True(Find(f, "pnlLoginBox").Visible)
            Assert.False(Find(f, "TabControl1").Enabled)
        End Using
    End Sub

    Private Shared Function Find(f As Form, name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ' Types the folder and presses Login; message boxes the login shows are closed as a user would.
    Private Shared Sub LogIn(f As Form, folder As String)
        Find(f, "txtLoginLcn").Text = folder
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot f).ToList()
                                            other.Close()
                                        Next
                                    End Sub
            closer.Start()
            CType(Find(f, "btnLogin"), Button).PerformClick()
        End Using
    End Sub
End Class
