Imports System.Web.SessionState

' Test helper, served by the test copy of the site at /admin/globalprobe.aspx (one level below the
' root, as the admin pages are): sets the posted session values, then makes each posted call
' ("Name|arg|arg...") on one MainClass_Global ("cache.Name" on a MainClass_Cache) and writes what
' each returned on its own line: arrays joined with "|", dictionaries as "key=value;".
Public Class GlobalProbeHandler
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each s In If(context.Request.Form.GetValues("session"), {})
            context.Session(Split(s, "=")(0)) = Split(s, "=")(1)
        Next
        Dim mg As New MainClass_Global.MainClass_Global(), cache As New MainClass.MainClass_Cache()
        For Each c In If(context.Request.Form.GetValues("call"), {})
            Dim args = Split(c, "|"), name = args(0)
            Dim r As Object = CallByName(If(name.StartsWith("cache."), cache, mg), name.Replace("cache.", ""), CallType.Method, args.Skip(1).ToArray())
            If TypeOf r Is IDictionary Then
                Dim d = CType(r, IDictionary)
                r = String.Join("", From k In d.Keys.Cast(Of Object)() Select k & "=" & d(k) & ";")
            ElseIf TypeOf r Is String() Then
                r = Join(r, "|")
            End If
            context.Response.Write(CStr(r) & vbLf)
        Next
    End Sub
End Class
