Partial Public Class gathersoft

	Sub GProgress(ByVal a As String, ByVal b As String, ByVal c As String)'进度
		On Error Resume Next
		With gES
		   Dim pageset, percent, donesize, totalsize, leavetime, passtime, leftsize, allsize, passsecond As String
		   pageset = .Item("pageset")
		   If IsDate(GP.startTime) = False Then GP.startTime = Now()
		   totalsize = CStr(GP.count)
		   totalsize = IIf(totalsize = 0, 1, totalsize)
		   donesize = b - totalsize + 1
		   '如果是所有地址一起采，那么任务集数应该计算为地址数而不是已经完成数，否则时间计算有错误
		   leftsize = (totalsize - TK1.Count) + _
		   ((GP.itemsize - TK2.count)/GP.itemsize)
		   allsize = Math.Round(((leftsize*GP.itemsize)/(leftsize/ totalsize))) + (a)
		   passsecond = CStr(DateDiff("s" , GP.startTime , Now()))
		   passtime = s2time(passsecond)
		   leavetime = s2time(CStr(CLng(CLng(passsecond/donesize) * (allsize-donesize))))
		   percent = Math.Round((donesize / allsize) * 100)
		   Fun.echo("<hr style=""border:1px solid #DEEFFA"" /> " & _
		   "<table><tr><td nowrap>项目: <font color='red'>" & System.Web.HttpUtility.HtmlEncode(CStr(.item("itemname"))) & "</font></td>" & _
		   "<td nowrap>" & _
		   "地址: <a href=""javascript:"" onclick=""window.open('" & System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(c)) & "','_blank');"">" & _
		   "<font color='red'>" & System.Web.HttpUtility.HtmlEncode(c) & "</font>" & _
		   "</a>" & _
		   "</td>" & _
		   "</tr>" & _
		   "</table>" & _
		   "<table>" & _
		   "<tr>" & _
		   "<td>进度:</td>" & _
		   "<td width=230>" & _
		   "<table width=150 border=0 cellpadding=0 cellspacing=0 style='float:left'>" & _
		   "<tr>" & _
		   "<td bgcolor=#0000FF height=12 align=right width='" & percent & "%'></td>" & _
		   "<td bgcolor=red width='" & (100-percent) &"%'></td>" & _
		   "</tr>" & _
		   "</table>" & percent & "%" & _
		   "</td>" & _
		   "<td>" & _
		   "统计：<font color=red>" & donesize & "/" & allsize & "</font>&nbsp;&nbsp;" & _
		   "待采列表 <font color=red>" & TK1.count & "/" & totalsize & "</font>&nbsp;&nbsp;" & _
		   "待采内容 <font color=red>" & TK2.count + 1 & "/" & GP.itemsize & "</font>&nbsp;&nbsp;" & _
		   "剩余时间 <font color=red>" & leavetime & "</font>&nbsp;&nbsp;" & _
		   "已用时间 <font color=red>" & passtime & "</font>" & _
		   "</td>" & _
		   "</tr>" & _
		   "</table>" & _
		   "<hr style=""border:1px solid #DEEFFA"" />")
		   If pageset = 1 Or pageset = 3 Then
		      If TK2.Count = 0 Then
			  	Call InitTask()
			  End If
		   End If
		   
		End With
	End Sub

	Sub GComplete()
		' A page counter of "true" restarts at 0, so the next page is 1.
		If Template.Arr(2) = "true" Then Template.Arr(2) = 0
		Template.Arr(2) = CLng(Template.Arr(2)) + 1
		If getCurId(Template.Arr(1)) = "-1" Then
			Fun.Die("采集完成")
		End If
		If gES("picmode") = 1 Then '图片本地化采集
			Collect.FreeMappingFile(GP.ID)
		End If
		If GP.mode <> 0 Then
			fun.die("<script>setTimeout(function (){location='?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & ".html'},Math.max(1*100,250));</script>")
		End If
	End Sub

	Sub TKError(ByVal n As String, ByVal des As String, ByVal url As String)
		Fun.echo(n & "," & des & "," & System.Web.HttpUtility.HtmlEncode(url))
	End Sub
End Class
