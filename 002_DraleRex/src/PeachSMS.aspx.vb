Imports M4USMS
Imports System.Drawing
''' <summary>
''' Sends one SMS from a web form: page load can prefill the fields from query-string values, and
''' the send button checks the text boxes, passes them to an M4USMS SMS object, and shows the result
''' in the status box (yellow on success, orange with the error text on failure).
''' </summary>
Public Class PeachSMS
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Values are taken by position, not by name: 0 is mobile, 1 is message, 2 is user name and
        ' 3 is password; a single parameter prefills nothing.
        If Request.QueryString.Count > 1 Then
            If Not IsPostBack AndAlso Trim(Request.QueryString(0)) > "" Then txtMobile.Text = Trim(Request.QueryString(0))
            If Not IsPostBack AndAlso Trim(Request.QueryString(1)) > "" Then txtMessage.Text = Trim(Request.QueryString(1))
            ' Unlike mobile and message, the credentials are also reapplied on postback, replacing
            ' anything typed.
            If Request.QueryString.Count > 2 AndAlso Trim(Request.QueryString(2)) > "" Then txtUserName.Text = Trim(Request.QueryString(2))
            If Request.QueryString.Count > 3 AndAlso Trim(Request.QueryString(3)) > "" Then txtPassword.Text = Trim(Request.QueryString(3))

        End If
    End Sub

    Protected Sub btnSendSMS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendSMS.Click
        Try
            txtStatus.Text = ""
            txtStatus.BackColor = Color.White

            ' The message is checked before the number, so if both are empty only the message
            ' error shows.
            If Trim(txtMessage.Text) = "" Then
                txtStatus.Text = "No message entered ...."
                Return
            End If

            If Trim(txtMobile.Text) = "" Then
                txtStatus.Text = "No phone number entered ...."
                Return
            End If

            Dim SMS As New SMS
            SMS.SMSConnect(txtUserName.Text, txtPassword.Text)

            SMS.MessageText = txtMessage.Text
            SMS.RecipientNumber = Trim(txtMobile.Text)
            SMS.AddMessage()

            SMS.SendMessages()
            txtStatus.BackColor = Color.Yellow
            txtStatus.Text = "SMS Sent..."
        Catch ex As Exception
            txtStatus.Text = ex.Message
            txtStatus.BackColor = Color.Orange
        End Try


    End Sub


End Class
