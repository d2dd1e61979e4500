Partial Class gathersoft
    Sub TempPhotoSave()
Dim ChannelShortName As String
 ChannelShortName=Template.Arr(1)
	Dim pVid As String
	Dim bgcolor As String, bgcolorArr() As String, hArr() As String, h As String
	Dim i As Integer
	Dim w As String
	Dim id As String
	Dim PhotoUrl As String, picIdArr() As String
	Dim j As Integer
	Dim picArr() As String
	Dim wArr() As String
	Dim picItems As String
	Dim pkeyword As String, pHit As String, pname As String, ptype As String, pauthor As String, pPictureContent As String, pOutline As String, pEnglishName As String, pcommend As String, pdatetime As String, pfromurl As String
	Dim pcolor As String, pfrom As String, isupdatetime As String
	Dim noteBits As String, isuppingyin As String
	noteBits=0
	id=Fun.getform("pre_id","post")
	' A non-numeric pre_id becomes 0, so the update targets the row with id 0.
	If Not Fun.isNum(id) Then id=0
	pVid=Fun.getform("pre_vid","post")
	If Not Fun.isNum(pVid) Then pVid=0
	pname=Fun.getform("pre_title","post")
	pkeyword=replace(replace(Fun.getform("keyword","post"),vbCr,""),vbLf,"")
	isuppingyin = Fun.getform("isuppingyin","post")="1"
	pEnglishName=Fun.getform("pre_enname","post")
	pHit=Fun.getform("pre_hit","post")
	If Not Fun.IsNum(pHit) Then pHit=0
	pcolor=Fun.getform("pre_color","post")
	ptype=Fun.getform("pre_type","post")
	' An empty or non-numeric category stops the request before anything is written, so type
	' always enters the statement as a number.
	If Fun.IsNul(ptype) Then Fun.die("请选择分类")
	If Not Fun.IsNum(ptype) Then Fun.die("请选择分类")
	bgcolor = Fun.getform("bgcolor","post")
	bgcolorArr = Split(" " & bgcolor,",")
	PhotoUrl = Fun.getform("picid","post")''每张图片index
	picIdArr=Split(PhotoUrl,",")
	PhotoUrl=""
	' Each picid group adds its colour, then "{taldebex:##}file{taldebex:#}WxH" for each picture,
	' with "{taldebex:###}" before every later group. bgcolor needs as many entries as picid, and
	' W and H as many as each pic list, or the index throws.
	For j = 0 to Ubound(picIdArr)
		'每张图片有几行文字
		picArr = Split(Fun.getform("pic"& Trim(picIdArr(j)),"post"),",")
		' The leading space added before splitting is removed again by Trim when each width or
		' height is read.
		wArr = Split(" " & Fun.getform("W"& Trim(picIdArr(j)),"post"),",")
		hArr = Split(" " & Fun.getform("H"& Trim(picIdArr(j)),"post"),",")
		picItems = ""
		For i = 0 To UBound(picArr)
			w = Trim(wArr(i))
			h = Trim(hArr(i))
			picItems = picItems & "{taldebex:##}" & Trim(picArr(i)) & "{taldebex:#}" & w & "x" & h
		Next
		If j = 0 Then
			PhotoUrl = Trim(bgcolorArr(0)) & "" & picItems
		Else
			PhotoUrl = PhotoUrl & "{taldebex:###}" & Trim(bgcolorArr(j)) & picItems
		End If
	Next
	pauthor = Fun.getform("pre_author","post")
	pOutline=Fun.getform("pre_outline","post")
	pPictureContent=Fun.getform("pre_content","post")
	pdatetime=Fun.getform("pre_addtime","post")
	' An empty date becomes the current time, saved later as quoted text.
	pdatetime=Iif(Fun.IsNul(pdatetime),Now(),pdatetime)
	Dim tempnote As String
	tempnote="#"&Fun.replaceStr(Fun.getform("pre_note","post")," ","")
	' Each digit from 1 to 8 found in the note sets bit 2^(digit-1). For example, pre_note "1, 3"
	' becomes "#1,3" and gives 1 Or 4 = 5.
	If Instr(tempnote,"8")>0 Then noteBits=noteBits Or 128
	If Instr(tempnote,"7")>0 Then noteBits=noteBits Or 64
	If Instr(tempnote,"6")>0 Then noteBits=noteBits Or 32
	If Instr(tempnote,"5")>0 Then noteBits=noteBits Or 16
	If Instr(tempnote,"4")>0 Then noteBits=noteBits Or 8
	If Instr(tempnote,"3")>0 Then noteBits=noteBits Or 4
	If Instr(tempnote,"2")>0 Then noteBits=noteBits Or 2
	If Instr(tempnote,"1")>0 Then noteBits=noteBits Or 1
	tempnote = noteBits
	pfrom=Fun.getform("pre_from","post")
	pfromurl=Fun.getform("pre_fromUrl","post")
	pcommend=Fun.getform("pre_commend","post")
	' A non-numeric commend becomes 0, because it goes unquoted into the statement.
	If Not Fun.IsNum(pcommend) Then
		pcommend=0
	Else
		pcommend=Cint(pcommend)
	End If
	isupdatetime=Fun.getform("isupdatetime","post")
	Dim sSql As String
	' Every text value has its single quotes doubled. hit, type and commend go in unquoted, which
	' is why each was checked as numeric above. letter takes the first character of pre_enname, so
	' "abc" stores "a".
	sSql="{pre}letter='"&Replace(left(pEnglishName,1),"'","''")&"',{pre}keyword='"&Replace(pkeyword,"'","''")&"',{pre}Hit=" & pHit & ",{pre}name='" & Replace(pname,"'","''") & "',{pre}type=" & ptype & ",{pre}PhotoUrl='"&Replace(PhotoUrl,"'","''")&"',{pre}author='"&Replace(pauthor,"'","''")&"',{pre}PictureContent='" & Replace(pPictureContent,"'","''") & "',{pre}Origin='"&Replace(pfrom,"'","''")&"',{pre}enname='"&Replace(pEnglishName,"'","''")&"',{pre}commend=" & pcommend & ",{pre}addtime='"&Replace(pdatetime,"'","''")&"',{pre}fromUrl='"&Replace(pfromurl,"'","''")&"'"
	sSql="update {pre}TempPhoto set " & sSql & " where {pre}id=" & id
	conn.db(sSql,"execute")
	admin.InsertLog(1,"采集→图片临时库→编辑→确认保存（图片ID为：" & id & "）")
	Fun.alertMsg("保存成功",Fun.getRefer())
	End Sub
End Class
