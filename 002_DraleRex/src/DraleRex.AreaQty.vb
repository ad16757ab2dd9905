' Builds text fragments that describe a part's stock quantities, either per warehouse area or for
' the whole part. Each fragment comes in variants fed by different sources: a DAO recordset pair
' walked with Seek and MoveNext, a SQL query run through getD for the part in a DataRowView, or
' area rows the caller has already fetched. The createAreaQty family returns a bracketed list of
' rows, with a header row and one row per area when WHArea is given and four labelled product
' totals otherwise. The createAreaDetails family returns one object of key:value pairs for a
' single area. Every quantity passes through formatN1, and Available is always In Stk less
' CustOrdQty less JCOrdQty.
Partial Public Class DraleRex
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Whole numbers are shown with no decimal places and anything else is rounded to one, so 12
    ''' gives "12", 12.36 gives "12.4" and -3.5 gives "-3.5". The argument goes through Val, so text
    ''' that does not start with a number becomes 0 and prints "0".
    ''' </summary>
    Public Function formatN1(ByVal v) As String
        If Val(v) = Int(Val(v)) Then
            Return Format(Val(v), "#######0")
        Else
            Return Format(Val(v), "######0.0")
        End If
    End Function
    ''' <summary>
    ''' Walks the consignment rows of the current product in ps and returns a header ['Area','In
    ''' Stk','Avail'] followed by one row per area with its name, stock and available quantity. With
    ''' WHArea empty it ignores csgnset and returns four labelled totals taken from ps. When the
    ''' seek finds no key at or after the part, the result is just "[]".
    ''' </summary>
    Function createAreaQty(ByVal WHArea As String, ByRef ps As DAO.Recordset, ByRef csgnset As DAO.Recordset) As String
        'returns AreaQty - csgnset positioned at started area in part
        Dim AreaQty = "["
        If WHArea > "" Then
            ' Seek needs csgnset to be a table-type recordset with an index set. The empty second
            ' key value lets ">=" stop on the first index entry for this part.
            csgnset.Seek(">=", ps.Fields("Part").Value & "", "")
            If Not csgnset.NoMatch Then
                AreaQty &= "['Area','In Stk','Avail']"
                Do While Not csgnset.EOF
                    ' Seek ">=" can land on a later part when this one has no rows, so the trimmed
                    ' part comparison ends the loop there. The recordset is left on that row or at
                    ' EOF.
                    If Trim(csgnset.Fields("Part").Value & "") <> Trim(ps.Fields("Part").Value & "") Then Exit Do
                    AreaQty &= ","
                    AreaQty &= "["
                    AreaQty &= fnDlm(csgnset.Fields("Area").Value & "") & ","
                    AreaQty &= fnDlm(formatN1(Val(csgnset.Fields("Instkqty").Value & ""))) & ","
                    ' Available is derived as In Stk - CustOrdQty - JCOrdQty. For 10, 3 and 2.5
                    ' this gives 4.5, printed "4.5"; for 10, 3 and 2 it prints "5". Blank fields
                    ' count as 0 through Val, and the result can be negative.
                    AreaQty &= fnDlm(formatN1(Val(csgnset.Fields("Instkqty").Value & "") - Val(csgnset.Fields("CustOrdQty").Value & "") - Val(csgnset.Fields("JCOrdQty").Value & "")))
                    AreaQty &= "]"
                    csgnset.MoveNext()
                Loop
            End If
        Else
            If AreaQty > "[" Then AreaQty &= ","
            AreaQty &= "["
            AreaQty &= "'In Stk'" & ","
            ' Each total is a [label, value] pair; the four pairs are joined by commas and closed
            ' by the outer bracket added at the end.
            AreaQty &= fnDlm(formatN1(Val(ps.Fields("Instkqty").Value & "")))   'in stk
            AreaQty &= "]" & ","
            AreaQty &= "["
            AreaQty &= "'C/Ord'" & ","
            AreaQty &= fnDlm(formatN1(Val(ps.Fields("CustOrdQty").Value & "")))
            AreaQty &= "]" & ","
            AreaQty &= "["
            AreaQty &= "'BkOrd'" & ","
            AreaQty &= fnDlm(formatN1(Val(ps.Fields("BkOrdQty").Value & "")))
            AreaQty &= "]" & ","
            AreaQty &= "["
            AreaQty &= "'S/Ord'" & ","
            AreaQty &= fnDlm(formatN1(Val(ps.Fields("SuppOrdQty").Value & "")))
            AreaQty &= "]"
        End If
        AreaQty &= "]"
        Return AreaQty
    End Function
    ''' <summary>
    ''' Gives the same kind of list as createAreaQty, but reads the areas with a query for the part
    ''' in dr instead of walking a recordset, so no recordset position is changed. Single quotes in
    ''' the part are doubled so the value stays inside the SQL string literal.
    ''' </summary>
    Function createAreaQtySQL(ByVal WHArea As String, ByVal dr As Data.DataRowView) As String
        'returns AreaQty - 
        Dim AreaQty = "["
        If WHArea > "" Then
            'use area
            Dim sql = "Select Part,Area, InStkQty,CustOrdQty,BkOrdQty,JCOrdQty from ProdCsgn where Part ='" & Replace(dr("Part") & "", "'", "''") & "' and Area > '.' "
            ' Only the first table of the returned data set is read. Rows come in whatever order
            ' the database returns, since the query has no ORDER BY.
            Dim dt As Data.DataTable = getD(sql).Tables(0)
            If dt.Rows.Count > 0 Then
                AreaQty &= "['Area','In Stk','Avail']"
                For rc = 0 To dt.Rows.Count - 1
                    AreaQty &= ","
                    AreaQty &= "["
                    AreaQty &= fnDlm(dt.Rows(rc)("Area")) & ","
                    AreaQty &= fnDlm(formatN1(Val(dt.Rows(rc)("Instkqty") & ""))) & ","
                    AreaQty &= fnDlm(formatN1(Val(dt.Rows(rc)("Instkqty") & "") - Val(dt.Rows(rc)("CustOrdQty") & "") - Val(dt.Rows(rc)("JCOrdQty") & "")))
                    AreaQty &= "]"
                Next
            End If

        Else
            If AreaQty > "[" Then AreaQty &= ","
            AreaQty &= "["
            AreaQty &= "'In Stk'" & ","
            AreaQty &= fnDlm(formatN1(Val(dr("Instkqty") & ""))) & ","   'in stk
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'C/Ord'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(dr("CustOrdQty") & ""))) & ","
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'BkOrd'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(dr("BkOrdQty") & ""))) & ","
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'S/Ord'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(dr("SuppOrdQty") & ""))) & ","
            AreaQty &= "]"
        End If
        AreaQty &= "]"
        Return AreaQty
    End Function
    ''' <summary>
    ''' Variant for callers that have already selected the part's area rows: drvArea supplies the
    ''' per-area lines and drProduct the whole-part totals. Unlike the other two, it writes the
    ''' header whenever WHArea is set. An empty drvArea therefore returns "[['Area','In
    ''' Stk','Avail']]".
    ''' </summary>
    Function createAreaQtyDRV(ByVal WHArea As String, drProduct As DataRow, ByVal drvArea() As Data.DataRowView) As String
        'returns AreaQty 
        Dim AreaQty = "["
        If WHArea > "" Then
            AreaQty &= "['Area','In Stk','Avail']"
            For Each drv As Data.DataRowView In drvArea
                AreaQty &= ","
                AreaQty &= "["
                AreaQty &= fnDlm(drv("Area")) & ","
                AreaQty &= fnDlm(formatN1(Val(drv("Instkqty") & ""))) & ","
                AreaQty &= fnDlm(formatN1(Val(drv("Instkqty") & "") - Val(drv("CustOrdQty") & "") - Val(drv("JCOrdQty") & "")))
                AreaQty &= "]"
            Next
        Else
            If AreaQty > "[" Then AreaQty &= ","
            AreaQty &= "["
            AreaQty &= "'In Stk'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(drProduct("Instkqty") & ""))) & ","   'in stk
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'C/Ord'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(drProduct("CustOrdQty") & ""))) & ","
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'BkOrd'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(drProduct("BkOrdQty") & ""))) & ","
            AreaQty &= "]"
            AreaQty &= ","
            AreaQty &= "["
            AreaQty = AreaQty & "'S/Ord'" & ","
            AreaQty = AreaQty & fnDlm(formatN1(Val(drProduct("SuppOrdQty") & ""))) & ","
            AreaQty &= "]"
        End If
        AreaQty &= "]"
        Return AreaQty
    End Function
    ''' <summary>
    ''' Returns one object holding quantities, sales and use figures, location, and purchase and
    ''' sale dates for area WHArea of the current product. It returns an empty string when WHArea is
    ''' empty or the part has no row for that area. It seeks and walks ProdCsgnset the same way
    ''' createAreaQty does, ending on the next part's first row or at EOF.
    ''' </summary>
    Function createAreaDetails(ByVal WHArea As String, ByRef productSet As DAO.Recordset, ByRef ProdCsgnset As DAO.Recordset) As String
        'returns AreaDetail and sets ProdCsgnset to WHArea for part
        Dim AreaDetail = ""
        If WHArea > "" Then
            ProdCsgnset.Seek(">=", productSet.Fields("Part").Value & "", "")
            If Not ProdCsgnset.NoMatch Then
                Do While Not ProdCsgnset.EOF
                    If Trim(ProdCsgnset.Fields("Part").Value & "") <> Trim(productSet.Fields("Part").Value & "") Then Exit Do
                    ' The area match ignores case and surrounding spaces. Rows of other areas are
                    ' stepped over rather than ending the loop, so every row of the part is read.
                    If Trim(UCase(ProdCsgnset.Fields("Area").Value & "")) = Trim(UCase(WHArea)) Then
                        AreaDetail &= "{"
                        AreaDetail &= fnQ("Area") & ":" & fnQ(ProdCsgnset.Fields("Area").Value & "") & ","
                        ' Quantities are written as bare formatted numbers, while keys, area,
                        ' location and dates are passed through fnQ.
                        AreaDetail &= fnQ("InStkQty") & ":" & formatN1(Val(ProdCsgnset.Fields("Instkqty").Value & "")) & ","
                        AreaDetail &= fnQ("CustOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("CustOrdQty").Value & "")) & ","
                        AreaDetail &= fnQ("SuppOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("SuppOrdQty").Value & "")) & ","
                        AreaDetail &= fnQ("BkOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("BkOrdQty").Value & "")) & ","
                        AreaDetail &= fnQ("JCOrdQty") & ":" & formatN1(Val(ProdCsgnset.Fields("JCOrdQty").Value & "")) & ","
                        AreaDetail &= fnQ("Available") & ":" & formatN1(Val(ProdCsgnset.Fields("Instkqty").Value & "") - Val(ProdCsgnset.Fields("CustOrdQty").Value & "") - Val(ProdCsgnset.Fields("JCOrdQty").Value & "")) & ","
                        AreaDetail &= fnQ("MinLvlQty") & ":" & formatN1(Val(ProdCsgnset.Fields("MinLvlQty").Value & "")) & ","
                        AreaDetail &= fnQ("MaxLvlQty") & ":" & formatN1(Val(ProdCsgnset.Fields("MaxLvlQty").Value & "")) & ","

                        AreaDetail &= fnQ("AveSale") & ":" & formatN1(Val(ProdCsgnset.Fields("AveSale").Value & "")) & ","
                        AreaDetail &= fnQ("SalQtyMtd") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyMtd").Value & "")) & ","
                        AreaDetail &= fnQ("SalQtyYtd") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyYtd").Value & "")) & ","
                        AreaDetail &= fnQ("SalQtyLY") & ":" & formatN1(Val(ProdCsgnset.Fields("SalQtyLY").Value & "")) & ","
                        AreaDetail &= fnQ("UseQtyMtd") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyMtd").Value & "")) & ","
                        AreaDetail &= fnQ("UseQtyYtd") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyYtd").Value & "")) & ","
                        AreaDetail &= fnQ("UseQtyLY") & ":" & formatN1(Val(ProdCsgnset.Fields("UseQtyLY").Value & "")) & ","
                        AreaDetail &= fnQ("AveSale") & ":" & formatN1(Val(ProdCsgnset.Fields("AveSale").Value & "")) & ","

                        ' Dates are emitted as their text form after Trim, not reformatted, so
                        ' their appearance follows the field value converted to a string.
                        AreaDetail &= fnQ("Location") & ":" & fnQ(Trim(ProdCsgnset.Fields("Location").Value & "")) & ","
                        AreaDetail &= fnQ("FPurDate") & ":" & fnQ(Trim(ProdCsgnset.Fields("FPurDate").Value & "")) & ","
                        AreaDetail &= fnQ("LPurDate") & ":" & fnQ(Trim(ProdCsgnset.Fields("LPurDate").Value & "")) & ","
                        AreaDetail &= fnQ("FSaleDate") & ":" & fnQ(Trim(ProdCsgnset.Fields("FSaleDate").Value & "")) & ","
                        AreaDetail &= fnQ("LSaleDate") & ":" & fnQ(Trim(ProdCsgnset.Fields("LSaleDate").Value & ""))
                        AreaDetail &= "}"
                    End If
                    ProdCsgnset.MoveNext()
                Loop
            End If
        End If
        AreaDetail = AreaDetail & ""
        Return AreaDetail
    End Function
    ''' <summary>
    ''' Query-based counterpart of createAreaDetails: it selects the part's row for WHArea directly
    ''' and uses only the first row returned, so no recordset is walked or repositioned. The area
    ''' test is done by the database, so case handling follows its comparison rules rather than the
    ''' UCase and Trim match used by the recordset version.
    ''' </summary>
    Function createAreaDetailsSQL(ByVal WHArea As String, ByVal dr As Data.DataRowView) As String
        'returns AreaDetail for WHArea of part
        Dim AreaDetail = ""
        If WHArea > "" Then
            Dim sql = "Select Part,Area, InStkQty,CustOrdQty,SuppOrdQty,BkOrdQty,JCOrdQty,MinLvlQty,MaxLvlQty,AveSale,SalQtyMtd,SalQtyYtd,UseQtyMtd,UseQtyYtd,UseQtyLY,"
            sql = sql & " SalQtyLY,Location,FPurDate,LPurDate,FSaleDate,LSaleDate from ProdCsgn where Part ='" & Replace(dr("Part") & "", "'", "''") & "' and Area = '" & Replace(WHArea, "'", "''") & "'"
            Dim dt As Data.DataTable = getD(sql).Tables(0)
            If dt.Rows.Count > 0 Then
                ' If several rows share the part and area, only the first returned contributes;
                ' the rest are ignored.
                Dim r = dt.Rows(0)
                AreaDetail &= "{"
                AreaDetail &= fnQ("Area") & ":" & fnQ(r("Area") & "") & ","
                AreaDetail &= fnQ("InStkQty") & ":" & formatN1(Val(r("Instkqty") & "")) & ","
                AreaDetail &= fnQ("CustOrdQty") & ":" & formatN1(Val(r("CustOrdQty") & "")) & ","
                AreaDetail &= fnQ("SuppOrdQty") & ":" & formatN1(Val(r("SuppOrdQty") & "")) & ","
                AreaDetail &= fnQ("BkOrdQty") & ":" & formatN1(Val(r("BkOrdQty") & "")) & ","
                AreaDetail &= fnQ("JCOrdQty") & ":" & formatN1(Val(r("JCOrdQty") & "")) & ","
                ' Available is derived as in the quantity lists: InStkQty 8, CustOrdQty 2 and
                ' JCOrdQty 1 give 5, printed "5".
                AreaDetail &= fnQ("Available") & ":" & formatN1(Val(r("Instkqty") & "") - Val(r("CustOrdQty") & "") - Val(r("JCOrdQty") & "")) & ","
                AreaDetail &= fnQ("MinLvlQty") & ":" & formatN1(Val(r("MinLvlQty") & "")) & ","
                AreaDetail &= fnQ("MaxLvlQty") & ":" & formatN1(Val(r("MaxLvlQty") & "")) & ","

                AreaDetail &= fnQ("AveSale") & ":" & formatN1(Val(r("AveSale") & "")) & ","
                AreaDetail &= fnQ("SalQtyMtd") & ":" & formatN1(Val(r("SalQtyMtd") & "")) & ","
                AreaDetail &= fnQ("SalQtyYtd") & ":" & formatN1(Val(r("SalQtyYtd") & "")) & ","
                AreaDetail &= fnQ("SalQtyLY") & ":" & formatN1(Val(r("SalQtyLY") & "")) & ","
                AreaDetail &= fnQ("UseQtyMtd") & ":" & formatN1(Val(r("UseQtyMtd") & "")) & ","
                AreaDetail &= fnQ("UseQtyYtd") & ":" & formatN1(Val(r("UseQtyYtd") & "")) & ","
                AreaDetail &= fnQ("UseQtyLY") & ":" & formatN1(Val(r("UseQtyLY") & "")) & ","
                AreaDetail &= fnQ("AveSale") & ":" & formatN1(Val(r("AveSale") & "")) & ","

                AreaDetail &= fnQ("Location") & ":" & fnQ(Trim(r("Location") & "")) & ","
                AreaDetail &= fnQ("FPurDate") & ":" & fnQ(Trim(r("FPurDate") & "")) & ","
                AreaDetail &= fnQ("LPurDate") & ":" & fnQ(Trim(r("LPurDate") & "")) & ","
                AreaDetail &= fnQ("FSaleDate") & ":" & fnQ(Trim(r("FSaleDate") & "")) & ","
                AreaDetail &= fnQ("LSaleDate") & ":" & fnQ(Trim(r("LSaleDate") & ""))
                AreaDetail &= "}"
            End If
        End If
        AreaDetail = AreaDetail & ""
        Return AreaDetail
    End Function

End Class
