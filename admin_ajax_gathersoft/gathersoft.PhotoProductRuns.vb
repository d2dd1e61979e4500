Imports MainClass
Imports System.Web
Imports admin_fun
Partial Public Class gathersoft
 Dim Template As Object
 Dim Fun As Object
 Dim admin As Object
 Dim Collect As Object
 Sub CollectPhotoExecesFile()
  ESCDIR = "items/photo/"
  ESCACHEDIR = "cache/photo/"
  Dim filename As String = Fun.getForm("filename", "post")
  If filename = "" Then filename = Template.Arr(1)
  filename = Replace(filename, "*", "/")
  filename = Fun.replaceStr(Fun.replaceStr(filename, " ", ""), ENGINEDIR + ESCDIR, "")
  If Not IsItemPath(filename) Then Exit Sub
  Fun.echo("<table class=""tb""><thead><tr class=""thead""><th>正在执行:" & admin.SkipLink(filename) & "</th></tr></thead></table>")
  PhotoCollect(getCurId(filename), 2)
  Fun.echo("<script>setTimeout(function (){location='?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & ".html'},Math.max(1*100,250));</" & "script>")

 End Sub
 Sub CollectProductExecesFile()
  ESCDIR = "items/product/"
  ESCACHEDIR = "cache/product/"
  Dim filename As String = Fun.getForm("filename", "post")
  If filename = "" Then filename = Template.Arr(1)
  filename = Replace(filename, "*", "/")
  filename = Fun.replaceStr(Fun.replaceStr(filename, " ", ""), ENGINEDIR + ESCDIR, "")
  If Not IsItemPath(filename) Then Exit Sub
  Fun.echo("<table class=""tb""><thead><tr class=""thead""><th>正在执行:" & admin.SkipLink(filename) & "</th></tr></thead></table>")
  ProductCollect(getCurId(filename), 2)
  Fun.echo("<script>setTimeout(function (){location='?" & Template.Arr(0) & "/" & Template.Arr(1) & "/" & Template.Arr(2) & ".html'},Math.max(1*100,250));</" & "script>")
 End Sub

 Private Function IsItemPath(ByVal name As String) As Boolean
  Dim rel As String = Replace(name, "\", "/")
  Dim baseDir As String = Replace(ENGINEDIR & ESCDIR, "\", "/")
  If baseDir <> "" AndAlso rel.StartsWith(baseDir) Then rel = rel.Substring(baseDir.Length)
  If rel.StartsWith("/") OrElse rel.Contains(":") Then Return False
  For Each part As String In rel.Split("/"c)
   If part = ".." Then Return False
  Next
  Return True
 End Function
 
 Sub CollectPhotoDemo()
  ESCDIR = "items/photo/"
  ESCACHEDIR = "cache/photo/"
  Dim filename As String = Fun.getForm("filename", "post")
  If filename = "" Then filename = Template.Arr(1)
  filename = Replace(filename, "*", "/")
  Dim filenames = Split(Fun.replaceStr(filename, " ", ""), ",")
  Dim i As Integer, tmp As String
  If IsArray(filenames) Then
   For i = 0 To UBound(filenames)
If Not IsItemPath(filenames(i)) Then Exit Sub
filenames(i) = Collect.ParseJsonFile(filenames(i))("itemname")
   Next
tmp = Join(filenames, ",")
  Else
   tmp = filename
  End If
  filename = Fun.replaceStr(filename, ENGINEDIR + ESCDIR, "")
  PhotoCollect(filename, 0)
 End Sub
 Sub CollectProductDemo()
  ESCDIR = "items/product/"
  ESCACHEDIR = "cache/product/"
  Dim filename As String = Fun.getForm("filename", "post")
  If filename = "" Then filename = Template.Arr(1)
  filename = Replace(filename, "*", "/")
  Dim filenames = Split(Fun.replaceStr(filename, " ", ""), ",")
  Dim i As Integer, tmp As String
  If IsArray(filenames) Then
   For i = 0 To UBound(filenames)
If Not IsItemPath(filenames(i)) Then Exit Sub
filenames(i) = Collect.ParseJsonFile(filenames(i))("itemname")
   Next
tmp = Join(filenames, ",")
  Else
   tmp = filename
  End If
  filename = Fun.replaceStr(filename, ENGINEDIR + ESCDIR, "")
  ProductCollect(filename, 0)
 End Sub
End Class
