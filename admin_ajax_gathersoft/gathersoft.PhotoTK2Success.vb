Imports System.Web

Partial Public Class gathersoft
    Public Sub PhotoTK2Success(ByVal txt As String, ByVal url As String)
        Dim i As Integer
        Dim ImgArray As Object
        Dim tmpTxt As String
        Dim PicSink() As String
        Dim PicBig() As String
        Dim strTxt As String
        Dim MainClass_Fun As Object = New Hashtable
        Dim strTemp As String = ""
        MainClass_Fun("来自") = url
        ' The title drives whether the record is stored: an empty title skips storage and takes
        ' the ignore branch.
        tmpTxt = Collect.StrSlice(txt, gES("nameA"), gES("nameB"))
        tmpTxt = Collect.filterWord(tmpTxt, 0)
        tmpTxt = Collect.RemoveHTMLCode(tmpTxt, "*")
        MainClass_Fun("标题") = Trim(tmpTxt)
        If gES.Exists("picB") Then
            tmpTxt = ""
            If gES("picmode") = 1 Then
                ImgArray = Collect.CreateMappingFile(GP.ID)
                ' In mapping mode the picture is found under the item's url, as the list page stored
                ' it, and the entry is removed once it has been read.
                tmpTxt = ImgArray(url)
                ImgArray.Remove(url)
                ImgArray = Nothing
            Else
                PicSink = ProImage(txt)
                PicSink = Collect.paseAbsURI(PicSink, url)
                tmpTxt = Collect.Pop(PicSink)
            End If
            MainClass_Fun("图片") = Collect.RemoveHTMLCode(tmpTxt, "*")
        End If
        Dim PicBigA As String = gES("PicBigA")
        Dim PicBigB As String = gES("PicBigB")
        If gES("splay") = True Then
            strTxt = Collect.StrSlice(txt, gES("plistA"), gES("plistB"))
            PicSink = Collect.StrSplits(strTxt, gES("plinkA"), gES("plinkB"))
            PicBig = Collect.StrSplits(strTxt, gES("PicSmallA"), gES("PicSmallB"))
            If gES("isspecial") = True Then
                PicSink = Collect.SpecialLinks(PicSink, gES("linkRF"), gES("linkRR"))
            End If
            PicSink = Collect.array_unique(Collect.paseAbsURI(PicSink, url))
            ' tmpTxt holds the upper bound, not the count: 3 links give 2, shown as 3 below; an
            ' empty list gives -1 and the loop is skipped.
            tmpTxt = UBound(PicSink)
            PicBig = Collect.array_unique(Collect.paseAbsURI(PicBig, url))
            Dim PicBigCount As String = UBound(PicBig)
            ' Both lists are de-duplicated separately and then paired by index, so their counts
            ' must match; otherwise the mismatch is reported and nothing is saved.
            If tmpTxt = PicBigCount Then
                If tmpTxt > -1 Then
                    strTemp = ""
                    Fun.echo("正在截取<font color=red>" & tmpTxt + 1 & "</font>页面上的图片内容，可能要花上1分钟。请稍候...<br />")
                    ' Each pass downloads one linked page to slice out its large picture, so time
                    ' grows with the number of links.
                    For i = 0 To tmpTxt
                        If i = 0 Then
                            ' Only the first entry carries the main picture; later entries are
                            ' prefixed with the ### separator and hold just the large and small
                            ' picture fields.
                            strTemp = strTemp & "颜色{taldebex:##}" & Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(Collect.GetHttpTextFile(PicSink(i), gES("charset")), PicBigA, PicBigB), 1), gES("removecode")) & "{taldebex:#}宽x高{taldebex:##}" & PicBig(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}" & MainClass_Fun("图片") & "{taldebex:#}宽x高"
                        Else
                            strTemp = strTemp & "{taldebex:###}"
                            strTemp = strTemp & "颜色{taldebex:##}" & Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(Collect.GetHttpTextFile(PicSink(i), gES("charset")), PicBigA, PicBigB), 1), gES("removecode")) & "{taldebex:#}宽x高{taldebex:##}" & PicBig(i) & "{taldebex:#}宽x高"
                        End If
                    Next
                End If
            Else
                Fun.echo("大图片组与小图片组的数目不相等")
                Exit Sub
            End If
        Else
            ' Without the picture list, large pictures come straight from this page between
            ' PicBigA and PicBigB, and no further pages are fetched.
            PicSink = Collect.StrSplits(txt, PicBigA, PicBigB)
            PicSink = Collect.array_unique(Collect.paseAbsURI(PicSink, url))
            tmpTxt = UBound(PicSink)
            For i = 0 To tmpTxt
                If i = 0 Then
                    strTemp = strTemp & "颜色{taldebex:##}" & PicSink(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高{taldebex:##}" & MainClass_Fun("图片") & "{taldebex:#}宽x高"
                Else
                    strTemp = strTemp & "{taldebex:###}"
                    strTemp = strTemp & "颜色{taldebex:##}" & PicSink(i) & "{taldebex:#}宽x高{taldebex:##}{taldebex:#}宽x高"
                End If
            Next
        End If

        ' The single main picture field is replaced by the composed set string, which already
        ' embeds that picture in its first entry.
        MainClass_Fun("图片") = strTemp
        '-----------------------------------------------
        MainClass_Fun("正文") = Collect.GetImgSrc(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("desA"), gES("desB")), "*"), url, "<img[\s\S]+?src=[""']?([^""']{4,}?)[""'][\S\s]*?[/]?>")
        '-----------------------------------------------
        strTxt = "<pre>来源地址: " & HttpContext.Current.Server.HtmlEncode(url) & vbCrLf
        '-----------------------------------------------
        If MainClass_Fun("标题") <> "" Then
            '分类检测
            If gES("autocls") = False Then
                tmpTxt = gES("classid")
                MainClass_Fun("分类ID") = tmpTxt
                MainClass_Fun("分类名") = Collect.NewsClassID2Name(tmpTxt, 5)
            Else
                ' Without a category rule the category is guessed from the title, as products do.
                tmpTxt = MainClass_Fun("标题")
                If gES.Exists("clsA") Then
                    tmpTxt = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("clsA"), gES("clsB")), "*")
                    MainClass_Fun("分类名") = tmpTxt
                End If
                MainClass_Fun("分类ID") = Collect.newssmartGeneralize(tmpTxt, MainClass_Fun("标题"))
            End If
            '  -----------------------------------------------
            If gES.Exists("dateA") Then
                tmpTxt = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("dateA"), gES("dateB")), "*")
                ' Missing or unparsable dates fall back to the current time, so the date field is
                ' always set before storage.
                If IsDate(tmpTxt) Then
                    MainClass_Fun("日期") = tmpTxt
                Else
                    MainClass_Fun("日期") = Now
                End If
            Else
                MainClass_Fun("日期") = Now
            End If
            '  -----------------------------------------------
            If gES.Exists("authorA") Then
                MainClass_Fun("作者") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("authorA"), gES("authorB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            '  -----------------------------------------------
            If gES.Exists("keysA") Then
                MainClass_Fun("关键字") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("keysA"), gES("keysB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("outlineA") Then
                MainClass_Fun("简述") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("outlineA"), gES("outlineB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            If gES.Exists("fromA") Then
                MainClass_Fun("来源") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("fromA"), gES("fromB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If
            '   -----------------------------------------------
            Collect.PhotoStorage(MainClass_Fun, 0, GP.mode)

            ' Every scraped field is HTML-encoded because the preview is written into the page
            ' inside a pre block.
            strTxt = strTxt & "标  题: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("标题")) & vbCrLf
            strTxt = strTxt & "分  类: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("分类名")) & vbCrLf
            strTxt = strTxt & "来  源: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("来源")) & vbCrLf
            strTxt = strTxt & "作  者: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("作者")) & vbCrLf
            strTxt = strTxt & "日  期: " & HttpContext.Current.Server.HtmlEncode(CStr(MainClass_Fun("日期"))) & vbCrLf
            strTxt = strTxt & "图  片: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("图片")) & vbCrLf
            strTxt = strTxt & "关键词: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("关键字")) & vbCrLf
            strTxt = strTxt & "简  述: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("简述")) & vbCrLf
            strTxt = strTxt & "正  文: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("正文")) & vbCrLf
        Else
            strTxt = strTxt & "忽略无效文章: " & HttpContext.Current.Server.HtmlEncode(MainClass_Fun("标题")) & " 原因: " & IIf(Collect.trimall(MainClass_Fun("标题")) = "", "没有标题", "没有文章正文")
        End If
        Fun.echo(strTxt & "</pre>")
    End Sub
End Class
