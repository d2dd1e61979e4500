' Generates static HTML category list pages for help and topic sections. The two batch methods
' each render one category per request: the index comes from Template.Arr(2), the page goes under
' help/list or topic/list, and makeNextChannel is given a URL with the next index so the run
' continues. When stype is "site", the finished batch chains to the next stage. MakeTopic renders
' one topic page for the category in Template.Arr(1).
Partial Public Class make

    Sub MakeHelpAllChannel()
        Dim Arr = Split(Template.getTypeIds("0", 6), ","), MaxId As Integer = UBound(Arr), id As String = Template.Arr(2), stype As String = Template.Arr(5)
        ' stype is held in a local, so the follow-up URLs still carry it after this shared slot is
        ' cleared.
        Template.Arr(5) = ""
        If Fun.isNul(id) Then id = 1
        ' UBound gives the last index, so id equal to MaxId is still built; only an id past it
        ' ends the run. An empty id starts at 1, past the root "0" that heads the list.
        If CLng(id) > MaxId Then
            Fun.echo("已完成")
            If stype = "site" Then makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>", 0, "?MakeAllCustomList/////" & stype & ".html")
            Exit Sub
        End If
        Dim classid As String, filePath As String
        ' The string id is converted implicitly to an array index.
        classid = Arr(id)
        Template.requestArrey("list/" & classid)
        Dim tPath As String = BrandTemplatePath("帮助/")
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & tPath)
        filePath = "/" & Template.sitePath & "help/list/" & classid & ".html"
        Template.createTextFile(Template.Content, filePath, "")
        Fun.echo("已生成：<a href='" & filePath & "' target=""_blank"">" & filePath & "</a><br/>")
        ' The string id plus 1 is a numeric addition. For example, id "3" yields
        ' ".../4///site.html", with a 1000 ms pause before the next request.
        makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>暂停1秒后继续生成", 1000, "?MakeHelpAllChannel/" & Template.Arr(1) & "/" & id + 1 & "///" & stype & ".html")
    End Sub
    Sub MakeTopicAllChannel()
        Dim Arr = Split(Template.getTypeIds("0", 7), ","), MaxId As String = UBound(Arr), id As String = Template.Arr(2), stype As String = Template.Arr(5), ArrPath As String = Template.Arr(1)
        If Fun.isNul(id) Then id = 1
        If CLng(id) > CLng(MaxId) Then
            Fun.echo("已完成")
            If stype = "site" Then makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>", 0, "?MakeHelpIndex/////" & stype & ".html")
            Exit Sub
        End If
        Dim classid As String, filePath As String
        classid = Arr(id)
        Template.requestArrey("list/" & classid)
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.BrandTemplatePath("专题/"))
        filePath = "/" & Template.sitePath & "topic/list/" & classid & ".html"
        Template.createTextFile(Template.content, filePath, "") '生成分类页
        ' Template.Arr(1) is restored from its value on entry, so the next URL carries the
        ' original path segment even if the parsing changed it.
        Template.Arr(1) = ArrPath
        Fun.echo("已生成：<a href='" & filePath & "' target=""_blank"">" & filePath & "</a><br/>")
        makeNextChannel("<br/>" & Fun.getRunTime() & "<br/>", 0, "?MakeTopicAllChannel/" & Template.Arr(1) & "/" & id + 1 & "///" & stype & ".html")
    End Sub
    Sub MakeTopic()
        Dim classid As String = Template.Arr(1), filePath As String
        If Fun.isNul(classid) Then
            Fun.echo("请选择分类")
            Exit Sub
        End If
        ' Rejects any classid containing a directory part. For example, "a/b" gives "b", so it
        ' fails the check and cannot write outside topic/list.
        If System.IO.Path.GetFileName(classid) <> classid Then
            Fun.echo("请选择分类")
            Exit Sub
        End If
        ' No requestArrey call is made here; only the page kind is set before parsing.
        Template.Arr(0) = "list"
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.BrandTemplatePath("专题/"))
        filePath = "/" & Template.sitePath & "topic/list/" & classid & ".html"
        Template.createTextFile(Template.content, filePath, "")
        Fun.echo("专题页(" & filePath & ")生成完毕 <a target='_blank' href='" & filePath & "'><font color=red>浏览专题页</font></a><br/>")
    End Sub

 End Class
