' Sends one mail to many addresses in three ways: unsent addresses from the books table in batches
' of five across page reloads, every member, or the members of chosen groups. Each mode reads
' addresses through conn.db, sends through MailTo and treats the result "OK" as success. The batch
' mode carries its title and other values in the Template.Arr route segments, and it keeps the
' body in the "mail_Content" cache so later reloads, which post no form, reuse it.
Imports System.Web

Partial Class user

        Sub SaveMsg_100()
            Dim Rs As Object
            Dim SQL As String, MailTitle As String, MailContent As String, mailtemplate As String, PageNo As String, count As Integer
            Dim urlContent As String, sentNum As Integer
            Dim chkRS As String : chkRS = False
            count = 0
            PageNo = Template.Arr(2)
            ' A non-numeric page segment falls back to 1; PageNo only feeds the progress line and
            ' the next URL.
            If Not Fun.isNum(PageNo) Then PageNo = 1 Else PageNo = CLng(PageNo)
            ' After URL-decoding, each "{taldebex:|}" token in the segment is turned back into
            ' "-".
            MailTitle = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(3))), "{taldebex:|}", "-")
            MailContent = Fun.getForm("mailtemplate", "post")
            ' Only the first request posts the template; reloads from the script below read the
            ' body back from the cache.
            If MailContent <> "" Then
                cacheObj.setCache("mail_Content", MailContent)
            Else
                MailContent = cacheObj.getCache("mail_Content")
            End If
            urlContent = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(5))), "{taldebex:|}", "-")
            mailtemplate = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(7))), "{taldebex:|}", "-")
			' The check runs after the cache lookup, so a reload whose cache entry is gone also
			' stops here.
			If MailTitle = "" Or MailContent = "" Then
			  Fun.alertMsg("", "?SendMail.html")
				Fun.die("请填写邮件的主题和内容!")
			End If
            SQL = "Select m_mail From {pre}books Where m_hide=0 and m_send=0 Order By m_ID Desc"
            Rs = conn.db(SQL, "records1")
            If Not Rs.eof Then
                ' Each run handles five unsent addresses: the ones sent before are no longer in the
                ' set, so they are always its first page.
                Rs.pagesize = 5

                Do While count < 5 And Not Rs.eof
                    ' A mail that does not go out stops the run before its row is marked as sent.
                    If MailTo(Rs(0), MailTitle, "", MailContent) <> "OK" Then Fun.die(Rs(0) & "发送失败！")
                    ' The row is matched by address with quotes doubled, so every row with that
                    ' address is marked sent at once.
                    conn.db("update {pre}books set m_sendtime=now(),m_send=1 where m_mail='" & Replace(Rs(0) & "", "'", "''") & "'", "execute")
                    Fun.echo(Rs(0) & "已发送！<br/>")
                    sentNum = sentNum + 1
                    Rs.movenext()
                    count = count + 1
                    ' chkRS stays False even when the set runs out, so one more reload follows;
                    ' that run finds no rows and reports completion. With 12 unsent addresses, the
                    ' runs send 5, 5 and 2, and a fourth run prints the final message.
                    If Rs.eof Then chkRS = False
                Loop
             Else
                chkRS = True
            End If
          ' chkRS holds "False" or "True" as text, so CBool turns it back into a flag.
          If Not CBool(chkRS) Then
             ' The counts reflect only the unsent rows that are left, and the script rebuilds the
             ' route with PageNo + 1 and the other segments unchanged after a five-second pause.
             Fun.echo("<br>" & PageNo & "/" & Rs.pagecount & " 共" & Rs.recordcount & "暂停5秒后继续<script language=""javascript"">setTimeout(""transNextPage();"",5000);" & "function transNextPage(){location.href='?SendMailSave/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(1))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(PageNo + 1)) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(3))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(4))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(5))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(6))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(7))) & ".html';" & "}</script>")
          Else
             Fun.echo("已发送完成")
          End If
          Rs.Close() : Rs = Nothing
        End Sub
        Sub SaveMsg_0()
            Dim Rs As Object, SQL As String, MailTitle As String, MailContent As String, Num As Integer, sendfile As String, senderName As String
            MailTitle = Fun.getForm("title", "post")
            MailContent = GetMailContent()

            senderName = Fun.getForm("sendername", "post")
            sendfile = Fun.getForm("sendfile", "post")
            If MailTitle = "" Or MailContent = "" Then Fun.die("请填写邮件的主题和内容!")

            SQL = "Select {pre}eMail From {pre}User Order By {pre}ID Desc"
            Rs = conn.db(SQL, "records1")
            ' Only mails that went out are counted, so Num ends as the number of members
            ' mailed.
            Do While Not Rs.Eof
                ' Rows with no address are skipped and not counted.
                If Not Fun.isNul(Rs(0)) Then
                    If MailTo(Rs(0), MailTitle, senderName, MailContent, sendfile) = "OK" Then Num = Num + 1
                End If
                 Rs.MoveNext()
            Loop
            Rs = Nothing
            Fun.alertMsg("已发送" & Num & "封邮件!", Fun.getRefer())
        End Sub
        Sub SaveMsg_1()
        Dim GroupID As String, Rs As Object, SQL As String, i As Integer, rsR As Object, E As String, MailTitle As String, MailContent As String, Num As Integer
        ' Spaces are removed, so "1, 2" becomes "1,2", and the check then takes out the commas to
        ' test for digits only.
        GroupID = Replace(Fun.getForm("GroupID", "post"), " ", "")
        If GroupID <> "" And IsNumeric(Replace(GroupID, ",", "")) = False Then
            E = "请正确选取相应的用户组。"
            Fun.die(E)
        End If
        MailTitle = Fun.getForm("title", "post")
        MailContent = GetMailContent()
        If MailTitle = "" Or MailContent = "" Then Fun.die("请填写邮件的主题和内容!")
		SQL = "Select {pre}eMail From {pre}User Where {pre}GroupID in(" & GroupID & ") Order By {pre}ID Desc"
		Rs = conn.db(SQL, "records1")
		If Not Rs.eof Then
			' GetRows(-1) loads every row into an array indexed by field and then row, so (0, i)
			' is the address of row i.
			rsR = Rs.GetRows(-1)
			For i = 0 To UBound(rsR, 2)
				If Not Fun.isNul(rsR(0, i)) And rsR(0, i) <> "" Then
					' The sender name and attachment are read from the form again for each
					' recipient.
					If MailTo(rsR(0, i), MailTitle, Fun.getForm("sendername", "post"), MailContent, Fun.getForm("sendfile", "post")) = "OK" Then Num = Num + 1
				End If
			Next
		End If
		Rs.Close()
		Rs = Nothing
		Fun.alertMsg("已发送" & Num & "封邮件!", Fun.getRefer())
        End Sub
End Class
