Imports System.Web

Partial Class user

        Sub SaveMsg_100()
            Dim Rs As Object
            Dim SendMail As String, MailTitle As String, MailContent As String, mailtemplate As String, PageNo As String, count As Integer
            Dim urlContent As String, sentNum As Integer
            Dim chkRS As String : chkRS = False
            count = 0
            PageNo = Template.Arr(2)
            ' A missing or non-numeric page number falls back to page 1.
            If Not Fun.isNum(PageNo) Then PageNo = 1 Else PageNo = CLng(PageNo)
            MailTitle = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(3))), "{taldebex:|}", "-")
            ' Later batches arrive by a GET reload with no form data, so the content posted with
            ' the first batch is cached and reused.
            If cacheObj.chkCache("mail_Content") Then
                MailContent = cacheObj.getCache("mail_Content")
            Else
                MailContent = Fun.getForm("mailtemplate", "post")
                cacheObj.setCache("mail_Content", MailContent)
            End If
            urlContent = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(5))), "{taldebex:|}", "-")
            mailtemplate = Fun.replaceStr(HttpUtility.UrlDecode(CStr(Template.Arr(7))), "{taldebex:|}", "-")
			' An empty title or content stops the run before any row is marked as sent.
			If MailTitle = "" Or MailContent = "" Then
			  Fun.alertMsg("", "?SendMail.html")
				Fun.die("请填写邮件的主题和内容!")
			End If
            SendMail = "Select m_mail From {pre}books Where m_hide=0 and m_send=0 Order By m_ID Desc"
            Rs = conn.db(SendMail, "records1")
            If Not Rs.eof Then
                ' Each run handles one page of five unsent addresses, chosen by PageNo from the
                ' URL.
                Rs.pagesize = 5
                Rs.absolutepage = PageNo

                Do While count < 5 And Not Rs.eof
                    ' Doubling single quotes keeps the address inside the SQL string literal.
                    conn.db("update {pre}books set m_sendtime=now(),m_send=1 where m_mail='" & Replace(Rs(0) & "", "'", "''") & "'", "execute")
                    Fun.echo(Rs(0) & "已发送！<br/>")
                    sentNum = sentNum + 1
                    Rs.movenext()
                    count = count + 1
                    If Rs.eof Then chkRS = False
                Loop
             Else
                chkRS = True
            End If
          ' chkRS only becomes true when the query finds no unsent rows, which ends the chain of
          ' reloads.
          If Not CBool(chkRS) Then
             ' The next URL repeats the same segments with PageNo + 1. Each segment is
             ' JavaScript-encoded because it sits inside a quoted script string. The reload fires
             ' after 5000 ms.
             Fun.echo("<br>" & PageNo & "/" & Rs.pagecount & " 共" & Rs.recordcount & "暂停5秒后继续<script language=""javascript"">setTimeout(""transNextPage();"",5000);" & "function transNextPage(){location.href='?SendMailSave/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(1))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(PageNo + 1)) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(3))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(4))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(5))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(6))) & "/" & HttpUtility.JavaScriptStringEncode(CStr(Template.Arr(7))) & ".html';" & "}</script>")
          Else
             Fun.echo("已发送完成")
          End If
          Rs.Close() : Rs = Nothing
        End Sub
        Sub SaveMsg_0()
            Dim mailcount As String = "", Rs As Object, SendMail As String, MailTitle As String, MailContent As String, User_Position As Integer, sendfile As String, para As String = "", SendNum As String, senderName As String
            SendNum = ""
            MailTitle = Fun.getForm("title", "post")
            If Fun.getForm("sendtype", "post") = "1" Then ''发送文章 
                 MailContent = Fun.getForm("Content", "post")
            Else '自定义内容 
                 MailContent = Fun.getForm("mailtemplate", "post")
                 MailContent = Replace(MailContent, "{taldebex:time}", Now())
                 GetMailContent()
                   If Not IsArray(para) Then Fun.die("系统找不到" & Fun.getForm("sendday", "post") & "天内可发送的文章!") : Exit Sub
                   If SendNum <> "-1" Then
                      MailContent = Replace(MailContent, "{$MailContent}", mailcount)
                   End If
            End If

            senderName = Fun.getForm("sendername", "post")
            Fun.die(senderName)
            sendfile = Fun.getForm("sendfile", "post")
            If MailTitle = "" Or MailContent = "" Then Fun.die("请填写邮件的主题和内容!")

            SendMail = "Select u_mail From {pre}User Order By u_id Desc"
            Rs = conn.db(SendMail, "records1")
            ' Only non-empty addresses are counted, so User_Position ends as the number of members
            ' with an address.
            Do While Not Rs.Eof
                If Not Fun.isNul(Rs(0)) Then
                    User_Position = User_Position + 1
                End If
                 Rs.MoveNext()
            Loop
            Rs = Nothing
        End Sub
        Sub SaveMsg_1()
        Dim GroupID As String, Rs As Object, SQL As String, i As Integer, rsR As String(), E As String
        GroupID = Replace(Fun.getForm("GroupID", "post"), " ", "")
        ' GroupID is put straight into the IN list, so it must be numeric once commas are removed.
        If GroupID <> "" And IsNumeric(Replace(GroupID, ",", "")) = False Then
            E = "请正确选取相应的用户组。"
            Exit Sub
        End If
		SQL = "Select Email From KS_User Where GroupID in(" & GroupID & ") Order By UserID Desc"
		Rs = conn.Execute(SQL)
		If Not Rs.eof Then
			rsR = Rs.GetRows(-1)
			For i = 0 To UBound(rsR, 1)
				If Not Fun.isNull(rsR(i)) And rsR(i) <> "" Then
				End If
			Next
		End If
		Rs.Close()
		Rs = Nothing
        End Sub
End Class
