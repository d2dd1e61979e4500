Partial Public Class user
    Sub SaveMsg_2()
        Dim MailNum, MailContent, MailContent_Arr, MailText, SucceNum, i
        Dim rsMail, sql, Mail, MailUrl, sendemail, Sendertitle, Sendtime, SenderName, SendFile, AllMailArr, MailArr, MailArr_L
        MailContent_Arr = "" : MailContent = "" : MailText = "" : i = 0
        Dim Title, Content, InceptEmail, inceptUser As String
        Title = Fun.getForm("title", "post")
        ' GetMailContent calls Fun.die when its article query finds nothing, so that can happen
        ' before the title and content check below runs.
        Content = GetMailContent()
        SenderName = Fun.getForm("sendername", "post")
        SendFile = Fun.getForm("sendfile", "post")
        If Title = "" Or Content = "" Then Fun.die("请填写邮件的主题和内容!")
        InceptEmail = Fun.getForm("InceptEmail", "post")
        ' Unlike the other checks, this one only echoes its message and then leaves the Sub; the
        ' recipients themselves are taken from inceptUser below.
        If InceptEmail = "" Then Fun.echo("请填写待发送的邮件地址!") : Exit Sub
        inceptUser = Fun.getForm("inceptUser", "post")
        If inceptUser = "" Then Fun.die("请填写目标用户名，注意区分大小写。")
        ' Single quotes are stripped because each name is pasted inside the quoted literal of the
        ' SQL below.
        inceptUser = Replace(inceptUser, "'", "")
        Dim arr, UserArr, n
        arr = Split(inceptUser, ",")
        For n = 0 To UBound(arr)
            Sql = "Select {pre}eMail From {pre}User Where {pre}Name='" & arr(n) & "'"
            Dim rs
            rs = conn.db(Sql, "records1")
            ' Names with no matching row, or with an empty address, are skipped and not counted;
            ' for example "a,b,c" with b unknown reports 2 mails, provided MailTo returns "OK" for
            ' both a and c.
            If Not rs.eof AndAlso Not Fun.isNul(rs(0)) Then
                If MailTo(rs(0), Title, SenderName, Content, SendFile) = "OK" Then i = i + 1
            End If
        Next
        Fun.alertMsg("已发送" & i & "封邮件!", Fun.getRefer())
    End Sub
    Sub SaveMsg_3()
        ' Title, content and sender name arrive URL-encoded and are decoded here; the address list
        ' is used as posted.
        Dim Title = System.Web.HttpUtility.UrlDecode(Fun.getForm("title", "post"))  'SenderTitle
        Dim Content = System.Web.HttpUtility.UrlDecode(Fun.getForm("content", "post"))     'SenderContent
        Dim sendemail  'sendemail
        Dim SenderName = System.Web.HttpUtility.UrlDecode(Fun.getForm("sendername", "post"))  'SenderName
        If Title = "" Or Content = "" Then Fun.die("err|请填写邮件的主题和内容!")
        Dim InceptEmail
        InceptEmail = Fun.getForm("InceptEmail", "post")
        If InceptEmail = "" Then Fun.echo("err|请填写待发送的邮件地址!") : Exit Sub
        InceptEmail = Replace(InceptEmail, "'", "") 'sendReceive_email
        Dim arr
        arr = Split(InceptEmail, ",")
        If InStr(Fun.getConfig("SMTP_name"), ",") > 0 Then
            Dim SMTP_nameArr() As String, SMTP_nameNum As String, SMTP_name_CZ
            SMTP_nameArr = Split(Fun.getConfig("SMTP_name"), ",")
            Randomize()
            SMTP_nameNum = UBound(SMTP_nameArr)
            sendemail = "" & SMTP_nameArr(Int(Rnd() * SMTP_nameNum))
            sendemail = SMTP_nameArr(0)
            Call conn.die("err|正在开发！")
        Else
            sendemail = Fun.getConfig("SMTP_name") 'SMTP名称
        End If

        Dim i
        For i = 0 To UBound(arr)
            ' Addresses before a failing one have already been mailed; the reply names only the
            ' address that failed.
            If MailTo(arr(i), Title, SenderName, Content) <> "OK" Then Fun.die("err|" & arr(i) & "发送失败！")
        Next
        Fun.echo(100)
    End Sub
    Sub SaveMsg_4()
        Dim i, sendemail, rs
        Dim SendNum, SenderTitle, SenderContent, SenderName, sendtime, sql As String
        Dim Rateofprogress As String
        ' Template.Arr(2) carries the batch number of this request, and an empty value means the
        ' first batch.
        SendNum = Template.Arr(2) : If SendNum = "" Then : SendNum = 1 : Else : SendNum = CLng(Template.Arr(2)) : End If
        SenderContent = System.Web.HttpUtility.UrlDecode(Fun.getForm("content", "post"))     'SenderContent
        SenderName = System.Web.HttpUtility.UrlDecode(Fun.getForm("sendername", "post"))  'SenderName
        SenderTitle = System.Web.HttpUtility.UrlDecode(Fun.getForm("title", "post"))     'SenderTitle
        sendtime = Fun.getForm("sendtime", "post")   'sendtime
        ' sendtime must fall before today; the query then picks clients whose own sendtime is on
        ' or before that day.
        If DateDiff("d", sendtime, Now) <= 0 Then Fun.die("err|最近发送日期必须小于当天日期")
        sendemail = Fun.getConfig("SMTP_name")
        ' The date is written with the invariant culture, so the SQL text is the same whatever the
        ' server locale.
        sql = "select top 490 {pre}id,{pre}CompanyWeb,{pre}email,{pre}sendtime,{pre}sendemail from {pre}Client where datediff(""d"", """ & CDate(sendtime).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & """, {pre}sendtime)<=0"
        Dim rs1
        rs1 = conn.db(sql, "records3")
        Dim rsCount, rsPageSize As String

        ' Page size 2 means each request mails at most two clients.
        rsPageSize = 2
        rs1.PageSize = rsPageSize
        If Not rs1.EOF Then                 '如果读取到数据
            rsCount = rs1.recordcount         '记录总数
            ' Sent clients leave the set (their sendtime becomes today), so the next batch is always
            ' the first page.
            Dim j As Integer
            ' Mails this account has sent today.
            Dim MailNum As Integer = conn.db("select count(*) from {pre}Client where {pre}sendemail=? and datediff('d',{pre}sendtime,now())=0", "count", sendemail)
            For j = 1 To rsPageSize
                ' MailNum starts from the account's sends today, so the limit is checked before
                ' every mail and also counts earlier batches.
                If MailNum > 490 Then Fun.die("err|490个邮件（" & sendemail & "）已发送完成，请换发送邮件！")
                If MailTo(rs1(2), SenderTitle, SenderName, SenderContent) <> "OK" Then Fun.die("err|" & rs1(2) & "发送失败！")
                MailNum = MailNum + 1
                ' Both fields are written back by update before movenext advances to the next
                ' client.
                rs1(3) = Now
                rs1(4) = sendemail
                rs1.update()
                rs1.movenext()
                If rs1.eof Then Exit For            '如果超出数据范围则退出循环。
            Next
            ' Clients done in this run against those done plus those left.
            If j > rsPageSize Then j = rsPageSize
            ' Example: SendNum 3, j 2, rsCount 5 gives (4 + 2) / (4 + 5) * 100 = 66.7, which
            ' rounds to 67.
            Rateofprogress = Math.Round(((SendNum - 1) * rsPageSize + j) / ((SendNum - 1) * rsPageSize + rsCount) * 100)
            If Rateofprogress > 100 Then Rateofprogress = 100
            Fun.echo(Rateofprogress)
        Else
            Fun.echo("err|查询结果无一条记录。")
        End If
        rs1.Close()
        rs1 = Nothing
    End Sub


    ' The body of modes 0-2: the posted Content (sendtype 1), or the mail template with the time and,
    ' for {$MailContent}, a list of links to the newest verified articles of the mail classes.
    Function GetMailContent() As String
        ' With sendtype 1, the posted Content is returned unchanged and no articles are queried.
        If Fun.getForm("sendtype", "post") = "1" Then Return Fun.getForm("Content", "post")
        Dim SendNum, SendDay, SQL, WhereStr, RsContent, ContentArr, i
        Dim MailText As String = ""
        SendNum = Fun.getForm("SendNum", "post")
        SendDay = Fun.getForm("SendDay", "post")            '发送最近的时间
        ' A zero or non-numeric SendNum falls back to 10 articles, and a SendDay of 0 sets no age
        ' limit.
        If Val(SendNum) = 0 Then SendNum = 10
        WhereStr = "Where I.Verific=1 And C.MailTF=1"
        If Val(SendDay) <> 0 Then WhereStr = WhereStr & " and datediff(""d"",i.adddate,Now)<" & CLng(SendDay)
        SQL = "Select top " & CLng(SendNum) & " i.id,i.title,i.adddate,i.tid,I.ChannelID,i.InfoID,I.Fname From {pre}ItemInfo I Inner Join {pre}Class C On I.Tid=C.ID " & WhereStr & " Order By i.Id Desc"
        RsContent = conn.db(SQL, "records1")
        If RsContent.Eof Then Fun.die("系统找不到" & SendDay & "天内可发送的文章!")
        ' GetRows indexes by field and then by record, so ContentArr(6, i) is Fname, used as the
        ' link, and ContentArr(1, i) is the title.
        ContentArr = RsContent.GetRows(-1)
        RsContent = Nothing
        For i = 0 To UBound(ContentArr, 2)
            MailText = MailText & "<li><a href=""" & ContentArr(6, i) & """>" & ContentArr(1, i) & "</a></li>"
        Next
        ' The time placeholder is filled with Now in its default string form before the link list
        ' replaces {$MailContent}.
        Return Replace(Replace(Fun.getForm("mailtemplate", "post"), "{taldebex:time}", Now), "{$MailContent}", MailText)
    End Function

End Class
