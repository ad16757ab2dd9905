Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DAO
Imports System.Environment
Imports System.Data.Common

Imports GemBox.Spreadsheet

Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip


Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Refreshes the rows of ds.Tables(TableName) from the table of the same name in the Access
    ''' database at path db, opened read-only through DAO. Each row is looked up with Seek on Index1
    ''' and, if that finds nothing, on Index2, using the row's values in the columns named by the
    ''' index fields. A found record overwrites every column of the row, and rows not found keep
    ''' their values. On error, ds comes back with DataSetName set to "!" plus the first 99
    ''' characters of the message.
    ''' </summary>
    Public Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
        Dim de As New DBEngine
        Dim rs As Recordset = Nothing
        Dim wdb As Database = Nothing
        Dim i, j As Integer
        Dim fld As String

        Dim dt As New DataTable("ServerMessage")
        Dim Success As New DataColumn("Success", GetType(System.Boolean))
        Dim Note As New DataColumn("Note", GetType(System.String))
        Dim SQL As New DataColumn("SQL", GetType(System.String))
        Dim Records As New DataColumn("Records", GetType(System.Int32))

        Dim dtb As DataTable = ds.Tables(TableName)

        Try
            wdb = de.OpenDatabase(db, , True, "")
            rs = wdb.OpenRecordset(TableName)

            Dim idx1, idx2 As Index
            Dim cnt1, cnt2, Matched As Integer
            idx1 = Nothing : idx2 = Nothing : cnt1 = 0 : cnt2 = 0

            ' Seek is only issued for indexes of one to three fields, so a longer index never
            ' counts as matched.
            idx1 = wdb.TableDefs(TableName).Indexes(Index1)
            cnt1 = idx1.Fields.count
            If Index2 > "" Then
                idx2 = wdb.TableDefs(TableName).Indexes(Index2)
                cnt2 = idx2.Fields.count
            End If

            Matched = 0
            For i = 0 To ds.Tables(TableName).Rows.Count - 1
                Matched = 0
                rs.Index = Index1
                If Trim(Index1) > "" Then
                    ' A row whose first index column is blank is not looked up by that index.
                    If Trim(dtb.Rows(i).Item(idx1.Fields(0).name) & "") > "" Then
                        If cnt1 = 1 Then
                            rs.Seek("=", dtb.Rows(i).Item(idx1.Fields(0).name))
                        End If
                        If cnt1 = 2 Then
                            rs.Seek("=", dtb.Rows(i).Item(idx1.Fields(0).name), dtb.Rows(i).Item(idx1.Fields(1).name))
                        End If
                        If cnt1 = 3 Then
                            rs.Seek("=", dtb.Rows(i).Item(idx1.Fields(0).name), dtb.Rows(i).Item(idx1.Fields(1).name), dtb.Rows(i).Item(idx1.Fields(2).name))
                        End If
                        ' -1 is the VB value of True and serves as the matched flag.
                        If cnt1 <= 3 AndAlso Not rs.NoMatch Then Matched = -1
                    End If
                End If

                If Matched = 0 Then
                    If Trim(Index2) > "" Then
                        If Trim(dtb.Rows(i).Item(idx2.Fields(0).name) & "") > "" Then
                            If Trim(Index2) > "" Then
                                rs.Index = Index2
                                If cnt2 = 1 Then
                                    rs.Seek("=", dtb.Rows(i).Item(idx2.Fields(0).name))
                                End If
                                If cnt2 = 2 Then
                                    rs.Seek("=", dtb.Rows(i).Item(idx2.Fields(0).name), dtb.Rows(i).Item(idx2.Fields(1).name))
                                End If
                                If cnt2 = 3 Then
                                    rs.Seek("=", dtb.Rows(i).Item(idx2.Fields(0).name), dtb.Rows(i).Item(idx2.Fields(1).name), dtb.Rows(i).Item(idx2.Fields(2).name))
                                End If
                                If cnt2 <= 3 AndAlso Not rs.NoMatch Then Matched = -1
                            End If
                        End If
                    End If
                End If
                If Matched = -1 Then
                    ' Every DataTable column must exist as a field in the Access table. Otherwise
                    ' the Fields lookup throws, and the error path returns ds with earlier rows
                    ' already refreshed.
                    For j = 0 To dtb.Columns.Count - 1
                        fld = dtb.Columns(j).ColumnName
                        dtb.Rows(i).Item(fld) = rs.Fields(fld).Value
                    Next
                End If

            Next

            rs.Close()
            wdb.Close()

            Return ds

        Catch ex As Exception
            If Not IsNothing(rs) Then rs.Close()
            If Not IsNothing(wdb) Then wdb.Close()
            Dim msg As String = ex.Message
            ds.DataSetName = "!" & Mid(msg, 1, 99)
            Return ds
        End Try

    End Function

    ''' <summary>
    ''' Opens dbLocation\db and returns the value of the first database property whose name contains
    ''' "version" in any case. It returns an "!getDBVersion: " message when no such property exists
    ''' or the open fails.
    ''' </summary>
    Public Function getDBversion(ByVal dbLocation As String, ByVal db As String) As String

        Dim de As New DBEngine


        Dim wdb As Database = Nothing
        Dim dp As DAO.Property

        Dim VersionName As String = ""

        Try
            wdb = de.OpenDatabase(dbLocation & "\" & db)
            For Each dp In wdb.Properties
                If InStr(LCase(dp.Name), "version") > 0 Then
                    VersionName = dp.Value
                    Exit For
                End If
            Next

            wdb.Close()

            If VersionName > "" Then
                Return VersionName
            Else
                Return "!getDBVersion: Version Not Found"
            End If

        Catch ex As Exception
            If Not IsNothing(wdb) Then wdb.Close()
            Return "!getDBVersion: " & ex.Message
        End Try


    End Function


    ''' <summary>
    ''' Turns a database folder setting into a path ending in "\". "./data/sub" becomes the
    ''' application base directory plus "data\sub\", and an empty value becomes the base directory.
    ''' A value with no backslash has its dots turned into backslashes, with a leading "\" added
    ''' first when it has no dot. So "data" gives "\data\" and "srv.data" gives "srv\data\".
    ''' </summary>
    Private Function setDBLocation(ByVal dbLocation As String) As String

        '15 Aug 2008
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        '6 Feb 2013
        If dbLocation = "" Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory

        If InStr(dbLocation, "\") = 0 Then '11 Jun 2008
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If Not Right(dbLocation, 1) = "\" Then dbLocation = dbLocation & "\"
        Return dbLocation
    End Function


End Class
