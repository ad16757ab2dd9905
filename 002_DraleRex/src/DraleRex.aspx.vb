' Answers an HTTP request with plain text produced on a separate worker thread. Page_Load decodes
' the POST body's name=value pairs into an array of values, where names are dropped and only order
' counts. It then runs getFunction on an STA thread with Australian culture, waits for it, and
' writes threadResult out. A reply starting with "!" marks an error, and exceptions caught here
' are returned in that same form. readFile returns a file's whole text.
Imports System
Imports System.Data.OleDb
Imports System.Data
Imports System.Collections
Imports System.IO
Imports System.Threading
Imports Microsoft.Reporting.WebForms
Imports System.Xml
Imports ICSharpCode
Imports GemBox.Spreadsheet
Imports M4USMS
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Class DraleRex
    Inherits System.Web.UI.Page

    Dim errorMessage As String = ""

    Dim RefCustomer As String = ""

    Dim CustomerDisc As String = ""
    Dim CustomerPLvl As String = ""
    Dim CustomerRefPrice As String = ""
    Dim CustomerLineDisc As String = ""
    Dim QtyPriceLevels As String = ""
    Dim CustomerEmail As String = ""

    Dim dbPwd As String = "<database-password>"
    Dim dbOpen As Boolean = False
    Dim SQLServer As Boolean = False
    Dim tID As String = ""
    Dim threadResult As String = ""
    Dim pgdomain As String = "peltalia"
    Dim strCon As String

    Dim oscarUser As Integer = 0

    Dim oscarPwd As String = ""

    Dim oscarAccount As String = ""

    Dim oscarRefIP As Object = ""
    Dim oscarRefLocation As Object = ""
    Dim oscarRefDB As Object = ""


    Public POLVersion = "14 March 2017."

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This type is replaced by text/plain on both reply paths, so it only stays when no
        ' parameters arrive and nothing is written.
        Response.ContentType = "text/xml"
        Dim retVal As String

        Dim strItems As System.Collections.Specialized.NameValueCollection = Request.Params
        Try
            If Request.Params.Count > 0 Then
                Dim HTTP_X_FORWARDED_FOR As String
                ' Appending "" turns a missing header into an empty string before Trim, and
                ' REMOTE_ADDR is used when no forwarded address is present.
                HTTP_X_FORWARDED_FOR = Trim(Web.HttpContext.Current.Request.ServerVariables(
                    "HTTP_X_FORWARDED_FOR") & "")
                If HTTP_X_FORWARDED_FOR = "" Then

                    HTTP_X_FORWARDED_FOR = Trim(Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR") & "")
                End If

                Dim sString() As String
                Dim Params() As String
                Dim EqlPosn, x As Integer


                ' With no POST body the worker gets this array of thirteen unset entries.
                ReDim Params(12)

                If Request.InputStream.Length > 0 Then

                    Dim reader As New StreamReader(Request.InputStream)
                    Dim reqFromPost As String = reader.ReadToEnd
                    ' UrlDecode would turn a literal "+" into a space. Escaping it first keeps it,
                    ' so "a+b" becomes "a%2Bb" and decodes back to "a+b". Each value is decoded
                    ' after the split, so an encoded "&" stays inside its value.
                    reqFromPost = reqFromPost.Replace("+", "%2B")

                    ' Both arrays come from the same split, and each Params entry is then
                    ' overwritten with its decoded value. For example, "a=x%26y&b=2" gives Params
                    ' = {"x&y", "2"}.
                    sString = reqFromPost.Split("&")
                    Params = reqFromPost.Split("&")

                    For i As Integer = 0 To sString.Length - 1
                        ' InStr returns 0 when a piece has no "=", so Mid starts at 1 and the
                        ' whole piece is taken as the value.
                        EqlPosn = InStr(sString(i), "=")
                        Params(i) = HttpUtility.UrlDecode(Mid(sString(i), EqlPosn + 1, Len(sString(i)) - EqlPosn))

                    Next
                Else

                End If

                ' The worker has no HttpContext, and Mono finds Web.config's settings only from a request thread:
                ' reading them here once keeps them for the worker (the Oscar service address).
                Dim oscarURL As String = My.MySettings.Default.DraleRex_OscarWS_TeltenixASPwebservice
                ' The worker runs on this page instance, and its result is read from the
                ' threadResult field.
                Dim t1 As Thread = New Thread(AddressOf getFunction)
                t1.SetApartmentState(ApartmentState.STA)
                t1.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
                t1.Start(Params)


                ' Join blocks the request until the worker ends, so threadResult is complete
                ' before it is read.
                t1.Join()

                retVal = threadResult
                Response.ContentType = "text/plain"
                ' Any origin may read the reply, and caching is turned off so each call reaches
                ' the server.
                Response.AddHeader("Access-Control-Allow-Origin", "*")
                Response.Cache.SetCacheability(HttpCacheability.NoCache)

                Dim RetCode As Integer

                ' A leading "!" is the error marker, the same prefix the Catch block uses.
                If Mid(retVal, 1, 1) = "!" Then
                    RetCode = RetCode + 1

                End If

                Response.Write(retVal)

            End If

        Catch exp As Exception
            ' Exceptions are reported in the reply body rather than as an HTTP error.
            retVal = "!" & exp.Message

            Response.ContentType = "text/plain"
            Response.AddHeader("Access-Control-Allow-Origin", "*")
            Response.Cache.SetCacheability(HttpCacheability.NoCache)
            Response.Write(retVal)

        End Try
    End Sub

    Function readFile(ByVal filename As String) As String
        Dim SR As StreamReader

        Dim retText As String = ""
        ' A missing file yields an empty string instead of an exception.
        If File.Exists(filename) Then

            SR = File.OpenText(filename)
            retText = SR.ReadToEnd
            SR.Close()

        End If

        Return retText

    End Function


End Class
