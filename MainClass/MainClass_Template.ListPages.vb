' Expands list and pagination tags in the shared Content template into HTML. parseTemplateList
' finds each list block, reads its attributes, builds a SELECT and fetches rows. For numeric page
' attributes it first calls ReplacePage, which counts records, sets the shared currentPage and
' fills in the page-number tags. It then builds the SQL from currentPage and passes the rows to
' loopstrTotal2, which repeats the block body once per row. getPageLink builds each page URL from
' rArr, writing the page number into it.
Imports System.Web
Imports System.Text.RegularExpressions
Partial Public Class MainClass_Template

    ''' <summary>
    ''' Set by ReplacePage and read by parseTemplateList when it builds the paged query, so
    ''' ReplacePage must run first.
    ''' </summary>
    Dim currentPage As Integer
    ''' <summary>
    ''' A link is built without the leading "?" only when this is True and the RunMode config value
    ''' is "static".
    ''' </summary>
    Public runMode2 As Boolean
    ''' <summary>
    ''' vpage is an index into Arr, where the requested page number is read, and is passed on to
    ''' getPageLink as the rArr slot for the page number.
    ''' </summary>
    Public Sub ReplacePage(sql As Object, ByVal vpage As Integer, ByVal pageSize As Integer)

        sql = sql.ToLower
        Dim pat As String
        Dim reg, m
        Dim groups As GroupCollection
        Dim matches As MatchCollection
        Dim paginationStr As String
        Dim nums As String
        Dim PageCount As Integer
        Dim RecordCount As Integer

        ' Everything from the first "order by" is cut off, because ordering does not change a
        ' count.
        If InStr(sql, "order by") <> 0 Then
            Dim orderbyIndex As Integer
            orderbyIndex = InStr(sql, "order by") - 1
            sql = Left(sql, orderbyIndex)
        End If
        pat = "\{taldebex:pagenumber([\s\S]*?)\}([\s\S]*?)\{\/taldebex:pagenumber\}"


        ' An empty value at Arr(vpage) means page 1.
        If Fun.isNul(Arr(vpage)) Then
            currentPage = 1
        Else
            currentPage = CLng(Arr(vpage))
        End If
        RecordCount = conn.db(sql, "count")
        ' For example, 25 records with pageSize 10 gives Ceiling(2.5) = 3 pages.
        PageCount = CInt(Math.Ceiling(RecordCount / pageSize))
        ' When there are no records, PageCount is 0, so currentPage becomes 0 while allPages stays
        ' 1.
        If currentPage > PageCount Then
            currentPage = PageCount
        End If
        allPages = IIf(PageCount < 1, 1, PageCount)

        If InStr(Content, "{/taldebex:pagenumber}") > 0 Then
            reg = New System.Text.RegularExpressions.Regex(pat)

            matches = reg.Matches(Content)
            For Each m In matches
                groups = m.Groups
                nums = Fun.parseAttr(groups(1).Value)("len")
                paginationStr = groups(2).Value


                ' The len attribute defaults to 10 when it is absent.
                If Fun.isNul(nums) Then
                    nums = 10
                Else
                    nums = CLng(nums)
                End If
                paginationStr = makePagenumberLoop(currentPage, CInt(nums), PageCount, paginationStr, vpage)


                ' The whole matched block, opening and closing tags included, is replaced by the
                ' generated numbers.
                Content = Replace(Content, m.Value, paginationStr)
            Next
        End If


        Content = Replace(Content, "{taldebex:page}", currentPage)
        Content = Replace(Content, "{taldebex:pagecount}", PageCount)
        Content = Replace(Content, "{taldebex:recordcount}", RecordCount)
        Content = Replace(Content, "{taldebex:firstlink}", getPageLink(1, vpage))
        ' The back and next targets are clamped, so page 1 links back to itself and the last page
        ' links forward to itself.
        Content = Replace(Content, "{taldebex:backlink}", getPageLink(IIf(currentPage > 1, currentPage - 1, 1), vpage))
        Content = Replace(Content, "{taldebex:nextlink}", getPageLink(IIf(currentPage < PageCount, currentPage + 1, PageCount), vpage))
        Content = Replace(Content, "{taldebex:lastlink}", getPageLink(PageCount, vpage))

    End Sub

    ''' <summary>
    ''' Builds one copy of loopstrChannel per row, filling each labelRuleField match through
    ''' pageListTypeLoop, and joins the copies.
    ''' </summary>
    Public Function loopstrTotal2(rsObj As Object, ByVal pageListType As String, ByVal labelRuleField As String, ByVal loopstrChannel As String, ByVal vsize As Integer, ByVal vstart As Integer, ByVal vpage As String, attr As Object, ByVal sql As String) As String
        Dim patBRSel, matchBR
        Dim matchesBR As MatchCollection
        Dim matchBRColl As GroupCollection
        Dim iBr, jBr As Integer
        Dim bakloopstrChannel, backHtml As String

        patBRSel = New System.Text.RegularExpressions.Regex(labelRuleField)
        matchesBR = patBRSel.Matches(loopstrChannel)
        backHtml = ""
        ' start is 1-based: start=3 with vsize=12 gives rows 2 to 13, and the row offset sent to
        ' pageListTypeLoop runs from 0 to 11.
        If vstart > 0 Then


            vstart = vstart - 1
        End If

        ' rsObj holds the rows as (column, row).
        For iBr = vstart To vsize + vstart - 1
            ' Rows beyond the last column-2 index of rsObj are skipped, so fewer rows than vsize
            ' give a shorter result.
            If iBr <= UBound(rsObj, 2) Then

                bakloopstrChannel = loopstrChannel

                If vpage = "sub" Then
                    parseSubpage(rsObj, pageListType, iBr)
                End If
                For Each matchBR In matchesBR
                    matchBRColl = matchBR.Groups
                    bakloopstrChannel = pageListTypeLoop(pageListType, bakloopstrChannel, matchBR.Value,
                        rsObj, matchBRColl.Item(1).Value, iBr, attr, iBr - vstart, sql)
                Next
                backHtml &= bakloopstrChannel
            End If

        Next
        matchesBR = Nothing

        loopstrTotal2 = backHtml
    End Function
    Public Sub parseTemplateList(ByVal pageListType As String, ByVal nbsp As String)
        Dim regLabelList, attr, rsobj
        Dim ListFirstLabel, allRegStr, replaceStr As String
        Dim allMatches As MatchCollection
        Dim where, page, sql As String
        Dim size, start As Integer


        ' The open and close tags must each be followed by nbsp, the [taldebex:vbcrlf] marker and
        ' a CRLF.
        allRegStr = "\{taldebex:" & pageListType & "list(.*?)\}" & nbsp &
        "\[taldebex:vbcrlf\]" & vbCrLf & "([\s\S]*?)" & "\{/taldebex:" & pageListType & "list\}" & nbsp & "\[taldebex:vbcrlf\]" & vbCrLf

        ' Matches the [typelist:field] labels inside the block body, which both preSQL and
        ' loopstrTotal2 use.
        ListFirstLabel = "\[" & pageListType & "list:(.+?)\]" & nbsp & vbCrLf

        regLabelList = New Regex(allRegStr)

        allMatches = regLabelList.Matches(Content)


        For Each srcM As Match In allMatches
            Dim matchGroups As GroupCollection = srcM.Groups
            replaceStr = InheritNestedIF(Trim(matchGroups(1).Value))


            attr = Fun.parseAttr(replaceStr)

            If attr.ContainsKey("size") Then
                size = CInt(attr("size"))
            Else
                size = 12
            End If

            If attr.ContainsKey("page") Then
                page = attr("page")
            Else
                page = ""
            End If
            If attr.ContainsKey("start") Then
                start = CLng(attr("start"))
            Else
                start = 0
            End If


            If attr.ContainsKey("where") Then
                where = attr("where")
            Else
                where = ""
            End If

            sql = preSQL(ListFirstLabel, matchGroups(2).Value)


            ' Only a numeric page attribute triggers counting and an update of currentPage.
            If Fun.isNum(page) Then

                ReplacePage("select count(*) FROM {pre}" & pageListType & where, CInt(page), size)
            End If

            ' For example, size 10 on page 3 excludes the first 20 ids, and a where clause is
            ' repeated inside the subquery and appended again with "where" changed to "and".
            If Fun.isNum(page) And currentPage > 1 Then
                sql = "select top " & size & " " & sql &
                    " FROM {pre}" & pageListType &
                    "  where {pre}id not in(select top " & ((currentPage - 1) * size) &
                    " {pre}id from {pre}" & pageListType & where & ")" & Replace(where, "where", "and")
            Else
                ' size+start rows are fetched so that loopstrTotal2 can skip the first start-1
                ' rows and still return size rows.
                sql = "select top " & (size + start) & " " & sql &
                    " FROM {pre}" & pageListType & where
            End If


            rsobj = parseTemplateListArrOnCache(sql, "array")


            ' The rows are built first: page="sub" fills the {list:...} labels of Content while they are built.
            replaceStr = loopstrTotal2(rsobj, pageListType, ListFirstLabel, matchGroups(2).Value, size, start, page, attr, sql)
            Content = Replace(Content, srcM.Value, replaceStr)


        Next

        attr = Nothing
        rsobj = Nothing
        regLabelList = Nothing
    End Sub
    Public Function getPageLink(ByVal page As Integer, ByVal pageNum As Integer) As String
        Dim path, url As String

        path = ""
        url = ""
        Dim u As Integer = UBound(rArr)

        ' For example, with rArr = {"list","5"}, pageNum=1 and page=3 give "list/3", while
        ' pageNum=3 gives "list/5" plus "//3".
        If pageNum > u Then
            For k = 1 To pageNum - u
                url = url & "/"
            Next
            url = url & page
        Else
            ' The page number stays written into rArr after the call, so the next call sees it.
            rArr(pageNum) = page
        End If

        For i = u To 0 Step -1
            If path = "" Then
                path = rArr(i)
            Else
                path = rArr(i) & "/" & path
            End If
        Next
        If Fun.getConfig("RunMode") = "static" And runMode2 Then
            getPageLink = (path & url & Fun.getConfig("fileSuffix"))
        Else
            ' In the non-static form, the link is the same path preceded by "?".
            getPageLink = ("?" & path & url & Fun.getConfig("fileSuffix"))

        End If
    End Function
End Class
