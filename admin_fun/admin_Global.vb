Imports System.Web
Imports MainClass
Public Class admin_Global

''' <summary>
''' Helper instances shared by every method. Fun supplies form, cookie, string and output helpers,
''' conn runs SQL and the cache calls, and Template supplies cacheStart and Arr.
''' </summary>
Dim Fun =New MainClass_Fun()
Dim conn =New MainClass_DB()
Dim Template=new MainClass_Template()
''' <summary>
''' Read once in the constructor from config and placed unquoted into the InsertLog SQL as the time
''' expression, so it must be valid SQL for the database in use.
''' </summary>
Dim SqlNowString As String

Public Sub New()
SqlNowString=Fun.getconfig("SqlNowString")
End Sub

''' <summary>
''' The cache key is fileFlag followed by filePath, so the same file under two flags gets two
''' entries; for example "tpl_" and "a.html" give the key "tpl_a.html". When Template.cacheStart is
''' not 1, the cache is skipped and the file is loaded on every call.
''' </summary>
Public Function loadFileOnCache(fileFlag As String,filePath As String) As String
dim SelfName As String
SelfName=fileFlag & filePath
if Template.cacheStart=1 then
if conn.chkCache(SelfName) then
loadFileOnCache=conn.getCache(SelfName)
else
loadFileOnCache=conn.LoadFile(filePath)
conn.setCache(SelfName,loadFileOnCache)
end if
else
loadFileOnCache=conn.LoadFile(filePath)
end if
End Function

'处理URL
Function transferUrl(fromStr As String,playStr As String) As String
' Pairs a comma list of sources with a comma list of play addresses into "source$$addresses"
' groups joined by "$$$". For example fromStr "a,b" and playStr "x<CR><LF>y,z" give
' "a$$x##y$$$b$$z".
dim i As Integer,u As Integer,ua As Integer,enumStr As String
Dim fArr() As String
Dim pArr() As String
enumStr=""
if Fun.isNul(fromStr) and Fun.isNul(playStr) then
	transferUrl=""
	exit function
else
	' Any "$$" and "##" the user typed are removed before this code adds them as separators.
	fromStr=Fun.replaceStr(fromStr,"$$","")
	playStr=Fun.replaceStr(Fun.replaceStr(playStr,"##",""),"$$","")
	' LF is dropped and then CR becomes "##", so each line typed in the box becomes one address
	' and the addresses are joined by "##".
	playStr=Fun.replaceStr(playStr,Chr(10),"")
	playStr=Fun.replaceStr(playStr,Chr(13),"##")
	playStr=Fun.trimOuterStr(playStr,"##")
	fromStr=Fun.trimOuterStr(fromStr,",")
	playStr=Fun.trimOuterStr(playStr,",")
	fArr=Split(fromStr,",")
	u=ubound(fArr)
	pArr=Split(playStr,",")
	Ua=ubound(pArr)
	' When the two lists have different counts, Fun.die is called with a message that the source
	' or address is incomplete.
	if u<>ua then
		Fun.die("来源或者地址没有填写完整")
	end if
	' A single pair is joined as it is, without the empty checks and inner "##" trimming that the
	' loop below applies.
	if u=0 then
		transferUrl=Trim(fArr(0)) & "$$" & Trim(pArr(0))
	else
	
			For i=0 To u '循环遍历每个影视
				' A pair with an empty address is left out without a message, while an address
				' with an empty source goes to Fun.die.
				if Not fun.isNul(fArr(i)) and Not fun.isNul(pArr(i)) then
					enumStr=Trim(enumStr) & Trim(fArr(i)) & "$$" & Trim(Fun.trimOuterStr(pArr(i),"##")) & "$$$"
				elseif fun.isNul(fArr(i)) and Not fun.isNul(pArr(i)) then
					Fun.die("来源没有填写完整")
				end if
			Next
		' The last group's trailing "$$$" is removed.
		transferUrl=Fun.trimOuterStr(enumStr,"$$$")
	end if
end if
End Function

'修复采集来源
Function repairUrlForm(vstr As String,formstr As String) As String
' Each non-empty vstr entry is passed to Fun.repairStr together with the id mapped from the
' formstr entry at the same position. Empty entries stay as empty slots, so the output keeps the
' same positions as the input.
dim i As Integer,vMax As String,formMax As String,enumstr As String
dim varr() As String,formarr() As String
enumstr=""
varr=Split(Fun.trimOuterStr(vstr,","),",")
vMax=ubound(varr)
formarr=Split(Fun.trimOuterStr(formstr,","),",")
formMax=ubound(formarr)

If vMax<>formMax Then
Fun.die("未为每个数据选择数据来源")
else
	for i=0 to vMax
		if trim(varr(i))<>"" then
			enumstr=enumstr & Fun.repairStr(varr(i),getReferedId(formarr(i))) & ","
		else
			enumstr=enumstr & ","
		end if
	next
End If
repairUrlForm=Fun.trimOuterStr(enumstr,",")
End Function

''' <summary>
''' The labels are tested in order and the first match wins. Longer labels are placed before the
''' shorter labels they contain, so "土豆高清" gives "hd_tudou" and not "tudou", and "56高清" gives
''' "hd_56" and not "56". When no label matches, the result is "".
''' </summary>
Function getReferedId(str As String) As String
	if InStr(str,"优酷")>0 then
		getReferedId="youku"
		Exit Function
	End If
	If InStr(str,"土豆高清")>0 then
		getReferedId="hd_tudou"
		Exit Function
	End If
	If InStr(str,"土豆")>0 then
		getReferedId="tudou"
		Exit Function
	End If
	If InStr(str,"奇艺")>0 then
		getReferedId="qiyi"
		Exit Function
	End If
	IF InStr(str,"新浪高清")>0 then
		getReferedId="hd_iask"
		Exit Function
	End If
	IF InStr(str,"搜狐高清")>0 then
		getReferedId="hd_sohu"
		Exit Function
	End If
	IF InStr(str,"天线高清")>0 then
		getReferedId="hd_openv"
		Exit Function
	End If
	If InStr(str,"56高清")>0 then
		getReferedId="hd_56"
		exit Function
	End If
	If InStr(str,"56")>0 then
		getReferedId="56"
		exit function
	End If
	If InStr(str,"搜狐")>0 then
		getReferedId="sohu"
		exit function
	End If
	If InStr(str,"新浪")>0 Then
		getReferedId="iask"
		exit function
	End If
	If InStr(str,"六间房")>0 then
		getReferedId="6rooms"
		exit function
	end if
	If InStr(str,"qq")>0 then
		getReferedId="qq"
		exit function
	end If
	If InStr(str,"youtube")>0 then
		getReferedId="youtube"
		exit function
	End If
	If InStr(str,"17173")>0 then
		getReferedId="17173"
		exit function
	End If
	If InStr(str,"ku6视频")>0 then
		getReferedId="ku6"
		exit function
	end If
	If InStr(str,"FLV")>0 then
		getReferedId="flv"
		exit function
	End IF
	If InStr(str,"SWF")>0 then
		getReferedId="swf"
		exit function
	End If
	If InStr(str,"real")>0 then
		getReferedId="real"
		exit function
	End If
	If InStr(str,"media")>0 then
		getReferedId="media"
		exit function
	End if
	If InStr(str,"快播")>0 then
		getReferedId="qvod"
		exit function
	End If
	If InStr(str,"ppstream")>0 then
		getReferedId="pps"
		exit function
	End If
	If InStr(str,"迅播高清")>0 then
		getReferedId="gvod"
		exit function
	End if
	If InStr(str,"远古高清")>0 then
		getReferedId="wp2008"
		exit function
	End If
	If InStr(str,"ppvod高清")>0 then
		getReferedId="ppvod"
		exit function
	End If
	If InStr(str,"播客CC")>0 then
		getReferedId="cc"
		exit function
	End If
	If InStr(str,"皮皮影音")>0 then
		getReferedId="pipi"
		exit function
	End If
	If InStr(str,"激动")>0 then
		getReferedId="joy"
		exit function
	End If
	If InStr(str,"百度影音")>0 then
		getReferedId="bdhd"
		exit function
	end if
	getReferedId=""
