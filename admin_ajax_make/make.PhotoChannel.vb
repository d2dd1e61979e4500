Imports System.Web

Partial Public Class make

#Region "生成指定的栏目单页"
    ''' <summary>
    ''' Writes one category list page per request. The state travels in Template.Arr: (1) is the
    ''' 1-based category position, (2) the page, (3) the root type id, (4) the page cap, and (5) the
    ''' batch type.
    ''' </summary>
    Public Sub MakePhotoAllChannel()
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        ' The check result is kept as the string form of a Boolean and read back with CBool.
        Dim PassCheck As String = CStr(True)
        Dim PassCheckMesg As String = ""
        Dim channelIndex As String = Template.Arr(1)
        Dim pageNo As String = Template.Arr(2)
        Dim typeId As String = Template.Arr(3)
        Dim maxPage As String = Template.Arr(4)
        Dim MakeType As String = Template.Arr(5)
        If Fun.isNul(typeId) Then
            typeId = 0
        End If
        If Fun.isNum(typeId) Then
            typeId = CLng(typeId)
        Else
            PassCheck = CStr(False)
            PassCheckMesg = "请选择图片分类"
        End If
        If Fun.isNul(maxPage) Then
            maxPage = 0
        End If
        If Fun.isNum(maxPage) Then
            maxPage = CLng(maxPage)
        Else
            PassCheck = CStr(False)
            PassCheckMesg = "请输入数字。"
        End If
        ' A page cap needs a chosen category, so a cap with typeId 0 is rejected.
        If CBool(PassCheck) AndAlso (maxPage > 0 And typeId = 0) Then
            PassCheck = CStr(False)
            PassCheckMesg = "请选择图片分类"
        End If
        If CBool(PassCheck) Then
            If Fun.isNum(channelIndex) Then
                channelIndex = CLng(channelIndex)
            Else
                channelIndex = 1
            End If
            If Fun.isNum(pageNo) Then
                pageNo = CLng(pageNo)
            Else
                pageNo = 1
            End If
            Dim classIds() As String
            Dim maxIndex As String
            ' A maxPage of 0 means no cap. pageNo restarts at 1 for each category, so with maxPage
            ' 2 and a category of five pages, page 3 fails this test and the whole run stops.
            If (CLng(maxPage) >= CLng(pageNo)) Or (maxPage = 0) Then
                Dim classId As String
                classIds = Split(Template.getTypeIds(typeId, 5), ",")
                maxIndex = UBound(classIds)
                ' channelIndex is 1-based. With UBound 3 (four categories), an index of 5 means
                ' all are done, and the batch type decides whether article pages or the daily view
                ' come next.
                If CLng(channelIndex - 1) > CLng(maxIndex) Then
                    Fun.echo("已完成")
                    If MakeType = "site" Or MakeType = "photo" Then
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakePhotoAllArticle/////" & MakeType & ".html")
                    End If
                    If MakeType = "SiteDay" Or MakeType = "PhotoDay" Then
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakePhotoDaysView/1////" & MakeType & ".html")
                    End If
                Else
                    ' An empty entry stops the chain with a message, and no further link is
                    ' written.
                    classId = classIds(channelIndex - 1)
                    If Fun.isNul(classId) Then
                        Fun.echo("分类丢失")
                    Else
                        Dim channelPage As String
                        ' Page 1 is written as the category's own file, and later pages go into a
                        ' folder named after the category.
                        If pageNo = 1 Then
                            channelPage = "/" & Template.sitePath & "photo/list/" & classId & ".html"
                        Else
                            channelPage = "/" & Template.sitePath & "photo/list/" & classId & "/" & pageNo & ".html"
                        End If
                        Template.requestArrey("list/" & classId & "/" & pageNo)
                        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.PhotoTemplatePath)
                        Dim made As String
                        ' allPages is read only after parseIndex has run for this page. Finishing
                        ' the last page moves on to the next category and resets pageNo to 1.
                        If pageNo >= Template.allPages Then
                            channelIndex = channelIndex + 1
                            pageNo = 1

                        Else
                            pageNo = pageNo + 1
                        End If
                        ' A MakeFileSet of 1 always overwrites. Otherwise an existing file is
                        ' skipped, but the position still advances, so the chain keeps going.
                        If Template.MakeFileSet = 1 Then
                            made = True
                        Else
                            If Fun.isExistFile(channelPage) = True Then
                                made = False
                            Else
                                made = True
                            End If
                        End If
                        If made Then
                            Template.createTextFile(Template.Content, channelPage, "")
                            Fun.echo("已生成栏目页：<a href='" & channelPage & "' target=""_blank"">" & channelPage & "</a><br/>")
                        Else
                            Fun.echo("跳过栏目页：<a href=""" & channelPage & """ target=""_blank"">" & channelPage & "</a><br/>")
                        End If
                        Template.requestArrey("")
                        ' The position and page come from the local variables updated above, while
                        ' the action name, type id and page cap are read back from Template.Arr
                        ' after the requestArrey call.
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 0, "?" & Template.Arr(0) & "/" & channelIndex & "/" & pageNo & "/" & Template.Arr(3) & "/" & Template.Arr(4) & "/" & MakeType & ".html")
                    End If
                End If
            Else
                Fun.echo("部分栏目页已生成")
            End If
        Else
            Fun.echo(PassCheckMesg)
        End If
    End Sub
#End Region

End Class
