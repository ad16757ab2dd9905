' Evaluates a VBScript expression by wrapping it in a generated Function Main and running it
' through the script control. It returns the result as text, or "!" followed by the error message
' on failure.
Imports Microsoft.VisualBasic
Imports System.Web

Public Class createFormula

    Private script As New MSScriptControl.ScriptControl

    Public Function generateFormula(ByVal fValue As String) As String
        Try
            script.Language = "VBScript"
            ' UseSafeSubset limits the script to objects marked safe for scripting.
            script.UseSafeSubset = True

            Dim testString As String
            Dim testInt As Integer = 0
            Dim SW As New Stopwatch()
            Dim Result As String = ""
            SW.Start()

            Dim fForm = LCase("202.50 * 7 +6")

            testString = ""
            testString = testString & "Function Main()" & vbNewLine

            Dim impString As String = fForm
            impString = impString.Replace(vbNewLine, " ")

            While InStr(impString, "  ") > 0
                impString = impString.Replace("  ", " ")
            End While


            ' Each then/else branch becomes an assignment to main, so "if x > 1 then 5 else 6"
            ' turns into "if x > 1 then main = 5 else main = 6". Otherwise "202.50 * 7 +6" becomes
            ' "main = 202.50 * 7 +6", and Eval returns 1423.5.
            If InStr(LCase(fForm), "then") > 0 Then
                impString = impString.Replace("then", "then main =").Replace("else", "else main =")
                impString = impString.Replace("  ", " ")
                impString = impString.Replace("main = if ", " if ")
            Else
                impString = "main = " & impString
            End If

            testString = testString & impString & vbNewLine

            testString = testString & "End Function" & vbNewLine
            script.AddCode(testString)
            Result = script.Eval("Main")
            SW.Stop()


            generateFormula = Result

        Catch x As Exception
            ' The leading "!" lets callers tell error text from a computed value.
            generateFormula = "!" & x.Message
        End Try
    End Function
End Class
