Imports System.IO
Imports System.Web

Partial Public Class make

    Private Template As Object
    Private Fun As Object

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

        Dim ArrNum As String = Template.Arr(5)
        Dim CustomArr() As String = Template.getFileList("../../template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/自定义/")
        Dim ArrLen As String = UBound(CustomArr)
        Dim CustomTypeDir, CustomPath As String
        For i = 0 To CInt(ArrLen)
            CustomTypeDir = Split(CustomArr(i), ",")(0)
            Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/自定义/" & CustomTypeDir)
            CustomPath = "/" & Template.sitePath & Fun.replacestr(CustomTypeDir, "_", "/")
            Template.createTextFile(Template.content, CustomPath, "")
            Fun.echo("自定义页(" & CustomPath & ")生成完毕。<a target='_blank' href='" & CustomPath & "'><font color=red>浏览自定义页</font></a><br/>")
        Next
        Fun.echo("自定义页已全部生成完毕。")
        If ArrNum = "site" Then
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
        If Not IsInsideFolder(CustomFolder & Template.Arr(1), CustomFolder) OrElse Not IsInsideFolder(CustomPath, "/" & Template.sitePath) Then
            Fun.echo("请选择自定义页模板")
            Exit Sub
        End If

        Template.parseIndex(CustomFolder & Template.Arr(1))
        Template.createTextFile(Template.Content, CustomPath, "")
        Fun.echo("自定义页(" & CustomPath & ")生成完毕。<a target='_blank' href='" & CustomPath & "'><font color=red>浏览自定义页</font></a>")

    End Sub

    Public Sub VideoMakeRadio()
        Dim ArrID As String = Template.Arr(1)
        Dim savePath As String = "/" & Template.sitePath & "video/article/" & ArrID & ".html"
        If Not IsInsideFolder(savePath, "/" & Template.sitePath & "video/article/") Then
            Exit Sub
        End If
        Template.requestArrey("article/" & ArrID)
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.VideoTemplatePath)
        Template.createTextFile(Template.content, savePath, "")
        Fun.echo("<a href='" & savePath & "' target=""_blank"">" & savePath & "</a>已生成。<br/>")

        VideoPlay(ArrID, "")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

End Class
