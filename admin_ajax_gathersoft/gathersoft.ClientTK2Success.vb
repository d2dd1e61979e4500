' Extracts contact fields from a fetched page into a Hashtable, stores the record through
' Collect.ClientStorage, then echoes an HTML-escaped summary inside a pre block. Each field is the
' text between a start and end marker, held in gES under keys ending in A and B.
Imports MainClass
Partial Public Class gathersoft
    Sub ClientTK2Success(ByVal txt As String, ByVal url As String)
        Dim datastr As String
        Dim CustomerData As Object = New Hashtable
        CustomerData("来自") = url
        datastr = "<pre>来源地址:" & System.Web.HttpUtility.HtmlEncode(url) & vbCrLf
        ' A field is set only when its start-marker key exists. Otherwise the Hashtable returns
        ' Nothing for it and its summary line prints blank.
        If gES.Exists("contactA") Then '联系人信息
            ' The text between the markers is sliced out and its HTML is stripped. RegReplace then
            ' gets a pattern matching whitespace runs, pipes and slashes, each to become one
            ' space.
            CustomerData("联系人") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("contactA"), gES("contactB")), "*"), "/(\s+)|[\|\/]/g", " ") '联系人姓名
        End If
        If gES.Exists("EmailA") Then '电子邮件
            CustomerData("电子邮箱") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("EmailA"), gES("EmailB")), "*"), "/(\s+)|[\|\/]/g", " ")
        End If
        If gES.Exists("CompanyWebA") Then '公司网址
            ' The website skips the RegReplace step, so slashes in the address are kept.
            CustomerData("公司网址") = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("CompanyWebA"), gES("CompanyWebB")), "*")
        End If
        If gES.Exists("FixedA") Then '固定电话
            CustomerData("固定电话") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("FixedA"), gES("FixedB")), "*"), "/(\s+)|[\|\/]/g", " ")
        End If
        If gES.Exists("mobileA") Then '手机信息
            CustomerData("移动电话") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("mobileA"), gES("mobileB")), "*"), "/(\s+)|[\|\/]/g", " ")
        End If
        ' Storage happens before the summary is built. The summary then reads the same Hashtable
        ' afterwards.
        Collect.ClientStorage(CustomerData, 0, GP.mode)
        ' Every value is HTML-encoded because scraped text can still hold markup characters.
        datastr = datastr & "联 系 人: " & System.Web.HttpUtility.HtmlEncode(CustomerData("联系人")) & vbCrLf
        datastr = datastr & "电子邮箱: " & System.Web.HttpUtility.HtmlEncode(CustomerData("电子邮箱")) & vbCrLf
        datastr = datastr & "公司网址: " & System.Web.HttpUtility.HtmlEncode(CustomerData("公司网址")) & vbCrLf
        datastr = datastr & "固定电话: " & System.Web.HttpUtility.HtmlEncode(CustomerData("固定电话")) & vbCrLf
        datastr = datastr & "移动电话: " & System.Web.HttpUtility.HtmlEncode(CustomerData("移动电话")) & vbCrLf
        Fun.echo(datastr & "</pre>")
    End Sub

End Class
