Imports System.Web
Imports Microsoft.VisualBasic
''' <summary>
''' Serves admin AJAX requests. The constructor creates the helper objects and then calls init, so
''' building one instance dispatches one action and writes its response.
''' </summary>
Public Class Ajax

    ''' <summary>
    ''' These fields are untyped, so every call through them is late-bound. init uses all four
    ''' fields, which is why the constructor assigns them before calling it.
    ''' </summary>
    Private Template
    Private Fun
    Private conn
    Private admin
    Sub New()
        Template = New MainClass.MainClass_Template()
        Fun = New MainClass.MainClass_Fun()
        conn = New MainClass.MainClass_DB()
        admin = New MainClass_Global.MainClass_Global()
        init()
    End Sub

    Public Sub init()
        ' The action comes from the query string and falls back to Template.Arr(0) when empty.
        ' admin.checkPower runs before any branch. An action with no matching Case writes nothing,
        ' and both "commend" and "commendVideo" reach commendVideo.
        Dim action As String = Fun.getForm("action", "get")
        If Fun.isNul(action) Then
            action = Template.Arr(0)
        End If
        admin.checkPower()
        Select Case action
            Case "restartcache"
                restartCache()
            Case "topic"
                viewVideoTopic()
            Case "getad"
                getAdInfo()
            Case "getselflabel"
                getSelfLabel()
            Case "checkuser"
                checkUserExist()
            Case "submitstate"
                submitState()
            Case "commend"
                commendVideo()
            Case "commendProduct"
                commendProduct()
            Case "commendNews"
                commendNews()
            Case "commendVideo"
                commendVideo()
            Case "commendPhoto"
                commendPhoto()
            Case "gettopicdes"
                getTopicDes()
            Case "submittopicdes"
                submitTopicDes()
            Case "updatepic"
                checkUpdatePic()
            Case "cleartophit"
                cleartophit()
            Case "checkrepeat"
                checkRepeat()
            Case "GenerateImages"
                GenerateImages()
            Case "proxy"
                proxy()
            Case "tempnewsprompt" '临时提示
                TempNewsPrompt()
            Case "TempPhotoPrompt" '临时图片提示
                TempPhotoPrompt()
        End Select
    End Sub
    '临时图集自动提示
    Public Sub TempPhotoPrompt()
        Dim query As String = Fun.getForm("query", "get")
        Dim records, meSql As String
        ' Doubling single quotes keeps the search text inside the SQL string literals. The query
        ' returns at most 10 names.
        Dim sqlQuery As String = Replace(query, "'", "''")
        meSql = "select top 10 {pre}name from {pre}TempPhoto where {pre}recycle=0 AND {pre}name like '%" & sqlQuery & "%' or {pre}keyword like '%" & sqlQuery & "%' or {pre}Origin='" & sqlQuery & "'"
        records = ""
        Dim rs = conn.db(meSql, "records1")
        ' Joins the names into quoted JavaScript strings with a leading comma on all but the
        ' first. For example, rows A and B give 'A','B', and no rows leave suggestions empty.
        While Not rs.eof
            If records = "" Then
                records = "'" & HttpUtility.JavaScriptStringEncode(rs(0) & "") & "'"
            Else
                records &= ",'" & HttpUtility.JavaScriptStringEncode(rs(0) & "") & "'"
            End If
            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing
        ' The reply is a JavaScript object literal with single-quoted strings, so each value goes
        ' through JavaScriptStringEncode to escape its quotes. The data array is fixed text.
        Fun.echo("{query:'" & HttpUtility.JavaScriptStringEncode(query) & "',suggestions:[" & records & "], data:['ai','at','LI','LT']}")
    End Sub
    '临时新闻自动提示
    Public Sub TempNewsPrompt()
        Dim query As String = Fun.getForm("query", "get")
        Dim records, meSql As String
        Dim sqlQuery As String = Replace(query, "'", "''")
        ' The from test has no % wildcards, so it matches the text as a whole. The other two tests
        ' match anywhere inside the value.
        meSql = "select top 10 {pre}name from {pre}tempnews where {pre}recycle=0 AND {pre}name like '%" & sqlQuery & "%' or {pre}keyword like '%" & sqlQuery & "%' or {pre}from like '" & sqlQuery & "'"
        records = ""
        Dim rs = conn.db(meSql, "records1")
        While Not rs.eof
            If records = "" Then
                records = "'" & HttpUtility.JavaScriptStringEncode(rs(0) & "") & "'"
            Else
                records &= ",'" & HttpUtility.JavaScriptStringEncode(rs(0) & "") & "'"
            End If
            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing
        ' The reply has the same shape as TempPhotoPrompt's, with up to 10 news names as
        ' suggestions.
        Fun.echo("{ query:'" & HttpUtility.JavaScriptStringEncode(query) & "',suggestions:[" & records & "], data:['ai','at','LI','LT']}")
    End Sub
    Public Sub GenerateImages()
        Dim W As String = Fun.getForm("W", "get")
        Dim H As String = Fun.getForm("H", "get")
        Dim PathPic As String = Fun.getForm("PathPic", "get")
        Dim newW As String = ""
        Dim newH As String = ""
        ' The output folder is the current template's images directory under the site path. Both
        ' the source picture and the generated file live there.
        Dim path As String = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/"
        Dim oImage = CreateObject("Persits.Jpeg")
        ' From here on, any runtime error is skipped and the next line runs. The folder check
        ' below is what stops the work before Open.
        On Error Resume Next
        PathPic = path & PathPic
        ' PathPic is appended to the images folder and resolved. If the result falls outside that
        ' folder, the sub ends without writing a response.
        If Not isInsideFolder(path, PathPic) Then Exit Sub
        oImage.Open(HttpContext.Current.Server.MapPath(PathPic))
        Dim oW As String = oImage.OriginalWidth
        Dim oH As String = oImage.OriginalHeight
        ' Fits the picture inside the W by H box while keeping its ratio. For an 800x600 original
        ' with W=200 and H=100, 2 > 1.33, so newW=round(100*800/600)=133 and newH=100. The strings
        ' are converted to numbers implicitly.
        If W <> "" And H <> "" Then
            If (W / H) > (oW / oH) Then
                newW = Math.Round((H * oW) / oH)
                newH = H
            Else
                newW = W
                newH = Math.Round((W * oH) / oW)
            End If
        Else
            ' When only one side is given, the other side is scaled from the original ratio. For
            ' example, H=300 on 800x600 gives newW=400.
            If W = "" And H <> "" Then
                newW = Math.Round((H * oW) / oH)
                newH = H
            End If
            If W <> "" And H = "" Then
                newW = W
                newH = Math.Round((W * oH) / oW)
            End If
        End If
        oImage.Width = newW
        oImage.Height = newH
        oImage.PNGOutput = True
        oImage.ToRGB()
        Dim newName As String
        Randomize()
        ' Int(90000*Rnd())+10000 yields 10000 to 99999. The timestamp parts are not zero-padded,
        ' and the folder uses the raw W and H text, so a missing W gives a folder such as "x100".
        newName = W & "x" & H & "/" & Year(Now) & Month(Now) & Day(Now) & Hour(Now) & Minute(Now) & Second(Now) & (Int(90000 * Rnd()) + 10000) & ".png"
        ' The W x H subfolder is created before Save, which writes into it.
        Fun.createFolder(path & W & "x" & H & "/")
        oImage.Save(HttpContext.Current.Server.MapPath(path & newName))
        '销毁组件
        oImage = Nothing
        ' Echoes the new file's path relative to the images folder, for example
        ' "200x100/<stamp><random>.png".
        Fun.echo(newName)
    End Sub
    ''' <summary>
    ''' Maps both virtual paths to physical paths and normalizes them with GetFullPath, which
    ''' resolves ".." segments. Any exception counts as outside.
    ''' </summary>
    Private Function isInsideFolder(ByVal baseVirtual As String, ByVal fileVirtual As String) As Boolean
        Try
            Dim baseDir As String = System.IO.Path.GetFullPath(HttpContext.Current.Server.MapPath(baseVirtual))
            Dim fullFile As String = System.IO.Path.GetFullPath(HttpContext.Current.Server.MapPath(fileVirtual))
            ' The trailing separator stops a sibling folder that shares the prefix, such as
            ' images2, from passing the StartsWith test.
            If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                baseDir &= System.IO.Path.DirectorySeparatorChar
            End If
            Return fullFile.StartsWith(baseDir, System.StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    '去除热度
    Public Sub cleartophit()
        ' Rolls daily hits into longer periods for both videos and news. With day=5, week=20,
        ' month=100: "dwm" gives month 25, week 5, day 0; "dw" gives month 125; "d" gives week 25
        ' and leaves month alone. Any other value changes nothing.
        Dim mode As String = Fun.getForm("do", "get")
        If mode = "dwm" Then
            conn.db("UPDATE {pre}video SET {pre}monthhit={pre}weekhit+{pre}dayhit,{pre}weekhit={pre}dayhit,{pre}dayhit=0", "execute")
            conn.db("UPDATE {pre}news SET {pre}monthhit={pre}weekhit+{pre}dayhit,{pre}weekhit={pre}dayhit,{pre}dayhit=0", "execute")
        ElseIf mode = "dw" Then
            conn.db("UPDATE {pre}video SET {pre}monthhit={pre}monthhit+{pre}weekhit+{pre}dayhit,{pre}weekhit={pre}dayhit,{pre}dayhit=0", "execute")
            conn.db("UPDATE {pre}news SET {pre}monthhit={pre}monthhit+{pre}weekhit+{pre}dayhit,{pre}weekhit={pre}dayhit,{pre}dayhit=0", "execute")
        ElseIf mode = "d" Then
            conn.db("UPDATE {pre}video SET {pre}weekhit={pre}weekhit+{pre}dayhit,{pre}dayhit=0", "execute")
            conn.db("UPDATE {pre}news SET {pre}weekhit={pre}weekhit+{pre}dayhit,{pre}dayhit=0", "execute")
        End If
    End Sub
    '重新更新全部缓存
    Public Sub restartCache()
        Try
            ' Replies "ok" or "err" depending on whether clearAll throws.
            Fun.clearAll()
            Fun.echo("ok")
        Catch ex As Exception
            Fun.echo("err")
        End Try
    End Sub
    '检查视频是否存在
    Public Sub checkRepeat()
        Dim name As String = Fun.getForm("pre_name", "get")
        ' The count comes back as text and is compared to 0 implicitly. "ok" means no video has
        ' exactly this name.
        Dim n As String = conn.db("select count(*) from {pre}video where {pre}name='" & Replace(name, "'", "''") & "'", "execute")(0)
        If n = 0 Then
            Fun.echo("ok")
        Else
            Fun.echo("err")
        End If
    End Sub
    'picture测试图片是否失效
    Public Sub checkUpdatePic()
        ' Counts the videos whose picture URL contains either host string and echoes the number.
        Dim n As Integer = conn.db("select count(*) from {pre}video where {pre}pic like '%bokecc.com%' or {pre}pic like '%cmsplugin.net%'", "execute")(0)
        Fun.echo(n)
    End Sub
    '后台提交专题简介
    Public Sub submitTopicDes()
        Dim pre_id As String = Fun.getForm("pre_id", "post")
        ' The description is HTML-encoded by encodeHtml before it is stored. Val turns a
        ' non-numeric id into 0, so "12abc" updates id 12. No reply is written.
        Dim des As String = Fun.encodeHtml(Fun.getForm("pre_des", "post"))
        On Error Resume Next
        conn.db("update {pre}topic set {pre}des='" & Replace(des, "'", "''") & "' where {pre}id=" & Val(pre_id), "execute")
    End Sub
    '获取专题简介
    Public Sub getTopicDes()
        Dim pre_id As String = Fun.getForm("pre_id", "get")
        ' Reverses the stored encoding with decodeHtml, then encodes the result with
        ' Server.HtmlEncode for output.
        Dim des As String = HttpContext.Current.Server.HtmlEncode(Fun.decodeHtml(conn.db("select {pre}des from {pre}topic where {pre}id=" & Val(pre_id), "execute")(0)))
        Fun.echo(des)
    End Sub
    '后台推荐_相册
    Public Sub commendPhoto()
        Dim id As String = Fun.getForm("id", "get")
        Dim commendid As String = Fun.getForm("commendid", "get")
        ' Val keeps only the leading number of each value, so commendid "3x" stores 3. "submitok"
        ' is sent once the update call returns.
        conn.db("update {pre}photo set {pre}commend=" & Val(commendid) & " where {pre}id=" & Val(id), "execute")
        Fun.echo("submitok")
    End Sub
    '后台推荐_视频
    Public Sub commendVideo()
        Dim id As String = Fun.getForm("id", "get")
        Dim commendid As String = Fun.getForm("commendid", "get")
        ' Works the same way as commendPhoto, but on the video table.
        conn.db("update {pre}video set {pre}commend=" & Val(commendid) & " where {pre}id=" & Val(id), "execute")
        Fun.echo("submitok")
    End Sub
    '后台推荐_新闻
    Public Sub commendNews()
        Dim id As String = Fun.getForm("id", "get")
        Dim commendid As String = Fun.getForm("commendid", "get")
        ' Works the same way as commendPhoto, but on the news table.
        conn.db("update {pre}news set {pre}commend=" & Val(commendid) & " where {pre}id=" & Val(id), "execute")
        Fun.echo("submitok")
    End Sub
    '后台推荐_产品
    Public Sub commendProduct()
        Dim id As String = Fun.getForm("id", "get")
        Dim commendid As String = Fun.getForm("commendid", "get")
        ' Works the same way as commendPhoto, but on the product table.
        conn.db("update {pre}product set {pre}commend=" & Val(commendid) & " where {pre}id=" & Val(id), "execute")
        Fun.echo("submitok")
    End Sub
    Public Sub submitState()
        Dim id As String = Fun.getForm("id", "get")
        Dim state As String = Fun.getForm("state", "get")
        ' Unlike the commend flags, state is stored as quoted text.
        conn.db("update {pre}video set {pre}state='" & Replace(state, "'", "''") & "' where {pre}id=" & Val(id), "execute")
        Fun.echo("submitok")
    End Sub
    Public Sub getSelfLabel()
        Dim id As String = Fun.getForm("id", "get")
        Dim content As String
        On Error Resume Next
        ' Reads the first matching label's content. Errors such as a missing row are skipped by On
        ' Error Resume Next.
        Dim rs = conn.db("select top 1 {pre}content from {pre}selflabel where {pre}id=" & Val(id), "records1")
        content = HttpContext.Current.Server.HtmlEncode(Fun.decodeHtml(rs(0)))
        rs = Nothing
        Fun.echo(content)
    End Sub
    Public Sub checkUserExist()
        Dim username As String = Fun.getForm("username", "get")
        Dim id As String = Fun.getForm("id", "get")
        Dim n As String
        On Error Resume Next
        ' With an id, that manager's own row is excluded, so editing a user does not count its own
        ' name. The echoed count is 0 when the name is free.
        If Fun.isNul(id) Then
            n = conn.db("select count(*) from {pre}manager where {pre}username='" & Replace(username, "'", "''") & "'", "execute")(0)
        Else
            n = conn.db("select count(*) from {pre}manager where  {pre}id<>" & Val(id) & "  and {pre}username='" & Replace(username, "'", "''") & "'", "execute")(0)
        End If
        Fun.echo(n)
    End Sub
    Public Sub getAdInfo()
        On Error Resume Next
        Dim URL As String = Fun.getForm("path", "get")
        ' Loads the file at the given path, decodes its stored encoding, and HTML-encodes the text
        ' before echoing it.
        Dim content As String = HttpContext.Current.Server.HtmlEncode(Fun.decodeHtml(Fun.LoadFile(URL)))
        Fun.echo(content)
    End Sub
    Public Sub viewVideoTopic()
        Dim id As String = Fun.getForm("id", "get")
        Dim topicName As String
        On Error Resume Next
        topicName = conn.db("select top 1 {pre}name from {pre}topic where {pre}id =" & Val(id), "execute")(0)
        ' Names longer than 8 by computeStrLen are cut with getStrByLen(…, 14) and get ".."
        ' appended.
        If Fun.computeStrLen(topicName) > 8 Then
            topicName = Fun.getStrByLen(topicName, 14) & ".."
        End If
        Fun.echo(topicName)
    End Sub
    Public Sub proxy()
        On Error Resume Next
        If Err.Number > 0 Then
            Fun.echo("err")
            Exit Sub
        End If
        ' Echoes "OK" only when result is exactly "false". Any other value echoes an empty string.
        Fun.echo(IIf(Fun.getForm("result", "get") = "false", "OK", ""))
    End Sub

End Class
