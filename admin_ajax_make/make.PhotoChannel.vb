Imports System.Web

Partial Public Class make

#Region "生成指定的栏目单页"
    Public Sub MakePhotoAllChannel()
        HttpContext.Current.Response.CacheControl = "no-cache"
        HttpContext.Current.Server.ScriptTimeout = 99999
        Dim PassCheck As String = CStr(True)
        Dim PassCheckMesg As String = ""
        Dim Page_channelPage As String = Template.Arr(1)
        Dim allPages As String = Template.Arr(2)
        Dim listModeID As String = Template.Arr(3)
        Dim AllCount As String = Template.Arr(4)
        Dim MakeType As String = Template.Arr(5)
        If Fun.isNul(listModeID) Then
            listModeID = 0
        End If
        If Fun.isNum(listModeID) Then
            listModeID = CLng(listModeID)
        Else
            PassCheck = CStr(False)
            PassCheckMesg = "请选择图片分类"
        End If
        If Fun.isNul(AllCount) Then
            AllCount = 0
        End If
        If Fun.isNum(AllCount) Then
            AllCount = CLng(AllCount)
        Else
            PassCheck = CStr(False)
            PassCheckMesg = "请输入数字。"
        End If
        If CBool(PassCheck) AndAlso (AllCount > 0 And listModeID = 0) Then
            PassCheck = CStr(False)
            PassCheckMesg = "请选择图片分类"
        End If
        If CBool(PassCheck) Then
            If Fun.isNum(Page_channelPage) Then
                Page_channelPage = CLng(Page_channelPage)
            Else
                Page_channelPage = 1
            End If
            If Fun.isNum(allPages) Then
                allPages = CLng(allPages)
            Else
                allPages = 1
            End If
            Dim listModeID_Arr() As String
            Dim listModeID_Arr_UB As String
            If (CLng(AllCount) >= CLng(allPages)) Or (AllCount = 0) Then
                Dim PageOne As String
                listModeID_Arr = Split(Template.getTypeIds(listModeID, 5), ",")
                listModeID_Arr_UB = UBound(listModeID_Arr)
                If CLng(Page_channelPage - 1) > CLng(listModeID_Arr_UB) Then
                    Fun.echo("已完成")
                    If MakeType = "site" Or MakeType = "photo" Then
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakePhotoAllArticle/////" & MakeType & ".html")
                    End If
                    If MakeType = "SiteDay" Or MakeType = "PhotoDay" Then
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>", 0, "?MakePhotoDaysView/1////" & MakeType & ".html")
                    End If
                Else
                    PageOne = listModeID_Arr(Page_channelPage - 1)
                    If Fun.isNul(PageOne) Then
                        Fun.echo("分类丢失")
                    Else
                        Dim channelPage As String
                        If allPages = 1 Then
                            channelPage = "/" & Template.sitePath & "photo/list/" & PageOne & ".html"
                        Else
                            channelPage = "/" & Template.sitePath & "photo/list/" & PageOne & "/" & allPages & ".html"
                        End If
                        Template.requestArrey("list/" & PageOne & "/" & allPages)
                        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.PhotoTemplatePath)
                        Dim made As String
                        If allPages >= Template.allPages Then
                            Page_channelPage = Page_channelPage + 1
                            allPages = 1

                        Else
                            allPages = allPages + 1
                        End If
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
                        makeNextChannel("<br/>" & Fun.getRunTime & "<br/>暂停1秒后继续生成", 0, "?" & Template.Arr(0) & "/" & Page_channelPage & "/" & allPages & "/" & Template.Arr(3) & "/" & Template.Arr(4) & "/" & MakeType & ".html")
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
