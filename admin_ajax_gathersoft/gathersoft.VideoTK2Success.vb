' Scrapes one video record from the text of a fetched page, cutting each field out between the
' start and end markers held in gES under keys ending in A and B. The play addresses come from the
' page itself or from linked pages that it downloads. The fields go into a Hashtable keyed by
' Chinese field names. The record is passed to Collect.movieStorage only when it has a non-empty
' name and at least one address. In every case an HTML-encoded plain-text report is echoed inside
' a pre block.
Partial Public Class gathersoft
    Public Sub VideoTK2Success(ByVal txt As String, ByVal url As String)
        Dim quState As Object
        Dim a, b As Integer
        Dim tmp, tmpx As String
        Dim tmpArr() As String
        Dim quStart As Integer
        Dim quPath As String
        Dim tmpPath() As String
        Dim tmpSep As String
        Dim mapping As Object
        Dim videoItem As Object = New Hashtable
        '来自单页采集
        videoItem("来自") = url
        '预设文章来源
        videoItem("来源") = gES("playfrom")
        ' The name goes through filterWord in mode 0 and has all HTML stripped. Its emptiness
        ' later decides whether anything is stored.
        tmp = Collect.StrSlice(txt, gES("nameA"), gES("nameB"))
        tmp = Collect.filterWord(tmp, 0)
        tmp = Collect.RemoveHTMLCode(tmp, "*")
        videoItem("名称") = Trim(tmp)

        '图片采集
        If (gES.Exists("picB")) Then
            tmp = ""
            If (gES("picmode") = 1) Then
                ' In picmode 1 the image URL is not parsed from the page but looked up by the page
                ' URL in the mapping, and that entry is then removed.
                mapping = Collect.CreateMappingFile(GP.ID)
                tmp = mapping(url)
                mapping.Remove(url)
                mapping = Nothing
            Else
                ' Otherwise image candidates are made absolute against the page URL, and Pop takes
                ' one of them.
                tmpPath = ProImage(txt)
                tmpPath = Collect.paseAbsURI(tmpPath, url)
                tmp = Collect.Pop(tmpPath)
            End If
            ' The cleaned image URL is wrapped between a fixed prefix and suffix, not stored bare.
            videoItem("图片") = "颜色{taldebex:##}" & Collect.RemoveHTMLCode(tmp, "*") & "{taldebex:#}宽x高"
        End If

        '关键词采集
        If (gES.Exists("keysB")) Then
            tmp = ""
            If (gES("keysmode") = 1) Then
                mapping = Collect.CreateMappingFile(GP.ID)
                ' Keywords read from the mapping use the page URL prefixed with "keys_", so they
                ' do not collide with the image entry for the same URL.
                tmp = mapping("keys_" & url)
                mapping.Remove("keys_" & url)
                mapping = Nothing
            Else
                tmp = Collect.StrSlice(txt, gES("keysA"), gES("keysB"))
            End If
            videoItem("关键词") = Trim(Collect.RemoveHTMLCode(tmp, "*"))
        End If

        ' When splay is set, play links are searched only inside the play-list block rather than
        ' the whole page.
        If (gES("splay") = True) Then
            quPath = Collect.StrSlice(txt, gES("plistA"), gES("plistB"))
        Else
            quPath = txt
        End If

        ' With playgetsrc 0 the addresses are taken from quPath directly and no further pages are
        ' fetched.
        If (gES("playgetsrc") = 0) Then
            tmpx = quPath
        Else
            tmpPath = Collect.StrSplits(quPath, gES("playlinkA"), gES("playlinkB"))
            If (gES("isspecial") = True) Then
                tmpPath = Collect.SpecialLinks(tmpPath, gES("linkRF"), gES("linkRR"))
            End If

            '-------------去重复
            tmpPath = Collect.array_unique(Collect.paseAbsURI(tmpPath, url))
            ' tmp holds the upper bound as text, so an empty link list gives -1 and skips every
            ' download below.
            tmp = UBound(tmpPath)
            tmpx = ""
            ' Mode 1 downloads every linked page and joins their text. Any other non-zero mode
            ' downloads only the last link, and nothing when no link was found.
            If (gES("playgetsrc") = 1) Then
                If tmp > -1 Then
                    Fun.echo("正在截取<font color=red>" & (tmp + 1) & "</font>页面上的影片地址，可能要花上几分钟。请稍候...<br />")
                    For a = 0 To tmp
                        tmpx = tmpx & Collect.GetHttpTextFile(tmpPath(a), gES("charset"))
                    Next
                End If
            Else
                If tmp > -1 Then tmpx = Collect.GetHttpTextFile(tmpPath(tmp), gES("charset"))
            End If
        End If
        '-------------------影片集数-------------------------
        If (gES("getpart") = True) Then
            ' Episode names are cut from the same text as the addresses, so with playgetsrc
            ' non-zero they come from the downloaded pages.
            tmpPath = Collect.StrSplits(tmpx, gES("partA"), gES("partB"))
            videoItem("影片集名") = tmpPath
        End If
        ' A msrcA containing "[变量]" acts as a chain of markers. For "A[变量]B[变量]C", segments start
        ' after A. Each segment is then cut after B and then after C, so " x B y C z" ends as "z".
        ' Every segment must contain each later marker, because element 1 of each split is read.
        If (InStr(gES("msrcA"), "[变量]") > 0) Then
            tmpArr = Split(gES("msrcA"), "[变量]")
            quStart = UBound(tmpArr)
            tmpPath = Collect.StrSplits(tmpx, tmpArr(0), gES("msrcB"))
            tmp = UBound(tmpPath)
            For a = 0 To tmp
                For b = 1 To quStart
                    tmpSep = tmpArr(b)
                    tmpPath(a) = Split(tmpPath(a), tmpSep)(1)
                Next
                tmpPath(a) = Trim(Collect.RemoveHTMLCode(tmpPath(a), "*"))
            Next
        Else
            tmpPath = Collect.StrSplits(tmpx, gES("msrcA"), gES("msrcB"))
            ' tmp now holds the address upper bound, and the storing test below relies on it.
            tmp = UBound(tmpPath)
            For a = 0 To tmp
                tmpPath(a) = Trim(Collect.RemoveHTMLCode(tmpPath(a), "*"))
            Next
        End If

        videoItem("影片地址") = tmpPath
        tmpx = "<pre>来源地址: " & System.Web.HttpContext.Current.Server.HtmlEncode(url) & vbCrLf
        ' The record is stored only if it has a name and at least one address (tmp is not -1).
        If (videoItem("名称") <> "" And tmp <> -1) Then
            If (gES("autocls") = False) Then
                ' With autocls off, every record goes to the fixed category classid, and its name
                ' is looked up by ID.
                tmp = gES("classid")
                videoItem("分类ID") = tmp
                videoItem("分类名") = Collect.NewsClassID2Name(tmp, 0)
            Else
                ' Without a category rule the category is guessed from the name, as products do.
                tmp = videoItem("名称")
                If gES.Exists("clsA") Then
                    ' When a category rule exists, the scraped category text replaces the name as
                    ' the first input to smartGeneralize.
                    tmp = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("clsA"), gES("clsB")), "*")
                    videoItem("分类名") = tmp
                End If
                videoItem("分类ID") = Collect.smartGeneralize(tmp, videoItem("名称"))
            End If
            '添加日期
            If gES.Exists("dateA") Then
                tmp = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("dateA"), gES("dateB")), "*")
                ' A scraped date that does not parse falls back to the current time, as does a
                ' missing rule.
                If IsDate(tmp) Then
                    videoItem("日期") = tmp
                Else
                    videoItem("日期") = Now()
                End If
            Else
                videoItem("日期") = Now()
            End If

            '过滤多余的空格和|
            If gES.Exists("actorA") Then
                ' The pattern turns whitespace runs, pipes and slashes into single spaces, so
                ' multi-name lists become space-separated.
                videoItem("演员") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("actorA"), gES("actorB")), "*"), "/(\s+)|[\|\/]/g", " ")
            End If

            '过滤多余的空格和|
            If gES.Exists("cntypeA") Then videoItem("中文分类") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("cntypeA"), gES("cntypeB")), "*"), "/(\s+)|[\|\/]/g", " ")

            '过滤多余的空格和|
            If gES.Exists("directorA") Then videoItem("导演") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("directorA"), gES("directorB")), "*"), "/(\s+)|[\|\/]/g", " ")

            If gES.Exists("langA") Then videoItem("语言") = Fun.RegReplace(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("langA"), gES("langB")), "*"), "/(\s+)|[\|\/]/g", " ")

            If gES.Exists("areaA") Then videoItem("地区") = Trim(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("areaA"), gES("areaB")), "*"))
            If gES.Exists("yearA") Then
                quState = Trim(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("yearA"), gES("yearB")), "*"))
                If IsDate(quState) = False Then
                    ' A non-date year keeps its first digit run, so "2009年上映" gives 2009. A number
                    ' later than the current year is dropped.
                    quState = Fun.Str2Num(Fun.RegReplace(quState, "/[^\d]*(\d+).*/i", "$1"))
                    If quState <= Year(Now) Then videoItem("年份") = quState
                End If
            End If
            If gES.Exists("stateA") Then
                tmp = Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("stateA"), gES("stateB")), "*")
                ' The title and status words are stripped so that only the episode count remains.
                ' For example, "更新至第12集" gives 12. A result of 0 or less is not stored.
                tmp = Replace(tmp, videoItem("名称"), "")
                tmp = Replace(Replace(Replace(Replace(Replace(Replace(Replace(tmp, "连载", ""), "集", ""), "全", ""), "至", ""), "话", ""), "季", ""), "级", "")
                tmp = Replace(tmp, "共", "")
                tmp = Fun.Str2Num(Replace(Replace(Replace(Replace(Replace(Replace(Replace(tmp, "[", ""), "]", ""), "第", ""), "更新", ""), "结局", ""), "完", ""), "_", ""))
                If (tmp > 0) Then videoItem("连载状态") = tmp
            End If
            ' Whether a note or a description is scraped depends on its end marker, noteB or desB,
            ' not its start marker.
            If gES.Exists("noteB") Then videoItem("备注") = Trim(Collect.RemoveHTMLCode(Collect.StrSlice(txt, gES("noteA"), gES("noteB")), "*"))
            If gES.Exists("desB") Then
                ' The description goes through filterWord in mode 1, and its HTML is removed
                ' according to removecode rather than "*", so some tags can survive.
                videoItem("介绍") = Collect.RemoveHTMLCode(Collect.filterWord(Collect.StrSlice(txt, gES("desA"), gES("desB")), 1), gES("removecode"))
            End If

            ' Storage runs before the report is built, so the report prints videoItem as it stands
            ' after the call.
            Collect.movieStorage(videoItem, 1, GP.mode)
            tmpx = tmpx & "视频名称: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("名称")) & vbCrLf
            tmpx = tmpx & "视频分类: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("分类名")) & vbCrLf
            tmpx = tmpx & "中文分类: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("中文分类")) & vbCrLf
            tmpx = tmpx & "演员列表: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("演员")) & vbCrLf
            tmpx = tmpx & "导演列表: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("导演")) & vbCrLf
            tmpx = tmpx & "视频连载: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("连载状态")) & vbCrLf
            tmpx = tmpx & "视频备注: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("备注")) & vbCrLf
            tmpx = tmpx & "关 键 词: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("关键词")) & vbCrLf
            tmpx = tmpx & "视频年份: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("年份")) & vbCrLf
            tmpx = tmpx & "视频语言: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("语言")) & vbCrLf
            tmpx = tmpx & "视频地区: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("地区")) & vbCrLf
            tmpx = tmpx & "视频日期: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("日期")) & vbCrLf
            tmpx = tmpx & "视频图片: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("图片")) & vbCrLf
            ' The addresses are listed one per line.
            tmpx = tmpx & "视频地址: " & vbCrLf & System.Web.HttpContext.Current.Server.HtmlEncode(Join(videoItem("影片地址"), vbCrLf)) & vbCrLf & vbCrLf
            quState = videoItem("影片集名")
            If IsArray(quState) Then
            End If
            tmpx = tmpx & "影片介绍: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("介绍")) & vbCrLf
        Else
            ' The reason is chosen from the name: it says no name when the trimmed name is empty,
            ' and otherwise it says no addresses.
            tmpx = tmpx & "忽略无效电影: " & System.Web.HttpContext.Current.Server.HtmlEncode(videoItem("名称")) & " 原因: " & IIf(Collect.trimall(videoItem("名称")) = "", "没有影片名称", "没有影片地址")
        End If
        ' The report opened with "<pre>" is closed here for both the stored and the skipped
        ' outcome.
        Fun.echo(tmpx & "</pre>")
    End Sub

End Class
