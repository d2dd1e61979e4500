' Generates static HTML list pages for video categories, one page per request, then chains to
' itself through makeNextChannel with an updated URL. The request state comes from Template.Arr:
' the position in the category list, the page number, the root type id, the maximum page and a run
' type. Each call renders the video template for the current category and page, then either writes
' the file or skips the category, and advances the counters. When the category list is exhausted,
' it hands off to a follow-up step chosen by makeType.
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
		Dim status,msg,nowCount,pageNo,makeType,typeId,maxPage,makeFilePath,FilePath As String
		status=true
		msg=""
		nowCount = Template.Arr(1)
	    pageNo = Template.Arr(2)
		typeId = Template.Arr(3)
		maxPage = Template.Arr(4)
		makeType = Template.Arr(5)
	    
		if Fun.isNul(typeId) then typeId = 0
        if Fun.isNum(typeId) then typeId=clng(typeId) else  status=false:msg="请选择视频分类"
		if Fun.isNul(maxPage) then maxPage = 0
		if Fun.isNum(maxPage) then maxPage=clng(maxPage) else status=false :msg="请输入数字。"
		' A page limit requires a specific category, so typeId 0 with maxPage 5 fails validation.
		if status AndAlso (maxPage > 0 and typeId = 0) then status=false:msg="请选择视频分类"
		If status=true Then
			If Fun.isNum(nowCount) Then nowCount=clng(nowCount) else nowCount=1
	        If Fun.isNum(pageNo) Then pageNo=clng(pageNo) else pageNo=1
			' maxPage 0 means no limit; otherwise the run stops once pageNo passes maxPage.
			if clng(maxPage) >= clng(pageNo) or maxPage=0 then
	            dim classIds() As String, maxIndex As String,channelZiLanmuID As String
	            classIds=split(Template.getTypeIds(typeId,0),",")
	            maxIndex=Ubound(classIds)
	            ' nowCount is a 1-based index into classIds, so a value past Ubound means every
	            ' category is done.
	            if clng(nowCount - 1) > clng(maxIndex) then
		            Call fun.echo("已完成")
				  	IF makeType="site" or makeType="video" then call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>",0,"?MakeVideoAllArticle/////"&makeType &".html")
					IF makeType="VideoDay" or makeType="SiteDay" then call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>",0,"?MakeVideoDaysView/1////"&makeType &".html")
		      Else
			    channelZiLanmuID=classIds(nowCount - 1)
                ' An entry of "0" is skipped once, and only when a following entry exists.
                If channelZiLanmuID="0" AndAlso nowCount <= clng(maxIndex) then 
				      nowCount=nowCount+1
					  channelZiLanmuID=classIds(nowCount - 1)
					  End if
                If Fun.isNul(channelZiLanmuID) then
                  Call fun.echo("分类丢失")
                   else
				  
				  Call Template.requestArrey("list/"&channelZiLanmuID &"/"&pageNo)
				            Call Template.parseIndex("/"&Template.sitePath &"template/"&Template.defaultTemplate &"/"&Template.templateFileFolder &"/"&Template.VideoTemplatePath)
                   ' Page 1 is written to list/<id><suffix>, and later pages to
                   ' list/<id>/<page><suffix>.
                   if pageNo=1 then makeFilePath="/"&Template.sitePath &"video/list/"&channelZiLanmuID &Template.fileSuffix else makeFilePath="/"&Template.sitePath &"video/list/"&channelZiLanmuID &"/"&pageNo &Template.fileSuffix
		         ' Example: allPages 3 and pageNo 3 moves to the next category at page 1;
		         ' pageNo 2 moves to page 3.
		         if pageNo>=Template.allPages then nowCount=nowCount+1:pageNo=1 else pageNo=pageNo+1
	             FilePath= "/"&Template.sitePath &"video/index.asp?list/"&channelZiLanmuID &Template.fileSuffix
		         ' A category with more than 30 pages, or whose content links to its dynamic list
		         ' URL, is skipped whole, which overrides the advance above and jumps to the next
		         ' category at page 1.
		         if Template.allPages>30 or instr(Template. Content,FilePath)>0  then 
				    nowCount=nowCount+1:pageNo=1
				    call Fun.echo("动态列表页不生成："&"<a href='"&FilePath &"' target=""_blank"">"&FilePath &"</a><br/>")
		         else
		              call Template.createTextFile(Template. Content,makeFilePath,"")	
	                       call Fun.echo("已生成栏目页：<a href='"&makeFilePath &"' target=""_blank"">"&makeFilePath &"</a><br/>")
		          End if
			   Call Template.requestArrey("")
			   ' The next URL carries the advanced nowCount and pageNo but the original typeId and
			   ' maxPage, so the chain resumes where this call stopped.
			   Call makeNextChannel ("<br/>"&Fun.getRunTime &"<br/>暂停0秒后继续生成",0,"?"&Template.Arr(0)&"/"&nowCount &"/"&pageNo &"/"&Template.Arr(3)&"/"&Template.Arr(4)&"/"&makeType &".html")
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
