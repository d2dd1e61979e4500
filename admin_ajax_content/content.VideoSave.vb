Partial Public Class content

    '视频保存
    Sub VideoSave()
        Dim Action,sql,pics,picurl,playdata,downdata,ty,pid,pv,cname,bgcolor,picid,keyword,isuppingyin,enname,hit,color,vtype,actor,director,year,lang,des,cntype,area,addtime,note,commend,playfrom,playurl,downfrom,downurl,isupdatetime,fromUrl As String
        Dim i,j As Integer
        Dim bgcolors(),picIds(),picList(),W(),H() As String
        ' Action selects the branch at the end: "edit" updates, "add" inserts, and any other value
        ' parses the whole form but writes nothing.
        Action=Template.arr(1)
        ty=0
        picurl=""
        ' A missing or non-numeric id falls back to 0, which an edit then uses in its where
        ' clause.
        pid = fun.getForm("pre_id" , "post")
        if not fun.isNum(pid) then pid=0
        pv = fun.getForm("pre_vid" , "post")
        if not fun.isNum(pv) then pv=0
        cname=fun.getForm("pre_name" , "post")

        ' Line breaks are removed so the keyword list is stored as one line.
        keyword=replace(replace(fun.getForm("keyword" , "post"),chr(13),""),chr(10),"")
        isuppingyin=fun.getForm("isuppingyin" , "post")="1"
        enname = fun.getForm("pre_enname" , "post")
        hit = fun.getForm("pre_hit" , "post")
        if not fun.isNum(hit) then hit=0
        color = fun.getForm("pre_color" , "post")
        vtype = fun.getForm("pre_type" , "post")
        ' The category is required and must be numeric because it goes unquoted into the SQL text.
        if fun.isNul(vtype) then fun.die("请选择分类")
        if not fun.isNum(vtype) then fun.die("请选择分类")
        bgcolor = fun.getForm("bgcolor" , "post")
        bgcolors = Split(" " & bgcolor,",")
        picid=fun.getForm("picid" , "post")
        ' Each picid names one picture group; bgcolors is indexed by the group and W and H by the
        ' picture, so those lists need at least as many entries as the picid and pic lists.
        picIds = Split(picid,",")
        For i = 0 To UBound(picIds)
            picList=Split(fun.getForm("pic"&Trim(picIds(i)) , "post"),",")
            W=Split(" "&fun.getForm("W"&trim(picIds(i)) , "post"),",")
            H=Split(""&fun.getForm("H"&trim(picIds(i)) , "post"),",")
            pics=""
            For j = 0 To UBound(picList)
                 ' Fields of a picture are joined by [taldebex:1] and each picture ends with
                 ' [taldebex:2]; for picid "5" with pic5 "a.jpg", bgcolor "red", W5 "100" and H5
                 ' "80" the group is
                 ' "a.jpg[taldebex:1]red[taldebex:1]100[taldebex:1]80[taldebex:2]".
                 pics=pics & Trim(picList(j))&"[taldebex:1]"&TRIM(bgcolors(i))&"[taldebex:1]"&TRIM(W(j))&"[taldebex:1]"&TRIM(H(j))&"[taldebex:2]"
            Next
            ' Each group is closed by [taldebex:3].
            picurl=picurl & pics & "[taldebex:3]"
        Next

        actor = fun.getForm("pre_actor" , "post")
        director = fun.getForm("pre_director" , "post")
        year = fun.getForm("pre_year" , "post")
        ' Year, like commend below, is spliced unquoted into SQL, so anything non-numeric becomes
        ' 0.
        if year="" Then year=0
        if not fun.isNum(year) then year=0
        lang = fun.getForm("pre_lang" , "post")
        des = fun.getForm("pre_des" , "post")
        cntype = fun.getForm("pre_cntype" , "post")
        area = fun.getForm("pre_area" , "post")
        addtime = fun.getForm("pre_addtime" , "post")
        ' An empty add time takes the current server time.
        addtime = IIf(fun.isNul(addtime),Now(),addtime)
        note = fun.replaceStr(fun.getForm("pre_note" , "post")," ","")
        commend = fun.getForm("pre_commend" , "post")
        if fun.isNum(commend) then commend = CInt(commend) else commend = 0

		playfrom = fun.getForm("pre_playfrom" , "post")
        playurl = fun.getForm("pre_playurl" , "post")
        ' Play addresses are first rewritten by repairUrlForm into CRLF episode lines, which
        ' transferUrl then turns into "##" joins; source "优酷" with address "a" gives "第1集$a$youku"
        ' and then "优酷$$第1集$a$youku".
        if NOT fun.isNul(playurl) then
            playurl = repairUrlForm(playurl,playfrom)
        end if
        playdata = transferUrl(playfrom, playurl)

        downfrom = fun.getForm("pre_downfrom" , "post")
        downurl = fun.getForm("pre_downurl" , "post")
        if NOT fun.isNul(downurl) then
        end if
        ' Download addresses skip repairUrlForm, so they keep the typed lines without episode
        ' labels or player ids.
        downdata = transferUrl(downfrom, downurl)
		isupdatetime=fun.getForm("isupdatetime" , "post")
		fromUrl=fun.getForm("pre_fromUrl" , "post")
      
        select case Action
        case "edit"
	        ' Text columns go through sqlText inside quotes, the letter column takes the first
	        ' character of enname, and hit is left as a ? placeholder.
	        sql="{pre}letter='" & sqlText(Left(enname,1)) & "',{pre}keyword='" & sqlText(keyword) & "',{pre}hit=?,{pre}name='" & sqlText(cname) & "',{pre}color='" & sqlText(color) & "',{pre}type=" & vtype & ",{pre}pic='" & sqlText(picurl) & "',{pre}actor='" & sqlText(actor) & "',{pre}director='" & sqlText(director) & "',{pre}year=" & year & ",{pre}des='" & sqlText(des) & "',{pre}lang='" & sqlText(lang) & "',{pre}cntype='" & sqlText(cntype) & "',{pre}enname='" & sqlText(enname) & "',{pre}commend=" & commend & ",{pre}note='" & sqlText(note) & "',{pre}playdata='" & sqlText(playdata) & "',{pre}downdata='" & sqlText(downdata) & "',{pre}area='" & sqlText(area) & "',{pre}addtime='" & sqlText(addtime) & "',{pre}fromUrl='" & sqlText(fromUrl) & "'"
	        sql="update {pre}video set " & sql & " where {pre}id=" & pid
			if Template.newsRunMode="static" then
				if Conn.db("select {pre}hide from {pre}type where {pre}id="&vtype,"array")(0,0)=1 Then
				end if
			end if		
	    	' The hit count is passed as a number to fill the ? placeholder.
	    	Conn.db(sql,"execute",CDbl(hit))
	    	admin.InsertLog(1,"数据→视频管理→编辑→确认保存（视频ID为：" & pid & "）")
		    fun.alertMsg("保存成功", fun.getRefer()) '保存成功跳转回来路页面 
        Case "add"
	        ' The insert lists the same columns as the edit branch, in the same order, with hit
	        ' again as the placeholder.
	        sql="insert into {pre}video({pre}letter,{pre}keyword,{pre}hit,{pre}name,{pre}color,{pre}type,{pre}pic,{pre}actor,{pre}director,{pre}year,{pre}des,{pre}lang,{pre}cntype,{pre}enname,{pre}commend,{pre}note,{pre}playdata,{pre}downdata,{pre}area,{pre}addtime,{pre}fromUrl) values ('" & sqlText(Left(enname,1)) & "','" & sqlText(keyword) & "',?,'" & sqlText(cname) & "','" & sqlText(color) & "'," & vtype & ",'" & sqlText(picurl) & "','" & sqlText(actor) & "','" & sqlText(director) & "'," & year & ",'" & sqlText(des) & "','" & sqlText(lang) & "','" & sqlText(cntype) & "','" & sqlText(enname) & "'," & commend & ",'" & sqlText(note) & "','" & sqlText(playdata) & "','" & sqlText(downdata) & "','" & sqlText(area) & "','" & sqlText(addtime) & "','" & sqlText(fromUrl) & "')"
	        Conn.db(sql,"execute",CDbl(hit))
	    	admin.InsertLog(1,"数据→视频添加")
		    fun.alertMsg("添加成功", fun.getRefer()) '添加成功跳转回来路页面 
        End Select
    End Sub

    ''' <summary>
    ''' Doubling each single quote lets the text sit inside a '...' SQL literal; Nothing gives an
    ''' empty string.
    ''' </summary>
    Private Function sqlText(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function


End Class
