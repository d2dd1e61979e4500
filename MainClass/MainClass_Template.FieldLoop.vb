' Renders one field placeholder inside a list template. pageListTypeLoop cleans the field
' attribute, reads the value from the record source, and applies any optional len, style, code,
' tag or formatnumber transforms. It then passes the value to preLoop. preLoop resolves a
' table-qualified name such as "t.title" against the SQL and dispatches to the per-type replacer.
' getPICLink picks one piece out of a three-level delimited string, StrSliceE2 slices a table name
' out of the SQL, and getLink builds URLs from configuration.
Imports System.Configuration.ConfigurationManager
Imports System.Web
Imports System.Web.HttpContext
Imports System.Math

Partial Public Class MainClass_Template

	Public Function pageListTypeLoop(ByVal pageListType As String, ByVal str As String, ByVal fieldVal As String, ByVal rsObj As Object, ByVal fieldAttr As String, ByVal i As Integer, ByVal attr As Object, ByVal n As Integer, ByVal sql As String) As String
		Dim spacePos As String, newvalue As String, attr2 As Object
		Dim attrName As String : attrName = fieldAttr

		' Whitespace runs collapse to one space so the first space separates the field name from
		' its attributes, while attrName keeps the original text for attribute parsing.
		fieldAttr = Fun.trimOuter(Fun.regExpReplace(fieldAttr, "[\s]+", " "c))

		spacePos = InStr(fieldAttr, " ")
		If spacePos > 0 Then
			fieldAttr = Left(fieldAttr, spacePos - 1)
			newvalue = ArrayOrObject(rsObj, i, fieldAttr)

			attr2 = Fun.parseAttr(attrName)
			If attr2.ContainsKey("len") Then
				newvalue = Fun.parseAttrLen(newvalue, attr2("len"))
			End If
			If attr2.ContainsKey("style") Then
				newvalue = Fun.ReplaceTime(newvalue, attr2("style"))
			End If
			If attr2.ContainsKey("code") Then
				newvalue = Fun.codeHtml(newvalue, attr2("code"))
			End If
			If attr2.ContainsKey("tag") Then
				newvalue = getPICLink(newvalue, attr2("tag"))
			End If
			If attr2.ContainsKey("formatnumber") Then
				' Non-numeric values become 0 so the CDbl calls below cannot fail on text.
				If not(Fun.isNum(newvalue)) then newvalue = 0
				' FormatNumber is called with the leading-digit option off, so values in [0,1)
				' lose their zero; 0.5 with 2 decimals gives ".50", and the prefix restores
				' "0.50".
				if CDbl(newvalue)<1 and CDbl(newvalue)>=0 then
					newvalue="0" & FormatNumber(newvalue,attr2("formatnumber"),,,0)
				else
					newvalue=FormatNumber(newvalue,attr2("formatnumber"),,,0)
				end if
			End If
			attr2 = Nothing
		Else
			Select Case fieldAttr
				Case "i"
					' The counters render one-based, so i=0 shows "1", and they return directly
					' without going through preLoop.
					Return Replace(str, fieldVal, i + 1)
				Case "n"
					Return Replace(str, fieldVal, n + 1)
				Case Else
					newvalue = ArrayOrObject(rsObj, i, fieldAttr)
			End Select
		End If
		Return preLoop(pageListType, str, fieldVal, newvalue, attr, fieldAttr, sql)
	End Function

	Public Function getPICLink(ByVal fieldAttr As String, ByVal attr As Object) As String
		Dim f()

		If Fun.isNul(attr) Then
			getPICLink = ""
			Exit Function
		End If
		' attr is read as three one-based indexes "a-b-c" that select through the [taldebex:3],
		' then [taldebex:2], then [taldebex:1] splits; "2-1-1" takes the first inner piece of the
		' first part of the second outer segment.
		f = Split(attr, "-")
		if ubound(f)=2  then
			Dim f0, f1, f2
			f0=split(fieldAttr,"[taldebex:3]")
			' The test admits indexes up to the number of pieces, since ubound+1 is the count; a
			' larger index yields an empty string.
			if f(0) < ubound(f0)+2 then
				f1=split(f0(f(0)-1),"[taldebex:2]")
				if f(1) < ubound(f1)+2 then
					f2=split(f1(f(1)-1),"[taldebex:1]")
					if f(2) < ubound(f2)+2 then
						getPICLink =f2(f(2)-1)
					else
						getPICLink =""
					end if
				else
					getPICLink =""
				end if
			else
				getPICLink =""
			end if
		else
			' Anything other than exactly three dash-separated parts returns a fixed message
			' string instead of a value.
			getPICLink ="标签属性格式错误"
		end if
	End Function

	Public Function preLoop(ByVal pageListType As String, ByVal str As String, ByVal fieldVal As String, ByVal ObjVal As String, ByVal attr As Object, ByVal fieldName As String, ByVal sql As String) As String
		' For "t.title", the list type becomes the table name found before " t " in the SQL, and
		' only "title" is dispatched on.
		If InStr(fieldName, ".") > 0 Then
			Dim s1
			s1 = fieldName.Split(".")
			If Ubound(s1) = 1 Then
				pageListType =StrSliceE2(sql,"{pre}"," "& s1(0) &" ")
				fieldName = s1(1)
			End If
		End If
		Select Case fieldName
			' elink is handled before the list-type dispatch, so it renders the same way for every
			' list type.
			Case "elink"
				Return Replace(str, fieldVal,  "?article/" & rArr(1) & "/" & ObjVal & Fun.getConfig("fileSuffix"))
		End Select

		Select Case pageListType
			Case "tempproduct" : Return tempProductLoop(fieldName, str, fieldVal, ObjVal)
			Case "type" : Return typeLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case "product" : Return ProductLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case "news" : Return newsLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case "photo" : Return photoLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case "video" : Return videoLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case "order" : Return OrderLoop(fieldName, str, fieldVal, ObjVal, attr)
			Case Else : Return Fun.replacestr(str, fieldVal, ObjVal)
		End Select
	End Function

	Public Function StrSliceE2(ByVal e As String, ByVal a As String, ByVal b As String) As String
		Dim prefix As String, startPos As String, endPos As String
		e = LCase(Replace(e, "{pre}", Fun.getConfig("TABLE_PRE")))
		b = LCase(b)

		a = Replace(a, "{pre}", Fun.getConfig("TABLE_PRE"))
		endPos = InStr(e, b) - 1
		prefix = Left(e, endPos)
		' This takes the text after the last prefix occurrence before the first b; with prefix
		' "pre_", the SQL "select * from pre_news n where" and b " n ", the result is "news".
		startPos = InStrRev(prefix, a) + Len(a)
		Return Mid(prefix, startPos, endPos)
	End Function

	Public Function getLink(ByVal typeId As String, ByVal linkType As String, ByVal border As String) As String
		' With sitePath "s", border "b", linkType "list", typeId "5" and suffix ".html", static
		' mode gives "/sb/list/5.html" and other modes give "/?sb/list/5.html".
		If Fun.getConfig("RunMode") = "static" Then
			getLink = "/" & Fun.getConfig("sitePath") & border & "/" & linkType & "/" & typeId & Fun.getConfig("fileSuffix")
		Else
			getLink = "/?" & Fun.getConfig("sitePath") & border & "/" & linkType & "/" & typeId & Fun.getConfig("fileSuffix")
		End If
	End Function

End Class
