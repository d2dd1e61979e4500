' Each of the three callbacks uses a Select on fieldName to compute a value from fieldVals, passes
' str, fieldVal and that value to Fun.replacestr, and returns the result. The news and product
' versions differ only in the last getLink argument and in whether typelink is handled.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class MainClass_Template

Public Function newsLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
    Select Case fieldName
        Case "typename"
            str = Fun.replacestr(str, fieldVal, ClassID3Name(fieldVals))
        Case "link"
            str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "article", "news"))
		' This case uses the same article link as the link case and passes it to Fun.isExistFile.
		Case "isExistFile"
			str = Fun.replacestr(str, fieldVal, Fun.isExistFile(getLink(fieldVals, "article", "news")))
        Case "typelink"
            str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "list", "news"))
        Case Else
            str = Fun.replacestr(str, fieldVal, fieldVals)
    End Select
    newsLoop = str
End Function

Public Function ProductLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
    Select Case fieldName
        Case "typename"
            str = Fun.replacestr(str, fieldVal, ClassID3Name(fieldVals))
        Case "link"
            str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "article", "product"))
		Case "isExistFile"
			str = Fun.replacestr(str, fieldVal, Fun.isExistFile(getLink(fieldVals, "article", "product")))
        ' A product field named typelink lands here and gets the raw fieldVals, not a list link.
        Case Else
            str = Fun.replacestr(str, fieldVal, fieldVals)
    End Select
    ProductLoop = str
End Function

Public Function typeLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
    Select Case fieldName
        Case "link"
            str = Fun.replacestr(str, fieldVal, typelink(fieldVals, attr))
        Case "isid"
            ' Val reads the leading number of fieldVals (12 from "12abc", 0 when there is none),
            ' so only an integer goes into the query. A value beyond Long range makes CLng throw.
            str = Fun.replacestr(str, fieldVal, conn.db("select top 1 {pre}id from {pre}type where {pre}upid=" & CLng(Val(fieldVals)), "count"))
        Case Else
            str = Fun.replacestr(str, fieldVal, fieldVals)
    End Select
    typeLoop = str
End Function
End Class
