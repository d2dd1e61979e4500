' Downloads remote video images ten at a time, saving each returned local path into its record,
' then reloads to repeat or reports completion.
Partial Class content
    '下载视频图片到本地
    Sub DownVideoPic()
        Dim flag As String : flag = False
        Dim i As Integer
        Dim rs As Object
        rs = conn.db("select {pre}id,{pre}name,{pre}pic,{pre}datetime from {pre}video where {pre}pic like '%http://%' and {pre}recycle=0 order by {pre}datetime desc", "records3")
        rs.pagesize = 10
        If Not rs.eof Then
            rs.absolutepage = 1
            Fun.echo("<font color=red>1/" & rs.pagecount & "页数据每页10条</font><br/>")
            For i = 1 To 10
                Fun.echo("正在下载数据<font color=red>" & rs(1) & "</font>的图片...<br/>")
                ' Target is video/, the record's datetime as yyyymm, then its id.
                rs(2) = conn.downSinglePic(rs(2), "video/" & Fun.ReplaceTime(rs(3), "yyyymm") & "/" & rs(0))
                rs.update()
                rs.movenext()
                ' flag is True only when records remain after this batch.
                If rs.eof Then
                    flag = False
                    Exit For
                Else
                    flag = True
                End If
            Next
        End If
        rs.close()
        rs = Nothing
        If flag Then
            conn.makeNextChannel("<br/>" & conn.getRunTime & "<br/>暂停0秒后继续下载", 0, "?" & Template.Arr(0) & ".html")
        Else
            Fun.echo("恭喜，所有资源库图片已经成功下载到本地")
        End If
    End Sub
End Class
