' Stand-in for the MSScriptControl.ScriptControl COM object (Windows only), used by createFormula and
' DraleRex.evalFormula. It runs no script language: Eval works out a plain expression (arithmetic,
' comparisons, 'text', #date#) with DataTable.Compute, and the name of a function added with AddCode
' whose body is the single line "name = expression" gives that expression. Anything else throws.

Public Class ScriptControl
    Private code As String = ""

    Public Property Language As String = ""
    Public Property AllowUI As Boolean = True
    Public Property UseSafeSubset As Boolean

    Public Sub AddCode(ByVal code As String)
        Me.code &= code & vbLf
    End Sub

    Public Sub Reset()
        code = ""
    End Sub

    Public Function Eval(ByVal expression As String) As Object
        Dim name As String = Regex.Escape(expression.Trim())
        Dim m As Match = Regex.Match(code, "^\s*Function\s+" & name & "\s*\(\s*\)\s*\r?\n\s*" & name & "\s*=(.*)\r?\n\s*End\s+Function",
                                     RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        If m.Success Then expression = m.Groups(1).Value
        Dim result As Object = New DataTable().Compute(expression, "")
        ' Script numbers are doubles: 202.50 * 7 + 6 gives 1423.5, not the decimal 1423.50.
        If TypeOf result Is Decimal Then Return CDbl(result)
        Return result
    End Function
End Class
