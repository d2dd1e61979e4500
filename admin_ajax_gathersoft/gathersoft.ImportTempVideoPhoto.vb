' Copies selected rows from the temporary video and photo tables into the main video and photo
' tables. Each import reads the chosen temp rows, oldest first, through an id list cleaned by
' SqlIdList. It picks a category from the caller's type, the temp row or an existing record with
' the same name, and keeps it only if it appears in the TypeIdList string. A row with a kept
' category is inserted when no record has its name; otherwise the existing record's type is
' updated. The temp row is then flagged inbase=1, and one coloured HTML line is echoed for each
' row.
Partial Public Class gathersoft
    Sub ImportTempVideo(ByVal idsArray() As String, ByVal vtype As String, ByVal fields As String)
        Dim typeIds As String = TypeIdList(0)
        Dim sql, sql2, tpath, itemName As String
        Dim rs
        Dim i As Integer
        Dim temp_type As String
        Dim temp_array() As String = New String() {}
        Dim tempsql, fieldvalue As String
        Dim tempRs(,) As String
        If UBound(idsArray) <> -1 Then
            tempsql = Join(Split("id,name,type,state,pic,actor,des,addtime,playdata,publishyear,publisharea,director,lang,typename", ","), ",{pre}")
            tempsql = "SELECT {pre}" & tempsql & " FROM {pre}tempvideo"

            ' The "array" result is indexed (column, row), so rows are counted with UBound on
            ' dimension 2.
            tempRs = conn.db(tempsql & " WHERE {pre}id IN (" & SqlIdList(idsArray) & ") ORDER BY {pre}addtime ASC", "array")
            For i = 0 To UBound(tempRs, 2)
                fieldvalue = ""
                sql = ""
                itemName = tempRs(1, i)
                ' A positive vtype overrides every row's own type. With vtype "0", the temp row's
                ' type is kept.
                temp_type = IIf(vtype > 0, vtype, tempRs(2, i))
                ' Only one name term is built; Fun.trimOuterStr is given the " or" separator so
                ' the WHERE clause starts at the name test.
                fieldvalue = fieldvalue & " or {pre}name ='" & QuoteSqlText(itemName) & "' "
                fieldvalue = Fun.trimOuterStr(fieldvalue, " or")
                tpath = ""
                sql = "select top 1 {pre}id,{pre}type,{pre}pic from {pre}video where " & fieldvalue
                rs = conn.db(sql, "execute")
                If Not rs.eof Then
                    ' An existing record supplies its type only when none was chosen. For example,
                    ' temp type 0 and existing type 3 give 3.
                    temp_type = IIf(temp_type <> 0, temp_type, rs(1))
                End If
                ' Membership is tested by searching for ",type," inside typeIds. Anything not
                ' found, including an empty value, becomes 0 and is reported as a failure below.
                If InStr(typeIds, "," & temp_type & ",") = 0 Then
                    temp_type = 0
                Else
                    If Fun.isNul(temp_type) Then temp_type = 0
                End If
                If temp_type > 0 Then
                    ' The name is cut to 255 characters before the insert and before the echo.
                    ' typename (column 13) is not copied.
                    tempRs(1, i) = Fun.getStrByLen(tempRs(1, i), 255)
                    If rs.eof Then
                        '未重复 则直接插入
                        sql = "insert into {pre}video({pre}name,{pre}type,{pre}state,{pre}pic,{pre}actor,{pre}des,{pre}addtime,{pre}playdata,{pre}publishyear,{pre}publisharea,{pre}director,{pre}lang) values('" & QuoteSqlText(tempRs(1, i)) & "'," & temp_type & "," & tempRs(3, i) & ",'" & QuoteSqlText(tempRs(4, i)) & "','" & QuoteSqlText(tempRs(5, i)) & "','" & QuoteSqlText(tempRs(6, i)) & "','" & QuoteSqlText(tempRs(7, i)) & "','" & QuoteSqlText(tempRs(8, i)) & "','" & QuoteSqlText(tempRs(9, i)) & "','" & QuoteSqlText(tempRs(10, i)) & "','" & QuoteSqlText(tempRs(11, i)) & "','" & QuoteSqlText(tempRs(12, i)) & "')"
                    Else
                        sql2 = Join(temp_array, ",")
                        ' The comma is added only when temp_array has entries, so the SET list
                        ' stays valid when only type is written.
                        sql2 = IIf(sql2 <> "", ",", "") & sql2

                        sql = "update {pre}video set {pre}type=" & temp_type & sql2 & " where {pre}id=" & rs(0)
                    End If
                    conn.db(sql, "execute")
                    ' Marking inbase and storing the type used records the temp row as imported.
                    conn.db("UPDATE {pre}tempvideo SET {pre}inbase=1,{pre}type=" & temp_type & " where {pre}id=" & tempRs(0, i), "execute")
                    Fun.echo("<font color=blue>导入成功 ID:" & tempRs(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(tempRs(1, i)) & "</font><br>")
                Else
                    Fun.echo("<font color=red>没选择分类</font> 导入失败 ID:" & tempRs(0, i) & " " & System.Web.HttpUtility.HtmlEncode(tempRs(1, i)) & "<br>")
                End If
                ' The recordset from the duplicate check is closed on every pass, whether the row
                ' was imported or rejected.
                rs.close()
            Next
            rs = Nothing
        End If
    End Sub
    Sub ImportTempPhoto(ByVal idsArray() As String, ByVal vtype As String, ByVal fields As String)
        ' Photos are checked against TypeIdList(5), while videos use TypeIdList(0).
        Dim typeIds As String = TypeIdList(5)
        Dim sql, sql2, tpath, itemName As String
        Dim rs
        Dim i As Integer
        Dim temp_type As String
        Dim temp_array() As String = New String() {}
        Dim fieldvalue As String
        Dim tempRs(,) As String
        If UBound(idsArray) <> -1 Then

            ' Column order fixes the indexes used below: 1 type, 3 name, 6 Author, 8 addtime, 9 to
            ' 15 numeric counters and flags, and 19 score.
            tempRs = conn.db("SELECT {pre}ID,{pre}type,{pre}KeyWord,{pre}name,{pre}PhotoUrl,{pre}PictureContent,{pre}Author,{pre}Origin,{pre}addtime,{pre}Hit,{pre}HitsByDay,{pre}HitsByWeek,{pre}HitsByMonth,{pre}commend,{pre}Slide,{pre}recycle,{pre}fromUrl,{pre}enname,{pre}letter,{pre}score,{pre}typename,{pre}inbase FROM {pre}TempPhoto WHERE {pre}id IN (" & SqlIdList(idsArray) & ") ORDER BY {pre}addtime ASC", "array")
            For i = 0 To UBound(tempRs, 2)
                fieldvalue = ""
                sql = ""
                itemName = tempRs(3, i)
                temp_type = IIf(vtype > 0, vtype, tempRs(1, i))
                fieldvalue = fieldvalue & " or {pre}name ='" & QuoteSqlText(itemName) & "' "
                fieldvalue = Fun.trimOuterStr(fieldvalue, " or")
                tpath = ""
                sql = "select top 1 {pre}id,{pre}type,{pre}name from {pre}photo where " & fieldvalue
                rs = conn.db(sql, "execute")
                If Not rs.eof Then
                    temp_type = IIf(temp_type <> 0, temp_type, rs(1))
                End If
                If InStr(typeIds, "," & temp_type & ",") = 0 Then
                    temp_type = 0
                Else
                    If Fun.isNul(temp_type) Then temp_type = 0
                End If
                If temp_type > 0 Then
                    tempRs(3, i) = Fun.getStrByLen(tempRs(3, i), 255)
                    ' Author is cut to 80 characters, name to 255.
                    tempRs(6, i) = Fun.getStrByLen(tempRs(6, i), 80)
                    If rs.eof Then
                        '未重复 则直接插入
                        sql = "insert into {pre}photo({pre}type,{pre}KeyWord,{pre}name,{pre}PhotoUrl,{pre}PictureContent,{pre}Author,{pre}Origin,{pre}datetime,{pre}Hit,{pre}HitsByDay,{pre}HitsByWeek,{pre}HitsByMonth,{pre}commend,{pre}Slide,{pre}recycle,{pre}fromUrl,{pre}enname,{pre}letter,{pre}score) values('" & temp_type & "','" & QuoteSqlText(tempRs(2, i)) & "','" & QuoteSqlText(tempRs(3, i)) & "','" & QuoteSqlText(tempRs(4, i)) & "','" & QuoteSqlText(tempRs(5, i)) & "','" & QuoteSqlText(tempRs(6, i)) & "','" & QuoteSqlText(tempRs(7, i)) & "','" & QuoteSqlText(tempRs(8, i)) & "'," & tempRs(9, i) & "," & tempRs(10, i) & "," & tempRs(11, i) & "," & tempRs(12, i) & "," & tempRs(13, i) & "," & tempRs(14, i) & "," & tempRs(15, i) & ",'" & QuoteSqlText(tempRs(16, i)) & "','" & QuoteSqlText(tempRs(17, i)) & "','" & QuoteSqlText(tempRs(18, i)) & "'," & tempRs(19, i) & ")"
                    Else
                        sql2 = Join(temp_array, ",")
                        sql2 = IIf(sql2 <> "", ",", "") & sql2

                        sql = "update {pre}photo set {pre}type=" & temp_type & sql2 & " where {pre}id=" & rs(0)
                    End If
                    conn.db(sql, "execute")
                    ' The temp row's addtime is replaced with the configured SqlNowString value,
                    ' inserted unquoted as an SQL expression.
                    conn.db("update {pre}tempPhoto SET {pre}inbase=1,{pre}type=" & temp_type & ",{pre}addtime=" & Fun.getconfig("SqlNowString") & " where {pre}id=" & tempRs(0, i), "execute")
                    Fun.echo("<font color=blue>导入成功 ID:" & tempRs(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(tempRs(3, i)) & "</font><br>")
                Else
                    Fun.echo("<font color=red>没选择分类</font> 导入失败 ID:" & tempRs(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(tempRs(3, i)) & "<br>")
                End If
                rs.close()
            Next
            rs = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Builds the IN list so that only numeric ids reach the SQL text.
    ''' </summary>
    Private Shared Function SqlIdList(ByVal ids() As String) As String
        Dim list(UBound(ids)) As String
        For n As Integer = 0 To UBound(ids)
            ' Non-numeric entries become "0"; for example, {"12","x","7"} gives "12,0,7".
            list(n) = If(IsNumeric(ids(n)), ids(n), "0")
        Next
        Return Join(list, ",")
    End Function

End Class
