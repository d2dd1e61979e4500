' Stand-in for JMail's JMAIL.Message (a COM mail component of Windows): the members SendMail calls.
' Send hands the message on to System.Net.Mail and the SMTP server it is given ("host" or
' "host:port"). The text goes out as UTF-8 whatever Charset says, as the pages post UTF-8.
Imports System.Net
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Namespace JMAIL

    <ProgId("JMAIL.Message")>
    Public Class Message
        ' True: a failed Send returns False instead of raising.
        Public Property silent As Boolean
        Public Property Charset As String
        Public Property ContentType As String = "text/plain"
        Public Property From As String
        Public Property FromName As String
        Public Property MailServerUserName As String
        Public Property MailServerPassword As String
        Public Property Subject As String
        Public Property Body As String
        Public Property HTMLBody As String
        ' 1 highest, 3 normal, 5 lowest.
        Public Property Priority As Integer = 3
        Private ReadOnly Recipients As New List(Of String), Attachments As New List(Of String)

        Public Sub AddRecipient(ByVal Email As String)
            Recipients.Add(Email)
        End Sub

        Public Sub AddAttachment(ByVal FileName As String)
            Attachments.Add(FileName)
        End Sub

        Public Function Send(ByVal MailServer As String) As Boolean
            Try
                Dim hostPort = MailServer.Split(":"c)
                Using m As New MailMessage(), smtp As New SmtpClient(hostPort(0), If(hostPort.Length > 1, CInt(hostPort(1)), 25))
                    m.From = New MailAddress(From, FromName, Encoding.UTF8)
                    For Each r In Recipients
                        m.To.Add(r)
                    Next
                    m.Subject = Subject
                    m.SubjectEncoding = Encoding.UTF8
                    m.IsBodyHtml = Not String.IsNullOrEmpty(HTMLBody) OrElse ContentType = "text/html"
                    m.Body = If(String.IsNullOrEmpty(HTMLBody), Body, HTMLBody)
                    m.BodyEncoding = New UTF8Encoding(False)
                    m.Priority = If(Priority < 3, MailPriority.High, If(Priority > 3, MailPriority.Low, MailPriority.Normal))
                    For Each f In Attachments
                        m.Attachments.Add(New Attachment(f))
                    Next
                    If Not String.IsNullOrEmpty(MailServerUserName) Then smtp.Credentials = New NetworkCredential(MailServerUserName, MailServerPassword)
                    smtp.Send(m)
                End Using
                Return True
            Catch ex As Exception When silent
                Return False
            End Try
        End Function

        Public Sub Close()
            Recipients.Clear()
            Attachments.Clear()
        End Sub
    End Class
End Namespace
