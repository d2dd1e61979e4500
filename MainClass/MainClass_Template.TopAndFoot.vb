' Expands template text held in Content: it inlines {rendie:load ...} includes, builds a
' comma-separated field list marked with {pre} from list-label fields, and fills pagination tags
' for articles split into sub-pages. parseTopAndFoot rewrites Content in place and calls itself on
' its own output. preSQL returns the field list and also keeps it in pre_fields. parseSubpage
' reads the requested page from rArr(3), sets allPages, then replaces the page tags in Content.
Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Partial Public Class MainClass_Template

    ''' <summary>
    ''' Holds the last field list built by preSQL.
    ''' </summary>
    Dim pre_fields As String

    ''' <summary>
    ''' Page count set by parseSubpage, used for the last and next links.
    ''' </summary>
    Public allPages As Integer

    Public Function getCacheFile(ByVal flag As String) As String
        getCacheFile = "/" & Fun.getConfig("sitePath") & Fun.getconfig("CDIRNAME") & "/" & flag
    End Function


    '模板解析
    Public Sub parseTopAndFoot(Optional ByVal depth As Integer = 0)
        Dim tempPath As String
        ' runMode2 True picks the "config/模板/" folder under the default template, otherwise the
        ' folder set by templateFileFolder.
        tempPath = "/" & Fun.getConfig("sitePath") & "template/" & Fun.getConfig("defaultTemplate") & "/"
        '先判断是后台调用还是前台调用
        If runMode2 = True Then tempPath = tempPath & "config/模板/" Else tempPath = tempPath & Fun.getConfig("templateFileFolder") & "/"

        If Fun.isExistStr(Content, "{rendie:load ") Then
            Dim regEx As Regex, Match As Match, Matches As MatchCollection
            regEx = New Regex("{rendie:load([\s\S]+?)}")
            Matches = regEx.Matches(Content)
            For Each Match In Matches
                Dim groups As GroupCollection  '声明变量 
                groups = Match.Groups '创建分组 
                Dim tfile As String  '声明变量 
                ' The tag text after "load", trimmed, is a file name relative to tempPath.
                tfile = Trim(groups(1).Value) '获取第一个分组之值 
                If Fun.isExistFile(tempPath & tfile) Then
                    ' Replace swaps every copy of the tag at once, so a later duplicate match
                    ' finds nothing left to replace.
                    Content = Replace(Content, Match.ToString(), loadFileOnCache("", tempPath & tfile))
                Else
                    ' A missing file leaves a visible message with the full path in the output
                    ' instead of failing.
                    Content = Replace(Content, Match.ToString(), "模板不存在：" & tempPath & tfile)
                End If
            Next

            ' Loaded templates can contain their own load tags, so the scan repeats while a tag
            ' was replaced, down to 10 levels: a tag without "}" or a template that loads itself
            ' stays as text instead of repeating forever.
            If Matches.Count > 0 And depth < 10 Then parseTopAndFoot(depth + 1)
        End If
    End Sub


    Public Function preSQL(ByVal labelRuleField As String, ByVal loopstrChannel As String) As String
        Dim allRuleFields As String = ""
        Dim rule_fields As String
        ' labelRuleField is a pattern whose group 1 captures one field; only the text before the
        ' first space is kept, so "title len=20" and "id" give ",title,id".
        Dim reg As New Regex(labelRuleField)
        Dim mc As MatchCollection = reg.Matches(loopstrChannel)
        For Each m As Object In mc
            Dim gc As GroupCollection = m.Groups
            allRuleFields = allRuleFields & "," & Split(gc(1).Value, " ")(0)
        Next
        ' With any dot present, {pre} goes after each dot; otherwise, when there is no "(", it
        ' goes after each comma, so ",title,id" becomes ",{pre}title,{pre}id". With "(" and no
        ' dot, nothing is prefixed.
        If InStr(allRuleFields, ".") <> 0 Then
            allRuleFields = Fun.replacestr(allRuleFields, ".", ".{pre}")
        ElseIf InStr(allRuleFields, "(") = 0 Then
            allRuleFields = Fun.replacestr(allRuleFields, ",", ",{pre}")
        End If
        ' The extra commas end every name with "," for the exact-name checks below, giving
        ' ",,{pre}title,{pre}id,".
        rule_fields = "," & allRuleFields & ","


        ' i and n are dropped. Derived names become the column they come from: bindname, typelink
        ' and typename become type; link, isid, textlink, elink and isExistFile become id. The
        ' resulting repeats are removed by RemoveDuplicate.
        If InStr(rule_fields & ",", "{pre}i,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}i,", "")
        If InStr(rule_fields & ",", "{pre}n,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}n,", "")
        If InStr(rule_fields, "{pre}bindname,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}bindname,", "{pre}type,")
        If InStr(rule_fields, "{pre}link,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}link,", "{pre}id,")
        If InStr(rule_fields, "{pre}isid,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}isid,", "{pre}id,")
        If InStr(rule_fields, "{pre}textlink,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}textlink,", "{pre}id,")
        If InStr(rule_fields, "{pre}typelink,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}typelink,", "{pre}type,")
        If InStr(rule_fields, "{pre}typename,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}typename,", "{pre}type,")
        If InStr(rule_fields, "{pre}elink,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}elink,", "{pre}id,")
        If InStr(rule_fields, "{pre}isExistFile,") <> 0 Then rule_fields = Fun.replacestr(rule_fields, "{pre}isExistFile,", "{pre}id,")
        ' No fields at all selects every column.
        If rule_fields = ",," Then rule_fields = "*"
        rule_fields = RemoveDuplicate(rule_fields)
        pre_fields = rule_fields
        preSQL = rule_fields
    End Function


    Public Sub parseSubpage(ByVal rsObj As Object, ByVal pageListType As String, ByVal j As Integer)
        Dim page, rd, pattern, fen, sTemp, tempstr, subm As String
        tempstr = ""
        subm = ",,"
        ' t_rec holds sub-page count, subtitle and body. Pages are split by "#p#", and "#e#"
        ' splits a page's subtitle from its body.
        Dim t_rec As Array = subm.Split(",") '分页数-1, 标题, 内容

        Dim subPages As Array

        pattern = "\{list:pagenumber([\s\S]*?)\}([\s\S]*?){/list:pagenumber}"
        ' A non-numeric rArr(3) means page 1.
        If (Not Fun.isNum(rArr(3))) Then page = 1 Else page = rArr(3)
        Select Case pageListType
            Case "news"
                ' Only "news" supplies text; other types leave tempstr empty.
                tempstr = ArrayOrObject(rsObj, j, "des")
        End Select


        subPages = Split(tempstr, "#p#")
        ' UBound is one less than the page count: "a#p#b#p#c" gives 2, and 3 after the +1 below.
        t_rec(0) = UBound(subPages)

        rd = page - 1

        If rd > -1 And t_rec(0) >= rd Then
            ' A page without "#e#" gets an empty subtitle and its whole text as body.
            If Not Fun.isExistStr(subPages(rd), "#e#") Then subPages(rd) = "#e#" & subPages(rd)
            Dim subPage() As String = Split(subPages(rd), "#e#")
            t_rec(1) = subPage(0)
            t_rec(2) = subPage(1)
        End If

        t_rec(0) = t_rec(0) + 1

        ' The clamp comes after the text was chosen, so a page past the end shows the last page
        ' number with empty subtitle and body.
        If CLng(page) > CLng(t_rec(0)) Then page = t_rec(0)


        fen = t_rec(0)
        allPages = IIf(CDbl(fen) = 0, 1, fen)

        If InStr(Content, "{/list:pagenumber}") > 0 Then
            Dim regEx As Regex, Match As Object, Matches As MatchCollection, groups As GroupCollection, len_str As String
            regEx = New Regex(pattern)
            Matches = regEx.Matches(Content)
            For Each Match In Matches
                groups = Match.Groups '创建分组 
                ' The tag's len attribute sets how many page numbers appear, default 10; the inner
                ' text is the template for each number.
                len_str = Fun.parseAttr(groups(1).Value)("len") '获取第一个分组之值，如果是match对象，就是创建的局部的几组，references是调用match的分组
                sTemp = groups(2).Value
                If Fun.isNul(len_str) Then len_str = 10 Else len_str = CLng(len_str)
                sTemp = makePagenumberLoop(page, len_str, allPages, sTemp, 3)
                Content = Replace(Content, Match.Value, sTemp)
            Next
        End If
        Content = Replace(Content, "{list:subname}", t_rec(1))
        Content = Replace(Content, "{list:subdes}", t_rec(2))
        Content = Replace(Content, "{list:page}", page)
        Content = Replace(Content, "{list:pagecount}", allPages)
        Content = Replace(Content, "{list:firstlink}", getPageLink(1, 3))
        ' Back and next stay within 1 and allPages: page 1 of 3 gives back 1 and next 2.
        Content = Replace(Content, "{list:backlink}", getPageLink(IIf((CDbl(page) > 1), CDbl(page) - 1, 1), 3))
        Content = Replace(Content, "{list:nextlink}", getPageLink(IIf((CDbl(page) < allPages), CDbl(page) + 1, allPages), 3))
        Content = Replace(Content, "{list:lastlink}", getPageLink(allPages, 3))
    End Sub


End Class
