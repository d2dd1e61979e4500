Partial Public Class MainClass_Template
    ''' <summary>
    ''' Holds the same array object as Arr once requestArrey has run, so a change made through
    ''' either name is seen through the other. The template-path functions and OrderLoop index it
    ''' directly.
    ''' </summary>
    Dim rArr() As String
    ''' <summary>
    ''' Both are declared as Object, so every call on Fun and conn is late-bound and resolved at run
    ''' time by member name.
    ''' </summary>
    Dim Fun, conn As Object
    ''' <summary>
    ''' Set by the template-path functions from the type row or from the request. Paths that do not
    ''' assign it, such as the home page, leave the earlier value in place.
    ''' </summary>
    Public currentTypeId As String
    Public Arr() As String '请求参数数组: ?Action/arg1/arg2... 去掉文件后缀
    Public sitePath, defaultTemplate, templateFileFolder, fileSuffix, CDIRNAME, accessFilePath, databaseType, MakeFileSet, siteUrl, newsRunMode As String

    ''' <summary>
    ''' Fun has to exist before any getConfig call. requestArrey runs last because it strips the
    ''' fileSuffix value read a few lines earlier.
    ''' </summary>
    Public Sub New()
        Fun = New MainClass_Fun
        conn = New MainClass_DB
        cache = New MainClass_Cache
        sitePath = Fun.getConfig("sitePath")
        defaultTemplate = Fun.getConfig("defaultTemplate")
        templateFileFolder = Fun.getConfig("templateFileFolder")
        fileSuffix = Fun.getConfig("fileSuffix")
        CDIRNAME = Fun.getConfig("CDIRNAME")
        accessFilePath = Fun.getConfig("accessFilePath")
        databaseType = Fun.getConfig("databaseType")
        MakeFileSet = Fun.getConfig("MakeFileSet")
        siteUrl = Fun.getConfig("siteUrl")
        newsRunMode = Fun.getConfig("newsRunMode")
        ' Val gives 0 for a missing or non-numeric setting, so caching and the ismakeplay link
        ' form stay off unless the setting reads 1.
        cacheStart = Val(Fun.getConfig("cacheStart"))
        ismakeplay = Val(Fun.getConfig("ismakeplay"))
        IsCacheSearch = Val(Fun.getConfig("IsCacheSearch"))
        CacheSearchTime = Val(Fun.getConfig("CacheSearchTime"))
        objScrCtl = CreateObject("MSScriptControl.ScriptControl")
        ' With an empty argument, requestArrey reads the current request's query string.
        requestArrey("")
    End Sub

    '取得请求数组: s 为空时取当前请求的查询字符串, 否则按 s 重建; 至少补足 n 项
    Public Sub requestArrey(ByVal s As String, Optional ByVal n As Integer = 20)
        ' With no HTTP context the empty string is kept, so with the default n, Arr ends up as
        ' twenty empty entries.
        If s = "" AndAlso HttpContext.Current IsNot Nothing Then
            s = HttpContext.Current.Request.RawUrl
            ' Only the text after the first "?" is kept and URL-decoded, and a URL without "?"
            ' yields "". For "/news/?list/5/2.html" this gives "list/5/2.html".
            s = HttpUtility.UrlDecode(If(InStr(s, "?") > 0, Mid(s, InStr(s, "?") + 1), ""))
            ' Decoding happens before the suffix is stripped, so "list/5/2.html" with suffix
            ' ".html" becomes "list/5/2". A suffix that is not at the very end is left alone.
            If fileSuffix <> "" AndAlso s.EndsWith(fileSuffix) Then s = Left(s, Len(s) - Len(fileSuffix))
        End If
        ' Each "/" separates one argument, so "list/5/2" gives "list", "5" and "2" at indexes 0 to
        ' 2.
        Arr = Split(s, "/")
        ' Pads the array to Max(n, 20) elements, so indexes 0 to 19 always exist. A longer request
        ' keeps all its parts because this never shrinks the array. With n = 30 and three parts,
        ' the indexes run from 0 to 29.
        If UBound(Arr) < Math.Max(n, 20) - 1 Then ReDim Preserve Arr(Math.Max(n, 20) - 1)
        For i As Integer = 0 To UBound(Arr)
            ' ReDim Preserve fills the new slots with Nothing. Turning them into "" lets callers
            ' index and compare any padded slot as an empty argument.
            If Arr(i) Is Nothing Then Arr(i) = ""
        Next
        ' Copies the array reference, not the elements.
        rArr = Arr
    End Sub

    ''' <summary>
    ''' Reads the site configuration directly through Fun.getConfig, not a parsed attribute
    ''' dictionary.
    ''' </summary>
    Public Function getAttr(ByVal keyName As String) As String
        Return Fun.getConfig(keyName)
    End Function
    ''' <summary>
    ''' Picks the template file, relative to the template folder, from the action at rArr(1), with
    ''' its arguments at rArr(2) and rArr(3). It sets currentTypeId for the search, list and article
    ''' cases.
    ''' </summary>
    Public Function NewsTemplatePath() As String
        Dim rs As Object
        Dim key, sql, templateFile, str As String
        Dim templateArr As Array
        str = ""
        ' Splitting an empty string gives a one-element array holding "".
        templateArr = str.Split(","c)
        Select Case rArr(1)
            Case "search"
                ' The search term is unescaped, each "*" is turned back into "/", and single
                ' quotes are doubled before the term goes into the SQL literal.
                key = Fun.replacestr(Fun.Unescape(rArr(2)), "*", "/")
                key = Replace(key, "'", "''")
                sql = "select top 1 {pre}id from {pre}news where {pre}recycle=0  and ({pre}name like '%" & key & "%' or {pre}keyword like '%" & key & "%')"
                rs = conn.db(sql, "records1")
                ' Uses the search-miss page when no live record matches by name or keyword, and
                ' the search page otherwise.
                If rs.recordcount = 0 Then
                    templateFile = "新闻/搜索错误404.html"
                Else
                    templateFile = "新闻/搜索.html"
                End If
                rs.Close
                rs = Nothing
                ' With no type argument at rArr(3), currentTypeId becomes "-444".
                currentTypeId = IIf(Fun.isNul(rArr(3)), -444, rArr(3))
            Case "list"
                ' getTemplateArray returns upid, list template and article template at indexes 0,
                ' 1 and 2, so here currentTypeId takes the upid column. CInt raises an exception
                ' when Arr(2) is not numeric.
                templateArr = getTemplateArray(CInt(Arr(2)))
                templateFile = templateArr(1)
                currentTypeId = templateArr(0)
                ' An unknown type id yields three empty fields, so the list page falls back to the
                ' error template.
                If templateArr(1) = "" Then
                    templateFile = "新闻/错误404.html"
                End If
            Case "article"
                If Fun.isNum(rArr(2)) Then
                    ' The query runs only for a numeric id. The "count" result is compared with 0
                    ' to catch a missing or recycled article.
                    rs = conn.db("select top 1 {pre}type from {pre}news where {pre}recycle=0 and {pre}id=" & rArr(2), "count")
                    If rs = 0 Then
                        templateFile = "新闻/错误404.html"
                    Else
                        templateArr = getTemplateArray(CInt(rs))
                        templateFile = templateArr(2)
                        currentTypeId = CStr(rs)
                    End If
                    rs = Nothing
                Else
                    templateFile = "新闻/错误404.html"
                End If
            Case ""
                templateFile = "新闻/首页.html"
            Case Else
                ' Any other action is treated as a custom page name. It must pass isTemplateName
                ' and the file must exist in the default template's custom folder; otherwise the
                ' error template is used.
                If isTemplateName(rArr(0)) AndAlso Fun.isExistFile("/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & Fun.getConfig("templateFileFolder") & "/新闻/自定义/" & rArr(0) & ".html") Then
                    templateFile = "新闻/自定义/" & rArr(0) & ".html"
                Else
                    templateFile = "新闻/错误404.html"
                End If
        End Select
        NewsTemplatePath = templateFile
    End Function
    ''' <summary>
    ''' Routes like NewsTemplatePath, but the action is read from rArr(0) and its arguments start at
    ''' rArr(1).
    ''' </summary>
    Public Function PhotoTemplatePath() As String
        Dim rs, key, sql, templateFile, typeId, str As String
        Dim templateArr As Array
        str = ""
        templateArr = str.Split(","c)
        Select Case rArr(0)
            Case "search" '搜索
                ' Here the placeholder "{taldebex:|}" is turned back into "-", not "*" into "/".
                key = Fun.replacestr(Fun.Unescape(rArr(1)), "{taldebex:|}", "-")
                key = Replace(key, "'", "''")
                sql = "select top 1 {pre}id from {pre}photo where {pre}recycle=0  and ({pre}name like '%" & key & "%' or {pre}keyword like '%" & key & "%')"
                rs = conn.db(sql, "records1")
                templateFile = "图片/搜索错误404.html"
                ' The chosen file depends only on whether rArr(1) holds a search term; the query
                ' result in rs is not read.
                templateFile = "图片/" & IIf(rArr(1) <> "", "搜索", "类型") & ".html"
                currentTypeId = IIf(Fun.isNul(rArr(3)), -444, rArr(3))
            Case "list" '列表
                templateArr = getTemplateArray(CInt(rArr(1)))
                templateFile = templateArr(1)
                currentTypeId = templateArr(0)
                If templateArr(1) = "" Then
                    templateFile = "图片/错误404.html"
                End If
            Case "article" '内容
                If Fun.isNum(rArr(1)) Then
                    rs = conn.db("select {pre}type from {pre}photo where {pre}recycle=0 and {pre}id=" & rArr(1), "count")
                    templateFile = "图片/错误404.html"
                    ' A null or empty query result keeps the error template. Otherwise the type id
                    ' selects the article template at index 2.
                    If Not Fun.isNul(rs) Then
                        typeId = rs
                        templateFile = getTemplateArray(CInt(rs))(2)
                        currentTypeId = typeId
                    End If
                Else
                    templateFile = "图片/错误404.html"
                End If
            Case "" '首页
                templateFile = "图片/首页.html"
            Case Else
                ' Custom pages here are files named "self_<name>.html" placed directly in the
                ' template folder.
                If isTemplateName(rArr(0)) AndAlso Fun.isExistFile("/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & Fun.getConfig("templateFileFolder") & "/self_" & rArr(0) & ".html") Then
                    templateFile = "self_" & rArr(0) & ".html"
                Else
                    templateFile = "图片/错误404.html"
                End If
        End Select
        PhotoTemplatePath = templateFile
    End Function
    ''' <summary>
    ''' Reads Arr, which is the same array as rArr, with the action at Arr(1). The search type id
    ''' comes from Arr(4), not Arr(3).
    ''' </summary>
    Public Function ProductTemplatePath() As String
        Dim rs As Object
        Dim sql, templateFile, typeId As String
        Dim key As String
        Dim templateArr() As String
        templateFile = ""
        Select Case Arr(1)
            Case "search"
                key = Fun.replacestr(Fun.Unescape(Arr(2)), "*", "/")
                key = Replace(key, "'", "''")
                sql = "select top 1 {pre}id from {pre}Product where {pre}recycle=0 and ({pre}name like '%" & key & "%' or {pre}keyword like '%" & key & "%')"
                rs = conn.db(sql, "records1")
                templateFile = "商品/搜索错误404.html"
                templateFile = "商品/" & IIf(Arr(2) <> "", "搜索", "类型") & ".html"
                currentTypeId = IIf(Fun.isNul(Arr(4)), -444, Arr(4))
            Case "list"
                templateArr = getTemplateArray(CInt(Arr(2)))
                templateFile = templateArr(1)
                currentTypeId = templateArr(0)
                If templateArr(1) = "" Then
                    templateFile = "商品/错误404.html"
                End If
            Case "article"
                If Fun.isNum(Arr(2)) Then
                    ' Uses the reader mode of conn.db, and the error template is chosen when no
                    ' row can be read.
                    rs = conn.db("select top 1 {pre}type from {pre}Product where {pre}recycle=0 and  {pre}id=" & Arr(2), "")
                    If Not rs.read Then
                        templateFile = "商品/错误404.html"
                    Else
                        typeId = rs(0).ToString
                        templateArr = getTemplateArray(CInt(typeId))
                        templateFile = templateArr(2)
                        currentTypeId = typeId
                    End If
                Else
                    templateFile = "商品/错误404.html"
                End If
            Case ""
                templateFile = "商品/首页.html"
            Case Else
                If isTemplateName(Arr(0)) AndAlso Fun.isExistFile("/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & Fun.getConfig("templateFileFolder") & "/商品/自定义/" & Arr(0) & ".html") Then
                    templateFile = "商品/自定义/" & Arr(0) & ".html"
                Else
                    templateFile = "商品/错误404.html"
                End If
        End Select
        ProductTemplatePath = templateFile
    End Function
    '视频模板: list/<分类id>/<页>, article/<id>, play/<id>, 空为首页
    Public Function VideoTemplatePath() As String
        Dim rs As Object
        ' Starts as the error template, so an unknown action, a missing type row or an empty
        ' template column all keep it.
        Dim templateFile As String = "视频/错误404.html"
        Select Case rArr(0)
            Case "list"
                ' Val followed by CInt turns a non-numeric id into 0 instead of throwing.
                Dim templateArr() As String = getTemplateArray(CInt(Val(rArr(1))))
                If templateArr(1) <> "" Then templateFile = templateArr(1)
                currentTypeId = templateArr(0)
            Case "article"
                ' The id is passed as a query parameter bound to "?", and CLng(Val(...)) turns
                ' text into 0.
                rs = conn.db("select top 1 {pre}type from {pre}video where {pre}recycle=0 and {pre}id=?", "count", CLng(Val(rArr(1))))
                If Not Fun.isNul(rs) Then
                    Dim templateArr() As String = getTemplateArray(CInt(rs))
                    If templateArr(2) <> "" Then templateFile = templateArr(2)
                    currentTypeId = CStr(rs)
                End If
            Case "play"
                templateFile = "视频/播放.html"
            Case ""
                templateFile = "视频/首页.html"
        End Select
        Return templateFile
    End Function
    ''' <summary>
    ''' Joins the three columns with commas and splits them again. A comma inside any column value
    ''' would therefore produce more than three elements and shift the indexes callers rely on.
    ''' </summary>
    Public Function getTemplateArray(ByVal id As Integer) As String()
        Dim rs As Object
        Dim typeRow As String
        rs = conn.db("select top 1 {pre}upid,{pre}template,{pre}subtemplate from {pre}type where  {pre}id=" & id, "")
        If rs.read Then
            typeRow = rs(0).ToString & "," & rs(1).ToString & "," & rs(2).ToString
        Else
            ' A missing row gives three empty strings, so indexes 0 to 2 stay valid for callers.
            typeRow = ",,"
        End If
        getTemplateArray = typeRow.Split(","c)
    End Function
    ''' <summary>
    ''' Rejects a name if any segment between "/" or "\" is ".." after trimming. "a/../b" and " .. "
    ''' are refused, while "..a" passes.
    ''' </summary>
    Private Function isTemplateName(ByVal name As String) As Boolean
        If name Is Nothing Then Return False
        For Each part As String In name.Split("/"c, "\"c)
            If part.Trim() = ".." Then Return False
        Next
        Return True
    End Function
End Class
