Imports System.Web
Imports MainClass
Imports MainClass_Global
Imports admin_fun

''' <summary>
''' Each helper is created where it is declared, so all are ready before the constructor calls init,
''' which checks permission and then runs the action named by the first request segment.
''' </summary>
Public Class tool
    Dim Template = New MainClass.MainClass_Template()
    Dim Fun = New MainClass.MainClass_Fun()
    Dim conn = New MainClass.MainClass_DB()
    Dim admin = New admin_fun.admin_Global()
    Dim MG = New MainClass_Global.MainClass_Global()
    ''' <summary>
    ''' These counters are shared by CheckMM and the recursive ShowAllFile calls. They start at 0
    ''' and "" when the object is created, and CheckMM resets only fileCount and folderCount.
    ''' </summary>
    Dim fileCount, folderCount, suspectCount As Integer, insertstr As String = "" 'CheckMM: 文件数, 文件夹数, 可疑点数, 可疑文件夹行

    Sub New()
        Call init()
    End Sub

    Sub init()
        MG.checkPower()
        Select Case Template.Arr(0).ToString
            Case "LogDel"
                Call LogDel()
            Case "compress"
                Call compress()
            Case "restore"
                Call restore()
            Case "BakUp"
                Call BakUp()
            Case "delall"
                Call delAll()
            Case "ExecuteResult"
                Call ExecuteResult()
            Case "BatchReplace"
                Call BatchReplace()
            Case "InfoDel"
                Call InfoDel()
            Case "SaveRepWord"
                Call SaveRepWord()
            Case "doReplace"
                Call doReplace()
            Case "SaveTextSegment"
                Call SaveTextSegment()
            Case "DelTextSegment"
                Call DelTextSegment()
            Case "Step2"
                Call Step2()
            Case "Step3"
                Call Step3()
            Case "TaskDoSave"
                Call TaskDoSave()
            Case "TaskAllDel"
                Call TaskAllDel()
            Case "killJapan"
                Call killJapan()
            Case "doRandomset"
                Call doRandomset()
            Case "CheckMM"
                Call CheckMM()
        End Select
    End Sub

    ''' <summary>
    ''' Rows of the chosen table are handled 1000 per request. The segments after the action are
    ''' field, page, table, min id, max id, random type, random maximum, total rows and total pages.
    ''' After a page is processed the caller is sent on to the next page with the same values, until
    ''' a page past the end reports completion.
    ''' </summary>
    Sub doRandomset()
        Dim assignments() As String

        Dim sSql As String, MaxID As String, MinID As String, fieldName As String, pageNo As String, randomType As String, randomMax As String, allcount As String, pagecount As String, hitNum As String, diggNum As String, treadNum As String, whereStr As String, tablename As String
        Dim records1 As Object
        Dim a As Integer

        Dim conditions() As String = New String() {}
        fieldName = Template.Arr(1)
        pageNo = Fun.Str2Num(Template.Arr(2))
        tablename = Template.Arr(3)
        MinID = Template.Arr(4)
        MaxID = Template.Arr(5)
        randomType = Template.Arr(6)
        randomMax = Template.Arr(7)
        Dim clause As String
        ' The bounds are inclusive: MinID 10 becomes "id>9" and MaxID 20 becomes "id<21". A bound
        ' of 0 adds no condition, and with neither bound the SELECT has no WHERE.
        If MinID > 0 Then
            clause = "{pre}id>" & (MinID - 1)
            Push(conditions, clause)
        End If
        If MaxID > 0 Then
            clause = "{pre}id<" & (MaxID + 1)
            Push(conditions, clause)
        End If

        whereStr = Join(conditions, " AND ")
        sSql = "SELECT {pre}id,{pre}name,{pre}hit,{pre}digg,{pre}tread FROM {pre}" & tablename & IIf(whereStr <> "", " WHERE " & whereStr, "")
        allcount = Template.Arr(8)
        pagecount = Template.Arr(9)

        records1 = conn.db(sSql, "records1")
        records1.PageSize = 1000
        ' Totals are counted only on the first page, when the passed values are 0, and are then
        ' carried in the next-page URL.
        If allcount = 0 Then allcount = records1.recordcount
        If pagecount = 0 Then pagecount = records1.pagecount
        ' Page 0 is treated as page 1.
        If pageNo = 0 Then pageNo = 1 Else pageNo = Int(pageNo)
        If Not records1.EOF Then records1.absolutepage = pageNo

        If Not records1.EOF Then
            conn.echo("<div class=""container"" id=""cpcontainer"">正在更新,当前是第<font color='red'>" & pageNo & "</font>页,共<font color='red'>" & pagecount & "</font>页,共<font color='red'>" & allcount & "</font>部数据" & "<hr style=""border:1px solid #DEEFFA""/>")
            For a = 0 To records1.PageSize - 1
                hitNum = records1(2)
                diggNum = records1(3)
                treadNum = records1(4)
                ' Resizing to an empty array clears the clauses of the previous row.
                ReDim Preserve assignments(-1) '数组有溢出，重新初始化

                ' For commend or hit, type "2" sets a new random value and type "1" adds one; with
                ' randomMax 100 and Random() 0.37 the value is Int(37.0) = 37. Any other type
                ' changes nothing.
                If fieldName = "commend" Or fieldName = "hit" Then

                    If randomType = "2" Then
                        clause = "{pre}" & fieldName & "=" & Int(Random() * randomMax)
                        Push(assignments, clause)
                    ElseIf randomType = "1" Then
                        clause = "{pre}" & fieldName & "={pre}" & fieldName & "+" & Int(Random() * randomMax)
                        Push(assignments, clause)
                    End If
                Else

                    ' digg is changed only while hits exceed it, and it is capped at the hit
                    ' count: hit 50, digg 10, type "1" and an added 60 give Min(70, 50) = 50.
                    If randomType = "2" And Val(hitNum) > Val(diggNum) And fieldName = "digg" Then
                        diggNum = Min(Int(Random() * randomMax), hitNum)
                        clause = "{pre}digg=" & diggNum
                        Push(assignments, clause)
                    ElseIf randomType = "1" And Val(hitNum) > Val(diggNum) And fieldName = "digg" Then
                        diggNum = Min(diggNum + Int(Random() * randomMax), hitNum)
                        clause = "{pre}digg=" & diggNum
                        Push(assignments, clause)
                    End If
                    ' tread is capped at hits minus diggs: hit 50, digg 20, tread 5, type "2" and
                    ' a random 40 give Min(40, 30) = 30.
                    If randomType = "2" And (hitNum - diggNum) > treadNum And fieldName = "tread" Then
                        treadNum = Min(Int(Random() * randomMax), (hitNum - diggNum))
                        clause = "{pre}tread=" & treadNum
                        Push(assignments, clause)
                    ElseIf randomType = "1" And (hitNum - diggNum) > treadNum And fieldName = "tread" Then
                        treadNum = Min(treadNum + Int(Random() * randomMax), (hitNum - diggNum))
                        clause = "{pre}tread=" & treadNum
                        Push(assignments, clause)
                    End If

                End If
                ' An UPDATE runs only when the row got at least one clause.
                If UBound(assignments) > -1 Then conn.db("UPDATE {pre}" & tablename & " SET " & Join(assignments, ",") & " WHERE {pre}id=" & records1(0), "execute")

                conn.echo("成功更新 ID:" & records1(0) & vbTab & "<font color=red>" & records1(1) & "</font><br>")

                records1.Movenext
                If records1.EOF Then Exit For
            Next
            ' The page number is raised by one, the computed totals replace the passed ones, and
            ' the wait is 0.
            conn.makeNextChannel("<br/>" & conn.getRunTime() & "<br/>" & "暂停0秒后继续下载", 0, "?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & (pageNo + 1) & "/" & Template.Arr(3) & "/" & Template.Arr(4) & "/" & Template.Arr(5) & "/" & Template.Arr(6) & "/" & Template.Arr(7) & "/" & allcount & "/" & pagecount & ".html")
        Else
            conn.die("操作完成")
        End If
        records1.Close() : records1 = Nothing
    End Sub

    ''' <summary>
    ''' Scans a folder tree under the site root for files with the listed extensions, showing
    ''' progress as it goes, and reports folders whose names contain a dot as suspicious.
    ''' </summary>
    Sub CheckMM()
        HttpContext.Current.Server.ScriptTimeout = 90000
        Dim delfilelist As String
        Dim DimFileExt As String = ""
        delfilelist = HttpContext.Current.Request("delfilelist")
        DimFileExt = HttpContext.Current.Request("FileExt")
        ' With no extension list "asp" is used, and while delfilelist is "0" the list gains cdr,
        ' asa and cer, so an empty request scans "asp,cdr,asa,cer".
        If DimFileExt = "" Then DimFileExt = "asp"
        If delfilelist = "" Then delfilelist = "0"
        If delfilelist = "0" Then
            DimFileExt = DimFileExt & ",cdr,asa,cer"
        End If
        Dim ParentPath As String, BeginTime As String, EndTime As String, resultMsg As String, RunTime As String
        fileCount = 0
        ' folderCount starts at 1 to count the starting folder itself.
        folderCount = 1
        If HttpContext.Current.Request.Form("path") = "" Then conn.die("请输入要检测的路径!")
        BeginTime = DateAndTime.Timer
        ' "\" means the site root, "." means the folder of the current request, and any other text
        ' is joined to the site root path.
        If HttpContext.Current.Request.Form("path") = "\" Then
            ParentPath = HttpContext.Current.Server.MapPath("/")
        ElseIf HttpContext.Current.Request.Form("path") = "." Then
            ParentPath = HttpContext.Current.Server.MapPath(".")
        Else
            ParentPath = HttpContext.Current.Server.MapPath("/") & "/" & HttpContext.Current.Request.Form("path")
        End If

        ShowAllFile(ParentPath, DimFileExt, delfilelist)
        ' suspectCount grows only for dotted folder names, so a scan that finds none reports
        ' success.
        If suspectCount = 0 Then
            resultMsg = "<img src=/template/shop-belralin/config/images/img/succeed.gif align=absmiddle> " & "扫描完毕！恭喜您,您的系统很安全,没有发现木马,希望您能保持！"
        Else
            resultMsg = "<img src=/template/shop-belralin/config/images/img/succeed.gif align=absmiddle> " & "扫描完毕！一共检查文件夹<font color=""#FF0000"">" & folderCount & "</font>个，文件<font color=""#FF0000"">" & fileCount & "</font>个，发现可疑点<font color=""#FF0000"">" & suspectCount & "</font>个,删除危险文件<dont color=red></font>个"
        End If
        Fun.echo("<script>message.innerHTML='" & resultMsg & "';</script>")
        If insertstr <> "" Then Fun.echo("<table>" & insertstr & "</table>")
        EndTime = DateAndTime.Timer
        ' Timer is in seconds. Multiplying by 10000, rounding and dividing by 10 gives
        ' milliseconds with one decimal, so 0.12345 s gives 123.5.
        RunTime = Int((EndTime - BeginTime) * 10000 + 0.5) / 10

        Fun.echo("<br><font size=""2"">本次检测共用了" & RunTime & "毫秒</font>")
    End Sub

    ''' <summary>
    ''' When the list contains the separator, each trimmed, lower-cased item is compared; otherwise
    ''' the whole string is compared as one item. For "a.asp, b.asp" and "B.ASP" with "," the result
    ''' is True.
    ''' </summary>
    Function FoundInArr(ByVal strArr As String, ByVal strToFind As String, ByVal strSplit As String) As Boolean

        Dim arrTemp() As String
        FoundInArr = False

        If InStr(strArr, strSplit) > 0 Then
            arrTemp = Split(strArr, strSplit)
            For i As Integer = 0 To UBound(arrTemp)
                If LCase(Trim(arrTemp(i))) = LCase(Trim(strToFind)) Then
                    FoundInArr = True
                    Exit For
                End If
            Next

        ElseIf LCase(Trim(strArr)) = LCase(Trim(strToFind)) Then
            FoundInArr = True
        End If
    End Function

    ''' <summary>
    ''' Walks one folder with Scripting.FileSystemObject, then calls itself for each subfolder,
    ''' updating the shared counters.
    ''' </summary>
    Sub ShowAllFile(ByVal Path As String, ByVal DimFileExt As String, ByVal delfilelist As String)
        Dim FolderObject, Folder, File
        Dim TheFileExt As String
        Dim ChildFolder
        Dim FileList As Object, SubFolder As Object
        Dim TmpStr As String = ""
        FolderObject = CreateObject("Scripting.FileSystemObject")
        ' A path that does not exist ends the scan of that branch without a message.
        If Not FolderObject.FolderExists(Path) Then
            Exit Sub
        End If
        Folder = FolderObject.GetFolder(Path)
        FileList = Folder.files
        For Each File In FileList

            TheFileExt = FolderObject.GetExtensionName(Path & "/" & File.name)

            ' A file counts when its extension is in the scan list or in delfilelist; with
            ' delfilelist "0" the second test only matches an extension of "0".
            If CheckExt(TheFileExt, DimFileExt, DimFileExt) = True Or CheckExt(FolderObject.GetExtensionName(Path & "/" & File.name), delfilelist, DimFileExt) = True Then
                Fun.echo("<script>msg.innerHTML='正在检测文件:" & Replace(Path & "/" & File.name, "\", "\\") & "';</script>")
                If FoundInArr(LCase(TmpStr), LCase(File.name), ",") = False Then
                End If
                fileCount = fileCount + 1

                ' Flushing after each counted file sends the progress script to the browser during
                ' the scan.
                HttpContext.Current.Response.Flush()
            End If
        Next
        SubFolder = Folder.SubFolders
        For Each ChildFolder In SubFolder
            ' A folder name containing a dot adds one suspect and a table row with its path
            ' relative to the site root; the scan still goes into that folder.
            If InStr(LCase(ChildFolder.name), ".") <> 0 Then
                suspectCount = suspectCount + 1
                insertstr = insertstr & "<tr><td>" & Replace(Path & "/" & ChildFolder.name, HttpContext.Current.Server.MapPath("/") & "/", "", 1, 1, CompareMethod.Text) & "</td><td>不合法的文件夹名称</td><td colspan=2>危险文件夹，一般利用IIS的文件名执行漏洞,形式为 x.asp下的图片木马可能被执行</td><td><font color=red>请手工删除该文件夹</font></td></tr>"
            End If
            ShowAllFile(Path & "/" & ChildFolder.name, DimFileExt, delfilelist)
            ' folderCount is raised after the recursive call returns, once per subfolder.
            folderCount = folderCount + 1
        Next
        FolderObject = Nothing
    End Sub

    ''' <summary>
    ''' The file extension is lower-cased but the list items are not, so only lower-case items can
    ''' match: "ASP" matches "asp,cdr". "*" sets True and nothing later sets it back; with no match
    ''' the result is False.
    ''' </summary>
    Function CheckExt(ByVal FileExt As String, ByVal CheckFileExt As String, ByVal DimFileExt As String) As Boolean

        If DimFileExt = "*" Then
            CheckExt = True
        End If

        Dim pFileExt() As String, iFileExt As Integer
        pFileExt = Split(CheckFileExt, ",")
        For iFileExt = 0 To UBound(pFileExt)
            If LCase(FileExt) = pFileExt(iFileExt) Then
                CheckExt = True
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Compares by Val but returns the original text, so Min("70", "50") is "50" and non-numeric
    ''' text counts as 0.
    ''' </summary>
    Public Function Min(ByVal iInt1 As String, ByVal iInt2 As String) As String
        Min = IIf(Val(iInt1) < Val(iInt2), iInt1, iInt2)
    End Function

    ''' <summary>
    ''' Appends at UBound + 1, so an empty New String() {} array, whose UBound is -1, gets its first
    ''' item at index 0.
    ''' </summary>
    Sub Push(ByRef Arr() As String, ByRef Val As String)
        On Error Resume Next
        Dim l As Integer
        l = UBound(Arr) + 1
        ReDim Preserve Arr(l)
        Arr(l) = Val
    End Sub

    Public Function Random() As String
        ' Randomize reseeds from the system timer on each call; Rnd then returns a value from 0 up
        ' to but not including 1.
        Randomize()
        Random = Rnd
    End Function

    ''' <summary>
    ''' Every video row is read, and seven text columns are passed through admin.japanEncode. The
    ''' row is updated only when at least one of them changed, and each row echoes whether it was
    ''' updated.
    ''' </summary>
    Sub killJapan()
        Dim rs As Object, i As Integer
        Dim newsname, newactor, newsplaydata, newdowndata, newpic, newdirector, newkeyword As String
        Dim uptf As Boolean
        uptf = False
        rs = conn.db("select {pre}id,{pre}name,{pre}actor,{pre}playdata,{pre}downdata,{pre}pic,{pre}director,{pre}keyword from {pre}video", "records1")
        For i = 1 To rs.recordcount

            newsname = rs(1)
            newactor = rs(2)
            newsplaydata = rs(3)
            newdowndata = rs(4)
            newpic = rs(5)
            newdirector = rs(6)
            newkeyword = rs(7)

            newsname = admin.japanEncode(newsname)
            newactor = admin.japanEncode(newactor)
            newsplaydata = admin.japanEncode(newsplaydata)
            newdowndata = admin.japanEncode(newdowndata)
            newpic = admin.japanEncode(newpic)
            newdirector = admin.japanEncode(newdirector)
            newkeyword = admin.japanEncode(newkeyword)

            If newsname <> rs(1) Or newactor <> rs(2) Or newsplaydata <> rs(3) Or newdowndata <> rs(4) Or newpic <> rs(5) Or newdirector <> rs(6) Or newkeyword <> rs(7) Then
                uptf = True
            Else
                uptf = False
            End If
            conn.echo("--" & uptf & "<br>")

            If uptf = True Then
                ' Quotes are doubled in each new value before it is placed in the SQL text.
                conn.db("update {pre}video set {pre}name='" & Replace(newsname, "'", "''") & "',{pre}actor='" & Replace(newactor, "'", "''") & "',{pre}playdata='" & Replace(newsplaydata, "'", "''") & "',{pre}downdata='" & Replace(newdowndata, "'", "''") & "',{pre}pic='" & Replace(newpic, "'", "''") & "',{pre}director='" & Replace(newdirector, "'", "''") & "',{pre}keyword='" & Replace(newkeyword, "'", "''") & "' where {pre}id=" & rs(0), "execute")
                conn.echo(rs(0) & "----" & newsname & "----" & newactor & "<br/>")
            End If
            rs.movenext()
            ' The loop ends at recordcount or at end of file, whichever comes first.
            If rs.eof Then Exit For
        Next
        rs.close() : rs = Nothing
        conn.echo("操作完成")
    End Sub

    ''' <summary>
    ''' Segment 2 "edit" updates the task with the id in segment 1; any other value inserts. Numeric
    ''' fields go through Fun.ChkClng, the time value loses its spaces, and text values have their
    ''' single quotes doubled.
    ''' </summary>
    Sub TaskDoSave()
        Dim Remark, TaskName, TaskURL, time, TaskID, limitnum, isenable, starttype, week, sql As String
        TaskName = Replace(Fun.getForm("TaskName", "post"), "'", "''")
        TaskURL = Replace(Fun.getForm("TaskURL", "post"), "'", "''")
        starttype = Fun.ChkClng(Fun.getForm("starttype", "post"))
        week = Fun.ChkClng(Fun.getForm("week", "post"))
        time = Replace(Replace(Fun.getForm("time", "post"), " ", ""), "'", "''")
        isenable = Fun.ChkClng(Fun.getForm("Isenable", "post"))
        TaskID = Replace(Fun.getForm("TaskID", "post"), " ", "")
        limitnum = Fun.ChkClng(Fun.getForm("limitnum", "post"))
        Remark = Replace(Fun.getForm("Remark", "post"), "'", "''")

        If Template.Arr(2) = "edit" Then
            sql = "{pre}TaskName='" & TaskName & "',{pre}TaskURL='" & TaskURL & "',{pre}starttype=" & starttype & ",{pre}week='" & week & "',{pre}time='" & time & "',{pre}Isenable='" & isenable & "',{pre}limitnum='" & limitnum & "',{pre}Remark='" & Remark & "'"
            sql = "update {pre}Task set " & sql & " where {pre}id=" & Fun.ChkClng(Template.Arr(1))
        Else
            sql = "insert into {pre}Task({pre}TaskName,{pre}TaskURL,{pre}starttype,{pre}week,{pre}time,{pre}Isenable,{pre}limitnum,{pre}Remark)values('" & TaskName & "','" & TaskURL & "','" & starttype & "','" & week & "','" & time & "'," & isenable & ",'" & limitnum & "','" & Remark & "')"
        End If
        conn.db(sql, "execute")
        Fun.alertMsg("恭喜,定时任务添加成功!", Fun.getRefer)
    End Sub

    Sub TaskAllDel()
        Dim box As String
        ' The id list comes from the first segment when present, else from the posted pre_id list
        ' with spaces removed. The delete and log run only if Fun.isNum accepts it, but the alert
        ' is shown either way.
        If Template.Arr(1) = "" Then
            box = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        Else
            box = Template.Arr(1)
        End If
        If Fun.isNum(box) Then
            conn.db("DELETE FROM {pre}Task WHERE {pre}ID in(" & box & ")", "execute")
            admin.InsertLog(1, "糸统→后台日志→批量删除（日志ID为：" & box & "）")
        End If
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Sub LogDel()
        Dim box As String
        box = Fun.replaceStr(Template.Arr(1), " ", "")
        If Fun.isNum(box) Then
            conn.db("DELETE FROM {pre}log WHERE {pre}ID in(" & box & ")", "execute")
            admin.InsertLog(1, "糸统→后台日志→批量删除（日志ID为：" & box & "）")
        End If
        ' True is echoed instead of an alert, whether or not anything was deleted.
        Fun.echo(True)
    End Sub

    Sub delAll()
        ' chkType stops the request unless the database type is "acc". Paths come comma-separated
        ' from the segment or the post, with "*" standing for "/", and each is handed to
        ' admin.delFile.
        chkType()
        Dim box As String, files() As String, p As Integer
        If Template.Arr(1) = "" Then
            box = Fun.getForm("pre_id", "post")
        Else
            box = Template.Arr(1)
        End If
        box = Fun.replaceStr(box, "*", "/")
        files = Split(box, ",")
        p = UBound(files)
        For i As Integer = 0 To p
            admin.delFile(files(i))
        Next
        Fun.alertMsg("删除完毕", Fun.getRefer)

    End Sub

    Sub ExecuteResult()
        Dim sql As String, isSelect As String, allcount As Integer, i As Integer
        Dim rs_art As Object, sc As String

        ' The SQL is URL-decoded, {pre} becomes the table prefix, and the statement is logged
        ' before it runs.
        sql = HttpUtility.UrlDecode(CStr(Fun.getForm("sql", "post")))
        sql = Fun.replaceStr(sql, "{pre}", Template.getAttr("TABLE_PRE"))
        MG.InsertLog(1, "工具→SQL高级助手→ 执行SQL语句（SQL语句为：" & Fun.replaceStr(sql, "'", "''") & ")")
        If Not Fun.isNul(sql) Then
            ' A statement counts as a query only if its trimmed text starts with "select" in any
            ' case; everything else goes through "execute" and just reports success.
            isSelect = (LCase(Left(Trim(sql), 6)) = "select")

            Fun.echo("<table class=""tb"">")
            If isSelect Then
                rs_art = conn.db(sql, "")
                Fun.echo("<tr class=""thead"">")
                For i = 0 To rs_art.VisibleFieldCount - 1
                    Fun.echo("<td nowrap class=forumrow> " & rs_art.GetName(i) & "</td>")
                Next
                Fun.echo("</tr>")
                Do While rs_art.read
                    allcount = allcount + 1
                    ' allcount is raised before the test, so the 101st row ends the loop and at
                    ' most 100 rows are shown.
                    If allcount > 100 Then Exit Do
                    Fun.echo("<tr>")
                    For i = 0 To rs_art.VisibleFieldCount - 1
                        sc = rs_art(i).ToString
                        Fun.echo("<td nowrap class=forumrow>")
                        ' Empty cells show a non-breaking space, and other values are shortened by
                        ' Fun.parseAttrLen to 50.
                        If sc = "" Then
                            Fun.echo("&nbsp;")
                        Else
                            Fun.echo(Fun.parseAttrLen(sc, 50))
                        End If
                        Fun.echo("</td>")
                    Next
                    Fun.echo("</tr>")
                Loop

            Else
                rs_art = conn.db(sql, "execute")
                Fun.echo("<tr>操作成功</tr>")
            End If
            Fun.echo("</table>")
        End If
        rs_art = Nothing
    End Sub

    Sub compress()
        Dim jro_file
        Dim TempPath As String
        chkType()
        TempPath = "../../template/datas_compress.asp"
        ' The shared connection is closed first because the Jet engine needs the database file
        ' free to compact it.
        Call conn.Class_Terminate()
        jro_file = CreateObject("JRO.JetEngine")
        ' The database is compacted into a temporary file, which is then passed to moveFile toward
        ' the configured path with the "del" option.
        jro_file.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & HttpContext.Current.Server.MapPath(Template.accessFilePath), "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & HttpContext.Current.Server.MapPath(TempPath))
        conn.moveFile(TempPath, Template.accessFilePath, "del")
        jro_file = Nothing
        Call Fun.alertMsg("恭喜您！压缩成功！", Fun.getRefer)

    End Sub

    Sub BakUp()
        chkType()
        ' The backup name is built from Fun.GetDateTime plus "_bak.asp" in the template's
        ' config/databasebak folder, so each backup gets its own name as long as the time value
        ' differs.
        conn.moveFile(Template.accessFilePath, "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/databasebak/" & Fun.GetDateTime() & "_bak.asp", "")
        Call Fun.alertMsg("备份成功!", Fun.getRefer)

    End Sub

    Sub restore()
        chkType()
        ' The source file comes from the first segment, with "*" standing for "/", and is moved
        ' onto the configured database path.
        conn.moveFile(Replace(Template.Arr(1), "*", "/"), Template.accessFilePath, "")
        Call Fun.alertMsg("恢复成功!", Fun.getRefer)

    End Sub

    Sub chkType()
        If Template.databaseType <> "acc" Then Fun.die("您的数据库非access,不能使用此功能")
    End Sub

    Sub BatchReplace()
        Dim tablename As String, fields As String, str1 As String, str2 As String
        tablename = Template.Arr(1) : fields = Fun.getForm("pre_field", "post") : str1 = Fun.getForm("pre_str1", "post") : str2 = Fun.getForm("pre_str2", "post")
        Dim rs As Object, i As Integer
        ' The table name comes from the segment and the field name from the post, and both go into
        ' the SQL as given; only rows whose field contains str1 are read.
        rs = conn.db("select {pre}id," & fields & " from " & tablename & " where " & fields & " like '%" & Replace(str1, "'", "''") & "%'", "records1")
        For i = 1 To rs.recordcount
            ' str1 in the row's value is replaced with str2 through Fun.replaceStr, and quotes are
            ' doubled before the UPDATE.
            conn.db("update " & tablename & " set " & fields & "='" & Replace(Fun.replaceStr(rs(1), str1, str2), "'", "''") & "' where {pre}id=" & rs(0), "execute")
            Fun.echo("ID为" & rs(0) & "的数据替换成功<br/>")
            rs.movenext()
            If rs.eof Then Exit For
        Next
        rs.close() : rs = Nothing
        Fun.alertMsg("替换成功！", Fun.getRefer)
    End Sub

    Sub InfoDel()
        Dim ids As String, lognote As String
        ids = Template.Arr(1)
        ' A numeric segment deletes one row. Otherwise the posted list must match digits separated
        ' by commas, such as "3,5,8"; "3,,5" deletes nothing, yet the log entry is still written.
        If Fun.isNum(ids) Then
            conn.db("delete from {pre}info where {pre}id=" & ids, "execute")
            lognote = "工具→报错处理→删除（报错ID为：" & ids & "）"
        Else
            ids = Fun.getForm("pre_id", "post")
            ids = Fun.replaceStr(ids, " ", "")
            If System.Text.RegularExpressions.Regex.IsMatch(ids & "", "^\d+(,\d+)*$") Then conn.db("DELETE FROM {pre}info WHERE {pre}ID in(" & ids & ")", "execute")
            lognote = "工具→报错处理→批量删除（报错ID为：" & ids & "）"
        End If
        admin.InsertLog(1, lognote)
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Sub SaveRepWord()
        Dim url As String, txt() As String, Pos As String
        Dim iStart As String, iEnd As String, i As Integer
        url = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/repword.txt"

        Dim strTxt As String
        strTxt = Trim(Fun.getForm("txt", "post"))
        iStart = Fun.Str2Num(Fun.getForm("iStart", "post"))
        iEnd = Fun.Str2Num(Fun.getForm("iEnd", "post"))

        ' Each line is split at its first "=" into old and new word. Lines without "=", with an
        ' empty old word, or with equal old and new words are dropped: "foo=bar" is kept, while
        ' "=bar" and "foo=foo" are not.
        txt = Split(Trim(strTxt), vbCrLf)
        Dim words() As String = New String() {}
        For i = 0 To UBound(txt)
            Pos = InStr(txt(i), "=")
            If Pos > 0 Then
                '保留 旧词=新词 中旧词不为空且与新词不同的行
                If Left(txt(i), Pos - 1) <> "" And Left(txt(i), Pos - 1) <> Mid(txt(i), Pos + 1) Then
                    Push(words, txt(i))
                End If

            End If
        Next
        ' The file is overwritten with the kept lines; the redirect then starts doReplace at page
        ' 1 with totals of 0, so they are counted on the first page.
        Template.createTextFile(Join(words, vbCrLf), url)
        '按所填ID范围开始替换
        Fun.alertMsg("", "?doReplace/0/1/" & iStart & "/" & iEnd & "/0.html")
    End Sub

    ''' <summary>
    ''' Applies every rule in repword.txt to the des column of video rows, 1000 rows per request.
    ''' The segments are page count, page, min id, max id and total rows, in that order.
    ''' </summary>
    Sub doReplace()
        Dim url, sTemp As String, txt() As String, Pos As String
        Dim j As Integer
        url = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/repword.txt"

        If conn.isExistFile(url) Then
            sTemp = Trim(Fun.LoadFile(url))
            If sTemp <> "" Then
                txt = Split(sTemp, vbCrLf)

                Dim MinID As String, MaxID As String, allcount As String, pageNo As String, pagecount As String, conditions() As String, whereStr As String, key As String

                MinID = Fun.Str2Num(Template.Arr(3))
                MaxID = Fun.Str2Num(Template.Arr(4))
                pageNo = CInt(Fun.Str2Num(Template.Arr(2)))
                allcount = Fun.Str2Num(Template.Arr(5))
                pagecount = Fun.Str2Num(Template.Arr(1))
                pageNo = IIf(pageNo < 1, 1, pageNo)
                conditions = New String() {}
                If MinID > 0 Then Call Push(conditions, "{pre}id>" & (MinID - 1))
                If MaxID > 0 Then Call Push(conditions, "{pre}id<" & (MaxID + 1))
                whereStr = Trim(Join(conditions, " AND "))
                Dim rs As Object, oldWord As String
                rs = conn.db("SELECT {pre}id,{pre}name,{pre}des FROM {pre}video" & IIf(whereStr <> "", " WHERE " & whereStr, ""), "records3")
                rs.PageSize = 1000
                allcount = IIf(allcount > 0, allcount, rs.recordcount)
                pagecount = IIf(pagecount > 0, pagecount, rs.pagecount)
                If Not rs.EOF Then rs.absolutepage = pageNo
                If Not rs.EOF Then
                    Fun.echo("<div class=""container"" id=""cpcontainer"">正在替换,当前是第<font color='red'>" & pageNo & "</font>页,共<font color='red'>" & pagecount & "</font>页,共<font color='red'>" & allcount & "</font>部数据" & "<hr style=""border:1px solid #DEEFFA""/>")
                    For a As Integer = 0 To rs.PageSize - 1
                        key = rs(2)
                        oldWord = key
                        For j = 0 To UBound(txt) ' 关键词开始
                            Pos = InStr(txt(j), "=")
                            If Pos > 0 Then
                                ' Rules run in file order and each works on the text left by the
                                ' ones before it, so "a=b" followed by "b=c" turns "a" into "c".
                                ' The split uses the first "=", so a new word may itself contain
                                ' "=".
                                key = Fun.replaceStr(key, Mid(txt(j), 1, Pos - 1), Mid(txt(j), Pos + 1))
                            End If
                        Next ' 关键词结束
                        ' A row is written back through the recordset only when its text changed.
                        If key <> oldWord Then
                            Fun.echo("<font color=blue>成功替换 ID:" & rs(0) & vbTab & rs(1) & "</font><br/>")
                            rs(2) = key
                            rs.Update()
                        Else
                            Fun.echo("<font color=red>跳过替换 ID:" & rs(0) & vbTab & rs(1) & "</font><br/>")
                        End If

                        rs.Movenext()

                        If rs.EOF Then Exit For
                    Next
                    ' The next page is requested after a wait of 3000, with the totals carried
                    ' along; a page past the end gives the completion message.
                    conn.makeNextChannel("<br/>" & conn.getRunTime() & "<br/>" & "暂停3秒后继续替换", 3000, "?" & Template.Arr(0) & "/" & pagecount & "/" & (pageNo + 1) & "/" & MinID & "/" & MaxID & "/" & allcount & ".html")
                Else
                    Fun.die("操作完成")
                End If
                rs.Close() : rs = Nothing
            Else
                Fun.die("操作完成")
            End If
        Else
            Fun.die("文件不存在: " & url)
        End If
    End Sub

    Sub SaveTextSegment()
        Dim formStr As String, xmlcontent As String, totalnum As String, myTextsegments() As String, itemIndex As String
        myTextsegments = MG.getTextsegments()
        totalnum = UBound(myTextsegments)
        ' The first segment is 1-based: "3" edits item index 2, while 0 or a missing value gives
        ' -1 and appends the text. An index above the last item is refused.
        itemIndex = Fun.Str2Num(Template.Arr(1)) - 1
        formStr = Fun.getForm("newtxt", "post")
        If formStr = "" Then
            Fun.die("请输入内容")
        ElseIf Val(itemIndex) > Val(totalnum) Then
            Fun.die("修改失败,无效ID")
        ElseIf itemIndex > -1 Then
            myTextsegments(itemIndex) = formStr
        Else
            Call Push(myTextsegments, formStr)
        End If
        xmlcontent = "<?xml version=""1.0"" encoding=""gbk"" ?><root>%s</root>"
        Dim itemsXml As String
        itemsXml = ""
        For i As Integer = 0 To UBound(myTextsegments)
            ' The whole list is rewritten as one CDATA item element per entry and saved as gbk.
            itemsXml = itemsXml + "<item><![CDATA[" & myTextsegments(i) & "]]></item>"
        Next
        xmlcontent = Replace(xmlcontent, "%s", itemsXml)
        Template.createTextFile(xmlcontent, "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/textsegment.xml", "gbk")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Sub DelTextSegment()
        Dim itemIndex As String, xmlcontent As String, totalnum As Integer, myTextsegments() As String
        myTextsegments = MG.getTextsegments()
        totalnum = UBound(myTextsegments)
        itemIndex = Fun.Str2Num(Template.Arr(1)) - 1
        ' Nothing is written when the list is empty, the index is past the end, or the segment
        ' gives index -1; otherwise the item at itemIndex is left out of the rewritten file. The
        ' success message is shown in every case.
        If itemIndex <= totalnum And totalnum <> -1 And itemIndex <> -1 Then
            xmlcontent = "<?xml version=""1.0"" encoding=""gbk"" ?><root>%s</root>"
            Dim itemsXml As String
            itemsXml = ""
            For i As Integer = 0 To totalnum
                If i <> itemIndex Then itemsXml = itemsXml + "<item><![CDATA[" & myTextsegments(i) & "]]></item>"
            Next
            xmlcontent = Replace(xmlcontent, "%s", itemsXml)
            Template.createTextFile(xmlcontent, "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/textsegment.xml", "gbk")
        End If
        Fun.alertMsg("删除成功", Fun.getRefer)
    End Sub

    Function ShowField(ByVal Iconn As Object) As String

        Dim rs As Object, ListStr As String
        ListStr = ""
        ' Each row of the schema rowset gives one option from its column_Name value, so the same
        ' name in two tables gives two options.
        rs = Iconn.OpenSchema(4)

        Do While rs.EOF = False
            If ListStr = "" Then
                ListStr = "<option value='" & rs("column_Name") & "'>" & rs("column_Name") & "</option>"
            Else
                ListStr = ListStr & "<option value='" & rs("column_Name") & "'>" & rs("column_Name") & "</option>"
            End If
            rs.MoveNext()
        Loop
        rs.close()
        rs = Nothing
        ShowField = ListStr
    End Function

    '连接字符串中的数据源文件(Data Source= 或 dbq=)换成站点上的绝对路径; 没有数据源文件时为空
    Function GetAbsolutePath(ByVal RelativePath As String) As String
        GetAbsolutePath = ""
        Dim m As Match = Regex.Match(RelativePath, "(data source|dbq)=([^;]+)", RegexOptions.IgnoreCase)
        ' Index is zero-based, so Left keeps everything before the value, and Mid, which is
        ' one-based, resumes right after it: "Provider=x;Data Source=db/a.mdb;" keeps both ends
        ' and maps only "db/a.mdb".
        If m.Success Then GetAbsolutePath = Left(RelativePath, m.Groups(2).Index) & HttpContext.Current.Server.MapPath(Trim(m.Groups(2).Value)) & Mid(RelativePath, m.Groups(2).Index + m.Groups(2).Length + 1)
    End Function

    Sub Step2()
        Dim dbConn As Object, datasource As String, datatype As String
        dbConn = Nothing
        Dim channelid As String = Fun.getForm("ChannelID")
        If Val(channelid) = 0 Then Fun.die("请选择要导入的模型!")
        datasource = Fun.getForm("datasourcestr")
        datatype = Fun.getForm("datasourcetype")
        ' Only access and excel sources have their file path made absolute; an empty result, as
        ' when no Data Source or dbq is found, stops the request.
        If datatype = "acc" Or datatype = "excel" Then datasource = GetAbsolutePath(datasource)
        If datasource = "" Then Fun.die("请输入连接字符串!")
        If IsNothing(dbConn) Then
            On Error Resume Next
            dbConn = CreateObject("ADODB.Connection")
            dbConn.open(datasource)
            If Err.Number <> 0 Then
                Err.Clear()
                dbConn = Nothing
                Fun.die("数据源连接失败,请检查数据库连接!")
                Exit Sub '错误处理仍打开时 die 之后不会结束
            End If
        End If
        Dim TempField
        ' The column options fill {taldebex:TempField} in the second-step template, which is
        ' parsed and echoed.
        TempField = ShowField(dbConn)
        With Template
            .load("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/模板/工具/数据批量导入_下一步.html")
            .parseTopAndFoot()
            .parseSelf()
            .parseGlobal()
            .content = .content.replace("{taldebex:TempField}", TempField)
            .content = .content.replace("{taldebex:runinfo}", Fun.getRunTime())
            Fun.echo(.content)
        End With
    End Sub

    Sub Step3()
        Dim dbConn As Object, Rs As Object, datasource As String, datatype As String
        Dim no_title As String, yes_title As String, all_Record As String, num_error As String, TableName As String, getTitle As String, all_num As String, num_finish As Integer
        dbConn = Nothing
        Dim channelid As String = Fun.getForm("ChannelID")
        Dim ftitle As String = Fun.getForm("Title")
        '导入到所选模型的表(分类表的类型代码: 1 新闻, 2 商品, 5 图片)
        Dim toTable As String = ""
        ' Only model codes 1, 2 and 5 map to a table; any other value stops the request.
        Select Case Val(channelid)
            Case 1 : toTable = "news"
            Case 2 : toTable = "product"
            Case 5 : toTable = "photo"
        End Select
        If toTable = "" Then Fun.die("请选择要导入的模型!")
        If ftitle = "0" Then Fun.die("名称选项必须选择!")
        datasource = Fun.getForm("datasourcestr")
        datatype = Fun.getForm("datasourcetype")
        If datatype = "acc" Or datatype = "excel" Then datasource = GetAbsolutePath(datasource)
        If datasource = "" Then Fun.die("请输入连接字符串!")
        If IsNothing(dbConn) Then
            On Error Resume Next
            dbConn = CreateObject("ADODB.Connection")
            dbConn.open(datasource)
            ' On Error Resume Next stays in effect when the connection opens, so the table-open
            ' check below and later errors in the loop rely on Err instead of stopping the
            ' request.
            If Err.Number <> 0 Then
                On Error GoTo 0 '错误处理关闭后 die 才结束请求
                Fun.die("数据源连接失败,请检查数据库连接!")
            End If
        End If
        no_title = ""
        Rs = CreateObject("ADODB.RECORDSET")
        TableName = Fun.getForm("TableName")
        Rs.Open("Select * From [" & TableName & "]", dbConn, 1, 1)
        If Err.Number <> 0 Then
            On Error GoTo 0
            Fun.die("数据表打开失败,请检查数据表名!")
        End If
        all_Record = Rs.RecordCount
        ' A RecordCount of 0 or less is replaced by a count(*) query on the same table.
        If all_Record <= 0 Then all_Record = dbConn.Execute("Select count(*) From [" & TableName & "]")(0)
        num_finish = 0
        all_num = 0 : yes_title = 0 : num_error = 0
        For num_finish = 1 To all_Record
            all_num = all_num + 1
            getTitle = Rs(ftitle) & ""
            ' Rows with an empty title, or a title containing <, > or a single quote, are skipped
            ' and counted as errors; the rest are inserted into the name column through a
            ' parameter.
            If Fun.isNul(getTitle) Then
                num_error = num_error + 1
                no_title = no_title & "源数据库记录没有标题，所以跳过!<br/>"
            ElseIf InStr(getTitle, "<") <> 0 Or InStr(getTitle, ">") <> 0 Or InStr(getTitle, "'") <> 0 Then
                num_error = num_error + 1
                no_title = no_title & "标题有特殊字符跳过!<br/>"
            Else
                conn.db("insert into {pre}" & toTable & "({pre}name) values(?)", "execute", getTitle)
                yes_title = yes_title + 1
            End If
            Fun.echo("<br/>共<font color=red>" & all_Record & "</font> 条数据，正在导入第<font color=red>" & num_finish & "</font>条！出错跳过<font color=blue>" & num_error & "</font>条!" & vbCrLf)
            Rs.MoveNext()
            If num_finish >= all_Record Then Exit For
        Next
        Rs.Close() : Rs = Nothing
        getTitle = Nothing
        Fun.echo("<br/>恭喜！总<font color=red>" & all_Record & "</font>条，成功导入 <font color=red>" & yes_title & "</font> 条数据！出错 <font color=blue>" & num_error & "</font> 条" & vbCrLf)
        ' The skip notes are shown only when at least one row was skipped.
        If no_title <> "" Then Fun.echo("<br/><strong>以下记录重复没有再导入:</strong><br/><font color=red>" & no_title & "</font>" & vbCrLf)
    End Sub

End Class