End Function	

'清除缓存
Sub ClearCache(CacheName As String)
	' Clears a cache entry only when caching is on, the same switch that loadFileOnCache checks.
	if Template.cacheStart=1 then
	conn.clearCache(CacheName)
	end If
End Sub

'更新分类 移动分类
Sub UpdateTypeMove(ids As String,topid As String)
	' Sets upid to Val(topid) for each selected type id. An id that Fun.isExistStr finds when both
	' values are wrapped in commas is left unchanged, and the commas keep the match to a whole id.
	' A non-numeric topid becomes 0 through Val.
	dim i As Integer
	if fun.isNul(ids)  Then
		Fun.die("请选择需要移动的分类")
	end if
	Dim idArr() As String
	idArr= Split(ids,",")
        For i = 0 To UBound(idArr)
            If Not fun.isExistStr("," & idArr(i) & ",", "," & topid & ",") Then
				conn.db("update {pre}type set {pre}upid=" & Val(topid) & " where {pre}id=" & Val(idArr(i)),"execute")
            end if
		next
End sub

Sub InsertLog(TF As String,des As String)
	' Nothing is logged while the session flag administrator is True.
	If HttpContext.Current.Session("administrator")=True Then
	Else
		dim UserName As String
		' The user name comes from the cookie and falls back to the posted input_name with its
		' quotes removed.
		UserName=Fun.rCookie("pre_username")
		If fun.isNul(UserName) Then
			UserName=Fun.replacestr(Fun.getForm("input_name","post"),"'","")
		End If
		' TF is placed unquoted, so it must be an SQL literal. Text values have their quotes
		' doubled, and SqlNowString supplies the time.
		conn.db("INSERT INTO {pre}Log({pre}Name,{pre}ResultTF,{pre}LoginIP,{pre}LoginTime,{pre}LoginOS,{pre}ScriptName,{pre}des)VALUES ('" & Replace(UserName,"'","''") & "'," & TF & ",'" & Replace(Fun.getIp,"'","''") & "'," & SqlNowString & ",'" & Replace(Fun.SystemWin,"'","''") & "','" & Replace(Fun.getRefer,"'","''") & "','" & Replace(des,"'","''") & "')","execute")
	end if
