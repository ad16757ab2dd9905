' Test helper: makes a company folder from data/*.sql the way the README does, and fills it with rows.
Imports System.IO

Public Module TestData
    Public Function RepoRoot() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While d IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(d, "data"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    ''' <summary>A new folder holding &lt;name&gt;.Mdb made from data/&lt;name&gt;.sql for each name.</summary>
    Public Function MakeCompany(ParamArray names() As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "pbstest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(dir)
        For Each n In names
            RunSqlite(Path.Combine(dir, n & ".Mdb"), File.ReadAllText(Path.Combine(RepoRoot(), "data", n & ".sql")))
        Next
        Return dir
    End Function

    ''' <summary>Runs SQL on a file with the sqlite3 shell, as a user filling a company folder would.</summary>
    Public Sub RunSqlite(dbFile As String, sql As String)
        Dim psi As New ProcessStartInfo("sqlite3", "-bail """ & dbFile & """") With {.RedirectStandardInput = True, .RedirectStandardError = True, .UseShellExecute = False}
        Using p = Process.Start(psi)
            p.StandardInput.Write(sql)
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("sqlite3: " & err)
        End Using
    End Sub
End Module
