' Brings Access databases up to date: it unpacks a zip archive into a folder, then uses DAO to
' compare a source database with a target and add what the target lacks, namely whole tables,
' indexes, fields, and an autonumber UID column with its index. Each routine opens its own
' DBEngine and databases and closes them before leaving. The functions report "Success" or a
' message starting with "!" instead of throwing. The index routines look up every source table by
' name in the target, so such a table must already exist there, which is what CreatePBSTables
' provides.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System.Math
Imports GemBox.Spreadsheet
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Walks every archive entry with SharpZipLib and writes each file under outFolder, or under
    ''' the current directory when outFolder is empty. A missing archive returns "! Zip File not
    ''' found..." before anything is opened, so the Finally block finds zf still Nothing.
    ''' </summary>
    Public Function ExtractZipFile(ByVal archiveFilenameIn As String, ByVal outFolder As String, ByVal password As String) As String
        Dim zf As ZipFile = Nothing
        Try
            If Not File.Exists(archiveFilenameIn) Then
                Return "! Zip File not found..."
            End If
            Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
            zf = New ZipFile(fs)
            Dim baseFolder As String = If(String.IsNullOrEmpty(outFolder), Directory.GetCurrentDirectory(), Path.GetFullPath(outFolder))
            ' The trailing separator makes the StartsWith test below compare whole folder names:
            ' with base "C:\out\" a path "C:\output\x" is rejected, whereas "C:\out" would have
            ' let it pass.
            If Not baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                baseFolder &= Path.DirectorySeparatorChar
            End If
            If Not String.IsNullOrEmpty(password) Then
                zf.Password = password     ' AES encrypted entries are handled automatically
            End If
            For Each zipEntry As ZipEntry In zf
                If Not zipEntry.IsFile Then
                    Continue For           ' Ignore directories
                End If
                Dim entryFileName As String = zipEntry.Name
                ' The unpacked length is available in the zipEntry.Size property.

                Dim fullZipToPath As String = Path.GetFullPath(Path.Combine(baseFolder, entryFileName))
                ' GetFullPath has already resolved ".." segments, so an entry named "..\x.txt"
                ' lands outside baseFolder and the thrown IOException ends the whole extraction
                ' through the Catch.
                If Not fullZipToPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IOException("Entry is outside the target folder: " & entryFileName)
                End If

                Dim buffer As Byte() = New Byte(4095) {}    ' 4K is optimum
                Dim zipStream As Stream = zf.GetInputStream(zipEntry)

                Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
                If directoryName.Length > 0 Then
                    Directory.CreateDirectory(directoryName)
                End If

                ' Unzip file in buffered chunks. This is just as fast as unpacking to a buffer the full size
                ' of the file, but does not waste memory.
                ' The "using" will close the stream even if an exception occurs.
                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    ' StreamUtils.Copy refills the 4K buffer until the entry stream is exhausted,
                    ' so memory stays fixed whatever the entry size.
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next
        Catch ex As Exception
            ' Any failure, including a wrong password or an entry outside the folder, becomes a
            ' "!Extracting - " message; files written before the failure stay on disk.
            Return "!Extracting - " & ex.Message
        Finally
            If zf IsNot Nothing Then
                ' Setting IsStreamOwner makes Close also close the FileStream opened from the
                ' archive path, which has no Using of its own.
                zf.IsStreamOwner = True
                zf.Close()    ' Ensure we release resources
            End If
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' For every table in fromDB whose name does not start with "MS", appends to the same-named
    ''' target table each index whose name, ignoring case, the target table lacks. Only Name, Fields
    ''' and Unique are carried over.
    ''' </summary>
    Public Function CreatePBSIndexes(ByVal fromDB As String, ByVal toDB As String) As String
        Dim adoDB As New DAO.DBEngine
        Dim tblName, idxName As String
        Dim i, j, idxCount, tblCount, noidxCount, iNum, iNumTo As Integer
        Dim idxExists As Boolean

        Dim db As DAO.Database = Nothing
        Dim dbTo As DAO.Database = Nothing

        Try
            db = adoDB.OpenDatabase(fromDB)
            dbTo = adoDB.OpenDatabase(toDB)

            tblCount = db.TableDefs.Count - 1
            For tblNum As Integer = 0 To tblCount
                tblName = db.TableDefs(tblNum).Name
                ' The empty Then branch is how tables with an "MS" prefix, such as Access system
                ' tables, are skipped.
                If UCase(Mid(tblName, 1, 2)) = "MS" Then
                Else
                    'Detect new tables
                    idxCount = db.TableDefs(tblNum).Indexes.Count - 1
                    ' If toDB has no table of this name the lookup throws, the run stops with "!",
                    ' and indexes already appended to earlier tables remain.
                    iNumTo = dbTo.TableDefs(tblName).Indexes.Count
                    iNum = db.TableDefs(tblName).Indexes.Count
                    noidxCount = 0
                    For i = 0 To iNum - 1  'Indexes exist in both old and new
                        idxExists = False
                        idxName = db.TableDefs(tblName).Indexes(i).Name
                        For j = 0 To iNumTo - 1
                            ' The inner loop keeps going after a match; only the flag matters, so
                            ' it compares every target index each time.
                            If UCase(dbTo.TableDefs(tblName).Indexes(j).Name) = UCase(idxName) Then idxExists = True
                        Next
                        If idxExists = False Then
                            ' The UID index is left out here; CreateTableUIDs and
                            ' CreatePBSTableIndexes create it on the target directly.
                            If UCase(db.TableDefs(tblName).Indexes(i).Name) <> "UID" Then 'Add not existed Indexes
                                noidxCount = noidxCount + 1
                                Dim index As DAO.Index = New DAO.Index
                                index.Name = db.TableDefs(tblName).Indexes(i).Name
                                index.Fields = db.TableDefs(tblName).Indexes(i).Fields 'add indexed field names
                                index.Unique = db.TableDefs(tblName).Indexes(i).Unique
                                dbTo.TableDefs(tblName).Indexes.Append(index)
                            End If
                        End If
                    Next
                End If
            Next
            dbTo.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            If Not IsNothing(dbTo) Then dbTo.Close()
            If Not IsNothing(db) Then db.Close()
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same index copy as CreatePBSIndexes but for one named table, and it first tries to give the
    ''' target table a UID index unless its name contains "info" in any case.
    ''' </summary>
    Public Function CreatePBSTableIndexes(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String) As String
        Dim adoDB As New DAO.DBEngine
        Dim tblName, idxName As String
        Dim noidxCount, i, j, idxCount, tblCount, iNum, iNumTo As Integer
        Dim idxExists As Boolean
        Dim db As DAO.Database = Nothing
        Dim dbTo As DAO.Database = Nothing

        Try
            db = adoDB.OpenDatabase(fromDB)
            dbTo = adoDB.OpenDatabase(toDB)

            iNum = db.TableDefs(tableName).Indexes.Count
            ' The target count is taken before the UID index is created, so the comparison loop
            ' sees only the indexes that existed beforehand; a source UID index is excluded anyway
            ' below.
            iNumTo = dbTo.TableDefs(tableName).Indexes.Count
            If InStr(LCase(tableName), "info") = 0 Then
                Try
                    ' Errors are swallowed, so an existing UID index or a missing UID column
                    ' leaves the table as it was and the copy still proceeds.
                    dbTo.Execute("CREATE INDEX UID ON [" & tableName & "] (UID)")
                Catch ex As Exception
                End Try
            End If
            ' noidxCount serves here as the position in the source table's index list.
            For noidxCount = 0 To iNum - 1  'Indexes exist in both old and new
                idxExists = False
                idxName = db.TableDefs(tableName).Indexes(noidxCount).Name
                For i = 0 To iNumTo - 1
                    If UCase(dbTo.TableDefs(tableName).Indexes(i).Name) = UCase(idxName) Then idxExists = True
                Next
                If idxExists = False Then
                    If UCase(db.TableDefs(tableName).Indexes(noidxCount).Name) <> "UID" Then 'Add not existed Indexes
                        Dim index As DAO.Index = New DAO.Index
                        index.Name = db.TableDefs(tableName).Indexes(noidxCount).Name
                        index.Fields = db.TableDefs(tableName).Indexes(noidxCount).Fields 'add indexed field names
                        index.Unique = db.TableDefs(tableName).Indexes(noidxCount).Unique
                        dbTo.TableDefs(tableName).Indexes.Append(index)
                    End If
                End If
            Next
            dbTo.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            If Not IsNothing(dbTo) Then dbTo.Close()
            If Not IsNothing(db) Then db.Close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Copies each source table with no same-named table in the target, again skipping "MS" names,
    ''' by running a make-table query on the source database that creates the table and its rows in
    ''' the target file.
    ''' </summary>
    Public Function CreatePBSTables(ByVal fromdb As String, ByVal todb As String) As String
        Dim adoDB As New DAO.DBEngine
        Dim tblName, s As String
        Dim i, j, idxCount, noidxCount, iNumTo, iNum As Integer
        Dim idxExists As Boolean
        Dim db As DAO.Database = Nothing
        Dim dbTo As DAO.Database = Nothing
        Try

            db = adoDB.OpenDatabase(fromdb)
            dbTo = adoDB.OpenDatabase(todb)
            idxCount = db.TableDefs.Count - 1
            ' The target table list is counted once before the loop; tables created during the
            ' loop are never rescanned, which is harmless since source names do not repeat.
            noidxCount = dbTo.TableDefs.Count - 1
            For i = 0 To idxCount  'Tables exist in both old and new
                idxExists = False
                tblName = db.TableDefs(i).Name
                If UCase(Mid(tblName, 1, 2)) = "MS" Then
                Else
                    For j = 0 To noidxCount
                        If UCase(dbTo.TableDefs(j).Name) = UCase(db.TableDefs(i).Name) Then idxExists = True
                    Next
                    If idxExists = False Then
                        ' For tblName "Stock" and todb "C:\data\new.mdb" this builds SELECT
                        ' [Stock].* INTO [Stock] IN 'C:\data\new.mdb' FROM [Stock], executed on
                        ' the source connection.
                        s = "SELECT [" & tblName & "].* INTO [" & tblName & "] IN '" & todb & "' FROM [" & tblName & "]"
                        db.Execute(s)
                    End If
                End If

            Next
            dbTo.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            If Not IsNothing(dbTo) Then dbTo.Close()
            If Not IsNothing(db) Then db.Close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Works on one database in four steps: list the tables lacking a UID field, add a COUNTER
    ''' column named UID to each, list the tables lacking an index named UID, and create that index.
    ''' Tables starting with "MS" or containing "INFO" are skipped. The database is closed and
    ''' reopened between steps so each step works from a fresh connection.
    ''' </summary>
    Public Function CreateTableUIDs(ByVal dbLocation As String, ByVal db As String) As String
        Dim adoDB As New DAO.DBEngine
        Dim tblName, str, s As String
        Dim tblCount, i, idxCount, noidxCount, iNum As Integer
        Dim noIndexFlag As Boolean
        ' Names are stored from position 1 upward because the count is raised before storing, so
        ' at most 200 tables fit; a 201st raises an out-of-range error that ends in the outer
        ' Catch.
        Dim noindexNames(200) As String
        Dim dbPbz As DAO.Database = Nothing
        Try

            dbPbz = adoDB.OpenDatabase(dbLocation & "\" & db)
            tblCount = dbPbz.TableDefs.Count - 1
            noidxCount = 0
            For idxCount = 0 To tblCount
                str = UCase(dbPbz.TableDefs(idxCount).Name)
                If UCase(Mid(str, 1, 2)) = "MS" Or InStr(str, "INFO") <> 0 Then
                Else
                    iNum = dbPbz.TableDefs(str).Fields.Count
                    noIndexFlag = False
                    For i = 0 To iNum - 1
                        s = dbPbz.TableDefs(str).Fields(i).Name
                        If UCase(s) = "UID" Then noIndexFlag = True
                    Next
                    If noIndexFlag = False Then
                        noidxCount = noidxCount + 1
                        noindexNames(noidxCount) = str
                    End If
                End If
            Next
            dbPbz.Close()
            dbPbz = adoDB.OpenDatabase(dbLocation & "\" & db)
            For idxCount = 1 To noidxCount
                str = noindexNames(idxCount)
                Try
                    ' Each ALTER sits in its own Try so one failing table does not stop the rest
                    ' from getting the column.
                    dbPbz.Execute("ALTER TABLE [" & str & "] ADD COLUMN UID COUNTER ")
                Catch ex As Exception
                End Try
            Next
            dbPbz.Close()
            dbPbz = adoDB.OpenDatabase(dbLocation & "\" & db)
            ' The count is reset so the same array is refilled with the second list; tblCount from
            ' the first scan still applies because adding columns does not change the number of
            ' tables.
            noidxCount = 0
            For idxCount = 0 To tblCount
                str = UCase(dbPbz.TableDefs(idxCount).Name)
                If UCase(Mid(str, 1, 2)) = "MS" Or InStr(str, "INFO") <> 0 Then
                Else
                    iNum = dbPbz.TableDefs(str).Indexes.Count
                    noIndexFlag = False
                    For i = 0 To iNum - 1
                        s = dbPbz.TableDefs(str).Indexes(i).Name
                        If UCase(s) = "UID" Then noIndexFlag = True
                    Next
                    If noIndexFlag = False Then
                        noidxCount = noidxCount + 1
                        noindexNames(noidxCount) = str
                    End If
                End If
            Next
            dbPbz.Close()
            dbPbz = adoDB.OpenDatabase(dbLocation & "\" & db)
            For idxCount = 1 To noidxCount
                str = noindexNames(idxCount)
                Try
                    ' A failure here, for example when the UID column could not be added, is
                    ' ignored and the next table is tried.
                    dbPbz.Execute("CREATE INDEX UID ON [" & str & "] (UID)")
                Catch ex As Exception
                End Try
            Next
            dbPbz.Close()
            Return "Success"
        Catch ex As Exception
            PBS.CloseAll(dbPbz)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Copies missing indexes, UID included, for the PBSTRANS and STKTRANS tables only, from the
    ''' fixed database \pbsvb\Pbz.Mdb into pbo.mdb under dbLocation. Unlike the functions it returns
    ''' nothing and has no Catch, so any error reaches the caller after Finally closes both
    ''' databases.
    ''' </summary>
    Public Sub CreateOrderIndexes(ByVal dbLocation As String)
        Dim adoDB As New DAO.DBEngine
        Dim strPbz As String = "PBO.MDB"
        Dim tblName, idxName As String
        Dim i, j, idxCount, tblCount, noidxCount, iNum, iNumTo As Integer
        Dim idxExists As Boolean

        Dim dbPbz As DAO.Database = Nothing
        Dim dbPbzTo As DAO.Database = Nothing
        Try
            dbPbz = adoDB.OpenDatabase("\pbsvb\Pbz.Mdb")
            dbPbzTo = adoDB.OpenDatabase(dbLocation & "\pbo.mdb")
            tblCount = dbPbz.TableDefs.Count - 1
            For tblNum As Integer = 0 To tblCount
                tblName = dbPbz.TableDefs(tblNum).Name
                If UCase(Mid(tblName, 1, 2)) = "MS" Then
                Else
                    'Detect new tables
                    idxCount = dbPbz.TableDefs(tblNum).Indexes.Count - 1
                    If UCase(tblName) = "PBSTRANS" Or UCase(tblName) = "STKTRANS" Then
                        iNumTo = dbPbzTo.TableDefs(tblName).Indexes.Count
                        iNum = dbPbz.TableDefs(tblName).Indexes.Count
                        noidxCount = 0
                        For i = 0 To iNum - 1  'Indexes exist in both old and new
                            idxExists = False
                            idxName = dbPbz.TableDefs(tblName).Indexes(i).Name
                            For j = 0 To iNumTo - 1
                                If UCase(dbPbzTo.TableDefs(tblName).Indexes(j).Name) = UCase(idxName) Then idxExists = True
                            Next
                            If idxExists = False Then
                                noidxCount = noidxCount + 1
                                Dim index As DAO.Index = New DAO.Index
                                index.Name = dbPbz.TableDefs(tblName).Indexes(i).Name
                                index.Fields = dbPbz.TableDefs(tblName).Indexes(i).Fields 'add indexed field names
                                index.Unique = dbPbz.TableDefs(tblName).Indexes(i).Unique
                                dbPbzTo.TableDefs(tblName).Indexes.Append(index)
                            End If
                        Next
                    End If
                End If
            Next
        Finally
            If Not IsNothing(dbPbzTo) Then dbPbzTo.Close()
            If Not IsNothing(dbPbz) Then dbPbz.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Copies field definitions, meaning Name, Type and Size only, from a source table to the
    ''' same-named target table. With fieldNames "ALL" or empty it adds every source field the
    ''' target lacks, ignoring case and skipping UID; otherwise it adds exactly the listed fields.
    ''' </summary>
    Public Function AddTableFields(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String, ByVal fieldNames As String) As String
        Dim adoDB As DAO.DBEngine
        Dim db, dbTo As DAO.Database
        Dim f, fNum, fNumTo, addCount As Integer

        Try
            adoDB = New DAO.DBEngine
            db = adoDB.OpenDatabase(fromDB)
            dbTo = adoDB.OpenDatabase(toDB)

            If UCase(fieldNames) = "ALL" Or UCase(fieldNames) = "" Then
                fNum = db.TableDefs(tableName).Fields.Count
                fNumTo = dbTo.TableDefs(tableName).Fields.Count
                For f = 0 To fNum - 1
                    Dim noFieldFlag As Boolean = False
                    Dim fieldName As String = db.TableDefs(tableName).Fields(f).Name
                    ' The match test ignores case, so "qty" in the target counts as present for a
                    ' source field "Qty".
                    For i As Integer = 0 To fNumTo - 1  'Fields exist in both old and new
                        If UCase(dbTo.TableDefs(tableName).Fields(i).Name) = UCase(fieldName) Then
                            noFieldFlag = True
                            Exit For
                        End If
                    Next
                    If noFieldFlag = False Then
                        If UCase(db.TableDefs(tableName).Fields(f).Name) <> "UID" Then
                            addCount = addCount + 1
                            Dim field As DAO.Field = New DAO.Field
                            field.Name = db.TableDefs(tableName).Fields(f).Name
                            field.Type = db.TableDefs(tableName).Fields(f).Type
                            field.Size = db.TableDefs(tableName).Fields(f).Size
                            dbTo.TableDefs(tableName).Fields.Append(field)
                        End If

                    End If
                Next
            Else
                ' Spaces are removed before splitting, so "Qty, Price" gives {"Qty", "Price"}.
                ' These fields are appended without checking the target, so one that already
                ' exists makes Append throw and ends with "!", keeping fields added before it.
                Dim arrayFields() As String = fieldNames.Replace(" ", "").Split(",")
                Dim arrayLen As Integer = arrayFields.Length
                For f = 0 To arrayLen - 1
                    Dim field As DAO.Field = New DAO.Field
                    field.Name = db.TableDefs(tableName).Fields(arrayFields(f)).Name
                    field.Type = db.TableDefs(tableName).Fields(arrayFields(f)).Type
                    field.Size = db.TableDefs(tableName).Fields(arrayFields(f)).Size
                    dbTo.TableDefs(tableName).Fields.Append(field)
                Next
            End If
            dbTo.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            ' db and dbTo stay Nothing if opening fails, so these checks close only what was
            ' actually opened.
            If Not IsNothing(dbTo) Then dbTo.Close()
            If Not IsNothing(db) Then db.Close()
            Return "!" & ex.Message
        End Try
    End Function

End Class
