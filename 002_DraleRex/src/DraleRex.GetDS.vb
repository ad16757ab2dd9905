' Turns order data held in DataSets into an HTML order confirmation, and loads the results of a
' DAO query into a DataSet. createHTMLBody reads the first table of three DataSets. dsInfo
' supplies the company name. Row 0 of dsPbstrans supplies every header, address and footer value.
' Every row of dsStktrans becomes a line item. GetDS opens a database file read-only, runs one SQL
' statement and copies each record into a typed DataTable. On failure, createHTMLBody returns an
' error string starting with "!", while GetDS logs the error and still returns a DataSet.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Data
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports Microsoft.Reporting.WebForms
Imports GemBox
Imports GemBox.Spreadsheet
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters
Imports System.Xml.XPath
Imports System.Xml.Serialization
Partial Public Class DraleRex
    Inherits System.Web.UI.Page
    Dim Reference As Long
    ''' <summary>
    ''' Builds one HTML string out of nested tables, in this order: a letterhead, the invoice and
    ''' delivery address blocks, a one-row order summary, one row per line item, and a footer of
    ''' totals. A value is read from each column the layout needs, so a missing column, or an empty
    ''' dsInfo or dsPbstrans table, throws an exception. The Catch turns that exception into the
    ''' return value "!" plus the message, so callers must check for a leading "!" before using the
    ''' result as markup.
    ''' </summary>
    Public Function createHTMLBody(ByVal dsPbstrans As DataSet, dsStktrans As DataSet, ByVal dsInfo As DataSet) As String
        Dim sHTMLBody As String
        Try
            Dim tax As Double = 0.0
            Dim i As Integer
            sHTMLBody = ""

            ' The whole body is built only when dsStktrans has at least one table. With no tables,
            ' the method returns an empty string even if dsPbstrans holds data.
            If dsStktrans.Tables.Count > 0 Then
                Dim Tbl As DataTable = dsStktrans.Tables(0)
                sHTMLBody = ""
                ' This outer table and its single cell wrap every later section. They are closed
                ' only by the three tags at the end of this block, so any new section must go
                ' before those tags.
                sHTMLBody &= "<table bgcolor='whitesmoke'  style='border:1px solid silver;' >"
                sHTMLBody &= " <tr>"
                sHTMLBody &= " <td>"
                sHTMLBody &= "<table style='border:0px solid silver;' >"
                sHTMLBody &= "<tr >"
                sHTMLBody &= "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:15pt; color:black' align='center'>"
                ' The letterhead name comes from dsInfo, while the letterhead address comes from
                ' dsPbstrans. Appending "" turns a DBNull column into an empty string before Trim.
                ' HtmlEncode escapes characters such as < and & so that data text cannot break the
                ' markup.
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsInfo.Tables(0).Rows(0)("Name") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"
                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Address1") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"
                sHTMLBody &= "<tr >"
                sHTMLBody &= "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                ' Address2 and Address3 are trimmed one by one and joined with a single space in
                ' one centred line. For example, "Unit 4 " and " Springfield" become "Unit 4
                ' Springfield". If both are empty, the cell holds one space.
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Address2") & "") & " " & Trim(dsPbstrans.Tables(0).Rows(0)("Address3") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr >"
                sHTMLBody &= "<td style='border-right:0px solid silver; padding:0px; width:590px; font-family:Arial; font-size:14pt; color:black' align='right'>"
                sHTMLBody &= "Order Confirmation"
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "</table>"
                sHTMLBody &= "</br>"

                ' Holds a narrow spacer cell, the invoice-to block, a second spacer and the
                ' deliver-to block side by side, each block fixed at 270px wide.
                sHTMLBody &= "<table  >"

                sHTMLBody &= "<tr>"

                sHTMLBody &= "<td style = 'width:5px;border:1px solid silver;'>"
                sHTMLBody &= ""
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"


                sHTMLBody &= "<table  >"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= "Invoice To:"
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                ' Invoice To uses the customer Name and Address1 to Address3 columns of dsPbstrans
                ' row 0, one per line. Deliver To, below, uses the separate DelNme and DelAd1 to
                ' DelAd3 columns.
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Name") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Address1") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Address2") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Address3") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"
                sHTMLBody &= "</table>"


                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style = 'width:10px;border:1px solid silver;'>"
                sHTMLBody &= ""
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td bgcolor='white' style = 'width:270px;border:1px solid silver; font-family:Arial; padding:5px 5px 5px 25px;'>"


                sHTMLBody &= "<table  >"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= "Deliver To:"
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("DelNme") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("DelAd1") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("DelAd2") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr>"
                sHTMLBody &= "<td>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("DelAd3") & ""))
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"
                sHTMLBody &= "</table>"


                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                sHTMLBody &= "</table>"
                '-------------------END OF HEADER
                sHTMLBody &= "</br>"

                '-----------------END OF HEADER 2
                sHTMLBody &= "<table style='border:1px solid silver;' >"
                ' The seven header cells here line up one-to-one with the seven value cells in the
                ' white row that follows. Adding or removing a column means changing both rows at
                ' the same position.
                sHTMLBody &= "<tr bgcolor='Silver'>"
                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                sHTMLBody &= "CustCode"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                sHTMLBody &= "Bill To"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "Date"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "Order No."
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "Reference"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "PackSlip"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "S/P"
                sHTMLBody &= "</td>"

                sHTMLBody &= "</tr>"

                sHTMLBody &= "<tr bgcolor='White'>"
                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("CustCode") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt; color:black;' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("BillTo") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                ' The Date heading shows the DueDate column. Its text comes from the string
                ' conversion of the stored value, not from a fixed date format, so a DateTime
                ' column follows the current culture.
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("DueDate") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                ' Unlike the other summary values, OrderNo is not trimmed, so any padding in the
                ' source is kept.
                sHTMLBody &= HttpUtility.HtmlEncode(dsPbstrans.Tables(0).Rows(0)("OrderNo") & "")
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("Reference") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:90px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("PackSlip") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:0px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= HttpUtility.HtmlEncode(Trim(dsPbstrans.Tables(0).Rows(0)("SalesMan") & ""))
                sHTMLBody &= "</td>"

                sHTMLBody &= "</tr>"

                sHTMLBody &= "</table>"
                '----------------------------DATALINE
                sHTMLBody &= "</br>"

                sHTMLBody &= "<table style='border:1px solid silver;' >"
                ' The navy header names seven columns. Each line item row below must emit its
                ' cells in the same order and with the same widths, or the columns will drift.
                sHTMLBody &= "<tr bgcolor='navy'>"
                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt; color:white' >"
                sHTMLBody &= "Part"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt; color:white'>"
                sHTMLBody &= "Description"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                sHTMLBody &= "Qty"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                sHTMLBody &= "RefPrice"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                sHTMLBody &= "Disc"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                sHTMLBody &= "Price"
                sHTMLBody &= "</td>"

                sHTMLBody &= "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                sHTMLBody &= "Total"
                sHTMLBody &= "</td>"

                sHTMLBody &= "</tr>"

                ' Each row of dsStktrans' first table becomes one line item. With zero rows, only
                ' the navy header is rendered.
                For i = 0 To Tbl.Rows.Count - 1


                    ' Rows alternate by index: row 0 is white, row 1 is whitesmoke, row 2 is white
                    ' again, and so on.
                    If (i Mod 2) = 0 Then
                        sHTMLBody &= "<tr bgcolor='white'>"
                    Else
                        sHTMLBody &= "<tr bgcolor='whitesmoke'>"
                    End If

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:100px; font-family:Arial; font-size:11pt;' >"
                    sHTMLBody &= HttpUtility.HtmlEncode(Tbl.Rows(i)("Part") & "")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:200px; font-family:Arial; font-size:11pt;'>"
                    sHTMLBody &= HttpUtility.HtmlEncode(Tbl.Rows(i)("Desc") & "")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:60px; font-family:Arial; font-size:11pt;' align='center'>"
                    ' The Qty column shows the Supp field. Val gives a Double, and "###,##0"
                    ' rounds it to a whole number with thousands separators, so 1234.6 prints as
                    ' "1,235".
                    sHTMLBody &= Val(Tbl.Rows(i)("Supp")).ToString("###,##0")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' Because of the final 0 in "###,##0.#0", two decimals are always shown. For
                    ' example, 1234.5 prints as "1,234.50" and 0 prints as "0.00".
                    sHTMLBody &= Val(Tbl.Rows(i)("RefPrice")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:30px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' Disc is output as trimmed, encoded text, not as a formatted number. When it
                    ' is empty, a break tag is written instead, so the cell is not left empty.
                    If Trim(Tbl.Rows(i)("Disc") & "") > "" Then
                        sHTMLBody &= HttpUtility.HtmlEncode(Trim(Tbl.Rows(i)("Disc") & ""))
                    Else
                        sHTMLBody &= "</br>"
                    End If
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    sHTMLBody &= Val(Tbl.Rows(i)("Price")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "<td style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;' align='right'>"
                    ' The Total cell shows the stored Nett value. Nothing here recomputes it from
                    ' the quantity and price.
                    sHTMLBody &= Val(Tbl.Rows(i)("Nett")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"

                    sHTMLBody &= "</tr>"
                Next
                sHTMLBody &= "</table>"

                '----------------------------END OF DATALINES

                '----------------------- Footer
                sHTMLBody &= "<table style='border:0px solid silver;' >"
                ' Each footer row has a wide left cell and a label cell, so the amounts line up
                ' under the Total column of the line item table above.
                sHTMLBody &= "<tr >"
                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                ' The order Message column goes in the left cell of the SubTotal row, followed by
                ' a break, and is drawn in white text on this cell.
                sHTMLBody &= HttpUtility.HtmlEncode(dsPbstrans.Tables(0).Rows(0)("Message") & "") & "</br>"
                sHTMLBody &= "</td>"
                sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                sHTMLBody &= "SubTotal"
                sHTMLBody &= "</td>"
                sHTMLBody &= "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                ' SubTotal, Freight, GST and Total are all read from dsPbstrans row 0, not summed
                ' from the line items. The footer matches the line totals only when the source
                ' data does.
                sHTMLBody &= Val(dsPbstrans.Tables(0).Rows(0)("SubTotal")).ToString("###,##0.#0")
                sHTMLBody &= "</td>"
                sHTMLBody &= "</tr>"

                If True Then
                    ' Each of these rows repeats the SubTotal layout with an empty left cell.
                    ' Freight, GST and TOTAL each use the same two-decimal format.
                    sHTMLBody &= "<tr >"
                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    sHTMLBody &= "</br>"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    sHTMLBody &= "Freight"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    sHTMLBody &= Val(dsPbstrans.Tables(0).Rows(0)("Freight")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "</tr>"

                    sHTMLBody &= "<tr >"
                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    sHTMLBody &= "</br>"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    sHTMLBody &= "GST"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    sHTMLBody &= Val(dsPbstrans.Tables(0).Rows(0)("GST")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "</tr>"

                    sHTMLBody &= "<tr >"
                    sHTMLBody &= "<td style='border-right:1px solid silver; padding:3px; width:497px; font-family:Arial; font-size:11pt;color:white' align='center'>"
                    sHTMLBody &= "</br>"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td  style='border-right:1px solid silver; padding:3px; width:70px; font-family:Arial; font-size:11pt;color:black' align='center'>"
                    sHTMLBody &= "TOTAL"
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "<td bgcolor='white' style='border-right:0px solid silver; padding:3px; width:70px; font-family:Arial; font-size:12pt;' align='right'>"
                    sHTMLBody &= Val(dsPbstrans.Tables(0).Rows(0)("Total")).ToString("###,##0.#0")
                    sHTMLBody &= "</td>"
                    sHTMLBody &= "</tr>"
                End If
                sHTMLBody &= "</table>"
                '-------------------------End of footer

                sHTMLBody &= " </td>"
                sHTMLBody &= " </tr>"
                sHTMLBody &= "</table>"  'END OF MAIN CONTAINER
            End If
            Return sHTMLBody
        Catch ex As Exception
            ' The "!" prefix marks a failure to the caller. The partly built HTML is dropped.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Opens the database file named by db and runs SrchSQL through DAO. Every record is copied
    ''' into a DataTable named SrchTbl, inside a DataSet named "dsPBS" plus the record count. For
    ''' example, 12 records give "dsPBS12". On an exception, the SQL and message are passed to
    ''' PBS.logError, both DAO objects are handed to PBS.CloseAll, and DS is still returned. DS is
    ''' the empty, unnamed DataSet if the failure came before the DataSet was named, and may hold a
    ''' partly filled table if it came later.
    ''' </summary>
    Public Function GetDS(ByVal SrchSQL As String, ByVal db As String, ByVal SrchTbl As String) As DataSet
        Dim DS As New DataSet
        Dim dao_db As DAO.DBEngine
        Dim rs As DAO.Recordset = Nothing
        Dim tDB As DAO.Database = Nothing
        Dim j As Integer
        dao_db = New DAO.DBEngine
        Dim MsgTbl As New DataTable("ServerMessage")

        Dim Success As New DataColumn("Success", GetType(Boolean))
        Dim NOte As New DataColumn("Note", GetType(String))
        Dim SQL As New DataColumn("SQL", GetType(String))
        Dim Records As New DataColumn("Records", GetType(Int32))
        Dim fld As DAO.Field
        Try


            ' Options are left out, the third argument opens the database read-only, and the
            ' connect string is empty.
            tDB = dao_db.OpenDatabase(db, , True, "")
            rs = tDB.OpenRecordset(SrchSQL)

            ' On a DAO dynaset, RecordCount counts only the records visited so far. MoveLast
            ' forces a full count, which the DataSet name and the later copy check rely on, and
            ' MoveFirst then rewinds. Without this, a 12-row result could report 1.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If

            Dim oTable As DataTable
            Dim oRow As DataRow
            Dim DSName, fldName As String, tId As Integer
            DSName = "dsPBS" & rs.RecordCount.ToString
            DS = New DataSet(DSName)
            oTable = New DataTable(SrchTbl)

            For Each fld In rs.Fields
                tId = fld.Type
                fldName = fld.Name
                Dim oCol As New DataColumn(fldName)
                ' Every column starts as String. Only dbDate becomes DateTime; dbLong, dbCurrency,
                ' dbSingle and dbDouble become Double; and dbBoolean becomes Boolean. Any other
                ' DAO type, such as dbInteger or dbText, stays String, and a currency value of
                ' 12.5 arrives as the Double 12.5.
                oCol.DataType = System.Type.GetType("System.String")

                If rs.Fields(fldName).Type = DAO.DataTypeEnum.dbDate Then
                    oCol.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldName).Type = DAO.DataTypeEnum.dbLong Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbCurrency Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbSingle Or rs.Fields(fldName).Type = DAO.DataTypeEnum.dbDouble Then
                    oCol.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = DAO.DataTypeEnum.dbBoolean Then
                    oCol.DataType = System.Type.GetType("System.Boolean")
                End If

                oCol.ColumnName = fldName
                ' A DataTable rejects two columns with the same name, so a query returning
                ' duplicate field names throws here and goes to the Catch.
                oTable.Columns.Add(oCol)
            Next
            DS.Tables.Add(oTable)
            j = 0
            ' Values are copied field by field, by name, into a new row, and the row is added
            ' before MoveNext. An empty result leaves a table with columns but no rows.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    j = j + 1
                    oRow = oTable.NewRow
                    For Each fld In rs.Fields
                        fldName = fld.Name
                        ' The value of each DAO field is stored directly in the typed column. A
                        ' value that cannot be converted to that column's type throws, and the
                        ' whole call goes to the Catch.
                        oRow.Item(fldName) = rs.Fields(fldName).Value
                    Next
                    oTable.Rows.Add(oRow)
                    rs.MoveNext()
                Loop
            Else

            End If

            ' The recordset and the database are closed here only on success. In the error path,
            ' both are passed to PBS.CloseAll instead, and either may still be Nothing if the open
            ' failed.
            rs.Close()
            tDB.Close()
            GetDS = DS
        Catch ex As Exception
            Dim errmsg As String
            errmsg = ex.Message

            ' The log entry holds the function name and the full SQL text, so the failing query
            ' can be found from the log alone.
            PBS.logError("Function:getDS sql=" & SrchSQL, ex.Message)

            PBS.CloseAll(rs, tDB)

            ' A failure is not signalled to the caller. Callers that need to tell an error from an
            ' empty result must check whether the DataSet has a table and rows.
            GetDS = DS
        End Try
    End Function

End Class
