' Coordinates access to a database folder through a lock file named Lock.PBS kept inside it. The
' file holds a single line in the form status_reason_start_finish. lockDatabase asks getLockStatus
' whether the requested mode conflicts with the current lock and writes a new lock only when it
' does not. unlockDatabase removes the file. Each public function returns "Success" or the error
' message prefixed with "!", so callers test the first character instead of catching exceptions.
Imports DAO

Partial Public Module DataAccess
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Private ReadOnly lockFileLock As New Object
    Public Function lockDatabase(ByVal DBLocation As String, ByVal lockStatus As String, ByVal lockReason As String, ByVal lockSeconds As Integer) As String
        Dim DB As New DAO.DBEngine

        Try
            ' A relative path is resolved against the application base folder, so "./Data/Db"
            ' becomes the base folder followed by "Data\Db".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            Dim lockMode As String
            ' Any status other than "LOCKREAD" is checked as a WRITE request.
            If lockStatus = "LOCKREAD" Then : lockMode = "READ"
            Else : lockMode = "WRITE"
            End If

            ' The check and the write are one step, so two requests cannot both take the lock.
            SyncLock lockFileLock
            'Check to see if lock is possible
            Dim lockStat As String = getLockStatus(DBLocation, lockMode)
            ' getLockStatus reports conflicts as "!" strings, so that text is rethrown here to
            ' reach the shared error return.
            If Mid(lockStat, 1, 1) = "!" Then Throw New Exception(lockStat)

            'Lock database for writing
            Using aFs As System.IO.FileStream = New System.IO.FileStream(DBLocation & "\Lock.PBS", IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                Dim sw As New System.IO.StreamWriter(aFs)
                Dim lockStart As String, lockFinish As String, stringOut As String
                lockStart = Date.Now.ToString("dd/MMM/yyyy HH:mm:ss")
                ' The finish time is the current time plus lockSeconds, written in the same format
                ' as the start time so that getLockStatus can read both back as dates.
                lockFinish = DateAdd(DateInterval.Second, lockSeconds, Now).ToString("dd/MMM/yyyy HH:mm:ss")

                ' The fields are joined with underscores, and getLockStatus splits them back in
                ' this same order.
                stringOut = lockStatus & "_" & lockReason & "_" & lockStart & "_" & lockFinish
                sw.Write(stringOut)
                sw.Flush()
                sw.Close()
            End Using
            End SyncLock

            Return "Success"
        Catch ex As Exception
            Dim errMsg As String = "!" & ex.Message
            logError("Function:lockTransactions LockStatus=" & lockStatus, ex.Message)
            Return errMsg
        End Try
    End Function

    Public Function unlockDatabase(ByVal DBLocation As String) As String
        Dim DB As New DAO.DBEngine

        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            'un-Lock database for writing
            If System.IO.File.Exists(DBLocation & "\Lock.PBS") Then System.IO.File.Delete(DBLocation & "\Lock.PBS")

            Return "Success"
        Catch ex As Exception
            Dim errMsg As String = "!" & ex.Message
            logError("Function:UnLockDatabase DBlocation=" & DBLocation, ex.Message)
            Return errMsg
        End Try
    End Function

    Public Function getLockStatus(ByVal DBLocation As String, ByVal DBMode As String) As String
        Dim DB As New DAO.DBEngine
        Dim stringIn As String = ""
        Dim lockStatus As String = ""

        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            'Check to see if database is locked
            If System.IO.File.Exists(DBLocation & "\Lock.PBS") Then
                Using aFs As System.IO.FileStream = New System.IO.FileStream(DBLocation & "\Lock.PBS", IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Dim sr As New System.IO.StreamReader(aFs)
                    stringIn = sr.ReadLine
                    sr.Close()

                    'If string has a length then is locked check it
                    If Len(stringIn) > 0 Then
                        ' A line with fewer than four fields is treated as unlocked and falls
                        ' through to "Success".
                        If stringIn.Split("_"c).Length > 3 Then

                            'Check to see the mode requested and the mode of the lock
                            lockStatus = UCase(stringIn.Split("_"c)(0)) 'LockRead LockWrite
                            ' A LOCKREAD lock blocks every mode, while a LOCKWRITE lock blocks
                            ' only WRITE requests, so a READ request passes a LOCKWRITE lock.
                            If lockStatus = "LOCKREAD" Or (lockStatus = "LOCKWRITE" And DBMode = "WRITE") Then
                                Dim lockReason As String = stringIn.Split("_"c)(1)

                                'Check to make sure lock is not past its lock time
                                Dim lockStart As Date = stringIn.Split("_"c)(2)
                                Dim lockFinish As Date = stringIn.Split("_"c)(3)
                                ' DateDiff counts minute boundaries crossed. With a finish of
                                ' 10:00:30, a check at 10:01:05 gives 1 and the lock has expired,
                                ' while a check at 10:00:59 gives 0 and the lock still holds.
                                If DateDiff(DateInterval.Minute, lockFinish, Now) > 0 Then
                                    Try
                                        ' A failed delete of the expired file is ignored, and the
                                        ' caller is still told it may proceed.
                                        System.IO.File.Delete(DBLocation & "\Lock.PBS")
                                    Catch ex As Exception
                                    End Try
                                    Return "Success"
                                Else
                                    ' The lock reason and its time window are put into the
                                    ' message, so the caller can show why the request was refused.
                                    Throw New Exception("Server Lock: " & lockReason & vbCrLf & "Lock Start:" & lockStart & " Finish:" & lockFinish & vbCrLf & "Please wait until process is finished or lock time has exipired and try again...")
                                End If

                            End If
                        End If
                    End If
                End Using
            End If
            Return "Success"
        Catch ex As Exception
            Dim errMsg As String = "!" & ex.Message
            logError("Function:lockDatabase LockStatus=" & stringIn, ex.Message)
            Return errMsg
        End Try
    End Function


End Module
