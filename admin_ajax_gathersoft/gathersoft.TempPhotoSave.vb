Partial Class gathersoft
    Sub TempPhotoSave()
Dim ChannelShortName As String
 ChannelShortName=Template.Arr(1)
	Dim pChannelID As String
	Dim bgcolor As String, bgcolorArr() As String, modelIdArr() As String, modelid As String
	Dim i As Integer
	Dim ClassID As String
	Dim id As String
	Dim PhotoUrl As String, PhotoUrlArr() As String
	Dim j As Integer
	Dim PicOrWordArr() As String
	Dim WordArr() As String
	Dim LoopAttributes As String
	Dim pkeyword As String, pHit As String, pname As String, ptype As String, pauthor As String, pPictureContent As String, pOrigin As String, pEnglishName As String, pcommend As String, pdatetime As String, pfromurl As String
	Dim pcolor As String, pfrom As String, isupdatetime As String
	Dim ishtml As String, isnewstime As String
	ishtml=0
	id=Fun.getform("pre_id","post")
	If Not Fun.isNum(id) Then id=0
	pChannelID=Fun.getform("pre_vid","post")
	If Not Fun.isNum(pChannelID) Then pChannelID=0
	pname=Fun.getform("pre_title","post")
	pkeyword=replace(replace(Fun.getform("keyword","post"),vbCr,""),vbLf,"")
	isnewstime = Fun.getform("isuppingyin","post")="1"
	pEnglishName=Fun.getform("pre_enname","post")
	pHit=Fun.getform("pre_hit","post")
	If Not Fun.IsNum(pHit) Then pHit=0
	pcolor=Fun.getform("pre_color","post")
	ptype=Fun.getform("pre_type","post")
	If Fun.IsNul(ptype) Then Fun.die("请选择分类")
	If Not Fun.IsNum(ptype) Then Fun.die("请选择分类")
	bgcolor = Fun.getform("bgcolor","post")
	bgcolorArr = Split(" " & bgcolor,",")
	PhotoUrl = Fun.getform("picid","post")''每张图片index
	PhotoUrlArr=Split(PhotoUrl,",")
	PhotoUrl=""
	For j = 0 to Ubound(PhotoUrlArr)
		'每张图片有几行文字
		PicOrWordArr = Split(Fun.getform("pic"& Trim(PhotoUrlArr(j)),"post"),",")
		WordArr = Split(" " & Fun.getform("W"& Trim(PhotoUrlArr(j)),"post"),",")
		modelIdArr = Split(" " & Fun.getform("H"& Trim(PhotoUrlArr(j)),"post"),",")
		LoopAttributes = ""
		For i = 0 To UBound(PicOrWordArr)
			ClassID = Trim(WordArr(i))
			modelid = Trim(modelIdArr(i))
			LoopAttributes = LoopAttributes & "{taldebex:##}" & Trim(PicOrWordArr(i)) & "{taldebex:#}" & ClassID & "x" & modelid
		Next
		If j = 0 Then
			PhotoUrl = Trim(bgcolorArr(0)) & "" & LoopAttributes
		Else
			PhotoUrl = PhotoUrl & "{taldebex:###}" & Trim(bgcolorArr(j)) & LoopAttributes
		End If
	Next
	pauthor = Fun.getform("pre_author","post")
	pOrigin=Fun.getform("pre_outline","post")
	pPictureContent=Fun.getform("pre_content","post")
	pdatetime=Fun.getform("pre_addtime","post")
	pdatetime=Iif(Fun.IsNul(pdatetime),Now(),pdatetime)
	Dim tempnote As String
	tempnote="#"&Fun.replaceStr(Fun.getform("pre_note","post")," ","")
	If Instr(tempnote,"8")>0 Then ishtml=ishtml Or 128
	If Instr(tempnote,"7")>0 Then ishtml=ishtml Or 64
	If Instr(tempnote,"6")>0 Then ishtml=ishtml Or 32
	If Instr(tempnote,"5")>0 Then ishtml=ishtml Or 16
	If Instr(tempnote,"4")>0 Then ishtml=ishtml Or 8
	If Instr(tempnote,"3")>0 Then ishtml=ishtml Or 4
	If Instr(tempnote,"2")>0 Then ishtml=ishtml Or 2
	If Instr(tempnote,"1")>0 Then ishtml=ishtml Or 1
	tempnote = ishtml
	pfrom=Fun.getform("pre_from","post")
	pfromurl=Fun.getform("pre_fromUrl","post")
	pcommend=Fun.getform("pre_commend","post")
	If Not Fun.IsNum(pcommend) Then
		pcommend=0
	Else
		pcommend=Cint(pcommend)
	End If
	isupdatetime=Fun.getform("isupdatetime","post")
	Dim sSql As String
	sSql="{pre}letter='"&Replace(left(pEnglishName,1),"'","''")&"',{pre}keyword='"&Replace(pkeyword,"'","''")&"',{pre}Hit=" & pHit & ",{pre}name='" & Replace(pname,"'","''") & "',{pre}type=" & ptype & ",{pre}PhotoUrl='"&Replace(PhotoUrl,"'","''")&"',{pre}author='"&Replace(pauthor,"'","''")&"',{pre}PictureContent='" & Replace(pPictureContent,"'","''") & "',{pre}Origin='"&Replace(pfrom,"'","''")&"',{pre}enname='"&Replace(pEnglishName,"'","''")&"',{pre}commend=" & pcommend & ",{pre}addtime='"&Replace(pdatetime,"'","''")&"',{pre}fromUrl='"&Replace(pfromurl,"'","''")&"'"
	sSql="update {pre}TempPhoto set " & sSql & " where {pre}id=" & id
	conn.db(sSql,"execute")
	admin.InsertLog(1,"采集→图片临时库→编辑→确认保存（图片ID为：" & id & "）")
	Fun.alertMsg("保存成功",Fun.getRefer())
	End Sub
End Class
