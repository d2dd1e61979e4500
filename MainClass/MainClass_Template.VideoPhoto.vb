' Fills record values into template fragments for order, video and photo lists. Each loop function
' receives a field name, the current fragment, the placeholder text and the record value. It
' returns the fragment with that placeholder replaced through Fun.replacestr. Links are built by
' getLink from a page kind and a module name. Fields with no special case are substituted with the
' raw value.
imports System.data
Partial Public Class MainClass_Template

    ''' <summary>
    ''' Selects the play-link form in getPlayLink: 1 uses getLink's "play" page, and any other
    ''' value, including the default 0, yields a dynamic URL.
    ''' </summary>
    Dim ismakeplay As Integer

    Public Function OrderLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
        Select Case fieldName
            Case "link"
                ' Builds the link from rArr(1), the record value and the configured file suffix.
                str = Fun.replacestr(str, fieldVal, "?article/" & rArr(1) & "/" & fieldVals & Fun.getConfig("fileSuffix"))
            Case Else
                str = Fun.replacestr(str, fieldVal, fieldVals)
        End Select
        Return str
    End Function
    Public Function videoLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
        Select Case fieldName
            Case "typename"
                str = Fun.replacestr(str, fieldVal, ClassID3Name(fieldVals))
            Case "typelink"
                str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "list", "video"))
            Case "link"
                str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "article", "video"))
            Case "isExistFile"
                ' Inserts whatever Fun.isExistFile returns for the video's article link, so the
                ' template can show whether that page exists.
                str = Fun.replacestr(str, fieldVal, Fun.isExistFile(getLink(fieldVals, "article", "video")))
            Case "playlink"
                str = Fun.replacestr(str, fieldVal, getPlayLink(fieldVals, 1, 1))
            Case "desktopurl"
                ' Only the link is URL-encoded; the record value goes into the query string as is,
                ' joined to url with "+".
                str = Fun.replacestr(str, fieldVal, "/" & Fun.getConfig("sitePath") & "inc/desktop.asp?name=" & fieldVals & "+url=" & Web.HttpContext.Current.Server.UrlEncode(getLink(fieldVals, "article", "video")))
            Case Else
                str = Fun.replacestr(str, fieldVal, fieldVals)
        End Select
        Return str
    End Function
    Public Function getPlayLink(ByVal id As String, ByVal x As String, ByVal y As String) As String
        If ismakeplay = 1 Then
            Return getLink(id & "/" & x & "/" & y, "play", "video")
        Else
            ' With id "12", x "1", y "1", sitePath "s/" and fileSuffix ".html", this gives
            ' "/s/video/play/12.html?1/1.html".
            Return "/" & Fun.getConfig("sitePath") & "video/play/" & id & Fun.getConfig("fileSuffix") & "?" & x & "/" & y & Fun.getConfig("fileSuffix")
        End If
    End Function
    Public Function photoLoop(ByVal fieldName As String, ByVal str As String, ByVal fieldVal As String, ByVal fieldVals As String, ByVal attr As Object) As String
        Select Case fieldName
            Case "link"
                str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "article", "photo"))
            Case "isExistFile"
                str = Fun.replacestr(str, fieldVal, Fun.isExistFile(getLink(fieldVals, "article", "photo")))
            Case "typelink" '栏目地址
                str = Fun.replacestr(str, fieldVal, getLink(fieldVals, "list", "photo"))
            Case "typename"
                str = Fun.replacestr(str, fieldVal, ClassID3Name(fieldVals))
            Case Else
                str = Fun.replacestr(str, fieldVal, fieldVals)
        End Select
        Return str
    End Function
End Class
