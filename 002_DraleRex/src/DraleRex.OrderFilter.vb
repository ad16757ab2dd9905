' Builds the text of a SQL query that returns part numbers and ordered quantities from stock
' transactions joined to products. Settings are read from orderO by key through PBS.getO, and
' flags are tested with PBS.fnTrue. Each enabled setting appends another "and" condition after a
' select clause chosen by OrdType. ConsolidateOrders controls two things: whether the select sums
' quantities, and whether the query ends with GROUP BY or ORDER BY. Those two parts must stay in
' step. For an OrdType other than CO, BO or JC, no select clause is set, so the result starts with
' the appended conditions.
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath

Partial Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns the finished statement without running it. OrdType picks the select clause, and
    ''' WHArea narrows the result by source area unless it is blank, CONSOLIDATED or ALL.
    ''' </summary>
    Private Function GenerateOrderFilter(ByVal orderO() As String, ByVal WHArea As String, ByVal OrdType As String) As String

        Dim suppCode As String = ""

        ' The supplier code is read once here and later matched against either the preferred or
        ' the secondary supplier column.
        suppCode = PBS.getO(orderO, 1, "SuppCode")
        Dim orderFilter As String = ""

        ' CO and JC read the ord column and BO reads bkord. Consolidated mode wraps the column in
        ' sum() so that one row per part comes back. The id pattern uses the Access/Jet '*'
        ' wildcard to match ids with that prefix.
        If OrdType = "CO" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                orderFilter = "Select stktrans.part, sum(stktrans.ord) as unitOrders " & _
                         "from pbo.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'CO*' "
            Else
                orderFilter = "Select stktrans.part, stktrans.ord as unitOrders " & _
                         "from pbo.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'CO*' "
            End If
        End If

        If OrdType = "BO" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                orderFilter = "Select stktrans.part, sum(stktrans.bkord) as unitOrders " & _
                         "from pbo.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'BO*' "
            Else
                orderFilter = "Select stktrans.part, stktrans.bkord as unitOrders " & _
                         "from pbo.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'BO*' "
            End If
        End If

        If OrdType = "JC" Then
            If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
                orderFilter = "Select stktrans.part, sum(stktrans.ord) as unitOrders " & _
                         "from pbs.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'JC*' "
            Else
                orderFilter = "Select stktrans.part, stktrans.ord as unitOrders " & _
                         "from pbs.stktrans " & _
                                "inner join product on product.part = stktrans.part " & _
                                "where stktrans.id like 'JC*' "
            End If
        End If


        ' A date bound is added only when IsDate accepts the text. The text is inserted as read,
        ' not reformatted, between # delimiters, which is Jet's date literal form.
        If IsDate(PBS.getO(orderO, 1, "FromDate")) Then orderFilter = orderFilter & " and  stktrans.duedate >= #" & PBS.getO(orderO, 1, "FromDate") & "#"
        If IsDate(PBS.getO(orderO, 1, "ToDate")) Then orderFilter = orderFilter & " and stktrans.duedate <= #" & PBS.getO(orderO, 1, "ToDate") & "#"


        ' When SecondarySupplier is false the match is on PrefSupp, otherwise on PrefSupp2. Single
        ' quotes are doubled so that a code like AB'C becomes AB''C inside the literal.
        If Not PBS.fnTrue(PBS.getO(orderO, 1, "SecondarySupplier")) Then
            orderFilter = orderFilter & " and Product.PrefSupp='" & Replace(suppCode, "'", "''") & "'"
        Else
            orderFilter = orderFilter & " and Product.PrefSupp2='" & Replace(suppCode, "'", "''") & "'"
        End If


        ' Group, subgroup and category follow one pattern. A non-blank trimmed value adds an
        ' equality test, or an inequality when the matching Exclude flag is set. Blank values add
        ' nothing.
        If Trim(PBS.getO(orderO, 1, "GrpCode")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeGrpCode")) Then
                orderFilter = orderFilter & _
                             " and Product.GrpCode = '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
            Else
                orderFilter = orderFilter & _
                            " and Product.GrpCode <> '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
            End If
        End If
        ' ExcludeZZ drops group ZZ but keeps products with no group code. A plain <> comparison
        ' alone would also reject rows whose group code is null.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeZZ")) Then orderFilter = orderFilter & " and (product.grpcode <>'ZZ' " & _
                                                                    "or isnull(grpcode)=true) "


        If Trim(PBS.getO(orderO, 1, "SubGroup")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeSubGroup")) Then
                orderFilter = orderFilter & _
                             " and Product.SubGroup = '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
            Else
                orderFilter = orderFilter & _
                            " and Product.SubGroup <> '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
            End If
        End If

        If Trim(PBS.getO(orderO, 1, "Category")) > "" Then
            If Not PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeCategory")) Then
                orderFilter = orderFilter & _
                             " and Product.Category = '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
            Else
                orderFilter = orderFilter & _
                            " and Product.Category <> '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
            End If
        End If


        ' A Location on its own is matched exactly. With a ToLocation it becomes an inclusive
        ' string range; for example, A1 to B9 keeps A5 and B2 but not C1.
        If Trim(PBS.getO(orderO, 1, "Location")) > "" Then
            If Trim(PBS.getO(orderO, 1, "ToLocation")) = "" Then
                orderFilter = orderFilter & _
                             " and Product.Location = '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
            Else
                orderFilter = orderFilter & _
                            " and Product.Location >= '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
                orderFilter = orderFilter & _
                           " and Product. Location <= '" & Replace(Trim(PBS.getO(orderO, 1, "ToLocation")), "'", "''") & "'"
            End If
        End If

        ' The area test is case-insensitive and trims WHArea, but the value inserted into the
        ' query is the untrimmed WHArea.
        If Trim(WHArea) > "" And Not (UCase(Trim(WHArea)) = "CONSOLIDATED") And Not (UCase(Trim(WHArea)) = "ALL") Then
            orderFilter = orderFilter & " and Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"
        End If

        If PBS.fnTrue(PBS.getO(orderO, 1, "ActiveOnly")) Then orderFilter = orderFilter & _
                                                          " and  Product.Active = true  "

        ' DailyOrder and StockOrder add opposite conditions on Stktrans.StockOrder, so when both
        ' are set no row can match.
        If PBS.fnTrue(PBS.getO(orderO, 1, "DailyOrder")) Then orderFilter = orderFilter & _
                                                            " and Stktrans.StockOrder = false"


        If PBS.fnTrue(PBS.getO(orderO, 1, "StockOrder")) Then orderFilter = orderFilter & _
                                                           " and Stktrans.StockOrder = true "
        If PBS.fnTrue(PBS.getO(orderO, 1, "Air")) Then orderFilter = orderFilter & _
                                                           " and Product.Air = true  "
        If PBS.fnTrue(PBS.getO(orderO, 1, "Sea")) Then orderFilter = orderFilter & _
                                                           " and Product.Sea = true  "
        ' This condition is always appended. It keeps transactions whose status is null or sorts
        ' at or below 'O' by string comparison.
        orderFilter = orderFilter & " and (isnull(stktrans.status) or stktrans.status <='O')"

        ' Consolidated queries group by part to pair with the sum() in the select clause.
        ' Otherwise rows are listed by part and then by transaction id.
        If PBS.fnTrue(PBS.getO(orderO, 1, "ConsolidateOrders")) Then
            orderFilter = orderFilter & " GROUP BY Stktrans.Part"
        Else
            orderFilter = orderFilter & " Order BY Stktrans.Part, Stktrans.ID"
        End If
        Return orderFilter
    End Function


End Class
