Imports System.Web
Imports system.Text.RegularExpressions
Imports system.text
Imports MainClass
 
Partial Public Class gathersoft
'图片信息入库
Public Sub TempPhotoImport(Optional ByVal tbl As String = "tempPhoto")
    Dim ImportRange As String = Template.Arr(1)
    Dim WhereArr() As String = New String() {}
    Dim idArr() As String = New String() {}
    Dim AbsolutePage, i As Integer
    Dim ChooseType, rCount, PageCount, vtype, fields, idStr As String
    Dim Rs As Object
    vtype=Fun.Str2Num(Fun.getForm("type","post"))
    rCount=Fun.Str2Num(Fun.getForm("rCount","post"))
    PageCount=Fun.Str2Num(Fun.getForm("pCount","post"))
    ChooseType=Fun.getForm("typename","post")
    fields=","& Fun.replaceStr(Fun.getForm("fields","post")," ","") &","
    ' A non-empty Template.Arr(1) runs the paged batch import; an empty one imports only the ids
    ' posted in pre_id.
    If ImportRange<>"" Then
        AbsolutePage=Fun.Str2Num(Template.Arr(2))
        If AbsolutePage<1 Then AbsolutePage=1
        ' Unless "all" is given, only staged rows with inbase=0 are selected.
        If ImportRange<>"all" Then
            Collect.Push(WhereArr,"{pre}inbase=0")
        End If
        ' Single quotes are doubled because the type name goes inside a SQL string literal.
        If Not Fun.isNul(ChooseType) Then Collect.Push(WhereArr,"{pre}typename='"& Replace(ChooseType,"'","''") &"'")
        idStr=Join(WhereArr," AND ")
        idStr=IIf(idStr<>"", " WHERE ",  "") &idStr
        Rs=conn.db("SELECT {pre}id FROM {pre}" & tbl & idStr,"records1")
        Rs.pageSize=250
        Dim SetSize As Integer = Rs.recordcount
        ' Totals posted back from earlier pages are reused; the recordset counts are used only
        ' when zero is posted.
        rCount=IIf(rCount>0,rCount,Rs.recordcount)
        PageCount=IIf(PageCount>0,PageCount,Rs.pagecount)
        If Not Rs.EOF Then
            Rs.absolutepage=AbsolutePage
            For i=1 To Rs.pageSize
                If Rs.EOF Then Exit For

                Collect.Push(idArr,CLng(Rs(0)))
                Rs.movenext()
            Next
        End If
        Rs.Close() : Rs =Nothing
        If UBound(idArr)<> - 1 Then
            Fun.echo("正在导入数据,当前是第<font color='red'>"& AbsolutePage &"</font>页,共<font color='red'>" & PageCount &"</font>页,共<font color='red'>"& rCount &"</font>条数据<hr/>")
            If tbl="tempnews" Then ImportTempNews(idArr,vtype,fields) Else ImportTempPhoto(idArr,vtype,fields)
            ' The next page is requested after 3000 ms.
            conn.makeNextChannel("<br/>"& conn.getRunTime() & " 暂停3秒后继续导入",3000,"?"& Template.Arr(0) & "/"& Template.Arr(1)&"/"&NextImportPage(tbl,idStr,SetSize,AbsolutePage) &".html")
        Else
            Fun.echo("导入完成")
        End If
    Else
        idStr=Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
        If Fun.isNul(idStr) Then Fun.die("请选择数据")
        If tbl="tempnews" Then ImportTempNews(Split(idStr,","),vtype,fields) Else ImportTempPhoto(Split(idStr,","),vtype,fields)
        ' The logged count is the number of comma-separated ids, e.g. "3,5,9" logs 3.
        Call admin.InsertLog(1,"采集→图片采集数据库→导入" & UBound(Split(idStr,","))+1 &"个选中数据（新闻ID为："& idStr &"）")
        Fun.alertMsg("",Fun.getRefer())
    End If 
End Sub

''' <summary>
''' The page a batch import asks for next. Imported rows leave an inbase=0 set and the rows after
''' them move up, so while a page shrinks the set the same page is read again; a page that imports
''' nothing (no allowed category, or "all", whose set keeps its rows) is passed, so every run ends.
''' </summary>
Private Function NextImportPage(ByVal tbl As String, ByVal where As String, ByVal setSize As Integer, ByVal page As Integer) As Integer
    Dim rs As Object = conn.db("SELECT {pre}id FROM {pre}" & tbl & where, "records1")
    NextImportPage = IIf(rs.recordcount < setSize, page, page + 1)
    rs.Close()
End Function
End Class
