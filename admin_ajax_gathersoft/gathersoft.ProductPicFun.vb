' Builds the product-picture string for a scraped page from the settings in gES. When a
' picture-list region is set, it cuts that region and extracts small, medium and large image
' links. It makes them absolute against the page URL, removes duplicates, and joins them by index
' into one entry per picture. Otherwise it emits a single entry for one picture URL.
Imports System.Web
Partial Public Class gathersoft
	'下载图片
    Public Function ProductPicFun(ByVal txt As String, ByVal url As String) As String
        Dim text As String=""
        Dim picurl As String = ""
        If gES.Exists("picB") Then
            ' Mode 1 looks the picture up in a mapping keyed by the page URL and removes that
            ' entry once read.
            If gES("picmode") = 1 Then
                Dim picmap As Object = Collect.CreateMappingFile(GP.ID)
                picurl = picmap(url)
                picmap.Remove(url)
                picmap = Nothing
            Else
                ' Otherwise the page's images are resolved against the page URL, and Pop supplies
                ' the one picture used.
                Dim picary() As String = ProImage(txt)
                picary = Collect.paseAbsURI(picary, url)
                picurl = Collect.Pop(picary)
            End If
        End If
		'采集当前页面的所有图片
        If gES("PicListA") <> "" Then
            Dim piclist As String = Collect.StrSlice(txt,gES("PicListA"),gES("PicListB"))
            Dim smallpicary() As String = Collect.StrSplits(piclist,gES("PicSmallA"),gES("PicSmallB"))
            Dim centrespicary() As String = Collect.StrSplits(piclist,gES("PicCentreA"),gES("PicCentreB"))
            If gES("PicCentreRA") <> "" Then
                centrespicary = Collect.SpecialLinks(centrespicary,gES("PicCentreRA"),gES("PicCentreRB"))
            End If
            Dim bigpicary() As String = Collect.StrSplits(piclist,gES("PicBigA"),gES("PicBigB"))
            If gES("PicBigRA") <> "" Then
                bigpicary = Collect.SpecialLinks(bigpicary,gES("PicBigRA"),gES("PicBigRB"))
            End If
            smallpicary = Collect.array_unique(Collect.paseAbsURI(smallpicary,url))
            ' UBound gives the last index, so an empty group yields -1.
            Dim spxs As String = UBound(smallpicary)
            centrespicary = Collect.array_unique(Collect.paseAbsURI(centrespicary,url))

            Dim morepicxs As String = UBound(centrespicary)
            bigpicary = Collect.array_unique(Collect.paseAbsURI(bigpicary,url))
            Dim bigpicxs As String = UBound(bigpicary)

            ' Counts are compared after duplicates are removed, so 3 small, 3 medium and 2 large
            ' links stop the run.
            If  spxs = morepicxs  And morepicxs = bigpicxs Then
                ' Equal but empty groups leave the text empty.
                If spxs>- 1 Then
                    text = ""
                    Fun.echo("正在截取<font color=red>"& spxs+1 &"</font>页面上的图片。请稍候...<br />")
                    For i As Integer=0 To spxs
                        ' Pictures are paired by index, so all three groups must list them in the
                        ' same order. Each entry holds large, medium and small, split by
                        ' [taldebex:2] and ended by [taldebex:3].
                        text = text & bigpicary(i)&"[taldebex:1]颜色[taldebex:1]宽[taldebex:1]高[taldebex:2]"& centrespicary(i)&"[taldebex:1]颜色[taldebex:1]宽[taldebex:1]高[taldebex:2]"& smallpicary(i)&"[taldebex:1]颜色[taldebex:1]宽[taldebex:1]高[taldebex:3]"
                    Next
                End If
            Else
                Fun.die("大图片组与小图片组的数目不相等")
                Return ""
            End If
        Else
            ' Without a list region only picurl is used, which stays empty when picB is not set.
            text = picurl & "[taldebex:1]颜色[taldebex:1]宽[taldebex:1]高[taldebex:3]"
        End If
        Return text
    End Function
End Class
