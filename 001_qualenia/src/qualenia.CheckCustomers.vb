' Matches imported order lines to customer records, creating a customer when none matches, and
' checks whether an order or its products already exist. The three CheckCustomerExists functions
' share one flow: take a code from a fixed column of the split line (or from the customer-code box
' when it is ticked), strip punctuation, query the customer table, and if nothing is found fill
' the first row of CustomerDT from the line and save it through pdb.UpdateDS. Each returns either
' the code to use or a message beginning with "!", so callers must test the first character before
' treating the result as a code. AbvCity shortens state and country names for the address lines
' those functions build. checkProductsExist rewrites dsOrd's Stktrans parts in place and appends
' missing part numbers to addNewParts, and CreatePbstransDT builds a one-row Pbstrans table with
' blank defaults.
Imports System.Runtime.InteropServices.Marshal
Imports DraleRex
Imports PeachDBServer
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up or creates the customer for one order line and returns its code, or a message
    ''' starting with "!". The code comes from column 3, from column 22 for the netoman definition,
    ''' or from the customer-code box when it is ticked; the box value is not upper-cased, unlike
    ''' the column values. ExGst is copied unchanged into GSTExempt of a created customer.
    ''' </summary>
    Public Function CheckCustomerExistsNetoMethod(rawLne() As String, ExGst As String) As String

        'ExGst is for tas customers i.e .ExGst ='Y'

        Dim dsCust As New DataSet
        Dim CheckCust As String
        CheckCust = UCase(Trim("" & rawLne(3)))
        If LCase(cboOrderDef.Text) = "netoman" Then
            CheckCust = UCase(Trim("" & rawLne(22)))
        End If
        If chkCustCode.Checked Then
            CheckCust = Trim("" & txtCustCode.Text)
        End If

        'Replace any unwanted chracters
        CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

        Dim SQLStr As String = "Select custcode from customer where custcode = '" & CheckCust & "'"
        dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")

        Dim TmpCust As DataRow

        ' A result with no table at all is reported as a connection failure at the end, while an
        ' empty table means the customer is missing.
        If dsCust.Tables.Count > 0 Then
            If dsCust.Tables(0).Rows.Count > 0 Then
                Return CheckCust
            Else
                ' When the code was typed in by hand, a missing customer is returned as an error
                ' instead of being created.
                If chkCustCode.Checked Then

                    Return "!Customer " & CheckCust & " Not found - Add to Peach then restart qualenia program"
                Else
                    ' The first row of CustomerDT is overwritten in place as the new customer, so
                    ' any column not set below keeps whatever that row already held.
                    TmpCust = CustomerDT.Rows(0)

                    ' Codes over ten characters are replaced by the decimal text of the string's
                    ' hash code; a negative hash such as -1234567 keeps its minus sign until the
                    ' next line strips it, leaving 1234567.
                    If (CheckCust.Length) > 10 Then
                        CheckCust = CStr(CheckCust.GetHashCode)
                    End If

                    CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

                    ' The shortened code is looked up again, so a line whose hashed code was
                    ' created earlier reuses that customer instead of adding a second one.
                    SQLStr = "Select custcode from customer where custcode = '" & CheckCust & "'"
                    dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")
                    If dsCust.Tables.Count > 0 Then
                        If dsCust.Tables(0).Rows.Count > 0 Then
                            Return CheckCust
                        End If
                    End If

                    ' Column positions differ by layout: netoman lines take the name from columns
                    ' 1 and 2 (replaced by column 3 when that is non-blank), the address from 4 to
                    ' 8, and drawer, Internet and phone from 22 to 24; other layouts use columns 3
                    ' to 11 and set no phone.
                    If LCase(cboOrderDef.Text) = "netoman" Then
                        'REM Add the customer to the database
                        TmpCust("CustCode") = UCase(CheckCust)
                        TmpCust("Name") = StrConv(Trim(Trim(rawLne(1) & " " & Trim("" & rawLne(2)))), vbProperCase)
                        If Trim("" & rawLne(3)) > "" Then
                            TmpCust("Name") = StrConv(Trim("" & rawLne(3)), vbProperCase)
                        End If
                        TmpCust("Address1") = StrConv(Trim("" & rawLne(4)), vbProperCase)
                        TmpCust("Address2") = StrConv(Trim("" & rawLne(5)), vbProperCase)
                        ' Suburb and state are abbreviated separately and the state part is
                        ' upper-cased, so "fremantle" and "Western Australia" give "Fremantle WA".
                        TmpCust("Address3") = AbvCity(Trim("" & rawLne(6))) & " " & UCase(AbvCity(Trim("" & rawLne(7))))
                        TmpCust("PCode") = Trim("" & rawLne(8))
                        TmpCust("Internet") = LCase(Trim("" & rawLne(23)))
                        TmpCust("Drawer") = Trim("" & rawLne(22))
                        TmpCust("RptCode") = UCase("NETO")
                        TmpCust("GSTExempt") = ExGst
                        TmpCust("Phone") = LCase(Trim("" & rawLne(24)))

                    Else 'SAP customer
                        'REM Add the customer to the database
                        TmpCust("CustCode") = UCase(CheckCust)
                        TmpCust("Name") = StrConv(Trim("" & rawLne(4)), vbProperCase)
                        TmpCust("Address1") = StrConv(Trim("" & rawLne(6)), vbProperCase)
                        TmpCust("Address2") = StrConv(Trim("" & rawLne(7)) & " " & Trim("" & rawLne(8)), vbProperCase)
                        TmpCust("Address3") = AbvCity(Trim("" & rawLne(9))) & " " & AbvCity(Trim("" & rawLne(11)))
                        TmpCust("PCode") = Trim("" & rawLne(10))
                        TmpCust("Internet") = LCase(Trim("" & rawLne(5)))
                        TmpCust("Drawer") = Trim("" & rawLne(3))
                        ' The report code is the upper-cased order definition name, unlike the
                        ' fixed NETO code in the netoman branch.
                        TmpCust("RptCode") = UCase(cboOrderDef.Text)
                        TmpCust("GSTExempt") = ExGst
                    End If
                    ' BillTo is set only when the box is ticked and its text is non-blank.
                    If chkBillTo.Checked And Trim("" & txtBillTo.Text) > "" Then
                        TmpCust("BillTo") = Trim("" & txtBillTo.Text)
                    End If

                    ' The dataset is cleared so it holds only CustomerDT when saved; UpdateDS's
                    ' reply counts as an error only if it starts with "!", otherwise the new code
                    ' is returned below.
                    dsCust.Reset()
                    dsCust.Tables.Add(CustomerDT)
                    Dim UpdateMsg As String = pdb.UpdateDS(dsCust, pbsDB)
                    If Mid(UpdateMsg, 1, 1) = "!" Then
                        Return UpdateMsg
                    End If
                End If

            End If
        Else
            Return "!Cannot connect to database"
        End If

        Return CheckCust

    End Function

    ''' <summary>
    ''' Same lookup-or-create flow as the method above, for a layout whose code, name, Internet,
    ''' phone and address columns sit between 10 and 20. When stripping leaves no code, the
    ''' customer-code box is used instead, and the first query doubles apostrophes in the value.
    ''' </summary>
    Public Function CheckCustomerExistsMagnetoMethod(rawLne() As String, ExGst As String) As String

        'ExGst is for tas customers i.e .ExGst ='Y'

        Dim dsCust As New DataSet
        Dim CheckCust As String
        CheckCust = UCase(Trim("" & rawLne(10)))


        If chkCustCode.Checked Then
            CheckCust = Trim("" & txtCustCode.Text)
        End If

        'Replace any unwanted chracters
        CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
        'Chinese order Custcode = ""
        If CheckCust = "" Then CheckCust = Trim("" & txtCustCode.Text)

        Dim SQLStr As String = "Select custcode from customer where custcode = '" & Replace(CheckCust, "'", "''") & "'"
        dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")

        Dim TmpCust As DataRow

        If dsCust.Tables.Count > 0 Then
            If dsCust.Tables(0).Rows.Count > 0 Then
                Return CheckCust
            Else
                If chkCustCode.Checked Then

                    Return "!Customer " & CheckCust & " Not found - Add to Peach then restart qualenia program"
                Else
                    TmpCust = CustomerDT.Rows(0)

                    ' As above, codes over ten characters become hash-code text, and the stripping
                    ' after it drops a leading minus sign.
                    If (CheckCust.Length) > 10 Then
                        CheckCust = CStr(CheckCust.GetHashCode)
                    End If

                    CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

                    SQLStr = "Select custcode from customer where custcode = '" & CheckCust & "'"
                    dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")
                    If dsCust.Tables.Count > 0 Then
                        If dsCust.Tables(0).Rows.Count > 0 Then
                            Return CheckCust
                        End If
                    End If

                    'REM Add the customer to the database


                    TmpCust("CustCode") = UCase(CheckCust)
                    TmpCust("Name") = StrConv(Trim("" & rawLne(11)), vbProperCase)

                    TmpCust("Address1") = StrConv(Trim("" & rawLne(15)), vbProperCase)
                    TmpCust("Address2") = StrConv(Trim("" & rawLne(16)) & " " & Trim("" & rawLne(17)), vbProperCase)
                    TmpCust("Address3") = AbvCity(Trim("" & rawLne(19))) & " " & AbvCity(Trim("" & rawLne(20)))
                    TmpCust("PCode") = Trim("" & rawLne(18))
                    TmpCust("Internet") = LCase(Trim("" & rawLne(12)))
                    TmpCust("Drawer") = Trim("" & rawLne(10))
                    TmpCust("RptCode") = UCase(cboOrderDef.Text)
                    TmpCust("GSTExempt") = ExGst
                    TmpCust("Phone") = LCase(Trim("" & rawLne(13)))

                    If chkBillTo.Checked And Trim("" & txtBillTo.Text) > "" Then
                        TmpCust("BillTo") = Trim("" & txtBillTo.Text)
                    End If

                    dsCust.Reset()
                    dsCust.Tables.Add(CustomerDT)
                    Dim UpdateMsg As String = pdb.UpdateDS(dsCust, pbsDB)
                    If Mid(UpdateMsg, 1, 1) = "!" Then
                        Return UpdateMsg
                    End If
                End If

            End If
        Else
            Return "!Cannot connect to database"
        End If

        Return CheckCust

    End Function

    ''' <summary>
    ''' Same flow for a layout keyed by the email in column 16, so an email still longer than ten
    ''' characters after stripping is stored under a hashed code. Unlike the other two, it fills
    ''' separate delivery address fields from columns 19 to 23 and a mobile number, leaves Drawer
    ''' blank and uses the fixed report code CHLAD.
    ''' </summary>
    Public Function CheckCustomerExistsChannelAdvisorMethod(rawLne() As String, ExGst As String) As String
        'ExGst is for tas customers i.e .ExGst ='Y'

        Dim dsCust As New DataSet
        Dim CheckCust As String
        CheckCust = UCase(Trim("" & rawLne(16)))    'Email

        If chkCustCode.Checked Then
            CheckCust = Trim("" & txtCustCode.Text)
        End If

        'Replace any unwanted chracters
        CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")
        'Chinese order Custcode = ""
        If CheckCust = "" Then CheckCust = Trim("" & txtCustCode.Text)

        Dim SQLStr As String = "Select custcode from customer where custcode = '" & Replace(CheckCust, "'", "''") & "'"
        dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")

        Dim TmpCust As DataRow

        If dsCust.Tables.Count > 0 Then
            If dsCust.Tables(0).Rows.Count > 0 Then
                Return CheckCust
            Else
                If chkCustCode.Checked Then

                    Return "!Customer " & CheckCust & " Not found - Add to Peach then restart qualenia program"
                Else
                    TmpCust = CustomerDT.Rows(0)

                    ' The hashed code is checked again at the next query, so repeat orders from
                    ' the same email find the customer created earlier.
                    If (CheckCust.Length) > 10 Then
                        CheckCust = CStr(CheckCust.GetHashCode)
                    End If

                    CheckCust = CheckCust.Replace("-", "").Replace("*", "").Replace("#", "").Replace(" ", "").Replace("&", "").Replace("'", "")

                    SQLStr = "Select custcode from customer where custcode = '" & CheckCust & "'"
                    dsCust = pdb.GetDS(SQLStr, pbsDB, "Customer")
                    If dsCust.Tables.Count > 0 Then
                        If dsCust.Tables(0).Rows.Count > 0 Then
                            Return CheckCust
                        End If
                    End If

                    'REM Add the customer to the database


                    TmpCust("CustCode") = UCase(CheckCust)
                    ' The name joins columns 17 and 18 with a space, each proper-cased on its own.
                    TmpCust("Name") = StrConv(Trim("" & rawLne(17)), vbProperCase) & " " & StrConv(Trim("" & rawLne(18)), vbProperCase)

                    TmpCust("Address1") = StrConv(Trim("" & rawLne(8)), vbProperCase)
                    TmpCust("Address2") = StrConv(Trim("" & rawLne(9)) & " " & Trim("" & rawLne(10)), vbProperCase)
                    TmpCust("Address3") = AbvCity(Trim("" & rawLne(11))) & " " & AbvCity(Trim("" & rawLne(13)))
                    TmpCust("PCode") = Trim("" & rawLne(12))
                    TmpCust("DelAd1") = StrConv(Trim("" & rawLne(19)), vbProperCase)
                    TmpCust("DelAd2") = StrConv(Trim("" & rawLne(20)), vbProperCase)
                    TmpCust("DelAd3") = AbvCity(Trim("" & rawLne(21))) & " " & AbvCity(Trim("" & rawLne(22)))
                    TmpCust("DelPCode") = Trim("" & rawLne(23))
                    TmpCust("Internet") = LCase(Trim("" & rawLne(16)))
                    TmpCust("Drawer") = ""
                    TmpCust("RptCode") = "CHLAD"
                    TmpCust("GSTExempt") = ExGst
                    TmpCust("Phone") = LCase(Trim("" & rawLne(24)))
                    TmpCust("Mobile") = LCase(Trim("" & rawLne(25)))

                    If chkBillTo.Checked And Trim("" & txtBillTo.Text) > "" Then
                        TmpCust("BillTo") = Trim("" & txtBillTo.Text)
                    End If

                    dsCust.Reset()
                    dsCust.Tables.Add(CustomerDT)
                    Dim UpdateMsg As String = pdb.UpdateDS(dsCust, pbsDB)
                    If Mid(UpdateMsg, 1, 1) = "!" Then
                        Return UpdateMsg
                    End If
                End If

            End If
        Else
            Return "!Cannot connect to database"
        End If

        Return CheckCust

    End Function


    ''' <summary>
    ''' Returns True when a CO or IE transaction with this order number is found, optionally
    ''' narrowed to the typed customer code. With isSplit only pboDB is searched; otherwise pbsDB is
    ''' searched first and pboDB second, and the first hit returns. Quotes are doubled so an order
    ''' number such as O'Neil-1 stays inside the literal.
    ''' </summary>
    Public Function CheckIfOrderExists(OrderID As String) As Boolean


        Dim SQLStr As String = ""


        Dim dstemp As New DataSet

        If isSplit Then

            SQLStr = "Select distinct OrderNo from Pbstrans where (trntype = 'CO' or trntype = 'IE') AND OrderNo = '" & Replace(OrderID, "'", "''") & "' "
            ' The customer filter applies only when the box is ticked and holds non-blank text.
            If chkCustCode.Checked And Trim(txtCustCode.Text) > "" Then
                SQLStr = SQLStr & " and custCode = '" & Replace(Trim(txtCustCode.Text), "'", "''") & "'"
            End If

            dstemp = pdb.GetDS(SQLStr, pboDB, "Pbstrans")
            If dstemp.Tables.Count > 0 Then
                If dstemp.Tables(0).Rows.Count > 0 Then
                    Return True
                End If
            End If
        Else
            SQLStr = "Select distinct OrderNo from Pbstrans where (trntype = 'CO' or trntype = 'IE') AND OrderNo = '" & Replace(OrderID, "'", "''") & "' "
            If chkCustCode.Checked And Trim(txtCustCode.Text) > "" Then
                SQLStr = SQLStr & " and custCode = '" & Replace(Trim(txtCustCode.Text), "'", "''") & "'"
            End If

            dstemp = pdb.GetDS(SQLStr, pbsDB, "Pbstrans")
            If dstemp.Tables.Count > 0 Then
                If dstemp.Tables(0).Rows.Count > 0 Then
                    Return True
                End If
            End If
            dstemp.Reset()

            ' Same query against pboDB, so an order stored in either place counts as existing.
            SQLStr = "Select distinct OrderNo from Pbstrans where (trntype = 'CO' or trntype = 'IE') AND OrderNo = '" & Replace(OrderID, "'", "''") & "'"
            If chkCustCode.Checked And Trim(txtCustCode.Text) > "" Then
                SQLStr = SQLStr & " and custCode = '" & Replace(Trim(txtCustCode.Text), "'", "''") & "'"
            End If

            dstemp = pdb.GetDS(SQLStr, pboDB, "Pbstrans")
            If dstemp.Tables.Count > 0 Then
                If dstemp.Tables(0).Rows.Count > 0 Then
                    Return True
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Lower-cases the text and swaps full state and country names for abbreviations. Longer names
    ''' are replaced before "australia" because it occurs inside them: "australian capital
    ''' territory" would otherwise become "(AUS)n capital territory". Results over five characters
    ''' are proper-cased, so "WA" keeps its capitals while "victoria park" becomes "VIC park" and
    ''' then "Vic Park".
    ''' </summary>
    Public Function AbvCity(ByVal str As String) As String
        str = LCase(str)
        str = str.Replace("western australia", "WA")
        str = str.Replace("south australia", "SA")
        str = str.Replace("northern territory", "NT")
        str = str.Replace("victoria", "VIC")
        str = str.Replace("new south wales", "NSW")
        str = str.Replace("queensland", "QLD")
        str = str.Replace("tasmania", "TAS")
        str = str.Replace("australian capital territory", "ACT")
        str = str.Replace("australia", "(AUS)")
        ' Only a value that is exactly "au" after the earlier swaps becomes AUS; "au" inside a
        ' longer word is left alone.
        If str = "au" Then str = "AUS"
        str = str.Replace("new zealand", "(NZ)")
        If str.Length > 5 Then
            str = StrConv(str, vbProperCase)
        End If
        Return str
    End Function
    ''' <summary>
    ''' Checks each Stktrans part through pdb.GetXDS against PRODUCT and either queues missing parts
    ''' in addNewParts or, with alternates ticked, looks them up as supplier parts and rewrites
    ''' matching order lines. A lookup whose DataSetName starts with "!" is shown in a MsgBox, and
    ''' processing continues with whatever came back.
    ''' </summary>
    Public Sub checkProductsExist(ByVal dsOrd As DataSet)
        Dim i As Integer
        If dsOrd.Tables("Stktrans").Rows.Count > 0 Then
            Dim dsTmp As New DataSet
            ' Works on a copy so the column removals leave dsOrd untouched; once Pbstrans is
            ' removed, the first remaining table must be the Stktrans copy, since that is the one
            ' renamed Product.
            dsTmp = dsOrd.Copy

            'only need part and UID columns from the original dataset
            dsTmp.Tables.Remove("Pbstrans")
            dsTmp.Tables(0).TableName = "Product"
            Dim dcTmp As New DataColumn
            ' Columns are read from the original table while they are removed from the copy, so
            ' the removals do not disturb the loop; the name match ignores case.
            For Each dcTmp In dsOrd.Tables("Stktrans").Columns
                If LCase(dcTmp.ColumnName) = "uid" Or LCase(dcTmp.ColumnName) = "part" Then
                    'Do nothing
                Else
                    dsTmp.Tables("Product").Columns.Remove(dcTmp.ColumnName)
                End If
            Next
            'Now need another dstemp copy to check for alternates
            Dim dsTmp2 As New DataSet
            ' Clone copies only the structure, giving an empty UID/SuppPart/SuppProd table that
            ' collects the parts not found.
            dsTmp2 = dsTmp.Clone
            dsTmp2.Tables(0).TableName = "ProdAlt"
            dsTmp2.Tables(0).Columns("Part").ColumnName = "SuppPart"
            dsTmp2.Tables(0).Columns.Add("SuppProd")

            dsTmp = pdb.GetXDS(dsTmp, pbsDB, "PRODUCT", "Part", "")
            If Mid(dsTmp.DataSetName, 1, 1) = "!" Then
                MsgBox("Checking Part Exists: " & dsTmp.DataSetName, MsgBoxStyle.Exclamation)
            End If

            For i = 0 To dsTmp.Tables(0).Rows.Count - 1
                ' A blank or zero UID after the lookup marks a part with no product row, and blank
                ' part numbers are skipped.
                If Val(dsTmp.Tables(0).Rows(i).Item("UID") & "") = 0 Then
                    If Trim("" & dsTmp.Tables(0).Rows(i).Item("Part")) > "" Then
                        Dim drow As DataRow
                        drow = dsTmp2.Tables(0).NewRow
                        drow("UID") = 0
                        drow("SuppPart") = Trim("" & dsTmp.Tables(0).Rows(i).Item("Part"))
                        drow("SuppProd") = ""
                        dsTmp2.Tables(0).Rows.Add(drow)
                        If chkAlternates.Checked = False Then
                            ' Parts are matched together with their separators, so a part whose
                            ' number appears inside one already listed, such as "AB1" after
                            ' "AB12, ", is still added.
                            ' addNewParts is a ", "-separated list with a trailing separator and
                            ' keeps growing across calls.
                            If InStr(", " & addNewParts, ", " & Trim("" & dsTmp.Tables(0).Rows(i).Item("Part")) & ", ") = 0 Then
                                addNewParts = addNewParts & Trim("" & dsTmp.Tables(0).Rows(i).Item("Part")) & ", "
                            End If
                        End If
                    End If
                End If
            Next
            ' Without alternates, missing parts were already queued above and dsTmp2 is not used
            ' further.
            If chkAlternates.Checked And dsTmp2.Tables(0).Rows.Count > 0 Then
                'Check product alternates exist
                dsTmp2 = pdb.GetXDS(dsTmp2, pbsDB, "prodalt", "SupPart", "")
                If Mid(dsTmp2.DataSetName, 1, 1) = "!" Then
                    MsgBox("Checking Alternate Exists: " & dsTmp2.DataSetName, MsgBoxStyle.Exclamation)
                End If
                For i = 0 To dsTmp2.Tables(0).Rows.Count - 1
                    'Alternate not found, add to list of parts to add
                    If Val(dsTmp2.Tables(0).Rows(i).Item("UID") & "") = 0 Then
                        ' A supplier part with no alternate row is queued with the same
                        ' separator-bounded duplicate test.
                        If InStr(", " & addNewParts, ", " & Trim("" & dsTmp2.Tables(0).Rows(i).Item("SuppPart")) & ", ") = 0 Then
                            addNewParts = addNewParts & Trim("" & dsTmp2.Tables(0).Rows(i).Item("SuppPart")) & ", "
                        End If
                    Else
                        'Change the part number in dsOrd 
                        Dim x As Integer
                        ' Exit For means only the first order line with this part is rewritten;
                        ' for example, part XY9 with alternate product AB100 becomes part AB100
                        ' and its description "Bolt" becomes "Bolt (XY9)".
                        For x = 0 To dsOrd.Tables("Stktrans").Rows.Count - 1
                            If dsOrd.Tables("Stktrans").Rows(x).Item("Part") = dsTmp2.Tables(0).Rows(i).Item("SuppPart") Then
                                dsOrd.Tables("Stktrans").Rows(x).Item("Part") = dsTmp2.Tables(0).Rows(i).Item("SuppProd")
                                dsOrd.Tables("Stktrans").Rows(x).Item("description") = dsOrd.Tables("Stktrans").Rows(x).Item("description") & " (" & dsTmp2.Tables(0).Rows(i).Item("SuppPart") & ")"
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds an in-memory Pbstrans table with one row whose string columns hold empty text and
    ''' whose double columns hold zero, so callers can fill fields without meeting DBNull. UID and
    ''' the money totals are doubles, while dates, weights and rates are stored as text. The Boolean
    ''' Packed column is neither string nor double, so it stays DBNull.
    ''' </summary>
    Private Function CreatePbstransDT() As DataTable

        Dim dtPbs As New DataTable("Pbstrans")
        Dim strType As Type
        strType = Type.GetType("System.String")
        Dim dblType As Type
        dblType = Type.GetType("System.Double")
        Dim boolType As Type
        boolType = Type.GetType("System.Boolean")
        dtPbs.Columns.Add("UID", dblType)
        dtPbs.Columns.Add("CustCode", strType)
        dtPbs.Columns.Add("BillTo", strType)
        dtPbs.Columns.Add("Name", strType)
        dtPbs.Columns.Add("Address1", strType)
        dtPbs.Columns.Add("Address2", strType)
        dtPbs.Columns.Add("Address3", strType)
        dtPbs.Columns.Add("DelName", strType)
        dtPbs.Columns.Add("DelAd1", strType)
        dtPbs.Columns.Add("DelAd2", strType)
        dtPbs.Columns.Add("DelAd3", strType)
        dtPbs.Columns.Add("PackSlip", strType)
        dtPbs.Columns.Add("OrderNo", strType)
        dtPbs.Columns.Add("Date", strType)
        dtPbs.Columns.Add("DueDate", strType)
        dtPbs.Columns.Add("Reference", strType)
        dtPbs.Columns.Add("SalesMan", strType)
        dtPbs.Columns.Add("Courier", strType)
        dtPbs.Columns.Add("ConNote", strType)
        dtPbs.Columns.Add("Cartons", strType)
        dtPbs.Columns.Add("Weight", strType)
        dtPbs.Columns.Add("Message", strType)
        dtPbs.Columns.Add("SubTotal", dblType)
        dtPbs.Columns.Add("Freight", dblType)
        dtPbs.Columns.Add("GST", dblType)
        dtPbs.Columns.Add("Total", dblType)
        dtPbs.Columns.Add("Area", strType)
        dtPbs.Columns.Add("Status", strType)
        dtPbs.Columns.Add("UserID", strType)
        dtPbs.Columns.Add("Paid", dblType)
        dtPbs.Columns.Add("Unpaid", dblType)
        dtPbs.Columns.Add("PmtMethod", strType)
        dtPbs.Columns.Add("Tendered", strType)
        dtPbs.Columns.Add("Change", strType)
        dtPbs.Columns.Add("InvoicedBy", strType)
        dtPbs.Columns.Add("PackedBy", strType)
        dtPbs.Columns.Add("CheckedBy", strType)
        dtPbs.Columns.Add("CashDiscRate", strType)
        dtPbs.Columns.Add("CashDiscAmount", strType)
        dtPbs.Columns.Add("CommRate", strType)
        dtPbs.Columns.Add("CommAmount", strType)
        dtPbs.Columns.Add("PayDays", strType)
        dtPbs.Columns.Add("PayDate", strType)
        dtPbs.Columns.Add("DeptCode", strType)
        dtPbs.Columns.Add("GLCode", strType)
        dtPbs.Columns.Add("EDIPartnerAdd", strType)
        dtPbs.Columns.Add("Taxnumber", strType)
        dtPbs.Columns.Add("Packed", boolType)
        dtPbs.Columns.Add("COReference", strType)


        'Add a new row to the DataTable
        Dim dr As DataRow
        ' The row is added before the defaults are set, so they are written through Rows(0).
        dr = dtPbs.NewRow
        dtPbs.Rows.Add(dr)
        Dim mycol As DataColumn
        For Each mycol In dtPbs.Columns
            If mycol.DataType Is Type.GetType("System.String") Then
                dtPbs.Rows(0).Item(mycol.ColumnName) = ""
            End If
            If mycol.DataType Is Type.GetType("System.Double") Then
                dtPbs.Rows(0).Item(mycol.ColumnName) = 0
            End If

        Next
        Return dtPbs
    End Function

End Class
