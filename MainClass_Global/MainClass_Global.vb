Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports admin_fun
Imports System.Web

''' <summary>
''' Serves the admin side: template file reading and listing, cache clearing, environment listings,
''' login checks, logging, and XML-backed settings kept in the Attr dictionary. Most list functions
''' return fields joined by "[taldebex:1]", with records separated by "[taldebex:2]".
''' </summary>
Public Class MainClass_Global

#Region "全局变量赋值模块"
    ''' <summary>
    ''' Replaced as a whole by Assembly, updated one key at a time by mListAdd, and read back
    ''' through getAttr.
    ''' </summary>
    Private Attr As New Dictionary(Of String, String) 'attr
    Private Fun = New MainClass.MainClass_Fun 'Fun为以方法函数为主的类
    ''' <summary>
    ''' Its constructor parses the current request into Template.Arr. TemplateEdit,
    ''' AreaTemplateFolder, AreaTemplateFile, the collect listings and getTextsegment all read
    ''' Template.Arr(2) from it.
    ''' </summary>
    Private Template = New MainClass.MainClass_Template 'Template为以标签替换方法为主的类
    Private conn = New MainClass.MainClass_DB 'conn为以数据库访问为主的类
    ''' <summary>
    ''' Holds one parsed rule file at a time inside CollectNewsTemplateFile and is reset after each
    ''' file.
    ''' </summary>
    Private gES  'ES为全局使用的对象XML
    Private adminFun = New admin_Global '后台公用函数类

#End Region '全局变量赋值结束