End Sub

Sub alertMsg(str As String,url As String)
	' Builds an alert followed by a redirect, and either part can be empty. For example "ok" and
	' "a.aspx" give <script>alert('ok');location.href='a.aspx';</script>.
	if url<>"" then url="location.href='" & url & "';"
	If Not Fun.isNul(str) then 
		str="alert('" & str & "');"
	end if
	Fun.echo("<script>" & str & url & "</script>")
End Sub

'删除分类
Sub DeleteTypeDelall(ids As String)
	Dim idArr() As String
	Dim i As Integer,a As Integer
	' An id that still has child types is not deleted and gets Fun.alertMsg instead. The other ids
	' are deleted.
	idArr= Split(ids,",")
	a=ubound(idArr)
    For i = 0 To a
		if isExistSub(idArr(i), "type") then
			Fun.alertMsg("请先删除该分类的子类", Fun.getRefer)
		else
			conn.db("delete from {pre}type where {pre}id=" & Val(idArr(i)),"execute")
        End If
	next
End sub

Function isExistSub(bigType As String, operFlag As String) As Boolean
	Dim num As Integer
' Counts the rows under bigType in the table chosen by operFlag. "help" always counts as existing,
' and any other flag leaves num at 0, which gives False.
Select Case operFlag
		case "type"
			num = conn.db("select count(*) from {pre}type where {pre}upid=" & Val(bigType),"count")
		case "news"
			num = conn.db("select count(*) from {pre}news where {pre}type=" & Val(bigType),"count")
		case "product"
			num = conn.db("select count(*) from {pre}product where {pre}type=" & Val(bigType),"count")
		case "help"
			num = 1
	End Select
	
	If num > 0 Then
		isExistSub = True
	Else
		isExistSub = False
	End If
End Function
'修改分类
Sub UpdateTypeEdit(ttype As String,ids As String)
	Dim idArr() As String
Dim pre_name() As String
Dim pre_enname() As String
Dim pre_sort() As String
Dim pre_template() As String
Dim pre_subtemplate() As String
Dim pre_keyword() As String
Dim pre_des() As String
Dim pre_pic() As String
	Dim pre_name1 As String
Dim pre_enname1 As String
Dim pre_sort1 As String
Dim pre_template1 As String
Dim pre_subtemplate1 As String
Dim pre_keyword1 As String
Dim pre_des1 As String
Dim pre_pic1 As String
Dim sql As String
	' The posted fields are lists joined by "⒜" and are read in parallel with the ids. The loop
	' runs from position 1 to the last id, so each field list needs at least that many entries.
	idArr= Split(ids,",")
	pre_name= Split(Fun.getForm("pre_name","post"),"⒜")
