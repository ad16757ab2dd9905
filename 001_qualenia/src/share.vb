''' <summary>
''' Holds shared database paths. establishDBConnection builds the Pbs.mdb and Pbo.mdb paths from the
''' location box, and until it runs all three strings stay empty.
''' </summary>
Module share


    Public pdb As New PeachDBServer.PeachDB
    Public pbsDB As String = ""
    Public pboDB As String = ""

    Public pbsvbLcn As String = ""

    Public Sub establishDBConnection()
        Try
            pbsDB = Trim(qualenia.txtDBLcn.Text) + "\Pbs.mdb"
            pboDB = Trim(qualenia.txtDBLcn.Text) + "\Pbo.mdb"
            pbsvbLcn = Trim(qualenia.txtDBLcn.Text)

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try

    End Sub

End Module
