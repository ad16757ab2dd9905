Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.XML
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Checksums
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Threading

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the table most recently produced by generateDTFormula or evalDTFormula; each of them
    ''' writes it just before returning, so it is page-instance state shared by those calls.
    ''' </summary>
    Dim dtThreadResult As DataTable
    ''' <summary>
    ''' Holds the value most recently produced by generateFormula, which is NaN when compiling or
    ''' running the formula fails.
    ''' </summary>
    Dim doubleThreadResult As Double
    ''' <summary>
    ''' Validates a formula by resolving each {Table.Field} against the database through GetPBSData,
    ''' then compiling it with generateDTFormula in check-only mode. It returns "Success", or a
    ''' message that starts with "!". A formula with no braces skips every check and returns
    ''' "Success".
    ''' </summary>
    Public Function checkFormula(ByVal sValue As String, ByVal dbLocation As String) As String
        ' Turns ^ into the & operator and ` into <, so a formula can be passed in without those
        ' two characters.
        sValue = sValue.Replace("^", "&")
        sValue = sValue.Replace("`", "<")
        Dim dt As New DataTable
        dt.TableName = "CheckFormula"
        Dim sRes As String = ""
        Dim decimalType As Type = Type.GetType("System.Decimal")
        Dim doubleType As Type = Type.GetType("System.Double")
        Dim floatType As Type = Type.GetType("System.Single")
        Dim intType As Type = Type.GetType("System.Integer")
        Dim dateType As Type = Type.GetType("System.DateTime")
        Dim strType As Type = Type.GetType("System.String")
        Dim blnType As Type = Type.GetType("System.Booelean")
        ' Splitting on "{" leaves any text before the first field in element 0, so the loop starts
        ' at 1. Each later element begins with a field name ended by "}".
        Dim splType() As String = sValue.Split("{")
        Dim fldName As String = ""
        Dim saveValue As String = sValue
        Try
            If splType.Length > 1 Then
                For i As Integer = 1 To splType.Length - 1
                    fldName = splType(i).Split("}"c)(0)
                    ' A field name with no dot fails at once with a syntax message. That message
                    ' has no leading "!", unlike the other errors.
                    If InStr(fldName, ".") = 0 Then
                        sRes = "Data Fields require {Table.Field} syntax."
                        checkFormula = sRes
                        Exit Function
                    End If

                    ' Only the first two dot-separated parts are used, so "a.b.c" gives table "a"
                    ' and field "b".
                    Dim fldTable As String = fldName.Split("."c)(0)
                    Dim fldField As String = fldName.Split("."c)(1)
                    ' Each part must be plain word characters or a bracketed name. Table and field
                    ' are pasted straight into the SQL below, so nothing else gets through.
                    If Not Regex.IsMatch(fldTable, "^(\w+|\[[^\]]+\])$") OrElse Not Regex.IsMatch(fldField, "^(\w+|\[[^\]]+\])$") Then
                        sRes = "!Invalid data field: " + fldName
                        checkFormula = sRes
                        Exit Function
                    End If
                    Dim dsFormula As DataSet
                    ' Builds an alias by joining table and field without brackets. For example,
                    ' Orders.Amount gives "Amount as OrdersAmount", and [My Tbl].Qty gives "Qty as
                    ' My TblQty".
                    Dim selectedField As String = fldField + " as " + (fldTable + fldField).Replace("[", "").Replace("]", "")
                    If InStr(LCase(fldTable), "info") > 0 Then
                        dsFormula = GetPBSData("Select top 1 " + selectedField + " from " + fldTable, "CheckFormula", dbLocation)
                    Else
                        dsFormula = GetPBSData("Select top 1 " + selectedField + " from " + fldTable, "CheckFormula", dbLocation)
                    End If
                    ' A DataSetName beginning with "!" is treated as an error text and returned to
                    ' the caller unchanged.
                    If Mid(dsFormula.DataSetName, 1, 1) = "!" Then
                        sRes = dsFormula.DataSetName
                        checkFormula = sRes
                        Exit Function
                    End If
                    ' Renames the aliased column by swapping the table name for "CheckFormula", so
                    ' OrdersAmount becomes CheckFormulaAmount. The formula token {Orders.Amount}
                    ' is rewritten to {CheckFormulaAmount}. String.Replace changes every
                    ' occurrence, so a field used twice is fully rewritten on its first pass and
                    ' skipped afterwards.
                    If Not dt.Columns.Contains(dsFormula.Tables(0).Columns(0).ColumnName.Replace(fldTable, dt.TableName)) Then
                        dt.Columns.Add(dsFormula.Tables(0).Columns(0).ColumnName.Replace(fldTable, dt.TableName), dsFormula.Tables(0).Columns(0).DataType)
                        saveValue = saveValue.Replace("{" + fldName + "}", "{" + dsFormula.Tables(0).Columns(0).ColumnName.Replace(fldTable, dt.TableName) + "}")
                    End If
                Next
                ' One row whose first column is DBNull gives the generated loop something to run
                ' over. Its typed null handling (Val of "" is 0) is what gets exercised.
                Dim drNew As DataRow = dt.NewRow
                drNew(0) = DBNull.Value
                dt.Rows.Add(drNew)
                ' The rewritten formula is attached to column 0, which is where generateDTFormula
                ' looks for work.
                dt.Columns(0).ExtendedProperties.Add("Formula", saveValue)
                ' With checkOnly True the code is only compiled, never run. Compile errors come
                ' back as a TableName starting with "!".
                dt = generateDTFormula(dt, True)
                ' A "!Syntax Error." table name ends up as "!!Error in formula: Syntax Error."
                ' once the Catch below adds its own "!".
                If Mid(dt.TableName, 1, 1) = "!" Then
                    Throw New ArgumentException("!Error in formula: " + dt.TableName.Replace("!", ""))
                End If
            End If
            sRes = "Success"
        Catch ex As Exception
            ' Any failure, including the one thrown just above, is reported as "!" plus the
            ' exception message.
            sRes = "!" + ex.Message
        End Try
        checkFormula = sRes
    End Function
    ''' <summary>
    ''' Turns the "Formula" extended property of each column into VB source. The source is a
    ''' dtFormulas function that loops over every row and column and assigns each formula column
    ''' from the other fields of its row. That source is compiled in memory and, unless checkOnly is
    ''' set, run on dt. A failed compile is signalled by setting TableName to "!Syntax Error.".
    ''' </summary>
    Public Function generateDTFormula(ByVal dt As DataTable, ByVal checkOnly As Boolean) As DataTable
        Dim decimalType As Type = Type.GetType("System.Decimal")
        Dim doubleType As Type = Type.GetType("System.Double")
        Dim floatType As Type = Type.GetType("System.Single")
        Dim intType As Type = Type.GetType("System.Int32")
        Dim dateType As Type = Type.GetType("System.DateTime")
        Dim strType As Type = Type.GetType("System.String")
        Dim blnType As Type = Type.GetType("System.Boolean")
        Dim tab As String = Space(4)
        Dim retValue As String = ""
        Dim strFormula As String
        Dim column As Integer
        Dim sw1 As New Stopwatch
        Dim sw4 As New Stopwatch
        sw4.Start()
        ' The generated code can only use these four assemblies, matching the Imports that
        ' buildFunctionWrapper emits.
        Dim codeProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VB")
        Dim compilerParams As New CompilerParameters
        compilerParams.GenerateInMemory = True
        compilerParams.GenerateExecutable = False
        compilerParams.ReferencedAssemblies.Add("System.dll")
        compilerParams.ReferencedAssemblies.Add("System.Data.dll")
        compilerParams.ReferencedAssemblies.Add("System.Xml.dll")
        compilerParams.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

        'Build the statements to be evaluated
        Dim codeSnippet As StringBuilder
        codeSnippet = New StringBuilder("")
        ' Shape of the generated code: nested For loops over rw and cl. Each formula column adds
        ' an "If cl = n Then" block inside them, and the function returns dt.
        codeSnippet.Append("Function dtFormulas(dt As DataTable) As DataTable" & vbCrLf)
        codeSnippet.Append("Dim rw As Integer" & vbCrLf)
        codeSnippet.Append("Dim cl As Integer" & vbCrLf)
        codeSnippet.Append("For rw = 0 To dt.Rows.Count - 1" & vbCrLf)
        codeSnippet.Append(tab & "For cl = 0 To dt.Columns.Count - 1" & vbCrLf)
        For column = 0 To dt.Columns.Count - 1
            If dt.Columns(column).ExtendedProperties.Item("Formula") > "" Then
                strFormula = dt.Columns(column).ExtendedProperties.Item("Formula")
                '(13) Replace the {fields} with the field and Row of the current field
                Dim loopX As Integer
                Dim fldName As String = ""
                Dim rowFldName As String = ""
                Dim saveFormula As String = strFormula
                ' Each element after the first starts with a field token such as
                ' "CheckFormulaAmount}" or "Orders.Amount}".
                Dim splType() As String = saveFormula.Split("{")
                If splType.Length > 1 Then
                    For loopX = 1 To splType.Length - 1
                        rowFldName = splType(loopX).Split("}"c)(0)
                        fldName = rowFldName
                        ' Removing dots, brackets and parentheses turns the token into a column
                        ' name of dt, so {Orders.Amount} must match a column named OrdersAmount.
                        ' If no such column exists, the DataType lookup below throws.
                        fldName = rowFldName.Replace(".", "").Replace("(", "").Replace(")", "").Replace("[", "").Replace("]", "")
                        'set numbers to Val closing with blank for Null values
                        If dt.Columns(fldName).DataType = doubleType Or dt.Columns(fldName).DataType = floatType Or dt.Columns(fldName).DataType = decimalType Or dt.Columns(fldName).DataType = intType Then
                            strFormula = strFormula.Replace("{" + rowFldName + "}", "Val(dt.Rows(rw)(""" + fldName + """) & """")")
                            'set dates to closing with " & "" for Null values
                        ElseIf dt.Columns(fldName).DataType = dateType Then
                            strFormula = strFormula.Replace("{" + rowFldName + "}", "(dt.Rows(rw)(""" + fldName + """) & """")")
                            'set true false to closing with "" for null values
                        ElseIf dt.Columns(fldName).DataType = blnType Then
                            strFormula = strFormula.Replace("{" + rowFldName + "}", "dt.Rows(rw)(""" + fldName + """)")
                            'set strings to closing with "" for Null values
                        ElseIf dt.Columns(fldName).DataType = strType Then
                            strFormula = strFormula.Replace("{" + rowFldName + "}", "Trim(dt.Rows(rw)(""" + fldName + """) & """")")
                        End If
                    Next
                End If 'Fields are replaced

                Dim fType As String = strFormula

                Dim fLen As Integer = 0
                ' Rewrites every case variant of if, then, else, trim( and val( into lower case in
                ' place with the Mid statement. The plain Replace calls below only match lower
                ' case.
                For i = 1 To Len(fType)
                    If LCase(Mid(fType, i, 3)) = "if " Then Mid(fType, i, 3) = "if "
                    If LCase(Mid(fType, i, 4)) = "then" Then Mid(fType, i, 4) = "then"
                    If LCase(Mid(fType, i, 4)) = "else" Then Mid(fType, i, 4) = "else"
                    If LCase(Mid(fType, i, 5)) = "trim(" Then Mid(fType, i, 5) = "trim("
                    If LCase(Mid(fType, i, 4)) = "val(" Then Mid(fType, i, 4) = "val("
                Next i
                ' Conditional formulas become a single-line VB If. For example, "if {X} > 0 then 1
                ' else 0" gives "if Val(...) > 0 then dt.rows(rw)(cl) = 1 else dt.rows(rw)(cl) =
                ' 0".
                If InStr(LCase(strFormula), "if ") > 0 Then
                    ' Line breaks are flattened to spaces and runs of spaces collapsed, so the If
                    ' stays on one line and "then"/"else" are followed by exactly one space.
                    fType = fType.Replace(vbCrLf, " ")
                    Do While InStr(fType, "  ") > 0
                        fType = fType.Replace("  ", " ")
                    Loop
                    fType = fType.Replace("then", "then " + "dt.rows(rw)(cl)" + " =").Replace("else", "else " + "dt.rows(rw)(cl)" + " =")
                    fType = fType.Replace("  ", " ")
                    ' An "else if" would otherwise read "else dt.rows(rw)(cl) = if". The
                    ' assignment is removed so the nested If keeps its own then/else assignments.
                    fType = fType.Replace("dt.rows(rw)(cl) = if ", " if ")
                    fType = fType.Replace("then val", "then dt.rows(rw)(cl) = val")
                    fType = fType.Replace("then trim", "then dt.rows(rw)(cl) = trim")
                Else
                    ' A formula without "if " is a plain expression, and its value is assigned
                    ' straight to the current cell.
                    fType = "dt.rows(rw)(cl) = " + strFormula
                End If
                ' The cl guard limits the assignment to this column. Other columns in the same row
                ' are read but never written.
                codeSnippet.Append(tab & tab & "If cl = " + Trim(Str(column)) + " Then " + vbCrLf)
                codeSnippet.Append(tab & tab & tab & fType + vbCrLf)
                codeSnippet.Append(tab & tab & "End If" + vbCrLf)
            End If

        Next column
        codeSnippet.Append(tab & "Next cl" + vbCrLf)
        codeSnippet.Append("Next rw" + vbCrLf)
        codeSnippet.Append("Return dt" + vbCrLf)
        codeSnippet.Append("End Function" + vbCrLf)
        retValue = codeSnippet.ToString

        ' Text inside quotes is upper-cased, so ("CheckFormulaAmount") becomes
        ' ("CHECKFORMULAAMOUNT"). The lookup still works because DataTable column names are
        ' matched case-insensitively when unambiguous.
        retValue = ucaseSQL(retValue)
        Dim iJava As Boolean = False
        Dim dllLib As String

        If iJava Then
        Else
            'compile from VB
            dllLib = buildFunctionWrapper(retValue)
            ' The compiler returns errors in results.Errors rather than throwing, so a bad formula
            ' only takes the else branch below.
            Dim results As CompilerResults = codeProvider.CompileAssemblyFromSource(compilerParams, dllLib)

            'Get an instance of the ReportFunctions Class
            Dim compiledAssembly As Assembly
            Dim obj As Object = Nothing
            Dim objType As Object = Nothing
            Dim method As MethodInfo = Nothing
            Dim runType As Type
            Dim ra As Object
            If results.Errors.Count = 0 Then

                If Not checkOnly Then
                    compiledAssembly = results.CompiledAssembly
                    ' The type name and the method name must match what buildFunctionWrapper and
                    ' the snippet above emit.
                    obj = compiledAssembly.CreateInstance("ReportFunctions.EvalRunTime")
                    runType = obj.GetType
                    method = runType.GetMethod("dtFormulas")

                    'Call the dtFormulas method and get the results
                    Dim oParameters As DataTable() = {dt}
                    sw1.Start()
                    ' The same DataTable is passed in, filled row by row, and returned, so the
                    ' caller's table is changed in place.
                    dt = method.Invoke(obj, oParameters)

                    sw1.Stop()
                    sw4.Stop()
                    sw1.Start()
                    sw1.Stop()
                End If
            Else
                ' Callers detect failure through a leading "!" in the table name, as checkFormula
                ' does.
                dt.TableName = "!Syntax Error."
                sw1.Start()
                sw1.Stop()
            End If
        End If

        dtThreadResult = dt
        generateDTFormula = dtThreadResult

    End Function
    ''' <summary>
    ''' Walks the string one character at a time and upper-cases everything between quote marks,
    ''' leaving quotes and outside text as they are. Double and single quotes toggle the same flag,
    ''' so "" toggles twice and changes nothing. For example, x("ab") &amp; 'c' gives x("AB") &amp;
    ''' 'C'.
    ''' </summary>
    Public Function ucaseSQL(ByVal sqlString As String) As String
        Dim retString As String = ""
        Dim NextChar As String = ""
        Dim i As Integer
        Dim inQuote As Boolean = False

        For i = 1 To Len(sqlString)
            NextChar = Mid(sqlString, i, 1)
            If NextChar = Chr(34) Or NextChar = Chr(39) Then
                If Not inQuote Then
                    inQuote = True
                Else
                    inQuote = False
                End If
            Else
                If inQuote Then NextChar = UCase(NextChar)
            End If
            retString = retString + NextChar
        Next i
        ucaseSQL = retString
    End Function
    ''' <summary>
    ''' Wraps a function's source in namespace ReportFunctions, class EvalRunTime, with the Imports
    ''' the compiled code relies on. The callers create ReportFunctions.EvalRunTime by that exact
    ''' name.
    ''' </summary>
    Public Function buildFunctionWrapper(ByVal sFunction As String) As String
        Dim sCode As StringBuilder = New StringBuilder("")
        sCode.Append("Imports System" + vbCrLf)
        sCode.Append("Imports System.Xml" + vbCrLf)
        sCode.Append("Imports System.Data" + vbCrLf)
        sCode.Append("Imports Microsoft.VisualBasic" + vbCrLf)
        sCode.Append("Namespace ReportFunctions" + vbCrLf)
        sCode.Append("Class EvalRunTime " + vbCrLf)
        sCode.Append(sFunction + vbCrLf)
        sCode.Append("End Class " + vbCrLf)
        sCode.Append("End Namespace" + vbCrLf)

        buildFunctionWrapper = sCode.ToString
    End Function
    ''' <summary>
    ''' Compiles a standalone expression into a calcFormula function returning Double and runs it.
    ''' For example, "2*3" becomes "return 2*3" and yields 6. A compile error or any exception gives
    ''' Double.NaN.
    ''' </summary>
    Public Function generateFormula(ByVal sValue As String) As Double
        Try
            Dim codeSnippet As StringBuilder
            Dim strFormula As String = ""
            Dim sw1 As New Stopwatch
            Dim sw2 As New Stopwatch

            sw2.Start()
            Dim codeProvider As CodeDomProvider = CodeDomProvider.CreateProvider("VB")
            Dim compilerParams As New CompilerParameters
            compilerParams.GenerateInMemory = True
            compilerParams.GenerateExecutable = False
            compilerParams.ReferencedAssemblies.Add("System.dll")
            compilerParams.ReferencedAssemblies.Add("System.Data.dll")
            compilerParams.ReferencedAssemblies.Add("System.Xml.dll")
            compilerParams.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")

            'Build the statements to be evaluated
            codeSnippet = New StringBuilder("")
            ' The fValue parameter is only there so Invoke has one argument to pass; the generated
            ' body does not read it.
            codeSnippet.Append("Function calcFormula(fValue as string) As Double" & vbCrLf)

            Dim fType As String = sValue

            Dim fLen As Integer = 0
            For i = 1 To Len(fType)
                If LCase(Mid(fType, i, 3)) = "if " Then Mid(fType, i, 3) = "if "
                If LCase(Mid(fType, i, 4)) = "then" Then Mid(fType, i, 4) = "then"
                If LCase(Mid(fType, i, 4)) = "else" Then Mid(fType, i, 4) = "else"
                If LCase(Mid(fType, i, 5)) = "trim(" Then Mid(fType, i, 5) = "trim("
                If LCase(Mid(fType, i, 4)) = "val(" Then Mid(fType, i, 4) = "val("
            Next i


            If InStr(LCase(fType), "if ") > 0 Then
                fType = fType.Replace(vbCrLf, " ")
                Do While InStr(fType, "  ") > 0
                    fType = fType.Replace("  ", " ")
                Loop
                ' "if a then b else c" becomes "if a then return b else return c", with an "else
                ' if" restored just after.
                fType = fType.Replace("then", "then " + "return ").Replace("else", "else " + "return ")
                fType = fType.Replace("  ", " ")
                fType = fType.Replace("then return if ", " if ")
                fType = fType.Replace("then val", "then return val")
                fType = fType.Replace("then trim", "then return trim")
            Else
                ' Without "if ", the whole text is a single return expression.
                fType = "return " + fType
            End If

            codeSnippet.Append(fType + vbCrLf)

            codeSnippet.Append("End Function" + vbCrLf)
            strFormula = codeSnippet.ToString

            Dim dllLib As String = buildFunctionWrapper(strFormula)

            Dim results As CompilerResults = codeProvider.CompileAssemblyFromSource(compilerParams, dllLib)

            'Get an instance of the ReportFunctions Class
            Dim compiledAssembly As Assembly
            Dim obj As Object = Nothing
            Dim objType As Object = Nothing
            Dim method As MethodInfo = Nothing
            Dim runType As Type
            Dim ra As Double
            If results.Errors.Count = 0 Then
                compiledAssembly = results.CompiledAssembly
                obj = compiledAssembly.CreateInstance("ReportFunctions.EvalRunTime")
                runType = obj.GetType
                method = runType.GetMethod("calcFormula")

                'Call the calcFormula method and get the results
                Dim fValue As String() = {fType}

                sw1.Start()
                ' The Object returned by Invoke is converted to Double on assignment. A result
                ' that cannot convert throws and lands in the Catch as NaN.
                ra = method.Invoke(obj, fValue)

                sw1.Stop()
                sw2.Stop()
                sw1.Start()
                sw1.Stop()
            Else
                sw1.Start()
                sw1.Stop()
                ra = Double.NaN
            End If

            doubleThreadResult = ra
            generateFormula = doubleThreadResult
        Catch ex As Exception
            doubleThreadResult = Double.NaN
            generateFormula = doubleThreadResult
        End Try
    End Function
    ''' <summary>
    ''' Evaluates formula columns one cell at a time with the VBScript ScriptControl. Each {field}
    ''' is replaced by the current row's value as a literal, and the script result is stored in the
    ''' cell. Any error stops the run and returns the table with TableName set to "!" plus up to 250
    ''' characters of the message.
    ''' </summary>
    Private Function evalDTFormula(ByVal dt As DataTable) As DataTable
        Dim msc As New MSScriptControl.ScriptControl
        msc.AllowUI = False
        msc.Language = "VBScript"
        ' The safe subset keeps the script engine from creating objects that are not marked safe
        ' for scripting.
        msc.UseSafeSubset = True
        Dim strFormula As String
        Dim fxText As String
        Dim tR As Integer = 0
        Dim tC As Integer = 0
        Dim sw1 As New Stopwatch
        Dim resultString As String = ""
        sw1.Start()
        Dim numRows As Integer = dt.Rows.Count - 1, numCols As Integer = dt.Columns.Count - 1
        Dim decimalType As Type = Type.GetType("System.Decimal")
        Dim doubleType As Type = Type.GetType("System.Double")
        Dim floatType As Type = Type.GetType("System.Single")
        Dim intType As Type = Type.GetType("System.Int32")
        Dim dateType As Type = Type.GetType("System.DateTime")
        Dim strType As Type = Type.GetType("System.String")
        Dim blnType As Type = Type.GetType("System.Boolean")
        Dim colTypes(numCols) As Type
        Try
            For tC = 0 To numCols
                colTypes(tC) = dt.Columns(tC).DataType
            Next

            For tR = 0 To numRows
                For tC = 0 To numCols
                    ' The formula is re-read from the column for each row, so each row's literal
                    ' substitution starts from the original {field} text.
                    If dt.Columns(tC).ExtendedProperties.Item("Formula") > "" Then
                        strFormula = dt.Columns(tC).ExtendedProperties.Item("Formula")
                        Dim splType() As String = strFormula.Split("{")
                        Dim col As Integer
                        Dim colName As String = ""
                        If splType.Length > 1 Then
                            For col = 1 To splType.Length - 1
                                colName = splType(col).Split("}"c)(0)
                                ' Tokens here must equal the column names exactly; nothing is
                                ' stripped as in generateDTFormula. A null number becomes 0,
                                ' because Val("") is 0.
                                If dt.Columns(colName).DataType = doubleType Or dt.Columns(colName).DataType = floatType Or dt.Columns(colName).DataType = decimalType Or dt.Columns(colName).DataType = intType Then
                                    strFormula = strFormula.Replace("{" + colName + "}", Val(dt.Rows(tR)(colName) & ""))
                                ElseIf dt.Columns(colName).DataType = dateType Then
                                    ' Dates become VBScript date literals, so a value printed as
                                    ' 1/2/2020 becomes #1/2/2020#.
                                    strFormula = strFormula.Replace("{" + colName + "}", "#" + Trim(dt.Rows(tR)(colName) & "") + "#")
                                ElseIf dt.Columns(colName).DataType = blnType Then
                                    strFormula = strFormula.Replace("{" + colName + "}", CStr(dt.Rows(tR)(colName)))
                                ElseIf dt.Columns(colName).DataType = strType Then
                                    ' Strings become quoted literals, and any embedded double
                                    ' quote becomes two single quotes so the literal is not cut
                                    ' short.
                                    strFormula = strFormula.Replace("{" + colName + "}", """" + Trim(dt.Rows(tR)(colName) & "").Replace("""", "''") + """")
                                End If
                            Next
                        End If
                        If InStr(LCase(strFormula), "if ") > 0 Then
                            fxText = ""
                            fxText = fxText & "Function Main()" + vbCrLf
                            Dim fType As String = strFormula
                            fType = fType.Replace(vbCrLf, " ")
                            Do While InStr(fType, "  ") > 0
                                fType = fType.Replace("  ", " ")
                            Loop
                            ' With "then", the result is assigned to Main after each then/else. An
                            ' "if " without "then" is treated as an expression and assigned to
                            ' Main whole.
                            If InStr(LCase(strFormula), "then") > 0 Then
                                fType = fType.Replace("then", "then " + "main" + " =").Replace("else", "else " + "main" + " =")
                                fType = fType.Replace("  ", " ")
                                fType = fType.Replace("main = if ", " if ")
                            Else
                                fType = "main = " + fType
                            End If

                            fxText = fxText & fType + vbCrLf
                            fxText = fxText & "End Function" + vbCrLf
                            msc.Reset()
                            msc.AddCode(fxText)
                            ' Reset clears code added for the previous cell, so each Main
                            ' definition is the only one in the engine when it is evaluated.
                            resultString = msc.Eval("Main")
                        Else
                            resultString = msc.Eval(strFormula)
                        End If
                        ' The script result is stored as a string, and the DataTable converts it
                        ' to the column's type.
                        dt.Rows(tR)(tC) = resultString
                    End If
                Next
            Next
            sw1.Stop()
            dtThreadResult = dt
            evalDTFormula = dtThreadResult
        Catch ex As Exception
            ' The message is cut to 250 characters and prefixed with "!", the same error signal
            ' generateDTFormula uses.
            dt.TableName = "!" + Mid(ex.Message, 1, 250)
            dtThreadResult = dt
            evalDTFormula = dtThreadResult
        End Try
    End Function
    ''' <summary>
    ''' Runs evalStringFormula on a new thread, waits for it with Join, and returns the string that
    ''' method leaves in threadResult. The apartment state is set to STA, which must be done before
    ''' Start, because the ScriptControl is a COM component run on that thread.
    ''' </summary>
    Public Function evalFormula(ByVal sValue As String) As String
        '**** Creates a thread to work line process on a separate
        'dim the thread but define it with a procedure
        Dim thr As New System.Threading.Thread(New System.Threading.ParameterizedThreadStart(AddressOf evalStringFormula))

        'set the apartment state before starting the thread
        thr.SetApartmentState(System.Threading.ApartmentState.STA)

        'Start thread
        thr.Start(sValue)

        'wait for thread to finish
        thr.Join()

        'get and output the functions return 
        evalFormula = threadResult
    End Function
    ''' <summary>
    ''' Evaluates one formula string with the VBScript ScriptControl, using the same if/then
    ''' rewriting into a Main function as evalDTFormula, but with no field substitution. For
    ''' example, "if 1&gt;0 then 5 else 6" becomes "if 1&gt;0 then main = 5 else main = 6" and
    ''' yields "5".
    ''' </summary>
    Private Function evalStringFormula(ByVal sValue As String) As String
        Dim msc As New MSScriptControl.ScriptControl
        msc.AllowUI = False
        msc.Language = "VBScript"
        msc.UseSafeSubset = True
        Dim fxText As String
        Dim sw1 As New Stopwatch
        Dim resultString As String = ""
        sw1.Start()
        Dim splType() As String
        Dim strFormula As String = sValue

        Try
            ' The "if " test is case-insensitive, but the then/else Replace calls are not, so
            ' "THEN" gets no assignment inserted.
            If InStr(LCase(sValue), "if ") > 0 Then
                fxText = ""
                fxText = fxText & "Function Main()" + vbCrLf
                Dim fType As String = strFormula
                fType = fType.Replace(vbCrLf, " ")
                Do While InStr(fType, "  ") > 0
                    fType = fType.Replace("  ", " ")
                Loop
                If InStr(LCase(sValue), "then") > 0 Then
                    fType = fType.Replace("then", "then " + "main" + " =").Replace("else", "else " + "main" + " =")
                    fType = fType.Replace("  ", " ")
                    fType = fType.Replace("main = if ", " if ")
                Else
                    fType = "main = " + fType
                End If
                fxText = fxText & fType + vbCrLf
                fxText = fxText & "End Function" + vbCrLf
                msc.Reset()
                msc.AddCode(fxText)
                resultString = msc.Eval("Main")
            Else
                resultString = msc.Eval(strFormula)
            End If
        Catch ex As Exception
            ' Script errors come back as "!" plus up to 250 characters of the message rather than
            ' being thrown, which is the only error channel through threadResult.
            resultString = "!" + Mid(ex.Message, 1, 250)
        End Try
        sw1.Stop()
        threadResult = resultString
        evalStringFormula = threadResult
    End Function
End Class
