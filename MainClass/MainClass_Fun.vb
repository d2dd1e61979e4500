Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web
Public Class MainClass_Fun

    ''' <summary>
    ''' Set once when the instance is created; getRunTime measures elapsed time from this moment.
    ''' </summary>
    Public starttime As Date = Now
    Public endtime As Date = starttime
    ''' <summary>
    ''' Left untyped and late-bound: it holds the case-insensitive Dictionary(Of String, String)
    ''' that getConfig loads on first use and keeps for the rest of this instance's life.
    ''' </summary>
    Public ConfigAttr
#Region "引入"

    ''' <summary>
    ''' Takes a virtual path and maps it to a physical one first; CreateDirectory also creates any
    ''' missing parent folders, and an existing folder is left alone.
    ''' </summary>
    Public Sub createFolder(ByVal folder As String)
        folder = HttpContext.Current.Server.MapPath(folder)
        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If
    End Sub
    ''' <summary>
    ''' Writes each config key and value to the response. It does not load the config itself, so
    ''' getConfig must already have run on this instance.
    ''' </summary>
    Public Sub ConfigAttrEach()
        Dim kvp As KeyValuePair(Of String, String)
        For Each kvp In ConfigAttr
            echo("key:" & kvp.Key & "-----value:" & kvp.Value & "<br/>")
        Next
    End Sub
    ''' <summary>
    ''' Loads /inc/inc.config only when ConfigAttr is still empty, so later calls reuse the parsed
    ''' dictionary. Key lookup ignores case. A missing key writes an error message and ends the
    ''' response through die.
    ''' </summary>
    Public Function getConfig(ByVal keyName As String) As String
        If IsNothing(ConfigAttr) Then
            ConfigAttr = Assembly("/inc/inc.config")
        End If
        If ConfigAttr.ContainsKey(keyName) Then

            Return ConfigAttr(keyName)
        Else
            die(keyName & "-键值不在项中(getConfig)")
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Replaces every match, and the replacement may refer to groups such as $1.
    ''' </summary>
    Public Function regExpReplace(ByVal contentstr As String, ByVal patternstr As String, ByVal replacestr As String) As String
        Dim r As New Regex(patternstr)
        Return r.Replace(contentstr, replacestr)
    End Function
    ''' <summary>
    ''' Parses text shaped like HTML attributes into a case-insensitive dictionary. For example,
    ''' a="x y" b=1 becomes a→"x y" and b→"1". A token without "=" is skipped, and a repeated key
    ''' keeps its last value.
    ''' </summary>
    Public Function parseAttr(ByVal attr As String)
        Dim dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim regex As New Regex("[\""](.*?)[\""]")
        Dim collection As MatchCollection = regex.Matches(attr)
        Dim groups As GroupCollection
        ' Inside each quoted value, "=" and spaces are swapped for placeholders, and the quotes
        ' are dropped with a space added after. This keeps the value whole through the later split
        ' on spaces and on "=". The placeholders are turned back at the end.
        For Each m As Object In collection

            groups = m.Groups
            attr = Replace(attr, m.Value, Replace(Replace(groups(1).Value, "=", "&equiv;"), " ", "&nbsp;") & " ")

        Next

        Dim att As String, i As Integer
        ' Runs of whitespace are collapsed to one space, so trimOuter only needs to remove a
        ' single space at each end before the split.
        att = regExpReplace(attr, "[\s]+", " ")
        att = trimOuter(att)
        Dim s As System.Array = att.Split(" ")
        Dim pa As System.Array
        Dim key As String, value As String
        dic.Clear()
        For i = 0 To UBound(s)

            If InStr(s(i), "=") Then

                ' Only the text between the first and second "=" is kept as the value. An "="
                ' inside quotes survives because it was hidden by the placeholder.
                pa = Split(s(i), "=")
                key = pa(0)
                value = pa(1)
                value = replacestr(value, "&nbsp;", " ")
                value = replacestr(value, "&equiv;", "=")
                If Not dic.ContainsKey(key) Then
                    dic.Add(key, value)
                Else
                    dic(key) = value
                End If
            End If
        Next
        Return dic
    End Function

    ''' <summary>
    ''' Reads a UTF-8 file from a virtual path and parses its key="value" pairs through parseAttr. A
    ''' missing file ends the response inside LoadFile.
    ''' </summary>
    Public Function Assembly(ByVal FileName As String)


        Return parseAttr(LoadFile(FileName))
    End Function
    Public Function GetRndPassword(ByVal PasswordLen As Integer) As String
        Dim tPassword As String
        Dim s As String
        Dim TempLen As Integer
        tPassword = ""
        ' Each character first picks a kind. CInt rounds secureRnd()*2 to the nearest whole
        ' number, so s is 0, 1 or 2: 0 adds an upper-case letter, 1 a digit and 2 a lower-case
        ' letter. The +97 puts letter codes in the lower-case range, which UCase lifts for case 0.
        For TempLen = 1 To PasswordLen
            s = CInt(secureRnd() * 2)
            If s = 0 Then
                s = CInt(secureRnd() * 25) + 97
                tPassword = tPassword & UCase(Chr(s))
            ElseIf s = 1 Then
                s = CInt(secureRnd() * 9)
                tPassword = tPassword & s
            ElseIf s = 2 Then
                s = CInt(secureRnd() * 25) + 97
                tPassword = tPassword & Chr(s)
            End If
        Next
        GetRndPassword = tPassword
    End Function
    ''' <summary>
    ''' Builds a Single in [0, 1) from four random bytes. The top 24 bits, 0 to 16777215, are
    ''' divided by 2^24, so the result never reaches 1. A new generator is created on every call.
    ''' </summary>
    Private Shared Function secureRnd() As Single
        Dim bytes(3) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return CSng((BitConverter.ToUInt32(bytes, 0) >> 8) / 16777216)
    End Function
    Public Function getRunTime() As String
        ' Ticks count 100-nanosecond steps, so dividing the difference by 10,000,000 gives
        ' seconds.
        Return "页面执行时间:" & (Date.Now.Ticks - starttime.Ticks) / 10000000 & "秒&nbsp;次数据查询"
    End Function
    Public Sub alertMsg(ByVal str As String, ByVal url As String)
        ' The URL and the message are both JavaScript-string encoded before going into the script.
        ' An empty url adds no redirect, and an empty message adds no alert.
        If url <> "" Then url = "location.href='" & HttpUtility.JavaScriptStringEncode(url) & "';"
        If Not isNul(str) Then str = "alert('" & HttpUtility.JavaScriptStringEncode(str) & "');"
        echo("<script>" & str & url & "</script>")
    End Sub

    Public Function getServername() As String
        Dim getStr, serverportstr As String
        serverportstr = HttpContext.Current.Request.ServerVariables("SERVER_PORT")
        getStr = HttpContext.Current.Request.ServerVariables("server_name")
        ' The port is added only when it is not 80, e.g. "host:8080".
        If serverportstr = "80" Then
            getServername = getStr
        Else
            getServername = getStr & ":" & serverportstr
        End If
    End Function

    Public Function GetDateTime() As String
        Dim now_s As String
        ' Now is turned into a string and then read back by Year, Month and the rest. Each part
        ' except the year is padded to two digits, giving 14 digits such as "20240105093007".
        now_s = Now()
        Return Year(now_s) & Right("0" & Month(now_s), 2) & Right("0" & Day(now_s), 2) & Right("0" & Hour(now_s), 2) & Right("0" & Minute(now_s), 2) & Right("0" & Second(now_s), 2)
    End Function

    Public Function getStrByLen(ByVal str As String, ByVal strlen As Integer) As String
        Dim st As Integer, i As Integer, c As Integer, n As Integer
        str = Trim(str)
        If isNul(str) Then
            getStrByLen = ""
        Else
            st = Len(str)
            n = 0
            ' Each character with a code above 255 weighs 2, and any other weighs 1. The prefix
            ' ends at the first character where the running weight reaches strlen. For "中文ab" with
            ' strlen 3 the weights go 2 then 4, so "中文" is returned. The result can therefore go
            ' one unit past strlen.
            For i = 1 To st
                c = AscW(Mid(str, i, 1))
                If c < 0 Or c > 255 Then
                    n = n + 2
                Else
                    n = n + 1
                End If
                If n >= strlen Then
                    getStrByLen = Left(str, i)
                    Exit Function
                End If
            Next
            getStrByLen = Left(str, st)
        End If
    End Function
    '显示长度: 双字节字符(中文等)算 2, 其余算 1
    Public Function computeStrLen(ByVal str As String) As Integer
        ' Nothing becomes "" through the concatenation, so it counts as 0.
        Return (str & "").Sum(Function(ch) If(AscW(ch) > 255, 2, 1))
    End Function
    Public Sub clearAll()
        ' The lock stops other requests from touching Application state while all of it is
        ' removed.
        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application.Contents.RemoveAll()
        HttpContext.Current.Application.UnLock()

    End Sub
    Public Function replaceSpecial(ByVal str As String) As String
        ' Doubles each single quote, as a SQL string literal needs.
        Return replacestr(str, "'", "''")
    End Function

    Public Function LoadFile(ByVal FileName As String) As String
        If FileName = "" Then LoadFile = "" : Exit Function
        ' The path is virtual and is mapped before reading. A missing file writes the physical
        ' path with the message and ends the response.
        FileName = HttpContext.Current.Server.MapPath(FileName)
        If System.IO.File.Exists(FileName) = True Then
            Return System.IO.File.ReadAllText(FileName, System.Text.Encoding.UTF8)
        Else
            die("加载文件不存在：" & FileName)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Unlike the other file helpers, this one takes a physical path. It deletes depth-first: files
    ''' and subfolders are removed before the folder itself. Any exception is swallowed, so a
    ''' failure can leave the tree partly deleted with no sign to the caller.
    ''' </summary>
    Public Shared Sub DeleteDir(ByVal aimPath As String)
        Try
            '判断要删除的文件夹是否存在
            If Not System.IO.Directory.Exists(aimPath) Then Exit Sub

            Dim fileList As String() = Directory.GetFileSystemEntries(aimPath)

            For Each entry As String In fileList
                '先当做目录处理如果存在这个目录就递归Delete该目录下面的文件  
                If Directory.Exists(entry) Then
                    DeleteDir(Path.Combine(aimPath, Path.GetFileName(entry)))
                Else
                    '否则 直接删除文件  
                    File.Delete(Path.Combine(aimPath, Path.GetFileName(entry)))
                End If

            Next
            '再删除已清空的文件夹本身
            Directory.Delete(aimPath)
        Catch ex As Exception '异常处理  
        End Try
    End Sub
    Public Sub delFile(ByVal aimPath As String)
        ' The path is virtual and is mapped here.
        File.Delete(HttpContext.Current.Server.MapPath(aimPath))
    End Sub
    ''' <summary>
    ''' The thresholds are 2^30, 2^20 and 2^10. The value is rounded to three decimals by
    ''' CLng(x*1000)/1000, so 1536 gives "1.5 KB". Sizes below 1024 get "B" with no space. The
    ''' parameter is an Integer, which bounds the largest size it can take.
    ''' </summary>
    Public Function cSize(ByVal tSize As Integer) As String
        If tSize >= 1073741824 Then
            cSize = CLng(tSize / 1073741824 * 1000) / 1000 & " GB"
        ElseIf tSize >= 1048576 Then
            cSize = CLng(tSize / 1048576 * 1000) / 1000 & " MB"
        ElseIf tSize >= 1024 Then
            cSize = CLng(tSize / 1024 * 1000) / 1000 & " KB"
        Else
            cSize = tSize & "B"
        End If
    End Function
