Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Web

Partial Public Class user

	Function SendMail(ByVal MailAddress As String, ByVal LoginName As String, ByVal LoginPass As String, ByVal Subject As String, ByVal Email As String, ByVal Sender As String, ByVal Content As String, ByVal Fromer As String) As String
		' Every failing step is skipped and execution continues, so "OK" is returned even when
		' creating the object or sending fails.
		On Error Resume Next
		Dim b As Object
		Dim Atta As String = ""
		Dim i As Integer
		b = CreateObject("JMAIL.Message")
		b.silent = True
		b.Charset = "GB2312"
		If Atta = "" Then b.ContentType = "text/html"
		b.AddRecipient(Email)
		b.From = Fromer
		b.FromName = Sender
		' Server login is set only when both name and password are non-empty.
		If LoginName <> "" And LoginPass <> "" Then b.MailServerUserName = LoginName : b.MailServerPassword = LoginPass
		b.Subject = Subject
		b.Body = Content
		b.HTMLBody = Content
		Dim webatt As String()
		webatt = Split(Atta, ",")
		For i = 0 To UBound(webatt)
			If Trim(webatt(i)) <> "" Then b.AddAttachment(HttpContext.Current.Server.MapPath(Trim(webatt(i))))
		Next
		b.Priority = 1
		b.Send(MailAddress)
		b.Close()
		b = Nothing
		SendMail = "OK"
	End Function

End Class
