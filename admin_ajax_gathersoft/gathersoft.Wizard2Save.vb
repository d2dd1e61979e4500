Imports System.Web

Partial Public Class gathersoft
    ''' <summary>
    ''' Turns the posted rule form into a dictionary and serialises it to JSON. It then deletes any
    ''' cached results for the rule and writes the JSON over the rule file.
    ''' </summary>
    Public Sub CollectWizard2Save(ByVal ESCDIR As String)
        HttpContext.Current.Response.AddHeader("Content-Type", "text/plain")
        ' The cache folder mirrors the items folder, so "items/video/" becomes "cache/video/".
        ESCACHEDIR = Replace(ESCDIR, "items/", "cache/")
        Dim flagFields() As String
        Dim cacheFile, filename As String
        Dim i As Integer
        Dim numFields() As String
        Dim p As Object = New Dictionary(Of String, Object)
        ' These flags are stored as Boolean true only when the form posts "1". Any other value,
        ' including a missing one, gives false.
        flagFields = Split("autocls,reverse,isspecialmlink,splay,isspecial,getpart", ",")
        ' Numeric settings go through Str2Num, so the JSON holds numbers rather than strings.
        numFields = Split("into,pageset,classid,istart,iend,step,picmode,keysmode,playgetsrc,getherday", ",")
        Dim filedir As String
        Dim textFields() As String = Split("pageurl2,pageurl3,listA,listB,mlinkA,mlinkB,mlinkRF,mlinkRR,nameA,nameB,picvar,plistA,plistB,plinkA,plinkB,playlinkA,playlinkB,linkRF,linkRR,msrcA,msrcB,partA,partB,ReplaceDesLink", ",")
        Dim customFields() As String
        Dim plainFields() As String = Split("itemname,siteurl,charset,playfrom,pageurl0,pageurl1", ",")
        Dim ruleJson As String
        ' Each custom field name adds a start and end marker pair. For example, "year" adds yearA
        ' and yearB, which are then saved like the built-in markers.
        customFields = Split(Collect.trimall(HttpContext.Current.Request.Form("fields")), ",")
        For i = 0 To UBound(customFields)
            Collect.Push(textFields, customFields(i) & "A")
            Collect.Push(textFields, customFields(i) & "B")
        Next
        For i = 0 To UBound(flagFields)
            p(flagFields(i)) = IIf(HttpContext.Current.Request.Form(flagFields(i)) = "1", True, False)
        Next
        For i = 0 To UBound(numFields)
            p(numFields(i)) = Fun.Str2Num(HttpContext.Current.Request.Form(numFields(i)))
        Next
        For i = 0 To UBound(textFields)
            ' Marker text is passed through DeCrlf before it is stored.
            p(textFields(i)) = Collect.DeCrlf(HttpContext.Current.Request.Form(textFields(i)))
        Next
        For i = 0 To UBound(plainFields)
            p(plainFields(i)) = Trim(HttpContext.Current.Request.Form(plainFields(i)))
        Next
        ' pageurl2 is saved again, trimmed before DeCrlf, which replaces the value stored by the
        ' text-field loop.
        p("pageurl2") = Collect.DeCrlf(Trim(HttpContext.Current.Request.Form("pageurl2")))
        ' A comma list of tags to remove is stored pipe-separated, so "a,b" becomes "a|b".
        p("removecode") = Replace(Collect.trimAll(HttpContext.Current.Request.Form("removecode")), ",", "|")
        ruleJson = New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(p)

        p = Nothing

        ' Template.Arr(1) carries the rule path with "*" standing for "/".
        filename = Fun.replaceStr(Template.Arr(1), "*", "/")
        filedir = ENGINEDIR + ESCDIR
        If Not conn.isExistFile(filename) Then
        End If

        ' The engine prefix is removed so the cache file path mirrors the rule's path relative to
        ' the items folder.
        filename = Fun.replaceStr(filename, ENGINEDIR + ESCDIR, "")
        'json相对路径
        cacheFile = ENGINEDIR + ESCACHEDIR + filename
        '如果主列表已采集过，也就是已存在了json文件，那么新的采集不管是否跟老的一至，只要是采集了，都把老的json文件清掉吧
        If conn.isExistFile(cacheFile + ".json") Then admin.delFile(cacheFile + ".json")
        '再把可能没有采集完的tmp文件清掉
        If conn.isExistFile(cacheFile + ".tmp") Then admin.delFile(cacheFile + ".tmp")
        '清楚缓存
        If Template.cacheStart = 1 Then conn.clearCache("json://" + ESCDIR + filename)
        ' The rule is written as UTF-8 only after old results and the cache entry are gone, so the
        ' next run starts from the new rule.
        Template.createTextFile(ruleJson, filedir + filename, "utf-8")
        admin.InsertLog(1, "采集→新闻采集列表→编辑→保存")
        Fun.alertMsg("保存成功", Fun.getRefer)
    End Sub

    ''' <summary>
    ''' Runs one step of the news rule in mode 2 and then reloads the same action URL after max(100,
    ''' 250) = 250 ms, so the run continues page by page.
    ''' </summary>
    Public Sub CollectNewsExecesFile()
        ESCDIR = "items/news/"
        ESCACHEDIR = "cache/news/"
        Dim ThisFile As String
        ThisFile = Fun.getForm("filename", "post")
        If ThisFile = "" Then ThisFile = Template.Arr(1)
        ThisFile = Replace(ThisFile, "*", "/")
        ThisFile = Fun.replaceStr(Fun.replaceStr(ThisFile, " ", ""), ENGINEDIR + ESCDIR, "")
        Fun.echo("<table class=""tb""><thead><tr class=""thead""><th>正在执行:" & admin.SkipLink(ThisFile) & "</th></tr></thead></table>")
        NewsCollect(getCurId(ThisFile), 2)
        Fun.echo("<script>setTimeout(function (){location='?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & ".html'},Math.max(1*100,250));</" & "script>")
    End Sub
    Public Sub CollectNewsDemo()
        ESCDIR = "items/news/"
        ESCACHEDIR = "cache/news/"
        Dim ThisFile As String
        ThisFile = Fun.getForm("filename", "post")
        If ThisFile = "" Then ThisFile = Template.Arr(1)
        ThisFile = Replace(ThisFile, "*", "/")
        Dim filenames() As String : filenames = Split(Fun.replaceStr(ThisFile, " ", ""), ",")
        Dim ip As Integer, itemNames As String
        If IsArray(filenames) Then
            For ip = 0 To UBound(filenames)
                ' Each posted path is replaced by the itemname read from its rule JSON.
                filenames(ip) = Collect.ParseJsonFile(filenames(ip))("itemname")
            Next
            itemNames = Join(filenames, ",")
        Else
            itemNames = ThisFile
        End If

        ' The engine prefix is stripped only after the loop, so ParseJsonFile receives the paths
        ' as posted.
        ThisFile = Fun.replaceStr(ThisFile, ENGINEDIR + ESCDIR, "")
        NewsCollect(ThisFile, 0)
    End Sub

End Class
