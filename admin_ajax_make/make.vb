Imports System.IO
Imports System.Web

Partial Public Class make

    ''' <summary>
    ''' Template holds the state shared by every step: Arr (the request path segments), Content, and
    ''' the template and site paths. Each render sets Arr, parses into Content, then writes Content.
    ''' </summary>
    Public Template As Object = New MainClass.MainClass_Template()
    Private Fun As Object = New MainClass.MainClass_Fun()
    Private MG As Object = New MainClass_Global.MainClass_Global()

    ''' <summary>
    ''' The permission check runs before any dispatch. An Arr(0) value not listed below does
    ''' nothing.
    ''' </summary>
    Sub init()
        MG.checkPower()
        Select Case Template.Arr(0).ToString
            ' All index actions share MakeIndex, which gets the action name.
            Case "MakeIndex", "MakeVideoIndex", "MakeNewsIndex", "MakePhotoIndex", "MakeProductIndex", "MakeTopicIndex", "MakeHelpIndex", "MakeClubIndex"
                Call MakeIndex(Template.Arr(0))
            Case "MakeNewsAllChannel" : Call MakeNewsAllChannel()
            Case "MakePhotoAllChannel" : Call MakePhotoAllChannel()
            Case "MakeProductAllChannel" : Call MakeProductAllChannel()
            Case "MakeVideoAllChannel" : Call MakeVideoAllChannel()
            Case "MakeNewsAllArticle" : Call MakeNewsAllArticle()
            Case "MakePhotoAllArticle" : Call MakePhotoAllArticle()
            Case "MakeProductAllArticle" : Call MakeProductAllArticle()
            Case "MakeVideoAllArticle" : Call MakeVideoAllArticle()
            Case "MakeNewsDaysView" : Call MakeNewsDaysView()
            Case "MakePhotoDaysView" : Call MakePhotoDaysView()
            Case "MakeProductDaysView" : Call MakeProductDaysView()
            Case "MakeVideoDaysView" : Call MakeVideoDaysView()
            Case "VideoMakeRadio" : Call VideoMakeRadio()
            Case "VideoMakeSelected" : Call VideoMakeSelected()
            Case "MakeHelp" : Call MakeHelp()
            Case "MakeHelpAllChannel" : Call MakeHelpAllChannel()
            Case "MakeTopic" : Call MakeTopic()
            Case "MakeTopicAllChannel" : Call MakeTopicAllChannel()
            Case "MakeAllCustomList" : Call MakeAllCustomList()
            Case "MakeGetCustomList" : Call MakeGetCustomList()
            Case "MakeGoogle" : Call MakeGoogle()
        End Select
    End Sub

    ''' <summary>
    ''' Maps both paths to physical paths and normalises ".." segments through GetFullPath. A
    ''' separator is appended so that "/a/bc" does not count as inside "/a/b". The comparison
    ''' ignores case, and any exception gives False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal virtualPath As String, ByVal virtualBase As String) As Boolean
        Try
            Dim server As HttpServerUtility = HttpContext.Current.Server
            Dim root As String = Path.GetFullPath(server.MapPath(virtualBase))
            Dim target As String = Path.GetFullPath(server.MapPath(virtualPath))
            If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
            Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub MakeAllCustomList()

        Dim makeType As String = Template.Arr(5)
        ' Each entry is split on commas, and only its first field is used as the template file
        ' name.
        Dim CustomArr() As String = MG.getFileList("../../template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/自定义/")
        Dim ArrLen As String = UBound(CustomArr)
        Dim CustomTypeDir, CustomPath As String
        For i = 0 To CInt(ArrLen)
            '文件夹为空时列表只有一个空项
            If InStr(CustomArr(i), ",") = 0 Then Exit For
            CustomTypeDir = Split(CustomArr(i), ",")(0)
            Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/自定义/" & CustomTypeDir)
            ' Underscores in the template name become folders. For example, "about_index.html"
            ' becomes /<sitePath>about/index.html.
            CustomPath = "/" & Template.sitePath & Fun.replacestr(CustomTypeDir, "_", "/")
            Template.createTextFile(Template.content, CustomPath, "")
            Fun.echo("自定义页(" & CustomPath & ")生成完毕。<a target='_blank' href='" & CustomPath & "'><font color=red>浏览自定义页</font></a><br/>")
        Next
        Fun.echo("自定义页已全部生成完毕。")
        If makeType = "site" Then
            ' In site mode, the automatic-generation options page is loaded and echoed after the
            ' custom pages.
            Template.load("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/模板/模板/生成选项_自动生成.html")
            Fun.echo(Template.content)
        End If
    End Sub


    Public Sub MakeGetCustomList()

        If Template.Arr(1) = "" Then
            Fun.echo("请选择自定义页模板")
            Exit Sub
        End If

        Dim CustomFolder As String = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/自定义/"
        Dim CustomPath As String = "/" & Template.sitePath & Fun.replacestr(Template.Arr(1), "_", "/")
        ' The template must lie inside the custom folder and the output inside sitePath. Failing
        ' either check gives the same message and writes nothing.
        If Not IsInsideFolder(CustomFolder & Template.Arr(1), CustomFolder) OrElse Not IsInsideFolder(CustomPath, "/" & Template.sitePath) Then
            Fun.echo("请选择自定义页模板")
            Exit Sub
        End If

        Template.parseIndex(CustomFolder & Template.Arr(1))
        Template.createTextFile(Template.Content, CustomPath, "")
        Fun.echo("自定义页(" & CustomPath & ")生成完毕。<a target='_blank' href='" & CustomPath & "'><font color=red>浏览自定义页</font></a>")

    End Sub

    ''' <summary>
    ''' Regenerates a single video's pages, then alerts back to the referring page.
    ''' </summary>
    Public Sub VideoMakeRadio()
        Call VideoArticle(Template.Arr(1))
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    '视频内容页 video/article/<id>.html 及其播放页
    Sub VideoArticle(ByVal ArrID As String)
        Dim savePath As String = "/" & Template.sitePath & "video/article/" & ArrID & ".html"
        ' An id that resolves outside video/article exits without output and without a play page.
        If Not IsInsideFolder(savePath, "/" & Template.sitePath & "video/article/") Then
            Exit Sub
        End If
        Template.requestArrey("article/" & ArrID)
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.VideoTemplatePath)
        Template.createTextFile(Template.content, savePath, "")
        Fun.echo("<a href='" & savePath & "' target=""_blank"">" & savePath & "</a>已生成。<br/>")

        ' With an empty x, the play page goes to /<sitePath>video/play/<id><fileSuffix>.
        VideoPlay(ArrID, "")
    End Sub

    '播放页 video/play/<id><x><fileSuffix>, 用 视频/播放.html
    Sub VideoPlay(ByVal id As String, ByVal x As String)
        Dim playPath As String = "/" & Template.sitePath & "video/play/" & id & x & Template.fileSuffix
        ' The play route "play/<id>" makes the same video template render the player view.
        Template.requestArrey("play/" & id)
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.VideoTemplatePath)
        Template.createTextFile(Template.Content, playPath, "")
        Fun.echo("<a href='" & playPath & "' target=""_blank"">" & playPath & "</a>已生成。<br/>")
    End Sub

End Class
