Partial Public Class content
    ''' <summary>
    ''' Reads the posted article form and turns it into one row of the news table. The route segment
    ''' Template.Arr(1) picks the action: "edit" updates the row given by pre_id, and "add" inserts
    ''' a new row. Any other value writes nothing and shows no message. The hit count never goes
    ''' into the SQL text. It is passed to conn.db as a third argument and fills the ? placeholder.
    ''' </summary>
    Sub NewsSave()
        '保存
        Dim sql, bgcolor, picid, id, vid As String
        Dim k, j As Integer
        Dim type, title, addtime As String
        Dim action As String
        Dim pic As String = ""
        Dim keyword, isuppingyin, enname, hit, color, author, outline, des, note, [from], fromurl, commend, isupdatetime As String
        action = Template.Arr(1)
        Dim showhide As String = 0
        ' A missing or non-numeric pre_id becomes 0, so an edit then addresses the row with id 0.
        id = Fun.getForm("pre_id", "post")
        If Not Fun.isNum(id) Then
            id = 0
        End If
        vid = Fun.getForm("pre_vid", "post")
        If Not Fun.isNum(vid) Then
            vid = 0
        End If
        title = Fun.replaceSpecial(Fun.getForm("pre_name", "post"))
        keyword = Replace(Replace(Fun.getForm("keyword", "post"), Chr(13), ""), Chr(10), "")
        isuppingyin = (Fun.getForm("isuppingyin", "post") = "1")
        enname = Fun.getForm("pre_enname", "post")
        hit = Fun.getForm("pre_hit", "post")
        If Not Fun.isNum(hit) Then
            hit = 0
        End If
        color = Fun.getForm("pre_color", "post")
        type = Fun.getForm("pre_type", "post")
        ' An empty category ends the request before anything is written. A non-empty but
        ' non-numeric one passes this check and is stored as 0 by the next test.
        If Fun.isNul(type) Then
            Fun.die("请选择分类")
        End If
        If Not Fun.isNum(type) Then
            type = 0
        End If
        Dim bgcolors() As String
        bgcolor = Fun.getForm("bgcolor", "post")
        ' The prepended space only lands on the first color and is removed again by Trim. bgcolors
        ' is indexed by group, so the bgcolor list needs at least as many entries as picid.
        bgcolors = Split(" " & bgcolor, ",")
        picid = Fun.getForm("picid", "post")
        Dim pics, pici, W, H As String()
        pics = Split(picid, ",")
        ' Each id in picid names its own posted fields pic<id>, W<id> and H<id>. W and H are
        ' indexed per image, so each needs at least as many entries as the matching pic list.
        For k = 0 To UBound(pics)
            pici = Split(Fun.getForm("pic" & Trim(pics(k)), "post"), ",")
            W = Split(" " & Fun.getForm("W" & Trim(pics(k)), "post"), ",")
            H = Split(" " & Fun.getForm("H" & Trim(pics(k)), "post"), ",")
            Dim group As String = ""
            For j = 0 To UBound(pici)
                ' Within an image, the fields are joined by [taldebex:1], and each image ends with
                ' [taldebex:2]. For example, pic1 "a.jpg" with color red, W 100 and H 80 gives
                ' "a.jpg[taldebex:1]red[taldebex:1]100[taldebex:1]80[taldebex:2]". Each group then
                ' ends with [taldebex:3].
                group = group & Trim(pici(j)) & "[taldebex:1]" & Trim(bgcolors(k)) & "[taldebex:1]" & Trim(W(j)) & "[taldebex:1]" & Trim(H(j)) & "[taldebex:2]"
            Next
            pic = pic & group & "[taldebex:3]"
        Next
        author = Fun.getForm("pre_author", "post")
        outline = Fun.replaceStr(Fun.getForm("pre_outline", "post"), "'", "''")
        des = Fun.replaceSpecial(Fun.getForm("pre_content", "post"))
        addtime = Fun.getForm("pre_addtime", "post")
        addtime = Fun.replaceStr(addtime, "&nbsp;", " ")
        ' An empty posted time is replaced by the current time, which is kept in its string form.
        addtime = IIf(Fun.isNul(addtime), Now, addtime)
        note = "#" & Fun.replaceStr(Fun.getForm("pre_note", "post"), " ", "")
        ' Each digit from 1 to 8 found anywhere in the note sets bit 2^(digit-1). showhide is a
        ' String, so every Or converts it to a number and back. For example, posted "1 3" becomes
        ' "#13", which gives 1 Or 4 = 5.
        If InStr(note, "8") > 0 Then showhide = showhide Or 128
        If InStr(note, "7") > 0 Then showhide = showhide Or 64
        If InStr(note, "6") > 0 Then showhide = showhide Or 32
        If InStr(note, "5") > 0 Then showhide = showhide Or 16
        If InStr(note, "4") > 0 Then showhide = showhide Or 8
        If InStr(note, "3") > 0 Then showhide = showhide Or 4
        If InStr(note, "2") > 0 Then showhide = showhide Or 2
        If InStr(note, "1") > 0 Then showhide = showhide Or 1
        note = showhide
        [from] = Fun.getForm("pre_from", "post")
        fromurl = Fun.getForm("pre_fromUrl", "post")
        commend = Fun.getForm("pre_commend", "post")
        ' Anything that is not numeric stores commend as 0.
        If Fun.isNum(commend) Then
            commend = CInt(commend)
        Else
            commend = 0
        End If
        isupdatetime = Fun.getForm("isupdatetime", "post")
        ' Text that goes inside quoted SQL literals has its single quotes doubled. outline was
        ' handled the same way when it was read. enname has its quotes removed instead.
        keyword = Replace(keyword, "'", "''")
        enname = Replace(enname, "'", "")
        color = Replace(color, "'", "''")
        pic = Replace(pic, "'", "''")
        author = Replace(author, "'", "''")
        addtime = Replace(addtime, "'", "''")
        [from] = Replace([from], "'", "''")
        fromurl = Replace(fromurl, "'", "''")
        Select Case action
            Case "edit"
                Dim sl As String
                ' letter is the first character of enname, so an empty enname stores an empty
                ' letter. The row keeps its existing vid.
                sl = "{pre}letter='" & Left(enname, 1) & "',{pre}keyword='" & keyword & "',{pre}hit=?,{pre}name='" & title & "',{pre}color='" & color & _
                    "',{pre}type=" & type & ",{pre}pic='" & pic & "',{pre}author='" & author & "',{pre}outline='" & outline & "',{pre}des='" & des & "',{pre}from='" & [from] & _
                    "',{pre}enname='" & enname & "',{pre}commend=" & commend & ",{pre}note=" & note & ",{pre}fromUrl='" & fromurl & "',{pre}addtime='" & addtime & "'"
                sql = "update {pre}news set " & sl & " where {pre}id=" & id
                ' hit is either the posted number or 0 here, so CDbl always receives a numeric
                ' string.
                conn.db(sql, "execute", CDbl(hit))
                admin.InsertLog(1, "数据→新闻管理→编辑→确认保存（新闻ID为：" & id & "）")
                Fun.alertMsg("保存成功", Fun.getRefer())
            ' A new row starts with zero day, week and month hits and a score of 0. recycle is 0,
            ' so the row is visible at once. datetime is the current time, and vid comes from the
            ' form.
            Case "add"
                sql = "insert into {pre}news({pre}keyword,{pre}hit,{pre}letter,{pre}name,{pre}color,{pre}type,{pre}pic,{pre}author,{pre}outline,{pre}des,{pre}addtime,{pre}from," & _
                    "{pre}dayhit,{pre}weekhit,{pre}monthhit,{pre}enname,{pre}datetime,{pre}recycle,{pre}commend,{pre}vid,{pre}note,{pre}score,{pre}fromUrl) values ('" & _
                    keyword & "',?,'" & _
                    Left(enname, 1) & "','" & _
                    title & "','" & _
                    color & "'," & _
                    type & ",'" & _
                    pic & "','" & _
                    author & "','" & _
                    outline & "','" & _
                    des & "','" & _
                    addtime & "','" & _
                    [from] & "',0,0,0,'" & _
                    enname & "','" & _
                    Now & "',0," & _
                    commend & "," & vid & "," & _
                    note & ",0,'" & fromurl & "')"
                conn.db(sql, "execute", CDbl(hit))
                admin.InsertLog(1, "数据→新闻添加")
                Fun.alertMsg("添加成功", Fun.getRefer())
        End Select
    End Sub
End Class
