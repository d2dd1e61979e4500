Imports system.Data.SqlClient
Partial Public Class content
    ''' <summary>
    ''' The helpers are created before init runs, because init and every action it dispatches read
    ''' Template, Fun, conn and admin; the whole request is handled inside the constructor.
    ''' </summary>
    Sub New()
        Template = New MainClass.MainClass_Template
        Fun = New MainClass.MainClass_Fun
        conn = New MainClass.MainClass_DB
        admin = New admin_fun.admin_Global
        Call init()
    End Sub
    Sub init()
        ' Called before anything reads Template.Arr, which the dispatch below and the handlers
        ' use.
        Template.requestArrey("")
        ' The power check runs before the Select, so every action below passes through it.
        Call New MainClass_Global.MainClass_Global().checkPower()
        ' Arr(0) names the action and Arr(1), read by many handlers, usually carries a single id;
        ' a name with no Case matches nothing and nothing is done here.
        Select Case Template.Arr(0).ToString
            Case "TemplateBrandAdd"
                Call TemplateBrandAdd()
            Case "TemplateBrandEdit"
                Call TemplateBrandEdit()
            Case "TemplateBrandHide"
                Call TemplateBrandHide()
            Case "TemplateBrandNoHide"
                Call TemplateBrandNoHide()
            Case "TemplateBrandMove"
                Call TemplateBrandMove()
            Case "TemplateBrandDelAll"
                Call TemplateBrandDelAll()
            ' Category actions for videos; TemplateVideoDel takes the id from Arr(1), while
            ' DelAll, Move and Merge read posted form fields.
            Case "TemplateVideoAdd"
                Call TemplateVideoAdd()
            Case "TemplateVideoEdit"
                Call TemplateVideoEdit()
            Case "TemplateVideoHide"
                Call TemplateVideoHide()
            Case "TemplateVideoNoHide"
                Call TemplateVideoNoHide()
            Case "TemplateVideoMove"
                Call TemplateVideoMove()
            Case "TemplateVideoDelAll"
                Call TemplateVideoDelAll()
            Case "TemplateVideoDel"
                Call TemplateVideoDel()
            Case "TemplateVideoMerge"
                Call TemplateVideoMerge()
            ' VideoRestore redirects on its own, so no alert follows it here.
            Case "VideoRestore"
                Call VideoRestore()
            ' VideoDelAll does not redirect, so these two cases send the alert and referrer
            ' redirect themselves; the argument picks hiding into the recycle bin or a real
            ' delete.
            Case "VideoRecycle"
                Call VideoDelAll("recycle")
                Fun.alertMsg("", Fun.getRefer)
            Case "VideoDel"
                Call VideoDelAll("del")
                Fun.alertMsg("", Fun.getRefer)
            Case "VideoSetType"
                Call VideoSetType()
            Case "VideoSave"
                ' VideoSave reads Arr(1) as "edit" or "add", so this route needs that second
                ' argument to write anything.
                Call VideoSave()
            Case "DownVideoPic"
                Call DownVideoPic()
            Case "SetFirstImgSize"
                Call SetFirstImgSize()

            Case "TemplateProductAdd"
                Call TemplateProductAdd()
            Case "TemplateProductEdit"
                Call TemplateProductEdit()
            Case "TemplateProductHide"
                Call TemplateProductHide()
            Case "TemplateProductNohide"
                Call TemplateProductNohide()
            Case "TemplateProductMove"
                Call TemplateProductMove()
            Case "TemplateProductDelall"
                Call TemplateProductDelall()
            Case "TemplateProductDel"
                Call TemplateProductDel()
            Case "TemplateProductMerge"
                Call TemplateProductMerge()
            Case "ProductRestore"
                Call ProductRestore()
            ' runMode2 is set before the call so ProductMakeSelected sees it already on; the same
            ' pair appears for the other Make actions.
            Case "ProductMakeSelected"
                Template.runMode2 = True
                Call ProductMakeSelected()
            ' These product cases pass "" and "recycle" to ProductDelAll and, like the video ones,
            ' redirect after it returns.
            Case "ProductRecycle"
                Call ProductDelAll("")
                Fun.alertMsg("", Fun.getRefer)
            Case "ProductDelAll"
                Call ProductDelAll("recycle")
                Fun.alertMsg("", Fun.getRefer)
            Case "ProductMakeRadio"
                Template.runMode2 = True
                Call ProductMakeRadio()
            Case "ProductSetType"
                Call ProductSetType()
            Case "ProductSave"
                Call ProductSave()
            Case "kbprice"
                Call kbprice()
            Case "TemplateNewsAdd"
                Call TemplateNewsAdd()
            Case "TemplateNewsEdit"
                Call TemplateNewsEdit()
            Case "TemplateNewsHide"
                Call TemplateNewsHide()
            Case "TemplateNewsNoHide"
                Call TemplateNewsNoHide()
            Case "TemplateNewsMove"
                Call TemplateNewsMove()
            Case "TemplateNewsDelAll"
                Call TemplateNewsDelAll()
            Case "TemplateNewsMerge"
                Call TemplateNewsMerge()
            Case "NewsSave"
                Call NewsSave()
            Case "NewsSetType"
                Call NewsSetType()
            Case "NewsRestore"
                Call NewsRestore()
            Case "NewsMakeSelected"
                Template.runMode2 = True
                Call NewsMakeSelected()
            Case "NewsMakeRadio"
                Template.runMode2 = True
                Call NewsMakeRadio()
            ' News delete cases follow the video pattern: "recycle" or "del", then the redirect
            ' here.
            Case "NewsRecycle"
                Call NewsDelAll("recycle")
                Fun.alertMsg("", Fun.getRefer)
            Case "NewsDelAll"
                Call NewsDelAll("del")
                Fun.alertMsg("", Fun.getRefer)
            Case "NewsDesPicDown"
                Call NewsDesPicDown()
            Case "ImportPhoto"
                Call ImportPhoto()
            Case "NewsDesPicWater"
                Call NewsDesPicWater()
            Case "DownNewsPic"
                Call DownNewsPic()
            Case "TemplatePhotoAdd"
                Call TemplatePhotoAdd()
            Case "TemplatePhotoEdit"
                Call TemplatePhotoEdit()
            Case "TemplatePhotoHide"
                Call TemplatePhotoHide()
            Case "TemplatePhotoNoHide"
                Call TemplatePhotoNoHide()
            Case "TemplatePhotoMove"
                Call TemplatePhotoMove()
            Case "TemplatePhotoDelAll"
                Call TemplatePhotoDelAll()
            Case "TemplatePhotoDel"
                Call TemplatePhotoDel()
            Case "TemplatePhotoMerge"
                Call TemplatePhotoMerge()
            Case "PhotoRestore"
                Call PhotoRestore()
            Case "PhotoSave"
                Call PhotoSave()
            Case "PhotoSetType"
                Call PhotoSetType()
            ' Photo deletes do the same, with the redirect added after PhotoDelAll returns.
            Case "PhotoRecycle"
                Call PhotoDelAll("recycle")
                Fun.alertMsg("", Fun.getRefer)
            Case "PhotoDel"
                Call PhotoDelAll("del")
                Fun.alertMsg("", Fun.getRefer)
            Case "PhotoPicWater"
                Call PhotoPicWater()
            Case "DownPhotoPic"
                Call DownPhotoPic()
            Case "MakeThumbnail"
                Call MakeThumbnail()
            Case "BatchAddImages"
                Call BatchAddImages()

            ' Help and topic category actions follow the same set of names; the two topic deletes
            ' are defined at the end of this file.
            Case "TemplateHelpAdd"
                Call TemplateHelpAdd()
            Case "TemplateHelpEdit"
                Call TemplateHelpEdit()
            Case "TemplateHelpHide"
                Call TemplateHelpHide()
            Case "TemplateHelpNoHide"
                Call TemplateHelpNoHide()
            Case "TemplateHelpMove"
                Call TemplateHelpMove()
            Case "TemplateHelpDelAll"
                Call TemplateHelpDelAll()
            Case "TemplateHelpDel"
                Call TemplateHelpDel()
            Case "TemplateTopicAdd"
                Call TemplateTopicAdd()
            Case "TemplateTopicEdit"
                Call TemplateTopicEdit()
            Case "TemplateTopicHide"
                Call TemplateTopicHide()
            Case "TemplateTopicNoHide"
                Call TemplateTopicNoHide()
            Case "TemplateTopicMove"
                Call TemplateTopicMove()
            Case "TemplateTopicDelAll"
                Call TemplateTopicDelAll()
            Case "TemplateTopicDel"
                Call TemplateTopicDel()
        End Select
    End Sub
    ''' <summary>
    ''' Deletes the single category whose id is in Arr(1), then clears the topic category cache,
    ''' logs and redirects back.
    ''' </summary>
    Sub TemplateTopicDel()
        DeleteTypeDelall(Template.Arr(1))

        ' The cache is cleared after the delete, the same order the video category handlers use.
        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, "数据→专题分类→专题分类管理→删除（分类ID为：" & Template.Arr(1) & "）")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    ''' <summary>
    ''' Bulk form of the delete: the posted pre_id list, with spaces removed, goes to
    ''' DeleteTypeDelall as one comma-separated string, e.g. "3, 4" becomes "3,4".
    ''' </summary>
    Sub TemplateTopicDelAll()
        Dim s As String = Fun.replaceStr(Fun.getForm("pre_id", "post"), " ", "")
        DeleteTypeDelall(s)

        admin.ClearCache("Array_TopicType_Lists_All")
        admin.InsertLog(1, "数据→专题分类→专题分类管理→批量删除（分类ID为：" & s & "）")
        ' The log records the list exactly as it was passed.
        Fun.alertMsg("", Fun.getRefer)
    End Sub

End Class
