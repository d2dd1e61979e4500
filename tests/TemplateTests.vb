Imports Xunit

' The jobs of 006 template (DownloadPic aside), run through the site with a manager's cookies.
<Collection("site")>
Public Class TemplateTests
    ''' <summary>
    ''' The shared site fixture of the "site" collection.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' Prefixes "html" to the parts and resolves them under the default template through
    ''' Site.TemplateFile. For example, Html("old", "sub") names the html/old/sub folder.
    ''' </summary>
    Private Function Html(ByVal ParamArray parts() As String) As String
        Return Site.TemplateFile({"html"}.Concat(parts).ToArray())
    End Function

    ' The admin page names files from its own folder, one level above the handler.
    <Fact>
    Public Sub TemplateSaveWritesTemplateFilesOnly()
        ' The posted [/textarea] is written to the file as </textarea>.
        Assert.Equal(Site.Alert("操作成功"), Site.Request("template", "TemplateSave", "FileName", "../template/default/html/saved.html", "content", "<textarea>a[/textarea]"))
        Assert.Equal("<textarea>a</textarea>", File.ReadAllText(Html("saved.html")))
        ' A .vb extension is refused inside the template folder, and the file is not created.
        Assert.Equal(Site.Alert(" 操作被禁止 "), Site.Request("template", "TemplateSave", "FileName", "../template/default/html/saved.vb", "content", "x"))
        Assert.False(File.Exists(Html("saved.vb")))
        ' A name leading out of the template folder is refused, even with an .html extension.
        Assert.Equal(Site.Alert(" 操作被禁止 "), Site.Request("template", "TemplateSave", "FileName", "../outside.html", "content", "x"))
        Assert.False(File.Exists(Path.Combine(Site.Root, "outside.html")))
        ' Log rows whose description mentions saved.: 1 for the written .html and 0 for the
        ' refused .vb.
        Assert.Equal("1 0", Site.Column("Log", "cms_ResultTF", "cms_des like '%saved.%'"))
    End Sub

    <Fact>
    Public Sub TemplateDelDeletesAFileOrAWholeFolder()
        Directory.CreateDirectory(Html("old", "sub"))
        File.WriteAllText(Html("old", "sub", "a.html"), "a")
        File.WriteAllText(Html("del.css"), "c")
        File.WriteAllText(Html("keep.css"), "c")
        ' In TemplateDel paths, * stands for the path separator, so this names
        ' template/default/html/del.css one level up from the handler.
        Assert.Equal(Site.Alert(), Site.Request("template", "TemplateDel/..*template*default*html*del.css"))
        ' A trailing * names a folder, which is deleted with everything under it.
        Assert.Equal(Site.Alert(), Site.Request("template", "TemplateDel/..*template*default*html*old*"))
        ' A path that does not exist still answers the plain alert.
        Assert.Equal(Site.Alert(), Site.Request("template", "TemplateDel/..*template*default*html*gone*"))
        Assert.False(File.Exists(Html("del.css")))
        Assert.False(Directory.Exists(Html("old")))
        Assert.True(File.Exists(Html("keep.css")))
        File.WriteAllText(Path.Combine(Site.Root, "outside.css"), "c")
        ' A file outside the template folder is refused and kept.
        Assert.Equal(Site.Alert(" 操作被禁止 "), Site.Request("template", "TemplateDel/..*outside.css"))
        Assert.True(File.Exists(Path.Combine(Site.Root, "outside.css")))
        ' With the False argument, the job answers the no-permission text and keep.css survives.
        Assert.Equal("没有权限,请先登录!", Site.Request("template", "TemplateDel/..*template*default*html*keep.css", False))
        Assert.True(File.Exists(Html("keep.css")))
    End Sub

    <Fact>
    Public Sub SelfLabelJobsKeepNameDescriptionAndContent()
        ' Content is stored through the site's encodeHtml, so the expected value comes from that
        ' same helper.
        Dim encoded = New MainClass.MainClass_Fun().encodeHtml("<b>Hi</b>")
        Assert.Equal(Site.Alert("添加成功"), Site.Request("template", "SelfLabelAddSave", "pre_name", "hello", "pre_des", "greeting", "pre_content", "<b>Hi</b>"))
        Site.Request("template", "SelfLabelAddSave", "pre_name", "bye", "pre_des", "farewell", "pre_content", "x")
        ' A second add of hello is refused with a plain message that quotes the name.
        Assert.Equal(" 自定义标签名( hello )已存在,请更换自定义标签名 ", Site.Request("template", "SelfLabelAddSave", "pre_name", "hello", "pre_content", "y"))
        Assert.Equal("自定义标签名不能为空", Site.Request("template", "SelfLabelAddSave", "pre_name", "", "pre_content", "y"))
        Assert.Equal("hello|greeting|" & encoded, Site.Scalar("select cms_name||'|'||cms_des||'|'||cms_content from cms_selflabel where cms_name='hello'"))
        Dim bye = Site.Scalar("select cms_id from cms_selflabel where cms_name='bye'")
        ' SelfLabelSave/<id> edits name, description and content of that row.
        Assert.Equal(Site.Alert("修改成功"), Site.Request("template", "SelfLabelSave/" & bye, "pre_name", "bye2", "pre_des", "f2", "pre_content", "<i>B</i>"))
        ' An empty name is refused on edit as on add, and the row keeps bye2.
        Assert.Equal("自定义标签名不能为空", Site.Request("template", "SelfLabelSave/" & bye, "pre_name", "", "pre_content", "z"))
        Assert.Equal("bye2|f2|" & New MainClass.MainClass_Fun().encodeHtml("<i>B</i>"), Site.Scalar("select cms_name||'|'||cms_des||'|'||cms_content from cms_selflabel where cms_id=" & bye))
        Assert.Equal(Site.Alert(), Site.Request("template", "SelfLabelDel/" & bye))
        ' Of hello, bye and bye2, only hello is left after SelfLabelDel.
        Assert.Equal("hello", Site.Column("selflabel", "cms_name", "cms_name in ('hello','bye','bye2')"))
    End Sub
End Class
