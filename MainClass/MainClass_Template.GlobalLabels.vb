Imports System.Data.OleDb
Imports System.Web
Imports System.Text.RegularExpressions
Partial Public Class MainClass_Template
    
    ''' <summary>
    ''' {pre} is replaced last, after the config values inserted by val() labels, so those values
    ''' may contain {pre} as well.
    ''' </summary>
    Sub parseGlobal()
        Dim fileDir As String
        If runMode2 = True Then
            fileDir = "config/"
        Else
            fileDir = ""
        End If
        ' Every "images/" gets the template prefix. With sitePath "" and defaultTemplate "t1" it
        ' becomes "/template/t1/images/", or "/template/t1/config/images/" when runMode2 holds.
        Content = Replace(Content, "images/", "/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/" & fileDir & "images/")
        Content = Fun.replacestr(Content, "{taldebex:currenttypeid}", currentTypeId)
        Dim k As Integer
        ' Arr needs sixteen items here. unarr(k) is URL-decoded, has "*" turned back into "/" and
        ' is HTML-encoded; arr(k) goes in as it stands.
        For k = 0 To 15
            Content = Fun.replacestr(Content, "{taldebex:unarr(" & k & ")}", HttpUtility.HtmlEncode(CStr(Fun.replacestr(HttpUtility.UrlDecode(Arr(k)), "*", "/"))))
            Content = Fun.replacestr(Content, "{taldebex:arr(" & k & ")}", Arr(k))
        Next
        Dim reg As Object, Matches As MatchCollection, match As Match, groups As GroupCollection, theresult As String
        If InStr(Content, "{taldebex:getTypeIds(") <> 0 Then
            ' \d* lets empty brackets through, so getTypeIds may receive "".
            reg = New Regex("\{taldebex:getTypeIds\((\d*)\)\}")
            Matches = (reg.Matches(Content))
            For Each match In Matches
                groups = match.Groups
                theresult = Trim(groups(1).Value)
                Content = Replace(Content, "{taldebex:getTypeIds(" & theresult & ")}", getTypeIds(theresult, ""))
            Next
        End If
        If InStr(Content, "{taldebex:ClassID3Name(") <> 0 Then
            ' One or more digits are required before CInt is applied.
            reg = New Regex("\{taldebex:ClassID3Name\((\d+)\)\}")
            Matches = (reg.Matches(Content))
            For Each match In Matches
                groups = match.Groups
                theresult = Trim(groups(1).Value)
                Content = Replace(Content, "{taldebex:ClassID3Name(" & theresult & ")}", ClassID3Name(CInt(theresult)))
            Next
        End If
        If InStr(Content, "{taldebex:val(") <> 0 Then
            reg = New Regex("\{taldebex:val\(([\S\s]*?)\)\}")
            Matches = (reg.Matches(Content))
            For Each match In Matches
                groups = match.Groups
                theresult = Trim(groups(1).Value)
                Content = Replace(Content, "{taldebex:val(" & theresult & ")}", Fun.Getconfig(theresult))
            Next
        End If
        ' Cookie values are HTML-encoded before they reach the page.
        Content = Fun.replacestr(Content, "{taldebex:userid}", HttpUtility.HtmlEncode(CStr(Fun.rCookie("pre_userid"))))
        Content = Fun.replacestr(Content, "{taldebex:username}", HttpUtility.HtmlEncode(CStr(Fun.rCookie("pre_username"))))
        Content = Fun.replacestr(Content, "{taldebex:now}", Now)
        Content = Fun.replacestr(Content, "{pre}", Fun.getConfig("TABLE_PRE"))
        ' rArr(0) is unescaped, has "/" turned into "*" and is HTML-encoded, so rArr needs at
        ' least one item.
        Content = Fun.replacestr(Content, "{taldebex:searchword}", HttpUtility.HtmlEncode(CStr(Fun.replaceStr(Fun.Unescape(rArr(0)), "/", "*"))))
    End Sub

    ''' <summary>
    ''' Any countType other than "all" or "day" returns 0.
    ''' </summary>
    Function getDataCount(countType As String) As Integer
        getDataCount = 0
        Dim selectsql As String
        selectsql = ""
        Select Case countType
            Case "all"
                Dim rs
                rs = conn.db("select count(*) from {pre}video", "execute")
                getDataCount = rs(0)
            Case "day"
                Dim rs
                rs = conn.db("select count(*) from {pre}video " & selectsql, "execute")
                getDataCount = rs(0)
        End Select
    End Function

    Sub parseSelf()
        If Not Fun.isExistStr(Content, "{self:") Then Exit Sub
        Dim selfSQL As String, selfPattern As String, selfArray As Array, i As Integer, mxTag As Integer, selfName As String, selfContent As String
        selfSQL = "select {pre}name,{pre}content from {pre}selflabel"
        selfPattern = "{self:([\s\S]+?)}"
        ' With caching on, the label table is read once and kept under a fixed key, and later
        ' calls reuse that array.
        If cacheStart = 1 Then
            If Not cache.chkCache("array_allselflabel_name_content") Then
                selfArray = conn.db(selfSQL, "array")
                cache.setCache("array_allselflabel_name_content", selfArray)
            Else
                selfArray = cache.getCache("array_allselflabel_name_content")
            End If
        Else
            selfArray = conn.db(selfSQL, "array")
        End If
        If IsArray(selfArray) Then
            ' The array is (column, row): column 0 is the label name and column 1 its content.
            For i = 0 To UBound(selfArray, 2)
                selfName = selfArray(0, i)
                selfContent = Fun.decodeHtml(selfArray(1, i))
                ' Content may hold alternatives split by "$$$". mxTag is the last index, or 0 when
                ' there is only one.
                mxTag = UBound(Split(selfContent, "$$$"), 1)
                Randomize()
                ' Rounding mxTag * Rnd() gives 0 to mxTag, but the end indexes are less likely.
                ' With three alternatives, index 0 wins for Rnd up to 0.25, index 1 up to 0.75,
                ' and index 2 above that.
                Dim selfR As Integer : selfR = CLng(mxTag * Rnd())
                If mxTag > 0 Then
                    selfContent = Split(selfContent, "$$$")(selfR)
                End If
                ' All copies of the same label get the same chosen alternative.
                Content = Replace(Content, "{self:" & selfName & "}", selfContent)
            Next
        End If

        Dim reg As Regex, Matches As MatchCollection, match As Match, groups As GroupCollection
        reg = New Regex(selfPattern)
        Matches = (reg.Matches(Content))
        For Each match In Matches
            groups = match.Groups
            Dim selfLabel As String : selfLabel = Trim(groups(1).Value)
        Next
    End Sub

    Sub WriteCacheFile(ByVal flag As String, ByVal txt As String)
        ' The text is written with the value of Fun.GetDateTime appended between CBTag and CETag,
        ' under flag.
        Call createTextFile(txt & CBTag & Fun.GetDateTime() & CETag, flag)
    End Sub


End Class
