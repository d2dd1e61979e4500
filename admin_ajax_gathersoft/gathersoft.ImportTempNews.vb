' Imports gathered news rows from the tempnews table into the news table, one line of HTML
' feedback per row. ImportTempNews loads the selected temp rows, settles each row's category, then
' either inserts a new news row or updates the news row that has the same name. JoinIds turns the
' incoming ids into a numeric IN list and TypeIdList supplies the category ids a row may use.
' SqlText doubles quotes in every text value placed into the SQL strings.
Partial Public Class gathersoft
Public Sub ImportTempNews(idsArray As String(), vtype As String, fields As String)
    Dim i As Integer, sql, s, newsName As String
	Dim rs As Object, kindid As String
	Dim typeIds As String
	Dim whereStr As String
	Dim vname As String
	' Fetched once before the loop; every row's category is checked against this comma-wrapped
	' list.
	typeIds = TypeIdList(1)
    Dim arr() As String
        Dim TempNews As String(,)
        ' Only entries that parse as whole numbers reach the IN clause; if none remain, nothing is
        ' imported.
        Dim idList As String = JoinIds(idsArray)
        If Not (UBound(idsArray) = -1) AndAlso idList <> "" Then
            ' The "array" result is indexed (column, row) in SELECT order: 0 id, 1 keyword, 4
            ' name, 6 type, 7 pic, 8 author, 9 outline, 10 des, 11 addtime, 12 from, 19 commend,
            ' 21 note, 23 fromurl.
            TempNews = conn.db("SELECT {pre}id,{pre}keyword,{pre}hit,{pre}letter,{pre}name,{pre}color,{pre}type,{pre}pic,{pre}author,{pre}outline,{pre}des,{pre}addtime,{pre}from," & _
                "{pre}dayhit,{pre}weekhit,{pre}monthhit,{pre}enname,{pre}datetime,{pre}recycle,{pre}commend,{pre}vid," & _
                "{pre}note,{pre}score,{pre}fromurl" & _
                " FROM {pre}tempnews" & _
                " WHERE {pre}id IN (" & idList & ") ORDER BY {pre}addtime ASC", "array")
            For i = 0 To UBound(TempNews, 2)
                whereStr = ""
                sql = ""
                arr = New String() {}
                newsName = TempNews(4, i)
				' A positive vtype forces one category on every row; otherwise the row keeps its
				' own gathered type.
				kindid = IIf(vtype > 0, vtype, TempNews(6, i))
                whereStr = whereStr & " or {pre}name ='" & SqlText(newsName) & "' "
                ' The clause is built with a leading " or" and then trimmed, leaving a single
                ' exact-name match.
                whereStr = Fun.trimOuterStr(whereStr, " or")
                vname = ""
                s = "select top 1 {pre}id,{pre}type,{pre}pic from {pre}news where " & whereStr
                rs = conn.db(s, "execute")
                If Not rs.eof Then
                    ' A zero category falls back to the type of the existing news row with the
                    ' same name.
                    kindid = IIf(kindid <> 0, kindid, rs(1))
                End If
                ' The lookup needs commas on both sides: with ",3,7," a kindid of 7 matches ",7,",
                ' but 5 finds nothing and becomes 0.
                If InStr(typeIds, "," & kindid & ",") = 0 Then kindid = 0 Else If Fun.isNul(kindid) Then kindid = 0
                If kindid > 0 Then
                    TempNews(4, i) = Fun.getStrByLen(TempNews(4, i), 255)
                    TempNews(8, i) = Fun.getStrByLen(TempNews(8, i), 80)
                    ' vname stays empty here, so letter and enname are written as empty strings.
                    ' recycle is stored as 0.
                    If rs.eof Then
                    sql = "insert into {pre}news({pre}keyword,{pre}hit,{pre}letter,{pre}name,{pre}color,{pre}type,{pre}pic,{pre}author,{pre}outline,{pre}des,{pre}addtime,{pre}from," & _
                    "{pre}dayhit,{pre}weekhit,{pre}monthhit,{pre}enname,{pre}datetime,{pre}recycle,{pre}commend,{pre}vid," & _
                    "{pre}note,{pre}score,{pre}fromurl" & _
                    ") values('" & SqlText(TempNews(1, i)) & "'," & TempNews(2, i) & ",'" & SqlText(Left(vname, 1)) & "','" & SqlText(TempNews(4, i)) & "','" & SqlText(TempNews(5, i)) & "'," & kindid & ",'" & SqlText(TempNews(7, i)) & "','" & SqlText(TempNews(8, i)) & "','" & SqlText(TempNews(9, i)) & "','" & SqlText(TempNews(10, i)) & "','" & SqlText(TempNews(11, i)) & "','" & SqlText(TempNews(12, i)) & "'," & _
                    TempNews(13, i) & "," & TempNews(14, i) & "," & TempNews(15, i) & ",'" & SqlText(vname) & "','" & SqlText(TempNews(17, i)) & "',0," & TempNews(19, i) & "," & TempNews(20, i) & "," & TempNews(21, i) & "," & TempNews(22, i) & ",'" & SqlText(TempNews(23, i)) & "')"
                    Else
				            ' The existing row's picture is kept unless it is blank.
				            TempNews(7, i) = IIf(Trim("" & rs(2)) = "", TempNews(7, i), rs(2))
									' Each field is found by searching for ",name," in fields, so
									' the caller's list must be wrapped in commas, such as
									' ",title,pic,".
									If InStr(fields, ",title,") > 0 Then
										Collect.Push(arr, "{pre}name='" & SqlText(TempNews(4, i)) & "',{pre}enname='" & SqlText(vname) & "'")
									End If
									If InStr(fields, ",author,") > 0 Then
				                    Collect.Push(arr, "{pre}author='" & SqlText(TempNews(8, i)) & "'")
			                    End If
			                    If InStr(fields, ",outline,") > 0 Then
				                    Collect.Push(arr, "{pre}outline='" & SqlText(TempNews(9, i)) & "'")
			                    End If
				    			If InStr(fields, ",note,") > 0 Then
					    			Collect.Push(arr, "{pre}note='" & SqlText(TempNews(21, i)) & "'")
				    			End If
				    			If InStr(fields, ",pic,") > 0 Then
					    			' The picture goes through Collect.filterQuote rather than
					    			' SqlText.
					    			TempNews(7, i) = Collect.filterQuote(TempNews(7, i))
					    			Collect.Push(arr, "{pre}pic='" & TempNews(7, i) & "'")
				    			End If
				    			If InStr(fields, ",content,") > 0 Then
					    			Collect.Push(arr, "{pre}des='" & SqlText(TempNews(10, i)) & "'")
				    			End If
				    			If InStr(fields, ",commend,") > 0 Then
					    			Collect.Push(arr, "{pre}commend=" & TempNews(19, i))
				    			End If
				    			If InStr(fields, ",keyword,") > 0 Then
				    			   Collect.Push(arr, "{pre}keyword='" & SqlText(TempNews(1, i)) & "'")
				    			End If
				    			If InStr(fields, ",now,") > 0 Then
				    			   Collect.Push(arr, "{pre}addtime='" & Now() & "'")
				    			End If
				    			If InStr(fields, ",addtime,") > 0 Then
				    			   Collect.Push(arr, "{pre}addtime='" & SqlText(TempNews(11, i)) & "'")
				    			End If
				    			If InStr(fields, ",from,") > 0 Then
					    			Collect.Push(arr, "{pre}from='" & SqlText(TempNews(12, i)) & "'")
				    			End If
				    			sql = Join(arr, ",")
				    			' The leading comma is added only when a field was chosen:
				    			' {"{pre}author='y'"} becomes ",{pre}author='y'". letter is always
				    			' set, so the UPDATE is never empty.
				    			sql = IIf(sql <> "", ",", "") & sql
				    			sql = "update {pre}news set {pre}letter='" & Left(vname, 1) & "'" & sql & " where {pre}id=" & rs(0)
                    End If
                    conn.db(sql, "execute")
                    ' Marks the temp row as imported and stores the category that was actually
                    ' used.
                    conn.db("UPDATE {pre}tempnews SET {pre}inbase=1,{pre}type=" & kindid & " where {pre}id=" & TempNews(0, i), "execute")
                    Fun.echo("<font color=blue>导入成功 ID:" & TempNews(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(TempNews(4, i)) & "</font><br>")
                Else
                    Fun.echo("<font color=red>没选择分类</font> 导入失败 ID:" & TempNews(0, i) & " " & System.Web.HttpUtility.HtmlEncode(TempNews(4, i)) & "<br>")
                End If
                ' A new recordset is opened for each row, so it is closed on both paths.
                rs.close
            Next
            rs = Nothing
        End If
End Sub

Private Function SqlText(value As Object) As String
    ' Concatenating with "" turns Nothing into an empty string. Single quotes are doubled, so
    ' O'Brien becomes O''Brien.
    Return Replace("" & value, "'", "''")
End Function

''' <summary>
''' The categories of one kind (0 video, 1 news, 2 product, 5 photo) as ",id,id,": the list an
''' import checks the chosen category against.
''' </summary>
Private Function TypeIdList(kind As Integer) As String
    Dim rs As Object = conn.db("select {pre}id from {pre}type where {pre}type=?", "reader", kind)
    ' The leading comma means each id ends up enclosed by commas. With no rows the result is just
    ' ",".
    TypeIdList = ","
    While rs.Read()
        TypeIdList = TypeIdList & rs(0) & ","
    End While
    rs.Close()
End Function

Private Function JoinIds(ids As String()) As String
    Dim list As New System.Collections.Generic.List(Of String)
    Dim n As Long
    If ids Is Nothing Then Return ""
    For Each id As String In ids
        ' Whitespace is trimmed before parsing, so {"3", " 12", "x"} becomes "3,12".
        If Long.TryParse(Trim("" & id), n) Then list.Add(n.ToString())
    Next
    ' A Nothing array or no numeric entries gives an empty string.
    Return String.Join(",", list)
End Function
End Class
