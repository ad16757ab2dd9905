Option Strict Off
Imports System
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports DAO
Imports System.Data.SqlClient

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region " Get PDX Support Functions"
    ''' <summary>
    ''' Thin wrapper that calls GetPBSDataDX with fixed default arguments and passes its text result
    ''' straight back.
    ''' </summary>
    Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        GetPDX = GetPBSDataDX(SrchSQL, DBLocation, db, 0, False, "", "", False)
    End Function
#End Region
#Region " Update PDX Support Functions"
    ''' <summary>
    ''' The backend is chosen by SQLConnectionString: empty or all spaces selects the Access
    ''' routine, anything else selects the SQL routine. Any exception from either routine is turned
    ''' into text prefixed with "!".
    ''' </summary>
    Private Function UpdateProductPDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Try
            Dim myDx As String = ""
            If Trim(SQLConnectionString) = "" Then
                myDx = UpdatePBSDataDX(dx, dxTable, dbLocation, db, "", False)
            Else
                myDx = UpdatePBSDataSQLDX(dx, dxTable, dbLocation, db)
            End If
            Return myDx
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' This is the public counterpart with the same routing as UpdateProductPDX; keep the two in
    ''' step when the backend choice changes.
    ''' </summary>
    Function UpdatePDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Try
            Dim myDx As String = ""
            If Trim(SQLConnectionString) = "" Then
                myDx = UpdatePBSDataDX(dx, dxTable, dbLocation, db, "", False) 'use PBS Data back end; either CLp.mdb or PBS.mdb
            Else
                myDx = UpdatePBSDataSQLDX(dx, dxTable, dbLocation, db) 'use SQL Data back end (works with PBS.mdb)
            End If
            Return myDx
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
#End Region

#Region "Update PBS Field Support Functions"
    ''' <summary>
    ''' Opens pbs.mdb in the resolved folder and reads the first row of Info. With updateCounter
    ''' True it adds one to NextCust and saves before reading, so the caller receives the new value.
    ''' Example: a stored "41" becomes 42 and "42" is returned; with False, "41" is returned
    ''' unchanged. The process current directory and drive are changed and then restored on both the
    ''' success and the error path.
    ''' </summary>
    Public Function getNextCustCode(ByVal dbLocation As String, ByVal updateCounter As Boolean) As String
        Dim dbE As New DAO.DBEngine
        Dim rs As Recordset = Nothing
        Dim db As Database = Nothing
        Dim NextCust As String = ""

        ' The same path rules are used by every DAO method here. "." becomes the app base folder,
        ' and "./sub/x" becomes the base plus "sub\x". A bare name without a backslash gets a
        ' leading "\" if it has no dot, otherwise its dots become backslashes, so "data.live"
        ' gives "data\live". Empty falls back to the fixed default folder, and a trailing
        ' backslash is always ensured.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            ' Mid starting at 3 with length Len - 2 drops exactly the "./" prefix.
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb" 'set to absolute path
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\" 'make sure has backslash
        ' The current directory is saved before the change so it can be put back afterwards; the
        ' current directory is process-wide.
        Dim CurDir As String = FileSystem.CurDir()
        Try
            ' ChDir does not switch the current drive, so ChDrive follows whenever the path starts
            ' with a drive letter.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            ' The fourth argument is the DAO connect string that carries the database password.
            db = dbE.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
            rs = db.OpenRecordset("Info")
            ' Info is expected to hold at least one row; on an empty table MoveFirst throws and
            ' the caller gets the message prefixed with "!".
            rs.MoveFirst()
            If updateCounter = True Then
                If EditRec(rs) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)
                ' Appending "" turns a Null field into "", so Val gives 0 and an empty counter
                ' becomes 1.
                rs.Fields("NextCust").Value = (Val(rs.Fields("NextCust").Value & "") + 1)
                If UpdateRec(rs) = False Then Throw New Exception("Error-Edit Info - " & errorMessage)
            End If
            NextCust = Trim(rs.Fields("NextCust").Value & "")
            rs.Close()
            db.Close()
            ChDir(CurDir)
            If Mid(CurDir, 2, 1) = ":" Then ChDrive(Mid(CurDir, 1, 1))
            Return NextCust
        Catch ex As Exception
            ' On failure this closes whatever was opened and restores the directory before
            ' returning the error text.
            CloseDaoQuietly(rs, db, CurDir)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Upserts one record. The record is sought on index dxIndex for dxKey; a match is edited,
    ''' otherwise a new row is added with the key field set. dxField and dxValue are parallel lists
    ''' separated by "~~", and an empty value stores Null. Example: fields "Desc~~Price" with values
    ''' "Bolt~~" store Desc = "Bolt" and Price = Null. Returns "Success" or the error text prefixed
    ''' with "!".
    ''' </summary>
    Function UpdatePBSField(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dxKey As String, ByVal dxField As String, ByVal dxValue As String) As String
        Dim dbE As New DAO.DBEngine
        'for some reason the update of two fields function msxml4 is replatcing ampersands with hex 26, so need to fix here (used by OnlineScan)
        dxValue = dxValue.Replace("`", "<")
        ' Because of this mapping, a literal "^" or "`" can never be stored through this method.
        dxValue = dxValue.Replace("^", "&")
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb" 'set to absolute path
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\" 'make sure has backslash
        Dim CurDir As String = FileSystem.CurDir()
        Dim dbs As Database = Nothing
        Dim rs As Recordset = Nothing
        Try
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            dbs = dbE.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            rs = dbs.OpenRecordset(dxTable)
            ' Seek needs a table-type recordset and the name of an existing index. dxIndex is also
            ' used as a field name when adding a row, so the index must carry the same name as its
            ' key field.
            rs.Index = dxIndex
            rs.Seek("=", dxKey)
            If rs.NoMatch = False Then
                If EditRec(rs) = False Then Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage)
            Else
                If AddNewRec(rs) = False Then Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                rs.Fields(dxIndex).Value = dxKey 'added when adding to bring over search field
            End If
            ' Chr(149) is a single character, so the two-character "~~" separator can be split
            ' with a Char overload of Split.
            Dim sep As String = Chr(149)
            dxField = dxField.Replace("~~", sep)
            dxValue = dxValue.Replace("~~", sep)
            Dim f() As String = dxField.Split(CChar(sep))
            Dim v() As String = dxValue.Split(CChar(sep))
            ' The loop is driven by the field count. Fewer values than fields throws and is
            ' reported as "!" after cleanup, while extra values are ignored.
            For i As Integer = 0 To f.Length - 1
                If v(i) = "" Then
                    rs.Fields(f(i)).Value = DBNull.Value
                Else
                    rs.Fields(f(i)).Value = v(i)
                End If
            Next
            If UpdateRec(rs) = False Then Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
            rs.Close()
            dbs.Close()
            ChDir(CurDir)
            If Mid(CurDir, 2, 1) = ":" Then ChDrive(Mid(CurDir, 1, 1))
            Return Trim("Success")
        Catch ex As Exception
            CloseDaoQuietly(rs, dbs, CurDir)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same path rules and database open as UpdatePBSField. A seek match is deleted; a miss throws,
    ''' so the caller receives "!Error-Not found: table:index:key". Returns "Success" when the row
    ''' is removed.
    ''' </summary>
    Function DeletePBSField(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, ByVal dxIndex As String, ByVal dxKey As String) As String
        Dim dbE As New DAO.DBEngine
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Dim CurDir As String = FileSystem.CurDir()
        Dim dbs As Database = Nothing
        Dim rs As Recordset = Nothing
        Try
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            dbs = dbE.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            rs = dbs.OpenRecordset(dxTable)
            rs.Index = dxIndex
            rs.Seek("=", dxKey)
            If rs.NoMatch = False Then
                If DeleteRec(rs) = False Then Throw New Exception("Error-Deleting " & rs.Name & "-" & errorMessage)
            Else
                Throw New Exception("Error-Not found: " & rs.Name & ":" & dxIndex & ":" & dxKey)
            End If
            rs.Close()
            dbs.Close()
            ChDir(CurDir)
            If Mid(CurDir, 2, 1) = ":" Then ChDrive(Mid(CurDir, 1, 1))
            Return Trim("Success")
        Catch ex As Exception
            CloseDaoQuietly(rs, dbs, CurDir)
            Return "!" & ex.Message
        End Try
    End Function
