Partial Public Class content
	Sub MakeThumbnail()
		dim finished As Boolean    :finished	= false
		dim i As Integer
		dim iPage As String
		dim strSql As String		:strSql		= "select {pre}id,{pre}pic,{pre}datetime,{pre}name from {pre}Photo where {pre}recycle=0 and {pre}pic not LIKE '%http://%'"
		dim RS			:RS		= conn.db(strSql, "records3")
		RS.pagesize	= 5

				' An empty Arr(3) means page 1; the follow-up URL carries iPage + 1, so page 3
				' leads to ".../4.html".
				iPage	= Template.Arr(3)
		if Fun.isNul(iPage) then
			iPage	= 1
		else
			iPage	= clng(iPage)
		end if
		' A page past the end leaves the set at EOF, which ends the run.
		RS.absolutepage	= iPage
		if not RS.eof then
			Fun.echo("正在开始生成图片,当前是第<font color='red'>" & iPage & "</font>页,共<font color='red'>" & RS.pagecount & "</font>页，每页5条<hr/>")
			for i = 1 to 5
				Fun.echo(i & ":正在生成数据<font color=red>" & RS(3) & "</font>的图片...<br/>")
				RS(1) = conn.MakePhoto116x86(RS(1), RS(2), RS(0), Template.Arr(1), Template.Arr(2))

				RS.update
				RS.movenext
				' Reaching the end inside the batch marks the run finished, so no follow-up
				' request is scheduled.
				if RS.eof then
					finished = true
					Exit For
				end if
			next
		else
			finished = true
		end if
		if finished then
			Fun.echo("全部搞定")
		else
			conn.makeNextChannel("<br/>" & conn.getRunTime & "<br/>暂停0秒后继续下载", 0, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & "/" & iPage + 1 & ".html")
		end if
		RS.close
		RS	= nothing
	End Sub
	Sub DownPhotoPic()
		dim hasMore As Boolean	: hasMore	= false
		dim i As Integer
		dim strSql As String		: strSql	= "select {pre}id,{pre}name,{pre}pic,{pre}datetime from {pre}photo where {pre}recycle=0 and {pre}pic like '%http://%' order by {pre}Addtime desc"
		dim RS			: RS	= conn.db(strSql, "records3")
					RS.pagesize	= 5
		if not RS.eof then
					RS.absolutepage	= 1
					Fun.echo("1/" & RS.pagecount & "页数据每页5条<br/>")
			for i = 1 to 5
				Fun.echo(i & ":正在下载数据<font color=red>" & RS(1) & "</font>的图片...<br/>")
				RS(2) = conn.downSinglePic(RS(2), "photo/" & Fun.ReplaceTime(RS(3), "yyyymm") & "/" & RS(0))	'更新到下载好的文件路径
				RS.update
				RS.movenext
				if RS.eof then
					Exit for
				end if
			next
			' This stays true only when all five rows were processed and another row follows.
			hasMore = not RS.eof
		end if
		RS.close
		RS		= nothing

		' hasMore means rows follow this batch, so another request follows; the last batch reaches
		' the success message.
		if hasMore then
			conn.makeNextChannel("<br/>" & conn.getRunTime & "<br/>暂停0秒后继续下载", 0, "?" & Template.Arr(0) & ".html")
		else
			Fun.echo("恭喜，所有资源库图片已经成功下载到本地")
		end if
	End Sub
End Class
