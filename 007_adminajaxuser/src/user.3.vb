Partial Public Class user
    Sub SaveMsg_2()
        Dim MailNum, MailContent, MailContent_Arr, MailText, SucceNum, i
        Dim rsMail, sql, Mail, MailUrl, sendemail, Sendertitle, Sendtime, SenderName, SendFile, AllMailArr, MailArr, MailArr_L
        MailContent_Arr = "" : MailContent = "" : MailText = ""
        Dim Title, Content, InceptEmail, inceptUser As String
        Title = Fun.getForm("title", "post")
        If Fun.getForm("sendtype", "post") = "1" Then   'WEB发送
            Content = Fun.getForm("Content", "post")
        Else              '模板发送
            Content = Fun.getForm("mailtemplate", "post")
            Content = Replace(Content, "{taldebex:time}", Now)
            Call GetMailContent()
            If Not IsArray(MailContent_Arr) Then
                Fun.die("系统找不到" & Fun.getForm("sendday", "post") & "天内可发送的文章!")
                Exit Sub
            End If
            If MailContent <> "-1" Then
                Content = Replace(Content, "{$MailContent}", MailText)
            End If
        End If
        SenderName = Fun.getForm("sendername", "post")
        SendFile = Fun.getForm("sendfile", "post")
        If Title = "" Or Content = "" Then Fun.die("请填写邮件的主题和内容!")
        InceptEmail = Fun.getForm("InceptEmail", "post")
        If InceptEmail = "" Then Fun.echo("请填写待发送的邮件地址!") : Exit Sub
        inceptUser = Fun.getForm("inceptUser", "post")
        If inceptUser = "" Then Fun.die("请填写目标用户名，注意区分大小写。")
        inceptUser = Replace(inceptUser, "'", "")
        Dim arr, UserArr, Account
        arr = Split(inceptUser, ",")
        For Account = 0 To UBound(arr)
            Sql = "Select u_mail From {pre}User Where u_userName='" & arr(Account) & "'"
            Dim Values
            Values = conn.db(Sql, "records1")
            Dim Errow
            Errow = Not Values.eof
            If Errow And Not Fun.isNul(Values(0)) Then
                i = i + 1
            End If
        Next
    End Sub
    Sub SaveMsg_3()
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
        If InStr(Template.SMTP_name, ",") > 0 Then
            Dim SMTP_nameArr() As String, SMTP_nameNum As String, SMTP_name_CZ
            SMTP_nameArr = Split(Template.SMTP_name, ",")
            Randomize()
            SMTP_nameNum = UBound(Template.SMTP_nameArr)
            sendemail = "" & SMTP_nameArr(Int(Rnd() * SMTP_nameNum))
            sendemail = SMTP_nameArr(0)
            Call conn.die("err|正在开发！")
        Else
            sendemail = Template.SMTP_name 'SMTP名称
        End If

        Dim i
        For i = 0 To UBound(arr)
        Next
        Fun.echo(100)
    End Sub
    Sub SaveMsg_4()
        Dim i, ClientArr_i, sendemail, rs
        Dim SendNum, SenderTitle, SenderContent, SenderName, sendtime, sql As String
        Dim Rateofprogress As String
        SendNum = Template.Arr(2) : If SendNum = "" Then : SendNum = 1 : Else : SendNum = CLng(Template.Arr(2)) : End If
        SenderContent = System.Web.HttpUtility.UrlDecode(Fun.getForm("content", "post"))     'SenderContent
        SenderName = System.Web.HttpUtility.UrlDecode(Fun.getForm("sendername", "post"))  'SenderName
        SenderTitle = System.Web.HttpUtility.UrlDecode(Fun.getForm("title", "post"))     'SenderTitle
        sendtime = Fun.getForm("sendtime", "post")   'sendtime
        If DateDiff("d", sendtime, Now) < 0 Then Fun.die("err|最近发送日期必须小于当天日期")
        sql = "select top 490 {pre}id,{pre}CompanyWeb,{pre}email,{pre}sendtime,{pre}sendemail from {pre}Client where datediff(""d"", """ & CDate(sendtime).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & """, {pre}sendtime)<=0"
        Dim rs1
        rs1 = conn.db(sql, "records3")
        Dim rsEOF, rsPageSize As String

        ClientArr_i = 2
        rsPageSize = ClientArr_i
        rs1.PageSize = rsPageSize
        If Not rs1.EOF Then                 '如果读取到数据
            rsEOF = rs1.recordcount         '记录总数
            rs1.absolutepage = SendNum      '设置只显示某页的纪录
            Dim j As Integer
            For j = 1 To rsPageSize
                Dim MailNum As String
                MailNum = 1
                If MailNum > 490 Then Fun.die("err|490个邮件（" & Template.SMTP_name & "）已发送完成，请换发送邮件！")
                rs1(3) = Now
                rs1(4) = Template.SMTP_name
                rs1.update()
                rs1.movenext()
                If rs1.eof Then Exit For            '如果超出数据范围则退出循环。
            Next
            Rateofprogress = Math.Round(SendNum / (rsEOF / rsPageSize) * 100)
            If Rateofprogress > 100 Then Rateofprogress = 100
            Fun.echo(Rateofprogress)
        Else
            Fun.echo("err|查询结果无一条记录。")
        End If
        rs1.Close()
        rs1 = Nothing
    End Sub


    Sub GetMailContent()
        Dim SendNum, SendDay, SQL, WhereStr, RsContent, ContentArr, MailArr
        SendNum = Fun.getForm("SendNum", "post")
        SendDay = Fun.getForm("SendDay", "post")            '发送最近的时间
        If SendNum = 0 Then SendNum = 10
        WhereStr = "Where I.Verific=1 And C.MailTF=1"
        If SendDay <> 0 Then WhereStr = WhereStr & " and datediff(""d"",i.adddate,Now)<" & CLng(SendDay)
        SQL = "Select top " & CLng(SendNum) & " i.id,i.title,i.adddate,i.tid,I.ChannelID,i.InfoID,I.Fname From {pre}ItemInfo I Inner Join {pre}Class C On I.Tid=C.ID " & WhereStr & " Order By i.Id Desc"
        RsContent = conn.db(SQL, "records1")
        If Not RsContent.Eof Then
            ContentArr = RsContent.GetRows(-1)
        End If
        RsContent = Nothing
    End Sub

End Class
