' Keeps named values in the ASP.NET application state, where every request shares them. Keys are
' the cacheFlag setting plus the lower-cased name. Each entry is a two-slot array holding the
' value and the time it was written. getCache returns the value whatever its age, so callers call
' chkCache first to test freshness. setCache writes the value and refreshes the timestamp, and
' clearOtherCache drops prefixed entries to trim the store.
Imports System.Web

Public Class MainClass_Cache
    Private v_cacheName As String
    Private cacheData As Object
    Private vcacheFlag As String
    Private continueTime As Integer
    Private getCacheNum As Object
    Private cacheNum As Object

    Public Sub New()
        Dim Fun As New MainClass_Fun
        vcacheFlag = Fun.getConfig("cacheFlag")
        ' cacheTime is taken in minutes, because chkCache multiplies it by 60; a non-numeric
        ' setting makes CInt throw here.
        continueTime = CInt(Fun.getConfig("cacheTime"))
    End Sub
    '取得缓存数据
    Public Function getCache(ByVal p_cacheName As String) As Object
        On Error Resume Next
        ' Names are lower-cased, so lookups ignore case; an empty name returns an empty string.
        v_cacheName = LCase(p_cacheName)
        If v_cacheName = "" Then
            getCache = ""
        Else
            cacheData = HttpContext.Current.Application(vcacheFlag & v_cacheName)
            ' A missing or non-array entry also returns an empty string, the same as a stored
            ' empty value.
            If IsArray(cacheData) Then
                If IsNothing(cacheData(0)) Then
                    getCache = cacheData(0)
                Else
                    getCache = cacheData(0)
                End If
            Else
                getCache = ""
            End If
        End If

    End Function
    '检测缓存是否存在
    Public Function chkCache(ByVal p_cacheName As String) As Boolean
        v_cacheName = LCase(p_cacheName)
        chkCache = False
        ' Any error, such as having no current HTTP context, leaves the result False.
        On Error Resume Next
        cacheData = HttpContext.Current.Application(vcacheFlag & v_cacheName)
        If IsArray(cacheData) Then
            If IsDate(cacheData(1)) Then
                ' Example: with cacheTime 5 the limit is 300 seconds, so an entry written 299
                ' seconds ago counts as present and one written 300 seconds ago does not.
                If DateDiff("s", CDate(cacheData(1)), Now()) < 60 * continueTime Then
                    chkCache = True
                End If
            End If
        End If
    End Function
    '赋值缓存
    Public Sub setCache(ByVal p_cacheName As String, ByVal p_cacheValue As Object)
        If getCacheNum > cacheNum Then
            clearOtherCache()
        End If
        v_cacheName = LCase(p_cacheName)
        If v_cacheName = "" Then
            Exit Sub
        End If
        cacheData = HttpContext.Current.Application(vcacheFlag & v_cacheName)
        ' An existing array is updated in place; otherwise a new two-slot array is built before it
        ' is stored.
        If IsArray(cacheData) Then
            If IsNothing(p_cacheValue) Then
                cacheData(0) = p_cacheValue
            Else
                cacheData(0) = p_cacheValue
            End If
            cacheData(1) = Now()
        Else
            cacheData = New Object(1) {}
            If IsNothing(p_cacheValue) Then
                cacheData(0) = p_cacheValue
            Else
                cacheData(0) = p_cacheValue
            End If
            cacheData(1) = Now()
        End If
        ' Only the store itself runs under the application lock; the read above does not.
        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application(vcacheFlag & v_cacheName) = cacheData
        HttpContext.Current.Application.UnLock()
    End Sub
    '清除多余缓存
    Public Sub clearOtherCache()
        Dim key, i, num As String
        ' num is how many prefixed entries to remove before the loop stops.
        num = getCacheNum - cacheNum
        i = 0
        ' Keys are removed in AllKeys order regardless of age; only the keys this class writes
        ' (those starting with cacheFlag) are removed.
        For Each key In HttpContext.Current.Application.AllKeys
            If Not key.StartsWith(vcacheFlag) Then Continue For
            HttpContext.Current.Application.Lock()
            HttpContext.Current.Application.Contents.Remove(key)
            HttpContext.Current.Application.UnLock()
            i = i + 1
            If i = num Then Exit For
        Next
    End Sub
End Class
