' Shows the text of the order file selected in ListBox1, read from the order import folder. Typing
' in the search box jumps to the first matching entry. Delete confirms with the user, passes the
' file path and "#4" to qualenia.fileOrderAway, and then rebuilds the list from the folder's
' current files. After the rebuild it reselects the item at the old position. The orderPath field
' is fixed when the form is created, but delete reads the location box again each time.
Imports System.IO

Public Class ViewOrders
    ''' <summary>
    ''' The initializer runs once when the form instance is created, so later edits to the location
    ''' box do not change this path.
    ''' </summary>
    Private orderPath As String = Trim(qualenia.txtOrderImportLocation.Text)


    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged

        If File.Exists(orderPath & "\" & ListBox1.SelectedItem) Then
            ' FileShare.ReadWrite lets the file open even while another process holds it open for
            ' writing.
            Dim FileStream As New FileStream(orderPath & "\" & ListBox1.SelectedItem, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sr As New StreamReader(FileStream)
            txtViewOrder.Text = sr.ReadToEnd
            sr.Close()
        End If

    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        ' FindString matches a case-insensitive prefix and returns -1 when nothing matches, which
        ' clears the selection.
        ListBox1.SelectedIndex = ListBox1.FindString(txtSearch.Text)
    End Sub


    Private Sub btnDeleteSelected_Click(sender As Object, e As EventArgs) Handles btnDeleteSelected.Click
        Try
            If ListBox1.SelectedItem <> "" Then
                If MsgBox("Delete Order: " & ListBox1.SelectedItem & "  ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Dim selectedIndex As Integer = 0
                    ' The index is saved before the list is cleared, so the selection can return
                    ' to the same position afterwards.
                    selectedIndex = ListBox1.SelectedIndex
                    qualenia.fileOrderAway(Trim(qualenia.txtOrderImportLocation.Text) & "\" & ListBox1.SelectedItem, "#4")
                    Dim fileName As String = ""
                    Dim ordercount As Integer = 0
                    Dim files() As String = Directory.GetFiles(Trim(qualenia.txtOrderImportLocation.Text))
                    lblFileCount.Text = "Total Orders: " & files.Length
                    Application.DoEvents() 'refresh lbl.text
                    ListBox1.Items.Clear()
                    For Each spath As String In files
                        fileName = Path.GetFileName(spath)
                        ListBox1.Items.Add(fileName)
                    Next
                    txtViewOrder.Clear()

                    ' If 5 items were listed and index 4 was deleted, 4 remain, so index 3 is
                    ' selected. Otherwise the item that moved up into the old slot is selected.
                    If ListBox1.Items.Count = selectedIndex Then
                        ListBox1.SelectedIndex = selectedIndex - 1
                    Else
                        ListBox1.SelectedIndex = selectedIndex
                    End If

                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try

    End Sub

    Private Sub btnAnalyse_Click(sender As Object, e As EventArgs) Handles btnAnalyse.Click


    End Sub
End Class
