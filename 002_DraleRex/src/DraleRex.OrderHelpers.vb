Imports System.Web.UI.Page
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    Private Sub StoreOrder(ByVal ds As String, ByVal FleName As String)
        Try
            ' Replaces any existing file at FleName. Any failure is ignored and the caller is not
            ' told.
            Dim MyFile As New System.IO.StreamWriter(FleName)
            MyFile.WriteLine(ds)
            MyFile.Close()
        Catch ex As Exception
        End Try
    End Sub

    ' ********************************************************************************
    ' Name:     calcLocalQty
    ' Purpose:  Calculate the local qty in stock from the product cross-reference set
    Function calcLocalQty(ByVal Part As String, ByVal ProdSet As DAO.Recordset, ByVal Infoset As DAO.Recordset, ByVal CsgnSet As DAO.Recordset)
        ' Appending "" turns a Null field into an empty string before Trim.
        Dim Whs As String = Trim(Infoset.Fields("CsgnWH").Value & "")
        Dim LocalQty As Single : LocalQty = 0
        ' The consignment warehouse is used only when the consignment flag is set; otherwise stock
        ' comes from the product record.
        If Infoset.Fields("CsgnYN").Value = False Then Whs = ""
        If Whs > "" Then
            ' CsgnSet must have an index keyed on part then warehouse set by the caller, and
            ' ProdSet must already be positioned on the part.
            CsgnSet.Seek("=", Part, Whs)
            If Not CsgnSet.NoMatch Then
                LocalQty = Val(CsgnSet.Fields("InstkQty").Value & "")
            Else
                ' A part with no consignment record reports zero rather than the product's stock.
                LocalQty = 0
            End If
        Else
            LocalQty = Val(ProdSet.Fields("InStkQty").Value & "")
        End If
        calcLocalQty = LocalQty
    End Function

    ' ********************************************************************************
    ' Name:      fnPad
    ' Purpose:   Returns a single space if string is empty
    Private Function fnPad(ByVal fld As String) As String
        If IsDBNull(fld) Then fld = ""
        fnPad = Trim(fld)
        If fnPad = "" Then fnPad = " "
    End Function

    ' ********************************************************************************
    ' Name:      rounding
    ' Purpose:   Round the temp value according to roundTo value
    Private Function Rounding(ByVal Temp As Double, _
                            ByVal RoundTo As Double) _
                            As Double
        ' RoundTo is 0.90,0.01,0.05 Only
        Rounding = Temp
        ' Adds half a cent, then truncates: 2.346 becomes 2.351, then 235.1, then 235, giving
        ' 2.35. RoundTo values other than 0.01, 0.05 and 0.9 return Temp unchanged.
        If RoundTo = 0.01 Then Rounding = Int(((Temp + 0.005) * 100)) / 100
        ' Rounds to the nearest 0.05: 2.36 becomes 2.385, then 47.7, then 47, giving 2.35; 2.38
        ' gives 2.40.
        If RoundTo = 0.05 Then Rounding = Int(((Temp + 0.025) * 20)) / 20
        ' Raises the cents to at least 90, never lowering the price: 12.34 gives 12.90, while
        ' 12.95 stays 12.95.
        If RoundTo = 0.9 Then
            Rounding = Int(Temp)
            Dim TEMP2 As Integer = CInt((Temp - Int(Temp)) * 100)
            If TEMP2 < 90 Then TEMP2 = 90
            Rounding = Rounding + (TEMP2 / 100)
        End If
    End Function

    ' ----------------------------------------------------------------
    ' Helper routines for other (calling) routines to do a simple
    ' Update, AddNew, Edit or Delete. A failed call is retried after
    ' a short delay; after five failed tries errorMessage is set and
    ' False is returned.
    ' ----------------------------------------------------------------
    Private Function UpdateRec(ByVal tbl As DAO.Recordset)
        ' ctr is tested before it is incremented, so the call is tried five times with four delays
        ' before False is returned.
        Dim ctr As Integer = 0
        ' Cleared first so a message from an earlier failure is not left behind after a success.
        errorMessage = ""
        Do
            Try
                tbl.Update()
                Return (True)
            Catch ex As Exception
                If ctr > 3 Then
                    errorMessage = ex.Message
                    Return (False)
                End If
                Delay()
            End Try
            ctr = ctr + 1
        Loop
    End Function

    ' ----------------------------------------------------------------
    Private Function AddNewRec(ByVal tbl As DAO.Recordset)
        Dim ctr As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return (True)
            Catch ex As Exception
                If ctr > 3 Then
                    errorMessage = ex.Message
                    Return (False)
                End If
                Delay()
            End Try
            ctr = ctr + 1
        Loop
    End Function

    ' ----------------------------------------------------------------
    Private Function EditRec(ByVal tbl As DAO.Recordset)
        Dim ctr As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return (True)
            Catch ex As Exception
                If ctr > 3 Then
                    errorMessage = ex.Message
                    Return (False)
                End If
                Delay()
            End Try
            ctr = ctr + 1
        Loop
    End Function

    ' ----------------------------------------------------------------
    Private Function DeleteRec(ByVal tbl As DAO.Recordset)
        Dim ctr As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return (True)
            Catch ex As Exception
                If ctr > 3 Then
                    errorMessage = ex.Message
                    Return (False)
                End If
                Delay()
            End Try
            ctr = ctr + 1
        Loop
    End Function

    ' ----------------------------------------------------------------
    '  See above comments in UpdateRec 
    ' ----------------------------------------------------------------
    Private Sub Delay()
        ' Spins until the whole-second count changes, so the wait is under about one second and
        ' keeps the thread busy meanwhile.
        Dim t As Integer = Now.TimeOfDay.TotalSeconds
        While t = CInt(Now.TimeOfDay.TotalSeconds)
            ' Do a delay
        End While
    End Sub

    Public Shared Function ConvertFromDMY(ByVal [date] As String) As DateTime
        ' Empty, Nothing or text not exactly in dd/MM/yyyy form, with two-digit day and month,
        ' returns today's date, so callers cannot tell a bad date from today.
        If ([date] = "") Then
            Return DateTime.Now.Date
        End If
        Try
            Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            ' Assume dd/MM/yyyy format
            Return DateTime.ParseExact([date], "dd/MM/yyyy", provider)
        Catch ex As Exception
            ' date not date dd/MM/yyyy
            Return DateTime.Now.Date
        End Try
    End Function

    '
    ' ************************************************************************************************
    '                              Helper Methods
    '
    Public Function CreateDataTableFromRecordset(ByVal rs As DAO.Recordset, ByVal tblName As String) As DataTable

        Dim table As DataTable = New DataTable(tblName)
        Dim aRow As DataRow

        Dim sw As New Stopwatch
        sw.Start()

        Dim FieldType As Integer
        Dim FieldName As String

        ' Get the Recordset Column Names & add to the DataTable columns
        With rs
            For Each Field In .Fields
                With Field
                    FieldType = .Type
                    FieldName = .Name
                    Dim C As New DataColumn(FieldName)
                    'Default to String
                    C.DataType = System.Type.GetType("System.String")
                    '  1 - Boolean
                    '  4 - Long
                    '  5 - Currency
                    '  6 - Single
                    '  7 - Double
                    '  8 - Date
                    ' 10 - Text
                    If FieldType = DAO.DataTypeEnum.dbText Then C.DataType = System.Type.GetType("System.String")
                    If FieldType = DAO.DataTypeEnum.dbDate Then C.DataType = System.Type.GetType("System.DateTime")
                    ' Long, Currency, Single and Double all become Double; any type not mapped
                    ' here stays String.
                    If FieldType = DAO.DataTypeEnum.dbLong Or FieldType = DAO.DataTypeEnum.dbCurrency Or FieldType = DAO.DataTypeEnum.dbSingle Or FieldType = DAO.DataTypeEnum.dbDouble Then C.DataType = System.Type.GetType("System.Double")
                    If FieldType = DAO.DataTypeEnum.dbBoolean Then C.DataType = System.Type.GetType("System.Boolean")
                    C.ColumnName = FieldName
                    table.Columns.Add(C)
                End With
            Next
        End With

        With rs
            ' An empty recordset returns a table with columns and no rows.
            If (.RecordCount > 0) Then
                ' Moving to the last record makes RecordCount the full count before GetRows reads
                ' that many rows.
                .MoveLast()
                .MoveFirst()
                Dim myArray = New Object()
                Dim recordsCount As Integer = .RecordCount
                Dim fieldsCount As Integer = .Fields.Count
                ' Read the recordset
                If recordsCount > 0 Then
                    .MoveFirst()
                    ' GetRows returns the array indexed as (field, row), so the column index comes
                    ' first below.
                    myArray = .GetRows(recordsCount)
                    Dim row As Integer
                    Dim col As Integer
                    For row = 0 To recordsCount - 1
                        ' Add the combo records into the table columns
                        aRow = table.NewRow()
                        For col = 0 To fieldsCount - 1
                            ' Columns were added in recordset field order, so the field index
                            ' matches the column index.
                            aRow(col) = myArray(col, row)
                        Next
                        table.Rows.Add(aRow)
                    Next
                Else
                    ' Recordset empty: no blank row is added, as it would show
                    ' as a Null named record in the Select lookup combos.
                End If
            End If
        End With

        sw.Stop()

        Return table
    End Function

    Private Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
    End Sub

    Private Shared ReadOnly NextNumberLock As New Object

    ' ********************************************************************************
    ' Name:    NextNumberSeriesDAO
    ' Purpose: Get next number in a series (can use Area or WH Next Number)
    Public Function NextNumberSeriesDAO(ByVal QOI As String, _
                                        ByVal WHArea As String, _
                                        ByVal DBLocation As String) As String
        ' This function returns the required next number series for:
        '     Quote, JobCard, PackSlip, Transfer, RFQ, SupplierOrder, Credit and Invoice using DAO Recordsets
        ' Called as follows:
        ' NextNumber = NextNumberSeriesDAO(QOI, WarehouseArea, DBLocation)
        '
        ' Where     QOI = "IE" Invoice Excludes VAT
        '               = "IP" Invoice Incl VAT
        '               = "QT" Quote (Do we need Excl and Inc VAT numbers)
        '               = "JC" Jobcard
        '               = "CO" CompositeOrder numbers
        '               = "TI" Transfer (There is no issue, In only. Possibly may use later)
        '               = "RC" RFQ
        '               = "SO" Supplier Order
        '               = "CN" Credit Note
        '               = "JN" Journal Number
        '       and WHArea = Warehouse - (Only used for Invoice, Credit and JournalNo"s)
        '
        Dim N As Double

        Dim dbe As DAO.DBEngine = New DAO.DBEngine
        Dim db As DAO.Database
        Dim Info, PBSInfo, BusInfo, CsgnArea As DAO.Recordset

        ' Path examples: "." gives the application base directory; "./data" gives base directory
        ' plus "data" with backslashes; "data" gives "\data"; "x.y" gives "x\y"; empty gives
        ' "c:\pbsvb".
        If (DBLocation = ".") Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If (Left(DBLocation, 2) = "./") Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        If (DBLocation > "" And InStr(DBLocation, "\") = 0) Then
            If (InStr(DBLocation, ".") = 0) Then
                DBLocation = "\" + DBLocation
            End If
            DBLocation = DBLocation.Replace(".", "\")
        End If

        If (DBLocation = "") Then
            DBLocation = "c:\pbsvb"
        End If

        If (Right(DBLocation, 1) <> "\") Then
            DBLocation = DBLocation + "\"
        End If

        ' ****************************************************

        SyncLock NextNumberLock
            Dim dir As String = CurDir
            ' The current directory and drive are process-wide; they are put back after the database
            ' is closed.
            Try
                ChDir(DBLocation)
                If Mid(DBLocation, 2, 1) = ":" Then ChDrive(Mid(DBLocation, 1, 1))
                ' Opened shared and read-only, so this only reads the stored last number and adds one;
                ' nothing here stores the new value.
                db = dbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
                Info = db.OpenRecordset("Info")
                PBSInfo = db.OpenRecordset("PBSInfo")
                BusInfo = db.OpenRecordset("BusInfo")
                CsgnArea = db.OpenRecordset("CsgnArea")
                ' Seek only works on a table recordset with an index set, so the index is chosen before
                ' seeking by area.
                CsgnArea.Index = "Area"
                '
                ' Get the Business Header
                Dim BusinessHeader = Trim(BusInfo.Fields("Prefix").Value & "")
                '                                          HEADER (Eg: SB)  + Next Number(Eg 5244)                    
                '
                ' Is next number in warehouse or area?
                If (WHArea > "" And BusInfo.Fields("CsgnInvoiceNumbers").Value = True) Then
                    ' Number is in AREA 
                    CsgnArea.Seek("=", WHArea)
                    If Not CsgnArea.NoMatch Then
                        If QOI = "IE" Then N = Val(CsgnArea.Fields("InvoiceNo").Value & "") + 1
                        If QOI = "CN" Then N = Val(CsgnArea.Fields("CreditNo").Value & "") + 1
                        If QOI = "TI" Then N = Val(CsgnArea.Fields("TransferNo").Value & "") + 1
                        If QOI = "CO" Then N = Val(CsgnArea.Fields("PackSlipNo").Value & "") + 1
                        If QOI = "QT" Then N = Val(CsgnArea.Fields("QuoteNo").Value & "") + 1
                        If QOI = "SO" Then N = Val(CsgnArea.Fields("SuppOrdNo").Value & "") + 1
                        If QOI = "RC" Then N = Val(CsgnArea.Fields("RFCNo").Value & "") + 1
                        If QOI = "JC" Then N = Val(CsgnArea.Fields("JobNo").Value & "") + 1
                        ' Journal numbers come from Info even when numbering is by area.
                        If QOI = "JN" Then N = Val(Info.Fields("JrnlNo").Value & "") + 1
                    Else
                        ' An unknown area gives 0, so the result is the prefix followed by "0". The same
                        ' holds for any QOI code not listed below, including "IP".
                        N = 0
                    End If
                Else
                    ' Number is in Warehouse
                    If QOI = "IE" Then N = Val(Info.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "CN" Then N = Val(Info.Fields("CreditNo").Value & "") + 1
                    If QOI = "TI" Then N = Val(Info.Fields("TransferNo").Value & "") + 1
                    If QOI = "CO" Then N = Val(Info.Fields("PackSlipNo").Value & "") + 1
                    If QOI = "QT" Then N = Val(Info.Fields("QuoteNo").Value & "") + 1
                    If QOI = "SO" Then N = Val(Info.Fields("SuppOrdNo").Value & "") + 1
                    ' RFQ numbers are kept in PBSInfo, not Info.
                    If QOI = "RC" Then N = Val(PBSInfo.Fields("RFCNo").Value & "") + 1
                    If QOI = "JC" Then N = Val(Info.Fields("JobNo").Value & "") + 1
                    If QOI = "JN" Then N = Val(Info.Fields("JrnlNo").Value & "") + 1
                End If
                '
                ' NextNumberSeriesDAO - return the calculated next number.
                '
                Return BusinessHeader + Trim(Str(N))
            Finally
                ' Close the files that were opened    
                '
                If Info IsNot Nothing Then Info.Close()
                If PBSInfo IsNot Nothing Then PBSInfo.Close()
                If BusInfo IsNot Nothing Then BusInfo.Close()
                If CsgnArea IsNot Nothing Then CsgnArea.Close()
                If db IsNot Nothing Then db.Close()
                ChDir(dir)
                If Mid(dir, 2, 1) = ":" Then ChDrive(Mid(dir, 1, 1))
            End Try
        End SyncLock
    End Function

End Class
