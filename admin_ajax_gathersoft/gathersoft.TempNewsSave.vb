Partial Public Class gathersoft

    Sub TempNewsSave()
        Dim title, range, Bgcolor As String
        Dim array_bgcolor, splongh As String()
        Dim rh As String
        Dim j, vid As Integer
        Dim isupdatetime, isuppingyin As String
        Dim I As Integer
        Dim picid As String
        Dim picarray As String()
        Dim addtime, author, color, commend, content, enname, [from], fromUrl, hit, id, keyword, note, outline, type_, pre_vid As String
        Dim sp As String()
        Dim save As String
        Dim splongw As String()
        Dim rw, ary As String

        title = Template.Arr(1)
        ary = 0
        id = Fun.getForm("pre_id", "post")
        If Not Fun.isNum(id) Then id = 0
        pre_vid = Fun.getForm("pre_vid", "post")
        If Not Fun.isNum(pre_vid) Then pre_vid = 0
        Dim pre_title As String
        pre_title = Fun.replaceSpecial(Fun.getForm("pre_title", "post"))
        keyword = Replace(Replace(Fun.getForm("keyword", "post"), vbCr, ""), vbLf, "")
        isuppingyin = (Fun.getForm("isuppingyin", "post") = "1")
        enname = ""
        hit = Fun.getForm("pre_hit", "post")
        If Not Fun.isNum(hit) Then hit = 0
        color = Fun.getForm("pre_color", "post")
        type_ = Fun.getForm("pre_type", "post")
        If Fun.isNul(type_) Then
            Fun.echo("请选择分类")
            Fun.die("")
        End If
        If Not IsNumeric(type_) Then type_ = "0"
        Bgcolor = Fun.getForm("bgcolor", "post")
        array_bgcolor = Split(" " & Bgcolor, ",")
        Dim pic As String
        pic = Fun.getForm("picid", "post")
        picarray = Split(pic, ",")
        picid = ""
        For j = 0 To UBound(picarray)
            sp = Split(Fun.getForm("pic" & Trim(picarray(j)), "post"), ",")
            splongw = Split(" " & Fun.getForm("W" & Trim(picarray(j)), "post"), ",")
            splongh = Split(" " & Fun.getForm("H" & Trim(picarray(j)), "post"), ",")
            Dim splong As String
            splong = ""
            For I = 0 To UBound(sp)
                rw = Trim(splongw(I))
                rh = Trim(splongh(I))
                splong = splong & "{taldebex:##}" & Trim(sp(I)) & "{taldebex:#}" & rw & "x" & rh
            Next
            If j = 0 Then
                picid = Trim(array_bgcolor(0)) & "" & splong
            Else
                picid &= "{taldebex:###}" & Trim(array_bgcolor(j)) & splong
            End If

        Next

        author = Fun.getForm("pre_author", "post")
        outline = Fun.getForm("pre_outline", "post")
        content = Fun.replaceSpecial(Fun.getForm("pre_content", "post"))
        addtime = Fun.getForm("pre_addtime", "post")
        addtime = IIf(Fun.isNul(addtime), Now, addtime)
        note = "#" & Fun.replaceStr(Fun.getForm("pre_note", "post"), " ", "")
        If InStr(note, Chr(56)) > 0 Then
            ary = ary Or 128
        End If
        If InStr(note, Chr(55)) > 0 Then
            ary = ary Or 64
        End If
        If InStr(note, Chr(54)) > 0 Then
            ary = ary Or 32
        End If
        If InStr(note, Chr(53)) > 0 Then
            ary = ary Or 16
        End If
        If InStr(note, Chr(52)) > 0 Then
            ary = ary Or 8
        End If
        If InStr(note, Chr(51)) > 0 Then
            ary = ary Or 4
        End If
        If InStr(note, Chr(50)) > 0 Then
            ary = ary Or 2
        End If
        If InStr(note, Chr(49)) > 0 Then
            ary = ary Or 1
        End If
        note = ary
        [from] = Fun.getForm("pre_from", "post")
        fromUrl = Fun.getForm("pre_fromUrl", "post")
        commend = Fun.getForm("pre_commend", "post")
        If Fun.isNum(commend) Then
            commend = CInt(commend)
        Else
            commend = 0
        End If
        isupdatetime = Fun.getForm("isupdatetime", "post")
        save = "{pre}letter='" & QuoteSqlText(Left(enname, 1)) & "',{pre}keyword='" & QuoteSqlText(keyword) & "', {pre}hit=" & hit & ",{pre}name='" & pre_title & "',{pre}color='" & QuoteSqlText(color) & "',{pre}type=" & type_ & ",{pre}pic='" & QuoteSqlText(picid) & "',{pre}author='" & QuoteSqlText(author) & "',{pre}outline='" & QuoteSqlText(outline) & "',{pre}des='" & content & "',{pre}from='" & QuoteSqlText([from]) & "',{pre}enname='" & QuoteSqlText(enname) & "',{pre}commend=" & commend & ",{pre}note=" & note & ",{pre}addtime='" & QuoteSqlText(addtime) & "',{pre}fromUrl='" & QuoteSqlText(fromUrl) & "'"
        save = "update {pre}tempnews set " & save & " where {pre}id=" & id
        conn.db(save, "execute")
        admin.InsertLog(1, "采集→新闻临时库→编辑→确认保存（新闻ID为：" & id & ")")
        Fun.alertMsg("修改成功", Fun.getRefer())
    End Sub



End Class
