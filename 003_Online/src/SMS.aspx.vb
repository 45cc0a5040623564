Imports System.Web

Partial Public Class PeachSMS
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Prefills the form from query string values by position: 0 is the mobile number, 1 the
    ''' message, 2 the user name, 3 the password.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' Runs only on the first request and only when at least two values are given; blank values
        ' leave their field as it is.
        If Not IsPostBack AndAlso Request.QueryString.Count > 1 Then
            If Trim(Request.QueryString(0)) > "" Then txtMobile.Text = Trim(Request.QueryString(0))
            If Trim(Request.QueryString(1)) > "" Then txtMessage.Text = Trim(Request.QueryString(1))
            If Request.QueryString.Count > 2 AndAlso Trim(Request.QueryString(2)) > "" Then txtUserName.Text = Trim(Request.QueryString(2))
        End If
        ' a password box is not sent back to the browser, so its query value is put back on each postback
        If Request.QueryString.Count > 3 AndAlso Trim(Request.QueryString(3)) > "" AndAlso txtPassword.Text = "" Then txtPassword.Text = Trim(Request.QueryString(3))
    End Sub
    ''' <summary>
    ''' Checks the message first, then the number, writing the first missing one to the status box.
    ''' It then connects with the entered credentials, queues one message and sends it; yellow means
    ''' sent, and orange shows the exception text.
    ''' </summary>
    Protected Sub btnSendSMS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSendSMS.Click

        Try
            ' Resets the status text and colour so a previous result is not shown with the new
            ' one.
            txtStatus.Text = ""
            txtStatus.BackColor = System.Drawing.Color.White
            If Trim(txtMessage.Text) = "" Then
                txtStatus.Text = "No message entered ...."
                Exit Sub
            End If
            If Trim(txtMobile.Text) = "" Then
                txtStatus.Text = "No phone number entered ...."
                Exit Sub
            End If
            ' The calls run in this order: connect, set the text and recipient, add the message,
            ' then send.
            Dim sendSMS As New GARNOLIX.SMS
            sendSMS.SMSConnect(txtUserName.Text, txtPassword.Text)
            sendSMS.MessageText = txtMessage.Text
            sendSMS.RecipientNumber = Trim(txtMobile.Text)
            sendSMS.AddMessage()
            sendSMS.SendMessages()
            txtStatus.BackColor = System.Drawing.Color.Yellow
            txtStatus.Text = "SMS Sent..."
        Catch ex As Exception
            txtStatus.Text = ex.Message
            txtStatus.BackColor = System.Drawing.Color.Orange
        End Try
    End Sub

End Class
