' Expands arealist blocks in the template Content. Each block's tag attribute holds items
' separated by numbered [taldebex:N] markers. The block body is repeated once per item, with its
' [arealist:...] placeholders filled from that item's index and text. parseAreaList rewrites
' Content in place and then fills {arealist:num} from the last block processed. QuickSort is a
' separate helper that orders an array ascending in place.
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class MainClass_Template

    Public Sub parseAreaList(ByVal nbsp As String)
        Dim objRegex As Object, Matches As MatchCollection, Match As Object, Groups As GroupCollection
        Dim subMatches As MatchCollection, subMatch As Object, subGroups As GroupCollection
        Dim tNum1 As Integer, tNum_area As Integer
        Dim blockHtml As String, tagName As String, itemHtml As String, tagText As String, tagAttr As String, tagData As String
        Dim tNum2 As String, tLevel As String
        Dim items As Array, parts As Array, indexes As Array
        Dim tAttr As String, tAttr1 As Object, tEscape As String
        Dim arr1Regex As String
        Dim arr2Regex As String
        Dim ArrHead As String

        ' The opening and closing tags must each be followed by the nbsp text, a literal
        ' [taldebex:vbcrlf] and a CRLF. Group 1 is the attribute text and group 2 is the body to
        ' repeat. nbsp goes into the pattern unescaped, so it is read as regex.
        arr1Regex = "\{taldebex:arealist(.*?)\}" & nbsp _
                  & "\[taldebex:vbcrlf\]" & vbCrLf _
                  & "([\s\S]*?)\{/taldebex:arealist\}" & nbsp _
                  & "\[taldebex:vbcrlf\]" & vbCrLf

        arr2Regex = "\[arealist:(.+?)\]" & nbsp & vbCrLf

        blockHtml = ""
        tNum_area = 0

        objRegex = New Regex(arr1Regex)
        Matches = objRegex.Matches(Content)
        For Each Match In Matches
            Groups = Match.Groups
            tAttr = Groups(1).Value
            ArrHead = Groups(2).Value

            tagData = Fun.parseAttr(tAttr)("tag")
            tLevel = 0
            '用于取得arealist的层数, 第二种算法
            Do
                ' tLevel ends as the highest N for which [taldebex:1] through [taldebex:N] all
                ' occur. With markers 1 and 2 present and 3 absent it is 2; with no markers it is
                ' 0.
                tLevel = tLevel + 1
                If InStr(tagData, "[taldebex:" & tLevel & "]") = 0 Then
                    Exit Do
                End If
            Loop
            tLevel = tLevel - 1

            If tagData <> "" Then
                ' Splitting at the top-level marker gives one entry per item, and the loop below
                ' stops at the first empty entry. So a[taldebex:1]b[taldebex:1] renders items a
                ' and b, and tNum_area becomes 2.
                items = Regex.Split(tagData, "\[taldebex:" & tLevel & "\]")
                tNum_area = UBound(items)

                For tNum1 = 0 To tNum_area
                    If items(tNum1) = "" Then
                        Exit For
                    End If
                    itemHtml = ArrHead
                    objRegex = New Regex(arr2Regex)
                    subMatches = objRegex.Matches(ArrHead)
                    ' Placeholders whose tag is not i, j or name are left in the output unchanged.
                    For Each subMatch In subMatches
                        subGroups = subMatch.Groups
                        tagText = Fun.regExpReplace(subGroups(1).Value, "[\s]+", " "c)
                        ' The whitespace-collapsed text is split at its first space: the part
                        ' before it is the tag name, and the rest is the attribute string.
                        tNum2 = InStr(tagText, " ")
                        If tNum2 > 0 Then
                            tagName = Fun.GotTopic(tagText, tNum2 - 1)
                            tagAttr = Right(tagText, Len(tagText) - tNum2)
                        Else
                            tagName = tagText
                            tagAttr = ""
                        End If
                        Select Case tagName
                            Case "i"
                                itemHtml = Fun.replacestr(itemHtml, subMatch.Value, tNum1 + 1)
                            Case "j"
                                itemHtml = Fun.replacestr(itemHtml, subMatch.Value, tNum1)
                            Case "name"
                                If tagAttr = "" Then
                                    tEscape = items(tNum1)
                                Else
                                    tAttr1 = Fun.parseAttr(tagAttr)
                                    tEscape = Fun.replacestr(items(tNum1), "[空格]", " ")
                                    tEscape = Fun.replacestr(tEscape, "[等于号]", "=")
                                    tEscape = Fun.replacestr(tEscape, "[右大括号]", "}")

                                    If tAttr1.ContainsKey("tag") And tEscape <> "" Then
                                        ' tag="a-b" picks 1-based parts from the next two lower
                                        ' levels. With tLevel 3, item x[taldebex:2]y[taldebex:1]z
                                        ' and tag 2-1, level 2 gives y[taldebex:1]z and level 1
                                        ' then gives y.
                                        parts = Split(tEscape, "[taldebex:" & tLevel - 1 & "]")
                                        indexes = Split(tAttr1("tag"), "-")
                                        ' An index past the last part yields a fixed out-of-range
                                        ' text instead of a part.
                                        If indexes(0) - 1 > UBound(parts) Then
                                            tEscape = "下标越界"
                                        Else
                                            tEscape = parts(indexes(0) - 1)

                                            If UBound(indexes) > 0 Then
                                                parts = Split(tEscape, "[taldebex:" & tLevel - 2 & "]")
                                                If indexes(1) - 1 > UBound(parts) Then
                                                    tEscape = "下标越界"
                                                Else
                                                    tEscape = parts(indexes(1) - 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                    If tAttr1.ContainsKey("escape") Then
                                        tEscape = Fun.escape(Fun.replacestr(tEscape, "/", "*"))
                                    End If
                                    tAttr1 = Nothing
                                End If
                                itemHtml = Fun.replacestr(itemHtml, subMatch.Value, tEscape)

                        End Select
                    Next
                    blockHtml = blockHtml + itemHtml
                Next
            End If

            ' The whole matched block, including its closing marker and line break, is replaced by
            ' the concatenated items. blockHtml is then reset so the next block starts empty.
            Content = Fun.replacestr(Content, Match.Value, blockHtml)
            blockHtml = ""
        Next
        If tNum_area = -1 Then tNum_area = 0
        ' tNum_area is not reset for each block, so the value comes from the last block whose tag
        ' data was non-empty.
        Content = Fun.replacestr(Content, "{arealist:num}", tNum_area)
        Matches = Nothing
    End Sub


    ''' <summary>
    ''' Pairwise exchange sort: each position i is swapped with any later element smaller than it,
    ''' which leaves the array ascending. It takes O(n²) comparisons, changes the passed array in
    ''' place and returns that same array.
    ''' </summary>
    Function QuickSort(ByVal a_Data As Array) As Array
        Dim i, j As Integer
        Dim tmp As String
        For i = 0 To UBound(a_Data) - 1
            For j = i + 1 To UBound(a_Data)
                If a_Data(i) > a_Data(j) Then
                    tmp = a_Data(i)
                    a_Data(i) = a_Data(j)
                    a_Data(j) = tmp
                End If
            Next
        Next
        QuickSort = a_Data
    End Function

End Class
