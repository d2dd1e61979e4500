' Deletes the template cache folder two levels above the request path and alerts the outcome.
Imports MainClass
Partial Public Class system
    Sub ClearSearch()
        On Error Resume Next
        Fun.DeleteDir(HttpContext.Current.Server.MapPath("../../" & Template.CDIRNAME & "/"))
        ' Resume Next lets a deletion error reach this check instead of throwing.
        If Err.Number <> 0 Then
            Fun.alertMsg("清空缓存目录失败:" & Err.Description, Fun.getRefer)
            Err.Clear()
            Fun.die("")
        End If
        Fun.alertMsg("清空缓存目录成功", Fun.getRefer)
    End Sub
End Class
