Imports System.Web
Imports admin_fun
Partial Public Class gathersoft

    ''' <summary>
    ''' Reads the posted fields of one video in the temporary library and normalises them. It then
    ''' writes them all back with a single UPDATE on tempvideo, keyed by pre_id. After that it
    ''' writes a log entry and shows a message that points back to the referring page.
    ''' </summary>
    Sub TempVideoSave()
        Dim FormTempVideo_pic As String = ""
        Dim NodeID As String = Template.Arr(1)
        Dim flag As String = 0
        Dim isupdatetime As String
        Dim IsuppingYin As String
        Dim BgcolorList As String, Bgcolor As String()
        Dim picIdList As String, picId As String(), picList As String(), pic As String, hList As String(), h As String, wList As String(), w As String
        Dim i, j, newsId As Integer
        Dim ClassId As String
        Dim sql As String
        Dim fromUrl As String
        Dim FormTempVideo_id As String
        Dim FormTempVideo_vid, Keyword, FormTempVideo_hit, FormTempVideo_name, FormTempVideo_color, FormTempVideo_type, FormTempVideo_actor, FormTempVideo_director, FormTempVideo_publishyear, FormTempVideo_des, FormTempVideo_lang, FormTempVideo_cntype, FormTempVideo_enname, FormTempVideo_commend, FormTempVideo_note, FormTempVideo_playdata, _
        FormTempVideo_publisharea, FormTempVideo_addtime As String
        Dim FormTempVideo_playfrom, FormTempVideo_playurl, FormTempVideo_downfrom, FormTempVideo_downurl, FormTempVideo_downdata As String

        ' A non-numeric id becomes 0, so the UPDATE at the end targets the row with id 0 rather
        ' than failing.
        FormTempVideo_id = Fun.getForm("pre_id", "post") : If Not Fun.isNum(FormTempVideo_id) Then FormTempVideo_id = 0
        FormTempVideo_vid = Fun.getForm("pre_vid", "post") : If Not Fun.isNum(FormTempVideo_vid) Then FormTempVideo_vid = 0
        FormTempVideo_name = Fun.getForm("pre_name", "post")
        ' CR and LF are removed so that the keyword list is stored on one line.
        Keyword = Replace(Replace(Fun.getForm("keyword", "post"), vbCr, ""), vbLf, "")
        IsuppingYin = (Fun.getForm("isuppingyin", "post") = "1")
        ' The English name is never read from the form, so every save writes an empty enname over
        ' any stored value.
        FormTempVideo_enname = ""
        FormTempVideo_hit = Fun.getForm("pre_hit", "post") : If Not Fun.isNum(FormTempVideo_hit) Then FormTempVideo_hit = 0
        FormTempVideo_color = Fun.getForm("pre_color", "post")
        ' The category is required and must be numeric. An empty or non-numeric value ends in
        ' Fun.die with a prompt to choose a category.
        FormTempVideo_type = Fun.getForm("pre_type", "post") : If Fun.isNul(FormTempVideo_type) Then Fun.die("请选择分类")
        If Not Fun.isNum(FormTempVideo_type) Then Fun.die("请选择分类")
        BgcolorList = Fun.getForm("bgcolor", "post")
        ' The colour list is aligned by position with the picid groups, so group i takes
        ' Bgcolor(i), trimmed. The list needs at least as many entries as there are groups, or the
        ' index runs out of range.
        Bgcolor = Split(" " & BgcolorList, ",")
        picIdList = Fun.getForm("picid", "post")
        ' Each id in picid names one picture group. Its pictures, widths and heights are posted as
        ' comma lists in pic<id>, W<id> and H<id>, matched by position.
        picId = Split(picIdList, ",")
        For i = 0 To UBound(picId)
            picList = Split(Fun.getForm("pic" & Trim(picId(i)), "post"), ",")
            ' The width and height lists need at least as many entries as the picture list. The
            ' leading space is removed by the Trim calls below.
            wList = Split(" " & Fun.getForm("W" & Trim(picId(i)), "post"), ",")
            hList = Split(" " & Fun.getForm("H" & Trim(picId(i)), "post"), ",")
            pic = ""
            For j = 0 To UBound(picList)
                w = Trim(wList(j))
                h = Trim(hList(j))
                ' For example, pic "a.jpg,b.jpg", W "100,200" and H "50,60" give
                ' "{taldebex:##}a.jpg{taldebex:#}100x50{taldebex:##}b.jpg{taldebex:#}200x60".
                pic = pic & "{taldebex:##}" & Trim(picList(j)) & "{taldebex:#}" & w & "x" & h
            Next
            ' The first group starts the value with its colour. Later groups are appended after
            ' "{taldebex:###}", so two groups read
            ' "red{taldebex:##}...{taldebex:###}blue{taldebex:##}...".
            If i = 0 Then
                FormTempVideo_pic = Trim(Bgcolor(0)) & "" & pic
            Else
                FormTempVideo_pic = FormTempVideo_pic & "{taldebex:###}" & Trim(Bgcolor(i)) & pic
            End If
        Next
        FormTempVideo_actor = Fun.getForm("pre_actor", "post")
        FormTempVideo_director = Fun.getForm("pre_director", "post")
        FormTempVideo_publishyear = Fun.getForm("pre_publishyear", "post")
        ' The year is written unquoted into the SQL, so a non-numeric year is stored as 0.
        If Not Fun.isNum(FormTempVideo_publishyear) Then FormTempVideo_publishyear = 0
        FormTempVideo_lang = Fun.getForm("pre_lang", "post")
        FormTempVideo_des = Fun.getForm("pre_des", "post")
        FormTempVideo_cntype = Fun.getForm("pre_cntype", "post")
        FormTempVideo_publisharea = Fun.getForm("pre_publisharea", "post")
        ' A blank add time falls back to the current time. The value is quoted as text in the SQL
        ' below.
        FormTempVideo_addtime = Fun.getForm("pre_addtime", "post") : FormTempVideo_addtime = IIf(Fun.isNul(FormTempVideo_addtime), Now, FormTempVideo_addtime)
        ' All spaces are removed from the note.
        FormTempVideo_note = Fun.replaceStr(Fun.getForm("pre_note", "post"), " ", "")
        ' Recommendation is stored as an integer, and 0 when the posted value is not numeric.
        FormTempVideo_commend = Fun.getForm("pre_commend", "post") : If Fun.isNum(FormTempVideo_commend) Then FormTempVideo_commend = CInt(FormTempVideo_commend) Else FormTempVideo_commend = 0
        FormTempVideo_playfrom = Fun.getForm("pre_playfrom", "post")
        FormTempVideo_playurl = Fun.getForm("pre_playurl", "post")
        ' Play URLs are repaired against their source only when some were posted.
        If Not Fun.isNul(FormTempVideo_playurl) Then
            FormTempVideo_playurl = admin.repairUrlForm(FormTempVideo_playurl, FormTempVideo_playfrom)
        End If
        ' transferUrl combines sources and URLs into the single playdata column. It is called even
        ' when both are empty.
        FormTempVideo_playdata = admin.transferUrl(FormTempVideo_playfrom, FormTempVideo_playurl)
        FormTempVideo_downfrom = Fun.getForm("pre_downfrom", "post")
        FormTempVideo_downurl = Fun.getForm("pre_downurl", "post")
        If Not Fun.isNul(FormTempVideo_downurl) Then
            ' Download URLs go through the collector's own repair routine rather than the admin
            ' one used for play URLs.
            FormTempVideo_downurl = Collect.repairDownUrl(FormTempVideo_downurl, FormTempVideo_downfrom)
        End If
        FormTempVideo_downdata = admin.transferUrl(FormTempVideo_downfrom, FormTempVideo_downurl)
        isupdatetime = Fun.getForm("isupdatetime", "post")
        fromUrl = Fun.getForm("pre_fromUrl", "post")
        ' Text values have single quotes doubled inside quoted literals. Hit, type, publishyear
        ' and commend go in unquoted and rely on the numeric checks above. Every column name
        ' carries the {pre} prefix.
        sql = "{pre}keyword='" & Replace(Keyword, "'", "''") & "',{pre}hit=" & FormTempVideo_hit & ",{pre}name='" & Replace(FormTempVideo_name, "'", "''") & "',{pre}color='" & Replace(FormTempVideo_color, "'", "''") & "',{pre}type=" & FormTempVideo_type & ",{pre}pic='" & Replace(FormTempVideo_pic, "'", "''") & "',{pre}actor='" & Replace(FormTempVideo_actor, "'", "''") & "',{pre}director='" & Replace(FormTempVideo_director, "'", "''") & "',{pre}publishyear=" & FormTempVideo_publishyear & ",{pre}des='" & Replace(FormTempVideo_des, "'", "''") & "',{pre}lang='" & Replace(FormTempVideo_lang, "'", "''") & "',{pre}cntype='" & _
              Replace(FormTempVideo_cntype, "'", "''") & "',{pre}enname='" & Replace(FormTempVideo_enname, "'", "''") & "',{pre}commend=" & FormTempVideo_commend & ",{pre}note='" & Replace(FormTempVideo_note, "'", "''") & "',{pre}playdata='" & Replace(FormTempVideo_playdata, "'", "''") & "',{pre}publisharea='" & Replace(FormTempVideo_publisharea, "'", "''") & "',{pre}addtime='" & Replace(FormTempVideo_addtime, "'", "''") & "',{pre}fromUrl='" & Replace(fromUrl, "'", "''") & "'"
        ' Only the row whose id matches pre_id is changed.
        sql = "update {pre}tempvideo set " & sql & " where {pre}id=" & FormTempVideo_id
        conn.db(sql, "execute")
        ' The log entry records the edited id.
        admin.InsertLog(1, "采集→视频临时库→编辑→确认保存（视频ID为：" & FormTempVideo_id & "）")
        Fun.alertMsg("保存成功", Fun.getRefer())
    End Sub
    
End Class
