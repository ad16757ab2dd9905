Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Data
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Reflection

Imports GemBox.Spreadsheet


Imports System.data.oledb
Imports System.Security.Cryptography
Imports M4USMS
Imports System.Math

Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Maintains the Access databases behind the page through DAO, with every public function
    ''' returning "Success" or a string that starts with "!" instead of throwing (CreateTableCommand
    ''' excepted). Rebuilding takes three steps: both PBS.MDB and PBO.MDB are first opened
    ''' exclusively to prove no one else holds them, then renamed to *old backups while empty *NEW
    ''' files are created. Schema synchronisation copies missing tables, columns and indexes from a
    ''' source file into a target. Rollback puts a backup back when the live file is missing, small
    ''' or has no indexes, using the index counter as its test. The remaining helpers copy files
    ''' with a debug log, write an appcache manifest, and turn an Access table's schema into CREATE
    ''' TABLE/CREATE INDEX text.
    ''' </summary>
    Public Function RefreshDB(fromDB As String, toDB As String) As String

        Dim TD As DAO.TableDef
        Dim TDFrom As DAO.TableDef

        Dim F As DAO.Field
        Dim FFrom As DAO.Field
        ' Names are stored lowercased so every Contains check below ignores case differences
        ' between source and target.
        Dim ToDBTableList As New List(Of String)
        Dim IndexList As New List(Of String)
        Dim FieldList As New List(Of String)
        Dim Idx As DAO.Index
        Dim Idxto As DAO.Index
        Dim Idx1 As DAO.Index

        Dim WS As DAO.DBEngine = New DAO.DBEngine
        Dim FDB As DAO.Database = Nothing
        Dim TDB As DAO.Database = Nothing

        Dim dbopen As Boolean = False

        Try

            ' The source is opened read-only (third argument True) and the target writable;
            ' neither is opened exclusively.
            FDB = WS.OpenDatabase(fromDB, False, True)
            TDB = WS.OpenDatabase(toDB, False, False)
            ' Set only once both opens succeed, so the catch block closes handles only when both
            ' exist.
            dbopen = True

            ToDBTableList.Clear()

            For Each TD In TDB.TableDefs
                ToDBTableList.Add(LCase(TD.Name))
            Next

            For Each TDFrom In FDB.TableDefs
                Dim TableName = LCase(TDFrom.Name)
                ' Table filter. Names starting with "ms" (Access system tables) are always
                ' skipped. When the target path contains "pbs.mdb", every other table is
                ' synchronised; otherwise only stktrans and pbstrans are. Example: toDB
                ' "D:\data\PBO.MDB" with table "Customers" is skipped, but "StkTrans" is
                ' processed.
                If Mid(TableName, 1, 2) <> "ms" And (InStr(LCase(toDB), "pbs.mdb") > 0 Or TableName = "stktrans" Or TableName = "pbstrans") Then

                    If Not ToDBTableList.Contains(LCase(TDFrom.Name)) Then
                        ' A missing table is created holding only an autonumber UID primary key;
                        ' the field loop below adds its other columns. The Refresh is what lets
                        ' TableDefs(name) on the next step find the new table.
                        TDB.Execute("CREATE TABLE [" & TDFrom.Name & "] ( UID COUNTER, CONSTRAINT UID PRIMARY KEY(UID) ) ", Missing.Value)
                        TDB.TableDefs.Refresh()
                    End If

                    TD = TDB.TableDefs(TDFrom.Name)
                    FieldList.Clear()
                    For Each F In TD.Fields
                        FieldList.Add(LCase(F.Name))
                    Next

                    ' Only columns absent from the target are added. A column that already exists
                    ' keeps its current type and size even if the source differs.
                    For Each FFrom In TDFrom.Fields
                        If Not FieldList.Contains(LCase(FFrom.Name)) Then
                            If LCase(FFrom.Name) <> "uid" Then
                                ' Only name, type and size are carried over; other field
                                ' properties are not copied.
                                TD.Fields.Append(TD.CreateField(FFrom.Name, FFrom.Type, FFrom.Size))
                            Else
                                ' UID is added as a COUNTER through DDL, except in tables whose
                                ' name contains "info", which never receive it.
                                If InStr(LCase(TDFrom.Name), "info") = 0 Then
                                    TDB.Execute("ALTER TABLE " & TDFrom.Name & " ADD COLUMN UID COUNTER ", Missing.Value)
                                    TDB.TableDefs.Refresh()
                                End If
                            End If
                        End If
                    Next

                    IndexList.Clear()
                    For Each Idx In TD.Indexes
                        IndexList.Add(LCase(Idx.Name))
                    Next

                    ' Each source index missing from the target is rebuilt with the same primary,
                    ' required, ignore-nulls and unique flags, and its fields are referenced by
                    ' name. This needs those columns to exist already, which the field loop above
                    ' ensures for copied columns.
                    For Each Idx1 In TDFrom.Indexes
                        If Not IndexList.Contains(LCase(Idx1.Name)) Then
                            If LCase(Idx1.Name) <> "uid" Then
                                Idxto = TD.CreateIndex
                                With Idxto
                                    .Name = Idx1.Name
                                    .Primary = Idx1.Primary
                                    .Required = Idx1.Required
                                    .IgnoreNulls = Idx1.IgnoreNulls
                                    .Unique = Idx1.Unique

                                End With
                                For Each FFrom In Idx1.Fields
                                    Dim F1 As DAO.Field = Idxto.CreateField(FFrom.Name, Missing.Value, Missing.Value)
                                    Idxto.Fields.append(F1)
                                Next
                                TD.Indexes.Append(Idxto)
                            Else
                                If InStr(LCase(TDFrom.Name), "info") = 0 Then
                                    ' An index named "uid" is recreated through SQL on the UID
                                    ' column, again skipping "info" tables.
                                    TDB.Execute("CREATE INDEX UID ON " & TDFrom.Name & " (UID)", Missing.Value)
                                    TDB.TableDefs.Refresh()
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' For a PBS target, the source Info table's LastDate is written over the target's
            ' current record. CDate throws when either value is empty or not a date, so the call
            ' returns an error string even though the schema changes above have already been
            ' applied.
            If InStr(LCase(toDB), "pbs.mdb") > 0 Then
                Dim rs = TDB.OpenTable("Info")
                Dim toLastDate As Date = CDate(rs.Fields("LastDate").Value)

                Dim rs1 = FDB.OpenTable("Info")
                Dim fromLastDate As Date = CDate(rs1.Fields("LastDate").Value)

                rs.Edit()
                rs.Fields("LastDate").Value = rs1.Fields("LastDate").Value
                rs.Update(1, False)
                rs1.Close()
                rs.Close()
            End If

            TDB.Close()
            FDB.Close()

            Return "Success"

        Catch ex As Exception
            ' Close errors are swallowed so the original failure message is what gets returned.
            If dbopen Then
                Try
                    TDB.Close()
                    FDB.Close()
                Catch ex1 As Exception

                End Try
            End If


            ' The "!" prefix is the failure marker that callers test with the first character, as
            ' resetDatabases does with databaseIndexCount.
            Return "!" + ex.Message

        End Try

    End Function


    ''' <summary>
    ''' Prepares a rebuild by moving PBS.MDB and PBO.MDB to PBSold/PBOold and creating empty
    ''' PBSNEW/PBONEW files. dbVersion is passed unchanged as the CreateDatabase options argument.
    ''' </summary>
    Public Function initialiseDatabases(dbLocation As String, Optional dbVersion As Integer = 32) As String

        Dim WS As DAO.DBEngine = New DAO.DBEngine

        Dim PBSDB As DAO.Database = Nothing
        Dim PBODB As DAO.Database = Nothing

        Try
            '*************************************************************************
            'Check if PBS.MDB and PBO.MDB is available and copy to PBSold.MDB and PBOold.MDB
            '*************************************************************************
            Try
                ' The exclusive open (second argument True) fails while any other connection holds
                ' the file, so it works as an in-use check and is turned into a message for the
                ' user.
                PBSDB = WS.OpenDatabase(dbLocation + "\PBS.MDB", True, False)
                PBSDB.Close()
                PBODB = WS.OpenDatabase(dbLocation + "\PBO.MDB", True, False)
                PBODB.Close()
            Catch ex As Exception
                Throw New Exception("First make sure all users have closed their connections to the database...")
            End Try

            ' If an earlier run left only the backup, it is restored first, so the rotation below
            ' always starts from a live pair.
            If System.IO.File.Exists(dbLocation + "\PBOold.mdb") And Not System.IO.File.Exists(dbLocation + "\PBO.MDB") Then
                Rename(dbLocation & "\PBOold.mdb", dbLocation + "\PBO.MDB")
            End If
            If System.IO.File.Exists(dbLocation + "\PBSold.mdb") And Not System.IO.File.Exists(dbLocation + "\PBS.MDB") Then
                Rename(dbLocation & "\PBSold.mdb", dbLocation + "\PBS.MDB")
            End If

            If Not System.IO.File.Exists(dbLocation + "\PBS.MDB") Or Not System.IO.File.Exists(dbLocation + "\PBO.MDB") Then Throw New Exception("Primary databases not available.")
            '*************************************************************************
            If System.IO.File.Exists(dbLocation + "\PBSold.mdb") Then System.IO.File.Delete(dbLocation + "\PBSold.mdb")
            If System.IO.File.Exists(dbLocation + "\PBOold.mdb") Then System.IO.File.Delete(dbLocation + "\PBOold.mdb")

            System.IO.File.Move(dbLocation + "\PBS.MDB", dbLocation + "\PBSold.mdb")
            System.IO.File.Move(dbLocation + "\PBO.MDB", dbLocation + "\PBOold.mdb")

            ' Locale string passed to CreateDatabase for both new files.
            Dim country = ";LANGID=0x0809;CP=1252;COUNTRY=0"

            If System.IO.File.Exists(dbLocation + "\PBSNEW.MDB") Then System.IO.File.Delete(dbLocation + "\PBSNEW.MDB")
            If System.IO.File.Exists(dbLocation + "\PBONEW.MDB") Then System.IO.File.Delete(dbLocation + "\PBONEW.MDB")

            ' Both new files are created empty and closed straight away; nothing here adds tables
            ' to them.
            PBSDB = WS.CreateDatabase(dbLocation + "\PBSNEW.MDB", country, dbVersion)
            PBODB = WS.CreateDatabase(dbLocation + "\PBONEW.MDB", country, dbVersion)

            PBSDB.Close()
            PBODB.Close()

            Return "Success"

        Catch ex As Exception
            ' Either handle may still be Nothing if the failure happened before it was assigned.
            If Not IsNothing(PBSDB) Then PBSDB.Close()
            If Not IsNothing(PBODB) Then PBODB.Close()

            Return "!" + ex.Message
        End Try


    End Function


    ''' <summary>
    ''' Reverses initialiseDatabases separately for PBS and then PBO. The *old backup replaces the
    ''' live file when the live file is missing, when getFileSize reports under 90000, or when it
    ''' has zero indexes. Otherwise both files stay as they are. The first failure returns
    ''' immediately, so PBO is untouched if PBS fails.
    ''' </summary>
    Public Function resetDatabases(dbLocation As String) As String
        Try
            If System.IO.File.Exists(dbLocation + "\PBSold.mdb") Then

                If Not System.IO.File.Exists(dbLocation + "\PBS.MDB") Then
                    Try
                        Rename(dbLocation & "\PBSold.mdb", dbLocation + "\PBS.MDB")
                    Catch ex As Exception
                        Return "!Reset Database:" + ex.Message
                    End Try
                Else
                    ' Val returns 0 for non-numeric text, so an unreadable size counts as small
                    ' and triggers the restore.
                    If Val(DataAccess.getFileSize(dbLocation, "PBS.MDB")) < 90000 Then
                        Try
                            System.IO.File.Delete(dbLocation + "\PBS.MDB")
                            Rename(dbLocation & "\PBSold.mdb", dbLocation + "\PBS.MDB")
                        Catch ex As Exception
                            Return "!Reset Database:" + ex.Message
                        End Try

                    Else
                        ' An error from the index count is passed straight back and stops the
                        ' reset before PBO is considered.
                        Dim Err1 = databaseIndexCount(dbLocation + "\PBS.MDB")
                        If Mid(Err1, 1, 1) = "!" Then
                            Return Err1
                        End If

                        ' Str gives a leading space (for example " 12"), which Val ignores. A
                        ' count of 0 marks a freshly created, still-empty database, which is then
                        ' discarded in favour of the backup.
                        If Val(Err1) = 0 Then
                            Try
                                System.IO.File.Delete(dbLocation + "\PBS.MDB")
                                Rename(dbLocation & "\PBSold.mdb", dbLocation + "\PBS.MDB")
                            Catch ex As Exception
                                Return "!Reset Database:" + ex.Message
                            End Try
                        End If
                    End If
                End If
            End If

            If System.IO.File.Exists(dbLocation + "\PBOold.mdb") Then
                If Not System.IO.File.Exists(dbLocation + "\PBO.MDB") Then
                    Try
                        Rename(dbLocation & "\PBOold.mdb", dbLocation + "\PBO.MDB")
                    Catch ex As Exception
                        Return "!Reset Database:" + ex.Message
                    End Try
                Else
                    If Val(DataAccess.getFileSize(dbLocation, "PBO.MDB")) < 90000 Then
                        Try
                            System.IO.File.Delete(dbLocation + "\PBO.MDB")
                            Rename(dbLocation & "\PBOold.mdb", dbLocation + "\PBO.MDB")
                        Catch ex As Exception
                            Return "!Reset Database:" + ex.Message
                        End Try
                    Else

                        ' Same size-then-index test as for PBS, applied to PBO.
                        Dim Err1 = databaseIndexCount(dbLocation + "\PBO.MDB")
                        If Mid(Err1, 1, 1) = "!" Then
                            Return Err1
                        End If

                        If Val(Err1) = 0 Then
                            Try
                                System.IO.File.Delete(dbLocation + "\PBO.MDB")
                                Rename(dbLocation & "\PBOold.mdb", dbLocation + "\PBO.MDB")
                            Catch ex As Exception
                                Return "!Reset Database:" + ex.Message
                            End Try
                        End If
                    End If
                End If
            End If

            Return "Success"
        Catch ex As Exception
            Return "!Reset Database" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Counts the indexes on all non-system tables and returns the count as text from Str (for
    ''' example " 7"), or "!" plus the message on failure. The file is opened read-only with the
    ''' class member dbPwd as its password.
    ''' </summary>
    Public Function databaseIndexCount(db As String) As String

        Dim WS As DAO.DBEngine = New DAO.DBEngine
        Dim IndexDB As DAO.Database = Nothing
        Dim TDF As DAO.TableDef
        Dim IDX As DAO.Index

        Try
            Dim IndexCount As Integer = 0

            IndexDB = WS.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            For Each TDF In IndexDB.TableDefs
                If Mid(LCase(TDF.Name), 1, 2) <> "ms" Then
                    ' Each index is counted once; the table is looked up again by name before its
                    ' Indexes are walked.
                    For Each IDX In IndexDB.TableDefs(TDF.Name).Indexes
                        IndexCount += 1
                    Next
                End If
            Next

            IndexDB.Close()
            Return Str(IndexCount)

        Catch ex As Exception
            If Not IsNothing(IndexDB) Then IndexDB.Close()
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies, or when MoveYN is set moves, a file and logs each decision to Debug.txt in the
    ''' application base directory. A skipped overwrite still returns text beginning "Success".
    ''' </summary>
    Public Function copyFile(dbLocation As String, FromFile As String, ToFile As String, OverwriteYN As Boolean, Optional MoveYN As Boolean = False) As String
        Dim Err1 As String = "Success"
        ' OpenOrCreate does not truncate, so a shorter log overwrites the start of the old one and
        ' leaves its tail. With FileShare.None, a second concurrent call fails here, outside the
        ' Try, and throws instead of returning "!".
        Dim Debug As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "Debug.txt", IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.None)

        Dim st As New System.IO.StreamWriter(Debug)
        Try

            Dim fromDBLocation = dbLocation
            Dim toDBLocation = dbLocation

            ' A name containing a backslash is treated as a full path and split. Example:
            ' "D:\data\PBS.MDB" gives FromFile "PBS.MDB" and location "D:\data\", which is then
            ' trimmed to "D:\data" below.
            If FromFile.Split("\").Length > 1 Then
                fromDBLocation = FromFile
                FromFile = fromDBLocation.Split("\")(fromDBLocation.Split("\").Length - 1)
                fromDBLocation = fromDBLocation.Replace(FromFile, "")
            End If

            If ToFile.Split("\").Length > 1 Then
                toDBLocation = ToFile
                ToFile = toDBLocation.Split("\")(toDBLocation.Split("\").Length - 1)
                toDBLocation = toDBLocation.Replace(ToFile, "")
            End If

            ' The trailing backslash is removed so that "\" + name can be appended without
            ' doubling it.
            If Mid(fromDBLocation, Len(fromDBLocation), 1) = "\" Then
                fromDBLocation = Mid(fromDBLocation, 1, Len(fromDBLocation) - 1)
            End If

            If Mid(toDBLocation, Len(toDBLocation), 1) = "\" Then
                toDBLocation = Mid(toDBLocation, 1, Len(toDBLocation) - 1)
            End If


            st.WriteLine("fromDBLocation: " + fromDBLocation)
            st.WriteLine("fromFile: " + FromFile)
            st.WriteLine("toFile: " + ToFile)

            If System.IO.File.Exists(fromDBLocation + "\" + FromFile) Then
                If Not System.IO.Directory.Exists(toDBLocation) Then
                    st.writeline("Creating Folder: " + toDBLocation)
                    System.IO.Directory.CreateDirectory(toDBLocation)
                End If

                If Not System.IO.File.Exists(toDBLocation + "\" + ToFile) Then
                    st.WriteLine("Copying From : " + fromDBLocation + "\" + FromFile + " to " + toDBLocation + "\" + ToFile)
                    ' The source is deleted only after the copy succeeds, which turns the copy
                    ' into a move.
                    System.IO.File.Copy(fromDBLocation + "\" + FromFile, toDBLocation + "\" + ToFile, True)
                    If MoveYN Then
                        System.IO.File.Delete(fromDBLocation + "\" + FromFile)
                    End If
                Else
                    If OverwriteYN Then
                        st.WriteLine("Copying & Overwriting From : " + fromDBLocation + "\" + FromFile + " to " + toDBLocation + "\" + ToFile)
                        System.IO.File.Copy(fromDBLocation + "\" + FromFile, toDBLocation + "\" + ToFile, True)
                        If MoveYN Then
                            System.IO.File.Delete(fromDBLocation + "\" + FromFile)
                        End If
                    Else
                        st.WriteLine("Not copying as " + toDBLocation + "\" + ToFile + " already exists...")
                        ' This result still starts with "Success", so callers that only look for
                        ' "!" carry on as if the copy happened.
                        Err1 = "Success: File " & toDBLocation + "\" + ToFile & " already exists..."
                    End If
                End If
            Else
                st.WriteLine("!From File Not Found: " + fromDBLocation + "\" + FromFile)
                Err1 = "!From File Not Found: " + fromDBLocation + "\" + FromFile
            End If

            st.Flush()
            st.Close()
            Debug.Close()

            Return Err1

        Catch ex As Exception
            ' The inner exception's message, if any, is appended after " : " so file-system causes
            ' reach the caller.
            Dim innerMessage As String = ""
            If Not IsNothing(ex.InnerException) Then innerMessage = ex.InnerException.Message
            st.writeline("!" + ex.Message + " : " + innerMessage)
            st.Flush()
            st.Close()
            Debug.Close()
            Return "!" + ex.Message + " : " + innerMessage

        End Try

    End Function

    ''' <summary>
    ''' Writes &lt;page&gt;.appcache (the ".aspx" replaced) in the application base directory;
    ''' FileMode.Create truncates any earlier file. strManifest holds space-separated entries, and
    ''' each non-blank one goes on its own line under the header. Example: "a.js  b.css" gives CACHE
    ''' MANIFEST, a.js, b.css, with the empty token between the two spaces dropped.
    ''' </summary>
    Public Function createAppCacheManifest(strPage As String, strManifest As String) As String

        Try

            Dim Debug As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & strPage.Replace(".aspx", ".appcache"), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)

            Dim st As New System.IO.StreamWriter(Debug)

            Dim lines = strManifest.Split(" ")
            st.WriteLine("CACHE MANIFEST")
            For Each line In lines
                If Trim(line) > "" Then st.WriteLine(line)
            Next

            st.Flush()
            st.Close()
            Debug.Close()
            Return "Success"
        Catch ex As Exception
            Return "!" + ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Builds DDL text from an Access table with no error handling, so failures throw. Statements
    ''' are joined with "~|". Example: table Stock with uid, Code (text), Qty (long) and index Code
    ''' gives "CREATE TABLE IF NOT EXISTS Stock (uid INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
    ''' code TEXT NULL,qty INTEGER NULL,Updated TEXT NULL );~|CREATE INDEX Code ON Stock(Code)".
    ''' </summary>
    Public Function CreateTableCommand(Tbl As String, DBLocation As String, db As String) As String
        Dim WS As DAO.DBEngine = New DAO.DBEngine
        Dim SourceDB As DAO.Database = WS.OpenDatabase(DBLocation & "\" & db, False, False)
        Dim RS As DAO.Recordset
        Dim F As DAO.Field

        Dim result As String = ""

        RS = SourceDB.OpenRecordset(Tbl, Missing.Value, Missing.Value, Missing.Value)
        result = "CREATE TABLE IF NOT EXISTS " & Tbl
        result = result & " (uid INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT, "
        For Each F In RS.Fields
            ' uid is skipped because it is already emitted as the autoincrement key, and "120days"
            ' is always left out. Field types not matched below (for example binary) are dropped
            ' silently.
            If LCase(F.Name) <> "uid" And LCase(F.Name) <> "120days" Then
                If F.Type = DAO.DataTypeEnum.dbText Then
                    result = result & LCase(F.Name) & " TEXT NULL,"
                ElseIf F.Type = DAO.DataTypeEnum.dbInteger Or F.Type = DAO.DataTypeEnum.dbLong Then
                    result = result & LCase(F.Name) & " INTEGER NULL,"
                ElseIf F.Type = DAO.DataTypeEnum.dbCurrency Or F.Type = DAO.DataTypeEnum.dbSingle Or F.Type = DAO.DataTypeEnum.dbDouble Then
                    result = result & LCase(F.Name) & " REAL NULL,"
                ElseIf F.Type = DAO.DataTypeEnum.dbMemo Then
                    result = result & LCase(F.Name) & " TEXT NULL,"
                ElseIf F.Type = DAO.DataTypeEnum.dbBoolean Then
                    ' Booleans map to INTEGER and dates to TEXT, so dates travel as strings.
                    result = result & LCase(F.Name) & " INTEGER NULL,"
                ElseIf F.Type = DAO.DataTypeEnum.dbDate Then
                    result = result & LCase(F.Name) & " TEXT NULL,"
                End If
            End If
        Next

        ' The Updated column is always added last, and it absorbs the trailing comma left by the
        ' last field.
        result = result & "Updated TEXT NULL );"

        Dim Idx As DAO.Index
        For Each Idx In SourceDB.TableDefs(Tbl).Indexes
            If LCase(Idx.Name) <> "uid" Then
                ' Index and field names keep their Access case, while the columns above are
                ' lowercased. The "uid" index is skipped because the primary key already covers
                ' it.
                result = result & "~|" & "CREATE INDEX " & Idx.Name
                Dim FieldList As String = ""
                For Each F In Idx.Fields
                    If FieldList > "" Then
                        FieldList = FieldList & ","
                    End If

                    FieldList = FieldList & F.Name
                Next
                result = result & " ON " & Tbl & "(" & FieldList & ")"

            End If


        Next
        Return result

    End Function

End Class
