Public Class UpdatePbsData
    '21    2014 APR      changed subroutine "UpdatePBSDataDX" to call PBS.DeleteRec when deleting rows.
    '20    2014 FEB 15   corrected error reporting message when DeleteRec or EditRec fails.
    Public Event StatusChanged(value As String)
    Dim _dbLocation As String
    Dim _dxTransaction As String
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Dim _Status As String
    Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Dim _PostingUID As Double
    Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    Dim _TransactionID As String
    Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Dim dataO() As String
    Dim dbPwd As String = "YOUR_DB_PASSWORD"
    Dim dbOpen As Boolean = False
    Dim DBEngine As New DAO.DBEngine
    Public Sub ProcessTransaction()
        Dim dxStr As String
        Dim dxTableList As String
        Dim mtd As String
        Dim errorChar As String = Chr(156)
        Try
            dxStr = _dxTransaction.Replace("||", errorChar)
            dxTableList = dxStr.Split(errorChar)(0)
            mtd = dxStr.Split(errorChar)(1)
            Dim resultStr As String = UpdatePBSDataDX(mtd, dxTableList, _dbLocation, "pbs.mdb")
            If Left(resultStr, 1) = "!" Then Status = resultStr
        Catch ex As Exception
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Function UpdatePBSDataDX(dx As String, dxTable As String, dbLocation As String, db As String) As String
        'purpose of this procedure is to save selected data to the PBS.mdb database
        'on the first entry in a postage transaction.
        Dim responseStr As String
        Dim DBEngine As New DAO.DBEngine
        Dim intError As Integer = 0
        Dim rcdSet1 As DAO.Recordset
        Dim rcdSet2 As DAO.Recordset
        Dim r, num, maxNum As Integer
        Dim fldName As String
        'IMPORTANT: Replace '~~' with '<' to turn a value sent from 'callWebService' into a delimiter.
        '           This is needed to differentiate between a value in a field that contains Html (aa<bb)
        '           and an Html '<' which is a delimiter.
        Dim workDX As String
        Dim dxItem(), dxTableItem() As String, dxField() As String
        Dim FDELIM As String = Chr(149)
        Dim VDELIM As String = Chr(151)
        Dim NULLVALUE As String = Chr(155)
        'make 3 cj expression delimiters.
        'FDELIM is placed a '~~' in the string.   strO replaces "~~" with '<'
        'VDELIM is placed a '~_' in the string.   strO replaces "~_" with '>'
        'NULLVALUE is placed a '~|' in the string.  strO replaces "~|" with '/'
        workDX = dx
        dx = dx.Replace("`", "<")
        dx = dx.Replace("^", "&")
        '---------------------------------------------------------------------------
        'replace 3 temporary delimiters with the Chr$() function equivalent.
        dxTable = dxTable.Replace("~~", FDELIM)
        dx = dx.Replace("~~", FDELIM)
        dx = dx.Replace("~_", VDELIM)
        dx = dx.Replace("~|", NULLVALUE)
        dxTableItem = dxTable.Split(FDELIM)
        dxItem = dx.Split(FDELIM)
        '-----------------------------------------------------------------------------
        'make sure diractory has a \ at the end.
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        'end block.
        '-----------------------------------------------------------------------------
        'process response from browser.
        '  dx = formatted string to transfer data from browser to server
        '  dxTable = formatted string to transfer list of tables in the transaction to the server
        '  the string of data transfered from browser to server is separated into records and fields
        '  each field has a field name and value.
        'Sample dx string from the browser:     25ab|flat_rate~R0Y0915ENV.tif~R0Y3521ENV.tif|
        'field delimiters: 125=}     126=~   149=•   155=▒  
        Dim db1 As DAO.Database = Nothing
        Try
            Dim fld, addUID As Integer
            Dim rcdData(), fldData() As String
            '-----------------------------
            '-----------------------------
            'begin transaction
            'open database
            'process each table
            'commit transaction, if error, rollback transaction.
            ' all tables in the transaction must pass or fail as a group.
            '-----------------------------
            'handle multiple rcd and fields
            '-----------------------------
            db1 = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
            DBEngine.BeginTrans()   ' begin transaction
            intError = -1
            For r = 0 To dxItem.Length - 1
                rcdData = dxItem(r).Split(NULLVALUE)
                addUID = 0
                fldData = rcdData(0).Split(VDELIM) 'data in first row is the table name, followed by field names.
                addUID = fldData.Length
                ReDim dxField(addUID)
                For fld = 0 To addUID - 1
                    dxField(fld) = fldData(fld)
                Next
                maxNum = rcdData.GetUpperBound(0)
                rcdSet1 = db1.OpenRecordset(dxTableItem(r))
                rcdSet1.Index = "UID"
                '-----------------------------
                'each row (after 0) is a record.
                '-----------------------------
                For num = 1 To maxNum
                    fldData = rcdData(num).Split(VDELIM)
                    addUID = fldData.GetUpperBound(0) + 1
                    If fldData.Length < 2 Then Continue For
                    '-----------------------------
                    'if first field is numeric and negative, delete record with that uid.
                    '-----------------------------
                    If Val(fldData(0)) < 0 Then
                        rcdSet1.Seek("=", Val(fldData(0)) * -1)
                        If rcdSet1.NoMatch = False Then
                            If PBS.DeleteRec(rcdSet1) = False Then
                                Throw New System.Exception("Error-Deleting " & rcdSet1.Name & "-" & PBS.errorMessage)
                            End If
                        End If
                        '-----------------------------
                        'if first field is positive and numeric, edit record with that uid.
                        '-----------------------------
                    Else
                        If Val(fldData(0)) > 0 Then
                            rcdSet1.Seek("=", Val(fldData(0)))
                            If rcdSet1.NoMatch = False Then
                                If PBS.EditRec(rcdSet1) = False Then Throw New System.Exception("Error-Edit " & rcdSet1.Name & "-" & PBS.errorMessage)
                            Else
                                Throw New System.Exception("Error Updating: " & rcdSet1.Name & "-UID:" & Trim$(Str$(fldData(0))) & " not found...")
                            End If
                            '-----------------------------
                            'if first field is zero or null, add a new record.
                            '-----------------------------
                        Else
                            If PBS.AddNewRec(rcdSet1) = False Then Throw New System.Exception("Error-AddNew " & rcdSet1.Name & "-" & PBS.errorMessage)
                        End If
                        '-----------------------------
                        'update fields in new or edited record
                        '-----------------------------
                        For fld = 0 To addUID - 1
                            fldName = LCase(dxField(fld))
                            If fldName <> "uid" And fldName <> "recordcount" Then
                                If rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbText Then
                                    If fldData(fld) > "" Then
                                        rcdSet1.Fields(fldName).Value = Trim$(Left$(fldData(fld), rcdSet1.Fields(fldName).Size))
                                    Else
                                        rcdSet1.Fields(fldName).Value = DBNull.Value
                                    End If
                                ElseIf rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbLong Or rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbCurrency Or rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbSingle Or rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbDouble Then
                                    rcdSet1.Fields(fldName).Value = Val(fldData(fld))
                                ElseIf rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                                    If IsDate(fldData(fld)) = True Then rcdSet1.Fields(fldName).Value = fldData(fld)
                                ElseIf rcdSet1.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                                    If LCase(fldData(fld)) = "true" Or Val(fldData(fld)) = -1 Then
                                        rcdSet1.Fields(fldName).Value = -1
                                    Else
                                        rcdSet1.Fields(fldName).Value = 0
                                    End If
                                Else
                                    rcdSet1.Fields(fldName).Value = fldData(fld)
                                End If
                            End If
                        Next
                        If PBS.UpdateRec(rcdSet1) = False Then Throw New System.Exception("Error-Update " & rcdSet1.Name & "-" & PBS.errorMessage)
                    End If
                Next
                rcdSet1.Close()
            Next
            rcdSet2 = db1.OpenRecordset("BusInfo") ' get last uid
            If PBS.EditRec(rcdSet2) = False Then Throw New System.Exception("Error-Edit " & rcdSet2.Name & "-" & PBS.errorMessage)
            rcdSet2.Fields("LastPostingUID").Value = Val(rcdSet2.Fields("LastPostingUID").Value & "") + 1
            _PostingUID = rcdSet2.Fields("LastPostingUID").Value
            If PBS.UpdateRec(rcdSet2) = False Then Throw New System.Exception("Error-Update " & rcdSet2.Name & "-" & PBS.errorMessage)
            rcdSet2.Close()
            DBEngine.CommitTrans()
            db1.Close()
            responseStr = Trim("Success")
        Catch ex As Exception
            If intError = -1 Then DBEngine.Rollback()
            If db1 IsNot Nothing Then db1.Close()
            responseStr = "!" & ex.Message
        End Try
        Return (responseStr)
    End Function
End Class
