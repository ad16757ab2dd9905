Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Object
Imports System.Web
Imports System.IO
Imports DAO
Imports Microsoft.Reporting.WebForms
Imports GemBox
Imports ICSharpCode

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes an order text in dx made of lines separated by "~|" and fields separated by "~_". Each
    ''' line after the first is looked up in PBSRef, by barcode first and then by code, and its
    ''' fields are overwritten from RefPart and WHStock. It returns the rebuilt text, or "! " plus
    ''' the error message.
    ''' </summary>
    Public Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean) As String
        Dim HoldLMC As String
        Dim dbs As DAO.Database
        Dim dbRef As DAO.Database
        ' These are column positions within one line's fields. Discount1 is reassigned to 12
        ' below, so writes through Discount1 go to column 12.
        Dim LineNo As Integer = 0
        Dim ProductCode As Integer = 1
        Dim BarCode As Integer = 2
        Dim ProductName1 As Integer = 3
        Dim Status As Integer = 4
        Dim QuantityOrd As Integer = 5
        Dim QuantityShip As Integer = 6
        Dim PriceBasic As Integer = 7
        Dim Discount1 As Integer = 8
        Dim Cost As Integer = 9
        Dim QuantityAvl As Integer = 10
        Dim Rem1 As Integer = 11
        Discount1 = 12
        Dim Price As Integer = 13
        Dim Freegoods As Integer = 14
        Dim PackSize As Integer = 15
        Dim TaxRegime As Integer = 16
        Dim Lic As Integer = 17
        Dim PackUnit As Integer = 18
        Dim idbe As DAO.DBEngine = New DAO.DBEngine
        Dim rsRef As DAO.Recordset
        Dim rsRefPart As DAO.Recordset
        Dim rsRefStock As DAO.Recordset
        Dim ProductNumber As String = ""
        Dim i As Integer, j As Integer
        Dim MyTable As DataTable = New DataTable
        Dim dsMain As DataSet = New DataSet
        Dim PackUnitN As Boolean
        Dim x As Boolean
        Try
            ' When a fixed text file on drive C exists, its contents replace the dx passed in.
            If File.Exists("c:\ab_order.txt") Then
                Dim myFile As System.IO.StreamReader
                myFile = System.IO.File.OpenText("c:\ab_order.txt")
                dx = myFile.ReadToEnd
                myFile.Close()
            End If
            ' CR and LF are removed because lines are marked only by the "~|" token. A line break
            ' would otherwise end up inside a field.
            dx = dx.Replace(vbCr, "")
            dx = dx.Replace(vbLf, "")
            ' Same path normalising as the reconciliation method, but with no trailing backslash,
            ' since "\PBSRef.Mdb" already starts with one. For example, "./data" becomes
            ' BaseDirectory & "data".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)

                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' Default folder when no location is given.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both databases are opened read-only (third argument True), as this method only reads
            ' reference data.
            dbRef = idbe.OpenDatabase(DBLocation & "\PBSRef.Mdb", False, True, ";pwd=" & dbPwd)
            dbs = idbe.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            ' RefPart is searched by its BarCode index and WHStock by its SKU index, both with
            ' Seek.
            rsRefPart = dbRef.OpenRecordset("RefPart")
            rsRefPart.Index = "BarCode"
            rsRefStock = dbRef.OpenRecordset("WHStock")
            rsRefStock.Index = "SKU"
            rsRefPart.Index = "BarCode"

            Dim barFields As DAO.Field
            ' Checks whether RefPart has a packunit column, matched case-insensitively, so that
            ' the field is only read when it exists.
            PackUnitN = False
            For Each barFields In rsRefPart.Fields
                If LCase(barFields.Name) = "packunit" Then
                    PackUnitN = True
                    Exit For
                End If
            Next

            Dim LQty As Double = 0
            ' The two-character tokens are swapped for single characters so that Split can cut on
            ' one character. "~~" is replaced first, so "a~~_b" becomes a, the marker for "~~",
            ' then "_b", and is not read as a field break.
            Dim u As String = Chr(149)
            Dim d As String = Chr(151)
            Dim l As String = Chr(155)
            dx = dx.Replace("~~", u)
            dx = dx.Replace("~_", d)

            dx = dx.Replace("~|", l)
            Dim Lines As String() = dx.Split(l)
            For i = 1 To Lines.GetUpperBound(0)
                Dim STRinf As String() = Lines(i).Split(d)
                ' The original product code is kept for the fallback lookup by SKU or Part.
                HoldLMC = STRinf(ProductCode)
                Dim LBarCode As String = Trim(STRinf(BarCode))
                x = False
                ' The barcode path runs only for strings of 10 to 13 characters that are all
                ' digits. "12345A7890" fails the digit test and falls through to the code lookup.
                If Len(LBarCode) >= 10 And Len(LBarCode) <= 13 Then
                    Dim isnum As Boolean
                    isnum = True
                    For j = 1 To Len(LBarCode)
                        If Mid(LBarCode, j, 1) >= "0" And Mid(LBarCode, j, 1) <= "9" Then
                            isnum = True
                        Else
                            isnum = False
                            Exit For
                        End If
                    Next
                    If isnum = True Then
                        rsRefPart.Seek("=", LBarCode)
                        If rsRefPart.NoMatch = False Then
                            x = True
                            STRinf(ProductCode) = fnPad(rsRefPart.Fields("Part").Value & "")
                            STRinf(ProductName1) = fnPad(rsRefPart.Fields("Desc").Value & "")
                            STRinf(PriceBasic) = Format(Val(rsRefPart.Fields("PriceA").Value & ""), "#####0.00")
                            STRinf(Discount1) = ""
                            ' Order quantities are rounded up to a whole number of packs. Ordered
                            ' 7 with pack size 6 gives Int(7/6)+1 = 2 packs, so 12 for both
                            ' ordered and shipped. Exact multiples are left unchanged.
                            Dim ordqtycc As Integer = Val(STRinf(QuantityOrd))
                            Dim ppacksize As Double = Val(rsRefPart.Fields("PackSize").Value & "")
                            If ppacksize > 1 Then
                                If Int(ordqtycc / ppacksize) <> ordqtycc / ppacksize Then
                                    ordqtycc = (Int(ordqtycc / ppacksize) + 1) * ppacksize
                                    STRinf(QuantityOrd) = ordqtycc
                                    STRinf(QuantityShip) = ordqtycc
                                End If
                            End If
                            ' CRefPrice and CustomerDisc are members set on every match, so after
                            ' the loop they hold the values from the last matched line.
                            CRefPrice = Val(rsRefPart.Fields("PriceA").Value & "")
                            CustomerDisc = ""
                            STRinf(Cost) = Format(Val(rsRefPart.Fields("Cost").Value & ""), "#####0.00")

                            STRinf(Status) = Trim(rsRefPart.Fields("Status").Value & "")
                            STRinf(Rem1) = ""
                            ' The Lic and PackUnit columns are written only when the line has that
                            ' many fields, so short lines do not raise an index error.
                            If STRinf.Length > Lic Then
                                STRinf(Lic) = Trim(rsRefPart.Fields("PackSize").Value & "")
                                If PackUnitN = True And STRinf.Length > PackUnit Then
                                    STRinf(PackUnit) = Trim(rsRefPart.Fields("PackUnit").Value & "")
                                End If
                            End If
                            ' On a stock match, Rem1 gets a summary such as
                            ' "BRI:5,MEL:0,PER:2,Total:7". Status is replaced by the on-hand
                            ' figure for WHArea, and an area other than the three listed leaves
                            ' Status empty.
                            rsRefStock.Seek("=", Trim(rsRefPart.Fields("SKU").Value & ""))
                            Dim LOnHand As String = ""
                            Dim qtostr As String = ""
                            If rsRefStock.NoMatch = False Then
                                qtostr = qtostr & "BRI:" & Trim(Val(rsRefStock.Fields("BRI").Value & ""))
                                qtostr = qtostr & ",MEL:" & Trim(Val(rsRefStock.Fields("MEL").Value & ""))
                                qtostr = qtostr & ",PER:" & Trim(Val(rsRefStock.Fields("PER").Value & ""))
                                qtostr = qtostr & ",Total:" & Trim(Val(rsRefStock.Fields("Total").Value & ""))
                                STRinf(Rem1) = qtostr
                                If WHArea = "BRI" Then LOnHand = Trim(Val(rsRefStock.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then LOnHand = Trim(Val(rsRefStock.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then LOnHand = Trim(Val(rsRefStock.Fields("PER").Value & ""))

                                STRinf(Status) = LOnHand
                            End If
                        End If
                    End If
                End If
                ' Fallback lookup through a parameterised query. It tries SKU first and then Part,
                ' and both exclude rows with status DTS.
                If x = False Then
                    'search product code
                    Dim qdRef As DAO.QueryDef = dbRef.CreateQueryDef("", "PARAMETERS pCode Text (255); Select * from RefPart where SKU = pCode and (Status<>'DTS')")
                    qdRef.Parameters("pCode").Value = HoldLMC
                    rsRef = qdRef.OpenRecordset()
                    If rsRef.RecordCount = 0 Then
                        rsRef.Close()
                        qdRef.SQL = "PARAMETERS pCode Text (255); Select * from RefPart where Part = pCode and (Status<>'DTS')"
                        qdRef.Parameters("pCode").Value = HoldLMC
                        rsRef = qdRef.OpenRecordset()
                    End If

                    If rsRef.RecordCount > 0 Then
                        ' MoveLast makes RecordCount the full count. Only a single match is
                        ' accepted, and two or more matches leave the line marked as not found.
                        rsRef.MoveLast()
                        If rsRef.RecordCount = 1 Then
                            STRinf(ProductCode) = fnPad(rsRef.Fields("Part").Value & "")
                            STRinf(BarCode) = fnPad(rsRef.Fields("BarCode").Value & "")
                            STRinf(ProductName1) = fnPad(rsRef.Fields("Desc").Value & "")

                            STRinf(PriceBasic) = Format(Val(rsRef.Fields("PriceA").Value & ""), "#####0.00")
                            STRinf(Discount1) = ""
                            Dim ordqtycc As Integer = Val(STRinf(QuantityOrd))
                            Dim ppacksize As Double = Val(rsRef.Fields("PackSize").Value & "")
                            If ppacksize > 1 Then
                                If Int(ordqtycc / ppacksize) <> ordqtycc / ppacksize Then
                                    ordqtycc = (Int(ordqtycc / ppacksize) + 1) * ppacksize
                                    STRinf(QuantityOrd) = ordqtycc
                                    STRinf(QuantityShip) = ordqtycc
                                End If
                            End If
                            CRefPrice = Val(rsRef.Fields("PriceA").Value & "")
                            CustomerDisc = ""
                            STRinf(Cost) = Format(Val(rsRef.Fields("Cost").Value & ""), "#####0.00")
                            STRinf(Status) = Trim(rsRef.Fields("Status").Value & "")
                            STRinf(Rem1) = ""
                            If STRinf.Length > Lic Then
                                STRinf(Lic) = Trim(rsRef.Fields("PackSize").Value & "")
                                If PackUnitN = True And STRinf.Length > PackUnit Then
                                    STRinf(PackUnit) = Trim(rsRef.Fields("PackUnit").Value & "")
                                End If
                            End If
                            rsRefStock.Seek("=", Trim(rsRef.Fields("SKU").Value & ""))
                            Dim LOnHand As String = ""
                            Dim qtostr As String = ""
                            If rsRefStock.NoMatch = False Then
                                qtostr = qtostr & "BRI:" & Trim(Val(rsRefStock.Fields("BRI").Value & ""))
                                qtostr = qtostr & ",MEL:" & Trim(Val(rsRefStock.Fields("MEL").Value & ""))
                                qtostr = qtostr & ",PER:" & Trim(Val(rsRefStock.Fields("PER").Value & ""))
                                qtostr = qtostr & ",Total:" & Trim(Val(rsRefStock.Fields("Total").Value & ""))
                                STRinf(Rem1) = qtostr
                                If WHArea = "BRI" Then LOnHand = Trim(Val(rsRefStock.Fields("BRI").Value & ""))
                                If WHArea = "MEL" Then LOnHand = Trim(Val(rsRefStock.Fields("MEL").Value & ""))
                                If WHArea = "PER" Then LOnHand = Trim(Val(rsRefStock.Fields("PER").Value & ""))

                                STRinf(Status) = LOnHand
                            End If
                            x = True
                        End If
                    End If
                    rsRef.Close()
                    qdRef.Close()
                    ' Lines with no match keep their own code and barcode but are flagged "***Not
                    ' Found" with status X.
                    If x = False Then
                        STRinf(ProductName1) = "***Not Found"
                        STRinf(Status) = "X"
                        STRinf(Rem1) = ""
                    End If
                End If
                ' Fields are rejoined with the "~_" token, replacing the single-character
                ' separator.
                Lines(i) = String.Join("~_", STRinf)
            Next
            'adjust lines
            Lines(0) = Lines(0).Replace(d, "~_")
            dx = String.Join("~|", Lines)
            GetProductRefStatus = dx
        Catch ex As Exception
            ' Unlike the reconciliation method, a space follows the "!" here.
            GetProductRefStatus = "! " + ex.Message
        Finally
            ' These handles are closed on both success and error. rsRef and qdRef are already
            ' closed inside the loop for each line.
            If rsRefPart IsNot Nothing Then rsRefPart.Close()
            If rsRefStock IsNot Nothing Then rsRefStock.Close()
            If dbs IsNot Nothing Then dbs.Close()
            If dbRef IsNot Nothing Then dbRef.Close()
        End Try
    End Function


End Class
