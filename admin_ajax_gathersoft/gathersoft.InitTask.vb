' Fills TK1 or TK2 according to the page-set mode in gES, and sets GP's current page position and
' total count.
Imports Microsoft.VisualBasic
Imports System
Imports SqlHelper
Imports System.Web
Partial Public Class gathersoft

    Public Sub InitTask()

        ' Values other than 0 to 4 add no task.
        Select Case gES("pageset").ToString
            '='网址采集=
            Case 0
                TK1.Add(gES("pageurl0"))
                GP.Count = TK1.Count
                '== 翻页采集 ==
            Case 1
                ' Expands "{$ID}" over the istart to iend range, starting from GP.iPage.
                TK1.Add(Collect.stepBatchUrl(gES("pageurl1"), "{$ID}", gES("istart"), gES("iend"), 10, GP.iPage, gES("reverse"), gES("step")))
                GP.iPage = GP.iPage + gES("step")
                ' Example: istart 1, iend 10, step 2 gives Int(10/2) - 1 + 1 = 5.
                GP.Count = Int(gES("iend") / gES("step")) - gES("istart") + 1
                '== 源码采集 ==
            Case 2
                TK1.Add(Split(gES("pageurl2"), vbCrLf))
                GP.Count = TK1.Count()
                '== 翻页源码采集 ==
            Case 3
                ' Works like mode 1, but fills TK2, passes 20 and advances the page by one.
                TK2.Add(Collect.stepBatchUrl(gES("pageurl1"), "{$ID}", gES("istart"), gES("iend"), 20, GP.iPage, gES("reverse"), gES("step")))
                GP.iPage = GP.iPage + 1
                GP.Count = gES("iend") - gES("istart") + 1
                '== 辅助采集 ==
            Case 4
                TK1.Add(Collect.stepBatchUrl(gES("pageurl3"), "{$ID}", gES("istart"), gES("iend"), 10, GP.iPage, gES("reverse"), gES("step")))
                GP.iPage = GP.iPage + 1
                GP.Count = gES("iend") - gES("istart") + 1
        End Select

    End Sub

End Class
