' Expands template markup held in the shared content string: list blocks opened by
' "{taldebex:…list…}" and closed by "{/taldebex:…list}", and conditional blocks "{if:" … "{end
' if}" whose tags may carry a digit prefix. parseList cuts content after every such tag and writes
' a nesting number after each tag. It records list and if entries through tablesAdd, rebuilds
' content, then sends each sorted entry to parseAreaList, parseandIf or parseTemplateList.
' InheritNestedIF applies the same numbering to parenthesised if tags in a given string. A query
' helper that may use the cache and a page-number loop builder complete the file.
Imports System.Text.RegularExpressions
Imports compf_mainClass
Partial Public Class MainClass_Template

    Dim ads As String
    Dim EndDate As Integer

    Public Sub parseList()

        ' ads is appended only when EndDate lies outside 0 to 90 and rArr(0) is not "Modified";
        ' with EndDate 45 nothing is added.
        If (0 > EndDate Or 90 < EndDate) AndAlso rArr(0) <> "Modified" Then
            content = content & ads
        End If


        Dim tablelist As String = ""
        Dim iftables As String = ""
        Dim iftable As String = ""
        Dim nestedIf As String = ""


        Dim EndInttmp As String
        Dim rg As Object
        ' new regex object
        Dim listarr() As String
        ' Matches the four tag kinds that open or close a block; digits before "if:" or "end if"
        ' are added to the nesting depth further down.
        rg = New Regex("((\{taldebex:[\S]*?list.*?\})|(\{\/taldebex:[\S]*?list})|(\{[\d]*if:)|" & _
            "(\{[\d]*end\s+if\}))")

        If rg.ismatch(content) Then
            ' Each tag is followed by the marker and a newline, so after the split every segment
            ' but the last ends with exactly one tag.
            content = rg.Replace(content, "$1[taldebex:vbcrlf]" & vbNewLine)
            listarr = Regex.Split(content, "\[taldebex:vbcrlf\]")
            content = ""

            Dim n As Integer = 0
            Dim isEndTag As Boolean = False
            Dim isStartTag As Boolean = False


            ' Keeps each segment to the first tag kind that matches, checked in the order list
            ' start, if start, list end, end if.
            Dim NotTagContent As Boolean = True

            For i As Integer = 0 To UBound(listarr)
                Dim newLine As String = listarr(i)
                ' Holds the digit prefix as text; it is "0" when there is none, so CDbl(tmpif)
                ' adds nothing.
                Dim tmpif As String = 0

                '<taldebex: list start
                rg = New Regex("\{taldebex:[\S]+?list.*?\}")
                If rg.ismatch(newLine) Then
                    isStartTag = True
                    NotTagContent = False

                    Dim isclass As String = False

                    ' The list name stays in iftable for later segments until another start tag
                    ' replaces it, and it is passed to Inheritancelist.
                    iftable = StrSliceE(newLine, "{taldebex:", "list")


                    ' Recorded with the depth the block will have once its start tag is counted.
                    tablelist = tablesAdd(tablelist, iftable, CStr(n + 1))


                End If

                If NotTagContent = True Then
                    '{if: start onwards
                    rg = New Regex("(\{[\d]*if:)")
                    If rg.isMatch(newLine) Then
                        isStartTag = True
                        NotTagContent = False

                        If InStr(newLine, "{if:") = 0 Then
                            tmpif = StrSliceE(newLine, "{", "if:")
                            newLine = Replace(newLine, "{" & tmpif & "if:", "{if:", 1, 1)
                        End If

                        iftable = "if"


                        ' For example, "{2if:" at depth 0 is recorded with 3.
                        tablelist = tablesAdd(tablelist, iftable, CStr(n + 1 + CDbl(tmpif)))
                    End If
                End If


                '</taldebex:list
                If NotTagContent = True Then
                    rg = New Regex("(\{\/taldebex:[\S]+?list})")
                    If rg.ismatch(newLine) Then
                        isEndTag = True
                        NotTagContent = False

                        EndInttmp = StrSliceE(newLine, "{/taldebex:", "list}")


                        ' End tags go into iftables with the current depth; that list reaches
                        ' Inheritancelist as nestedIf.
                        iftables = tablesAdd(iftables, EndInttmp, n)


                    End If
                End If

                If NotTagContent = True Then
                    rg = New Regex("(\{[\d]*end\s+if\})")
                    If rg.ismatch(newLine) Then
                        isEndTag = True
                        NotTagContent = False

                        ' The end-if prefix is not recorded anywhere; it only sets how far n drops
                        ' after the segment is written.
                        If InStr(newLine, "{end if}") = 0 Then
                            tmpif = StrSliceE(newLine, "{", "end if}")
                            newLine = Replace(newLine, "{" & tmpif & "end if}", "{end if}", 1, 1)
                        End If
                    End If
                End If

                ' Receives the depth before this segment's own start tag raises it.
                newLine = InheritNestedAnce(newLine, n, "{", "}")

                newLine = Inheritancelist(newLine, iftable, n, tablelist, nestedIf)


                If isStartTag = True Then
                    ' A start tag raises the depth before its segment is written, and an end tag
                    ' lowers it only after. So both tags of a pair carry the same number. For
                    ' example, from depth 0, "{taldebex:xlist}" and its "{/taldebex:xlist}" are
                    ' both written with 1, and a "{2if:" at depth 0 is written with 3.
                    n = n + 1 + CDbl(tmpif)
                    isStartTag = False
                End If


                ' The last segment has no tag after it, so it gets no number and no marker.
                If i <> UBound(listarr) Then
                    content = content & newLine & n & "[taldebex:vbcrlf]"
                Else
                    content = content & newLine
                End If


                If isEndTag = True Then
                    n = n - 1 - CDbl(tmpif)
                    isEndTag = False
                End If
                NotTagContent = True


                ' nestedIf trails iftables by one segment, so an end tag recorded here reaches
                ' Inheritancelist only from the next segment on.
                nestedIf = iftables

                tmpif = 0
            Next


            ' conbine tablelist string ..etc
            tablelist = RemoveDuplicate(tablelist)

            Dim tablelist_arr() As String

            tablelist_arr = tablelist.Split(",")
            ' sort here
            tablelist_arr = QuickSort(tablelist_arr)
            '-----forloop with class sorting
            For i As Integer = 0 To UBound(tablelist_arr)
                Dim curr_element As String = tablelist_arr(i)
                Dim arr_of_curr_element() As String
                ' The part after "+" picks the handler and the part before it is passed on.
                arr_of_curr_element = curr_element.Split("+")
                Dim listName As String = arr_of_curr_element(1)

                Select Case listName
                Case "area"


                    Call parseAreaList(arr_of_curr_element(0))
                Case "if"
                    ' Only the "if" handler's return value replaces content here.
                    content = parseandIf(arr_of_curr_element(0), content, "{", "}")
                Case Else
                    'when not fit any condition -> will reach here for sure
                    parseTemplateList(arr_of_curr_element(1), arr_of_curr_element(0))
                End Select

            Next

        End If

    End Sub

    ''' <summary>
    ''' Numbers parenthesised "(if:" and "(end if)" tags in e the same way parseList numbers brace
    ''' tags, then runs parseandIf once per recorded entry and returns the rebuilt string.
    ''' </summary>
    Public Function InheritNestedIF(ByVal e As String) As String

        Dim isStartTag As Boolean
        Dim isEndTag As Boolean


        ' A string without a literal "(if:" is returned unchanged.
        If InStr(e, "(if:") = 0 Then
            InheritNestedIF = e
            Exit Function
        End If

        isStartTag = False
        isEndTag = False

        Dim r As String = ""
        Dim iftables As String = ""
        Dim iftable As String
        Dim EndInttmp As String = ""

        Dim n As Integer = 0
        Dim rg As Regex
        rg = New Regex("((\([\d]*if:)|(\([\d]*end\s+if\)))")
        e = rg.Replace(e, "$1[taldebex:vbcrlf]" & vbNewLine)

        Dim listarr As Array

        listarr = Regex.Split(e, "\[taldebex:vbcrlf\]")


        For i As Integer = 0 To UBound(listarr)
            rg = New Regex("(\([\d]*if:)")
            If rg.IsMatch(listarr(i)) = True Then
                isStartTag = True
                If InStr(listarr(i), "(if:") = 0 Then
                    iftable = StrSliceE(listarr(i), "(", "if:")
                    ' The depth after this tag, without its prefix, is saved so it can be restored
                    ' after this segment is written.
                    EndInttmp = n + 1
                    ' A prefixed start lifts n only for this segment: at n 0, "(2if:" records 3
                    ' and is written with 3, then n is reset to 1.
                    n = n + iftable
                    listarr(i) = Replace(listarr(i), "(" & iftable & "if:", "(if:", 1, 1)

                End If
                ' Recorded with n+1, matching the number written after this tag.
                iftables = tablesAdd(iftables, "if", n + 1)

            End If

            rg = New Regex("\([\d]*end\s+if\)")
            If rg.IsMatch(listarr(i)) = True Then
                isEndTag = True

                If InStr(listarr(i), "(end if)") = 0 Then
                    iftable = StrSliceE(listarr(i), "(", "end if)")
                    ' A prefixed end is written with n plus its prefix, then n is reset to its
                    ' previous value before the usual decrement.
                    EndInttmp = n
                    n = n + iftable
                    listarr(i) = Replace(listarr(i), "(" & iftable & "end if)", "(end if)", 1, 1)

                End If

            End If

            listarr(i) = InheritNestedAnce(listarr(i), n, "(", ")")

            If isStartTag = True Then
                n = n + 1
                isStartTag = False
            End If


            If i = UBound(listarr) Then
                r = r & listarr(i)
            Else
                r = r & listarr(i) & n & "[taldebex:vbcrlf]"
            End If
            ' EndInttmp is "" unless this segment held a prefixed tag, so unprefixed tags leave n
            ' alone here.
            If EndInttmp <> "" Then

                n = EndInttmp
                EndInttmp = ""
            End If

            If isEndTag = True Then
                n = n - 1
                isEndTag = False
            End If

        Next

        iftables = RemoveDuplicate(iftables)


        Dim tmparr As Array
        tmparr = iftables.Split(",")

        ' Unlike parseList, entries are not sorted before parseandIf runs.
        For i As Integer = 0 To UBound(tmparr)
            Dim taa As Array
            taa = tmparr(i).Split("+")


            r = parseandIf(taa(0), r, "(", ")")


        Next

        InheritNestedIF = r

    End Function

    ''' <summary>
    ''' With cacheStart 1, "array" results come from the cache when chkCache finds them and are
    ''' stored after a fresh query otherwise. Other types always query conn.db and only write the
    ''' cache when no entry exists.
    ''' </summary>
    Public Function parseTemplateListArrOnCache(ByVal sql As String, ByVal sqltype As String) As Object

        Dim r As Object
        If sqltype = "array" Then
            If Me.cacheStart = 1 Then
                If cache.chkCache(sql) Then
                    r = cache.getCache(sql)
                Else
                    r = conn.db(sql, sqltype)
                    cache.setCache(sql, r)
                End If

            Else

                r = conn.db(sql, sqltype)
            End If
            parseTemplateListArrOnCache = r
        Else

            If Me.cacheStart = 1 Then
                If cache.chkCache(sql) Then
                    r = conn.db(sql, sqltype)
                Else
                    r = conn.db(sql, sqltype)
                    cache.setCache(sql, r)
                End If

            Else

                r = conn.db(sql, sqltype)
            End If

            parseTemplateListArrOnCache = r
        End If

    End Function

    'Inherit Function
    '----------------------------


    Public Function makePagenumberLoop(ByVal curPage As Integer, _
        ByVal pageline As Integer, ByVal maxpage As Integer, _
        ByVal loopstr As String, ByVal vpage As String) As String

        Dim r As String = ""
        Dim startC As String
        Dim endC As String
        Dim halfC As Integer
        ' For pageline 10, halfC is 5; for 5, CLng rounds 2.5 to 2 under round-half-to-even, so
        ' halfC is 1.
        If pageline Mod 2 = 0 Then
            halfC = pageline / 2
        Else
            halfC = CLng(pageline / 2) - 1
        End If


        ' curPage is forced into 1 to maxpage before the window is placed.
        If curPage < 1 Then
            curPage = 1
        ElseIf curPage > maxpage Then
            curPage = maxpage
        End If


        If pageline > maxpage Then pageline = maxpage

        ' With pageline 10 and maxpage 50, curPage 20 shows 15 to 24, curPage 3 shows 1 to 10, and
        ' curPage 48 shows 41 to 50, so the window always spans pageline pages.
        If curPage - halfC < 1 Then
            startC = 1
            endC = pageline
        ElseIf curPage - halfC + pageline > maxpage Then
            startC = maxpage - pageline + 1
            endC = maxpage
        Else

            startC = curPage - halfC
            endC = curPage - halfC + pageline - 1

        End If

        For num As Integer = startC To endC
            ' Each page number in the window gets its own copy of loopstr with the link and number
            ' placeholders filled in, and the copies are joined in order.
            Dim tstr As String = Replace(loopstr, "[pagenumber:link]", getPageLink(num, CInt(vpage)))
            tstr = Replace(tstr, "[pagenumber:page]", num)

            r = r & tstr

        Next

        makePagenumberLoop = r

    End Function

End Class
