Imports System.Net
Imports System.Net.Sockets

' A small SMTP server on 127.0.0.1 for the mail jobs: it takes every message and keeps its
' recipients and its text, with the base64 parts decoded.
Public Class SmtpReceiver
    Implements IDisposable

    ''' <summary>
    ''' Runs a fake SMTP server on a free loopback port, with a background thread that serves one
    ''' connection at a time, so a second client waits until the first sends QUIT or disconnects.
    ''' Each session answers every command with a fixed reply and, on DATA, stores the recipients
    ''' and the decoded text in Received under a lock that Take also holds while it reads and
    ''' empties the list. Dispose stops the listener, which ends the serving thread.
    ''' </summary>
    Public ReadOnly Port As Integer
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Received As New List(Of String)

    Public Sub New()
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        ' A background thread does not keep the test process alive after the tests finish.
        Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ' The messages that arrived since the last call, each as "recipients|text", sorted.
    Public Function Take() As String()
        SyncLock Received
            ' The ordinal sort makes the result independent of the order the messages were sent
            ' in.
            Dim all = Received.OrderBy(Function(m) m, StringComparer.Ordinal).ToArray()
            Received.Clear()
            Return all
        End SyncLock
    End Function

    Private Sub Serve()
        Try
            Do
                Using c = Listener.AcceptTcpClient(), s = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 localhost")
                    Dim rcpt As New List(Of String), line = r.ReadLine()
                    While line IsNot Nothing AndAlso Not line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase)
                        ' Substring(8) drops "RCPT TO:", so "RCPT TO: <a@b>" is kept as "a@b".
                        If line.StartsWith("RCPT TO:", StringComparison.OrdinalIgnoreCase) Then rcpt.Add(line.Substring(8).Trim(" "c, "<"c, ">"c))
                        If line.Equals("DATA", StringComparison.OrdinalIgnoreCase) Then
                            w.WriteLine("354 end with .")
                            Dim text As New StringBuilder
                            line = r.ReadLine()
                            While line IsNot Nothing AndAlso line <> "."
                                text.Append(line).Append(vbCrLf)
                                line = r.ReadLine()
                            End While
                            SyncLock Received
                                Received.Add(String.Join(",", rcpt) & "|" & Decode(text.ToString()))
                            End SyncLock
                            ' Cleared so the next message in the same session starts with no
                            ' recipients.
                            rcpt.Clear()
                        End If
                        ' Every command, and the end of DATA, gets "250 OK".
                        w.WriteLine("250 OK")
                        line = r.ReadLine()
                    End While
                    w.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The listener was stopped.
        End Try
    End Sub

    Private Shared Function Decode(ByVal data As String) As String
        ' Group 1 keeps the header and any following header lines up to the blank line, and group
        ' 2 is decoded as UTF-8, so "Content-Transfer-Encoding: base64\r\n\r\naGk=\r\n" becomes
        ' the header, the blank line and "hi".
        Return Regex.Replace(data, "(?i)(content-transfer-encoding: base64\r\n(?:.+\r\n)*\r\n)([A-Za-z0-9+/=\r\n]+)",
                             Function(m) m.Groups(1).Value & Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(2).Value)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The pending accept then throws, which Serve catches to end its loop.
        Listener.Stop()
    End Sub
End Class