pre_enname= Split(Fun.getForm("pre_enname","post"),"⒜")
pre_sort= Split(Fun.getForm("pre_sort","post"),"⒜")
pre_template= Split(Fun.getForm("pre_template","post"),"⒜")
pre_subtemplate= Split(Fun.getForm("pre_subtemplate","post"),"⒜")
pre_keyword= Split(Fun.getForm("pre_keyword","post"),"⒜")
pre_des= Split(Fun.getForm("pre_des","post"),"⒜")
pre_pic= Split(Fun.getForm("pre_pic","post"),"⒜")
dim i As Integer
for i=1 to ubound(idArr)
pre_name1=pre_name(i)
pre_enname1=pre_enname(i)
pre_sort1=pre_sort(i)
' An empty sort becomes max(sort)+1 within the same type; for example, if the highest sort is 4,
' the new value is 5.
If Fun.isNul(pre_sort1) then pre_sort1=conn.db("select max({pre}sort)+1 from {pre}type where {pre}type=" & Val(ttype),"count")
pre_template1=pre_template(i)
If Fun.isNul(pre_template1) then pre_template1="列表页.html"
pre_subtemplate1=pre_subtemplate(i)
If Fun.isNul(pre_subtemplate1) Then pre_subtemplate1="内容页.html"
' Keyword, description and picture are cut to 255 by getStrByLen.
pre_keyword1=Fun.getStrByLen(pre_keyword(i),255)
pre_des1=Fun.getStrByLen(pre_des(i),255)
pre_pic1=Fun.getStrByLen(pre_pic(i),255)
' A missing id or name stops the run here, and rows updated earlier in the loop stay updated.
if Fun.isNul(idArr(i)) or Fun.isNul(pre_name1) then
	Fun.alertMsg("信息填写不完整，请检查", Fun.getRefer)
	Fun.die("")
End If
	sql="update {pre}type set {pre}name='" & Replace(pre_name1,"'","''") & "',{pre}enname='" & Replace(pre_enname1,"'","''") & "',{pre}sort=" & Val(pre_sort1) & ",{pre}template='" & Replace(pre_template1,"'","''") & "',{pre}subtemplate='" & Replace(pre_subtemplate1,"'","''") & "',{pre}keyword='" & Replace(pre_keyword1,"'","''") & "',{pre}des='" & Replace(pre_des1,"'","''") & "',{pre}pic='" & Replace(pre_pic1,"'","''") & "',{pre}type=" & Val(ttype) & " where {pre}id=" & Val(idArr(i))
	conn.db(sql,"execute")
next
End Sub
'添加分类
Sub InsertTypeAdd(ttype As Integer)
Dim pre_name As String
Dim pre_enname As String
Dim pre_sort As String
Dim pre_template As String
Dim pre_subtemplate As String
Dim pre_keyword As String
Dim pre_des As String
Dim pre_pic As String
Dim pre_upid As String
	' Name and enname are required. The templates get default names when they are empty.
	pre_name=Fun.getForm("pre_name","post")
pre_upid=Fun.getForm("pre_upid","post")
pre_enname=Fun.getForm("pre_enname","post")
pre_pic=Fun.getForm("pre_pic","post")
pre_template=Fun.getForm("pre_template","post")
If Fun.isNul(pre_template) Then pre_template="列表页.html"
pre_subtemplate=Fun.getForm("pre_subtemplate","post")
If Fun.isNul(pre_subtemplate) Then pre_subtemplate="内容页.html"
If Fun.isNul(pre_name) or Fun.isNul(pre_enname) then
	Fun.alertMsg("信息填写不完整，请检查", Fun.getRefer)
	Fun.die("")
End If
pre_sort=Fun.getForm("pre_sort","post")
' An empty or non-numeric sort becomes "1", which lets it be placed unquoted in the insert.
if Fun.isNul(pre_sort) then pre_sort="1"
if Not Fun.isNum(pre_sort) then pre_sort="1"
pre_keyword=Fun.getStrByLen(Fun.getForm("pre_keyword","post"),255)
pre_des=Fun.getStrByLen(Fun.getForm("pre_description","post"),255)
	conn.db("insert into {pre}type({pre}name,{pre}enname,{pre}sort,{pre}template,{pre}upid,{pre}keyword,{pre}des,{pre}type,{pre}subtemplate,{pre}pic)values('" & Replace(pre_name,"'","''") & "','" & Replace(pre_enname,"'","''") & "'," & pre_sort & ",'" & Replace(pre_template,"'","''") & "'," & Val(pre_upid) & ",'" & Replace(pre_keyword,"'","''") & "','" & Replace(pre_des,"'","''") & "'," & ttype & ",'" & Replace(pre_subtemplate,"'","''") & "','" & Replace(pre_pic,"'","''") & "')","execute")
