Imports system.Web
Imports MainClass
Partial Public Class content
	''-------------------********批量操作
    '取消隐藏
    Sub TemplateHelpNoHide()

        Dim log As String, selectId As String

        ' An empty Template.Arr(1) means a batch taken from the posted pre_id list, with spaces
        ' removed.
        If Template.Arr(1) = "" Then
            selectId = Fun.replaceStr(Fun.getForm("pre_id", "post")," ","")

            log = "数据→帮助分类→帮助分类管理→批量取消隐藏（分类ID为：" & selectId & "）"
        Else
            selectId = Template.Arr(1)
            log = "数据→帮助分类→帮助分类管理→取消隐藏（分类ID为：" & selectId & "）"
        End If
        ' Flag 0 unhides and TemplateHelpHide passes 1. The help cache is cleared afterwards so
        ' the list is rebuilt with the new state.
        admin.UpdateTypeHide(0, selectId)
        admin.ClearCache("Array_HelpType_Lists_All")

        admin.InsertLog(1, log)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    '隐藏
    Sub TemplateHelpHide()

        Dim log As String, selectId As String

        If Template.Arr(1) = "" Then
            selectId = Fun.replaceStr(Fun.getForm("pre_id", "post")," ","")
            log = "数据→帮助分类→帮助分类管理→批量隐藏（分类ID为：" & selectId & "）"

        Else
            selectId = Template.Arr(1)
            log = "数据→帮助分类→帮助分类管理→隐藏（分类ID为：" & selectId & "）"
        End If

        admin.UpdateTypeHide(1, selectId)
        admin.ClearCache("Array_HelpType_Lists_All")

        admin.InsertLog(1, log)
        Fun.alertMsg("", Fun.getRefer())
    End Sub
    '批量修改
    Sub TemplateHelpEdit()

        Dim ids As String
        ids = Replace(Fun.getForm("pre_id", "post")," ","")

        admin.UpdateTypeEdit(6, ids)
        admin.ClearCache("Array_HelpType_Lists_All")
        admin.InsertLog(1, "数据→帮助分类→帮助分类管理→批量修改选中分类（分类ID为：" & ids & "）")
        Fun.alertMsg("", Fun.getRefer())

    End Sub
    '添加
    Sub TemplateHelpAdd()
        admin.InsertTypeAdd(6)
        admin.ClearCache("Array_HelpType_Lists_All")
        admin.InsertLog(1, "数据→帮助分类→添加分类→添加")
        Fun.alertMsg("", Fun.getRefer())
    End Sub

    Sub BatchAddImages()

        Dim fileTitle, Album, width, height, imagesPath, startNum As String
        Dim i As Integer
        Dim AlbumArr() As String, fileInfo() As String
        Dim picPath, picPathTmp, picPathTmp2, made, sourceFile, monthDir As String

        ' Template.Arr holds the photo title in 4, the album folder in 1, and the target width and
        ' height in 2 and 3. The album writes "/" as "*".
        fileTitle = Template.Arr(4)
        Album = Template.Arr(1)
        width = Template.Arr(2)
        height = Template.Arr(3)

        startNum = 0
        imagesPath = "/" & Template.sitePath & "template/" & Template.defaultTemplate & "/images/"
        ' A path with a ".." segment ends the call before any file is read, with no output.
        If HasParentSegment(Replace(Album, "*", "/")) Then
            Exit Sub
        End If
        Album = Fun.replaceStr(imagesPath + Album, "*", "/")

        AlbumArr = New MainClass_Global.MainClass_Global().getFileList(Album)

        Dim k As String
        k = UBound(AlbumArr)
        picPath = ""
        ' Runs only when the listing has entries and the first holds commas. Each entry's fourth
        ' field is a date that picks the month folder, and its fifth is the source file.
        If k >= 0 And InStr(AlbumArr(0), ",") > 0 Then
            For i = 0 To k
                fileInfo = Split(AlbumArr(i), ",")
                monthDir = Fun.ReplaceTime(Replace(fileInfo(3), "&nbsp;", " "), "yyyymm")  '日期目录
                sourceFile = fileInfo(4)  '源文件名
                ' Files are numbered from startNum plus 1, so title 7 and i 0 give 7_1_1.png in
                ' the _water folder and 7_1_1.jpg in _bak.
                picPathTmp = imagesPath & "photo/" & monthDir & "_water/" & fileTitle & "_" & i + 1 + startNum & "_1.png"

                picPathTmp2 = imagesPath & "photo/" & monthDir & "_bak/" & fileTitle & "_" & i + 1 + startNum & "_1.jpg"

                made = conn.AspJPEG(sourceFile, picPathTmp, picPathTmp2, width, height)
                ' A failed conversion keeps an empty path but still appends the marker, so each
                ' image keeps its slot in the joined string.
                If Not CBool(made) Then
                    picPathTmp = ""
                End If
                picPath = picPath & picPathTmp & "[taldebex:1][taldebex:1][taldebex:1][taldebex:2][taldebex:3]"
            Next
            ' Removing the images prefix stores the paths relative to the template's images
            ' folder.
            picPath = Fun.replaceStr(picPath, imagesPath, "")

			' Val takes the leading number of the title as the photo id. Quotes in the paths are
			' doubled for the literal.
			conn.db("UPDATE {pre}photo SET {pre}pic='" & Replace(picPath, "'", "''") & "' WHERE {pre}id=" & Val(fileTitle), "execute")
        End If
        conn.echo("图片生成完成<br/>")
    End Sub

    Private Function HasParentSegment(ByVal value As String) As Boolean
        ' Backslashes count as separators. A segment is rejected only when it holds ".." and is
        ' nothing but dots and spaces, so "a..b" passes but " .. " does not.
        For Each segment As String In Split(Replace(value, "\", "/"), "/")
            If InStr(segment, "..") > 0 And segment.Trim(" "c, "."c) = "" Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
