Partial Public Class content

    '保存图片数据
    Public Sub PhotoSave()
        Dim act, sql, name, keyword, bgcolor, Protect, text, group, picid, outline, PhotoFromurl, Addtime, From, isupdatetime, isuppingyin, enname, picturl, widths, heights, type1, commend, author, hit, id, vid, color, content, note As String
        Dim bgcolors(), W(), H(), pic(), picIds() As String
        Dim i, j As Integer

        ' Template.Arr(1) selects "edit" or "add". Any other value saves nothing and ends without
        ' a message.
        act = Template.Arr(1)
        Protect = 0

        id = Fun.getForm("pre_id", "post")
        If Not (Fun.isNum(id)) Then id = 0
        vid = Fun.getForm("pre_vid", "post")
        If Not (Fun.isNum(vid)) Then vid = 0

        name = Fun.replaceSpecial(Fun.getForm("pre_name", "post"))

        keyword = Replace(Replace(Fun.getForm("keyword", "post"), Chr(13), ""), Chr(10), "")
        isuppingyin = (Fun.getForm("isuppingyin", "post") = "1")
        enname = Fun.getForm("pre_enname", "post")

        hit = Fun.getForm("pre_hit", "post") : If Not (Fun.isNum(hit)) Then hit = 0
        color = Fun.getForm("pre_color", "post")
        type1 = Fun.getForm("pre_type", "post")
        If Fun.isNul(type1) Then
            Fun.die("请选择分类")
        End If
        If Not (Fun.isNum(type1)) Then type1 = 0

        bgcolor = Fun.getForm("bgcolor", "post")
        ' bgcolors is indexed by group (j), while W and H are indexed by image (i). Each list
        ' therefore needs enough entries for its own index.
        bgcolors = Split(" " & bgcolor, ",")
        picid = Fun.getForm("picid", "post")
        picIds = Split(picid, ",")
        text = ""
        For j = 0 To UBound(picIds)
            picturl = Fun.getForm("pic" & Trim(picIds(j)), "post")
            pic = Split(picturl, ",")
            widths = Fun.getForm("W" & Trim(picIds(j)), "post")
            W = Split(" " & widths, ",")
            heights = Fun.getForm("H" & Trim(picIds(j)), "post")
            H = Split(" " & heights, ",")
            group = ""
            For i = 0 To UBound(pic)
                ' The pic value uses the same layout as news: [taldebex:1] between fields,
                ' [taldebex:2] after each image and [taldebex:3] after each group. For example,
                ' two groups with one image each give two [taldebex:3] endings.
                group = group & Trim(pic(i)) & "[" & "taldebex:1" & "]" & Trim(bgcolors(j)) & "[" & "taldebex:1" & "]" & Trim(W(i)) & "[" & "taldebex:1" & "]" & Trim(H(i)) & "[" & "taldebex:2" & "]"
            Next
            '返回结果
            text = text & group & "[" & "taldebex:3" & "]"
        Next

        author = Fun.getForm("pre_author", "post")
        outline = Fun.getForm("pre_outline", "post")
        content = Fun.replaceSpecial(Fun.getForm("pre_content", "post"))
        ' With no posted time, the current time is used.
        Addtime = Fun.getForm("pre_addtime", "post") : If Fun.isNul(Addtime) Then Addtime = Now()
        note = "#" & Fun.replaceStr(Fun.getForm("pre_note", "post"), " ", "")

        ' Each digit from 1 to 8 in the note sets bit 2^(digit-1). For example, posted "2 8"
        ' becomes "#28", which gives 2 Or 128 = 130.
        If InStr(note, "8") > 0 Then Protect = Protect Or 128
        If InStr(note, "7") > 0 Then Protect = Protect Or 64
        If InStr(note, "6") > 0 Then Protect = Protect Or 32
        If InStr(note, "5") > 0 Then Protect = Protect Or 16
        If InStr(note, "4") > 0 Then Protect = Protect Or 8
        If InStr(note, "3") > 0 Then Protect = Protect Or 4
        If InStr(note, "2") > 0 Then Protect = Protect Or 2
        If InStr(note, "1") > 0 Then Protect = Protect Or 1
        note = Protect

        From = Fun.getForm("pre_from", "post")
        PhotoFromurl = Fun.getForm("pre_fromUrl", "post")
        commend = Fun.getForm("pre_commend", "post")
        ' A non-numeric commend is stored as 0.
        If Fun.isNum(commend) Then commend = CInt(commend) Else commend = 0

        isupdatetime = Fun.getForm("isupdatetime", "post")

        Select Case act
            Case "edit"
                ' Most text fields pass through SqlText before going into quoted literals. name
                ' and content are placed as returned by replaceSpecial, and hit fills the ?
                ' placeholder.
                sql = "{pre}letter='" & SqlText(Left(enname, 1)) & "',{pre}keyword='" & SqlText(keyword) & "',{pre}Hit=?,{pre}name='" & name & "',{pre}type=" & type1 & ",{pre}pic='" & SqlText(text) & "',{pre}author='" & SqlText(author) & "',{pre}des='" & content & "',{pre}from='" & SqlText(From) & "',{pre}enname='" & SqlText(enname) & "',{pre}commend=" & commend & ",{pre}Addtime='" & SqlText(Addtime) & "',{pre}fromUrl='" & SqlText(PhotoFromurl) & "'"
                ' id is numeric or 0 here, so it is put into the WHERE clause directly.
                sql = "update {pre}photo set " & sql & " where {pre}id=" & id
                conn.db(sql, "execute", CDbl(hit))

                admin.InsertLog(1, "数据→图片管理→编辑→确认保存（图片ID为：" & id & "）")
                Fun.alertMsg("保存成功", Fun.getRefer())

            Case "add"
                ' The new photo is inserted with recycle 0, so it is visible immediately. type1
                ' and commend are numeric, so they are written without quotes.
                sql = "insert into {pre}photo({pre}keyword,{pre}hit,{pre}letter,{pre}name,{pre}type,{pre}pic,{pre}author,{pre}des,{pre}Addtime,{pre}from,{pre}enname,{pre}recycle,{pre}commend,{pre}fromUrl) values ('" & SqlText(keyword) & "',?,'" & SqlText(Left(enname, 1)) & "','" & name & "'," & type1 & ",'" & SqlText(text) & "','" & SqlText(author) & "','" & content & "','" & SqlText(Addtime) & "','" & SqlText(From) & "','" & SqlText(enname) & "',0," & commend & ",'" & SqlText(PhotoFromurl) & "')"
                ' CDbl(hit) is the value bound to the single ? placeholder in the insert.
                conn.db(sql, "execute", CDbl(hit))
                admin.InsertLog(1, "数据→图片添加")
                Fun.alertMsg("添加成功", Fun.getRefer())
        End Select
    End Sub


End Class