#Region "系统设置变量模块"
    Public IsInstall As Boolean = False
    ''' <summary>
    ''' Field initializers run in declaration order, so Fun already exists when this line calls it.
    ''' </summary>
    Public ENGINEDIR As String = "../template/" & Fun.getconfig("defaultTemplate") & "/collect/" '默认模板生成文件目录
    ''' <summary>
    ''' Inserted into the log INSERT without quotes, so it must be a valid SQL expression for the
    ''' current time.
    ''' </summary>
    Public SqlNowString As String = Fun.getconfig("SqlNowString") 'sql当前时间
#End Region

#Region "模板管理"
    '结束**************************************************************************************************************
    '函数名：TemplateEdit
    '作  用：模板内容获取
    '参  数：en
    '返回值：模板文件内容
    '结束:**************************************************************************************************************
    Public Function TemplateEdit(ByVal en As String) As String
        Dim TxStr As String
        Dim FileName As String
        Dim FileExt As String
        ' The file path comes from the third request argument. It is URL-decoded and each "*"
        ' becomes "/", so "..*template*a*index.html" reads "../template/a/index.html".
        FileName = Replace(HttpUtility.UrlDecode(Template.Arr(2)), "*", "/")
        ' The extension is everything from the last "." onward. A name with no "." makes InStrRev
        ' return 0, and Mid with a start of 0 raises an exception.
        FileExt = Mid(FileName, InStrRev(FileName, "."))

        '只读取模板目录之内的文件
        If (FileExt = ".html" Or FileExt = ".htm" Or FileExt = ".js" Or FileExt = ".css" Or FileExt = ".vb" Or FileExt = ".config" Or FileExt = ".txt" Or FileExt = ".asp" Or FileExt = ".aspx") AndAlso InTemplateFolder(FileName) Then
            TxStr = Fun.LoadFile(FileName)
            ' Any value other than "en" rewrites "</textarea>" as "[/textarea]", so the content
            ' cannot close a surrounding textarea element.
            If en = "en" Then
                TxStr = TxStr
            Else
                TxStr = Fun.replaceStr(TxStr, "</textarea>", "[/textarea]")
            End If
            TemplateEdit = TxStr
        Else
            ' A refusal returns this message text instead of file content, and callers get it as
            ' an ordinary string.
            TemplateEdit = "操作被禁止"
        End If
    End Function
    '文件或文件夹须在模板文件夹(template/)内
    Public Function InTemplateFolder(ByVal FileName As String) As Boolean
        Try
            ' GetFullPath resolves "." and ".." segments, and the root ends with exactly one
            ' separator. Because of that separator, a sibling folder such as "template2" does not
            ' pass the prefix test.
            Dim root As String = Path.GetFullPath(HttpContext.Current.Server.MapPath("/" & Fun.getconfig("sitePath") & "template/")).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' The candidate loses its trailing separator, so the template folder itself fails and
            ' only paths below it pass. The test ignores case, and any exception from mapping or
            ' resolving the path returns False.
            Return Path.GetFullPath(HttpContext.Current.Server.MapPath(FileName)).TrimEnd(Path.DirectorySeparatorChar).StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    '结束**************************************************************************************************************
    '函数名：parse_str
    '作  用：分析参数
    '参  数：str
    '返回值：参数字典
    '结束:**************************************************************************************************************
    Public Function parse_str(ByVal str As String)
        ' Splits "a=1&b" into a -> "1" and b -> "". Text after a second "=" in one pair is dropped
        ' and values are not URL-decoded. A repeated key makes Scripting.Dictionary.Add raise an
        ' error.
        Dim VStr() As String
        Dim [CStr]() As String
        Dim i As Integer
        Dim ArrVS = CreateObject("Scripting.Dictionary")
        VStr = Split(str, "&")
        For i = 0 To UBound(VStr)
            [CStr] = Split(VStr(i), "=")
            If UBound([CStr]) > 0 Then
                ArrVS.add([CStr](0), [CStr](1))
            Else
                ArrVS.add([CStr](0), "")
            End If
        Next
        parse_str = ArrVS
    End Function
#End Region '模板管理模块结束

#Region "缓存管理"
    '结束**************************************************************************************************************
    '函数名：clearCache
    '作  用：清除锁定缓存
    '参  数：p_cacheName
    '返回值：无
    '结束:**************************************************************************************************************
    Public Sub clearCache(ByVal p_cacheName As String)
        ' The lock keeps other requests from writing Application state while the entry changes.
        HttpContext.Current.Application.Lock()
        ' The key is the cacheFlag setting followed by the lowercased name. The entry is set to ""
        ' rather than removed, so it still appears in A_Application as a plain value.
        HttpContext.Current.Application.Item(Fun.getconfig("cacheFlag") + LCase(p_cacheName)) = ""
        HttpContext.Current.Application.UnLock()
    End Sub


#End Region '缓存管理结束

#Region "默认变量赋值模块"
    '结束**************************************************************************************************************
    '函数名：TemplateFolderOption
    '作  用：返回模板目录下拉选项
    '参  数：无
    '返回值：下拉选项列表
    '结束:**************************************************************************************************************
    Public Function TemplateFolderOption() As String
        ' Builds option elements for the folders under the template directory and marks the
        ' configured default template as selected.
        Dim tempFileName As String
        Dim tempFile
        Dim TemplateList As String = ""
        Dim IsCache As Integer
        Dim i As String
        Dim selectText As String

        If IsCache = 1 Then
            If conn.chkCache("/Template/的目录") Then
                tempFile = conn.getCache("/Template/的目录")
            Else
                tempFile = getFolderList("../template")
                conn.setCache("/Template的目录/", getFolderList("../template"))
            End If
        Else
            tempFile = getFolderList("../template")
        End If
        For Each i In tempFile
            ' The folder name is the first comma field of each getFolderList entry.
            tempFileName = Split(i, ",")(0)
            If tempFileName = Fun.getconfig("defaultTemplate") Then
                selectText = "selected"
            Else
                selectText = ""
            End If
            TemplateList = TemplateList & "<option value='" & tempFileName & "' " & selectText & ">" & tempFileName & "</option>"
        Next
        TemplateFolderOption = TemplateList
    End Function
    Public Sub Assembly(ByVal FileName As String)
        Dim strXml As String
        ' Only a file name is passed in, and the file is read from the config folder of the
        ' default template.
        FileName = "/" & Fun.getconfig("sitePath") & "template/" & Fun.getconfig("defaultTemplate") & "/config/" & FileName
        strXml = Fun.LoadFile(FileName)
        ' Replaces the whole dictionary, so entries added earlier through mListAdd are lost. Call
        ' Assembly before AdminReplaceSMS or AdminReplaceAPI.
        Attr = Fun.parseAttr(strXml)
    End Sub

    Public Function getAttr(ByVal keyName As String) As String
        Try
            ' A missing key, or any error while reading the dictionary, returns "".
            If Attr.ContainsKey(keyName) Then
                getAttr = Attr(keyName)
            Else
                getAttr = ""
            End If
        Catch ex As Exception
            getAttr = ""
        End Try
    End Function

    '结束**************************************************************************************************************
    '函数名：base
    '作  用：获取数据库备份文件列表
    '参  数：无
    '返回值：返回备份文件列表
    '结束:**************************************************************************************************************
    Public Function base() As String
        Dim fileInfo(4) As String, i As Integer, TxtInfo() As String, FileStr As String = "", Temp() As String
        Dim fileInfoLength As String
        ' Lists the files in the backup folder of the default template's config directory, which
        ' getFileList creates if it is missing.
        TxtInfo = getFileList("../template/" & Fun.getconfig("defaultTemplate") & "/config/databasebak/")
        fileInfoLength = UBound(TxtInfo)
        ' For an empty folder, getFileList returns one Nothing element, which VB compares as equal
        ' to "", so the result is "".
        If TxtInfo(0) <> "" Then
            For i = 0 To fileInfoLength
                Temp = Split(TxtInfo(i), ",")
                ' Each record holds name, extension, size, modified time and path. The path, which
                ' already starts with "../template/", gets another "../" in front, so it reads
                ' "../../template/...".
                FileStr = FileStr + Temp(0) & "[taldebex:1]" & Temp(1) & "[taldebex:1]" & Temp(2) & "[taldebex:1]" & Temp(3) & "[taldebex:1]../" & Temp(4) + "[taldebex:2]"
            Next
            ' Every space in the result, file names included, becomes "&nbsp;".
            base = Replace(FileStr, " ", "&nbsp;")
        Else
            base = ""
        End If
    End Function
#End Region

#Region "组建检测模块"
    ''' <summary>
    ''' With i = 0 it reports whether CreateObject failed, as "True" or "False". Any other i returns
    ''' the component's version text.
    ''' </summary>
    Public Function ObjTest(ByVal strObj As String, ByVal i As Integer) As String
        Dim blnError As Boolean = False, strVersion As String = ""
        Dim objObj As Object = Nothing
        Try
            objObj = CreateObject(strObj)
        Catch ex As Exception
            blnError = True
        End Try
        '组件能建立即为支持; 没有 version/about 的组件版本为空
        Try
            ' If creation failed, objObj is Nothing and this late-bound access throws. The empty
            ' Catch swallows it, leaving the version as "".
            strVersion = objObj.version
            If strVersion = "" Then
                strVersion = objObj.about
            End If
        Catch ex As Exception
        End Try
        objObj = Nothing
        If i = 0 Then
            ObjTest = blnError
        Else
            ObjTest = strVersion
        End If
    End Function
#End Region '组建检测模块结束

#Region "系统配置检测模块"
    '结束**************************************************************************************************************
    '函数名：lastLevelPath
    '作  用：对目录进行过滤
    '返回值：上一级目录(如 ..*template*a* 为 ..*template*), 已到顶层时为空字符串
    '结束:**************************************************************************************************************
    Public Function lastLevelPath(ByVal path As String) As String
        ' A path with no "*" before its last character gives InStrRev 0 and so an empty result.
        ' "..*" is treated as the top level and also gives "".
        If path <> "" And path <> "..*" Then
            lastLevelPath = Left(path, InStrRev(Left(path, Len(path) - 1), "*"))
            Exit Function
        End If
        lastLevelPath = ""
    End Function


    '结束**************************************************************************************************************
    '函数名：GetCustomList
    '作  用：获取自定义列表
    '返回值：返回自定义模板下拉选项
    '结束:**************************************************************************************************************
    Public Function GetCustomList() As String
        Dim TxStr As String = ""
        Dim max As String
        Dim FileInfoS() As String
        Dim i As Integer, strTempPath As String
        ' Reads the custom subfolder inside the default template's template folder.
        strTempPath = "../template/" & Fun.getconfig("defaultTemplate") & "/" & Fun.getconfig("templateFileFolder") & "/自定义/"
        FileInfoS = getFileList(strTempPath)
        max = UBound(FileInfoS)
        ' The comma test tells a real entry from the Nothing placeholder that getFileList returns
        ' for an empty folder; UBound is never below 0 here.
        If max >= 0 And InStr(FileInfoS(0), ",") > 0 Then
            For i = 0 To max
                ' Option values and texts are the bare file names.
                TxStr = TxStr & "<option value='" & Split(FileInfoS(i), ",")(0) & "'>" & Split(FileInfoS(i), ",")(0) & "</option>"
            Next
        End If
        GetCustomList = TxStr
    End Function

#End Region '系统配置检测完

#Region "系统配置信息模块"

    '结束**************************************************************************************************************
    '函数名：A_Application
    '作  用：获取全局变量
    '参  数：无
    '返回值：全局变量列表
    '结束:**************************************************************************************************************
    Public Function A_Application() As String
        Dim i As String, ApplicationName As String, Value As String, tmpObj As Object, tmpVal As String, TxStr As String = ""
        ' Walks every Application key, including cache entries and entries blanked by clearCache.
        For Each i In HttpContext.Current.Application.Contents
            ApplicationName = i
            tmpObj = HttpContext.Current.Application.Contents(i)
            '缓存项为(值, 时间)数组, 其它项(如清除后的缓存)为值本身
            If Not IsArray(tmpObj) Then
                ' Wrapping a plain value in a two-element array lets the code below handle it like
                ' a cache entry, so the value also shows in the time column.
                tmpObj = New Object() {tmpObj, tmpObj}
            End If
            ' For cache arrays this is the second element; for wrapped values it is the value
            ' itself.
            tmpVal = tmpObj(1)
            ' The type column is chosen from the first element: Nothing, an array and any other
            ' value each get their own label.
            If IsNothing(tmpObj(0)) = True Then
                tmpObj = "[对象]"
            Else
                If IsArray(tmpObj(0)) = True Then
                    tmpObj = "[数组]"
                Else
                    tmpObj = "[值]"
                End If
            End If
            TxStr = TxStr & ApplicationName & "[taldebex:1]" & tmpObj & "[taldebex:1]" & tmpVal & "[taldebex:2]"
        Next
        ' The replacements run on the whole string, key names included, so no spaces, "=" or "}"
        ' reach the output.
        TxStr = Replace(TxStr, " ", "[空格]")
        TxStr = Replace(TxStr, "=", "[等于号]")
        TxStr = Replace(TxStr, "}", "[右大括号]")
        A_Application = TxStr
    End Function
    '结束**************************************************************************************************************
    '函数名：S_Session
    '作  用：获取会话变量
    '参  数：无
    '返回值：会话变量列表
    '结束:**************************************************************************************************************
    Public Function S_Session() As String
        Dim i As String, SessName As String, val As String, count As Integer = 1, TxStr = ""
        ' Each session key is listed with its value, while Nothing and arrays get labels instead.
        For Each i In HttpContext.Current.Session.Contents
            SessName = i
            If IsNothing(HttpContext.Current.Session.Contents(i)) = True Then
                val = "[对象]"
            Else
                If IsArray(HttpContext.Current.Session.Contents(i)) = True Then
                    val = "[数组]"
                Else
                    ' Unlike A_Application, no characters in session values are replaced.
                    val = HttpContext.Current.Session.Contents(i)
                End If

            End If
            TxStr = TxStr & SessName & "[taldebex:1]" & val & "[taldebex:2]"
        Next
        S_Session = TxStr
    End Function
    '函数名：S_ServerVariables
    Public Function S_ServerVariables() As String
        Dim i As String, EachS As String, strServerV As String, val As String, TxStr As String = ""
        For Each i In HttpContext.Current.Request.ServerVariables
            EachS = i
            val = HttpContext.Current.Request.ServerVariables(i)
            ' Each record is put in front of the text built so far, so the output lists the
            ' variables in reverse collection order.
            TxStr = EachS & "[taldebex:1]" & val & "[taldebex:2]" & TxStr

        Next
        TxStr = Replace(TxStr, " ", "[空格]")
        ' Double quotes are removed outright rather than replaced.
        TxStr = Replace(TxStr, """", "")
        TxStr = Replace(TxStr, "=", "[等于号]")
        TxStr = Replace(TxStr, "}", "[右大括号]")
        ' Runs after the replacements, so any whitespace still present, such as tabs or line
        ' breaks, collapses into single spaces.
        TxStr = Regex.Replace(TxStr, "[\s]+", " ")
        S_ServerVariables = TxStr
    End Function

    '函数名：wsslist
    '作  用：获取环境变量列表
    '参  数：无
    '返回值：环境变量列表
    Public Function wsslist() As String
        ' Any error, such as failing to create the shell object, is skipped, and the text built up
        ' to that point is returned.
        On Error Resume Next

        Dim strName, strVal, str, tmp, i, strList
        strList = ""
        tmp = CreateObject("WScript.Shell")
        For Each i In tmp.Environment
            ' Only the first two parts are kept, so a value that itself contains "=" is cut at its
            ' first "=".
            str = Split(i, "=")
            strName = str(0)
            strVal = str(1)
            strList = strList & strName & "[taldebex:1]" & strVal & "[taldebex:2]"
        Next
        tmp = Nothing
        Dim comType
        strList = Replace(strList, " ", "[空格]")
        strList = Replace(strList, "=", "[等于号]")
        strList = Replace(strList, "}", "[右大括号]")
        wsslist = strList
    End Function
#End Region '系统配置信息模块

#Region "权限检查模块"
    Public Sub clearPower()
        ' The name is read before the cookies are cleared, so the matching "check_" cookie can be
        ' blanked.
        Dim userName As String = Fun.rCookie("pre_username")
        If userName <> "" Then
            ' The logout is logged with result 1 only when a user name is known.
            Call InsertLog(1, "用户：【" & userName & "】退出！")
        End If
        Fun.wCookie("check_" & userName, "")
        Fun.wCookie("pre_username", "")
    End Sub
    '******************************
    Public Function appl_path() As String
        appl_path = HttpContext.Current.Request.ServerVariables("APPL_PHYSICAL_PATH")
    End Function
    '******************************
    Public Function RequestCount() As String
        ' Returns the number of server variables, converted to text.
        RequestCount = HttpContext.Current.Request.ServerVariables.Count
    End Function
    '******************************
    Public Function ScriptName() As String
        ' Built from the VB runtime's script engine name and its major, minor and build version
        ' numbers.
        ScriptName = ScriptEngine & "/" & ScriptEngineMajorVersion & "." & ScriptEngineMinorVersion & "." & ScriptEngineBuildVersion
    End Function
    '******************************
    Public Function ServerName() As String
        ' Combines the server name, local address and port taken from the server variables.
        ServerName = "名称 " & HttpContext.Current.Request.ServerVariables("SERVER_NAME") & " (IP:" & HttpContext.Current.Request.ServerVariables("LOCAL_ADDR") & ") 端口:" & HttpContext.Current.Request.ServerVariables("SERVER_PORT")
    End Function
    '******************************
    Public Function ApplicationCount() As String
        ApplicationCount = HttpContext.Current.Application.Contents.Count
    End Function
    '******************************
    Public Function SessionCount() As String
        SessionCount = HttpContext.Current.Session.Contents.Count
    End Function
    '******************************
    Public Function Verifycode() As Boolean
        ' True only when the session value compares equal to "True".
        Verifycode = (HttpContext.Current.Session("Verifycode") = "True")
    End Function

    '结束**************************************************************************************************************
    '函数名：InsertLog
    '作  用：插入日志
    '参  数：TF是操作结果，des是日志描述
    '返回值：无
    '结束:**************************************************************************************************************
    Public Sub InsertLog(ByVal TF As String, ByVal des As String)
        ' Sessions flagged as administrator skip logging completely.
        If HttpContext.Current.Session("administrator") = True Then Exit Sub
        Dim UserName As String
        UserName = Fun.rCookie("pre_username")
        ' Without a login cookie, the posted input_name field is used with its single quotes
        ' stripped.
        If Fun.isNul(UserName) Then
            UserName = Fun.replacestr(Fun.getForm("input_name", "post"), "'", "")
        End If
        ' TF is inserted unquoted, so it must be numeric text. SqlNowString is a raw SQL
        ' expression, and every other string has its single quotes doubled.
        conn.db("INSERT INTO {pre}Log({pre}Name,{pre}ResultTF,{pre}LoginIP,{pre}LoginTime,{pre}LoginOS,{pre}ScriptName,{pre}des)VALUES ('" & Replace(UserName, "'", "''") & "'," & TF & ",'" & Replace(Fun.getIp(), "'", "''") & "'," & SqlNowString & ",'" & Replace(Fun.SystemWin(), "'", "''") & "','" & Replace(Fun.getRefer(), "'", "''") & "','" & Replace(des, "'", "''") & "')", "execute")
    End Sub

#End Region '权限检查模块结束

#Region "全局文件读写"

    Public Sub mListAdd(ByVal singleAttrKey As String, ByVal singleAttrValue As String)
        ' Adds the key or overwrites its value, so repeated calls keep the last value.
        If Not Attr.ContainsKey(singleAttrKey) Then
            Attr.Add(singleAttrKey, singleAttrValue)
        Else
            Attr(singleAttrKey) = singleAttrValue
        End If
    End Sub
    '结束**************************************************************************************************************
    '函数名：AdminReplaceSMS
    '作  用：替换SMS节点
    '返回值：无
    '结束:**************************************************************************************************************
    Public Sub AdminReplaceSMS()
        Dim xmlDom As New XmlDocument
        ' The relative path is mapped from the current request's folder, whereas AdminReplaceAPI
        ' maps its file from the site root.
        xmlDom.Load(HttpContext.Current.Server.MapPath("../inc/SMS.config"))
        ' local-name() matches the data and row elements whatever their namespace prefix.
        Dim tempNode As XmlNode = xmlDom.SelectSingleNode("/xml/*[local-name()='data']") '根据某一节点查找(rs:data)
        Dim objNodeList As Object = tempNode.SelectNodes("*[local-name()='row']") 'z:row
        ' Every value comes from the first row element. GetAttribute returns "" for a missing
        ' attribute, but a file with no row makes objNodeList(0) Nothing, and the call then fails.
        mListAdd("smsenable", objNodeList(0).GetAttribute("Enable"))
        mListAdd("smsid", objNodeList(0).GetAttribute("ID"))
        mListAdd("smspwd", objNodeList(0).GetAttribute("pwd"))
        mListAdd("smsuserreg", objNodeList(0).GetAttribute("userReg"))
        mListAdd("smspaycomplete", objNodeList(0).GetAttribute("Paycomplete"))
        ' Balance and total are set to empty values here, not read from the file.
        mListAdd("smsbalance", "")
        mListAdd("smstotal", "")
        objNodeList = Nothing
    End Sub


    '结束**************************************************************************************************************
    '函数名：AdminReplaceAPI
    '作  用：替换API节点
    '返回值：无
    '结束:**************************************************************************************************************
    Public Sub AdminReplaceAPI()
        Dim xmlDom As New XmlDocument
        xmlDom.Load(HttpContext.Current.Server.MapPath("/inc/API/api.config"))
        Dim tempNode As XmlNode = xmlDom.SelectSingleNode("/xml/*[local-name()='data']") '根据某一节点查找(rs:data)
        Dim objNodeList As Object = tempNode.SelectNodes("*[local-name()='row']") 'z:row

        ' Reads the first row the same way as AdminReplaceSMS, and each setting keeps its
        ' attribute name as its key.
        mListAdd("api_qqenable", objNodeList(0).GetAttribute("api_qqenable"))
        mListAdd("api_qqappid", objNodeList(0).GetAttribute("api_qqappid"))
        mListAdd("api_qqappkey", objNodeList(0).GetAttribute("api_qqappkey"))
        mListAdd("api_qqcallback", objNodeList(0).GetAttribute("api_qqcallback"))

        mListAdd("api_alipayenable", objNodeList(0).GetAttribute("api_alipayenable"))
        mListAdd("api_alipaypartner", objNodeList(0).GetAttribute("api_alipaypartner"))
        mListAdd("api_alipaykey", objNodeList(0).GetAttribute("api_alipaykey"))
        mListAdd("api_alipayreturnurl", objNodeList(0).GetAttribute("api_alipayreturnurl"))

        mListAdd("API_SinaEnable", objNodeList(0).GetAttribute("API_SinaEnable"))
        mListAdd("API_SinaId", objNodeList(0).GetAttribute("API_SinaId"))
        mListAdd("API_SinaKey", objNodeList(0).GetAttribute("API_SinaKey"))
        mListAdd("API_SinaCallBack", objNodeList(0).GetAttribute("API_SinaCallBack"))
        mListAdd("API_DeliveryAPI", objNodeList(0).GetAttribute("API_DeliveryAPI"))
        mListAdd("API_DeliveryAPI_Key", objNodeList(0).GetAttribute("API_DeliveryAPI_Key"))
        objNodeList = Nothing
    End Sub

#End Region
#Region "后台菜单显示"

    '结束**************************************************************************************************************
    '函数名：getSelfMenu
    '作  用：获取自定义菜单
    '返回值：自定义菜单列表
    Public Function getSelfMenu() As String
        Dim xmlDom As New XmlDocument
        Dim strName As String, strItem As String, strLink As String, objItemList As Object, intItemCount As Integer, i As Integer, tempFilePath As String
        '读取数据节点
        tempFilePath = HttpContext.Current.Server.MapPath("/" & Fun.getconfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/config/selfmenu.xml")
        ' Starts empty, so a file without a menulist node returns "".
        getSelfMenu = ""
        xmlDom.Load(tempFilePath)
        ' Only the first /taldebex/menulist node is read.
        Dim tempNode As XmlNode = xmlDom.SelectSingleNode("/taldebex/menulist") '根据某一节点查找
        If Not (tempNode Is Nothing) Then
            objItemList = tempNode.SelectNodes("menu")
            intItemCount = objItemList.count
            For i = 0 To intItemCount - 1
                ' Each menu needs name and link children. When one is missing, (0) is Nothing and
                ' reading InnerText throws.
                strName = objItemList(i).selectNodes("name")(0).InnerText
                strLink = objItemList(i).selectNodes("link")(0).InnerText
                ' The first item has no leading separator, and later ones are prefixed with
                ' "[taldebex:2]". Two items give "a[taldebex:1]x[taldebex:2]b[taldebex:1]y".
                If i = 0 Then
                    getSelfMenu = strName & "[taldebex:1]" & strLink
                Else
                    getSelfMenu = getSelfMenu & "[taldebex:2]" & strName & "[taldebex:1]" & strLink
                End If
            Next
        End If
        '替换标签
        getSelfMenu = Replace(getSelfMenu, " ", "&nbsp;")
    End Function

#End Region
#Region "后台通过Session值判断登陆权限"
    '结束**************************************************************************************************************
    '函数名：checkPower
    '作  用：获取IP返回权限布尔值
    '参  数：无
    '返回值：是否有权限
    '结束:**************************************************************************************************************
    Public Function checkPower() As Boolean
        ' Starts as False and becomes True only through one of the two checks below.
        checkPower = False
        ' An administrator session passes if the manager table has at least one row, and the user
        ' name from that first row is written to the login cookie.
        If HttpContext.Current.Session("administrator") = True Then
            Dim RS As Object = Me.conn.db("select top 1 {pre}username from {pre}manager", "records1")
            If Not RS.eof Then
                Call Fun.wCookie("pre_username", RS(0))
                checkPower = True
            End If
        Else
            Dim UserName As String, RStr, RS
            UserName = Fun.rCookie("pre_username")
            ' The cookie's user name has its quotes doubled for the query. An unknown name leaves
            ' the result False.
            RS = Me.conn.db("select top 1 {pre}random,{pre}level from {pre}manager where {pre}username='" & Replace(UserName, "'", "''") & "'", "records1")
            If Not RS.eof Then
                ' The expected check cookie is the 32-character MD5 of the user agent followed by
                ' the stored random value, so a cookie sent with a different user agent does not
                ' match.
                RStr = Fun.MD5(Fun.getAgent() & RS(0), 32)
                If Fun.rCookie("check_" & UserName) = RStr Then
                    ' CheckBanIP runs only after the cookie matches, and before True is set.
                    Call Fun.CheckBanIP(Fun.getIp())
                    checkPower = True
                End If
            End If
        End If
        '未通过检查的请求到此结束, 不做任何操作
        If Not checkPower Then Fun.die("没有权限,请先登录!")
    End Function

#End Region

#Region "获取目录信息"
    '结束**************************************************************************************************************
    '函数名：AreaTemplateFolder
    '作  用：获取目录信息
    '参  数：dirTemplate
    '返回值：目录信息列表
    '结束:**************************************************************************************************************
    Public Function AreaTemplateFolder(ByVal dirTemplate As String) As String
        Dim TxStr As String = ""
        Dim i As Integer, FileInfo As String, max As String, list() As String
        Dim tempList() As String

        ' The folder comes from Template.Arr(2), decoded, with each "*" turned into "/". When that
        ' is empty, the dirTemplate argument is used.
        FileInfo = Fun.replaceStr(HttpUtility.UrlDecode(Template.Arr(2)), "*", "/")
        If Fun.isNul(FileInfo) Then
            FileInfo = dirTemplate
        End If
        list = getFolderList(FileInfo)
        max = UBound(list)
        ' The comma test skips the Nothing placeholder that an empty folder produces.
        If max >= 0 And InStr(list(0), ",") > 0 Then
            For i = 0 To max
                tempList = Split(list(i), ",")
                ' Every "/" in the path becomes "*" and a trailing "*" is added, so
                ' "../template/a" turns into "..*template*a*". That is the form lastLevelPath
                ' takes and the one callers turn back into a path.
                TxStr = TxStr + tempList(0) & "[taldebex:1]" & tempList(1) & "[taldebex:1]" & tempList(2) & "[taldebex:1]" & tempList(3) & "[taldebex:1]" & Replace(tempList(4) & "*", "/", "*") + "[taldebex:2]"
            Next
        End If
        ' Spaces and "=" are replaced with bracketed words across the whole result.
        TxStr = Replace(TxStr, " ", "[空格]")
        TxStr = Replace(TxStr, "=", "[等于号]")
        AreaTemplateFolder = TxStr
    End Function
    '结束**************************************************************************************************************
    '函数名：getFolderList
    '作  用：获取目录信息列表的函数 
    '返回值：返回目录信息列表
    '结束:**************************************************************************************************************
    Public Function getFolderList(ByVal cDir As String) As String()
        Dim i As Integer, strFolder As String
        Dim fso, f1, fc, f2, s
        Dim list() As String
        Dim cCount As Integer = 0
        ' cDir is a virtual path. It is mapped to disk and created if missing, and CreateDirectory
        ' does nothing when the folder already exists.
        strFolder = HttpContext.Current.Server.MapPath(cDir)
        System.IO.Directory.CreateDirectory(strFolder)
        fso = CreateObject("Scripting.FileSystemObject")
        f1 = fso.GetFolder(strFolder)
        fc = f1.Subfolders
        ' The array starts with one Nothing element, and an empty folder leaves it in place;
        ' callers test for it.
        list = New String(cCount) {}
        For Each f2 In fc
            ReDim Preserve list(cCount)
            ' Six fields: name, folder label, size, modified time, path and created time. The path
            ' is cDir joined directly to the name, so cDir needs a trailing "/".
            list(cCount) = f2.Name & ",文件夹," & Fun.cSize(f2.size) & "," & Replace(f2.DateLastModified, " ", "&nbsp;") & "," & cDir & f2.Name & "," & Replace(f2.DateCreated, " ", "&nbsp;")
            cCount = cCount + 1
        Next
        f1 = Nothing
        fc = Nothing
        getFolderList = list
    End Function
    '结束**************************************************************************************************************
    '函数名：getFileList
    '作  用：获取文件信息列表的函数
    '返回值：返回文件信息列表
    '结束:**************************************************************************************************************
    Public Function getFileList(ByVal cDir As String) As String()
        Dim strFolder As String
        Dim fso, f, fc, f1, s
        Dim list() As String
        Dim cCount As Integer = 0
        Dim i As Integer
        strFolder = HttpContext.Current.Server.MapPath(cDir)
        ' A missing folder is created rather than reported.
        If Not System.IO.Directory.Exists(strFolder) Then
            System.IO.Directory.CreateDirectory(strFolder)
        End If

        fso = CreateObject("Scripting.FileSystemObject")
        f = fso.GetFolder(strFolder)
        fc = f.Files
        list = New String(cCount) {}
        For Each f1 In fc
            ReDim Preserve list(cCount)
            ' Five fields: name, extension, size, modified time and path, where the path again
            ' needs cDir to end in "/". The extension is the text after the last "."; a name
            ' without "." gives InStrRev 0, so the whole name is returned.
            list(cCount) = f1.name & "," & Mid(f1.name, InStrRev(f1.name, ".") + 1) & "," & Fun.cSize(f1.Size) & "," & Replace(f1.DateLastModified, " ", "&nbsp;") & "," & cDir & f1.name
            cCount = cCount + 1
        Next
        f = Nothing
        fc = Nothing
        getFileList = list
    End Function

#End Region

#Region "文本段落管理"
    '结束**************************************************************************************************************
    '函数名：textsegmentarea
    '作  用：获取文本段落区域
    '返回值：文本段落表格行
    '结束:**************************************************************************************************************
    Public Function textsegmentarea() As String
        Dim TxStr As String = "", textsegment() As String, i As Integer

        textsegment = getTextsegments()
        ' An empty segments file gives UBound -1, so no rows are written.
        For i = 0 To UBound(textsegment)
            ' Rows are numbered from 1, and text longer than 60 characters is cut to 60 with "..."
            ' added. The edit link keeps the first two request arguments and puts the row number
            ' third, and the delete link passes the same number.
            TxStr = TxStr & "<tr><td>" & CStr(i + 1) & ".</td><td>" & Left(textsegment(i), 60) & IIf(Len(textsegment(i)) > 60, "...", "") & "</td><td><a href='?" & Template.Arr(0) & "/" & Template.arr(1) & "/" & (i + 1) & ".html#newtxt'>修改</a>&nbsp;|&nbsp;<a href='ajax/admin_tool.aspx?DelTextSegment/" & (i + 1) & "'>删除</a></td></tr>"
        Next
        textsegmentarea = TxStr
    End Function

    '结束**************************************************************************************************************
    '函数名：getTextsegments
    '作  用：获取文本段落数组
    '返回值：文本段落数组
    '结束:**************************************************************************************************************
    Public Function getTextsegments() As String()
        Dim objNodeList As Object, i As Integer
        Dim xmlDom As New XmlDocument
        i = 0
        Dim Arr() As String = {}
        ' The path is built from Template's sitePath and defaultTemplate fields.
        xmlDom.Load(HttpContext.Current.Server.MapPath("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/config/textsegment.xml"))
        objNodeList = xmlDom.SelectNodes("/root/item")
        ' Items come back in document order as their inner text.
        For Each objNode As Object In objNodeList
            ReDim Preserve Arr(i)
            Arr(i) = objNode.InnerText
            i = i + 1
        Next
        xmlDom = Nothing
        getTextsegments = Arr
    End Function
    '结束**************************************************************************************************************
    '函数名：getTextsegment
    '作  用：获取单个文本段落
    '参  数：无
    '返回值：文本段落内容
    '结束:**************************************************************************************************************
    Public Function getTextsegment() As String
        Dim List() As String, num As String, i As String
        List = getTextsegments()
        num = UBound(List)
        ' The third request argument is a 1-based number, so "3" selects List(2).
        i = Fun.Str2Num(Template.Arr(2)) - 1
        ' A number past the end, an empty list, or an index of -1 returns the failure message
        ' instead of text.
        If CDbl(i) > CDbl(num) Or num = -1 Or i = -1 Then
            getTextsegment = "读取数据失败,内容可能已被删除,请刷新页面"
        Else
            ' Prepares the text for a single-quoted script string. Backslashes are doubled first
            ' so the ones added before quotes are not doubled again; carriage returns are dropped
            ' and line feeds become "\n". "a'b" CR LF "c" becomes "a\'b\nc".
            getTextsegment = Replace(Replace(Replace(Replace(List(i), "\", "\\"), "'", "\'"), Chr(13), ""), Chr(10), "\n")
        End If
    End Function
#End Region '文本段落管理结束


#Region "目录管理"
    '结束**************************************************************************************************************
    '函数名：AreaTemplateFile
    '作  用：获取目录管理文件列表
    '返回值：返回目录管理文件列表
    '结束:**************************************************************************************************************
    Public Function AreaTemplateFile(ByVal dirTemplate As String) As String
        Dim TxStr As String = ""
        Dim i As Integer, FileInfo As String, max As String, list() As String
        Dim tempList() As String
        ' Picks the folder the same way as AreaTemplateFolder.
        FileInfo = Fun.replaceStr(HttpUtility.UrlDecode(Template.Arr(2)), "*", "/") '替换目录
        If Fun.isNul(FileInfo) Then
            FileInfo = dirTemplate
        End If
        list = getFileList(FileInfo) '获取文件列表
        max = UBound(list)
        If max >= 0 And InStr(list(0), ",") > 0 Then
            For i = 0 To max
                tempList = Split(list(i), ",")
                ' Seven fields: the five from getFileList, with the path escaped and its "/"
                ' turned into "*", then the icon from viewIcon and the label from getTemplateType.
                TxStr = TxStr & tempList(0) & "[taldebex:1]" & tempList(1) & "[taldebex:1]" & tempList(2) & "[taldebex:1]" & tempList(3) & "[taldebex:1]" & Replace(Fun.Escape(tempList(4)), "/", "*") & "[taldebex:1]" & viewIcon(tempList(0)) & "[taldebex:1]" & getTemplateType(tempList(0)) & "[taldebex:2]"
            Next
        End If
        TxStr = Replace(TxStr, " ", "[空格]")
        TxStr = Replace(TxStr, "=", "[等于号]")
        AreaTemplateFile = TxStr
    End Function

    '结束**************************************************************************************************************
    '函数名：viewIcon
    '作  用：获取文件显示图标
    '参  数：filename
    '返回值：显示图标地址
    '结束:**************************************************************************************************************
    Public Function viewIcon(ByVal filename As String) As String
        Dim filetype As String, places As String
        ' Lowercasing makes the match case-insensitive. ".jpg" and ".jpeg" share one icon, and any
        ' extension not listed gets "file.gif".
        filetype = LCase(Path.GetExtension(filename))
        Select Case filetype
            Case ".jpg", ".jpeg"
                viewIcon = "jpg.gif"
            Case ".gif"
                viewIcon = "gif.gif"
            Case ".png"
                viewIcon = "png.gif"
            Case ".xml"
                viewIcon = "xml.gif"
            Case ".asp", ".aspx", ".vb", ".cs"
                viewIcon = "asp.gif"
            Case ".js"
                viewIcon = "js.gif"
            Case ".css"
                viewIcon = "css.gif"
            Case ".mdf"
                viewIcon = "mdf.gif"
            Case ".ldf"
                viewIcon = "ldf.gif"
            Case ".mdb"
                viewIcon = "mdb.gif"
            Case ".bat"
                viewIcon = "bat.gif"
            Case ".dll"
                viewIcon = "dll.gif"
            Case ".swf"
                viewIcon = "swf.gif"
            Case ".txt", ".config"
                viewIcon = "txt.gif"
            Case ".htm", ".html", ".shtml"
                viewIcon = "html.gif"
            Case Else
                viewIcon = "file.gif"
        End Select
    End Function
    '结束**************************************************************************************************************
    '函数名：getTemplateType
    '作  用：获取文件模板
    '参  数：filename
    '返回值：返回模板类型说明
    '结束:**************************************************************************************************************
    Public Function getTemplateType(ByVal filename As String) As String
        ' Exact file names are checked first, with case-sensitive matching.
        Select Case filename
            Case "index.html"
                getTemplateType = "首页模板"
            Case "head.html"
                getTemplateType = "模板头文件"
            Case "foot.html"
                getTemplateType = "模板尾文件"
            Case "channel.html"
                getTemplateType = "分类页模板"
            Case "content.html"
                getTemplateType = "内容页模板"
            Case "play.html"
                getTemplateType = "播放页模板"
            Case "search.html"
                getTemplateType = "搜索页模板"
            Case "topic.html"
                getTemplateType = "专题页模板"
            Case "topicindex.html"
                getTemplateType = "专题首页模板"
            Case "news.html"
                getTemplateType = "新闻内容页模板"
            Case "newsindex.html"
                getTemplateType = "新闻首页模板"
            Case "js.html"
                getTemplateType = "JS远程调用页模板"
            Case "留言.html"
                getTemplateType = "留言本页面模板"
            Case Else
                ' The substring tests run in order and the first match wins. "a.png.html" counts
                ' as an image, "self_a.html" gets the custom label before the html test, and a
                ' ".json" file contains ".js" and is labelled as a script.
                If InStr(filename, ".gif") > 0 Or InStr(filename, ".jpg") > 0 Or InStr(filename, ".png") > 0 Then
                    getTemplateType = "图片文件"
                Else
                    If InStr(filename, ".css") > 0 Then
                        getTemplateType = "样式文件"
                    Else
                        If InStr(filename, ".js") > 0 Then
                            getTemplateType = "脚本文件"
                        Else
                            If InStr(filename, "self") > 0 Then
                                getTemplateType = "自定义模板"
                            ElseIf InStr(filename, "http.txt") > 0 Then
                                getTemplateType = "伪静态配置模板"
                            Else
                                If InStr(filename, "html") > 0 Or InStr(filename, "htm") > 0 Then
                                    getTemplateType = "静态页面文件"
                                Else
                                    getTemplateType = "其它文件"
                                End If
                            End If
                        End If
                    End If
                End If
        End Select

    End Function

#End Region '目录管理结束

#Region "采集目录管理"
    '结束**************************************************************************************************************
    '函数名：CollectNewsTemplateFolder
    '作  用：获取采集新闻目录
    '返回值：返回目录信息列表
    '结束:**************************************************************************************************************
    Public Function CollectNewsTemplateFolder(ByVal ESCDIR As String) As String
        Dim TxStr As String = ""
        Dim i As Integer, FileInfo As String, max As String, list() As String, tempList() As String
        Dim newsEnginDir As String = Fun.RegReplace(ENGINEDIR & ESCDIR, "/([\\|\/]+$)/ig", "")
        ' The engine folder is created on first use.
        If Not (Fun.isExistFolder(newsEnginDir)) Then
            Fun.createFolder(newsEnginDir)
        End If
        FileInfo = Replace(HttpUtility.UrlDecode(Template.Arr(2)), "*", "/")
        ' An empty third request argument lists the engine folder itself, with "/" appended.
        If Template.Arr(2) = "" Then
            FileInfo = newsEnginDir & "/"
        End If
        list = getFolderList(FileInfo)
        ' Trim of the Nothing placeholder gives "", so an empty folder becomes an empty array and
        ' the loop does not run.
        If Trim(list(0)) = "" Then
            list = New String() {}
        End If
        max = UBound(list)
        For i = 0 To max
            tempList = Split(list(i), ",")
            ' Six fields, the last being the created time from getFolderList, with the path's "/"
            ' turned into "*".
            TxStr = TxStr & tempList(0) & "[taldebex:1]" & tempList(1) & "[taldebex:1]" & tempList(2) & "[taldebex:1]" & tempList(3) & "[taldebex:1]" & Replace(tempList(4), "/", "*") & "[taldebex:1]" & tempList(5) + "[taldebex:2]"
        Next
        TxStr = Replace(TxStr, " ", "[空格]")
        TxStr = Replace(TxStr, "=", "[等于号]")
        CollectNewsTemplateFolder = TxStr
    End Function
    '结束**************************************************************************************************************
    '函数名：CollectNewsTemplateFile
    '作  用：获取采集新闻文件列表
    '返回值：返回新闻文件列表
    '结束:**************************************************************************************************************
    Public Function CollectNewsTemplateFile(ByVal ESCDIR As String) As String
        Dim TxStr As String = ""
        Dim i As Integer, FileInfoS() As String, max As String, FileInfoArr() As String, FileInfo As String
        Dim newsEnginDir As String = Fun.RegReplace(ENGINEDIR & ESCDIR, "/([\\|\/]+$)/ig", "")
        ' Here each "*" is replaced before URL-decoding, the reverse of CollectNewsTemplateFolder,
        ' so an encoded "*" stays "*" in this path.
        FileInfo = HttpUtility.UrlDecode(Replace(Template.Arr(2), "*", "/"))
        If Template.Arr(2) = "" Then
            FileInfo = newsEnginDir & "/"
        End If
        FileInfoS = getFileList(FileInfo)
        If Trim(FileInfoS(0)) = "" Then
            FileInfoS = New String() {}
        End If
        max = UBound(FileInfoS)
        For i = 0 To max
            FileInfoArr = Split(FileInfoS(i), ",")
            ' Each listed file is checked again, and the first missing one calls Fun.die and ends
            ' the function with "".
            If Not (Fun.isExistFile(FileInfo + FileInfoArr(0))) Then
                Fun.die("找不到采集规则文件：" & FileInfo & FileInfoArr(0))
                CollectNewsTemplateFile = ""
                Exit Function
            Else
                ' Each file is parsed as a JSON rule, and its itemname, playfrom and siteurl
                ' values are appended after the five file fields.
                gES = New admin_Collect().ParseJsonFile(FileInfo & FileInfoArr(0))
                TxStr = TxStr + FileInfoArr(0) + "[taldebex:1]" + FileInfoArr(1) + "[taldebex:1]" + FileInfoArr(2) + "[taldebex:1]" + FileInfoArr(3) + "[taldebex:1]" + FileInfoArr(4) + "[taldebex:1]" & gES("itemname") & "[taldebex:1]" & gES("playfrom") & "[taldebex:1]" & gES("siteurl") & "[taldebex:2]"
                gES = Nothing
            End If
        Next
        TxStr = Replace(TxStr, " ", "[空格]")
        TxStr = Replace(TxStr, "=", "[等于号]")
        CollectNewsTemplateFile = TxStr
    End Function
#End Region '采集目录管理结束
End Class
