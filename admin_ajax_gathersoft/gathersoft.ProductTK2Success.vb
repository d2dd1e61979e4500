' Scrapes one product page: fragments of the HTML in txt are cut between paired gES marker values,
' cleaned, and gathered into a Hashtable keyed by Chinese field names. Only when a title is found
' is a category chosen, the optional fields filled and the table passed to Collect.ProductStorage
' with GP.mode. Either way a preformatted report is written out through Fun.echo.
Imports System.Web

Partial Public Class gathersoft


    Public Sub ProductTK2Success(ByVal txt As String, ByVal url As String)
        Dim xmName As String, report As String
        Dim product As Object = New Hashtable()
        product("来自") = url

        xmName = Collect.StrSlice(txt, gES("nameA"), gES("nameB"))
        xmName = Collect.filterWord(xmName, 0)
        xmName = Collect.RemoveHTMLCode(xmName, "*")
        product("标题") = Trim(xmName)
        product("图片") = ProductPicFun(txt, url)
        product("正文") = Collect.StrSlice(txt, gES("desA"), gES("desB"))

        product("商品属性") = Collect.StrSlice(txt, gES("attributeA"), gES("attributeB"))


        ' The body is stripped with an empty second argument, unlike the "*" used elsewhere,
        ' before its image sources are rewritten against url.
        product("正文") = Collect.RemoveHTMLCode(product("正文"), "")

        ' The pattern captures each img src value of four or more non-quote characters.
        product("正文") = Collect.GetImgSrc(product("正文"), url, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>")


        report = "<pre>来源地址: " & HttpContext.Current.Server.HtmlEncode(url) & vbCrLf
        If product("标题") <> "" Then
            ' A false autocls uses the fixed classid; otherwise the ID is derived from a category
            ' name and the title.
            If gES("autocls") = False Then
                xmName = gES("classid")
                product("分类ID") = xmName
                product("分类名") = Collect.NewsClassID2Name(xmName, 2)
            Else
                ' Without clsA, xmName still holds the cleaned title from above, so that is what
                ' newssmartGeneralize receives.
                If gES.Exists("clsA") Then
                    xmName = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("clsA"), gES("clsB")), "*")
                    product("分类名") = xmName
                End If
                product("分类ID") = Collect.newssmartGeneralize(xmName, product("标题"))
            End If

            ' Each optional field follows one recipe: filled only if its A key exists, cut,
            ' stripped of HTML, then passed through RegReplace with a space.
            If gES.Exists("authorA") Then
                product("作者") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("authorA"), gES("authorB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("keysA") Then
                product("关键字") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("keysA"), gES("keysB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("priceA") Then
                product("价格") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("priceA"), gES("priceB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            If gES.Exists("outlineA") Then
                product("简述") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("outlineA"), gES("outlineB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            If gES.Exists("fromA") Then
                product("来源") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("fromA"), gES("fromB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If


            Collect.ProductStorage(product, 0, GP.mode)

            ' Values are HTML-encoded because the report is echoed as markup inside the pre block.
            report = report & "标  题: " & HttpContext.Current.Server.HtmlEncode(product("标题")) & vbCrLf
            report = report & "分  类: " & HttpContext.Current.Server.HtmlEncode(product("分类名")) & vbCrLf
            report = report & "图  片: " & HttpContext.Current.Server.HtmlEncode(product("图片")) & vbCrLf
            report = report & "关键词: " & HttpContext.Current.Server.HtmlEncode(product("关键字")) & vbCrLf
            report = report & "价  格: " & HttpContext.Current.Server.HtmlEncode(product("价格")) & vbCrLf
            report = report & "简  述: " & HttpContext.Current.Server.HtmlEncode(product("简述")) & vbCrLf
            report = report & "商品属性: " & HttpContext.Current.Server.HtmlEncode(product("商品属性")) & vbCrLf
            report = report & "正  文: " & HttpContext.Current.Server.HtmlEncode(product("正文")) & vbCrLf

        Else
            ' This branch runs only when the title is empty; IIf picks the reason text.
            report = report & "忽略无效文章: " & product("标题") & " 原因: " & IIf(Collect.trimall(product("标题")) = "", "没有标题", "没有文章正文")
        End If

        Fun.echo(report & "</pre>")
    End Sub


End Class
