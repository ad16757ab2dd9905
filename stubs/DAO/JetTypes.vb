' Stand-in for Jet's field types: maps the column types declared in the SQLite schema to Jet type
' codes and converts values between what the code reads and writes and what SQLite stores
' (Booleans as -1/0, dates as sortable text).
Imports System.Globalization

''' <summary>
''' Maps declared SQLite column types to Jet type codes, converts values into and out of SQLite
''' storage, and orders index keys for Seek.
''' </summary>
Friend Module JetTypes
    Const DateFormat = "yyyy-MM-dd HH:mm:ss"

    Sub FromDeclared(decl As String, c As ColumnInfo)
        Dim d = If(decl, "").Trim().ToUpperInvariant()
        Dim size = 0
        Dim p = d.IndexOf("("c)
        If p >= 0 Then
            Integer.TryParse(New String(d.Substring(p + 1).TakeWhile(Function(ch) Char.IsDigit(ch)).ToArray()), size)
            d = d.Substring(0, p).Trim()
        End If
        Select Case d
            Case "" : c.JetType = 0
            Case "BOOLEAN", "BIT", "YESNO", "LOGICAL" : c.JetType = 1 : size = 1
            Case "BYTE" : c.JetType = 2 : size = 1
            Case "SHORT", "SMALLINT" : c.JetType = 3 : size = 2
            Case "LONG", "INTEGER", "INT", "COUNTER", "BIGINT" : c.JetType = 4 : size = 4
            Case "CURRENCY", "MONEY" : c.JetType = 5 : size = 8
            Case "SINGLE" : c.JetType = 6 : size = 4
            ' DAO has a separate dbDecimal type (20) for Jet DECIMAL columns; here DECIMAL and
            ' NUMERIC become dbDouble, so their values come back as Double.
            Case "DOUBLE", "FLOAT", "REAL", "NUMERIC", "NUM", "DECIMAL" : c.JetType = 7 : size = 8
            Case "DATETIME", "DATE", "TIME" : c.JetType = 8 : size = 8
            Case "MEMO", "LONGTEXT", "NOTE" : c.JetType = 12 : size = 0
            Case "BLOB", "BINARY", "LONGBINARY", "OLEOBJECT" : c.JetType = 11 : size = 0
            Case Else : c.JetType = 10 : If size = 0 Then size = 255
        End Select
        c.Size = size
    End Sub

    Function FromValue(v As Object) As Integer
        If v Is Nothing Then Return 10
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Boolean : Return 1
            Case TypeCode.Byte : Return 2
            Case TypeCode.Int16 : Return 3
            Case TypeCode.Int32, TypeCode.Int64 : Return 4
            Case TypeCode.Decimal : Return 5
            Case TypeCode.Single : Return 6
            Case TypeCode.Double : Return 7
            Case TypeCode.DateTime : Return 8
        End Select
        If TypeOf v Is Byte() Then Return 11
        Return 10
    End Function

    ''' <summary>The value the code reads from a field of the given Jet type.</summary>
    Function FromStore(v As Object, jetType As Integer) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return If(jetType = 1, CObj(False), DBNull.Value)
        Try
            Select Case jetType
                Case 1
                    If TypeOf v Is Boolean Then Return v
                    If TypeOf v Is String Then Return ToBool(v)
                    Return Convert.ToDouble(v) <> 0
                Case 2 : Return Convert.ToByte(v)
                Case 3 : Return Convert.ToInt16(v)
                Case 4
                    Dim l = Convert.ToInt64(v)
                    If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
                    Return l
                Case 5 : Return Convert.ToDecimal(v)
                Case 6 : Return Convert.ToSingle(v)
                Case 7 : Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case 8
                    If TypeOf v Is Date Then Return v
                    Dim d As Date
                    Dim s = Convert.ToString(v, CultureInfo.InvariantCulture)
                    If Date.TryParseExact(s, {DateFormat, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    If Date.TryParse(s, d) Then Return d
                    Return v
                Case 10, 12
                    If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat)
                    Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End Select
        Catch ex As FormatException
        Catch ex As InvalidCastException
        Catch ex As OverflowException
        End Try
        Return v
    End Function

    ''' <summary>The value SQLite stores for what the code writes into a field of the given Jet type.</summary>
    Function ToStore(v As Object, jetType As Integer) As Object
        If TypeOf v Is Field Then v = DirectCast(v, Field).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Select Case jetType
            Case 1
                Return If(ToBool(v), -1, 0)
            Case 2, 3, 4, 5, 6, 7
                If TypeOf v Is Boolean Then Return If(CBool(v), -1, 0)
                If TypeOf v Is Date Then Return CDate(v).ToOADate()
                Dim d As Double
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s = "" Then Return DBNull.Value
                    If Not Double.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, d) AndAlso Not Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                        Throw New DAOException("Data type conversion error.", 3421)
                    End If
                Else
                    d = Convert.ToDouble(v)
                End If
                ' DAO refuses a number outside the field's range, such as 300 for a Byte field;
                ' here nothing checks the range, so SQLite stores it and FromStore hands back the
                ' stored value when its conversion overflows.
                If jetType <= 4 Then Return CLng(Math.Round(d, MidpointRounding.ToEven))
                Return d
            Case 8
                If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s = "" Then Return DBNull.Value
                    Dim d As Date
                    If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse
                       Date.TryParseExact(s, {"dd/MMM/yyyy", "d/MMM/yyyy", "dd/MM/yyyy", DateFormat, "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
                       Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
                       Date.TryParseExact(s.Replace(".", ""), {"d/MMM/yyyy", "dd/MMM/yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                        Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
                    End If
                    Throw New DAOException("Data type conversion error.", 3421)
                End If
                If IsNumeric(v) Then Return Date.FromOADate(Convert.ToDouble(v)).ToString(DateFormat, CultureInfo.InvariantCulture)
                Return v
            Case 10, 12
                ' Jet raises error 3163 when text is longer than the field's Size; here nothing
                ' checks the length.
                Return Microsoft.VisualBasic.CompilerServices.Conversions.ToString(v)
            Case Else
                If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
                If TypeOf v Is Boolean Then Return If(CBool(v), -1, 0)
                If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
                Return v
        End Select
    End Function

    Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim().ToLowerInvariant()
            If s = "true" OrElse s = "yes" OrElse s = "on" Then Return True
            If s = "false" OrElse s = "no" OrElse s = "off" OrElse s = "" Then Return False
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d <> 0
            Throw New DAOException("Data type conversion error.", 3421)
        End If
        Return Convert.ToDouble(v) <> 0
    End Function

    ''' <summary>Orders values as a Jet index does: Null first, numbers by value, text ignoring case.</summary>
    Function Compare(a As Object, b As Object) As Integer
        Dim an = a Is Nothing OrElse IsDBNull(a)
        Dim bn = b Is Nothing OrElse IsDBNull(b)
        If an OrElse bn Then Return If(an, 0, 1) - If(bn, 0, 1)
        If IsNumber(a) AndAlso IsNumber(b) Then Return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b))
        ' Jet orders text by the database's collating order; this ordinal comparison of
        ' lower-cased text puts accented letters such as é after z.
        Return String.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture).ToLowerInvariant(), Convert.ToString(b, CultureInfo.InvariantCulture).ToLowerInvariant())
    End Function

    Private Function IsNumber(v As Object) As Boolean
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal, TypeCode.Boolean
                Return True
        End Select
        Return False
    End Function
End Module
