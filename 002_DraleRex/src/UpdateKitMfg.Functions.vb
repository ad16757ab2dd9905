' The class reads and advances document number counters, reports the stock on hand for a part,
' adds quantities to stock location rows, checks SQL text before writing it to an output writer,
' and looks up tax rates by code letter. Number counters come from the consignment area record
' when consignment numbering is on, and from the general info record otherwise. The shared DAO
' recordsets must already be open, with an index set, before Seek is called on them. The tax
' lookups read either a DAO recordset or the first row of a DataSet.
Imports System.Data.OleDb
Imports System.IO
Imports System.Web

Partial Public Class UpdateKitMfg

#Region "Generate Next Series No (mk2)"
    ''' <summary>
    ''' Returns the business prefix followed by the next number for code I, C, X or J. Passing -1 as
    ''' UpdateCounter stores the increment, and any other value only previews it. Either way
    ''' recBatchNo is set to the next batch value. For example, with InvoiceNo at 41 and prefix
    ''' "AB", code "I" returns "AB42". Any other code leaves ANo at 0, so the result is the prefix
    ''' followed by "0".
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        '    Gets the next number in a series
        'Qoi is the type of Number Series we want: "X"=Stock Transfer[Goods Inwards Note]; "J"=JOb cARD nO; "P"= Goods Inwards Note
        'CurrentStatus: This does not handle multiple updating or deleting due to the use of Codebase data 
        'This is called almost everywhere
        'Note:  using DAO, Codebase Technology
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnList") 'Maybe should come from pbsinfoset "CsgnArea" 11/2/2010
        Dim ANo As Double

        ' Counters are kept per consignment area only when CsgnList is non-empty and the business
        ' flag is on. Transfers seek the area named by CsgnFrom, and every other code seeks
        ' CsgnList.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If QOI = "X" Then
                csgnareaset.Seek("=", CsgnFrom)
            Else
                csgnareaset.Seek("=", CsgnList)
            End If
            ' If no area record matches, the number is 0 and recBatchNo keeps its previous value.
            If csgnareaset.NoMatch = False Then
                ' The counter is incremented and saved first, then read back, so the value
                ' returned is the value stored.
                If UpdateCounter = -1 Then
                    PBS.EditRec(csgnareaset)
                    If QOI = "I" Then
                        csgnareaset.Fields("InvoiceNo").Value = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                        ANo = Val(csgnareaset.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        csgnareaset.Fields("CreditNo").Value = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                        ANo = Val(csgnareaset.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        csgnareaset.Fields("TransferNo").Value = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                        ANo = Val(csgnareaset.Fields("TransferNo").Value & "")
                    End If
                    If QOI = "J" Then
                        csgnareaset.Fields("JobNo").Value = Val(csgnareaset.Fields("JobNo").Value & "") + 1
                        ANo = Val(csgnareaset.Fields("JobNo").Value & "")
                    End If
                    ' The batch counter advances on every committed call, whatever the code. Here
                    ' the field is Batchno; in Infoset it is Recbatchno.
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    PBS.UpdateRec(csgnareaset)
                Else
                    If QOI = "I" Then
                        ANo = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If QOI = "C" Then
                        ANo = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                    End If
                    If QOI = "X" Then
                        ANo = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                    End If
                    If QOI = "J" Then
                        ANo = Val(csgnareaset.Fields("JobNo").Value & "") + 1
                    End If
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                End If
            Else
                ANo = 0
            End If

        Else
            ' This branch uses the single shared counter record in Infoset and the same
            ' commit-or-preview rule.
            If UpdateCounter = -1 Then
                PBS.EditRec(Infoset)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    ANo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    ANo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    ANo = Val(Infoset.Fields("TransferNo").Value & "")
                End If

                If QOI = "J" Then
                    Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                    ANo = Val(Infoset.Fields("JobNo").Value & "")
                End If

                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo

                PBS.UpdateRec(Infoset)

            Else
                If QOI = "I" Then
                    ANo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                Else
                    If QOI = "C" Then
                        ANo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    Else
                        If QOI = "X" Then
                            ANo = Val(Infoset.Fields("TransferNo").Value & "") + 1
                        Else
                            If QOI = "J" Then
                                ANo = Val(Infoset.Fields("JobNo").Value & "") + 1
                            End If
                        End If
                    End If
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1

            End If
        End If
        ' Str puts a leading space before positive numbers (Str(42) gives " 42"), which Trim
        ' removes. The prefix always comes from Businfoset, whichever branch supplied the number.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(ANo))
    End Function

    ''' <summary>
    ''' Without consignment, the quantity is the product's overall InStkQty. With consignment, Area
    ''' "ALL" sums the quantity over all areas, and any other non-empty area reads that one row. An
    ''' empty area returns 0.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        'gets existing total quantity for a particular part/area and location
        Dim Qty As Single

        Qty = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then
                Qty = Val(Prodset.Fields("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                'Decision: do we include Exclude from BO in this total? Sales Team say No.
                CsgnSet.Seek(">=", CGPart, System.DBNull.Value)
                If CsgnSet.NoMatch = False Then
                    While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' An area is counted only if its code has no "#", it exists in
                        ' csgnareaset, and it is not marked Exclude. For example, N=5, S=3
                        ' (excluded) and #T=2 give a total of 5.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If csgnareaset.NoMatch = False Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    Qty = Qty + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' Stopping at EOF prevents reading fields past the last record when the
                        ' part is the final key.
                        If CsgnSet.EOF Then Exit While
                    End While
                End If
            Else
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If CsgnSet.NoMatch = False Then
                        Qty = Val(CsgnSet.Fields("InStkQty").Value & "")
                    End If
                End If
            End If
        End If
        Return Qty
    End Function

#End Region
#Region "Update Locations"
    ''' <summary>
    ''' Adds qty to the row for part, area and location, and creates the row if it is missing. A
    ''' blank location returns True without touching the database.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        'write GIN quantity to location. At the moment, only CSggn are by LOCATION
        Dim ProdLcnset As DAO.Recordset = Nothing
        Try

            If Trim(lcn) = "" Then Return True
            ProdLcnset = Pbsdb.OpenRecordset("ProdLcn")
            ProdLcnset.Index = "Part"
            ProdLcnset.Seek("=", Part, Area, lcn)
            If ProdLcnset.NoMatch = False Then
                PBS.EditRec(ProdLcnset)
            Else
                PBS.AddNewRec(ProdLcnset)
                ProdLcnset.Fields("Part").Value = Part
                ProdLcnset.Fields("CsgnArea").Value = Area
                ProdLcnset.Fields("Location").Value = lcn
            End If

            ' A new row has an empty InStkQty, which Val turns into 0, so the row starts at qty.
            ProdLcnset.Fields("InStkQty").Value = Val(ProdLcnset.Fields("InStkQty").Value & "") + qty
            ' The date is stored as text in day/month-name/year form, not as a date value.
            ProdLcnset.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")

            PBS.UpdateRec(ProdLcnset)
            ProdLcnset.Close()

            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            If ProdLcnset IsNot Nothing Then ProdLcnset.Close()
            Return False
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Appends ";" to the SQL and writes it to w. Text containing "update" or "delete" but no
    ''' "where" is rejected unless "info" appears anywhere in it. The checks are case-insensitive
    ''' substring matches, so a column named "updated" also counts as an update. Returns False when
    ''' the text is rejected or the write fails.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                'we dont allow Update or Delete without a WHERE statement (on data tables)
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Delegate Sub StatusChangedEventHandler(ByVal value As String)

    ''' <summary>
    ''' Maps codes A to H, case-sensitively, onto the TaxRateA to TaxRateH fields. Any other code
    ''' returns "0". CStr gives "15" for 15 and "12.5" for 12.5.
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim AnswerTax As Single = 0
        If Cde = "A" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateA").Value)
        If Cde = "B" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateB").Value)
        If Cde = "C" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateC").Value)
        If Cde = "D" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateD").Value)
        If Cde = "E" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateE").Value)
        If Cde = "F" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateF").Value)
        If Cde = "G" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateG").Value)
        If Cde = "H" Then AnswerTax = Val(Pbsinfoset.Fields("TaxRateH").Value)
        Return CStr(AnswerTax)
    End Function

    ''' <summary>
    ''' Does the same lookup as TaxpcDAO, but from the first row of PbsinfoDS's first table.
    ''' Appending "" turns a null rate into an empty string, which Val reads as 0.
    ''' </summary>
    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim AnswerTax As Single = 0
        If Cde = "A" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        If Cde = "B" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        If Cde = "C" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        If Cde = "D" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        If Cde = "E" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        If Cde = "F" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        If Cde = "G" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        If Cde = "H" Then AnswerTax = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        Return CStr(AnswerTax)
    End Function

End Class
