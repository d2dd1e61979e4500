Imports System.Net
Imports Mono.Data.Sqlite
Imports Xunit

' Starts the real site with start.sh on a free loopback port, on a fresh copy of the web root
' (a new database from the schema, the DbProbe test handler added) with one manager row, and
' sends requests the way an admin page does, with the cookies a login would have set.
Public Class Site
    Implements IDisposable

    Public Const Agent As String = "AdminTests/1.0", Random As String = "r4nd0m"
    Public ReadOnly Root As String, Repo As String, Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        repo = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(repo, "start.sh"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        End While
        Root = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid().ToString("N"))
        CopyDir(Path.Combine(repo, "web"), Root)
        File.Copy(GetType(Site).Assembly.Location, Path.Combine(Root, "bin", "AdminTests.dll"), True)
        Dim config = Path.Combine(Root, "web.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("</httpHandlers>", "<add verb=""*"" path=""admin/ajax/dbprobe*.aspx"" type=""AdminTests.DbProbeHandler, AdminTests"" />" &
            "<add verb=""*"" path=""admin/globalprobe*.aspx"" type=""AdminTests.GlobalProbeHandler, AdminTests"" /></httpHandlers>"))
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Server = Process.Start(New ProcessStartInfo("bash", "start.sh " & Port & " " & Root) With {.WorkingDirectory = repo, .UseShellExecute = False})
        For i = 1 To 120
            Threading.Thread.Sleep(500)
            Try
                Request("common", "", login:=False)
                Exit For
            Catch ex As WebException
            End Try
        Next
        Execute("insert into cms_manager(cms_username,cms_random) values('admin','" & Random & "')")
    End Sub

    Private Shared Sub CopyDir(ByVal src As String, ByVal dst As String)
        Directory.CreateDirectory(dst)
        For Each f In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(src)
            If Path.GetFileName(d) <> "data" Then CopyDir(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    ' GET, or POST when fields (name, value, name, value...) are given, to /admin/ajax/admin_<m>.aspx?query
    ' (m starting with "/": to <m>.aspx?query).
    Public Function Request(ByVal m As String, ByVal query As String, ByVal ParamArray fields() As String) As String
        Return Request(m, query, True, fields)
    End Function

    Public Function Request(ByVal m As String, ByVal query As String, ByVal login As Boolean, ByVal ParamArray fields() As String) As String
        Dim req = CType(WebRequest.Create(Url(If(m.StartsWith("/"), m, "/admin/ajax/" & If(m = "dbprobe", m, "admin_" & m)) & ".aspx?" & query)), HttpWebRequest)
        req.UserAgent = Agent
        req.Referer = "http://127.0.0.1/admin/list.html"
        If login Then req.Headers.Add("Cookie", LoginCookie)
        If fields.Length > 0 Then
            Dim body As New List(Of String)
            For i = 0 To fields.Length - 1 Step 2
                body.Add(Uri.EscapeDataString(fields(i)) & "=" & Uri.EscapeDataString(fields(i + 1)))
            Next
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Using w As New StreamWriter(req.GetRequestStream())
                w.Write(String.Join("&", body))
            End Using
        End If
        Using r = req.GetResponse(), s As New StreamReader(r.GetResponseStream())
            Return s.ReadToEnd()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Using c As New SqliteConnection("Data Source=" & Path.Combine(Root, "data", "site.db"))
            c.Open()
            Return New SqliteCommand(sql, c).ExecuteScalar()
        End Using
    End Function

    Public Sub Execute(ByVal sql As String)
        Using c As New SqliteConnection("Data Source=" & Path.Combine(Root, "data", "site.db"))
            c.Open()
            Call New SqliteCommand(sql, c).ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(10000)
        Directory.Delete(Root, True)
    End Sub

    ' What Fun.alertMsg(text, referer) echoes for a request sent by Request ("" text: no alert).
    Public Shared Function Alert(Optional ByVal text As String = "") As String
        Return "<script>" & If(text = "", "", "alert('" & text & "');") & "location.href='http://127.0.0.1/admin/list.html';</script>"
    End Function

    ' Follows the links to the next step as the page's script would, and returns all the steps' output.
    Public Function Chain(ByVal m As String, ByVal query As String) As String
        Dim all As New StringBuilder
        For i = 1 To 80
            Dim out = Request(m, query)
            all.Append(out)
            Dim link = Regex.Match(out, "location.href='\?([^']*)'")
            If Not link.Success Then Exit For
            query = link.Groups(1).Value
        Next
        Return all.ToString()
    End Function

    ' The values of column v of a select, joined by spaces.
    Public Function Rows(ByVal sql As String) As String
        Return CStr(Scalar("select group_concat(v, ' ') from (" & sql & ")"))
    End Function

    ' The values of cols for the rows of cms_<table> that match where, in id order, joined by spaces.
    Public Function Column(ByVal table As String, ByVal cols As String, ByVal where As String) As String
        Return Rows("select " & cols & " as v from cms_" & table & " where " & where & " order by cms_id")
    End Function

    ' The cookies that a manager's login would have set.
    Public Shared ReadOnly LoginCookie As String = "pre_username=admin; check_admin=" & New MainClass.MainClass_Fun().GetMd5Hash(Agent & Random)

    ' The address of a path (starting with "/") on the site.
    Public Function Url(ByVal path As String) As String
        Return "http://127.0.0.1:" & Port & path
    End Function

    ' A path under the default template's folder of the copy.
    Public Function TemplateFile(ByVal ParamArray parts() As String) As String
        Return Path.Combine({Root, "template", "default"}.Concat(parts).ToArray())
    End Function

    ' The copy's settings file.
    Public ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine(Root, "inc", "inc.config")
        End Get
    End Property

    ' Sets the keys (name, value, name, value...) in the settings file; gives back what it held before.
    Public Function SetConfig(ByVal ParamArray pairs() As String) As String
        Dim before = File.ReadAllText(ConfigFile), text = before
        For i = 0 To pairs.Length - 1 Step 2
            text = Regex.Replace(text, "(?m)^" & pairs(i) & "=[^\r\n]*", pairs(i) & "=""" & pairs(i + 1) & """")
        Next
        File.WriteAllText(ConfigFile, text)
        Return before
    End Function
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

