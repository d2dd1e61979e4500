Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class MainClass_Template

    Public Sub parseAreaList(ByVal nbsp As String)
        Dim objRegex As Object, Matches As MatchCollection, Match As Object, Groups As GroupCollection
        Dim subMatches As MatchCollection, subMatch As Object, subGroups As GroupCollection
        Dim tNum1 As Integer, tNum_area As Integer
        Dim tStr As String, tStr1 As String, tStr2 As String, tStr3 As String, tStr4 As String, tStr5 As String
        Dim tNum2 As String, tLevel As String
        Dim tArr As Array, tArr1 As Array, tArr2 As Array
        Dim tAttr As String, tAttr1 As Object, tEscape As String
        Dim arr1Regex As String
        Dim arr2Regex As String
        Dim ArrHead As String

        ' Both the opening and closing tags must be followed by nbsp, a vbcrlf marker and CRLF.
        ' The body is matched non-greedily, so each block expands on its own.
        arr1Regex = "\{taldebex:arealist(.*?)\}" & nbsp _
                  & "\[taldebex:vbcrlf\]" & vbCrLf _
                  & "([\s\S]*?)\{/taldebex:arealist\}" & nbsp _
                  & "\[taldebex:vbcrlf\]" & vbCrLf

        arr2Regex = "\[arealist:(.+?)\]" & nbsp & vbCrLf

        tStr = ""
        tNum_area = 0

        objRegex = New Regex(arr1Regex)
        Matches = objRegex.Matches(Content)
        For Each Match In Matches
            Groups = Match.Groups
            tAttr = Groups(1).Value
            ArrHead = Groups(2).Value

            tStr5 = Fun.parseAttr(tAttr)("tag")
            tLevel = 0
            '用于取得arealist的层数, 第二种算法
            Do
                tLevel = tLevel + 1
                If InStr(tStr5, "[taldebex:" & tLevel & "]") = 0 Then
                    Exit Do
                End If
            Loop
            tLevel = tLevel - 1

            If tStr5 <> "" Then
                tArr = Regex.Split(tStr5, "\[taldebex:" & tLevel & "\]")
                ' Holds the last index, not the count. The page's {arealist:num} gets the value
                ' from the last block with a non-empty tag.
                tNum_area = UBound(tArr)

                For tNum1 = 0 To tNum_area
                    ' The first empty item ends this block, so a trailing marker adds no item.
                    If tArr(tNum1) = "" Then
                        Exit For
                    End If
                    tStr2 = ArrHead
                    objRegex = New Regex(arr2Regex)
                    subMatches = objRegex.Matches(ArrHead)
                    For Each subMatch In subMatches
                        subGroups = subMatch.Groups
                        ' Whitespace is collapsed so that the first word names the placeholder
                        ' kind and the rest is its attribute text.
                        tStr3 = Fun.regExpReplace(subGroups(1).Value, "[\s]+", " "c)
                        tNum2 = InStr(tStr3, " ")
                        If tNum2 > 0 Then
                            tStr1 = Fun.GotTopic(tStr3, tNum2 - 1)
                            tStr4 = Right(tStr3, Len(tStr3) - tNum2)
                        Else
                            tStr1 = tStr3
                            tStr4 = ""
                        End If
                        Select Case tStr1
                            ' i is 1-based and j is 0-based. The third item gives i=3 and j=2.
                            Case "i"
                                tStr2 = Fun.replacestr(tStr2, subMatch.Value, tNum1 + 1)
                            Case "j"
                                tStr2 = Fun.replacestr(tStr2, subMatch.Value, tNum1)
                            Case "name"
                                If tStr4 = "" Then
                                    tEscape = tArr(tNum1)
                                Else
                                    tAttr1 = Fun.parseAttr(tStr4)
                                    tEscape = Fun.replacestr(tArr(tNum1), "[空格]", " ")
                                    tEscape = Fun.replacestr(tEscape, "[等于号]", "=")
                                    tEscape = Fun.replacestr(tEscape, "[右大括号]", "}")

                                    ' tag "2-3" picks the 2nd part split at level-1, then the 3rd
                                    ' part of that split at level-2. Both indexes are 1-based.
                                    ' Past the end, the fixed marker text is written instead.
                                    If tAttr1.ContainsKey("tag") And tEscape <> "" Then
                                        tArr1 = Split(tEscape, "[taldebex:" & tLevel - 1 & "]")
                                        tArr2 = Split(tAttr1("tag"), "-")
                                        If tArr2(0) - 1 > UBound(tArr1) Then
                                            tEscape = "下标越界"
                                        Else
                                            tEscape = tArr1(tArr2(0) - 1)

                                            If UBound(tArr2) > 0 Then
                                                tArr1 = Split(tEscape, "[taldebex:" & tLevel - 2 & "]")
                                                If tArr2(1) - 1 > UBound(tArr1) Then
                                                    tEscape = "下标越界"
                                                Else
                                                    tEscape = tArr1(tArr2(1) - 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                    If tAttr1.ContainsKey("escape") Then
                                        ' Slashes become "*" before escaping.
                                        tEscape = Fun.escape(Fun.replacestr(tEscape, "/", "*"))
                                    End If
                                    tAttr1 = Nothing
                                End If
                                tStr2 = Fun.replacestr(tStr2, subMatch.Value, tEscape)

                        End Select
                    Next
                    tStr = tStr + tStr2
                Next
            End If

            ' The whole block, including its trailing nbsp and line break, is replaced by the
            ' expanded items.
            Content = Fun.replacestr(Content, Match.Value, tStr)
            tStr = ""
        Next
        If tNum_area = -1 Then tNum_area = 0
        Content = Fun.replacestr(Content, "{arealist:num}", tNum_area)
        Matches = Nothing
    End Sub


    ''' <summary>
    ''' Exchange sort done in place, O(n²). The returned array is the same one that was passed in.
    ''' Example: [3,1,2] becomes [1,3,2], then [1,2,3].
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
