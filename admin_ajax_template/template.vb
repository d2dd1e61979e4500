Imports System.Web

''' <summary>
''' The constructor runs the permission check and then the action named by the first request
''' segment, so creating the object is what handles the request.
''' </summary>
Public Class template
    Dim TemplateObj, Fun, conn, admin, adminFun
    Public Sub New() '类初始化
        TemplateObj = New MainClass.MainClass_Template
        Fun = New MainClass.MainClass_Fun
        conn = New MainClass.MainClass_DB
        admin = New admin_fun.admin_Global
        adminFun = New MainClass_Global.MainClass_Global
        init()
    End Sub
    Sub init()
        Call adminFun.checkPower()
        Select Case CStr(TemplateObj.Arr(0))
            Case "TemplateSave" : TemplateSave()
            Case "TemplateDel" : TemplateDel()
            Case "SelfLabelAddSave" : SelfLabelAddSave()
            Case "SelfLabelSave" : SelfLabelSave()
            Case "SelfLabelDel" : SelfLabelDel()
            Case "DownloadPic" : DownloadPic()
        End Select '控制器
    End Sub
    ''' <summary>
    ''' The posted HTML is cut into pieces between the picA and picB markers, and each piece
    ''' containing the condition text is treated as an image URL. With segment "code" the URLs in
    ''' the HTML are rewritten and the HTML is echoed back; otherwise each image is downloaded into
    ''' the template's images folder.
    ''' </summary>
    Sub DownloadPic()
        HttpContext.Current.Response.CacheControl = "no-cache"
        ' A large script timeout lets many downloads finish in one request.
        HttpContext.Current.Server.ScriptTimeout = 99999
        Dim pre_Code, PicEnd, PicArrInUrl, PicStart, DownLoadUrl, DownLoadUrl_New As String
        Dim i As Integer
        Dim PostCode_Ar As String()
        pre_Code = Fun.getForm("pre_Code", "post")
        PicStart = Fun.getForm("picA", "post")
        PicEnd = Fun.getForm("picB", "post")
        PicArrInUrl = Fun.getForm("condition", "post")
        DownLoadUrl = Fun.getForm("DownloadURL", "post")
        DownLoadUrl_New = Fun.getForm("ReplaceURL", "post")

        PostCode_Ar = New admin_fun.admin_Collect().StrSplits(pre_Code, PicStart, PicEnd)

        For i = 0 To UBound(PostCode_Ar)
            If InStr(PostCode_Ar(i), PicArrInUrl) Then
                Dim URL_strLen, NewDownLoadUrl, picLength, saveCode, picContent As String
                URL_strLen = InStr(PostCode_Ar(i), "?")
                If URL_strLen Then
                    PostCode_Ar(i) = Left(PostCode_Ar(i), URL_strLen - 1)
                End If
                PostCode_Ar(i) = Replace(PostCode_Ar(i), Chr(34), "")
                PostCode_Ar(i) = Replace(PostCode_Ar(i), "'", "")
                NewDownLoadUrl = DownLoadUrl & Mid(PostCode_Ar(i), InStr(Mid(PostCode_Ar(i), 8), "/") + 8)

                If TemplateObj.Arr(1) = "code" Then
                    pre_Code = Replace(pre_Code, PostCode_Ar(i), DownLoadUrl_New & NewDownLoadUrl)
                Else
                    ' In download mode the local target lies under /sitePath/template/<default
                    ' template>/images/, followed by the path built above.
                    NewDownLoadUrl = "/" & TemplateObj.sitePath & "template/" & TemplateObj.defaultTemplate & "/images/" & NewDownLoadUrl
                    conn.echo("<a target='_blank' href='" & PostCode_Ar(i) & "'>链接</a>：<a target='_blank 'href='" & NewDownLoadUrl & "'>" & NewDownLoadUrl & "</a>")
                    picContent = conn.getRemoteContent(PostCode_Ar(i), "body")
                    picLength = Len(picContent)
                    ' An empty body only reports the image as invalid and the loop goes on, while
                    ' a failed save stops the whole request.
                    If picLength = 0 Then
                        conn.echo("<br/>链接为：<a target='_blank' href='" & PostCode_Ar(i) & "'>" & PostCode_Ar(i) & "</a> 的图片地址无效<br/>")
                    Else

                        saveCode = conn.createStreamFile(picContent, NewDownLoadUrl)
                        If Not CBool(saveCode) Then
                            conn.die("保存图片错误!")
                        Else
                            ' Size is the content length divided by 1024, so 2048 gives 2.00 KB.
                            conn.echo("图片下载成功,大小为<font color=red>" & FormatNumber(picLength / 1024, 2) & "</font>KB<br/>")
                        End If
                    End If

                End If

            End If
        Next
        If TemplateObj.Arr(1) = "code" Then
            conn.echo(pre_Code)
        Else
            conn.echo("下载完成")
        End If
    End Sub
    Sub SelfLabelSave()
        Dim id, pre_content, pre_des, pre_name, sql As String
        id = TemplateObj.Arr(1)
        pre_name = Fun.getForm("pre_name", "post")
        pre_des = Fun.getForm("pre_des", "post")
        pre_content = Fun.getForm("pre_content", "post")

        ' Content is stored HTML-encoded, and single quotes in every text value are doubled for
        ' the SQL literal.
        pre_content = Fun.encodeHtml(pre_content)
        If Fun.isNul(pre_name) Then Fun.die("自定义标签名不能为空")

        ' The id goes through Val and CLng, so a non-numeric segment becomes 0; addtime is stored
        ' as the text of Now().
        sql = "update {pre}selflabel set {pre}name='" & Replace(pre_name, "'", "''") & "',{pre}des='" & Replace(pre_des, "'", "''") & "',{pre}content='" & Replace(pre_content, "'", "''") & "',{pre}addtime='" & Now() & "' where {pre}id=" & CLng(Val(id))
        conn.db(sql, "execute")
        admin.InsertLog(1, "模板→自定义标签→ 编辑→修改自定义标签（标签ID为：" & id & ")")
        Fun.alertMsg("修改成功", Fun.getRefer)
    End Sub
    Sub SelfLabelDel()
        conn.db("delete from {pre}selflabel where {pre}id=" & CLng(Val(CStr(TemplateObj.Arr(1)))), "execute")
        admin.InsertLog(1, "模板→自定义标签→ 编辑→删除（标签ID为：" & TemplateObj.Arr(1) & ")")
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    Sub SelfLabelAddSave()
        Dim pre_content, pre_des, pre_name, count, sql As String
        pre_name = Fun.getForm("pre_name", "post")
        pre_des = Fun.getForm("pre_des", "post")
        pre_content = Fun.getForm("pre_content", "post")

        pre_content = Fun.encodeHtml(pre_content)
        If Fun.isNul(pre_name) Then Fun.die("自定义标签名不能为空")

        ' Names must be unique: a label whose name already exists exactly is rejected before the
        ' insert.
        count = conn.db("select count(*) from {pre}selflabel where {pre}name='" & Replace(pre_name, "'", "''") & "'", "execute")(0)
        If count > 0 Then Fun.die(" 自定义标签名( " & pre_name & " )已存在,请更换自定义标签名 ")
        sql = "insert into {pre}selflabel({pre}name,{pre}des,{pre}content,{pre}addtime) values ('" & Replace(pre_name, "'", "''") & "','" & Replace(pre_des, "'", "''") & "','" & Replace(pre_content, "'", "''") & "','" & Now() & "')"
        conn.db(sql, "execute")
        admin.InsertLog(1, "模板→自定义标签→ 自定义标签添加（标签名为：[" & pre_name & "])")
        Fun.alertMsg("添加成功", Fun.getRefer)
    End Sub
    Sub TemplateDel()
        Dim FileName, PathName As String
        ' The segment is URL-decoded and "*" stands for "/". A name ending in "/", such as
        ' "default*images*" giving "../default/images/", equals its PathName and deletes that
        ' folder with all its contents; anything else deletes one file. InTemplateFolder is
        ' checked before either.
        FileName = HttpUtility.UrlDecode(TemplateObj.Arr(1))
        FileName = "../" & Fun.replaceStr(FileName, "*", "/")
        PathName = Mid(FileName, 1, InStrRev(FileName, "/"))
        If Not adminFun.InTemplateFolder(FileName) Then Fun.alertMsg(" 操作被禁止 ", Fun.getRefer) : Exit Sub
        If FileName = PathName Then
            PathName = HttpContext.Current.Server.MapPath(PathName)
            If IO.Directory.Exists(PathName) Then IO.Directory.Delete(PathName, True)
        Else
            Fun.delFile(FileName)
        End If

        admin.InsertLog(1, " 模板→模板管理→删除(文件名为:[" & FileName & "])")
        Fun.alertMsg("", Fun.getRefer)
    End Sub
    Sub TemplateSave()
        Dim FileContent, Msg, FileName, FileType, PathName, LogMsg, ResultTF As String
        FileContent = Fun.getForm("content", "post")
        ' The placeholder "[/textarea]" in the posted content is turned back into a real closing
        ' textarea tag before saving.
        FileContent = Fun.replaceStr(FileContent, "[/textarea]", "</textarea>")
        FileName = "../" & Fun.getForm("FileName", "post")
        FileType = Mid(FileName, InStrRev(FileName, "."))
        PathName = Mid(FileName, 1, InStrRev(FileName, "/"))
      ' The text after the last dot must equal one of the listed lower-case extensions and the
      ' path must pass InTemplateFolder. Otherwise nothing is written and the refusal is logged
      ' with result 0.
      If (FileType = ".html" Or FileType = ".js" Or FileType = ".css" Or FileType = ".txt" Or FileType = ".asp") And adminFun.InTemplateFolder(FileName) Then
        TemplateObj.createTextFile(FileContent, FileName)
        ResultTF = 1
        LogMsg = "模板→模板管理→编辑→修改模板(文件名为:[" & FileName & "])"
        Msg = "操作成功"
        Fun.clearAll()
      Else
        ResultTF = 0
        Msg = " 操作被禁止 "
        LogMsg = "模板→模板管理→编辑→修改模板（操作被禁止！文件名为：[" & FileName & "])"
      End If
        admin.InsertLog(ResultTF, LogMsg)
        Fun.alertMsg(Msg, Fun.getRefer)
    End Sub
End Class