#End Region
#Region "Get MyRpt Support Functions"
    ''' <summary>
    ''' Looks up the MyRpt row for this name and type and returns its RptColumns text. When no row
    ''' exists the result is "!Error-Not found: ..." followed by the recordset name.
    ''' </summary>
    Function GetMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal rptType As String) As String
        Dim dbE As New DAO.DBEngine
        Dim rs As Recordset = Nothing
        Dim dbs As Database = Nothing
        Dim rptColumns As String = ""

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb" 'set to absolute path
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\" 'make sure has backslash
        Dim CurDir As String = FileSystem.CurDir()
        Try
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            dbs = dbE.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            ' Doubling single quotes keeps names such as O'Brien inside the literal: it becomes
            ' 'O''Brien' in the SQL text.
            Dim sql As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            rs = dbs.OpenRecordset(sql)
            If rs.EOF = False Then
                rs.MoveFirst()
                rptColumns = rs.Fields("RptColumns").Value
            Else
                Throw New Exception("Error-Not found: " & rs.Name)
            End If
            rs.Close()
            dbs.Close()
            ChDir(CurDir)
            If Mid(CurDir, 2, 1) = ":" Then ChDrive(Mid(CurDir, 1, 1))
            Return rptColumns
        Catch ex As Exception
            CloseDaoQuietly(rs, dbs, CurDir)
            Return "!" & ex.Message
        End Try
    End Function

