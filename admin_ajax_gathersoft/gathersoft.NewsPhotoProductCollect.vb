' Starts back-end collection runs for news, photo albums and products, and picks the current entry
' from a comma-separated file list. The three collect routines follow the same path. Each checks
' that the rule file exists and, when a fresh run is requested, deletes that rule's .json and .tmp
' cache files. Each then parses the rule into gES and builds a gather process with two tasks.
' Handler names are attached as strings, and the routines differ only in TK2's success handler.
' gES, GP, TK1 and TK2 are class-level fields shared with those handlers.
Imports System.Web
Partial Public Class gathersoft

    ''*****************************************************
    '=======================================================
    '================后台采集==============================
    '=======================================================
    '''*******************************
    '''***********采集新闻************
    '''*******************************
    ''''*****************************
    Sub NewsCollect(ByVal sfile As String, ByVal Mode As String)
        ' The rule path and the cache path share the file name: for sfile "news1", the rule is
        ' ESdir & "news1" and the cache files are ENGINEDIR & ESCACHEDIR & "news1.json" and
        ' "news1.tmp".
        Dim ESdir As String = ENGINEDIR & ESCDIR
        Dim cacheFile = ENGINEDIR & ESCACHEDIR & sfile
        ' If the rule is missing, only the alert runs and no process is created.
        If Not conn.isExistFile(ESdir & sfile) Then
            Fun.alertMsg("规则不存在:\n" & ESdir & sfile, "")
        Else
            ' A fresh run is requested when Template.Arr(2) equals "true" or Mode is 0; otherwise
            ' the existing cache files are left in place.
            If Template.Arr(2) = "true" Or Mode = 0 Then
                If conn.isExistFile(cacheFile & ".json") Then Fun.delFile(cacheFile & ".json")
                If conn.isExistFile(cacheFile & ".tmp") Then Fun.delFile(cacheFile & ".tmp")
                If Template.cacheStart = 1 Then conn.clearCache("json://" & ESdir & sfile) ''删除缓存
            End If
            ' The rule is parsed from JSON into gES, and its keys (such as "charset") drive the
            ' process settings.
            gES = Collect.ParseJson(admin.loadFileOnCache("json://", ESdir & sfile)) ''加载模板
            '**导入模块
            GP = Collect.GatHerProcess(sfile, Mode, Me)
            TK1 = GP.CreateTask()
            TK2 = GP.CreateTask()
            GP.charset = gES("charset")
            ' Handlers are set as callback names with an [arguments] placeholder. TK1 success and
            ' all error handlers are common, and TK2 success selects the content-specific step.
            GP.onprogress = "GProgress([arguments])"
            GP.oncomplete = "GComplete([arguments])"
            TK1.onerror = "TKError([arguments])"
            TK1.onsuccess = "TK1Success([arguments])"
            TK2.onerror = "TKError([arguments])"
            TK2.onsuccess = "NewsTK2Success([arguments])"
            ' init is assigned last, after the charset and every handler are set.
            GP.init = "GInit([arguments])"
            ' Only these field references are cleared once wiring is done.
            TK2 = Nothing : TK1 = Nothing : GP = Nothing
            '****************************
        End If
    End Sub
    ''' <summary>
    ''' Splits the list on commas and indexes it with Template.Arr(2), using 0 when that value is
    ''' not numeric. For "a.txt,b.jpg", index "0" gives "a.txt", while index "1" gives "b.jpg",
    ''' which is rejected as not ending in ".txt".
    ''' </summary>
    Function getCurId(ByVal filename As String) As String
        Dim filelistArr() As String = Split(filename, ",")
        Dim idIndex As String = Template.Arr(2)
        idIndex = CInt(IIf(Fun.isNum(idIndex), idIndex, 0))
        Dim fileId As String
        If idIndex <= UBound(filelistArr) Then
            fileId = filelistArr(idIndex)
            If Right(fileId, 4) = ".txt" Then
                Return (fileId)
            End If
        End If
        ' An out-of-range index or a non-.txt entry returns -1, which becomes the string "-1".
        Return (-1)
    End Function
    '*************************************
    '''''*************************************
    ''''********采集相册********************
    ''''*************************************
    Sub PhotoCollect(ByVal sfile As String, ByVal Mode As String)
        Dim ESdir As String = ENGINEDIR & ESCDIR
        Dim cacheFile = ENGINEDIR & ESCACHEDIR & sfile
        If Not conn.isExistFile(ESdir & sfile) Then
            Fun.alertMsg("规则不存在:\n" & ESdir & sfile, "")
        Else
            If Template.Arr(2) = "true" Or Mode = 0 Then
                If conn.isExistFile(cacheFile & ".json") Then Fun.delFile(cacheFile & ".json")
                If conn.isExistFile(cacheFile & ".tmp") Then Fun.delFile(cacheFile & ".tmp")
                If Template.cacheStart = 1 Then conn.clearCache("json://" & ESdir & sfile) ''删除缓存
            End If
            gES = Collect.ParseJson(admin.loadFileOnCache("json://", ESdir & sfile)) ''加载模板
            '**导入模块
            GP = Collect.GatHerProcess(sfile, Mode, Me)
            TK1 = GP.CreateTask()
            TK2 = GP.CreateTask()
            GP.charset = gES("charset")
            GP.onprogress = "GProgress([arguments])"
            GP.oncomplete = "GComplete([arguments])"
            TK1.onerror = "TKError([arguments])"
            TK1.onsuccess = "TK1Success([arguments])"
            TK2.onerror = "TKError([arguments])"
            TK2.onsuccess = "PhotoTK2Success([arguments])"
            GP.init = "GInit([arguments])"
            TK2 = Nothing : TK1 = Nothing : GP = Nothing
            '****************************
        End If
    End Sub
    ''''''''****************************************
    '***********采集产品*************************
    '''*************************************
    Sub ProductCollect(ByVal sfile As String, ByVal Mode As String)
        Dim ESdir As String = ENGINEDIR & ESCDIR
        Dim cacheFile = ENGINEDIR & ESCACHEDIR & sfile
        If Not conn.isExistFile(ESdir & sfile) Then
            Fun.alertMsg("规则不存在:\n" & ESdir & sfile, "")
        Else
            If Template.Arr(2) = "true" Or Mode = 0 Then
                If conn.isExistFile(cacheFile & ".json") Then Fun.delFile(cacheFile & ".json")
                If conn.isExistFile(cacheFile & ".tmp") Then Fun.delFile(cacheFile & ".tmp")
                If Template.cacheStart = 1 Then conn.clearCache("json://" & ESdir & sfile) ''删除缓存
            End If
            gES = Collect.ParseJson(admin.loadFileOnCache("json://", ESdir & sfile)) ''加载模板
            '**导入模块
            GP = Collect.GatHerProcess(sfile, Mode, Me)
            TK1 = GP.CreateTask()
            TK2 = GP.CreateTask()
            GP.charset = gES("charset")
            GP.onprogress = "GProgress([arguments])"
            GP.oncomplete = "GComplete([arguments])"
            TK1.onerror = "TKError([arguments])"
            TK1.onsuccess = "TK1Success([arguments])"
            TK2.onerror = "TKError([arguments])"
            TK2.onsuccess = "ProductTK2Success([arguments])"
            GP.init = "GInit([arguments])"
            TK2 = Nothing : TK1 = Nothing : GP = Nothing
            '****************************
        End If
    End Sub
End Class
