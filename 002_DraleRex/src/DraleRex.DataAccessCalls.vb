Imports System.Web
Imports System.IO
Imports System.IO.Compression

Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Each public member down to UpdateReportDX forwards its arguments unchanged to the DataAccess
    ''' member of the same name and returns its result; the optional defaults declared here are what
    ''' DataAccess receives when a caller omits them.
    ''' </summary>
    Public Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String) As DataSet
        Return DataAccess.GetPBSData(SrchSQL, SrchTbl, DBLocation)
    End Function
    ''' <summary>
    ''' Omitted options reach DataAccess as maxRecords 0, TypedData False, an empty remoteServerIP
    ''' and pageField, and ownerLock False.
    ''' </summary>
    Public Function GetPBSDataDX(ByVal sqlCmd As String, _
                                   ByVal DBLocation As String, _
                                   ByVal db As String, _
                         Optional ByVal maxRecords As Integer = 0, _
                         Optional ByVal TypedData As Boolean = False, _
                         Optional ByVal remoteServerIP As String = "", _
                         Optional ByVal pageField As String = "", _
                         Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.GetPBSDataDX(sqlCmd, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock)
    End Function
    ''' <summary>
    ''' Takes the same arguments and defaults as GetPBSDataDX but returns a DataSet rather than a
    ''' string.
    ''' </summary>
    Public Function GetPBSDataDS(ByVal sqlCmd As String, _
                                 ByVal DBLocation As String, _
                                 ByVal db As String, _
                                 Optional ByVal maxRecords As Integer = 0, _
                                 Optional ByVal TypedData As Boolean = False, _
                                 Optional ByVal remoteServerIP As String = "", _
                                 Optional ByVal pageField As String = "", _
                                 Optional ByVal ownerLock As Boolean = False) As DataSet
        Return DataAccess.GetPBSDataDS(sqlCmd, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock)
    End Function
    Public Function UpdateSQL(ByVal SQL As String, _
                              ByVal dbLocation As String, _
                              ByVal db As String, _
                     Optional ByVal RemoteServerIP As String = "", _
                     Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.UpdateSQL(SQL, dbLocation, db, RemoteServerIP, ownerLock)
    End Function
    ''' <summary>
    ''' Both the update statement and getSQL are passed through in that order; unlike UpdateSQL
    ''' there is no ownerLock option.
    ''' </summary>
    Public Function InsertDataSQL(ByVal UpdSQL As String, _
                              ByVal getSQL As String, _
                              ByVal dbLocation As String, _
                              ByVal db As String, _
                     Optional ByVal RemoteServerIP As String = "") As String
        Return DataAccess.InsertDataSQL(UpdSQL, getSQL, dbLocation, db, RemoteServerIP)
    End Function

    ''' <summary>
    ''' The remote variants take the server address as a required argument, whereas the local calls
    ''' make remoteServerIP optional.
    ''' </summary>
    Public Function getRemotePbsDataDX(ByVal SrchSQL As String,
                              ByVal DBLocation As String,
                              ByVal db As String,
                              ByVal ServerIP As String,
                     Optional ByVal maxRecords As Integer = 0,
                     Optional ByVal typedData As Boolean = False,
                     Optional ByVal pageField As String = "",
                     Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.getRemotePbsDataDX(SrchSQL, DBLocation, db, ServerIP, maxRecords, typedData, pageField, ownerLock)
    End Function

    ''' <summary>
    ''' getServerDataDX and getServerData both hand ServerURL and postdata to DataAccess, one
    ''' returning a string and the other a DataSet.
    ''' </summary>
    Public Function getServerDataDX(ByVal ServerURL As String, ByVal postdata As String) As String
        Return DataAccess.getServerDataDX(ServerURL, postdata)
    End Function

    Public Function getServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        Return DataAccess.getServerData(ServerURL, postdata)
    End Function

    Public Function updateRemoteSQL(ByVal updateSQL As String,
                                ByVal DBLocation As String,
                                ByVal db As String,
                                ByVal ServerIP As String,
                                Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.updateRemoteSQL(updateSQL, DBLocation, db, ServerIP, ownerLock)
    End Function
    ''' <summary>
    ''' CreateDXFromRecordset requires headerString, while CreateTypedDXFromRecordset makes it
    ''' optional; GetSupplierDataDX passes only a recordset and 0 as recordCount.
    ''' </summary>
    Public Function CreateDXFromRecordset(ByVal rs As DAO.Recordset,
                                     ByVal recordCount As Integer,
                                     ByVal headerString As String,
                              Optional ByVal maxRecords As Integer = 0,
                              Optional ByVal pageField As String = "") As String
        Return DataAccess.CreateDXFromRecordset(rs, recordCount, headerString, maxRecords, pageField)
    End Function
    Public Function CreateTypedDXFromRecordset(ByVal rs As DAO.Recordset,
                                     ByVal recordCount As Integer,
                         Optional ByVal headerString As String = "",
                         Optional ByVal maxRecords As Integer = 0,
                         Optional ByVal pageField As String = "") As String
        Return DataAccess.CreateTypedDXFromRecordset(rs, recordCount, headerString, maxRecords, pageField)
    End Function
    ''' <summary>
    ''' GetCustomerDataSQLDX, GetSupplierDataSQLDX and GetPBSDataSQLDX all call this with
    ''' rowDataCount left at 0.
    ''' </summary>
    Public Function CreateDXFromDataTable(ByVal dt As DataTable, _
                              Optional ByVal rowDataCount As Double = 0) As String
        Return DataAccess.CreateDXFromDataTable(dt, rowDataCount)
    End Function
    Public Function CreateDXFromDataSet(ByVal ds As DataSet) As String
        Return DataAccess.CreateDXFromDataSet(ds)
    End Function
    ''' <summary>
    ''' Lock, unlock and status calls all key on DBLocation alone, not on a database file name;
    ''' RepairDataBase below also takes the file name.
    ''' </summary>
    Public Function LockDatabase(ByVal DBLocation As String, _
                                 ByVal lockStatus As String, _
                                 ByVal lockReason As String, _
                                 ByVal lockSeconds As Integer) As String
        Return DataAccess.lockDatabase(DBLocation, lockStatus, lockReason, lockSeconds)
    End Function
    Public Function UnLockDatabase(ByVal DBLocation As String) As String
        Return DataAccess.unlockDatabase(DBLocation)
    End Function
    ''' <summary>
    ''' GetSupplierDataDX calls this with "READ" and stops reading when the result starts with "!".
    ''' </summary>
    Public Function getLockStatus(ByVal DBLocation As String, ByVal dbMode As String) As String
        Return DataAccess.getLockStatus(DBLocation, dbMode)
    End Function

    Public Function RepairDataBase(ByVal DBLocation As String, ByVal db As String) As String
        Return DataAccess.RepairDatabase(DBLocation, db)
    End Function

    ''' <summary>
    ''' The reverse direction: a string is parsed back into a DataTable or DataSet, with
    ''' CreateTypedDataTableFromDX as the typed form.
    ''' </summary>
    Public Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        Return DataAccess.CreateDataTableFromDX(dx)
    End Function
    Public Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        Return DataAccess.CreateTypedDataTableFromDX(dx)
    End Function

    Public Function CreateDataSetFromDX(ByVal dx As String) As DataSet
        Return DataAccess.CreateDataSetFromDX(dx)
    End Function
    ''' <summary>
    ''' UpdatePBSDataDX and UpdateRemotePbsDataDX take the same inputs except that the remote one
    ''' requires serverIP; UpdateReportDX has neither remote nor lock options.
    ''' </summary>
    Public Function UpdatePBSDataDX(ByVal dx As String, _
                                    ByVal dxTable As String, _
                                    ByVal dbLocation As String, _
                                    ByVal db As String, _
                            Optional ByVal remoteServerIP As String = "", _
                            Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.UpdatePBSDataDX(dx, dxTable, dbLocation, db, remoteServerIP, ownerLock)
    End Function
    Public Function UpdateRemotePbsDataDX(ByVal dx As String,
                                          ByVal dxTable As String,
                                          ByVal dbLocation As String,
                                          ByVal db As String,
                                          ByVal serverIP As String,
                                 Optional ByVal ownerLock As Boolean = False) As String
        Return DataAccess.updateRemotePbsDataDX(dx, dxTable, dbLocation, db, serverIP, ownerLock)
    End Function
    Public Function UpdateReportDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Return DataAccess.UpdateReportDX(dx, dxTable, dbLocation, db)
    End Function
    ''' <summary>
    ''' Posts one transaction through a fresh UpdatePbsData object and, when it succeeds, appends a
    ''' line to PBSPost.LOG in DBLocation. Success returns the object's TransactionID; a failure
    ''' returns text starting with "!", either the object's Status, the empty-input message or an
    ''' exception message. The private dxUpdate and dxDelete functions below repeat this sequence,
    ''' each with its own posting class.
    ''' </summary>
    Public Function dxUpdatePBSData(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim updatePBSData As New UpdatePbsData
        Try
            ' An empty location falls back to C:\pbsvb, and the log file is written there as well.
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            ' An empty transaction is refused before ProcessTransaction; the message starts with
            ' "!" to match the other failure results.
            If dx = "" Then Return "! dxTransaction empty ..."

            ' A new object is created per call, so no posting state carries over between calls.
            updatePBSData.dbLocation = DBLocation
            updatePBSData.dxTransaction = dx
            updatePBSData.PostingUID = PostingUID
            updatePBSData.ProcessTransaction()

            ' A Status starting with "!" is returned as is and nothing is logged, so only postings
            ' without that mark reach the log.
            If Mid(updatePBSData.Status, 1, 1) = "!" Then Return updatePBSData.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(updatePBSData.PostingUID), 10)
            ' Str puts a space before a non-negative number and RSet right-aligns it in 10
            ' characters, so PostingUID 1234 becomes six spaces then "1234"; LSet left-aligns
            ' TransactionID with trailing spaces, and both cut longer text to 10 characters,
            ' keeping the log columns fixed.
            Dim TID As String = LSet(updatePBSData.TransactionID, 10)
            ' Append creates the file when it is missing and writes at its end;
            ' FileShare.ReadWrite lets other postings and readers open the same log at the same
            ' time.
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                ' Each entry is one line: the time in "dd/MMM/yyyy HH:mm:ss" form, the padded
                ' posting UID and transaction ID, then the transaction text with carriage returns
                ' and line feeds removed so a multi-line transaction cannot split the entry.
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & updatePBSData.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using

            ' Callers tell this success result apart from a failure by the missing leading "!".
            Return updatePBSData.TransactionID

        Catch ex As Exception
            ' A failure while writing the log is reported here too, after ProcessTransaction has
            ' already run.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as dxUpdatePBSData using UpdateGoodsin, writing to the same PBSPost.LOG.
    ''' </summary>
    Private Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateGoodsin As New UpdateGoodsin
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateGoodsin.dbLocation = DBLocation
            UpdateGoodsin.dxTransaction = dx
            UpdateGoodsin.PostingUID = PostingUID
            UpdateGoodsin.ProcessTransaction()

            If Mid(UpdateGoodsin.Status, 1, 1) = "!" Then Return UpdateGoodsin.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateGoodsin.PostingUID), 10)
            Dim TID As String = LSet(UpdateGoodsin.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateGoodsin.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateGoodsin.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdateRFC; here the StreamWriter is the Using resource, and disposing it
    ''' also closes the FileStream it wraps.
    ''' </summary>
    Private Function dxUpdateRFC(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateRFC As New UpdateRFC
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateRFC.dbLocation = DBLocation
            UpdateRFC.dxTransaction = dx
            UpdateRFC.PostingUID = PostingUID
            UpdateRFC.ProcessTransaction()

            If Mid(UpdateRFC.Status, 1, 1) = "!" Then Return UpdateRFC.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateRFC.PostingUID), 10)
            Dim TID As String = LSet(UpdateRFC.TransactionID, 10)
            Dim fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateRFC.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateRFC.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdateInvoice; unlike its siblings it also records the exception with
    ''' PBS.logError before returning the "!" message.
    ''' </summary>
    Private Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateInvoice As New UpdateInvoice
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateInvoice.dbLocation = DBLocation
            UpdateInvoice.dxTransaction = dx
            UpdateInvoice.PostingUID = PostingUID
            UpdateInvoice.ProcessTransaction()

            If Mid(UpdateInvoice.Status, 1, 1) = "!" Then Return UpdateInvoice.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateInvoice.PostingUID), 10)
            Dim TID As String = LSet(UpdateInvoice.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateInvoice.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateInvoice.TransactionID

        Catch ex As Exception
            PBS.logError("dxUpdateIE", ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdateCustomerOrder.
    ''' </summary>
    Private Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateCO As New UpdateCustomerOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateCO.dbLocation = DBLocation
            UpdateCO.dxTransaction = dx
            UpdateCO.PostingUID = PostingUID
            UpdateCO.ProcessTransaction()

            If Mid(UpdateCO.Status, 1, 1) = "!" Then Return UpdateCO.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateCO.PostingUID), 10)
            Dim TID As String = LSet(UpdateCO.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateCO.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateCO.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdateBranchTransfer.
    ''' </summary>
    Private Function dxUpdateBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateBT As New UpdateBranchTransfer
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateBT.dbLocation = DBLocation
            UpdateBT.dxTransaction = dx
            UpdateBT.PostingUID = PostingUID
            UpdateBT.ProcessTransaction()

            If Mid(UpdateBT.Status, 1, 1) = "!" Then Return UpdateBT.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateBT.PostingUID), 10)
            Dim TID As String = LSet(UpdateBT.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateBT.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateBT.TransactionID
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using DeleteCustomerOrder; with no explicit Flush, disposing the StreamWriter
    ''' at End Using flushes the line and closes the file.
    ''' </summary>
    Private Function dxDeleteCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim DeleteCustomerOrder As New DeleteCustomerOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            DeleteCustomerOrder.dbLocation = DBLocation
            DeleteCustomerOrder.dxTransaction = dx
            DeleteCustomerOrder.PostingUID = PostingUID
            DeleteCustomerOrder.ProcessTransaction()

            If Mid(DeleteCustomerOrder.Status, 1, 1) = "!" Then Return DeleteCustomerOrder.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(DeleteCustomerOrder.PostingUID), 10)
            Dim TID As String = LSet(DeleteCustomerOrder.TransactionID, 10)
            Dim fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & DeleteCustomerOrder.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
            End Using
            Return DeleteCustomerOrder.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as dxDeleteCO, using DeleteBranchTransfer.
    ''' </summary>
    Private Function dxDeleteBT(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim DeleteBranchTransfer As New DeleteBranchTransfer
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            DeleteBranchTransfer.dbLocation = DBLocation
            DeleteBranchTransfer.dxTransaction = dx
            DeleteBranchTransfer.PostingUID = PostingUID
            DeleteBranchTransfer.ProcessTransaction()

            If Mid(DeleteBranchTransfer.Status, 1, 1) = "!" Then Return DeleteBranchTransfer.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(DeleteBranchTransfer.PostingUID), 10)
            Dim TID As String = LSet(DeleteBranchTransfer.TransactionID, 10)
            Dim fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & DeleteBranchTransfer.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
            End Using
            Return DeleteBranchTransfer.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same sequence using UpdateSupplierOrder.
    ''' </summary>
    Private Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateSO As New UpdateSupplierOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateSO.dbLocation = DBLocation
            UpdateSO.dxTransaction = dx
            UpdateSO.PostingUID = PostingUID
            UpdateSO.ProcessTransaction()

            If Mid(UpdateSO.Status, 1, 1) = "!" Then Return UpdateSO.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateSO.PostingUID), 10)
            Dim TID As String = LSet(UpdateSO.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateSO.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateSO.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using DeleteSupplierOrder.
    ''' </summary>
    Private Function dxDeleteSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim DeleteSO As New DeleteSupplierOrder
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            DeleteSO.dbLocation = DBLocation
            DeleteSO.dxTransaction = dx
            DeleteSO.PostingUID = PostingUID
            DeleteSO.ProcessTransaction()
            If Mid(DeleteSO.Status, 1, 1) = "!" Then Return DeleteSO.Status

            ' add to the LOG file
            Dim UPID As String = RSet(Str(DeleteSO.PostingUID), 10)
            Dim TID As String = LSet(DeleteSO.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & DeleteSO.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return DeleteSO.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same sequence using UpdatePOS.
    ''' </summary>
    Private Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdatePOS As New UpdatePOS
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdatePOS.dbLocation = DBLocation
            UpdatePOS.dxTransaction = dx
            UpdatePOS.PostingUID = PostingUID
            UpdatePOS.ProcessTransaction()

            If Mid(UpdatePOS.Status, 1, 1) = "!" Then Return UpdatePOS.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdatePOS.PostingUID), 10)
            Dim TID As String = LSet(UpdatePOS.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdatePOS.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdatePOS.TransactionID
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdateCashOpen.
    ''' </summary>
    Private Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdateCR As New UpdateCashOpen
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdateCR.dbLocation = DBLocation
            UpdateCR.dxTransaction = dx
            UpdateCR.PostingUID = PostingUID
            UpdateCR.ProcessTransaction()

            If Mid(UpdateCR.Status, 1, 1) = "!" Then Return UpdateCR.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdateCR.PostingUID), 10)
            Dim TID As String = LSet(UpdateCR.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdateCR.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdateCR.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same sequence using UpdatePmtOpen.
    ''' </summary>
    Private Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
        Dim UpdatePmtOpen As New UpdatePmtOpen
        Try
            If DBLocation = "" Then DBLocation = "C:\pbsvb"
            If dx = "" Then Return "! dxTransaction empty ..."

            UpdatePmtOpen.dbLocation = DBLocation
            UpdatePmtOpen.dxTransaction = dx
            UpdatePmtOpen.PostingUID = PostingUID
            UpdatePmtOpen.ProcessTransaction()

            If Mid(UpdatePmtOpen.Status, 1, 1) = "!" Then Return UpdatePmtOpen.Status
            ' add to the LOG file
            Dim UPID As String = RSet(Str(UpdatePmtOpen.PostingUID), 10)
            Dim TID As String = LSet(UpdatePmtOpen.TransactionID, 10)
            Using fs As New FileStream(DBLocation & "\PBSPost.LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Dim logFile As New StreamWriter(fs)
                logFile.WriteLine(Now.ToString("dd/MMM/yyyy HH:mm:ss") & " " & UPID & " " & TID & " " & UpdatePmtOpen.dxTransaction.Replace(vbCr, "").Replace(vbLf, ""))
                Call logFile.Flush()
                logFile.Close()
            End Using
            Return UpdatePmtOpen.TransactionID

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
End Class
