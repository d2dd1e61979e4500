Imports System.Web.SessionState

'后台 ajax 入口: /<CDIRNAME>/ajax/admin_<模块>.aspx?Action/参数1/参数2...
'建立该模块的类并执行一次其分发方法 (Sub New 已调用 init() 的模块只建立)
Public Class AjaxHandler
    Implements IHttpHandler, IRequiresSessionState

    '模块名 → 类名, 分发方法
    Private Shared ReadOnly Modules As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"club", {"club", "init"}}, {"gathersoft", {"gathersoft", "init"}}, {"make", {"make", "init"}},
        {"space", {"space", "init"}}, {"system", {"system", ""}}, {"template", {"template", ""}},
        {"user", {"user", "init"}}, {"webhelper", {"webhelper", "init"}}, {"content", {"content", ""}},
        {"ads", {"AdLinkAjaxHandler", "Dispatch"}}, {"shop", {"shop", "init"}}, {"tool", {"tool", ""}},
        {"common", {"common", ""}}, {"ajax", {"Ajax", ""}}}

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler for each request.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Mid from position 7 drops the six-character "admin_" prefix, so
        ' ".../ajax/admin_shop.aspx" gives "shop".
        Dim name As String = Mid(Path.GetFileNameWithoutExtension(context.Request.FilePath), 7)
        Dim entry As String() = Nothing, moduleType As Type = Nothing
        ' For "shop" the type name is "admin_ajax_shop.shop, adminajaxshop". Type.GetType returns
        ' Nothing when the assembly or class is missing, and that case also answers 404.
        If Modules.TryGetValue(name, entry) Then moduleType = Type.GetType("admin_ajax_" & LCase(name) & "." & entry(0) & ", adminajax" & LCase(name))
        If moduleType Is Nothing Then
            context.Response.StatusCode = 404
            Exit Sub
        End If
        context.Response.ContentType = "text/html"
        Dim obj As Object = Activator.CreateInstance(moduleType)
        ' An empty method name means the constructor has already done the work. Otherwise, the
        ' named method is called with no arguments.
        If entry(1) <> "" Then CallByName(obj, entry(1), CallType.Method)
    End Sub
End Class
