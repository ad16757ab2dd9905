' Stand-in for the M4USMS SMS gateway (outside service, not reachable here). It sends nothing: each message
' is appended as one line to an outbox file, named by the environment variable M4USMS_OUTBOX or else
' m4usms-outbox.txt in the system temp folder. Line: time, user, recipient, text, separated by tabs.

Public Class SMS
    Private Shared ReadOnly outboxLock As New Object()
    Private ReadOnly queued As New List(Of String())
    Private userName As String = ""

    Public Property MessageText As String = ""
    Public Property RecipientNumber As String = ""

    ''' <summary>Keeps the account the messages are sent under; the password is not kept.</summary>
    Public Sub SMSConnect(ByVal user As String, ByVal password As String)
        userName = user
    End Sub

    ''' <summary>Queues MessageText for RecipientNumber.</summary>
    Public Sub AddMessage()
        queued.Add(New String() {RecipientNumber, MessageText})
    End Sub

    ''' <summary>Writes the queued messages to the outbox and empties the queue; returns how many were written.</summary>
    Public Function SendMessages() As Integer
        Dim lines As New List(Of String)
        For Each m As String() In queued
            lines.Add(Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & OneLine(userName) & vbTab & OneLine(m(0)) & vbTab & OneLine(m(1)))
        Next
        SyncLock outboxLock
            File.AppendAllLines(OutboxPath(), lines)
        End SyncLock
        Dim sent As Integer = queued.Count
        queued.Clear()
        Return sent
    End Function

    Private Shared Function OutboxPath() As String
        Dim p As String = Environment.GetEnvironmentVariable("M4USMS_OUTBOX")
        If String.IsNullOrEmpty(p) Then p = Path.Combine(Path.GetTempPath(), "m4usms-outbox.txt")
        Return p
    End Function

    Private Shared Function OneLine(ByVal s As String) As String
        Return (s & "").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
    End Function
End Class
