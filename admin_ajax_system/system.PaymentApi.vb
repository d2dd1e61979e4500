' Admin handlers for the online payment platforms and the integration API settings. Each handler
' reads posted form fields through Fun.getForm, then either writes them into the PaymentPlat table
' via conn.db or serialises them into an XML config file. Route values in Template.Arr pick the
' row to change. Each handler ends with Fun.alertMsg, which returns the user to the referring
' page.
Imports System.Web
Imports System.Security

Partial Public Class system
    Sub PayMentPlatSave()
        Dim PlatName, Note, AccountID, MD5Key, Rate, PlatReg, IsDisabled, RateByUser As String
        PlatName = Fun.getForm("PlatName", "post")
        Note = Fun.getForm("Note", "post")
        AccountID = Fun.getForm("AccountID", "post")
        MD5Key = Fun.getForm("MD5Key", "post")
        Rate = Fun.getForm("Rate", "post")
        IsDisabled = Fun.getForm("isdisabled", "post")
        PlatReg = Fun.getForm("PlatReg", "post")
        RateByUser = Fun.getForm("RateByUser", "post")
        ' An empty posted value is replaced with "0" before it is put into the SQL.
        If Fun.isNul(RateByUser) Then
            RateByUser = 0
        End If
        ' Text fields have each single quote doubled so they stay inside their SQL literals, e.g.
        ' O'Neil becomes O''Neil. Numeric fields go through Val, so "12abc" gives 12 and "abc"
        ' gives 0. The row is chosen by Int(Template.Arr(1)).
        conn.db("update {pre}PaymentPlat set {pre}Name='" & Replace(PlatName, "'", "''") & "',{pre}des='" & Replace(Note, "'", "''") & "',{pre}AccountID='" & Replace(AccountID, "'", "''") & "',{pre}MD5Key='" & Replace(MD5Key, "'", "''") & "',{pre}Rate=" & Val(Rate) & ",{pre}isdisabled=" & Val(IsDisabled) & ",{pre}RateByUser=" & Val(RateByUser) & ",{pre}PlatReg='" & Replace(PlatReg, "'", "''") & "' where {pre}ID=" & Int(Template.Arr(1)), "execute")
        Fun.alertMsg("保存成功!", Fun.getRefer())
    End Sub
    Sub PayMentPlatDoSave()
        Dim sql As String, rs As Object, IsDefault As String
        sql = "select {pre}ID,{pre}OrderID,{pre}IsDefault,{pre}IsDisabled from {pre}PaymentPlat order by {pre}OrderID asc"
        IsDefault = Fun.getForm("IsDefault", "post")
        ' The rows are walked in OrderID order. Each row reads form fields suffixed with its own
        ' ID, e.g. row ID 5 reads OrderID5 and IsDisabled5.
        rs = conn.db(sql, "records3")
        Do While Not rs.eof
            rs(1) = Fun.getForm("OrderID" & rs(0), "post")
            rs(2) = IsDefault
            ' An unchecked checkbox posts nothing, so an empty value maps to 0 and anything else
            ' maps to 1.
            rs(3) = IIf(Fun.isNul(Fun.getForm("IsDisabled" & rs(0), "post")), 0, 1)
            rs.movenext()
        Loop
        ' The recordset is closed and released only after every row has been visited.
        rs.close()
        rs = Nothing
        admin.InsertLog(1, "糸统→在线支付平台→批量保存设置")
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    Sub APISave()
        Dim API_QQEnable, API_QQAppId, API_QQAppKey, API_QQCallBack, API_AlipayEnable, API_AlipayPartner, API_AlipayKey, api_alipayreturnurl, API_SinaEnable, API_SinaId, API_SinaKey, API_SinaCallBack, configXml As String
        Dim API_Deliveryapi, API_Deliveryapi_Key As String
        API_QQEnable = Fun.getForm("API_QQEnable", "post")
        API_QQAppId = Fun.getForm("API_QQAppId", "post")
        API_QQAppKey = Fun.getForm("API_QQAppKey", "post")
        API_QQCallBack = Fun.getForm("API_QQCallBack", "post")
        API_AlipayEnable = Fun.getForm("API_AlipayEnable", "post")
        API_AlipayPartner = Fun.getForm("API_AlipayPartner", "post")
        API_AlipayKey = Fun.getForm("API_AlipayKey", "post")
        api_alipayreturnurl = Fun.getForm("api_alipayreturnurl", "post")
        API_SinaEnable = Fun.getForm("API_SinaEnable", "post")
        API_SinaId = Fun.getForm("API_SinaId", "post")
        API_SinaKey = Fun.getForm("API_SinaKey", "post")
        API_SinaCallBack = Fun.getForm("API_SinaCallBack", "post")
        API_Deliveryapi = Fun.getForm("API_Deliveryapi", "post")
        API_Deliveryapi_Key = Fun.getForm("API_Deliveryapi_Key", "post")
        ' Builds a one-row rowset document: a fixed header with namespace declarations, then a
        ' single z:row element holding every setting as an attribute.
        configXml = "<xml xmlns:s=""uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882"" xmlns:dt=""uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"" xmlns:rs=""urn:schemas-microsoft-com:rowset"" xmlns:z=""#RowsetSchema"">" & vbCrLf & vbTab & "<rs:data>" & vbCrLf
        ' SecurityElement.Escape turns quotes, angle brackets and ampersands into entities so a
        ' value cannot end its attribute early, e.g. a"b is written as a&quot;b. The attribute
        ' names mix upper and lower case, so any case-sensitive reader must use them exactly as
        ' written.
        configXml = configXml & vbTab & vbTab & "<z:row api_qqenable=""" & SecurityElement.Escape(API_QQEnable) & """ api_qqappid=""" & SecurityElement.Escape(API_QQAppId) & """ api_qqappkey=""" & SecurityElement.Escape(API_QQAppKey) & """ api_qqcallback=""" & SecurityElement.Escape(API_QQCallBack) & """ " & _
                    "api_alipayenable=""" & SecurityElement.Escape(API_AlipayEnable) & """ api_alipaypartner=""" & SecurityElement.Escape(API_AlipayPartner) & """ api_alipaykey=""" & SecurityElement.Escape(API_AlipayKey) & """ api_alipayreturnurl=""" & SecurityElement.Escape(api_alipayreturnurl) & """" & _
            " API_SinaEnable=""" & SecurityElement.Escape(API_SinaEnable) & """ API_SinaId=""" & SecurityElement.Escape(API_SinaId) & """ API_SinaKey=""" & SecurityElement.Escape(API_SinaKey) & """ API_SinaCallBack=""" & SecurityElement.Escape(API_SinaCallBack) & """" & _
            " API_DeliveryAPI=""" & SecurityElement.Escape(API_Deliveryapi) & """ API_DeliveryAPI_Key=""" & SecurityElement.Escape(API_Deliveryapi_Key) & """></z:row>" & vbCrLf
        configXml = configXml & vbTab & "</rs:data>" & vbCrLf & "</xml>"
        ' The whole file is rebuilt from this one post, with no merge against the existing
        ' contents.
        Template.createTextFile(configXml, "../../inc/API/api.config", "utf-8")
        admin.InsertLog(1, "糸统→多系统整合接口设置→确认保存 ")
        Fun.alertMsg("恭喜您！保存设置成功。 ", Fun.getRefer())
    End Sub
    Sub PayMentPlatDisabled()
        ' Template.Arr(1) supplies the new IsDisabled value and Template.Arr(2) the row id. Both
        ' pass through Val, so non-numeric input becomes 0.
        conn.db("Update {pre}PaymentPlat Set {pre}IsDisabled=" & Val(Template.Arr(1)) & " where {pre}id=" & Val(Template.Arr(2)), "execute")
        Fun.alertMsg("恭喜,操作成功！ ", Fun.getRefer())
    End Sub
End Class
