Imports Xunit

' The jobs of 013 tool, run through the site with a manager's cookies.
<Collection("site")>
Public Class ToolTests
    ''' <summary>
    ''' The shared site fixture of the "site" collection.
    ''' </summary>
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' A path under the default template's config folder, where this tool's files live.
    ''' </summary>
    Private Function Config(ByVal name As String) As String
        Return Site.TemplateFile("config", name)
    End Function

    <Fact>
    Public Sub LogDelDeletesTheListedLogsOnly()
        Site.Execute("insert into cms_Log(cms_id,cms_name) values (901,'a'),(902,'b'),(903,'c')")
        ' The id list travels in the path, and a space after the comma is accepted.
        Assert.Equal("True", Site.Request("tool", "LogDel/901, 902"))
        ' A list holding a non-number still answers True, but the check below shows 903 kept.
        Assert.Equal("True", Site.Request("tool", "LogDel/903,x"))
        Assert.Equal("903", Site.Column("Log", "cms_id", "cms_id between 901 and 903"))
    End Sub

    <Fact>
    Public Sub TaskDoSaveAddsAndEditsATaskAndTaskAllDelDeletesTheList()
        ' Add and edit answer the same alert, so it is built once.
        Dim saved = Site.Alert("恭喜,定时任务添加成功!")
        Assert.Equal(saved, Site.Request("tool", "TaskDoSave", "TaskName", "Nightly", "TaskURL", "http://x/make", "starttype", "1", "week", "3", "time", "02:00", "Isenable", "1", "limitnum", "5", "Remark", "it's"))
        ' The new task has the largest id.
        Dim id = Site.Scalar("select max(cms_id) from cms_Task")
        ' The apostrophe in the remark is stored as posted.
        Assert.Equal("Nightly|http://x/make|1|3|02:00|1|5|it's", Site.Scalar("select cms_TaskName||'|'||cms_TaskURL||'|'||cms_starttype||'|'||cms_week||'|'||cms_time||'|'||cms_Isenable||'|'||cms_limitnum||'|'||cms_Remark from cms_Task where cms_id=" & id))
        ' Editing with only a name and a non-numeric starttype leaves starttype as 0, per the next
        ' check.
        Assert.Equal(saved, Site.Request("tool", "TaskDoSave/" & id & "/edit", "TaskName", "Weekly", "starttype", "x"))
        Assert.Equal("Weekly|0", Site.Scalar("select cms_TaskName||'|'||cms_starttype from cms_Task where cms_id=" & id))
        Site.Execute("insert into cms_Task(cms_id) values (961),(962)")
        ' The alert carries an empty message. Of the three ids, only 962 is left.
        Assert.Equal(Site.Alert(""), Site.Request("tool", "TaskAllDel", "pre_id", id & ", 961"))
        Assert.Equal("962", Site.Column("Task", "cms_id", "cms_id in (" & id & ",961,962)"))
    End Sub

    ' A backup gets the time as its name (a copy of it stands for a second one); restore copies one back over the database file, delall deletes them.
    <Fact>
    Public Sub BakUpRestoreAndDelallWorkOnTheDatabaseFile()
        Dim folder = Config("databasebak")
        Site.Execute("insert into cms_info(cms_id) values (971)")
        ' BakUp names the backup from the current time plus _bak.asp. Single fails unless exactly
        ' one exists.
        Assert.Equal(Site.Alert("备份成功!"), Site.Request("tool", "BakUp"))
        ' The copy stands for an older backup. It was taken after the insert of 971, so it holds
        ' that row too.
        File.Copy(Directory.GetFiles(folder, "*_bak.asp").Single(), Path.Combine(folder, "20000101000000_bak.asp"))
        ' An ordinal sort puts the 20000101 copy first. Each name becomes a *-separated path from
        ' the handler's folder, as in TemplateDel.
        Dim backups = Directory.GetFiles(folder, "*_bak.asp").OrderBy(Function(f) f).Select(Function(f) "..*..*template*default*config*databasebak*" & Path.GetFileName(f)).ToArray()
        Site.Execute("delete from cms_info where cms_id=971")
        ' Restoring the copy brings back 971, which was deleted after the backups were made.
        Assert.Equal(Site.Alert("恢复成功!"), Site.Request("tool", "restore/" & backups(0)))
        Assert.Equal("971", Site.Column("info", "cms_id", "cms_id=971"))
        ' delall takes the comma-joined list and must leave the folder empty.
        Assert.Equal(Site.Alert("删除完毕"), Site.Request("tool", "delall", "pre_id", String.Join(",", backups)))
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub CompressRewritesTheDatabaseFileCompacted()
        Dim db = Path.Combine(Site.Root, "data", "site.db")
        ' The recursive query inserts 30001 rows, 10000 to 40000, and the next line deletes them.
        ' That leaves free pages, so compacting must shrink the file.
        Site.Execute("with recursive n(x) as (select 10000 union all select x+1 from n where x<40000) insert into cms_info(cms_id) select x from n")
        Site.Execute("delete from cms_info where cms_id>=10000")
        Dim before = New FileInfo(db).Length
        Assert.Equal(Site.Alert("恭喜您！压缩成功！"), Site.Request("tool", "compress"))
        Assert.True(New FileInfo(db).Length < before)
        Assert.Equal(1L, Site.Scalar("select count(*) from cms_manager"))
        ' After compacting, no datas_compress.asp is left in the template folder.
        Assert.False(File.Exists(Path.Combine(Site.Root, "template", "datas_compress.asp")))
    End Sub

    <Fact>
    Public Sub ExecuteResultShowsASelectAsATableAndRunsOtherStatements()
        Site.Execute("insert into cms_Task(cms_id,cms_TaskName) values (981,'two words')")
        ' {pre} in the posted SQL is replaced by the cms_ prefix. A select comes back as a table
        ' whose header cells hold the column name after a space, with spaces in values turned into
        ' &nbsp;.
        Assert.Equal("<table class=""tb""><tr class=""thead""><td nowrap class=forumrow> cms_TaskName</td></tr><tr><td nowrap class=forumrow>two&nbsp;words</td></tr></table>",
                     Site.Request("tool", "ExecuteResult", "sql", "select {pre}TaskName from {pre}Task where {pre}id=981"))
        ' A statement that is not a select runs and answers a one-row table with the success text.
        Assert.Equal("<table class=""tb""><tr>操作成功</tr></table>", Site.Request("tool", "ExecuteResult", "sql", "update {pre}Task set {pre}Remark='done' where {pre}id=981"))
        Assert.Equal("done", Site.Scalar("select cms_Remark from cms_Task where cms_id=981"))
    End Sub

    <Fact>
    Public Sub BatchReplaceReplacesInTheMatchingRows()
        Site.Execute("insert into cms_topic(cms_id,cms_des) values (991,'old and old'),(992,'none'),(993,'an old one')")
        ' Only rows containing the search text are changed and reported, one line each before the
        ' alert: 991 and 993, but not 992.
        Assert.Equal("ID为991的数据替换成功<br/>ID为993的数据替换成功<br/>" & Site.Alert("替换成功！"), Site.Request("tool", "BatchReplace/{pre}topic", "pre_field", "cms_des", "pre_str1", "old", "pre_str2", "new"))
        ' group_concat over an ordered subquery gives the three descriptions in id order.
        Assert.Equal("new and new|none|an new one", Site.Scalar("select group_concat(cms_des,'|') from (select cms_des from cms_topic where cms_id>990 order by cms_id)"))
    End Sub

    <Fact>
    Public Sub InfoDelDeletesOneIdOrAPostedList()
        Site.Execute("insert into cms_info(cms_id) values (1001),(1002),(1003),(1004)")
        Assert.Equal(Site.Alert(""), Site.Request("tool", "InfoDel/1001"))
        ' A posted list with a space deletes both of its ids.
        Assert.Equal(Site.Alert(""), Site.Request("tool", "InfoDel", "pre_id", "1002, 1003"))
        ' "1004;x" is not a plain id list, and 1004 survives.
        Site.Request("tool", "InfoDel", "pre_id", "1004;x")
        Assert.Equal("1004", Site.Column("info", "cms_id", "cms_id between 1001 and 1004"))
    End Sub

    ' SaveRepWord keeps the usable "old=new" lines and starts doReplace over the id range, which pages on to its end.
    <Fact>
    Public Sub SaveRepWordWritesTheListAndDoReplaceAppliesItToTheIdRange()
        Site.Execute("insert into cms_video(cms_id,cms_name,cms_des) values (1101,'a','red cat'),(1102,'b','red dog'),(1103,'c','red fox')")
        ' Of the five lines, "=x" has no old text, "cat=cat" replaces a word with itself and "no
        ' pair" has no =, so only two are kept. The answer redirects to doReplace with 0, 1, the
        ' range 1101 to 1102, and 0.
        Assert.Equal("<script>location.href='?doReplace/0/1/1101/1102/0.html';</script>",
                     Site.Request("tool", "SaveRepWord", "txt", "red=blue" & vbCrLf & "=x" & vbCrLf & "cat=cat" & vbCrLf & "no pair" & vbCrLf & "dog=wolf", "iStart", "1101", "iEnd", "1102"))
        ' The kept lines are joined with CRLF in repword.txt.
        Assert.Equal("red=blue" & vbCrLf & "dog=wolf", File.ReadAllText(Config("repword.txt")))
        ' The first page applies the list within 1101 to 1102. 1103 lies outside the range and
        ' keeps red.
        Dim page = Site.Request("tool", "doReplace/0/1/1101/1102/0.html")
        ' Each report line holds the id, a tab and the row's name.
        Assert.Contains("成功替换 ID:1102" & vbTab & "b", page)
        ' The page redirects to the next step with the counters advanced to 1, 2 and 2.
        Assert.Contains("location.href='?doReplace/1/2/1101/1102/2.html'", page)
        ' 1101 gets red→blue, 1102 gets both red→blue and dog→wolf.
        Assert.Equal("blue cat|blue wolf|red fox", Site.Scalar("select group_concat(cms_des,'|') from (select cms_des from cms_video where cms_id>1100 order by cms_id)"))
        ' The follow-up page finds nothing left in the range and answers the completion text.
        Assert.Equal("操作完成", Site.Request("tool", "doReplace/1/2/1101/1102/2.html"))
    End Sub

    <Fact>
    Public Sub DoRandomsetSetsRandomHitsAndDiggsWithinTheIdRange()
        Site.Execute("insert into cms_photo(cms_id,cms_name,cms_hit) values (1201,'a',0),(1202,'b',0),(1203,'c',999)")
        ' The path names the field hit, page 1, the photo table, ids 1201 to 1202, 2, the bound 50
        ' and two zeros. The page redirects on with the page set to 2.
        Dim page = Site.Request("tool", "doRandomset/hit/1/photo/1201/1202/2/50/0/0.html")
        Assert.Contains("成功更新 ID:1202" & vbTab & "<font color=red>b</font>", page)
        Assert.Contains("location.href='?doRandomset/hit/2/photo/1201/1202/2/50/2/1.html'", page)
        ' AND binds tighter than OR, so this counts in-range rows with hit 50 or more, plus 1203
        ' if changed. 0 means every in-range hit stayed under 50 and 1203 kept 999.
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_photo where cms_id in (1201,1202) and cms_hit>=50 or cms_id=1203 and cms_hit<>999"))
        ' Diggs over 1201 to 1203 with a bound of 1000. No row may end with more diggs than hits.
        Site.Request("tool", "doRandomset/digg/1/photo/1201/1203/2/1000/0/0.html")
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_photo where cms_id>1200 and cms_digg>cms_hit"))
        Assert.Equal("操作完成", Site.Request("tool", "doRandomset/hit/2/photo/1201/1202/2/50/2/1.html"))
    End Sub

    <Fact>
    Public Sub KillJapanEncodesKanaInVideoRows()
        Site.Execute("insert into cms_video(cms_id,cms_name,cms_actor,cms_keyword) values (1301,'トトロ','宫崎骏','アニメ')")
        ' Katakana in name and keyword become decimal character references, while the Chinese
        ' actor name is left alone. Each changed row is reported as id----name----actor<br/>.
        Assert.Contains("1301----&#12488;&#12488;&#12525;----宫崎骏<br/>", Site.Request("tool", "killJapan"))
        Assert.Equal("&#12488;&#12488;&#12525;|宫崎骏|&#12450;&#12491;&#12513;", Site.Scalar("select cms_name||'|'||cms_actor||'|'||cms_keyword from cms_video where cms_id=1301"))
    End Sub

    <Fact>
    Public Sub CheckMMListsFilesOfTheExtensionsAndFlagsDottedFolders()
        Dim root = Path.Combine(Site.Root, "scan")
        ' x.asp is created as a folder, with e.jpg placed inside it.
        Directory.CreateDirectory(Path.Combine(root, "sub", "x.asp"))
        For Each f In {"a.asp", "b.jpg", "c.cer", "sub/d.ASP", "sub/x.asp/e.jpg"}
            File.WriteAllText(Path.Combine(root, f), "")
        Next
        Dim page = Site.Request("tool", "CheckMM", "path", "scan")
        ' .asp files in any case and .cer files are listed, each line ending a script. The .jpg is
        ' not listed.
        For Each f In {"scan/a.asp", "scan/c.cer", "scan/sub/d.ASP"}
            Assert.Contains(f & "';</script>", page)
        Next
        Assert.DoesNotContain("b.jpg", page)
        ' The counts are 3 folders (scan, sub, sub/x.asp), 3 files and 1 suspect point: the folder
        ' whose name ends in .asp.
        Assert.Contains("一共检查文件夹<font color=""#FF0000"">3</font>个，文件<font color=""#FF0000"">3</font>个，发现可疑点<font color=""#FF0000"">1</font>个", page)
        Assert.Contains("<table><tr><td>scan/sub/x.asp</td><td>不合法的文件夹名称</td>", page)
        Assert.Equal("请输入要检测的路径!", Site.Request("tool", "CheckMM", "path", ""))
    End Sub

    ' The segments are items of textsegment.xml, numbered from 1 in the requests.
    <Fact>
    Public Sub SaveTextSegmentAddsAndEditsAndDelTextSegmentDeletes()
        ' Starts textsegment.xml with an empty root, so numbering begins at 1.
        File.WriteAllText(Config("textsegment.xml"), "<?xml version=""1.0"" encoding=""utf-8"" ?><root></root>")
        ' Id 0, like no id at all on the next line, appends a new item.
        Assert.Equal(Site.Alert(""), Site.Request("tool", "SaveTextSegment/0", "newtxt", "第一段"))
        Site.Request("tool", "SaveTextSegment", "newtxt", "second")
        ' Id 1 replaces the first item's text. Id 3 is past the two items and is refused.
        Site.Request("tool", "SaveTextSegment/1", "newtxt", "一 edited")
        Assert.Equal("修改失败,无效ID", Site.Request("tool", "SaveTextSegment/3", "newtxt", "x"))
        Assert.Equal("请输入内容", Site.Request("tool", "SaveTextSegment/1", "newtxt", ""))
        ' The file is reloaded on each call, so every check sees what the jobs last wrote.
        Dim items = Function()
                        Dim x As New XmlDocument
                        x.Load(Config("textsegment.xml"))
                        Return String.Join("|", From n In x.SelectNodes("/root/item").Cast(Of XmlNode)() Select n.InnerText)
                    End Function
        Assert.Equal("一 edited|second", items())
        Assert.Equal(Site.Alert("删除成功"), Site.Request("tool", "DelTextSegment/1"))
        ' Deleting id 5, past the end, leaves the list as it was.
        Site.Request("tool", "DelTextSegment/5")
        Assert.Equal("second", items())
    End Sub

    ' Step2 lists the source file's columns in the import page; Step3 imports each row's title into the chosen model's table, and says so when the source or its table does not open.
    <Fact>
    Public Sub Step2ListsTheSourceColumnsAndStep3ImportsTheTitles()
        ' A SQLite file under the site's data folder. The form reaches it by a Jet provider string
        ' and a site-rooted path.
        Dim source = Path.Combine(Site.Root, "data", "source.mdb")
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & source)
            c.Open()
            ' Four rows, two of them meant to fail: a NULL headline and one holding markup.
            Call New Mono.Data.Sqlite.SqliteCommand("create table articles(id integer primary key, headline text); insert into articles(headline) values ('First story'),(NULL),('Bad <b>'),('Second story')", c).ExecuteNonQuery()
        End Using
        Dim form = {"ChannelID", "5", "datasourcetype", "acc", "datasourcestr", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/data/source.mdb"}
        ' Step2 lists the source table's columns as options of the Title select, after a
        ' placeholder with value 0.
        Assert.Contains("<select name=""Title""><option value=""0"">请选择</option><option value='id'>id</option><option value='headline'>headline</option></select>", Site.Request("tool", "Step2", form))
        ' Channel 5 imports into cms_photo, as the check two lines down reads.
        Dim page = Site.Request("tool", "Step3", form.Concat({"Title", "headline", "TableName", "articles"}).ToArray())
        ' Of 4 rows, 2 are imported and 2 are counted as errors.
        Assert.Contains("恭喜！总<font color=red>4</font>条，成功导入 <font color=red>2</font> 条数据！出错 <font color=blue>2</font> 条", page)
        Assert.Equal("First story|Second story", Site.Scalar("select group_concat(cms_name,'|') from (select cms_name from cms_photo where cms_name like '% story' order by cms_id)"))
        ' Choosing the placeholder 0 as the title column is refused.
        Assert.Equal("名称选项必须选择!", Site.Request("tool", "Step3", form.Concat({"Title", "0"}).ToArray()))
        ' A table name not in the source is refused with its own message.
        Assert.Equal("数据表打开失败,请检查数据表名!", Site.Request("tool", "Step3", form.Concat({"Title", "headline", "TableName", "none"}).ToArray()))
        Assert.Equal("数据源连接失败,请检查数据库连接!", Site.Request("tool", "Step3", "ChannelID", "5", "datasourcetype", "acc", "datasourcestr", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/none/x.mdb", "Title", "headline", "TableName", "articles"))
        Assert.Equal("请选择要导入的模型!", Site.Request("tool", "Step2", "ChannelID", ""))
        ' A bare file name in place of a connection string is refused as missing.
        Assert.Equal("请输入连接字符串!", Site.Request("tool", "Step2", "ChannelID", "1", "datasourcetype", "acc", "datasourcestr", "source.mdb"))
        Assert.Equal("数据源连接失败,请检查数据库连接!", Site.Request("tool", "Step2", "ChannelID", "1", "datasourcetype", "acc", "datasourcestr", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=/none/x.mdb"))
    End Sub
End Class
