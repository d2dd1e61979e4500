Partial Public Class gathersoft

    Sub TempNewsSave()
        Dim title, range, Bgcolor As String
        Dim array_bgcolor, hList As String()
        Dim h As String
        Dim j, vid As Integer
        Dim isupdatetime, isuppingyin As String
        Dim I As Integer
        Dim picData As String
        Dim picarray As String()
        Dim addtime, author, color, commend, content, enname, [from], fromUrl, hit, id, keyword, note, outline, type_, pre_vid As String
        Dim picList As String()
        Dim sql As String
        Dim wList As String()
        Dim w, noteBits As String

        title = Template.Arr(1)
        noteBits = 0
        id = Fun.getForm("pre_id", "post")
        ' A non-numeric pre_id becomes 0, so the update at the end then targets the row with id 0.
        If Not Fun.isNum(id) Then id = 0
        pre_vid = Fun.getForm("pre_vid", "post")
        If Not Fun.isNum(pre_vid) Then pre_vid = 0
        Dim pre_title As String
        pre_title = Fun.replaceSpecial(Fun.getForm("pre_title", "post"))
        ' Carriage returns and line feeds are stripped so the keyword is stored on one line.
        keyword = Replace(Replace(Fun.getForm("keyword", "post"), vbCr, ""), vbLf, "")
        isuppingyin = (Fun.getForm("isuppingyin", "post") = "1")
        enname = ""
        hit = Fun.getForm("pre_hit", "post")
        If Not Fun.isNum(hit) Then hit = 0
        color = Fun.getForm("pre_color", "post")
        type_ = Fun.getForm("pre_type", "post")
        ' An empty category ends the request here, before anything is written; a non-empty but
        ' non-numeric one is stored as type 0 instead.
        If Fun.isNul(type_) Then
            Fun.echo("请选择分类")
            Fun.die("")
        End If
        If Not IsNumeric(type_) Then type_ = "0"
        Bgcolor = Fun.getForm("bgcolor", "post")
        ' Picture group j takes colour entry j; the leading space is removed by Trim when the
        ' colour is used.
        array_bgcolor = Split(" " & Bgcolor, ",")
        Dim picIdList As String
        picIdList = Fun.getForm("picid", "post")
        picarray = Split(picIdList, ",")
        picData = ""
        ' Builds the picture field from each picid group: the group's colour, then
        ' "{taldebex:##}file{taldebex:#}WxH" for each picture, with "{taldebex:###}" before every
        ' later group. E.g. picid "1", bgcolor "red", pic1 "a.jpg,b.jpg", W1 "100,200", H1 "50,60"
        ' gives "red{taldebex:##}a.jpg{taldebex:#}100x50{taldebex:##}b.jpg{taldebex:#}200x60".
        For j = 0 To UBound(picarray)
            picList = Split(Fun.getForm("pic" & Trim(picarray(j)), "post"), ",")
            wList = Split(" " & Fun.getForm("W" & Trim(picarray(j)), "post"), ",")
            hList = Split(" " & Fun.getForm("H" & Trim(picarray(j)), "post"), ",")
            Dim picItems As String
            picItems = ""
            For I = 0 To UBound(picList)
                w = Trim(wList(I))
                h = Trim(hList(I))
                picItems = picItems & "{taldebex:##}" & Trim(picList(I)) & "{taldebex:#}" & w & "x" & h
            Next
            If j = 0 Then
                picData = Trim(array_bgcolor(0)) & "" & picItems
            Else
                picData &= "{taldebex:###}" & Trim(array_bgcolor(j)) & picItems
            End If

        Next

        author = Fun.getForm("pre_author", "post")
        outline = Fun.getForm("pre_outline", "post")
        content = Fun.replaceSpecial(Fun.getForm("pre_content", "post"))
        addtime = Fun.getForm("pre_addtime", "post")
        ' An empty pre_addtime is replaced by the current time, which is later stored as quoted
        ' text.
        addtime = IIf(Fun.isNul(addtime), Now, addtime)
        note = "#" & Fun.replaceStr(Fun.getForm("pre_note", "post"), " ", "")
        ' Each character found in the note sets one bit of noteBits, from 128 for the first test
        ' down to 1 for the last, so the note is saved as a number from 0 to 255.
        If InStr(note, Chr(56)) > 0 Then
            noteBits = noteBits Or 128
        End If
        If InStr(note, Chr(55)) > 0 Then
            noteBits = noteBits Or 64
        End If
        If InStr(note, Chr(54)) > 0 Then
            noteBits = noteBits Or 32
        End If
        If InStr(note, Chr(53)) > 0 Then
            noteBits = noteBits Or 16
        End If
        If InStr(note, Chr(52)) > 0 Then
            noteBits = noteBits Or 8
        End If
        If InStr(note, Chr(51)) > 0 Then
            noteBits = noteBits Or 4
        End If
        If InStr(note, Chr(50)) > 0 Then
            noteBits = noteBits Or 2
        End If
        If InStr(note, Chr(49)) > 0 Then
            noteBits = noteBits Or 1
        End If
        note = noteBits
        [from] = Fun.getForm("pre_from", "post")
        fromUrl = Fun.getForm("pre_fromUrl", "post")
        commend = Fun.getForm("pre_commend", "post")
        ' A non-numeric commend becomes 0, because it goes unquoted into the statement.
        If Fun.isNum(commend) Then
            commend = CInt(commend)
        Else
            commend = 0
        End If
        isupdatetime = Fun.getForm("isupdatetime", "post")
        ' Text fields pass through QuoteSqlText, while hit, type, commend and note go in unquoted,
        ' which is why they were forced to numbers above. Letter and enname both come from enname,
        ' which is always empty here.
        sql = "{pre}letter='" & QuoteSqlText(Left(enname, 1)) & "',{pre}keyword='" & QuoteSqlText(keyword) & "', {pre}hit=" & hit & ",{pre}name='" & pre_title & "',{pre}color='" & QuoteSqlText(color) & "',{pre}type=" & type_ & ",{pre}pic='" & QuoteSqlText(picData) & "',{pre}author='" & QuoteSqlText(author) & "',{pre}outline='" & QuoteSqlText(outline) & "',{pre}des='" & content & "',{pre}from='" & QuoteSqlText([from]) & "',{pre}enname='" & QuoteSqlText(enname) & "',{pre}commend=" & commend & ",{pre}note=" & note & ",{pre}addtime='" & QuoteSqlText(addtime) & "',{pre}fromUrl='" & QuoteSqlText(fromUrl) & "'"
        sql = "update {pre}tempnews set " & sql & " where {pre}id=" & id
        conn.db(sql, "execute")
        admin.InsertLog(1, "采集→新闻临时库→编辑→确认保存（新闻ID为：" & id & ")")
        Fun.alertMsg("修改成功", Fun.getRefer())
    End Sub



End Class
