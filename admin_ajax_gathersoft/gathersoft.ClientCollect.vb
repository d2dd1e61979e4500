Partial Public Class gathersoft
    ''' <summary>
    ''' Shared late-bound state: ClientCollect loads the parsed rule into gES, the object from
    ''' Collect.GatHerProcess into GP and two of its CreateTask results into TK1 and TK2.
    ''' </summary>
    Private conn As Object
    Private gES As Object
    Private GP As Object
    Private TK2 As Object
    Private TK1 As Object

    ''' <summary>
    ''' Moves temporary product rows into the product table: each row either updates a same-named
    ''' product's type or is inserted, and its temp row is then marked as in base.
    ''' </summary>
    Public Sub ImportTempProduct(ByVal idsArray() As String, ByVal vtype As String, ByVal fields As String)
        Dim typeIds As String = TypeIdList(2)
        Dim i As Integer
        Dim csql, cdbSql, ttype, sql As String
        Dim cdb As Object
        Dim arrProduct As String(,)
        Dim cFields As String() = New String() {}
        If UBound(idsArray) <> (-1) Then
            Dim tsql, tName As String
            ' Each id goes through Val and Fix before being spliced into IN(...), so "12.7"
            ' becomes 12 and "abc" becomes 0.
            Dim safeIds(UBound(idsArray)) As String
            For n As Integer = 0 To UBound(idsArray)
                safeIds(n) = CStr(Fix(Val(idsArray(n))))
            Next
            arrProduct = conn.db("SELECT {pre}ID,{pre}type,{pre}name,{pre}fromUrl,{pre}enname,{pre}letter,{pre}des,{pre}pic,{pre}price,{pre}attribute FROM {pre}TempProduct WHERE {pre}id IN (" & Join(safeIds, ",") & ") ORDER BY {pre}addtime ASC", "array")
            For i = 0 To UBound(arrProduct, 2)
                sql = ""
                tsql = ""
                tName = arrProduct(2, i)
                ' A positive vtype overrides the row's own type; with vtype "0" the stored type is
                ' kept.
                ttype = IIf(vtype > 0, vtype, arrProduct(1, i))
                ' Only one name term is built, and trimOuterStr removes its leading " or " to
                ' leave a plain condition.
                sql = sql & " or {pre}name ='" & Replace(tName, "'", "''") & "' "
                sql = Fun.trimOuterStr(sql, " or ")
                csql = ""
                cdbSql = "select top 1 {pre}id,{pre}type,{pre}name from {pre}product where " & sql
                cdb = conn.db(cdbSql, "execute")
                If Not cdb.eof Then
                    ' A type of 0 is replaced by the type of the existing product with the same
                    ' name.
                    ttype = IIf(ttype <> 0, ttype, cdb(1))
                End If
                ' The type must occur in typeIds wrapped in commas, e.g. 5 matches ",5," in
                ' ",3,5,9,"; otherwise it becomes 0 and the row is reported as failed.
                If InStr(typeIds, "," & ttype & ",") = 0 Then
                    ttype = 0
                Else
                    If Fun.isNul(ttype) Then ttype = 0
                End If
                If ttype > 0 Then
                    If cdb.eof Then
                        tsql = "insert into {pre}product({pre}type,{pre}name,{pre}fromUrl,{pre}enname,{pre}letter,{pre}des,{pre}pic,{pre}price,{pre}attribute) values(" & ttype & ",'" & Replace(arrProduct(2, i), "'", "''") & "','" & Replace(arrProduct(3, i), "'", "''") & "','" & Replace(arrProduct(4, i), "'", "''") & "','" & Replace(arrProduct(5, i), "'", "''") & "','" & Replace(arrProduct(6, i), "'", "''") & "','" & Replace(arrProduct(7, i), "'", "''") & "'," & arrProduct(8, i) & ",'" & Replace(arrProduct(9, i), "'", "''") & "')"
                    Else
                        ' cFields is empty here, so the update only sets the type of the existing
                        ' product.
                        tsql = Join(cFields, ",")
                        tsql = IIf(tsql <> "", ",", "") & tsql
                        tsql = "update {pre}product set {pre}type=" & ttype & tsql & " where {pre}id=" & cdb(0)
                    End If
                    conn.db(tsql, "execute")
                    ' The temp row is marked inbase=1 with the final type, and addtime is set from
                    ' the configured SqlNowString expression.
                    conn.db("update {pre}tempProduct SET {pre}inbase=1,{pre}type=" & ttype & ",{pre}addtime=" & Fun.getconfig("SqlNowString") & " where {pre}id=" & arrProduct(0, i), "execute")
                    ' Names are HTML-encoded before being echoed into the progress output.
                    Fun.echo("<font color=blue>导入成功 ID:" & arrProduct(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(arrProduct(2, i)) & "</font><br>")
                Else
                    Fun.echo("<font color=red>没选择分类</font> 导入失败 ID:" & arrProduct(0, i) & vbTab & System.Web.HttpUtility.HtmlEncode(arrProduct(2, i)) & "<br>")
                End If
            Next
            cdb = Nothing
        End If
    End Sub

    '采集客户端Demo
    Public Sub CollectClientDemo()
        ' These shared directory values are set first because ClientCollect builds both its rule
        ' and cache paths from them.
        ESCDIR = "items/client/"
        ESCACHEDIR = "cache/client/"
        '以下五行Demo专用
        Dim filename As String
        Dim i As Integer
        Dim Arr As String()
        Dim itemNames As String
        filename = Fun.getForm("filename", "post")
        If filename = "" Then
            filename = Template.Arr(1)
        End If
        '采集规则转换
        filename = Replace(filename, "*", "/")
        Arr = Split(Fun.replaceStr(filename, " ", ""), ",")
        If IsArray(Arr) Then
            For i = 0 To UBound(Arr)
                Arr(i) = Collect.ParseJsonFile(Arr(i))("itemname")
            Next
            itemNames = Join(Arr, ",")
        Else
            itemNames = filename
        End If
        ' A name given with the full items path is cut back to a path relative to the items
        ' folder.
        filename = Fun.replaceStr(filename, ENGINEDIR & ESCDIR, "")
        Call ClientCollect(filename, 0)
    End Sub

    '采集客户端
    Public Sub ClientCollect(ByVal sfile As String, ByVal Mode As String)
        Dim filename As String
        Dim FullItemsDir As String = ENGINEDIR & ESCDIR
        ' filename is the cache path without extension; .json and .tmp are added below.
        filename = ENGINEDIR & ESCACHEDIR & sfile

        ' The rule must resolve inside both the items and the cache folders and exist, so "../x"
        ' is refused with an alert before any file is touched.
        If Not IsInsideFolder(FullItemsDir, sfile) Or Not IsInsideFolder(ENGINEDIR & ESCACHEDIR, sfile) Or Not conn.isExistFile(FullItemsDir & sfile) Then
            Call Fun.alertMsg("规则不存在:\n" & FullItemsDir & sfile, "")
            Exit Sub
        End If

        '采集规则输出时使用
        If Template.Arr(2) = "true" Or Mode = 0 Then
            ' With route argument 2 "true" or Mode 0, old cache output for the rule is deleted
            ' and, when caching is on, the cached copy of the rule is dropped so it is read anew
            ' below.
            If conn.isExistFile(filename & ".json") Then
                Call Fun.delFile(filename & ".json")
            End If
            If conn.isExistFile(filename & ".tmp") Then
                Call Fun.delFile(filename & ".tmp")
            End If
            If Template.cacheStart = 1 Then
                Call conn.clearCache("json://" & FullItemsDir & sfile)
            End If
        End If

        gES = Collect.ParseJson(admin.loadFileOnCache("json://", FullItemsDir & sfile))
        ' Me is passed along with the rule name and mode; handlers are then given as text names
        ' with an [arguments] placeholder.
        GP = Collect.GatHerProcess(sfile, Mode, Me)
        TK1 = GP.CreateTask()
        TK2 = GP.CreateTask()

        '设置进度事件
        GP.charset = gES("charset")
        GP.onprogress = "GProgress([arguments])"
        GP.oncomplete = "GComplete([arguments])"

        '设置任务1
        TK1.onerror = "TKError([arguments])"
        TK1.onsuccess = "TK1Success([arguments])"

        '设置任务2
        TK2.onerror = "TKError([arguments])"
        TK2.onsuccess = "ClientTK2Success([arguments])"

        '设置初始化
        GP.init = "GInit([arguments])"

        TK2 = Nothing
        TK1 = Nothing
        GP = Nothing
    End Sub

    ''' <summary>
    ''' Root is the full path of baseDir with one trailing separator, so a sibling folder such as
    ''' client2 does not pass for client; relPath "../x.json" from items/client/ resolves to
    ''' items/x.json and fails, and any path exception returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseDir As String, ByVal relPath As String) As Boolean
        Try
            Dim root As String = System.IO.Path.GetFullPath(baseDir & ".").TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim target As String = System.IO.Path.GetFullPath(baseDir & relPath)
            Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
