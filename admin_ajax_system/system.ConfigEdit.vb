Imports System
Imports System.Web
Imports System.Web.HttpContext
Partial Public Class system
    '系统->基本配置->确认修改
    Sub ConfigEdit()
        ' The timestamp is taken once so that the cacheFlag line written below gets the value "C"
        ' & loadTime & "_", which differs from the previous save whenever the clock value has
        ' moved on.
        Dim loadTime As String
        loadTime = Fun.GetDateTime()
        ' setforgeStatic reads the posted run mode and rewrite-rule fields itself and may rewrite
        ' httpd.ini. It runs before inc.config is rewritten, so any config value it reads is still
        ' the stored one.
        Call setforgeStatic()
        Dim str As String
        ' Each setting becomes one line of the form name="value", with an optional trailing '
        ' note. Settings such as gbookStart, cacheTime or waterMark are written without quotes, so
        ' their posted text goes into the file exactly as sent.
        str = "siteName=""" & Fun.getForm("sitename","post") &  """'站点名称" & vbCrLf
        str = str & "siteUrl=""" & Fun.getServername() & """'站点网址" & vbCrLf
        str = str & "sitePath=""" & Fun.getForm("sitepath","post") & """'安装目录(根目录为空；二级目录填写为:二级目录名/)" & vbCrLf
        str = str & "databaseType=""" & Fun.getForm("databasetype","post") & """  '数据库类型(0为access；1为sqlserver)" & vbCrLf
        str = str & "databaseServer=""" &  Fun.getForm("databaseserver","post") & """'sqlserver数据库地址" & vbCrLf
        str = str & "databaseName=""" &  Fun.getForm("databasename","post") & """'sqlserver数据库名称 " & vbCrLf
        str = str & "tableuser=""" &  Fun.getForm("tableuser","post") & """'sqlserver表所属用户 " & vbCrLf
        str = str & "databaseUser=""" &  Fun.getForm("databaseuser","post") & """'sqlserver数据库账号 " & vbCrLf
        str = str & "databasePwd=""" &  Fun.getForm("databasepwd","post") & """'sqlserver数据库密码 " & vbCrLf
        str = str & "accessFilePath=""" &  Fun.getForm("accessfilepath","post") & """'access数据库文件路径(站点在根目录为:/inc/datas.asp;二级目录为:/二级目录名/inc/datas.asp) " & vbCrLf
        str = str & "templateFileFolder=""" &  Fun.getForm("templatefilefolder","post") & """" & vbCrLf
        str = str & "defaultTemplate=""" &  Fun.getForm("defaulttemplate","post") & """" & vbCrLf
        str = str & "gbookStart=" &  Fun.getForm("gbookStart","post") & vbCrLf
        str = str & "commentStart=" &  Fun.getForm("commentStart","post") & vbCrLf
        str = str & "cacheStart=" &  Fun.getForm("cachestart","post") & vbCrLf
        str = str & "siteMode=""" &  Fun.getForm("sitemode","post") & """" & vbCrLf
        str = str & "cacheTime=" &  Fun.getForm("cachetime","post") & vbCrLf
        str = str & "cacheFlag=""C" & loadTime & "_""" & vbCrLf
        str = str & "IsCacheSearch=" &  Fun.getForm("IsCacheSearch","post") & vbCrLf
        str = str & "Upload_biggest=""" &  Fun.getForm("Upload_biggest","post") & """" & vbCrLf
        str = str & "Upload_file_type=""" &  Fun.getForm("Upload_file_type","post") & """" & vbCrLf
        str = str & "SMTP_server_address=""" &  Fun.getForm("SMTP_server_address","post") & """" & vbCrLf
        str = str & "SMTP_name=""" &  Fun.getForm("SMTP_name","post") & """" & vbCrLf
        ' An empty SMTP password field keeps the password already stored in the config, so the
        ' page can leave the field blank without erasing it.
        str = str & "SMTP_password=""" &  IIf(Fun.getForm("SMTP_password","post")="",Fun.getconfig("SMTP_password"),Fun.getForm("SMTP_password","post")) & """" & vbCrLf
        str = str & "CacheSearchTime=" &  Fun.getForm("CacheSearchTime","post") & vbCrLf
        str = str & "IsInstall=false'是否要安装系统 " & vbCrLf
        str = str & "fileSuffix=""" &  Fun.getForm("filesuffix","post") & """" & vbCrLf
        ' Double quotes are removed from LockIP and banIPS, while waterMarkFont and waterMarkPic
        ' turn them into single quotes, so none of these values can end its quoted string early.
        str = str & "LockIP=""" &  Fun.replaceStr(Fun.getForm("LockIP","post"),"""","") & """" & vbCrLf
        str = str & "MakeFileSet=""" &  Fun.getForm("MakeFileSet","post") & """" & "'1:覆盖,2:跳过 " & vbCrLf
        str = str & "RunMode=""" &  Fun.getForm("RunMode","post") & """" & vbCrLf
        str = str & "md5Content=""" &  Fun.getForm("md5Content","post") & """" & vbCrLf
        str = str & "waterMark=" &  Fun.getForm("watermark","post") & vbCrLf
        str = str & "waterMarkFont=""" &  Fun.replaceStr(Fun.getForm("waterMarkFont","post"),"""","'") & """" & vbCrLf
        str = str & "waterMarkPic=""" &  Fun.replaceStr(Fun.getForm("waterMarkPic","post"),"""","'") & """" & vbCrLf
        str = str & "waterMarkLocation=""" &  Fun.getForm("waterlocation","post") & """" & vbCrLf
        str = str & "gatherSet=" &  Fun.getForm("gatherset","post") & "" & vbCrLf
        str = str & "ismakeplay=" &  Fun.getForm("ismakeplay","post") & "" & vbCrLf
        str = str & "gbookTime=" &  Fun.getForm("gbookTime","post") & "" & vbCrLf
        str = str & "gbookUser=""" &  Fun.getForm("gbookUser","post") & """" & vbCrLf
        str = str & "gbookPwd=""" &  Fun.getForm("gbookPwd","post") & """" & vbCrLf
        str = str & "commentTime=" &  Fun.getForm("commentTime","post") & "" & vbCrLf
        str = str & "banIPS=""" & Fun.replaceStr(Fun.getForm("BanIPS","post"),"""","") & """" & vbCrLf
        str = str & "TABLE_PRE=""" &  Fun.getForm("TablePre","post") & """'数据表且字段的前缀" & vbCrLf
        str = str & "adfolder=""" &  Fun.getForm("adfolder","post") & """'广告目录" & vbCrLf
        ' Only the exact posted database type "acc" selects now(); any other value, including an
        ' empty one, writes getdate().
        str = str & "SqlNowString=""" &  IIf(Fun.getForm("databasetype","post")="acc","now()","getdate()") & """'SQL查询字符串" & vbCrLf
        str = str & "newsRunMode=""" &  Fun.getForm("newsRunMode","post") & """'新闻模式" & vbCrLf
        str = str & "sitePic=""" &  Fun.getForm("sitePic","post") & """'图片目录" & vbCrLf
        str = str & "siteAd=""" &  Fun.getForm("siteAd","post") & """'广告代码" & vbCrLf
        '表单不含而其他地方读取的设置项 (如 CDIRNAME) 保持原值
        For Each key As String In Fun.ConfigAttr.Keys
            ' Prefixing vbLf to str lets the first line match too, and the trailing "=" keeps a
            ' key from matching a longer name that starts with it; the test ignores case. Keys
            ' already written are left alone, and each missing one is appended, quoted, with its
            ' current value, for example a stored CDIRNAME.
            If InStr(1, vbLf & str, vbLf & key & "=", vbTextCompare) = 0 Then str = str & key & "=""" & Fun.getconfig(key) & """" & vbCrLf
        Next
        ' The whole file is replaced, with an empty line before and after the settings.
        Template.createTextFile(vbCrLf & str & vbCrLf ,"../../inc/inc.config")
        admin.InsertLog(1,"糸统→基本配置→ 确认更新")
        Fun.clearAll()
        ' The cached copy of the settings page is deleted after the general clear so the next view
        ' shows the new values.
        Fun.delFile(Template.getCacheFile("admin/系统_基本配置.html"))
        Call Fun.alertMsg("配置修改成功" , Fun.getRefer())
    End Sub
End Class
