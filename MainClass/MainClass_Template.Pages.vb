' Maps the current route segments in rArr to a template file path, relative to the template
' folder, for three areas: the forum, a section whose paths start with pre_name, and the site
' root. Each resolver handles its list, article, home and custom-page cases. A custom page is
' chosen only when IsInsideFolder confirms the name stays inside the custom folder and the file
' exists; otherwise the error template is used. echoTemp renders a template through parseIndex and
' can reuse a rendered cache file while its embedded timestamp is fresh. load fills the shared
' Content field from disk or from the in-memory cache.
Imports System.Web
Imports System.IO
Imports System.Text


Partial Public Class MainClass_Template
    Dim CBTag As Integer
    Dim CETag As Integer
    Dim CacheSearchTime As Integer
    ''' <summary>
    ''' When IsCacheSearch is nonzero, echoTemp uses its file cache; when it is zero, every call
    ''' parses the template again.
    ''' </summary>
    Public IsCacheSearch As Integer 'rArr:动态uRls数组 CBTag:截取 模板开始标记 0为无 1行首2行中 CETag:截取 模板结束标记 0为无 1行首2行中  CacheSearchTime:分钟数 0表示关闭
    Public Content As String '模板内容
    ''' <summary>
    ''' When cacheStart is 1, load keeps file contents in the in-memory cache; any other value reads
    ''' from disk on every call.
    ''' </summary>
    Public cacheStart As Integer

    Function ClubTemplatePath() As String
        Dim fileName As String = "",
            sArr As Array, theId As String, templatePath As String
        ' Val turns text that is not numeric into 0, so rArr(1) = "abc" looks up entry 0, and
        ' "12abc" looks up entry 12.
        sArr = getTemplateArray(CInt(Val(rArr(1))))
    
        Select Case rArr(0)
            Case "list"
                templatePath = sArr(1)
                currentTypeId = sArr(0)
                
                ' An empty first element means no category matched the id, so the list falls back
                ' to the error template.
                If (sArr(0) = "") Then
                    templatePath = "错误404.html"
                End If
                
            Case "article"
                If Fun.isNum(rArr(1)) Then
                    ' The query text is built only after isNum accepts rArr(1). It returns the
                    ' board of a post that is not marked deleted; an empty result keeps the error
                    ' template set just below.
                    Dim ArticleRs As String = conn.db("select {pre}BoardID from {pre}GuestBook where {pre}DelTf=0 and {pre}id=" & rArr(1), "count")

                    templatePath = "论坛/错误404.html" '列表模板必须是有栏目名的
                    If Not Fun.isNul(ArticleRs) Then
                        theId = ArticleRs
                        ' The board found by the query, not rArr(1), selects the template, so the
                        ' article page follows its board's template entry.
                        templatePath = getTemplateArray(CInt(theId))(2)
                        currentTypeId = theId
                    End If
                Else
                    templatePath = "论坛/错误404.html"
                End If
                
            Case ""
                templatePath = "论坛/首页.html" 
            Case Else
                ' Both checks must pass: the name must resolve inside the custom folder, and that
                ' .html file must exist.
                If IsInsideFolder("/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & Fun.getConfig("templateFileFolder") & "/论坛/自定义/", rArr(0)) AndAlso Fun.isExistFile("/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & Fun.getConfig("templateFileFolder") & "/论坛/自定义/" & rArr(0) & ".html") Then
                    templatePath = "论坛/自定义/" & rArr(0) & ".html"
                Else
                    templatePath = "论坛/错误404.html"
                End If
        End Select
        ClubTemplatePath = templatePath
    End Function
    '----------------------------------------------------------
    Function BrandTemplatePath(pre_name As String) As String
        Dim templatePath As String = "",
            fileName As String = "",
            sArr As Array

        ' Same routing as ClubTemplatePath, but every fixed path starts with pre_name, and
        ' articles take their template from the rArr(1) entry without a database lookup.
        sArr = getTemplateArray(CInt(Val(rArr(1))))
    
        Select Case rArr(0)
            Case "list"
                templatePath = sArr(1)
                currentTypeId = sArr(0)
                If (sArr(0) = "") Then
                    templatePath = "错误404.html"
                End If
            Case "article"
                If Fun.isNum(rArr(1)) Then
                    templatePath = sArr(2)
                    currentTypeId = rArr(1)
                Else
                    templatePath = pre_name & "错误404.html"
                End If
            Case ""
                templatePath = pre_name & "首页.html" 
            Case Else
                If IsInsideFolder("/" & fun.getConfig("sitePath") & "template/" & fun.getConfig("defaultTemplate") & "/" & fun.getConfig("templateFileFolder") & "/" & pre_name & "自定义/", rArr(0)) AndAlso fun.isExistFile("/" & fun.getConfig("sitePath") & "template/" & fun.getConfig("defaultTemplate") & "/" & fun.getConfig("templateFileFolder") & "/" & pre_name & "自定义/" & rArr(0) & ".html") Then
                    templatePath = pre_name & "自定义/" & rArr(0) & ".html"
                Else
                    templatePath = pre_name & "错误404.html"
                End If
        End Select
        BrandTemplatePath = templatePath
    End Function
    '----------------------------------------------------------

    Function IndexTemplatePath() As String
        ' The root area has only the home page, custom pages and the error page; rArr(1) is not
        ' read.
        Select Case rArr(0)
            Case "" '默认首页
                IndexTemplatePath = "首页.html"
            Case Else
                If IsInsideFolder("/" & fun.getConfig("sitePath") & "template/" & fun.getConfig("defaultTemplate") & "/" & fun.getConfig("templateFileFolder") & "/自定义/", rArr(0)) AndAlso fun.isExistFile("/" & fun.getConfig("sitePath") & "template/" & fun.getConfig("defaultTemplate") & "/" & fun.getConfig("templateFileFolder") & "/自定义/" & rArr(0) & ".html") Then
                    IndexTemplatePath = "自定义/" & rArr(0) & ".html"
                Else
                    IndexTemplatePath = "错误404.html"
                End If
        End Select
    End Function

    Private Function IsInsideFolder(folder As String, name As String) As Boolean
        Try
            ' The trailing separator is added so that a sibling folder whose name starts the same
            ' way, such as 自定义2 next to 自定义, does not pass the prefix test.
            Dim baseDir As String = Path.GetFullPath(HttpContext.Current.Server.MapPath(folder)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim target As String = Path.GetFullPath(HttpContext.Current.Server.MapPath(folder & name & ".html"))
            ' GetFullPath resolves "..", so name = "../首页" maps to the parent folder, fails this
            ' prefix test and returns False.
            Return target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any failure while mapping or normalising the path counts as outside the folder.
            Return False
        End Try
    End Function

    Sub echoTemp(x As String, dir As String) '调用模板
        If IsCacheSearch <> 0 Then          '模板缓存判断
            ' Removes doubled slashes entirely; "a//b" becomes "ab".
            dir = Replace(dir, "//", "")     '替换去除非法字符
            dir = getCacheFile(dir)                                       '获取缓存目录
            If fun.isExistFile(dir) Then                                  '如果缓存文件是存在的
                 load(dir)                                                '载入
                 Dim nowTime = fun.Str2Num(fun.GetDateTime())               '当前时间

                 ' The cache file carries its creation time between the CBTag and CETag markers,
                 ' and that time is read back here.
                 Dim cachedTime = fun.Str2Num(fun.StrSlice(Content, CBTag, CETag)) '缓存时间

                     ' With CacheSearchTime = 5 the limit is 300; an age of 299 keeps the loaded
                     ' cache as Content, while 300 or more parses again and rewrites the file.
                     If Not ((nowTime - cachedTime) < (CacheSearchTime * 60)) Then
                        parseIndex(x)
                        WriteCacheFile(dir, Content)
                     End If
            Else
                ' With no cache file yet, the page is parsed and Content, as parseIndex leaves it,
                ' becomes the new cache file.
                parseIndex(x)
                WriteCacheFile(dir, Content)
            End If
        Else
            parseIndex(x)
        End If
    End Sub
	
	 Sub load(x As String)
      ' The cache key is the file path; on the first miss the file is read and stored, and later
      ' calls are served from the cache.
      If cacheStart = 1 Then
            If cache.chkCache(x) Then
                Content = cache.getCache(x)
             Else
                Content = Fun.LoadFile(x)
                cache.setCache(x, Content)
             End If
        Else
            Content = Fun.LoadFile(x)
        End If
    End Sub


    Sub createTextFile(ByVal Conten As String, ByVal FileName As String, Optional ByVal charset As String = "")
        Dim FS As FileStream
        Dim str As String
        Dim Bys() As Byte
        If (FileName = "") Then
            Exit Sub
        End If

        ' Keeps everything up to the last slash: "/cache/a/b.html" gives "/cache/a/", which is
        ' created if missing.
        str = Mid(FileName, 1, InStrRev(FileName, "/"))
        str = HttpContext.Current.Server.MapPath(str)
        FileName = HttpContext.Current.Server.MapPath(FileName)
        If Not Directory.Exists(str) Then
            Directory.CreateDirectory(str)
        End If
        Try
            ' File.Create replaces any existing file, and the content is written in charset (UTF-8 when empty).
            FS = File.Create(FileName)
            Bys = Encoding.GetEncoding(If(charset = "", "utf-8", charset)).GetBytes(Conten.ToCharArray)
            FS.Write(Bys, 0, Bys.Length)
            FS.Close()
            FS = Nothing
        Catch ex As Exception
            Call Fun.echo("创建文件出错：" & FileName & "<br/>")
        End Try
    End Sub

    
    Function getVideoTypeNameTemplateArrayOnCache(id As String) As String
        Dim varname As String = "数组_分类_ID_名称_模板_upid" & id, varstring As String = ""
        If cacheStart = 1 Then
        End If
        getVideoTypeNameTemplateArrayOnCache = varstring
    End Function
    Sub parseIndex(x As String)
        ' parseSelf runs both before and after parseGlobal and parseList, so tags those passes
        ' bring in get a second pass; parseStrip runs last.
        load(x)
        parseTopAndFoot() '解析class   
        parseSelf()
        parseGlobal()   '解析非{list}中的global
        parseList()     '递归解析list
        parseSelf()     '解析top中的标签
        parseStrip()
    End Sub
End Class