#End Region
#Region "Update MyRpt Support Functions"
    ''' <summary>
    ''' Upserts a MyRpt row keyed on name and type, always storing rptColumns. A non-empty
    ''' newRptName renames the row in the same update. Example: rptName "Stock" with newRptName
    ''' "Stock2" renames an existing row; if no row exists, it is created directly under "Stock2".
    ''' </summary>
    Function UpdateMyRpt(ByVal dbLocation As String, ByVal db As String, ByVal rptName As String, ByVal newRptName As String, ByVal rptType As String, ByVal rptColumns As String) As String
        Dim dbE As New DAO.DBEngine
        'for some reason the update of two fields function msxml4 is replatcing ampersands with hex 26, so need to fix here (used by OnlineScan)
        rptColumns = rptColumns.Replace("`", "<")
        rptColumns = rptColumns.Replace("^", "&")

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory()
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb" 'set to absolute path
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\" 'make sure has backslash
        Dim CurDir As String = FileSystem.CurDir()
        Dim dbs As Database = Nothing
        Dim rs As Recordset = Nothing
        Try
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            dbs = dbE.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            Dim sql As String = "Select * from MyRpt where RptName ='" & Replace(rptName, "'", "''") & "' and rptType = '" & Replace(rptType, "'", "''") & "'"
            rs = dbs.OpenRecordset(sql)
            ' Only zero versus non-zero matters here: any row found is edited, otherwise a new row
            ' is added with the key fields set.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                If EditRec(rs) = False Then Throw New Exception("Error-Edit " & rs.Name & "-" & errorMessage)
            Else
                If AddNewRec(rs) = False Then Throw New Exception("Error-AddNew " & rs.Name & "-" & errorMessage)
                rs.Fields("RptName").Value = rptName
                rs.Fields("RptType").Value = rptType
            End If
            rs.Fields("RptColumns").Value = rptColumns

            ' The rename is applied after the key fields are set, so a new row takes the new name.
            If newRptName > "" Then rs.Fields("RptName").Value = newRptName
            If UpdateRec(rs) = False Then Throw New Exception("Error-Update " & rs.Name & "-" & errorMessage)
            rs.Close()
            dbs.Close()
            ChDir(CurDir)
            If Mid(CurDir, 2, 1) = ":" Then ChDrive(Mid(CurDir, 1, 1))
            Return Trim("Success")
        Catch ex As Exception
            CloseDaoQuietly(rs, dbs, CurDir)
            Return "!" & ex.Message
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Shared error-path cleanup for every DAO method in this file. It passes the recordset and
    ''' database, either of which may still be Nothing, to PBS.CloseAll and puts the saved directory
    ''' back through PBS.RestoreDirQuiet.
    ''' </summary>
    Private Sub CloseDaoQuietly(ByVal rs As Recordset, ByVal dbs As Database, ByVal oldDir As String)
        PBS.CloseAll(rs, dbs)
        PBS.RestoreDirQuiet(oldDir)
    End Sub

End Class
