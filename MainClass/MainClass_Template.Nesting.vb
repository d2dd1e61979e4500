' Rewrites template text for nested list and if/else tags by appending a computed row number after
' each tag, and collapses whitespace inside strip blocks. tablesAdd builds a comma-separated
' register of "row+name" entries, and Inheritancelist searches that register. Inheritancelist and
' InheritNestedAnce each place a marker after every tag and split on it. They then append a row
' value and a line break after every piece except the last. StrSliceE extracts tag names and
' digits for both, and parseStrip rewrites the shared Content field in place.
Imports System.Text.RegularExpressions

Partial Public Class MainClass_Template

	'*********************************************
	'过程名：Inheritancelist
	'作  用：创建Table头部及行数
	'参  数：e:内容,items:字段组,
	'*********************************************
	Public Function Inheritancelist(e As String, items As String, TopC As String, tables As String, tables2 As String) As String
		Dim r As Integer
		Dim v As Array
		Dim outStr As String
		Dim temp_items As String
		Dim g As Integer
		Dim temp_tables As String
		Dim i As Integer
		Dim k As Integer
		Dim offset, foundRow As Integer
		Dim re As Object
		Dim ttables As Array
		Dim temp_allitems As String

		' The marker goes after each closing bracket, so every piece ends with its tag and the
		' text after the last tag becomes the final piece.
		re = New Regex("(\[[\S]+?list:.+?\])")
		outStr = re.Replace(e, "$1[rendie:属性记号]")

		v = Regex.Split(outStr, "\[rendie:属性记号\]")
		outStr = ""
		For i = 0 To UBound(v)
			temp_items = v(i)
			offset = 0
			foundRow = 0
			' TopC must convert to an integer. A piece keeps TopC if it has no list tag or has the
			' tag of the current items.
			r = TopC
			temp_allitems = tables

			re = New Regex("\[[\S]+?list:")
			If re.ismatch(temp_items) Then
				If InStr(temp_items, "[" & items & "list:", CompareMethod.Binary) = 0 Then
					' The name runs from the last "[" to "list:". A "-n" suffix is the offset and
					' is also cut from the tag text.
					temp_tables = StrSliceE(temp_items, "[", "list:")

					If InStr(temp_tables, "-", CompareMethod.Binary) <> 0 Then
						offset = Split(temp_tables, "-")(1)
						temp_items = Replace(temp_items, temp_tables, Split(temp_tables, "-")(0), 1, 1)
						temp_tables = Split(temp_tables, "-")(0)
					End If

					' Entries in tables2 are removed from the register before the search, first
					' occurrence each, so they cannot match.
					If tables2 <> "" Then
						ttables = tables2.Split(","c)
						For g = 0 To UBound(ttables)
							temp_allitems = Replace(temp_allitems, ttables(g), "", 1, 1)
						Next
					End If

					' Walks down to the nearest registered row for this name and falls back to 1.
					' If TopC is below 1, the loop is skipped and foundRow stays 0.
					For k = r To 1 Step -1

						If InStr("," & temp_allitems & ",", "," & k & "+" & temp_tables & ",") > 0 Then
							foundRow = k
							Exit For
						Else
							If k = 1 Then
								foundRow = 1
							End If
						End If
					Next
					' Example: tables "3+a,7+a", TopC 10 and tag "[a-2list:" give foundRow = 7 and r =
					' 5.
					r = foundRow - offset
				End If

			End If
			If i = UBound(v) Then
				outStr = outStr & temp_items
			Else
				outStr = outStr & temp_items & r & vbCrLf
			End If
		Next
		Inheritancelist = outStr

	End Function
	'*********************************************
	'过程名：InheritNestedAnce
	'作  用：计算if{else}判断嵌套中,动态行数
	'参  数：e:内容 , topc: 开始行号,
	'*********************************************
	Public Function InheritNestedAnce(e As String, TopC As String, lable1 As String, lable2 As String) As String
		Dim aa As Array
		Dim outStr As String
		Dim i As Integer
		Dim digits As String
		Dim re As Object
		' Each delimiter gets a single backslash, so this suits single-character delimiters such
		' as braces.
		re = New Regex("((\" & lable1 & "[\d]*else\" & lable2 & ")|(\" & lable1 & "[\d]*elseif))")

		If re.ismatch(e) Then
			e = re.Replace(e, "$1[rendie:属性记号]")

			aa = Regex.Split(e, "\[rendie:属性记号\]")
			outStr = ""
			For i = 0 To UBound(aa)
				re = New Regex("\" & lable1 & "[\d]*else\" & lable2 & "")
				If re.ismatch(aa(i)) Then
					' With braces and TopC 5, "a{2else}b" splits into "a{2else}" and "b". The 2 is
					' dropped, giving "a{else}5", a line break, then "b".
					If InStr(aa(i), "{else}") = 0 Then
						digits = StrSliceE(aa(i), lable1, "else" & lable2)
						aa(i) = Replace(aa(i), lable1 & digits & "else" & lable2, lable1 & "else" & lable2, 1, 1)
					End If
				End If

				re = New Regex("\" & lable1 & "[\d]*elseif")
				If re.ismatch(aa(i)) Then
					If InStr(aa(i), "{elseif") = 0 Then
						digits = StrSliceE(aa(i), lable1, "elseif")
						aa(i) = Replace(aa(i), lable1 & digits & "elseif", lable1 & "elseif", 1, 1)
					End If
				End If
				If i = UBound(aa) Then
					outStr = outStr & aa(i)
				Else
					outStr = outStr & aa(i) & TopC & vbCrLf
				End If
			Next
		Else
			' With no else or elseif tag, the text is returned without TopC.
			outStr = e
		End If
		InheritNestedAnce = outStr
	End Function
	'*********************************************
	'过程名：RemoveDuplicate
	'作  用：去除重复
	'参  数：fieldAttr:字段组
	'*********************************************
	Public Function RemoveDuplicate(fieldAttr As String) As String
		Dim values As Array
		Dim result As String = ""
		Dim i As Integer
		' Keeps the first occurrence of each non-empty entry, in order; "a,,b,a" gives "a,b".
		values = fieldAttr.Split(","c)
		For i = 0 To UBound(values)
			If values(i) <> "" Then
				If InStr("," & result & ",", "," & values(i) & ",") <> 0 Then
					result = result
				ElseIf Len(result) = 0 Then
					result = values(i)
				Else
					result = result & "," & values(i)
				End If
			End If
		Next
		RemoveDuplicate = result
	End Function
	'*********************************************
	'过程名：tablesAdd
	'作  用：计算list嵌套动态行叠加
	'参  数：tables:叠加行数,items:对象List序号,c:行号
	'*********************************************
	Public Function tablesAdd(tables As String, items As String, c As String) As String
		' "" with c 3 and items a gives "3+a", and a later c 7 gives "3+a,7+a".
		If tables = "" Then
			tables = c & "+" & items
		Else
			tables = tables & "," & c & "+" & items
		End If
		tablesAdd = tables
	End Function

	''' <summary>
	''' Takes the text between the last startMark and the next endMark. It is empty when endMark is
	''' absent.
	''' </summary>
	Public Function StrSliceE(e As String, startMark As String, endMark As String) As String
		Dim tempstr As String
		Dim ml As Integer
		Dim str_B As Integer = InStrRev(e, startMark) + Len(startMark)
		tempstr = Mid(e, str_B)
		ml = InStr(tempstr, endMark) - 1
		If ml < 0 Then ml = 0

		StrSliceE = Mid(tempstr, 1, ml)
	End Function

	Public Sub parseStrip()
		Dim allStripts() As String
		Dim groupz As GroupCollection
		Dim i As Integer = 0
		Dim matches As MatchCollection
		Dim regex1, regex2 As Object
		Dim stripContent As String
		Dim match, outerMatch As Match

		If Not Fun.isExistStr(Content, "{/rendie:strip}") Then
			Exit Sub
		End If

		' These blocks become placeholders numbered from 1, so the stripping below leaves them
		' intact.
		regex1 = New Regex("(<script.*?>[\S\s]*?<\/script>)|(<!--\[if .*?\]>[\S\s]*?<!\[endif\]-->)|(<textarea.*?>[\S\s]*?<\/textarea>)")
		matches = regex1.Matches(Content)

		ReDim allStripts(matches.Count)

		For Each match In matches
			i = i + 1
			allStripts(i) = match.Value
			Content = Replace(Content, match.Value, "<[script." & i & "]>")
		Next

		regex1 = New Regex("{rendie:strip}([\s\S]*?){/rendie:strip}")

		' Removes line breaks with the tabs and spaces around them, plus HTML comments. The strip
		' tags themselves are dropped.
		regex2 = New Regex("[\t ]*[\r\n]+[\t ]*|<!--[\s\S]*?-->")

		matches = regex1.Matches(Content)
		For Each outerMatch In matches
			groupz = outerMatch.Groups
			stripContent = Trim(groupz(1).Value)
			Content = Replace(Content, outerMatch.Value, regex2.Replace(stripContent, ""))
		Next

		regex2 = Nothing
		regex1 = Nothing

		' Restores the saved blocks; slot 0 is never filled.
		If i > -1 Then
			For i = i To 0 Step -1
				Content = Replace(Content, "<[script." & i & "]>", allStripts(i))
			Next
		End If
	End Sub
End Class
