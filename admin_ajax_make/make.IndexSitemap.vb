Partial Public Class make

    ''' <summary>
    ''' Each action fixes three things: the index template under the template folder, the output
    ''' file under the site path, and the next step in the chain. The main index leads to the video
    ''' index, and each channel index leads to its own all-channel run. The club index has an empty
    ''' url, so the chain stops there.
    ''' </summary>
    Public Sub MakeIndex(ByVal action As String)

        Dim makeType, url, filePath, indexLink As String
        makeType = Template.Arr(5)
        filePath = "/" & Template.sitePath
        url = ""
        indexLink = ""
        Select Case action
            Case "MakeIndex"
                indexLink = "/首页.html"
                filePath = filePath & "index" & Template.fileSuffix
                url = "?MakeVideoIndex/////" & makeType & ".html"
            Case "MakeVideoIndex"
                indexLink = "/视频/首页.html"
                filePath = filePath & "video/index" & Template.fileSuffix
                url = "?MakeVideoAllChannel/////" & makeType & ".html"
            Case "MakeNewsIndex"
                indexLink = "/新闻/首页.html"
                filePath = filePath & "news/index" & Template.fileSuffix
                url = "?MakeNewsAllChannel/////" & makeType & ".html"
            Case "MakePhotoIndex"
                indexLink = "/图片/首页.html"
                filePath = filePath & "photo/index" & Template.fileSuffix
                url = "?MakePhotoAllChannel/////" & makeType & ".html"
            Case "MakeProductIndex"
                indexLink = "/商品/首页.html"
                filePath = filePath & "product/index" & Template.fileSuffix
                url = "?MakeProductAllChannel/////" & makeType & ".html"
            Case "MakeTopicIndex"
                indexLink = "/专题/首页.html"
                filePath = filePath & "topic/index" & Template.fileSuffix
                url = "?MakeTopicAllChannel/////" & makeType & ".html"
            Case "MakeHelpIndex"
                indexLink = "/帮助/首页.html"
                filePath = filePath & "help/index" & Template.fileSuffix
                url = "?MakeHelpAllChannel/////" & makeType & ".html"
            Case "MakeClubIndex"
                indexLink = "/论坛/首页.html"
                filePath = filePath & "club/index" & Template.fileSuffix
                url = ""
        End Select
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & indexLink)
        Template.createTextFile(Template.Content, filePath)
        Fun.echo("首页(" & filePath & ")生成完毕 <a target='_blank' href='" & filePath & "'><font color=red>浏览首页</font></a>")

        ' Only these batch types pass control on to the next step. Any other value stops after the
        ' one index file, and so does an empty url.
        Select Case makeType
            Case "site", "video", "news", "photo", "product", "SiteDay", "VideoDay", "NewsDay", "PhotoDay", "ProductDay"
                If url <> "" Then makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, url)
        End Select
    End Sub

    ''' <summary>
    ''' Each step runs as its own request: the script reloads the page at link after stime
    ''' milliseconds, and link is placed inside a single-quoted JavaScript string.
    ''' </summary>
    Public Sub makeNextChannel(ByVal str As String, ByVal stime As String, ByVal link As String)
        Fun.echo((str & "<script language=""javascript"">setTimeout(""makeNextChannel();""," & stime & ");function makeNextChannel(){location.href='" & link & "';}</script>"))
    End Sub

    Public Sub MakeGoogle()
        Dim endMark As Boolean
        Dim rsObj As Object, iPageNo, iPageCount, sSql As String
        Dim iLoop As Integer, strTime, Content, strClass, strDate, SavePath As String

        ' Arr(3) is the number of URLs per sitemap file, 1000 when empty; Arr(2) is the page
        ' number, 1 when empty.
        If Fun.isNul(Template.Arr(3)) Then Template.Arr(3) = 1000
        If Fun.isNul(Template.Arr(2)) Then iPageNo = 1 Else iPageNo = CLng(Template.Arr(2))
        endMark = False
        strClass = Template.Arr(1)
        ' Only letters, digits and underscores are kept, because strClass goes into both the table
        ' name of the query and the file name.
        strClass = System.Text.RegularExpressions.Regex.Replace(strClass & "", "[^A-Za-z0-9_]", "")
        ' For example, class "news" and page 2 give inc/xml/google_news2.xml.
        SavePath = "/" & Template.sitePath & "inc/xml/google_" & strClass & iPageNo & ".xml"

        sSql = "select {pre}id,{pre}addtime from {pre}" & strClass & " WHERE {pre}recycle=0 order by {pre}addtime desc"
        rsObj = conn.db(sSql, "records1")

        If Not rsObj.EOF Then
            ' Setting pagesize and then absolutepage moves the recordset to the first record of
            ' the requested page.
            rsObj.pagesize = Template.Arr(3) : rsObj.absolutepage = iPageNo
            iPageCount = rsObj.pagecount
            ' A page past the last one ends the run, and the jump to exitFor still closes the
            ' recordset.
            If Val(iPageCount) < Val(iPageNo) Then endMark = True : GoTo exitFor
            Content = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf
            Content = Content & "<urlset xmlns=""http://www.google.com/schemas/sitemap/0.84"">" & vbCrLf
            Content = Content & "<url>" & vbCrLf
            Content = Content & "<loc>http://" & Template.siteUrl & "</loc>" & vbCrLf
            Content = Content & "</url>" & vbCrLf
            ' At most pagesize entries are written. Reaching eof sets endMark and leaves the loop
            ' early, so that file ends up shorter.
            For iLoop = 0 To rsObj.pagesize - 1
                strTime = rsObj(1)
                ' Each part is zero-padded to two digits and the seconds are always 00, so 9:05
                ' becomes T09:05:00+00:00.
                strDate = Year(strTime) & "-" & Right("00" & Month(strTime), 2) & "-" & Right("00" & Day(strTime), 2) & "T" & Right("00" & Hour(strTime), 2) & ":" & Right("00" & Minute(strTime), 2) & ":00+00:00"
                Content = Content & "<url>" & vbCrLf
                Content = Content & "<loc>http://" & Template.siteUrl & Template.getLink(rsObj(0), "article", strClass) & "</loc>" & vbCrLf
                Content = Content & "<lastmod>" & strDate & "</lastmod>" & vbCrLf
                Content = Content & "</url>" & vbCrLf
                rsObj.movenext()
                If rsObj.eof Then
                    endMark = True
                    Exit For
                End If
            Next
            Content = Content & "</urlset>" & vbCrLf : Template.createTextFile(Content, SavePath, "utf-8")
            Fun.echo(SavePath & " 生成完毕 <a target='_blank' href='" & SavePath & "'><font color=red>浏览</font></a><br/>")
            ' The next request carries page + 1 and the same page size even after the last page.
            ' That request then finds pagecount below the page number at the check above and ends
            ' the run.
            conn.makeNextChannel("<br/>" & conn.getRunTime & "<font color=red>即将开始同步第" & iPageNo & "/" & iPageCount & "页</font>", 1000, "?" & System.Text.RegularExpressions.Regex.Replace(Template.Arr(0) & "", "[^A-Za-z0-9_]", "") & "/" & strClass & "/" & (iPageNo + 1) & "/" & System.Text.RegularExpressions.Regex.Replace(Template.Arr(3) & "", "[^0-9]", "") & ".html")
        Else
            endMark = True
        End If
exitFor:
        rsObj.close() : rsObj = Nothing
        ' The submission link is shown once the records are exhausted or the requested page is out
        ' of range.
        If endMark = True Then
            Fun.echo("<br/>请通过 <a href='http://www.google.com/webmasters/tools/' target='_blank'>http://www.google.com/webmasters/tools/</a> 提交!")
        End If
    End Sub

End Class