End Sub
'隐藏与显示分类
Sub UpdateTypeHide(hide As String,ids As String)
	Dim idArr() As String
	Dim i As Integer
	' Writes Val(hide) to every listed id, so a non-numeric flag is stored as 0.
	idArr= Split(ids,",")
	for i = 0 To UBound(idArr)
		conn.db("update {pre}type set {pre}hide=" & Val(hide) & " where {pre}id=" & Val(idArr(i)),"execute")
	next
End Sub
'删除文件
Sub delFile(filePath As String)
	Fun.delFile(filePath)
End Sub

'资金收支: 会员 {pre}Money 按 InOrOut(1收入 2支出)增减 Money, 并记一条资金明细 {pre}LogMoney
Function MoneyInOrOut(UserName As String,ClientName As String,Money As String,MoneyType As String,InOrOut As String,PayTime As String,OrderID As String,Inputer As String,Remark As String,ChannelID As String,InfoID As String,flag As String) As Boolean
	' Returns False before any write when Money is not numeric or InOrOut is neither "1" nor "2".
	If Not Fun.isNum(Money) Or (InOrOut<>"1" And InOrOut<>"2") Then
		MoneyInOrOut=False
		Exit Function
	End If
	' A PayTime that is not a date is replaced with the current time.
	If Not IsDate(PayTime) Then PayTime=Now()
	' InOrOut picks the sign, and the values are passed as "?" parameters. For example Money "50"
	' with InOrOut "2" runs Money=Money-50 for that user. The balance update and the log insert
	' are two separate statements.
	conn.db("update {pre}User set {pre}Money={pre}Money" & IIf(InOrOut="1","+","-") & "? where {pre}Name=?","execute",CDbl(Money),UserName)
	conn.db("insert into {pre}LogMoney({pre}UserName,{pre}ClientName,{pre}Money,{pre}MoneyType,{pre}IncomeOrPayOut,{pre}PayTime,{pre}OrderID,{pre}Inputer,{pre}Remark,{pre}ChannelID,{pre}InfoID,{pre}IP,{pre}LogTime) values(?,?,?,?,?,?,?,?,?,?,?,?,?)","execute", _
		UserName,ClientName,CDbl(Money),Val(MoneyType),Val(InOrOut),CDate(PayTime).ToString("yyyy-MM-dd HH:mm:ss"),OrderID,Inputer,Remark,Val(ChannelID),Val(InfoID),Fun.getIp(),Now().ToString("yyyy-MM-dd HH:mm:ss"))
	MoneyInOrOut=True
End Function

' 转换Japan encode: 日文假名(U+3040-U+30FF)换成 &#编码;
Public Function japanEncode(str As String) As String
' Each kana from U+3040 to U+30FF becomes a decimal numeric reference, so "ア" (U+30A2) becomes
' "&#12450;". Kanji and other text are left as they are, and str & "" turns Nothing into "".
japanEncode=Regex.Replace(str & "","[\u3040-\u30FF]",Function(m As Match) "&#" & AscW(m.Value) & ";")
End Function
'跳转
Function SkipLink(filename As String) As String
	dim Var() As String,Cur As String,Var2() As String,Cur2 As String,i As String
	' The result is filename with spaces removed and its comma entries joined by single spaces, so
	' "a.txt, b.txt" gives "a.txt b.txt".
	Cur=getCurId(filename) : Var=Split(Fun.replaceStr(filename," ",""),",")
	i=Template.Arr(1) : Var2=Split(Fun.replaceStr(i," ",""),",")
	Cur2=""
	If IsArray(Var) And IsArray(Var2) Then
		Cur2=Join(Var," ")
	End If
	 SkipLink=Cur2
  End Function
'告诉前台当前展现栏目编号
Function getCurId(filename As String) As String
	dim i As String,Var() As String
	' Template.Arr(2) is used as an index into the comma list, and a non-numeric value becomes 0.
	' The entry is returned only when it ends in ".txt", and otherwise the result is -1. For
	' example "a.txt,b.html" with index 1 gives "-1".
	Var=Split(filename,",") : i=Template.Arr(2) : i=CInt(IIf(Fun.isNum(i),i,0))
	 If CDbl(i)<=Ubound(Var) Then
	 	 getCurId=Var(i)
		 If Right(getCurId,4)=".txt" Then
		 Exit Function
		 End If
	 End if
	 getCurId=-1
end Function

End Class
