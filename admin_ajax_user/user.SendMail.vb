Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Web

Partial Public Class user

	' SendMailSave/<mode>/...: 0 all members, 1 members of groups, 2 named members, 3 addresses,
	' 4 clients, 100 subscribers.
	Sub SendMailSave()
		Select Case Template.Arr(1).ToString
			Case "0" : SaveMsg_0()
			Case "1" : SaveMsg_1()
			Case "2" : SaveMsg_2()
			Case "3" : SaveMsg_3()
			Case "4" : SaveMsg_4()
			Case "100" : SaveMsg_100()
		End Select
	End Sub

	' Sends one mail through the SMTP server of the settings, from the SMTP_name account.
	Function MailTo(ByVal Email As String, ByVal Subject As String, ByVal Sender As String, ByVal Content As String, Optional ByVal Atta As String = "") As String
		Return SendMail(Fun.getConfig("SMTP_server_address"), Fun.getConfig("SMTP_name"), Fun.getConfig("SMTP_password"), Subject, Email, Sender, Content, Fun.getConfig("SMTP_name"), Atta)
	End Function

	Function SendMail(ByVal MailAddress As String, ByVal LoginName As String, ByVal LoginPass As String, ByVal Subject As String, ByVal Email As String, ByVal Sender As String, ByVal Content As String, ByVal Fromer As String, Optional ByVal Atta As String = "") As String
		' A failing step is skipped and execution continues; "OK" is returned only when Send answers
		' True (silent makes a failed send answer False), so a missing object or a refused send gives "".
		On Error Resume Next
		Dim JMail As Object
		Dim i As Integer
		JMail = CreateObject("JMAIL.Message")
		JMail.silent = True
		JMail.Charset = "GB2312"
		If Atta = "" Then JMail.ContentType = "text/html"
		JMail.AddRecipient(Email)
		JMail.From = Fromer
		JMail.FromName = Sender
		' Server login is set only when both name and password are non-empty.
		If LoginName <> "" And LoginPass <> "" Then JMail.MailServerUserName = LoginName : JMail.MailServerPassword = LoginPass
		JMail.Subject = Subject
		JMail.Body = Content
		JMail.HTMLBody = Content
		Dim webatt As String()
		webatt = Split(Atta, ",")
		For i = 0 To UBound(webatt)
			If Trim(webatt(i)) <> "" Then JMail.AddAttachment(HttpContext.Current.Server.MapPath(Trim(webatt(i))))
		Next
		JMail.Priority = 1
		Dim Sent As Boolean = JMail.Send(MailAddress)
		JMail.Close()
		JMail = Nothing
		SendMail = IIf(Sent, "OK", "")
	End Function

End Class
