Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System
Imports System.IO
Imports System.Xml
Imports System.Net.Mail

Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Sends mail using the SMTP settings stored with the business info. When transactionID is
    ''' given, it attaches that transaction rendered as a PDF by getBytePDF. Validation failures
    ''' return early with a "!" message, and send errors are caught and returned the same way. On
    ''' success it returns "Success".
    ''' </summary>
    Public Function emailID(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String, ByVal eEmailTo As String, ByVal eEmailCC As String, ByVal EmailMessage As String) As String

        If InStr(eEmailTo, "@") > 0 Then
            Dim QueryString As String = ""
            Dim strFromEmailAddress As String
            Dim strFromEmailName As String
            Dim strToEmailAddress As String
            Dim strCCEmailAddress As String
            Dim strHost As String
            Dim strUserID As String
            Dim strPassword As String
            Dim strBCCAddress As String
            Dim ds As New DataSet
            QueryString = "Select Name,Address1,Address2,Address3,Phone, Fax,EmailHost, EmailUserID,EmailPassword,EmailFrom,EmailName, EmailBCC from Info,Businfo"
            ds = GetPBSData(QueryString, "BusInfo", DBLocation)
            ' Missing settings, an empty host or an unusable sender address each end the call
            ' before any mail object is built.
            If ds.Tables.Count < 1 Then
                Return "!Incorrect Email Details on Server"
            End If
            If ds.Tables(0).Rows.Count = 0 Then
                Return "!Incorrect Email Details on Server"
            End If
            strHost = Trim(ds.Tables(0).Rows(0).Item("EmailHost") & "")
            If Trim(strHost) = "" Then
                Return "!Incorrect Email Host Details on Server"
            End If
            strUserID = Trim(ds.Tables(0).Rows(0).Item("EmailUserID") & "")
            strPassword = Trim(ds.Tables(0).Rows(0).Item("EmailPassword") & "")
            ' At least one of EmailFrom and EmailName must contain "@". Whichever of the two is
            ' EmailName decides: if EmailName holds "@" it becomes the address and EmailFrom the
            ' display name, otherwise the roles swap. This accepts the two columns filled either
            ' way round.
            If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & ""), "@") = 0 And InStr(Trim(ds.Tables(0).Rows(0).Item("EmailName") & ""), "@") = 0 Then
                Return "!Incorrect Email Details on Server"
            End If
            If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailName") & ""), "@") > 0 Then
                strFromEmailAddress = Trim(ds.Tables(0).Rows(0).Item("EmailName") & "")
                strFromEmailName = Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & "")
            Else
                strFromEmailAddress = Trim(ds.Tables(0).Rows(0).Item("EmailFrom") & "")
                strFromEmailName = Trim(ds.Tables(0).Rows(0).Item("EmailName") & "")
            End If
            strBCCAddress = ""
            If InStr(Trim(ds.Tables(0).Rows(0).Item("EmailBCC") & ""), "@") > 0 Then
                strBCCAddress = Trim(ds.Tables(0).Rows(0).Item("EmailBCC") & "")
            End If
            Try
                Dim MyMailMessage As New MailMessage()
                ' The recipient list is split on commas and then on semicolons, and only parts
                ' containing "@" are added. A single address produces no split parts and falls
                ' through to the fallback below.
                If InStr(eEmailTo, ",") > 0 Then
                    If eEmailTo.Split(",").Length > 1 Then
                        For j = 0 To eEmailTo.Split(",").Length - 1
                            If InStr(eEmailTo.Split(",")(j), "@") > 0 Then
                                MyMailMessage.To.Add(eEmailTo.Split(",")(j))
                            End If
                        Next
                    End If
                End If
                If InStr(eEmailTo, ";") > 0 Then
                    If eEmailTo.Split(";").Length > 1 Then
                        For j = 0 To eEmailTo.Split(";").Length - 1
                            If InStr(eEmailTo.Split(";")(j), "@") > 0 Then
                                MyMailMessage.To.Add(eEmailTo.Split(";")(j))
                            End If
                        Next
                    End If
                End If
                If MyMailMessage.To.Count = 0 Then
                    MyMailMessage.To.Add(eEmailTo)
                End If
                If InStr(eEmailCC, "@") > 0 Then
                    ' MailAddressCollection.Add accepts a comma-separated list, so semicolons are
                    ' converted first for CC and BCC.
                    MyMailMessage.CC.Add(eEmailCC.Replace(";", ","))
                End If
                If InStr(strBCCAddress, "@") > 0 Then
                    MyMailMessage.Bcc.Add(strBCCAddress.Replace(";", ","))
                End If


                MyMailMessage.From = New MailAddress(strFromEmailAddress, strFromEmailName)
                ' String comparison: an empty or "." transactionID sends a plain message with no
                ' attachment. An ID starting with a digit or letter sorts after "." and gets the
                ' PDF.
                If transactionID > "." Then
                    MyMailMessage.Subject = "Transaction " & transactionID & " attached from " & strFromEmailName
                    MyMailMessage.Body = "Transaction " & transactionID & " attached from " & strFromEmailName & " " & EmailMessage
                Else
                    MyMailMessage.Subject = "Message from " & strFromEmailName
                    MyMailMessage.Body = EmailMessage
                End If
                ' Asks the server for delivery notices only on failure or delay.
                MyMailMessage.DeliveryNotificationOptions = (DeliveryNotificationOptions.OnFailure Or DeliveryNotificationOptions.Delay)

                Dim MySmtpClient As New System.Net.Mail.SmtpClient()
                Dim MyCredentials As New System.Net.NetworkCredential(strUserID, strPassword)

                MySmtpClient.Host = strHost
                MySmtpClient.UseDefaultCredentials = False
                MySmtpClient.Credentials = MyCredentials

                If transactionID > "." Then
                    Dim PDFAsStream As MemoryStream
                    ' The rendered bytes are wrapped in a stream, rewound to the start and
                    ' attached as "<transactionID>.pdf".
                    PDFAsStream = New MemoryStream(getBytePDF(transactionID, reportName, DBLocation))
                    PDFAsStream.Seek(0, SeekOrigin.Begin)

                    Dim data As Attachment = New System.Net.Mail.Attachment(PDFAsStream, transactionID & ".pdf")
                    MyMailMessage.Attachments.Add(data)
                End If
                MySmtpClient.Send(MyMailMessage)
                Return "Success"
            Catch ex As Exception
                Return "!Error in Email:" & ex.Message
            End Try
        Else
            Return "!Invalid Email Address"
        End If

    End Function

    ''' <summary>
    ''' Renders PeachReports\&lt;reportName&gt;.rdl to PDF bytes. Each CommandText in the report is
    ''' run through GetPBSData and registered as a data source named after its table. A bare ID is
    ''' quoted into "where Pbstrans.ID='...'". A transactionID that already contains "where" is used
    ''' as the whole clause. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function getBytePDF(ByVal transactionID As String, ByVal reportName As String, ByVal DBLocation As String) As Byte()
        Dim warnings() As Warning = Nothing
        Dim streamids() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim deviceInfo As String = Nothing
        Dim bytes As Byte() = Nothing
        Dim report As New LocalReport
        Dim strSQL As String
        Dim whereClause As String
        Dim sFromTable As String
        Dim FromClause As String
        Dim sReportPath As String = System.AppDomain.CurrentDomain.BaseDirectory

        If InStr(LCase(transactionID), "where") = 0 Then
            whereClause = "where Pbstrans.ID='" & Replace(transactionID, "'", "''") & "'"
        Else
            whereClause = transactionID
        End If


        Try
            Dim sWorkingDirectory As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim report1 As LocalReport = New LocalReport
            report1.ReportPath = sWorkingDirectory & "PeachReports\" & reportName & ".rdl"

            Dim myDoc As XmlDocument = New XmlDocument ' load up the report
            myDoc.Load(sWorkingDirectory & "PeachReports\" & reportName & ".rdl")

            Dim myColl As XmlNodeList = myDoc.GetElementsByTagName("CommandText") ' get all of the command texts from the user defined datasets
            Dim myNode As Object
            For Each myNode In myColl
                strSQL = myNode.InnerText
                ' Table-name extraction. From "SELECT * FROM (pbo.PbsTrans INNER JOIN ...", the 20
                ' characters after " from" trim to "(pbo.pbstrans inner", are cut at the first
                ' space, and lose the "(pbo." prefix, giving "pbstrans". Names longer than about
                ' 19 characters are truncated.
                Dim x = InStr(LCase(strSQL), " from ")
                sFromTable = LCase(Trim(Mid(strSQL, x + 5, 20)))
                Dim x2 = InStr(sFromTable, " ")
                If x2 > 0 Then sFromTable = Mid(sFromTable, 1, x2 - 1)
                sFromTable = sFromTable.Replace("(pbo.", "")
                sFromTable = sFromTable.Replace("(pbs.", "")
                sFromTable = sFromTable.Replace("pbo.", "")
                sFromTable = sFromTable.Replace("pbs.", "")
                sFromTable = sFromTable.Replace("(", "")
                ' Tables whose name contains "info" get no where clause, so business-info datasets
                ' return their rows unfiltered.
                If (InStr(LCase(sFromTable), "info")) = 0 Then
                    strSQL = myNode.InnerText & " " & whereClause
                End If


                Dim dsReport As DataSet = GetPBSData(strSQL, sFromTable, DBLocation) ' don't reference the reportName here. Use sFromTable instead
                ' Each dataset's first table is registered under the lowercase derived name, not
                ' under reportName.
                report1.DataSources.Add(New ReportDataSource(sFromTable, dsReport.Tables(0)))
            Next
            deviceInfo = "<DeviceInfo>" + "<SimplePageHeaders>True</SimplePageHeaders>" + "</DeviceInfo>"

            ' Renders with a null device-info argument, producing the report's default PDF layout.
            bytes = report1.Render("PDF", Nothing, mimeType, encoding, extension, streamids, warnings)
            Return bytes
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the text of an RDL file, or "!" plus the error. Every "./" is replaced by the base
    ''' folder, slashes become backslashes, and ".rdl" is appended unless the name already ends with
    ''' it in any case.
    ''' </summary>
    Public Function getRDLFile(ByVal reportName As String) As String
        Try
            Dim fileName As String = reportName
            fileName = fileName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("/", "\")
            If LCase(Right(fileName, 4)) <> ".rdl" Then
                fileName = fileName & ".rdl"
            End If


            Using reader As New FileStream(fileName, FileMode.Open, FileAccess.Read)

                Dim myStreamReader As New StreamReader(reader)
                Dim output As String = myStreamReader.ReadToEnd()
                myStreamReader.Close()
                Return output
            End Using


        Catch ex As Exception

            Return "!" & ex.Message

        End Try
    End Function
    ''' <summary>
    ''' Builds a "~|"-separated table with "~_" between fields. The first row is the drive count
    ''' followed by seven column names. Each drive row holds a 1-based index and the seven values,
    ''' so every row has eight fields.
    ''' </summary>
    Public Function getServerDrives() As String


        Dim drives() As DriveInfo
        drives = DriveInfo.GetDrives()
        Dim drive As DriveInfo
        Const delim As String = "~_"
        Dim output As String = ""
        Dim x As Integer = 0
        output = Trim(Str(drives.Length)) & delim & "Name" & delim & "VolumeLabel" & delim & "DriveType" & delim & "isReady" & delim & "TotalSize" & delim & "AvailableFreeSpace" & delim & "DriveFormat"

        For Each drive In drives

            x = x + 1

            output = output & "~|"
            ' Label, sizes and format are read only for ready drives, since those DriveInfo
            ' properties throw on a drive that is not ready. Unready drives get empty fields in
            ' the same positions.
            If drive.IsReady Then

                output = output & Trim(Str(x)) & delim & drive.Name & delim & drive.VolumeLabel & delim & drive.DriveType & delim & drive.IsReady & delim & drive.TotalSize & delim & drive.AvailableFreeSpace & delim & drive.DriveFormat

            Else

                output = output & Trim(Str(x)) & delim & drive.Name & delim & delim & drive.DriveType & delim & drive.IsReady & delim & delim & delim

            End If

        Next
        Return output

    End Function

    ''' <summary>
    ''' Lists the *.rdl files in a folder using the same layout as getServerDrives. The header is
    ''' count, RDLFileName, LastModified, Size. Each row holds a 1-based index, the name, the last
    ''' write time as yyyyMMddHHmmss and the length in bytes. Errors return "!" plus the message.
    ''' </summary>
    Public Function getRDLFileList(ByVal fileFolder As String) As String
        Try
            fileFolder = fileFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("/", "\")
            Dim AppPath As String = ""

            Dim dirInfo As System.IO.DirectoryInfo = New IO.DirectoryInfo(fileFolder)

            Dim fileInfoList As System.IO.FileInfo() = dirInfo.GetFiles("*.rdl")
            Dim fileInfo As IO.FileInfo
            Const delim As String = "~_"
            Dim output As String = ""
            Dim fileName As String
            Dim x As Integer
            Dim y As Integer = 0
            output = Trim(Str(fileInfoList.Length)) & delim & "RDLFileName" & delim & "LastModified" & delim & "Size"

            For Each fileInfo In fileInfoList
                fileName = fileInfo.Name
                x = InStr(fileName, ".")
                ' output already holds the header here, so every file row is preceded by "~|".
                If output > "" Then
                    output = output & "~|"
                End If
                fileName = fileName.Replace(vbNullChar, " ")

                y = y + 1
                output = output & Trim(Str(y)) & delim & fileName & delim & Format(fileInfo.LastWriteTime, "yyyyMMddHHmmss") & delim & fileInfo.Length

            Next
            Return output

        Catch ex As Exception

            Return "!" & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Same as getRDLFileList, but with a caller-supplied search pattern; the header still labels
    ''' the name column RDLFileName.
    ''' </summary>
    Public Function getFileList(ByVal fileFolder As String, ByVal fileName As String) As String
        Try
            fileFolder = fileFolder.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory).Replace("/", "\")
            Dim AppPath As String = ""

            Dim dirInfo As System.IO.DirectoryInfo = New IO.DirectoryInfo(fileFolder)

            Dim fileInfoList As System.IO.FileInfo() = dirInfo.GetFiles(fileName)
            Dim fileInfo As IO.FileInfo
            Const delim As String = "~_"
            Dim output As String = ""
            Dim x As Integer
            Dim y As Integer = 0
            output = Trim(Str(fileInfoList.Length)) & delim & "RDLFileName" & delim & "LastModified" & delim & "Size"

            For Each fileInfo In fileInfoList
                fileName = fileInfo.Name
                x = InStr(fileName, ".")
                If output > "" Then
                    output = output & "~|"
                End If
                fileName = fileName.Replace(vbNullChar, " ")

                y = y + 1
                output = output & Trim(Str(y)) & delim & fileName & delim & Format(fileInfo.LastWriteTime, "yyyyMMddHHmmss") & delim & fileInfo.Length

            Next
            Return output

        Catch ex As Exception

            Return "!" & ex.Message

        End Try
    End Function
End Class
