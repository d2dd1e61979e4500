' Holds helpers for a gathering task: GInit prepares a task run, ProImage pulls image entries out
' of fetched text using configured start and end markers, and s2time formats a count of seconds as
' a clock string.
Partial Public Class gathersoft


    Public Sub GInit(ByVal G)
        '初始化
        If gES("picmode") = 1 Then '采集至本地
            ' The mapping file for this task is freed only when picmode is 1.
            Collect.FreeMappingFile(G.ID)
        End If
        G.startTime = Now()
        InitTask()
    End Sub
    '获取图片
    Public Function ProImage(ByVal txt As String) As String()
        Dim picA, picB As String, c As Integer, s As String, pics() As String, ss, picVar As String '替换标记

        picA = gES("picA")
        picB = gES("picB")
        picVar = gES("picvar") '是否替换标记
        ' The "[变量]" token is removed from both markers before splitting.
        pics = Collect.StrSplits(txt, Fun.replaceStr(picA, "[变量]", ""), Fun.replaceStr(picB, "[变量]", ""))


        If picVar <> "" Then '是否替换标记
            s = UBound(pics)
            For c = 0 To s
                ss = pics(c)
                If ss <> "" Then
                    ' picVar is put in front when the start marker holds the variable token, and after
                    ' when the end marker does. Empty entries stay empty.
                    If Fun.JsIndexOf(picA, "[变量]") <> -1 Then
                        ss = picVar & ss
                    End If
                    If Fun.JsIndexOf(picB, "[变量]") <> -1 Then
                        ss = ss & picVar
                    End If
                End If
                pics(c) = ss
            Next
        End If
        ProImage = pics
    End Function

    Public Function s2time(ByVal s As String) As String
        Dim m, h As String
        ' Zero returns early as "00:00:00".
        If s = 0 Then
            s2time = "00:00:00"
        Else
            ' For s = 3725: h = 1, m = 2 and s = 5, so padding gives "01:02:05".
            h = Int(s / 3600)
            m = Int((s Mod 3600) / 60)
            s = Int(((s Mod 3600) Mod 60))
            h = Right("00" & h, 2)
            m = Right("00" & m, 2)
            s = Right("00" & s, 2)
            s2time = h & ":" & m & ":" & s
        End If
    End Function

End Class
