Imports System.Web
Imports System.Web.Mail
Imports System.Reflection
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Net
Imports Microsoft.Reporting.WebForms
Imports System.Drawing.Printing
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports GemBox.Spreadsheet
Imports System.Object
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Inserts one PartList row for each line of dx, all sharing one newly allocated list number,
    ''' and returns that number as text, or "!" followed by the error message. The counter bump and
    ''' every inserted row happen inside a single engine transaction, so a failure part-way through
    ''' leaves none of them behind.
    ''' </summary>
    Public Function UpdatePartListDX(ByVal dx As String, ByVal DBLocation As String) As String
        UpdatePartListDX = ""

        Dim daoDBEngine As New DAO.DBEngine
        Dim dbPosition As Integer = 0

        Dim Rst As DAO.Recordset = Nothing
        Dim Rst1 As DAO.Recordset = Nothing
        Dim Rst2 As DAO.Recordset = Nothing

        Dim DB As DAO.Database = Nothing
        Dim DB1 As DAO.Database = Nothing

        Try
            Dim Status As Integer

            Dim ctr As Integer
            Dim I As Integer

            Dim Ln() As String
            Dim Part As String
            Dim Description As String
            Dim Brand As String
            Dim BarCode As String
            Dim SKU As String

            Dim Reference As String
            Dim OrderNo As String
            Dim CustCode As String
            Dim DelAd1 As String
            Dim DelAd2 As String
            Dim DelAd3 As String

            Dim Qty As Single
            Dim Price As Double
            Dim RefPrice As Double
            Dim Nett As Double
            Dim Cost As Double
            Dim PartListNo As Single
            Dim lne As Integer

            Dim Supplier As String
            Dim CustomerName As String

            Dim LnArray() As String
            Dim Dlmtd As String
            Dim dlmtr As String
            Dim eolMarker As String
            Dim dbLocPos As Integer

            ' A location without any backslash is turned into a path. A name with no dot gets a
            ' leading "\", then each dot becomes "\". So "pbsvb" becomes "\pbsvb" and "data.pbsvb"
            ' becomes "data\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                dbLocPos = Len(DBLocation)
                For ctr = 1 To dbLocPos
                    'check to see if there is a period in the location
                    If Mid(DBLocation, ctr, 1) = "." Then
                        Mid(DBLocation, ctr, 1) = "\"
                    End If
                Next
            End If

            ' An empty location, given or left after the step above, falls back to the default
            ' folder.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            DB = daoDBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
            DB1 = daoDBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

            Rst = DB.OpenRecordset("Info")
            Rst2 = DB.OpenRecordset("BusInfo")
            Rst1 = DB.OpenRecordset("PartList")
            Rst1.Index = "PRefLine"

            ' dbPosition becomes -1 only after BeginTrans has run, so the Catch rolls back only a
            ' transaction that was actually started.
            daoDBEngine.BeginTrans()
            dbPosition = -1

            Rst.MoveFirst()
            ' The date on the first Info record is stamped on every new row as day/month/year
            ' text.
            Dim invdate As Object = Format(Rst.Fields("Pbsdate").Value, "dd/MM/yyyy")


            Dlmtd = Chr(149) '"~~"
            dlmtr = Chr(151) '"~_"
            eolMarker = Chr(155)

            ' Each two-character marker is swapped for a single character so that it can be passed
            ' to Split, which splits on one character here.
            dx = dx.Replace("~~", Dlmtd)
            dx = dx.Replace("~_", dlmtr)
            dx = dx.Replace("~|", eolMarker)

            ' The loop below starts at index 1, so element 0 (the text before the first "~|") is
            ' never stored. "hdr~|r1~|r2" stores r1 and r2. Text with no "~|" stores nothing,
            ' allocates no number and returns "0".
            LnArray = dx.Split(eolMarker)

            PartListNo = 0

            For I = 1 To LnArray.GetUpperBound(0)

                ' Each line must split into at least 19 fields (indexes 0 to 18). A shorter line
                ' raises an index error, which the Catch turns into a rollback and an "!" result.
                Ln = LnArray(I).Split(dlmtr)

                ' The BusInfo counter is read, incremented and saved once, on the first stored
                ' line, so every row of this call shares it. A stored value of 41 gives 42 on each
                ' row, and "42" is returned.
                If I = 1 Then

                    If EditRec(Rst2) = False Then
                        Throw New Exception("Error-Edit " & Rst2.Name & "-" & errorMessage)
                    Else
                        ' Null & "" is "", and Val of "" is 0, so an empty counter makes the first
                        ' list number 1.
                        PartListNo = Val(Rst2.Fields("PartListNo").Value & "") + 1

                        Rst2.Fields("PartListNo").Value = PartListNo

                        If UpdateRec(Rst2) = False Then
                            Throw New Exception("Error-Update " & Rst2.Name & "-" & errorMessage)
                        End If
                    End If
                End If

                ' Val turns non-numeric text into 0 for the line number, quantity, prices and cost
                ' instead of failing.
                lne = Val(Ln(0))
                CustCode = Trim(Ln(1))
                DelAd1 = Trim(Ln(2))
                DelAd2 = Trim(Ln(3))
                DelAd3 = Trim(Ln(4))

                ' Reference and the part, description, brand, barcode and SKU values keep their
                ' surrounding spaces. Customer code, delivery lines, order number, supplier and
                ' customer name are trimmed.
                Reference = Ln(5)
                OrderNo = Trim(Ln(6))

                Part = Ln(7)
                Description = Ln(8)
                Brand = Ln(9)
                BarCode = Ln(10)
                SKU = Ln(11)
                Qty = Val(Ln(12))
                RefPrice = Val(Ln(13))
                Price = Val(Ln(14))
                Nett = Val(Ln(15))
                Cost = Val(Ln(16))
                Supplier = Trim(Ln(17))
                CustomerName = Trim(Ln(18))

                Status = LnArray.GetUpperBound(0)

                If AddNewRec(Rst1) = False Then
                    Throw New Exception("Error-EditRec" & Rst1.Name & "-" & errorMessage)
                Else
                    Rst1.Fields("PartListNo").Value = PartListNo
                    ' Reference, OrderNo, Supplier and CustomerName are written only when
                    ' non-empty, leaving the new record's default value otherwise.
                    If Reference > "" Then Rst1.Fields("Reference").Value = Reference
                    Rst1.Fields("Lne").Value = lne
                    Rst1.Fields("Part").Value = Part
                    Rst1.Fields("Description").Value = Description
                    Rst1.Fields("Brand").Value = Brand
                    Rst1.Fields("BarCode").Value = BarCode
                    Rst1.Fields("SKU").Value = SKU
                    Rst1.Fields("Qty").Value = Qty
                    Rst1.Fields("Price").Value = Price
                    Rst1.Fields("RefPrice").Value = RefPrice
                    Rst1.Fields("Nett").Value = Nett
                    Rst1.Fields("Cost").Value = Cost
                    Rst1.Fields("Date").Value = invdate
                    If OrderNo > "" Then Rst1.Fields("OrderNo").Value = OrderNo
                    Rst1.Fields("CustCode").Value = CustCode
                    Rst1.Fields("DelAd1").Value = DelAd1
                    Rst1.Fields("DelAd2").Value = DelAd2
                    Rst1.Fields("DelAd3").Value = DelAd3
                    Rst1.Fields("ReportCode").Value = "POL"
                    If Supplier > "" Then Rst1.Fields("Supplier").Value = Supplier
                    If CustomerName > "" Then Rst1.Fields("CustomerName").Value = CustomerName

                    If UpdateRec(Rst1) = False Then
                        Throw New Exception("Error-Update " & Rst1.Name & "-" & errorMessage)
                    End If
                End If

            Next

            ' The commit comes only after every line has been added, so the counter change and the
            ' rows become visible together.
            daoDBEngine.CommitTrans(0)

            Rst2.Close()
            Rst.Close()
            Rst1.Close()
            DB.Close()
            DB1.Close()

            ' Str puts a leading space before a non-negative number, which Trim removes, so 42 is
            ' returned as "42".
            Return Trim((Trim(Str(PartListNo))))

        Catch ex As Exception
            ' Rollback discards the counter update and all rows added so far. Each recordset and
            ' database is closed only if it got as far as being opened.
            If dbPosition = -1 Then daoDBEngine.Rollback()

            If Rst2 IsNot Nothing Then Rst2.Close()
            If Rst IsNot Nothing Then Rst.Close()
            If Rst1 IsNot Nothing Then Rst1.Close()
            If DB IsNot Nothing Then DB.Close()
            If DB1 IsNot Nothing Then DB1.Close()

            ' Errors come back as "!" plus the message rather than as an exception, so callers
            ' test the first character.
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the Version of the first AssemblyFileVersionAttribute found on the running assembly.
    ''' When there is none, an exception is thrown instead of an "!" string as most methods here
    ''' return, though the inner message still starts with "!".
    ''' </summary>
    Public Function GetFileVersion() As String
        Dim assembly1 As Assembly
        assembly1 = System.Reflection.Assembly.GetExecutingAssembly
        'Look for a file version attribute
        For Each Attrib As System.Attribute In assembly1.GetCustomAttributes(False)
            If TypeOf Attrib Is System.Reflection.AssemblyFileVersionAttribute Then
                Dim FileVer As AssemblyFileVersionAttribute

                FileVer = CType(Attrib, AssemblyFileVersionAttribute)
                Return FileVer.Version
            End If
        Next
        'Version Attribute not found
        Throw New TargetInvocationException(New System.Collections.Generic.KeyNotFoundException("!Cannot find 'AssemblyFileVersionAttribute'"))
    End Function

    ''' <summary>
    ''' Returns the message behind a fixed prefix, touching no file or database.
    ''' </summary>
    Public Function TestVersion(ByVal msg As String) As String
        TestVersion = "TestVersion:" & msg
    End Function

    ''' <summary>
    ''' Returns the whole text of folderName\fileName. A missing file gives "", the same as an empty
    ''' file. Any error gives "!" plus the message.
    ''' </summary>
    Public Function getFileData(ByVal folderName As String, ByVal fileName As String) As String

        Try

            ' Every "./" in the folder, not only a leading one, is replaced by the application
            ' base directory, so "./data" names the data folder under the application root.
            folderName = folderName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

            If System.IO.File.Exists(folderName & "\" & fileName) = True Then
                Return System.IO.File.ReadAllText(folderName & "\" & fileName)
            Else
                Return ""
            End If

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    Public Function updateFileData(ByVal folderName As String, ByVal fileName As String, ByVal fileData As String) As String

        Dim sw As StreamWriter

        Try

            folderName = folderName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

            ' The old file is removed first because FileMode.CreateNew below fails when the file
            ' already exists.
            If System.IO.File.Exists(folderName & "\" & fileName) = True Then
                System.IO.File.Delete(folderName & "\" & fileName)
            End If

            ' Callers send "&" as "^" and "<" as "`", and these are turned back before writing. As
            ' a result, a literal "^" or "`" in the content is written as "&" or "<".
            fileData = fileData.Replace("^", "&").Replace("`", "<")

            ' Other readers and writers may open the file meanwhile. StreamWriter writes UTF-8
            ' when no encoding is given.
            Using FS As New FileStream(folderName & "\" & fileName, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite)
                sw = New StreamWriter(FS)
                sw.Write(fileData)
                sw.Flush()
                sw.Close()
            End Using

            Return "Success"

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Posts param as a form body to dralerex.aspx on the given server and returns the reply
    ''' decoded as UTF-8, or "!" plus the message. param goes out exactly as given, so its values
    ''' must already be form-encoded.
    ''' </summary>
    Private Function getRemoteFunction(ByVal serverIP As String, ByVal param As String) As String
        Dim WebURI As String

        WebURI = "http://" & serverIP & "/peltalia/dralerex.aspx"

        Try

            Using wc As New WebClient()
                ' With Proxy set to Nothing, the request goes straight to the server, ignoring any
                ' configured proxy.
                wc.Proxy = Nothing
                wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                Dim b As Byte() = Encoding.UTF8.GetBytes(param)
                Dim x As Byte() = wc.UploadData(New Uri(WebURI), "POST", b)
                Return Encoding.UTF8.GetString(x)
            End Using

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes single field values from the dxInfo rows into the Info, PbsInfo and BusInfo tables of
    ''' pbs.mdb, or hands the whole request to another server when remoteServerIP is set. Returns
    ''' "Success" or "!" plus the message.
    ''' </summary>
    Public Function updateInfoFields(ByVal dbLocation As String, ByVal dxInfo As String, ByVal remoteServerIP As String) As String
        Dim param As String

        If remoteServerIP > "" Then

            ' serverIP is sent empty, so a call made with these parameters runs the local branch
            ' instead of forwarding again. dbLocation and dxInfo are appended without encoding.
            param = "f=updateInfoFields" & "&dbLocation=" & dbLocation & "&dxInfo=" & dxInfo & "&serverIP="

            updateInfoFields = getServerDataDX(remoteServerIP, param)
            Exit Function
        End If

        Dim DB As DAO.Database = Nothing

        Dim Rst As DAO.Recordset = Nothing
        Dim Rst1 As DAO.Recordset = Nothing
        Dim Rst2 As DAO.Recordset = Nothing

        Try

            ' This is the same "^" and "`" decoding as updateFileData, applied before the rows are
            ' parsed.
            dxInfo = dxInfo.Replace("^", "&").Replace("`", "<")

            Dim daoDBEngine As New DAO.DBEngine

            Dim dt As New DataTable

            Dim fld As DAO.Field

            ' Each recordset is edited on the record it sits on after opening, which for a freshly
            ' opened recordset is the first one.
            DB = daoDBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            Rst = DB.OpenRecordset("Info")
            Rst1 = DB.OpenRecordset("PbsInfo")
            Rst2 = DB.OpenRecordset("Businfo")

            ' The rows must carry TableName, FieldName and FieldValue columns, since those names
            ' are read below.
            dt = CreateDataTableFromDX(dxInfo)

            For I = 0 To dt.Rows.Count - 1
                Dim fieldName As String = dt.Rows(I).Item("FieldName") & ""
                Dim fieldValue As String = dt.Rows(I).Item("FieldValue") & ""
                Dim tableName As String = LCase(dt.Rows(I).Item("TableName") & "")
                Dim fieldFound As Boolean = False

                ' Only rows tagged "info" (any case) are looked up by field name: Info is searched
                ' first, then PbsInfo, then BusInfo, and the first table that has the field wins.
                ' An unknown name leaves the row on Info, where the Fields lookup throws and the
                ' whole call returns "!".
                If tableName = "info" Then
                    For Each fld In Rst.Fields
                        If LCase(fieldName) = LCase(fld.Name) Then
                            tableName = "info"
                            fieldFound = True
                        End If
                    Next
                    If fieldFound = False Then
                        For Each fld In Rst1.Fields
                            If LCase(fieldName) = LCase(fld.Name) Then
                                tableName = "pbsinfo"
                                fieldFound = True
                            End If
                        Next
                    End If
                    If fieldFound = False Then
                        For Each fld In Rst2.Fields
                            If LCase(fieldName) = LCase(fld.Name) Then
                                tableName = "businfo"
                                fieldFound = True
                            End If
                        Next
                    End If
                End If

                ' A row whose table name is none of info, pbsinfo or businfo matches no block and
                ' is passed over without error.
                If tableName = "info" Then
                    If EditRec(Rst) = False Then
                        Throw New Exception("Error-Edit " & Rst.Name & "-" & errorMessage)
                    End If

                    ' Only yes/no, date and text columns receive the value. A field of any other
                    ' type goes through Edit and Update unchanged.
                    If Rst.Fields(fieldName).Type = DAO.DataTypeEnum.dbBoolean Then 'yes/no
                        Rst.Fields(fieldName).Value = PBS.fnTrue(fieldValue)
                    End If

                    ' A value that IsDate cannot read, including "", stores Null.
                    If Rst.Fields(fieldName).Type = DAO.DataTypeEnum.dbDate Then 'dates
                        Dim x As Object = fieldValue
                        If IsDate(x) Then
                            Rst.Fields(fieldName).Value = CDate(x)
                        Else
                            Rst.Fields(fieldName).Value = DBNull.Value
                        End If
                    End If

                    If Rst.Fields(fieldName).Type = DAO.DataTypeEnum.dbText Then 'texts
                        ' An empty string is stored as Null, not as a zero-length text.
                        If fieldValue = "" Then
                            Rst.Fields(fieldName).Value = DBNull.Value
                        Else
                            Rst.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                    ' Every row is saved by its own Update with no surrounding transaction, so
                    ' rows saved before a failing row stay written.
                    If UpdateRec(Rst) = False Then
                        Throw New Exception("Error-Update " & Rst.Name & "-" & errorMessage)
                    End If
                End If


                ' PbsInfo gets the same per-type handling as Info above.
                If tableName = "pbsinfo" Then
                    If EditRec(Rst1) = False Then
                        Throw New Exception("Error-Edit " & Rst1.Name & "-" & errorMessage)
                    End If

                    If Rst1.Fields(fieldName).Type = DAO.DataTypeEnum.dbBoolean Then 'yes/no
                        Rst1.Fields(fieldName).Value = PBS.fnTrue(fieldValue)
                    End If

                    If Rst1.Fields(fieldName).Type = DAO.DataTypeEnum.dbDate Then 'dates
                        Dim x As Object = fieldValue
                        If IsDate(x) Then
                            Rst1.Fields(fieldName).Value = CDate(x)
                        Else
                            Rst1.Fields(fieldName).Value = DBNull.Value
                        End If
                    End If

                    If Rst1.Fields(fieldName).Type = DAO.DataTypeEnum.dbText Then 'texts
                        If fieldValue = "" Then
                            Rst1.Fields(fieldName).Value = DBNull.Value
                        Else
                            Rst1.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                    If UpdateRec(Rst1) = False Then
                        Throw New Exception("Error-Update " & Rst1.Name & "-" & errorMessage)
                    End If
                End If

                ' BusInfo gets the same per-type handling as Info above.
                If tableName = "businfo" Then
                    If EditRec(Rst2) = False Then
                        Throw New Exception("Error-Edit " & Rst2.Name & "-" & errorMessage)
                    End If

                    If Rst2.Fields(fieldName).Type = DAO.DataTypeEnum.dbBoolean Then 'yes/no
                        Rst2.Fields(fieldName).Value = PBS.fnTrue(fieldValue)
                    End If

                    If Rst2.Fields(fieldName).Type = DAO.DataTypeEnum.dbDate Then 'dates
                        Dim x As Object = fieldValue
                        If IsDate(x) Then
                            Rst2.Fields(fieldName).Value = CDate(x)
                        Else
                            Rst2.Fields(fieldName).Value = DBNull.Value
                        End If
                    End If

                    If Rst2.Fields(fieldName).Type = DAO.DataTypeEnum.dbText Then 'texts
                        If fieldValue = "" Then
                            Rst2.Fields(fieldName).Value = DBNull.Value
                        Else
                            Rst2.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                    If UpdateRec(Rst2) = False Then
                        Throw New Exception("Error-Update " & Rst2.Name & "-" & errorMessage)
                    End If
                End If

            Next

            Rst.Close()
            Rst1.Close()
            Rst2.Close()
            DB.Close()

            Return "Success"

        Catch ex As Exception
            If Rst IsNot Nothing Then Rst.Close()
            If Rst1 IsNot Nothing Then Rst1.Close()
            If Rst2 IsNot Nothing Then Rst2.Close()
            If DB IsNot Nothing Then DB.Close()
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns, as dx text, the SetupOpt option list with each option's table, field name, type,
    ''' size and current value from pbs.mdb attached, or "!" plus the message. When remoteServerIP
    ''' is set, the other server is asked instead.
    ''' </summary>
    Public Function getInfoFields(ByVal dbLocation As String, ByVal remoteServerIP As String) As String

        If remoteServerIP > "" Then
            Dim remoteParameters As String = "f=getInfoFields" & "&dbLocation=" & dbLocation & "&serverIP="

            getInfoFields = getServerDataDX(remoteServerIP, remoteParameters)
            Exit Function
        End If

        Dim daoDBEngine As New DAO.DBEngine

        Dim dx As String
        Dim parameters As String
        Dim NoOfRows As Integer

        Dim DB As DAO.Database

        Dim Rst As DAO.Recordset
        Dim Rst1 As DAO.Recordset
        Dim Rst2 As DAO.Recordset

        Dim dtTmp As DataTable

        Dim dt As DataTable
        Dim dv As DataView

        Dim dtrow As DataRow

        Dim dsTemp As DataSet

        Dim fld As DAO.Field

        Dim foundRow As Integer

        dsTemp = New DataSet

        Try
            dx = ""
            NoOfRows = 0
            'get the fields from setupopt
            parameters = "Select * from SetupOpt order by Category,SortOrder,Description"
            ' The option list always comes from pbz.mdb under "\pbsvb", whatever dbLocation is. A
            ' DataSetName starting with "!" marks a failed read and is rethrown so its text
            ' reaches the caller.
            dsTemp = GetPBSDataDS(parameters, "\pbsvb", "pbz.mdb", 0, True, "", "", False)

            If Mid(dsTemp.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsTemp.DataSetName)
            End If

            dtTmp = dsTemp.Tables(0)
            ' These columns are filled from the matching field below. NewFieldValue starts equal
            ' to FieldValue.
            dtTmp.Columns.Add("TableName")
            dtTmp.Columns.Add("FieldName")
            dtTmp.Columns.Add("FieldType")
            dtTmp.Columns.Add("FieldSize")
            dtTmp.Columns.Add("FieldValue")
            dtTmp.Columns.Add("NewFieldValue")

            dt = New DataTable
            dt.Columns.Add("TableName")
            dt.Columns.Add("FieldName")
            dt.Columns.Add("FieldType")
            dt.Columns.Add("FieldSize")
            dt.Columns.Add("FieldValue")

            dx = "Recordcount ~_Table~_Name~_Type ~_Value"

            DB = daoDBEngine.OpenDatabase(dbLocation & "\pbs.mdb")

            Rst = DB.OpenRecordset("Info")
            Rst1 = DB.OpenRecordset("PbsInfo")
            Rst2 = DB.OpenRecordset("Businfo")

            ' Every field of the three tables is listed with its value on the current (first)
            ' record. Only Info dates are turned into dd/MM/yyyy; PbsInfo and BusInfo values pass
            ' through as stored.
            For Each fld In DB.TableDefs("Info").Fields
                dtrow = dt.NewRow
                dtrow.Item("TableName") = "Info"
                dtrow.Item("FieldName") = fld.Name
                dtrow.Item("FieldType") = fld.Type
                dtrow.Item("FieldSize") = fld.Size
                If fld.Type = DAO.DataTypeEnum.dbDate Then
                    If IsDate(Rst.Fields(fld.Name).Value) Then
                        dtrow.Item("FieldValue") = Format(Rst.Fields(fld.Name).Value, "dd/MM/yyyy")
                    Else
                        dtrow.Item("FieldValue") = Rst.Fields(fld.Name).Value
                    End If
                Else
                    dtrow.Item("FieldValue") = Rst.Fields(fld.Name).Value
                End If

                dt.Rows.Add(dtrow)
            Next

            For Each fld In DB.TableDefs("PBSInfo").Fields
                dtrow = dt.NewRow
                dtrow.Item("TableName") = "PbsInfo"
                dtrow.Item("FieldName") = fld.Name
                dtrow.Item("FieldType") = fld.Type
                dtrow.Item("FieldSize") = fld.Size
                dtrow.Item("FieldValue") = Rst1.Fields(fld.Name).Value
                dt.Rows.Add(dtrow)
            Next

            For Each fld In DB.TableDefs("BusInfo").Fields
                dtrow = dt.NewRow
                dtrow.Item("TableName") = "BusInfo"
                dtrow.Item("FieldName") = fld.Name
                dtrow.Item("FieldType") = fld.Type
                dtrow.Item("FieldSize") = fld.Size
                dtrow.Item("FieldValue") = Rst2.Fields(fld.Name).Value
                dt.Rows.Add(dtrow)
            Next

            Rst.Close()
            Rst1.Close()
            Rst2.Close()
            DB.Close()

            dv = dt.DefaultView
            ' Sorting the view on FieldName lets Find search by name. The table is not part of the
            ' key, so a name present in more than one table matches just one of those rows.
            dv.Sort = "FieldName"

            foundRow = 0
            ' Each option's dataField is looked up in the view, and Find gives -1 when no row
            ' matches.
            For I = 0 To dtTmp.Rows.Count - 1
                'find the field in dt
                foundRow = dv.Find(dtTmp.Rows(I).Item("dataField"))
                If foundRow > -1 Then
                    dtTmp.Rows(I).Item("TableName") = dv.Item(foundRow).Item("TableName")
                    dtTmp.Rows(I).Item("FieldName") = dv.Item(foundRow).Item("FieldName")
                    dtTmp.Rows(I).Item("FieldType") = dv.Item(foundRow).Item("FieldType")
                    dtTmp.Rows(I).Item("FieldSize") = dv.Item(foundRow).Item("FieldSize")
                    dtTmp.Rows(I).Item("FieldValue") = dv.Item(foundRow).Item("FieldValue")
                    dtTmp.Rows(I).Item("NewFieldValue") = dv.Item(foundRow).Item("FieldValue")
                Else
                    ' One option naming a field absent from all three tables fails the whole call
                    ' with "<name> not found...".
                    Throw New Exception(dtTmp.Rows(I).Item("dataField") & " not found...")
                End If
            Next

            ' Column 0 is passed to CreateDXFromDataTable along with the filled option table to
            ' produce the returned text.
            dx = CreateDXFromDataTable(dtTmp, 0)
            getInfoFields = dx
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Downloads WebURI into folderName and, when extractToFolder is not blank, unzips the file
    ''' there. Returns "Success", the "!" text from ExtractZipFile, or "!" plus the message.
    ''' </summary>
    Public Function CopyRemoteFile(ByVal WebURI As String, ByVal folderName As String, ByVal extractToFolder As String) As String
        Try

            folderName = folderName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
            extractToFolder = extractToFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

            Dim client As New WebClient()
            Dim fileName As String

            ' LastIndexOf is zero-based and Mid is one-based, so +2 starts just after the last
            ' "/". For ".../files/upd.zip" the name is "upd.zip", and longer names are cut to 100
            ' characters.
            fileName = Mid(WebURI, WebURI.LastIndexOf("/") + 2, 100)
            client.DownloadFile(WebURI, folderName & "\" & fileName)

            ' A blank target folder means the download is only saved, not extracted.
            If Trim(extractToFolder) > "" Then
                Dim result As String = ExtractZipFile(folderName & "\" & fileName, extractToFolder, "")

                If Mid(result, 1, 1) = "!" Then
                    Return result
                End If
            End If

            Return "Success"

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the last write time as "yyyy/MM/dd HH:mm" on a 24-hour clock. There is no Try here,
    ''' so errors reach the caller instead of coming back as "!" text. With no As clause, the result
    ''' is typed Object.
    ''' </summary>
    Public Function getFileDate(ByVal folderName As String, ByVal fileName As String)
        folderName = folderName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

        Return System.IO.File.GetLastWriteTime(folderName & "\" & fileName).ToString("yyyy/MM/dd HH:mm")
    End Function

End Class
