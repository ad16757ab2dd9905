' Decides whether a part has an active customer special price by scanning a two-dimensional array
' of customer price rows twice. The first pass matches rows on the part's group key, and the
' second matches rows on the part number. The group key comes from the price level, the preferred
' supplier or the group code, depending on flags in the settings recordsets. A row counts only if
' the reference date from Infoset falls inside the row's date window.
Option Strict Off
Imports System
Imports System.Net.Mail
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib
Imports System.Web.Mail
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.Page
Imports GemBox.Spreadsheet
Imports Microsoft.Reporting.WebForms
Partial Public Class DraleRex
    Inherits System.Web.UI.Page
#Region "Vehicle - PartMasterForm.vb"
    Private Function isSpecialPrice(ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal businfoset As DAO.Recordset, ByVal custprceset As Object, ByVal cRows As Integer) As Boolean
        '03/14 fix
        Dim j, k, f, v, o, q, b0, b1, b2, r, pp, vv As Integer
        ' These are column indexes into custprceset, whose first dimension is the column and
        ' second the row: e holds the group key, o the subgroup, r the part number, v the start
        ' date and w the end date.
        Dim c, e, p, s, t, u, w As Integer
        c = 0
        e = 1
        o = 2
        p = 3
        q = 4
        r = 5
        s = 6
        t = 7
        u = 8
        v = 9
        w = 10
        Dim bIsSpecial As Boolean = False
        Dim g, h As String
        Dim i As Double

        Dim pnts As String = ""
        ' The PriceLvl flag takes precedence. Without it, PriceBySupplier chooses PrefSupp over
        ' GrpCode as the key that rows in column e must equal.
        If Infoset.Fields("PriceLvl").Value = True Then
            g = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                g = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                g = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If

        h = Trim(ps.Fields("SubGroup").Value & "")
        i = 0.0#
        Dim CheckDate As Boolean = False
        ' pbsdate is the reference date for every row's window. For example, an end date one day
        ' before it gives a DateDiff of -1, so the row is skipped.
        Dim pbsdt As Date = Infoset.Fields("pbsdate").Value
        Dim edt As Date
        Dim sdt As Date
        Dim partno, rtnmsg As String
        Dim pp1 As Double
        partno = Trim(ps.Fields("Part").Value & "")
        pp1 = Val(ps.Fields("Price1").Value & "")

        ' When cRows is zero or negative, both loops are skipped and the result is False.
        If cRows > 0 Then
            For k = 0 To cRows - 1
                If (Trim(custprceset(e, k) & "") > "" And Trim(custprceset(e, k) & "") = Trim(g)) Then
                    CheckDate = False
                    ' A row is out of its window when its end date is before pbsdate or its start
                    ' date is after it. A blank or unparseable date leaves that side of the window
                    ' open.
                    If IsDate(custprceset(w, k) & "") Then
                        edt = custprceset(w, k)
                        If DateDiff("d", pbsdt, edt) < 0 Then
                            CheckDate = True
                        End If
                    End If
                    If IsDate(custprceset(v, k) & "") Then
                        sdt = custprceset(v, k)
                        If DateDiff("d", pbsdt, sdt) > 0 Then
                            CheckDate = True
                        End If
                    End If
                    If CheckDate = False Then
                        ' A group row qualifies when column p is non-blank or column q is
                        ' positive. Its subgroup must also be blank, which matches any subgroup,
                        ' or equal the part's subgroup.
                        If (Trim(custprceset(e, k) & "") > "" And Trim(custprceset(p, k) & "") > "" And Trim(custprceset(e, k) & "") = Trim(g)) Then
                            If (Trim(custprceset(o, k) & "") = "" Or Trim(custprceset(o, k) & "") = Trim(h)) Then bIsSpecial = True
                        End If
                        If (Trim(custprceset(e, k) & "") > "" And Val(custprceset(q, k) & "") > 0 And Trim(custprceset(e, k) & "") = g) Then
                            If (Trim(custprceset(o, k) & "") = "" Or Trim(custprceset(o, k) & "") = h) Then bIsSpecial = True
                        End If
                    End If
                End If
            Next k
            ' Part-number rows qualify with no subgroup check, when column p is non-blank or
            ' column s is positive.
            For j = 0 To cRows - 1
                If (Trim(custprceset(r, j) & "") > "" And Trim(custprceset(r, j) & "") = partno) Then
                    CheckDate = False
                    If IsDate(custprceset(w, j) & "") Then
                        edt = custprceset(w, j)
                        If DateDiff("d", pbsdt, edt) < 0 Then
                            CheckDate = True
                        End If
                    End If
                    If IsDate(custprceset(v, j) & "") Then
                        sdt = custprceset(v, j)
                        If DateDiff("d", pbsdt, sdt) > 0 Then
                            CheckDate = True
                        End If
                    End If
                    If CheckDate = False Then
                        If (Trim(custprceset(r, j) & "") > "" And Trim(custprceset(r, j) & "") = partno) Then
                            If (Trim(custprceset(p, j) & "") > "") Then bIsSpecial = True
                            If Val(custprceset(s, j) & "") > 0 Then bIsSpecial = True
                        End If
                    End If
                End If
            Next j
        End If
        ' Once the flag is set it is never cleared, so later rows cannot undo an earlier match.
        Return bIsSpecial
    End Function


#End Region

End Class