#End Region

    Public Function rCookie(ByVal cookieName As String) As String
        If HttpContext.Current.Request.Cookies(cookieName) IsNot Nothing Then
            ' The cookie value is HTML-encoded before it is returned, and a missing cookie gives
            ' "".
            rCookie = HttpContext.Current.Server.HtmlEncode(HttpContext.Current.Request.Cookies(cookieName).Value)
        Else
            rCookie = ""
        End If
    End Function
    Public Sub wCookie(ByVal cookieName As String, ByVal cookieValue As String)
        HttpContext.Current.Response.Cookies(cookieName).Value = cookieValue

    End Sub

    Public Function codeHtml(ByVal str As String, ByVal style As String) As String
        ' Prefixing "" makes a Nothing style fall to Case Else, which returns str unchanged.
        Select Case "" & style
            Case "en"
                codeHtml = encodeHtml(str)
            Case "de"
                codeHtml = decodeHtml(str)
            Case Else
                codeHtml = str

        End Select
    End Function


    Public Function encodeHtml(ByVal str As String) As String
        If isNul(str) Then encodeHtml = "" : Exit Function
        ' "&" is replaced first so that the entities added after it are not encoded twice. Because
        ' of that, a "&hellip;" already in the input has become "&amp;hellip;", and the next lines
        ' turn that form into literal characters. Single quotes are not encoded.
        str = Replace(str, "&", "&amp;")
        str = Replace(str, "<", "&lt;")
        str = Replace(str, ">", "&gt;")
        str = Replace(str, """", "&quot;")
        str = Replace(str, "&amp;hellip;", "…")
        str = Replace(str, "&amp;middot;", ".")
        encodeHtml = str
    End Function
    Public Function decodeHtml(ByVal str As String) As String
        If Len(str) = 0 Or Trim(str) = "" Then
            decodeHtml = ""
            Exit Function
        End If
        ' "&amp;" is decoded last so that "&amp;lt;" ends as the text "&lt;" and not as "<". A
        ' string of only whitespace returns "".
        str = Replace(str, "&lt;", "<")
        str = Replace(str, "&gt;", ">")
        str = Replace(str, "&quot;", """")
        str = Replace(str, "&apos;", "'")
        str = Replace(str, "&amp;", "&")
        decodeHtml = str
    End Function
    ' style's yyyy, mm (month), dd, hh, nn (minute) and ss become the parts of the date Times, two
    ' digits each but the year: "yyyymm" gives "202405". A value that is no date is returned as is.
    Public Function ReplaceTime(ByVal Times As String, ByVal style As String) As String
        ReplaceTime = Times
        If Not IsDate(Times) Then Exit Function
        Dim t As Date = CDate(Times)
        ' The month "mm" is replaced before "nn" puts minute digits in, so the minute digits are
        ' never read as a month token.
        ReplaceTime = Replace(Replace(Replace(style, "yyyy", t.ToString("yyyy")), "mm", t.ToString("MM")), "dd", t.ToString("dd"))
        ReplaceTime = Replace(Replace(Replace(ReplaceTime, "hh", t.ToString("HH")), "nn", t.ToString("mm")), "ss", t.ToString("ss"))
    End Function

    Public Function getSubStrByFromAndEnd(ByVal str As String, ByVal startStr As String, ByVal endStr As String, ByVal operType As String) As String
        Dim i As Integer
        Dim h As Integer
        Select Case operType
            Case "start"
                i = InStr(str, startStr) + Len(startStr)
                h = Len(str) + 1
            Case "end"
                i = 1
                h = InStr(i, str, endStr)

            Case Else
                i = InStr(str, startStr) + Len(startStr)
                h = InStr(i, str, endStr)
        End Select
        If h = 0 Then h = Len(str) + 1 '没有结束标记时取到末尾
        getSubStrByFromAndEnd = Mid(str, i, h - i)
    End Function
    ''' <summary>
    ''' Returns the text between the first s and the next e after it. It returns "" when the input
    ''' is empty or either marker is not found.
    ''' </summary>
    Public Function StrSlice(ByVal stxt As String, ByVal s As String, ByVal e As String) As String
        Dim i As Integer
        If stxt = "" Then StrSlice = "" : Exit Function
        i = InStr(stxt, s)
        If i = 0 Then StrSlice = "" : Exit Function
        stxt = Mid$(stxt, i + Len(s))
        i = InStr(stxt, e)
        If i = 0 Then StrSlice = "" : Exit Function
        StrSlice = Mid$(stxt, 1, i - 1)
    End Function

    Public Sub die(ByVal str As String)
        ' An empty message ends the response without writing anything.
        If Not isNul(str) Then echo(str)

        HttpContext.Current.Response.End()
    End Sub

    Public Sub echo(ByVal str As String)
        HttpContext.Current.Response.Write(str)
        ' Every write is flushed at once, so output reaches the client as it is produced.
        HttpContext.Current.Response.Flush()
    End Sub

    ''' <summary>
    ''' Removes at most one space at each end; callers collapse whitespace first where more may
    ''' occur.
    ''' </summary>
    Public Function trimOuter(ByVal str As String) As String

        trimOuter = str
        If Left(trimOuter, 1) = " " Then

            trimOuter = Right(trimOuter, Len(trimOuter) - 1)

        End If
        If Right(trimOuter, 1) = " " Then

            trimOuter = Left(trimOuter, Len(trimOuter) - 1)

        End If

    End Function
    Public Function parseAttrLen(ByVal attr As String, ByVal attrlen As String) As String
        Dim att As String = ""
        ' An attrlen that is not numeric returns attr unchanged, with no entity conversion.
        If isNum(attrlen) Then
            att = GotTopic(attr, CInt(attrlen))
            'GotTopic 的结果已转为实体, 与整段转换的结果相同即未截断
            If att = GotTopic(attr, Len(attr) * 2) Then
                Return att
            Else
                Return att & "..."
            End If

        Else
            Return attr
        End If

    End Function
    Public Function isNum(ByVal str As String) As Boolean
        If Not isNul(str) Then
            isNum = IsNumeric(str)
        Else
            isNum = False
        End If
    End Function

    ''' <summary>
    ''' Works like getStrByLen, with characters whose Asc code is above 255 weighing 2. Before
    ''' counting, the &amp;nbsp;, &amp;quot;, &amp;gt; and &amp;lt; entities are decoded so each
    ''' counts as one character. The kept prefix is then re-encoded for spaces, quotes and angle
    ''' brackets. A strlen of 0 returns str unchanged and not re-encoded.
    ''' </summary>
    Public Function GotTopic(ByVal str As String, ByVal strlen As Integer) As String
        Dim i As Integer
        Dim C As String
        Dim Length As String
        Dim L_T As String
        Dim Ll As String
        Dim Rr As String
        If str = "" Then
            GotTopic = ""
            Exit Function
        ElseIf strlen = 0 Then
            GotTopic = str
            Exit Function
        Else
            str = Replace(Replace(Replace(Replace(str, "&nbsp;", " "), "&quot;", """"), "&gt;", ">"), "&lt;", "<")
            Length = Len(str)
            Ll = 0
            L_T = str
            For i = 1 To Length
                C = Asc(Mid(str, i, 1))
                If C > 255 Then
                    Ll = Ll + 2
                Else
                    Ll = Ll + 1
                End If
                If Ll >= strlen Then
                    L_T = Left(str, i)
                    Exit For
                End If
            Next
            If L_T <> str Then
                L_T = L_T
            End If
            Rr = Replace(Replace(Replace(Replace(L_T, " ", "&nbsp;"), """", "&quot;"), ">", "&gt;"), "<", "&lt;")
            GotTopic = Rr
        End If
    End Function

    Public Function replaceStr(ByVal str As String, ByVal finStr As String, ByVal repStr As String) As String
        ' Callers write it as replacestr; Visual Basic names ignore case.
        replacestr = Replace(str, finStr, repStr)
    End Function

    Public Function isExistStr(ByVal str As String, ByVal findstr As String) As Boolean
        ' An empty haystack or an empty search string gives False.
        If isNul(str) Or isNul(findstr) Then
            isExistStr = False
        ElseIf InStr(str, findstr) > 0 Then
            isExistStr = True
        Else
            isExistStr = False
        End If
    End Function

    Public Function isNul(ByVal str As String) As Boolean
        ' In a Visual Basic string comparison Nothing equals "", so both cases count as empty.
        If str = Nothing Or str = "" Then
            isNul = True
        Else
            isNul = False
        End If
    End Function
    ''' <summary>
    ''' Both values are evaluated before the call, whichever one is returned.
    ''' </summary>
    Public Function ifthen(ByVal Bol As Boolean, ByVal val As String, ByVal val2 As String) As String
        If Bol Then
            Return val
        Else
            Return val2
        End If
    End Function
    Public Function Unescape(ByVal pstrInput As String) As String
        ' Returns the input unchanged.
        Unescape = pstrInput
    End Function
    Public Function isExistFolder(ByVal fileDir As String) As Boolean
        Try '处理可能出现的例如权限不足或者不存在驱动器等问题。
            ' Maps the virtual path first; any exception, such as a denied access or a bad drive,
            ' gives False.
            Return System.IO.Directory.Exists(HttpContext.Current.Server.MapPath(fileDir))
        Catch ex As Exception
            isExistFolder = False
        End Try
    End Function
    Public Function isExistFile(ByVal fileDir As String) As Boolean
        Try '处理可能出现的例如权限不足或者不存在驱动器等问题。
            Return System.IO.File.Exists(HttpContext.Current.Server.MapPath(fileDir))
        Catch ex As Exception
            isExistFile = False
        End Try
    End Function
    Public Function escape(ByVal pstrInput As String) As String
        ' Returns the input unchanged.
        escape = pstrInput
    End Function
    Public Function GetMd5Hash(ByVal input As String) As String
        Dim md5Hash As System.Security.Cryptography.MD5, data() As Byte, sBuilder As StringBuilder
        Dim i As Integer
        md5Hash = System.Security.Cryptography.MD5.Create()
        ' Hashes the UTF-8 bytes and writes each byte as two lower-case hex digits, giving 32
        ' characters.
        data = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        sBuilder = New StringBuilder()
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        GetMd5Hash = sBuilder.ToString()
    End Function
    'md5 小写十六进制; n=16 取中间16位
    Public Function MD5(ByVal str As String, Optional ByVal n As Integer = 32) As String
        MD5 = GetMd5Hash(str & "")
        ' Characters 9 to 24 of the 32-digit hex string form the 16-character form.
        If n = 16 Then MD5 = Mid(MD5, 9, 16)
    End Function

    '数字字符串转为数值, 非数字为0
    Public Function Str2Num(ByVal str As String) As Double
        If isNum(str) Then Return CDbl(str)
        Return 0
    End Function
    '转为长整数, 非数字为0
    Public Function ChkClng(ByVal str As String) As Long
        If isNum(str) Then Return CLng(str)
        Return 0
    End Function
    '去掉两端所有的 trimStr
    Public Function trimOuterStr(ByVal str As String, ByVal trimStr As String) As String
        ' Concatenating "" turns Nothing into "". With "-", "--a--" becomes "a".
        str = str & ""
        If trimStr = "" Then Return str
        While str.StartsWith(trimStr)
            str = str.Substring(trimStr.Length)
        End While
        While str.EndsWith(trimStr)
            str = str.Substring(0, str.Length - trimStr.Length)
        End While
        Return str
    End Function
    '按 JS 式正则 "/pattern/flags" 替换: i 不分大小写, g 全部替换(否则只换第一个)
    Public Function RegReplace(ByVal str As String, ByVal pattern As String, ByVal replaceWith As String) As String
        ' The pattern must start with its delimiter, because the body is taken from index 1 up to
        ' the last "/". "/ab+/gi" gives the body "ab+" and the flags "gi". A count of -1 replaces
        ' every match, and 1 replaces only the first.
        Dim e As Integer = pattern.LastIndexOf("/")
        Dim flags As String = LCase(pattern.Substring(e + 1))
        Dim r As New Regex(pattern.Substring(1, e - 1), If(flags.Contains("i"), RegexOptions.IgnoreCase, RegexOptions.None))
        Return r.Replace(str & "", replaceWith, If(flags.Contains("g"), -1, 1))
    End Function
    '从1起的位置(同 InStr), 找不到为-1
    Public Function JsIndexOf(ByVal str As String, ByVal findStr As String) As Integer
        JsIndexOf = InStr(str & "", findStr & "")
        If JsIndexOf = 0 Then JsIndexOf = -1
    End Function
    '分类数组 (conn.get*TypeLists) 的字段, 按此顺序
    Public Const TypeFields As String = "{pre}id,{pre}upid,{pre}name,{pre}enname,{pre}sort,{pre}hide,{pre}template,{pre}subtemplate"
    '分类数组中字段的下标
    Public Function getTypeindex(ByVal field As String) As Integer
        ' field must carry the literal {pre} prefix: "{pre}name" gives 2, and an unknown field
        ' gives -1.
        Return Array.IndexOf(Split(TypeFields, ","), field)
    End Function
    'n 位随机数字
    Public Function MakeRandom(ByVal n As Integer) As String
        Dim s As New StringBuilder()
        For i As Integer = 1 To n
            ' Int truncates a value in [0, 1) times 10, so each digit is 0 to 9. An n of 0 or less
            ' gives "".
            s.Append(Int(secureRnd() * 10))
        Next
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Both sources are trimmed. "both" prefers the query string and falls back to the posted form
    ''' when the query value is empty. Any other ftype gives "".
    ''' </summary>
    Public Function getForm(ByVal element As String, Optional ByVal ftype As String = "both") As String

        Dim tstr1 As String, tstr2 As String
        tstr1 = Trim(HttpContext.Current.Request.QueryString(element))
        tstr2 = Trim(HttpContext.Current.Request.Form(element))
        Select Case ftype
            Case "get"
                getForm = tstr1
            Case "post"
                getForm = tstr2
            Case "both"
                If isNul(tstr1) Then
                    getForm = tstr2
                Else
                    getForm = tstr1
                End If
            Case Else
                getForm = ""
        End Select

    End Function
    Public Function getRefer() As String
        Dim getStr As String
        getStr = HttpUtility.UrlDecode(HttpContext.Current.Server.UrlEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")))   '''来自何处的请求
        ' A non-empty REFERER form field overrides the Referer header.
        If Not isNul(HttpContext.Current.Request.Form("REFERER")) Then getStr = HttpContext.Current.Request.Form("REFERER") '还原后生成页面的表单带来的来路
        getRefer = getStr
    End Function

    Public Function getIp() As String
        Dim getStr As String
        ' The X-Forwarded-For header is used when present, and the remote address otherwise.
        ' Single quotes are stripped. A comma-separated list is cut to its first entry through
        ' getSubStrByFromAndEnd's "end" mode.
        getStr = HttpContext.Current.Request.ServerVariables("Http_X_Forwarded_For") '''客户端的IP  
        If getStr = "" Then
            getStr = HttpContext.Current.Request.ServerVariables("Remote_Addr")
        End If
        getStr = Replace(getStr, "'", "")
        If isExistStr(getStr, ",") Then
            getStr = getSubStrByFromAndEnd(getStr, "", ",", "end")
        End If
        getIp = getStr
    End Function

    Public Function SystemWin() As String
        Dim getStr As String
        getStr = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT")

        ' The specific NT 5.x versions are tested before the plain "Windows NT" match, which would
        ' otherwise catch them; any later NT version falls to "WinNT".
        If InStr(getStr, "Windows NT 5.2") Then
            getStr = "Win2003"
        ElseIf InStr(getStr, "Windows NT 5.0") Then
            getStr = "Win2000"
        ElseIf InStr(getStr, "Windows NT 5.1") Then
            getStr = "WinXP"
        ElseIf InStr(getStr, "Windows NT") Then
            getStr = "WinNT"
        ElseIf InStr(getStr, "Windows 9") Then
            getStr = "Win9x"
        ElseIf InStr(getStr, "unix") Or InStr(getStr, "linux") Or InStr(getStr, "SunOS") Or InStr(getStr, "BSD") Then
            getStr = "类似Unix"
        ElseIf InStr(getStr, "Mac") Then
            getStr = "Mac"
        Else
            getStr = "Other"
        End If
        SystemWin = getStr
    End Function
    Public Function getAgent() As String
        getAgent = HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT")
    End Function
    Public Sub CheckBanIP(ByVal ip As String)
        ' The ban list comes from the banIPS config key. getConfig keeps the parsed config, so the
        ' repeated getBanIPS calls read the file only once per instance.
        If "" & getBanIPS() = "" Then
            Exit Sub
        End If
        Dim a As String(), i As Integer, e As Integer
        Dim ss As String
        ss = replacestr(getBanIPS(), " ", "")
        a = Split(ss, ",")
        e = UBound(a)


        ' The exact-match test wraps the raw list in commas so that only whole entries match. It
        ' runs on the list before spaces are removed, so an entry with spaces around it is left to
        ' the loop below.
        If InStr(" ," & getBanIPS() & ",", "," & ip & ",") > 0 Then
            die("havecomment")
        End If


        For i = 0 To e
            ' An entry with "*" is compared part by part with the dotted IP, and "*" matches any
            ' part. Only entries with exactly four parts are tested this way. An entry without "*"
            ' must equal the IP exactly.
            If InStr(" " & a(i), "*") > 0 Then
                Dim ia1 As String(), ip1 As String()
                ia1 = Split(a(i), ".")
                ip1 = Split(ip, ".")
                If UBound(ia1) = 3 Then
                    If (ia1(0) = ip1(0) Or ia1(0) = "*") And (ia1(1) = ip1(1) Or ia1(1) = "*") And (ia1(2) = ip1(2) Or ia1(2) = "*") And (ia1(3) = ip1(3) Or ia1(3) = "*") Then
                        die("haveleave")
                    End If
                End If
            Else
                If a(i) = ip Then
                    die("haveleave")
                End If
            End If

        Next

    End Sub
    Public Function getBanIPS() As String
        Return getConfig("banIPS")

    End Function
    '播放地址(每行一个)整理为播放列表, formstr 为播放器ID: 每行给出一集 "第N集$地址$ID"
    Public Function repairStr(ByVal vstr As String, ByVal formstr As String) As String
        Dim n As Integer = 1
        repairStr = ""
        ' Line feeds are removed and the text is split on carriage returns, so both CRLF and CR
        ' line ends work. Blank lines are skipped and do not advance the episode number. For
        ' example, "a", blank, "b" with formstr "p" gives "第1集$a$p" and "第2集$b$p", each ending in
        ' CRLF.
        For Each v As String In Split(Replace("" & vstr, Chr(10), ""), Chr(13))
            If Not isNul(v) Then
                repairStr = repairStr & "第" & n & "集$" & Trim(v) & "$" & formstr & vbCrLf
                n = n + 1
            End If
        Next
    End Function

End Class
