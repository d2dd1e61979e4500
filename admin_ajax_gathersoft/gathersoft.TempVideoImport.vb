Imports System.Web
Imports admin_fun

Partial Public Class gathersoft
'========================================
'采集临时库
'========================================
Sub TempVideoImport()
Dim Rs As Object,ArrWhere() As String,ArrSpID() As String,UrlParam As String,typename As String
Dim rCount As String,pCount As String,fields As String,WhereStr As String,SpID As String,recnumTemp As Integer
Dim sType As String
' Rs first holds the temp-database connection and is then replaced by the recordset that
' connection returns.
Rs=Collect.ConnectTempDataBase()
ArrSpID=New String() {}
ArrWhere=New String() {}
UrlParam=""

Dim ImportRange As String:ImportRange=Template.Arr(1)

sType=Fun.Str2Num(Fun.getForm("type","post"))
rCount=Fun.Str2Num(Fun.getForm("rCount","post"))
pCount=Fun.Str2Num(Fun.getForm("pCount","post"))
typename=Fun.getForm("typename","post")
fields=","&Fun.replaceStr(Fun.getForm("fields","post")," ","")&","
Dim Page As Integer
if ImportRange<>"" then
  Page=Fun.Str2Num(Template.Arr(2))
  Page=IIf(Page<1,1,Page)
  ' Only the exact upper-case "ALL" selects every row; any other range adds the inbase=0
  ' condition.
  if ImportRange<>"ALL" then Collect.Push(ArrWhere,"{pre}inbase=0")

  if not(Fun.isNul(typename)) then Collect.Push(ArrWhere,"{pre}typename='" & Replace(typename,"'","''") & "'")
  WhereStr=Join(ArrWhere," AND ")
  WhereStr=IIf(WhereStr<>"" ," WHERE "  , "") & WhereStr
  Rs=Rs.db("SELECT {pre}id FROM {pre}tempVideo"&WhereStr,"records1")
  Rs.pageSize=250
  Dim setSize As Integer=Rs.recordcount
  ' Totals posted by earlier pages are reused; the recordset counts fill in only when zero is
  ' posted.
  rCount=IIf(rCount>0,rCount, Rs.recordcount)
  pCount=IIf(pCount>0,pCount, Rs.pagecount)
  If Not Rs.EOF Then
    Rs.absolutepage=Page
    ' Collects at most 250 ids from the requested page, stopping early at the end of the
    ' recordset.
    for recnumTemp=1 to Rs.pageSize
      if Rs.EOF then exit for
      Collect.Push(ArrSpID,CLng(Rs(0)))
      Rs.movenext()
    next
  End if
  Rs.Close() : Rs=Nothing
  If UBound(ArrSpID)<>-1 then
    Fun.echo("正在导入数据,当前是第<font color='red'>"&Page &"</font>页,共<font color='red'>"&pCount &"</font>页,共<font color='red'>"&rCount &"</font>部数据<hr />")
    ImportTempVideo(ArrSpID,sType,fields)
    ' A script redirect reloads after 3000 ms with the page that NextImportPage picks; an empty
    ' page instead ends the chain with the done message.
    Fun.echo("<br>暂停3秒后继续导入<script language=""javascript"">setTimeout(function (){location.href='?"&Template.Arr(0)&"/"& ImportRange &"/"&NextImportPage("tempVideo",WhereStr,setSize,Page)&".html';},3000);</script>")
else
    Fun.echo("导入完成")
end if
Else
  SpID=Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
  if Fun.isNul(SpID) then
    ' With no ids selected, an alert is shown and the request stops.
    Fun.alertMsg("请选择数据",UrlParam)
    Fun.die("")
  end if
  ImportTempVideo(Split(SpID,","),sType,fields)
  ' The logged count is the number of comma-separated ids, so "3,5,9" logs 3.
  admin.InsertLog(1,"采集→新闻临时库→导入" & (UBound(Split(SpID,",") ,1)+1) & "个选中数据（新闻ID为："& SpID & "）")
  Fun.alertMsg("",UrlParam)
end if
end Sub


End Class
