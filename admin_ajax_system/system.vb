' Carries out one admin system action per request: the constructor builds the helper objects and
' calls init, which reads the request into Template.Arr, runs the power check and dispatches on
' the first element to a handler. The config savers turn posted values into a single-row rowset
' XML document and overwrite a file under inc. The manager deletions remove accounts by numeric id
' but skip the account whose username matches the login cookie, then write an admin log entry and
' return to the referring page.
Partial Public Class system

    Private Template
    Private Fun
    Private conn
    Private admin
    Private adminFun

    Sub New()
        Fun = New MainClass.MainClass_Fun
        Template = New MainClass.MainClass_Template
        conn = New MainClass.MainClass_DB
        admin = New admin_fun.admin_Global
        adminFun = New MainClass_Global.MainClass_Global
        ' Because init runs inside the constructor, creating an instance performs the requested
        ' action.
        init()
    End Sub

    Public Sub init()
        Template.requestArrey("")
        ' The power check runs before the dispatch, so it precedes every handler below.
        adminFun.checkPower()

        ' An action name that matches no case does nothing.
        Select Case Template.Arr(0).ToString
            Case "ConfigEdit"
                ConfigEdit
            Case "ClearSearch"
                ClearSearch
            Case "MallsetSave"
                MallsetSave
            Case "bbsConfigSave"
                bbsConfigSave
            Case "MemberConfigSave"
                MemberConfigSave
            Case "PayMentPlatSave"
                PayMentPlatSave
            Case "PayMentPlatDoSave"
                PayMentPlatDoSave
            Case "APISave"
                APISave
            Case "PayMentPlatDisabled"
                PayMentPlatDisabled
            Case "TemplateAdminAdd"
                TemplateAdminAdd
            Case "TemplateAdminEdit"
                TemplateAdminEdit
            Case "TemplateAdminHide"
                TemplateAdminHide
            Case "TemplateAdminNoHide"
                TemplateAdminNoHide
            Case "TemplateAdminMove"
                TemplateAdminMove
            Case "TemplateAdminDelAll"
                TemplateAdminDelAll
            Case "TemplateAdminDel"
                TemplateAdminDel
            Case "ManagerSave"
                ManagerSave
            Case "ManagerDel"
                ManagerDel
            Case "ManagerDelAll"
                ManagerDelAll
            Case "SMSSave"
                SMSSave
        End Select
    End Sub

    Public Sub delManagerTypeById(id As String)
        if admin.isExistSub(id,"type") = True then
                Fun.alertMsg("请先删除该分类的子类", Fun.getRefer)
        else
                ' Val keeps only the leading number, e.g. "12abc" becomes 12 and "abc" becomes 0.
                conn.db("delete from {pre}type where {pre}id=" & Val(id), "execute")
        end if
    End Sub
	
	
	Public Sub SMSSave()
		Dim Enable,ID,Paycomplete,pwd,userReg,configXml As String

		Enable=Fun.getForm("Enable","post")
		ID=Fun.getForm("ID","post")
		pwd=Fun.getForm("pwd","post")
		userReg=Fun.getForm("userReg","post")
		Paycomplete=Fun.getForm("Paycomplete","post")

		' Each value is escaped so quotes or angle brackets cannot break out of its attribute.
		configXml = RowsetXml("Enable=""" & SecurityElement.Escape(Enable) & """ ID=""" & SecurityElement.Escape(ID) & """ pwd=""" & SecurityElement.Escape(pwd) & """ userReg=""" & SecurityElement.Escape(userReg) & """ Paycomplete=""" & SecurityElement.Escape(Paycomplete) & """")
		Template.createTextFile(configXml,"../../inc/SMS.config")
		Fun.alertMsg("保存成功",Fun.getRefer())
	End Sub

	'一行设置 (z:row 的属性) 写成 ADO 行集 XML, 与 inc/API/api.config 同样的格式
	Private Function RowsetXml(ByVal row As String) As String
		' Only the row attributes vary, and the rest of the document is fixed text.
		RowsetXml="<?xml version=""1.0"" encoding=""utf-8""?>" & vbcrlf & _
			 "<xml xmlns:s=""uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882"" xmlns:dt=""uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"" xmlns:rs=""urn:schemas-microsoft-com:rowset"" xmlns:z=""#RowsetSchema"">" & vbcrlf & _
			 vbTab & "<rs:data>" & vbcrlf
		RowsetXml = RowsetXml & vbTab & vbTab & "<z:row " & row & "></z:row>" & vbcrlf
		RowsetXml = RowsetXml & vbTab & "</rs:data>" & vbcrlf & _
			 "</xml>"
	End Function

	'商城、论坛、会员设置: 提交的每一项存为 inc/<名称>.config 中 z:row 的一个属性
	Public Sub MallsetSave()
		SaveFormConfig("Mallset", "糸统→商城设置→确认保存")
	End Sub

	Public Sub bbsConfigSave()
		SaveFormConfig("bbsConfig", "糸统→论坛设置→确认保存")
	End Sub

	Public Sub MemberConfigSave()
		SaveFormConfig("MemberConfig", "糸统→会员设置→确认保存")
	End Sub

	''' <summary>
	''' Every posted key becomes one attribute. EncodeLocalName makes the key a legal XML name, e.g.
	''' "a b" becomes "a_x0020_b". An empty form still writes a row with no attributes.
	''' </summary>
	Private Sub SaveFormConfig(ByVal name As String, ByVal logStr As String)
		Dim row As String = "", key As String
		For Each key In HttpContext.Current.Request.Form.AllKeys
			row = row & XmlConvert.EncodeLocalName(key) & "=""" & SecurityElement.Escape(Fun.getForm(key, "post")) & """ "
		Next
		Template.createTextFile(RowsetXml(row), "../../inc/" & name & ".config")
		admin.InsertLog(1, logStr)
		Fun.alertMsg("保存成功", Fun.getRefer())
	End Sub
	
    Public Sub ManagerDel()
        Dim username As String
        ' Reads the first column of the first returned row.
        username=conn.db("select {pre}username from {pre}manager where {pre}id=" & Val(template.Arr(1)),"execute")(0)
        ' Refuses to delete the manager who is currently logged in, as identified by the cookie.
        If username = Fun.rCookie("pre_username") Then
            Fun.alertMsg("不能删除自身", Fun.getRefer)
        Else
            conn.db("delete from {pre}manager where {pre}id=" & Val(template.Arr(1)),"execute")
            admin.InsertLog(1, "糸统→糸统账号管理→ 删除（用户ID为："&template.Arr(1)&")")
            ' Both the page cache entry and its cache file are removed, so neither keeps showing
            ' the deleted account.
            conn.clearCache("/" & Fun.getconfig("sitePath") & Fun.getconfig("CDIRNAME") & "/admin/系统_糸统账号管理.html")
            Fun.delFile(Template.getCacheFile("admin/系统_糸统账号管理.html"))
            Fun.alertMsg("", Fun.getRefer)
        End If
    End Sub

    Public Sub ManagerDelAll()
        Dim idList As String, idarr() As String, i, j As Integer, username As String
        ' Spaces are stripped before splitting, e.g. "3, 5,7" gives {"3","5","7"} and j = 2.
        idList = Fun.replaceStr(Fun.getForm("pre_id", "post")," ","")'提交id
        idarr = Split (idList,",")
        j=ubound(idarr)
        For i=0 To j
             username=conn.db("select {pre}username from {pre}manager where {pre}id=" & Val(idarr(i)),"execute")(0)
             ' The logged-in account's id is skipped without any message.
             If username <> Fun.rCookie("pre_username") Then
                 conn.db("delete from {pre}manager where {pre}id=" & Val(idarr(i)),"execute")
             End If
        Next
        ' The log records the whole submitted list, including any id that was skipped.
        admin.InsertLog(1, "糸统→糸统账号管理→ 批量删除（用户ID为：" & idList & ")")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

End Class
