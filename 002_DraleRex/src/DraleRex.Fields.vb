Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Web
Imports System.Web.Mail

Imports System.IO
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WebForms

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

#Region "DX"
    ''' <summary>
    ''' Describes the columns of a query against a password-protected DAO database. It returns three
    ''' DX rows joined by "~|": field names, numeric DAO type codes and field sizes. Each row starts
    ''' with the count of matching records. For example, columns ID and Name with 5 matching records
    ''' give a first row of "5~_ID~_Name". Errors return "!" plus the message.
    ''' </summary>
    Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim engine As New DAO.DBEngine
        Dim rs As DAO.Recordset = Nothing
        Dim dbPC As DAO.Database = Nothing
        Dim ReturnStr As String = ""
        Dim i As Integer

        Try
            ' These location rules also appear in GetTableFieldsDX and assignNextBarcode. "."
            ' means the application base directory, and "./x/y" means the base directory plus
            ' "x\y".
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            'If location begins with "./" then assume current working directory
            ' ******************************************************************************************************************************
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            'If drive not specified then switch to root folder (ie. begin with "\")
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                ' A location without a backslash is read as a dotted path. "data" has no dot, so
                ' it becomes "\data". "data.sub" keeps no leading backslash and becomes
                ' "data\sub".
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            ' If no location specified then use default folder
            ' *************************************************
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' If location specified does not terminate with a "\" then add one
            ' *****************************************************************
            If Right(DBLocation, 1) <> "\" Then
                ' The trailing backslash lets the database file name be appended directly.
                DBLocation = DBLocation & "\"
            End If

            ' Convert coded & to character &
            ' ******************************
            For i = 1 To Len(SrchSQL)
                ' Callers encode & as ^ and < as ` here. Every ^ or ` in the query is turned back,
                ' including ones meant literally.
                If Mid(SrchSQL, i, 1) = "^" Then Mid(SrchSQL, i, 1) = "&"
            Next i
            ' And convert coded < to character <
            For i = 1 To Len(SrchSQL)
                If Mid(SrchSQL, i, 1) = "`" Then Mid(SrchSQL, i, 1) = "<"
            Next i

            ' Opened non-exclusive and read-only. dbPwd supplies the password in the connect
            ' string.
            dbPC = engine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

            'Parse SELECT statement to delete fields to simulate COUNT function and therefore determine total counts of
            'all fields matching criteria. In SELECT statement, COUNT(*) works on dynaset.recordcount but is buggy when used
            'with dbase files
            ' **********************************************************************************************************
            Dim start As Integer = InStr(LCase(SrchSQL), "from ")
            Dim order As Integer = InStr(LCase(SrchSQL), "order by")
            Dim sqlCnt As String
            Dim CountStr As String
            ' The count query keeps the text from "from " up to the character before "order by".
            ' "SELECT a FROM t WHERE x=1 ORDER BY a" becomes "Select Count (*) FROM t WHERE x=1".
            ' If no "from " is found, start is 0 and Mid raises, which lands in the Catch.
            If order > 0 Then
                sqlCnt = "Select Count (*) " & Mid(SrchSQL, start, order - start - 1)
            Else
                sqlCnt = "Select Count (*) " & Mid(SrchSQL, start, Len(SrchSQL) - start + 1)
            End If

            rs = dbPC.OpenRecordset(sqlCnt)
            CountStr = 0
            ' An empty count result leaves the count at "0".
            If rs.RecordCount > 0 Then
                CountStr = rs.Fields(0).Value
            End If

            ' Extract data into table-leaves
            ' *******************************
            rs = dbPC.OpenRecordset(SrchSQL)

            ' now move to last record in recordset so all records are counted
            ' ***************************************************************
            If rs.RecordCount > 0 Then
                ' DAO reports RecordCount only for rows visited so far, so moving to the last row
                ' makes it complete. The check skips moving on an empty recordset.
                rs.MoveFirst()
                rs.MoveLast(0)
            End If

            Dim nFlds As Integer = rs.Fields.Count
            Dim nRecs As Integer = rs.RecordCount

            ' +1 to allow for record count
            Dim fldNames(nFlds) As String
            ' Array bounds are upper bounds, so each array has nFlds+1 slots: slot 0 holds the
            ' count and slots 1 to nFlds hold the fields.
            Dim fldTypes(nFlds) As String
            Dim fldSizes(nFlds) As String
            Dim totals(3) As String

            ' Get field names
            ' ***************
            Dim eachfld As DAO.Field
            i = 0
            ' Str turns the count into a number string with a leading space, which Trim removes.
            fldNames(i) = Trim(Str(CountStr))
            For Each eachfld In rs.Fields
                i += 1
                fldNames(i) = eachfld.Name
            Next eachfld
            totals(0) = String.Join("~_", fldNames)

            i = 0
            fldTypes(i) = Trim(Str(CountStr))
            For Each eachfld In rs.Fields
                i += 1
                fldTypes(i) = Trim(eachfld.Type)
            Next eachfld
            totals(1) = String.Join("~_", fldTypes)
            i = 0
            fldSizes(i) = Trim(Str(CountStr))
            For Each eachfld In rs.Fields
                i += 1
                fldSizes(i) = Trim(eachfld.Size)
            Next eachfld
            totals(2) = String.Join("~_", fldSizes)
            ReturnStr = String.Join("~|", totals)

            rs.Close()
            dbPC.Close()
            GetFieldsDX = ReturnStr
        Catch ex As Exception
            ' rs and dbPC may still be Nothing here, depending on how far the Try got.
            PBS.CloseAll(rs, dbPC)
            GetFieldsDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Takes table names separated by "~~" and returns three DX rows per table: names, type codes
    ''' and sizes, joined by "~|". Tables are joined by "~~". Slot 0 holds the field count in the
    ''' names row and the fixed values "1" and "2" in the type and size rows. A table with fields ID
    ''' and Name starts "2~_ID~_Name~|1~_".
    ''' </summary>
    Public Function GetTableFieldsDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim engine As New DAO.DBEngine
        Dim fld As DAO.Field
        Dim db_path As DAO.Database = Nothing
        Dim i As Integer
        Dim colSep As String = Chr(149)
        Dim TableNames() As String
        Dim ReturnStr As String = ""
        Dim CompleteReturnStr As String = ""
        sqlCmd = sqlCmd.Replace("~~", colSep)
        ' Replacing "~~" with one character lets Split break the list on a single Char.
        TableNames = sqlCmd.Split(colSep)

        Try
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If

            'If location begins with "./" then assume current working directory
            ' ******************************************************************************************************************************
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            'If drive not specified then switch to root folder (ie. begin with "\")
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            ' If no location specified then use default folder
            ' *************************************************
            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If

            ' If location specified does not terminate with a "\" then add one
            ' *****************************************************************
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            ' Opened non-exclusive and read-only, because only TableDefs are read.
            db_path = engine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            Dim tablen As String = ""
            For j As Integer = 0 To TableNames.Length - 1
                tablen = TableNames(j)
                i = 0
                ' A name missing from TableDefs raises. The whole call then returns "!" plus the
                ' message, and output built for earlier tables is dropped.
                Dim nFlds As Integer = db_path.TableDefs(tablen).Fields.Count
                Dim fldNames(nFlds) As String
                Dim fldTypes(nFlds) As String
                Dim fldSizes(nFlds) As String
                Dim totals(2) As String
                fldNames(i) = Trim(Str(nFlds))
                fldTypes(i) = "1"
                fldSizes(i) = "2"

                For Each fld In db_path.TableDefs(tablen).Fields
                    i += 1
                    fldNames(i) = Trim(fld.Name)
                    fldTypes(i) = Trim(fld.Type)
                    fldSizes(i) = Trim(fld.Size)
                Next

                totals(0) = String.Join("~_", fldNames)
                totals(1) = String.Join("~_", fldTypes)
                totals(2) = String.Join("~_", fldSizes)
                ReturnStr = String.Join("~|", totals)
                ' The "~~" separator goes before every table except the first.
                If j = 0 Then
                    CompleteReturnStr += ReturnStr
                Else
                    CompleteReturnStr += "~~" & ReturnStr
                End If
            Next j
            db_path.Close()
            GetTableFieldsDX = CompleteReturnStr
        Catch ex As Exception
            PBS.CloseAll(db_path)
            GetTableFieldsDX = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' SQL Server counterpart of GetFieldsDX, connecting through strCon. It uses the same three-row
    ''' layout, but no rows are counted: slot 0 holds "RecordCount" in the names row and "0" in the
    ''' other two rows. Types are .NET type names such as "Int32". Sizes come from
    ''' DataColumn.MaxLength, which is -1 for columns without a length limit.
    ''' </summary>
    Public Function GetFieldsSQLDX(ByVal strSql As String) As String
        strSql = strSql.Replace("^", "&")
        strSql = strSql.Replace("`", "<")
        Dim con As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim adp As SqlClient.SqlDataAdapter
        Dim ds As DataSet
        Dim dt As DataTable
        con = New SqlClient.SqlConnection(strCon)
        cmd = New SqlClient.SqlCommand(strSql, con)
        cmd.CommandTimeout = 30
        adp = New SqlClient.SqlDataAdapter
        'Sets the Select Command object for the DataAdapter
        adp.SelectCommand = cmd
        'Opens the connection for further processing
        con.Open()

        ' con.Open runs before this Try, so a connection failure raises to the caller instead of
        ' returning a "!" string. con.Close after the Try runs both on success and after a caught
        ' error.
        Try
            Dim ReturnStr As String
            ds = New DataSet
            dt = New DataTable
            ' FillSchema reads only the column metadata of the result, not its rows. "Product"
            ' only names the DataSet table, which is read back as Tables(0).
            adp.FillSchema(ds, SchemaType.Mapped, "Product")
            'Populates the DataTable object with the schema of the table
            dt = ds.Tables(0)
            Dim totals(2) As String
            Dim fields(dt.Columns.Count) As String
            Dim i As Integer
            fields(0) = "RecordCount"
            For i = 0 To dt.Columns.Count - 1
                fields(i + 1) = dt.Columns(i).ColumnName
            Next i
            totals(0) = String.Join("~_", fields)
            ' Assigning 0 to a String slot stores "0".
            fields(0) = 0
            For i = 0 To dt.Columns.Count - 1
                fields(i + 1) = dt.Columns(i).DataType.Name
            Next i
            totals(1) = String.Join("~_", fields)
            fields(0) = 0
            For i = 0 To dt.Columns.Count - 1
                fields(i + 1) = dt.Columns(i).MaxLength
            Next i
            totals(2) = String.Join("~_", fields)
            ReturnStr = String.Join("~|", totals)
            GetFieldsSQLDX = ReturnStr
        Catch ex As Exception
            GetFieldsSQLDX = "!" & ex.Message
        End Try
        con.Close()
    End Function

    ''' <summary>
    ''' Rebuilds a DataTable of string columns from DX text. The first record gives the column names
    ''' and later records give the values. Slot 0 of each record is skipped, which matches the
    ''' leading count or label slot written by GetFieldsDX and GetFieldsSQLDX. "3~_ID~_Name~|x~_7~_
    ''' Bob " gives columns ID and Name and one row (7, "Bob").
    ''' </summary>
    Public Function fnCreateDataTable(ByVal dx As String) As DataTable
        Dim drSep As Char = Chr(149)
        Dim fldSep As Char = Chr(151)
        Dim recSep As Char = Chr(155)
        ' "~~" is converted but never split on, so it stays inside values as that character.
        dx = dx.Replace("~~", drSep)
        dx = dx.Replace("~_", fldSep)
        dx = dx.Replace("~|", recSep)
        Dim recs() As String = dx.Split(recSep)
        Dim flds() As String = recs(0).Split(fldSep)
        Dim vals() As String
        Dim nRecs As Integer
        Dim nFlds As Integer
        Dim dt As New DataTable("dt")
        Dim dr As DataRow
        For nFlds = 1 To flds.Length - 1
            ' Duplicate header names make Columns.Add throw a DuplicateNameException.
            dt.Columns.Add(flds(nFlds), Type.GetType("System.String"))
        Next nFlds
        For nRecs = 1 To recs.Length - 1
            vals = recs(nRecs).Split(fldSep)
            dr = dt.NewRow
            ' A record with fewer fields than the header leaves its later columns DBNull. A record
            ' with more fields throws when indexing flds, and nothing here catches it.
            For nFlds = 1 To vals.Length - 1
                dr(flds(nFlds)) = Trim(If(vals(nFlds) Is Nothing, "", vals(nFlds)))
            Next nFlds
            dt.Rows.Add(dr)
        Next nRecs
        fnCreateDataTable = dt
    End Function

    ''' <summary>
    ''' Reads the barcode in the first record of table Info, increments it, saves it back and
    ''' returns it with a check digit appended. It returns "" when the stored value is unusable, and
    ''' "!" plus the message on errors after the database opens.
    ''' </summary>
    Public Function assignNextBarcode(ByVal dbLocation As String, ByVal db As String) As String
        Dim engine As New DAO.DBEngine

        ' Default directory is same frlder as server code
        ' ********************************************************************************
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory

        'If location begins with "./" then assume current working directory
        ' ******************************************************************************************************************************
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        'If drive not specified then switch to root folder (ie. begin with "\")
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            ' Replaces every dot at once, which gives the same result as the character loops in
            ' the other two methods.
            dbLocation = dbLocation.Replace(".", "\")
        End If

        ' If no location specified then use default folder
        ' *************************************************
        If dbLocation = "" Then dbLocation = "c:\pbsvb"

        ' If location specified does not terminate with a "\" then add one
        ' *****************************************************************
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Dim db_path As DAO.Database
        Dim rs As DAO.Recordset = Nothing
        Dim BarCode As String = ""
        ' The process's current directory and drive move to the database folder here and are
        ' restored on both exit paths below.
        Dim savedDir As String = CurDir()
        ChDir(dbLocation)
        ' The drive is changed only when the location starts with a drive letter such as "c:".
        If Mid(dbLocation, 2, 1) = ":" Then
            ChDrive(Mid(dbLocation, 1, 1))
        End If
        Try
            ' Opened non-exclusive and writable, because the counter is updated. A failed open is
            ' retried once after repeating ChDir. A second failure is not caught here and raises
            ' to the caller.
            db_path = engine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
        Catch dberr As Exception
            ChDir(dbLocation)
            db_path = engine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
        End Try

        Try
            rs = db_path.OpenRecordset("Select BarcodeNo from Info")
            Dim cont As Boolean
            cont = False
            Dim i As Integer
            Dim validbar As String
            i = 0
            validbar = Trim(rs.Fields("BarcodeNo").Value & "")
            ' The first three characters must give a positive number. Values of 7 or 8 characters
            ' are cut to 7, and values of 12 or 13 are cut to 12, which drops any check digit.
            ' Other lengths leave cont False, return "" and leave the stored value untouched.
            If Val(Mid(validbar, 1, 3)) > 0 Then
                'check for len=8
                If Len(validbar) = 7 Or Len(validbar) = 8 Then
                    validbar = Mid(validbar, 1, 7)
                    cont = True
                End If
                If Len(validbar) = 12 Or Len(validbar) = 13 Then
                    validbar = Mid(validbar, 1, 12)
                    cont = True
                End If
            End If
            'this is where we decide we have a good start barcode number..
            If cont = True Then
                EditRec(rs)
                rs.Fields("BarcodeNo").Value = Val(validbar) + 1
                UpdateRec(rs)
                ' The field is read back after the update, so the checksum uses the value the
                ' field actually holds.
                validbar = Trim(rs.Fields("BarcodeNo").Value & "")
                Dim chksum As String = ""
                Dim digcount As Integer = 0
                Dim total As Integer = 0
                ' Uses the EAN-13 weighting: odd positions count once and even positions count
                ' three times. The check digit is 10 minus the total mod 10, with 10 becoming 0.
                ' For 400638133393, the total is 20 + 3×23 = 89, giving 4006381333931.
                If Len(validbar) = 12 Then
                    i = 1
                    Do
                        digcount = Val(Mid(validbar, i, 1))
                        If (i Mod 2) = 0 Then
                            total += digcount * 3
                        Else
                            total += digcount
                        End If
                        i = i + 1
                    Loop Until i > 12
                    chksum = Trim(Str(10 - (total Mod 10)))
                    If chksum = "10" Then chksum = "0"
                End If
                'check for length=8 chars
                If Len(validbar) = 7 Then
                    ' Mod 10, the weights 7 and 9 equal -3 and -1, so the last digit of the total
                    ' is the EAN-8 check digit. 9638507 gives 63+54+21+72+35+0+49 = 294, so
                    ' 96385074.
                    total = (Asc(Mid(validbar, 1, 1)) - 48) * 7
                    i = 2
                    Do
                        total += (Asc(Mid(validbar, i, 1)) - 48) * 9
                        total += (Asc(Mid(validbar, i + 1, 1)) - 48) * 7
                        i = i + 2
                    Loop Until i > 6
                    chksum = Right(Str(total), 1)
                End If
                ' If the increment changes the digit count, as with 9999999 to 10000000, neither
                ' branch runs and the number is returned with no check digit.
                BarCode = validbar & chksum
            Else
                BarCode = ""
            End If
            rs.Close()
            db_path.Close()
            'Return # to msvb property.. reset diskdriver & directory
            ChDir(savedDir)
            If Mid(savedDir, 2, 1) = ":" Then
                ChDrive(Mid(savedDir, 1, 1))
            End If
            assignNextBarcode = BarCode
        Catch ex As Exception
            PBS.CloseAll(rs, db_path)
            ' The error path returns to the saved directory, just as the success path does above.
            PBS.RestoreDirQuiet(savedDir)
            assignNextBarcode = "!" & ex.Message
        End Try
    End Function
#End Region

End Class
