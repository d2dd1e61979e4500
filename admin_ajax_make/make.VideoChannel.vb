Imports MainClass
Imports MainClass_Global
Imports System.Web
Imports admin_fun
Partial Public Class make
	'生成视频所有分类第一页
    Public Sub MakeVideoAllChannel()
	'同时生成单个视频分类所有分页
		HttpContext.Current.Response.CacheControl="no-cache"
		HttpContext.Current.Server.ScriptTimeout = 99999
		Dim status,msg,nowCount,channelCount,channelArrNumb2,channelArrNumb3,channelArrNumb4,makeFilePath,FilePath As String
		status=true
		msg=""
		nowCount = Template.Arr(1)
	    channelCount = Template.Arr(2)
		channelArrNumb3 = Template.Arr(3)
		channelArrNumb4 = Template.Arr(4)
		channelArrNumb2 = Template.Arr(5)
	    
		if Fun.isNul(channelArrNumb3) then channelArrNumb3 = 0
        if Fun.isNum(channelArrNumb3) then channelArrNumb3=clng(channelArrNumb3) else  status=false:msg="请选择视频分类"
		if Fun.isNul(channelArrNumb4) then channelArrNumb4 = 0
		if Fun.isNum(channelArrNumb4) then channelArrNumb4=clng(channelArrNumb4) else status=false :msg="请输入数字。"
		if status AndAlso (channelArrNumb4 > 0 and channelArrNumb3 = 0) then status=false:msg="请选择视频分类"
		If status=true Then
			If Fun.isNum(nowCount) Then nowCount=clng(nowCount) else nowCount=1
	        If Fun.isNum(channelCount) Then channelCount=clng(channelCount) else channelCount=1
			' Proceeds when no page limit is set (0) or the current page is still within it; 0
			' means all pages.
			if clng(channelArrNumb4) >= clng(channelCount) or channelArrNumb4=0 then
	            dim channelArrNumbArr() As String, channelArrNumbCount As String,channelZiLanmuID As String
	            channelArrNumbArr=split(Template.getTypeIds(channelArrNumb3,0),",")
	            channelArrNumbCount=Ubound(channelArrNumbArr)
	            ' nowCount is a 1-based position in the category id list, so passing Ubound+1
	            ' means every category is done.
	            if clng(nowCount - 1) > clng(channelArrNumbCount) then
		            Call fun.echo("已完成")
				  	' The mode in Arr(5) picks which follow-up job runs once all categories are
				  	' finished.
				  	IF channelArrNumb2="site" or channelArrNumb2="video" then call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>",0,"?MakeVideoAllArticle/////"&channelArrNumb2 &".html")
					IF channelArrNumb2="VideoDay" or channelArrNumb2="SiteDay" then call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>",0,"?MakeVideoDaysView/1////"&channelArrNumb2 &".html")
		      Else
			    channelZiLanmuID=channelArrNumbArr(nowCount - 1)
                If channelZiLanmuID="0" AndAlso nowCount <= clng(channelArrNumbCount) then 
				      nowCount=nowCount+1
					  channelZiLanmuID=channelArrNumbArr(nowCount - 1)
					  End if
                If Fun.isNul(channelZiLanmuID) then
                  Call fun.echo("分类丢失")
                   else
				  
				  Call Template.requestArrey("list/"&channelZiLanmuID &"/"&channelCount)
				            Call Template.parseIndex("/"&Template.sitePath &"template/"&Template.defaultTemplate &"/"&Template.templateFileFolder &"/"&Template.VideoTemplatePath)
                   ' Page 1 is written as list/ID plus fileSuffix; later pages go under
                   ' list/ID/page.
                   if channelCount=1 then makeFilePath="/"&Template.sitePath &"video/list/"&channelZiLanmuID &Template.fileSuffix else makeFilePath="/"&Template.sitePath &"video/list/"&channelZiLanmuID &"/"&channelCount &Template.fileSuffix
		         ' Example: allPages 3 and channelCount 3 moves to the next category at page 1;
		         ' channelCount 2 moves to page 3.
		         if channelCount>=Template.allPages then nowCount=nowCount+1:channelCount=1 else channelCount=channelCount+1
	             FilePath= "/"&Template.sitePath &"video/index.asp?list/"&channelZiLanmuID &Template.fileSuffix
		         if Template.allPages>30 or instr(Template. Content,FilePath)>0  then 
				    nowCount=nowCount+1:channelCount=1
				    call Fun.echo("动态列表页不生成："&"<a href='"&FilePath &"' target=""_blank"">"&FilePath &"</a><br/>")
		         else
		              call Template.createTextFile(Template. Content,makeFilePath,"")	
	                       call Fun.echo("已生成栏目页：<a href='"&makeFilePath &"' target=""_blank"">"&makeFilePath &"</a><br/>")
		          End if
			   Call Template.requestArrey("")
			   ' Chains to the next step with the advanced position; Arr(3) and Arr(4) are passed
			   ' on unchanged.
			   Call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>暂停0秒后继续生成",0,"?"&Template.Arr(0)&"/"&nowCount &"/"&channelCount &"/"&Template.Arr(3)&"/"&Template.Arr(4)&"/"&channelArrNumb2 &".html")
		       End if
	         End if
			Else
			  call Fun.echo("部分栏目页已生成")
			End if
				    	    
		Else
		Call Fun.echo(msg)
           End if
    End Sub

End Class
