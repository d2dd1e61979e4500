Imports System.Drawing
Imports Xunit

' The picture jobs of 010 content, 006's DownloadPic and 016's GenerateImages, run through the site on
' pictures the site itself serves at /pics/.
<Collection("site")>
Public Class PictureTests
    Private ReadOnly Site As Site
    ''' <summary>
    ''' This is the end message of the download jobs. A run with nothing left to do answers with it
    ''' alone, as the empty-set test checks with Equal.
    ''' </summary>
    Private Const Done As String = "恭喜，所有资源库图片已经成功下载到本地"

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ' Writes a w x h picture of random colours (black with black set) under the web root; gives its bytes.
    Private Function Picture(ByVal rel As String, ByVal w As Integer, ByVal h As Integer, Optional ByVal black As Boolean = False) As Byte()
        ' Random is seeded with w*h, so pictures of the same size get the same colours on every
        ' run.
        Dim target = Path.Combine(Site.Root, rel), r As New Random(w * h)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        Using b As New Bitmap(w, h)
            For x = 0 To w - 1
                For y = 0 To h - 1
                    b.SetPixel(x, y, If(black, Color.Black, Color.FromArgb(r.Next(256), r.Next(256), r.Next(256))))
                Next
            Next
            ' The format follows the extension: .png is saved as PNG and anything else as JPEG.
            b.Save(target, If(rel.EndsWith(".png"), Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
        End Using
        ' The bytes are read back from disk so that a downloaded copy can be compared byte for
        ' byte with what the site serves.
        Return File.ReadAllBytes(target)
    End Function

    Private Function Url(ByVal name As String) As String
        ' The absolute address makes the jobs fetch the picture over HTTP from the site itself.
        Return Site.Url("/pics/" & name)
    End Function

    Private Function Images(ByVal rel As String) As String
        Return Site.TemplateFile("images", rel)
    End Function

    Private Function SizeOf(ByVal rel As String) As String
        ' Using releases the file as soon as its size is read, so later tests can overwrite it.
        Using img = Image.FromFile(Images(rel))
            Return img.Width & "x" & img.Height
        End Using
    End Function

    Private Function Pic(ByVal table As String, ByVal id As Integer) As String
        Return CStr(Site.Scalar("select cms_pic from cms_" & table & " where cms_id=" & id))
    End Function

    <Fact>
    Public Sub DownNewsPicStoresEachPictureByMonthAndKeepsAMissingAddress()
        Dim a = Picture("pics/n1.jpg", 60, 40), b = Picture("pics/n2.png", 30, 30)
        ' Row 1's cms_pic holds two entries split by [taldebex:2], with fields split by
        ' [taldebex:1] and an end mark of [taldebex:3]; the second address carries a ?v=1 query.
        ' Row 2 points at a picture that does not exist.
        Site.Execute("delete from cms_news; insert into cms_news(cms_id,cms_pic,cms_datetime) values (1,'" & Url("n1.jpg") & "[taldebex:1]red[taldebex:2]" & Url("n2.png") & "?v=1[taldebex:3]','2024-05-03 10:11:12'),(2,'" & Url("none.jpg") & "','2024-05-03')")
        Dim shown = Site.Request("content", "DownNewsPic")
        Assert.Contains("图片（" & Url("none.jpg") & "）地址无效！", shown)
        Assert.EndsWith(Done, shown)
        ' Each picture is stored under news, then the year and month of cms_datetime, then the row
        ' id, and is named by its entry number. The extension is kept and the ?v=1 query is
        ' dropped, while the text between the marks stays as it was.
        Assert.Equal("news/202405/1/1.jpg[taldebex:1]red[taldebex:2]news/202405/1/2.png[taldebex:3]", Pic("news", 1))
        ' An address that cannot be fetched stays in cms_pic unchanged.
        Assert.Equal(Url("none.jpg"), Pic("news", 2))
        Assert.Equal(a, File.ReadAllBytes(Images("news/202405/1/1.jpg")))
        Assert.Equal(b, File.ReadAllBytes(Images("news/202405/1/2.png")))
    End Sub

    <Fact>
    Public Sub DownPhotoPicStoresThePictureByMonth()
        Picture("pics/p.jpg", 40, 30)
        Site.Execute("delete from cms_photo; insert into cms_photo(cms_id,cms_pic,cms_datetime) values (5,'" & Url("p.jpg") & "','2023-12-01')")
        Assert.EndsWith(Done, Site.Request("content", "DownPhotoPic"))
        Assert.Equal("photo/202312/5/1.jpg", Pic("photo", 5))
        Assert.True(File.Exists(Images("photo/202312/5/1.jpg")))
    End Sub

    <Fact>
    Public Sub DownVideoPicDownloadsInTheCollectorsLayout()
        Picture("pics/v.jpg", 40, 30)
        ' In this layout the name comes before {taldebex:##} and the size after {taldebex:#}; only
        ' the address between them is replaced.
        Site.Execute("delete from cms_video; insert into cms_video(cms_id,cms_pic,cms_datetime) values (7,'red{taldebex:##}" & Url("v.jpg") & "{taldebex:#}40x30','2022-02-02')")
        Assert.EndsWith(Done, Site.Request("content", "DownVideoPic"))
        Assert.Equal("red{taldebex:##}video/202202/7/1.jpg{taldebex:#}40x30", Pic("video", 7))
        Assert.True(File.Exists(Images("video/202202/7/1.jpg")))
    End Sub

    <Fact>
    Public Sub NewsDesPicDownReplacesOnlyTheDownloadedPictures()
        Dim d = Picture("pics/d.jpg", 80, 60)
        ' Only the first tag is an absolute, reachable address. /keep.jpg is site-relative and the
        ' uppercase IMG tag points at a missing picture; '' is the SQL escape for one quote.
        Site.Execute("delete from cms_news; insert into cms_news(cms_id,cms_des) values (8,'<img src=""" & Url("d.jpg") & """> <img src=""/keep.jpg""> <IMG src=''" & Url("none.jpg") & "''>')")
        Dim shown = Site.Request("content", "NewsDesPicDown")
        Assert.Contains("图片(/template/default/images/news/des_8_1.jpg)下载成功", shown)
        Assert.Contains(Url("none.jpg") & "</a>）地址无效！", shown)
        Assert.EndsWith(Done, shown)
        ' Only the downloaded src is rewritten, to des_<id>_<n>.jpg under the news images folder.
        ' The other tags, including their quoting, stay as they were.
        Assert.Equal("<img src=""/template/default/images/news/des_8_1.jpg""> <img src=""/keep.jpg""> <IMG src='" & Url("none.jpg") & "'>", Site.Scalar("select cms_des from cms_news where cms_id=8"))
        Assert.Equal(d, File.ReadAllBytes(Images("news/des_8_1.jpg")))
    End Sub

    <Fact>
    Public Sub NewsDesPicWaterWatermarksEachPictureAndBlanksOneThatIsNone()
        ' The black picture makes any bright pixel come from the watermark, and bad.jpg holds text
        ' rather than a picture.
        Picture("pics/black.png", 120, 90, True)
        File.WriteAllText(Path.Combine(Site.Root, "pics", "bad.jpg"), "no picture")
        Site.Execute("delete from cms_news; insert into cms_news(cms_id,cms_des,cms_datetime) values (9,'<img src=""/pics/black.png""><img src=""/pics/bad.jpg"">','2024-07-05')")
        ' The settings are restored in Finally, before the assertions, so a failed check cannot
        ' leave the watermark on.
        Dim settings = Site.SetConfig("waterMark", "1", "waterMarkFont", "Site")
        Try
            Assert.EndsWith(Done, Site.Request("content", "NewsDesPicWater"))
        Finally
            File.WriteAllText(Site.ConfigFile, settings)
        End Try
        ' The watermarked copy is saved as PNG in the month's _water folder and named <id>_<n>.
        ' The src of the picture that could not be read is blanked.
        Assert.Equal("<img src=""/template/default/images/news/202407_water/9_1.png""><img src="""">", Site.Scalar("select cms_des from cms_news where cms_id=9"))
        ' The original is kept in the _bak folder as a JPEG at its full 120x90.
        Assert.Equal("120x90", SizeOf("news/202407_bak/9_1.jpg"))
        Using water As New Bitmap(Images("news/202407_water/9_1.png"))
            ' Pixel (5,5) stays black, so the picture is not covered. Range(60,59) and
            ' Range(70,19) scan x 60 to 118 and y 70 to 88, the lower right of the 120x90 picture,
            ' where some red value must pass 200.
            Assert.Equal(0, water.GetPixel(5, 5).R)
            Assert.Contains(Enumerable.Range(60, 59).SelectMany(Function(x) Enumerable.Range(70, 19).Select(Function(y) water.GetPixel(x, y).R)), Function(c) c > 200)
        End Using
    End Sub

    <Fact>
    Public Sub PhotoPicWaterGoesPageByPage()
        Picture("pics/w.jpg", 40, 30)
        ' This builds six rows, ids 11 to 16, all sharing one picture. Their cms_Addtime runs from
        ' day 1 to day 6 of one month, while cms_datetime is the same for all of them.
        Site.Execute("delete from cms_photo; insert into cms_photo(cms_id,cms_pic,cms_Addtime,cms_datetime) values " & String.Join(",", Enumerable.Range(1, 6).Select(Function(i) "(" & 10 + i & ",'/pics/w.jpg','2020-01-0" & i & "','2020-01-01')")))
        ' Six rows do not fit on the first page, so the answer sends the browser on to page 2.
        Assert.Contains("location.href='?PhotoPicWater//2.html'", Site.Request("content", "PhotoPicWater"))
        Assert.EndsWith("恭喜，所有资源库图片已经处理成功", Site.Request("content", "PhotoPicWater//2"))
        ' Taking min and max over every row shows that both the first row, 11, and the last, 16,
        ' were rewritten into the _water folder.
        Assert.Equal("photo/202001_water/11_1_1.png photo/202001_water/16_1_1.png", Site.Scalar("select min(cms_pic)||' '||max(cms_pic) from cms_photo"))
        Assert.Equal("40x30", SizeOf("photo/202001_water/11_1_1.png"))
        Assert.True(File.Exists(Images("photo/202001_bak/16_1_1.jpg")))
    End Sub

    <Fact>
    Public Sub MakeThumbnailPutsEachThumbnailAndItsSizeInPlace()
        Picture("pics/t.jpg", 120, 90)
        Site.Execute("delete from cms_photo; insert into cms_photo(cms_id,cms_pic,cms_datetime) values (21,'/pics/t.jpg[taldebex:1]red[taldebex:2]/pics/none.jpg[taldebex:3]','2020-03-01')")
        ' The thumbnail goes to a folder named after the month and 60x45. The first entry's name
        ' field gains 60 and 45 as two more [taldebex:1] fields, and the missing picture's entry
        ' is left untouched.
        Assert.EndsWith("全部搞定", Site.Request("content", "MakeThumbnail/60/45"))
        Assert.Equal("photo/202003_60x45/21_1_1.jpg[taldebex:1]red[taldebex:1]60[taldebex:1]45[taldebex:2]/pics/none.jpg[taldebex:3]", Pic("photo", 21))
        Assert.Equal("60x45", SizeOf("photo/202003_60x45/21_1_1.jpg"))
    End Sub

    <Fact>
    Public Sub SetFirstImgSizeSizesTheFirstPictureAndSkipsOtherLayouts()
        Picture("template/default/images/video/s.jpg", 120, 90)
        ' Row 31 is in the {taldebex:##} layout with two pictures, and row 32 is in the
        ' [taldebex:n] layout. Row 33 names a picture that does not exist.
        Site.Execute("delete from cms_video; insert into cms_video(cms_id,cms_pic,cms_datetime) values (31,'red{taldebex:##}video/s.jpg{taldebex:#}x{taldebex:##}b.jpg{taldebex:#}x','2021-01-01'),(32,'video/s.jpg[taldebex:1][taldebex:2][taldebex:3]','2021-01-01'),(33,'blue{taldebex:##}none.jpg{taldebex:#}x','2021-01-01')")
        Assert.EndsWith("全部搞定", Site.Request("content", "SetFirstImgSize//1/80/60"))
        ' Only the first picture of row 31 is resized, and its size field becomes 80x60. The
        ' second entry, b.jpg, keeps its text.
        Assert.Equal("red{taldebex:##}video/202101_water/31_1_1.png{taldebex:#}80x60{taldebex:##}b.jpg{taldebex:#}x", Pic("video", 31))
        ' A row in the other layout is passed over as it stands.
        Assert.Equal("video/s.jpg[taldebex:1][taldebex:2][taldebex:3]", Pic("video", 32))
        ' A missing first picture loses its address and size text, leaving only the name and the
        ' mark.
        Assert.Equal("blue{taldebex:##}", Pic("video", 33))
        Assert.Equal("80x60", SizeOf("video/202101_water/31_1_1.png"))
        Assert.Equal("120x90", SizeOf("video/202101_bak/31_1_1.jpg"))
    End Sub

    <Fact>
    Public Sub ImportPhotoTakesTheFirstPictureOfTheBody()
        Site.Execute("delete from cms_news; insert into cms_news(cms_id,cms_des,cms_pic) values (41,'<p><img alt=x src=""/template/default/images/news/i.jpg""><img src=""/2.jpg""></p>','red{taldebex:##}old.jpg{taldebex:#}x')")
        ' The first img src inside the images folder has the /template/default/images/ prefix
        ' taken off and is appended as one more {taldebex:##} entry. The second img is ignored.
        Assert.EndsWith("恭喜，所有资源库图片已经导入成功。", Site.Request("content", "ImportPhoto/1/2"))
        Assert.Equal("red{taldebex:##}old.jpg{taldebex:#}x{taldebex:##}news/i.jpg{taldebex:#}x", Pic("news", 41))
        ' A group past the last one starts a new group (here the second).
        Site.Request("content", "ImportPhoto/2/1")
        ' Groups are split by {taldebex:###}, so asking for group 2 when only one exists opens it
        ' after the old group.
        Assert.EndsWith("{taldebex:#}x{taldebex:###}{taldebex:##}news/i.jpg{taldebex:#}x", Pic("news", 41))
    End Sub

    ' Downloaded bodies leave the set and the rest move up, so the chain reads a page again while it
    ' shrinks: every body past the first page is reached, and one whose picture is missing ends it.
    <Fact>
    Public Sub NewsDesPicDownReachesEveryBodyOfALongSet()
        Picture("pics/d.jpg", 80, 60)
        ' The recursive query inserts rows 1 to 7, each body holding one img tag of d.jpg. Row 6's
        ' address gains an x, so its picture is missing.
        Site.Execute("delete from cms_news; with recursive n(i) as (select 1 union all select i+1 from n where i<7)
            insert into cms_news(cms_id,cms_des) select i,'<img src=""" & Url("d.jpg") & "' || case when i=6 then 'x' else '' end || '"">' from n")
        Assert.EndsWith(Done, Site.Chain("content", "NewsDesPicDown"))
        ' Column joins the matching ids with spaces, so "6" means every other body had its http
        ' address rewritten.
        Assert.Equal("6", Site.Column("news", "cms_id", "cms_des like '%http://%'"))
    End Sub

    ' ImportPhoto and SetFirstImgSize asked for their next page forever when there was no row at all;
    ' NewsDesPicDown's set shrinks as it downloads, and it read past the end of the page it asked for,
    ' as the other paging jobs did on a page past the end.
    <Fact>
    Public Sub ChainsEndOnAnEmptySetOrAPagePastItsEnd()
        Site.Execute("delete from cms_news; delete from cms_video; delete from cms_photo")
        ' With no row at all, each job gives its end message on the first request.
        Assert.EndsWith("恭喜，所有资源库图片已经导入成功。", Site.Request("content", "ImportPhoto/1/1"))
        Assert.Equal("全部搞定", Site.Request("content", "SetFirstImgSize//1/80/60"))
        ' Two news bodies, one with a missing picture, and one video and one photo row all fit on
        ' page 1, so every request that follows asks for a page past the end.
        Site.Execute("insert into cms_news(cms_id,cms_des) values (42,'<img src=""" & Url("none.jpg") & """>'),(43,''); insert into cms_video(cms_id,cms_pic) values (44,'x'); insert into cms_photo(cms_id,cms_pic) values (45,'x')")
        Assert.Equal(Done, Site.Request("content", "NewsDesPicDown//2"))
        Assert.EndsWith("恭喜，所有资源库图片已经导入成功。", Site.Request("content", "ImportPhoto/1/1/2"))
        Assert.Equal(Done, Site.Request("content", "NewsDesPicWater//2"))
        ' Both answers must be the end message alone, so the two joined together equal it twice
        ' over.
        Assert.Equal("全部搞定全部搞定", Site.Request("content", "SetFirstImgSize//2/80/60") & Site.Request("content", "MakeThumbnail/60/45/2"))
    End Sub

    <Fact>
    Public Sub BatchAddImagesMakesAPhotoOfAnAlbum()
        ' The trip folder holds a 90x60 JPEG, a 30x30 PNG and, written next, a b.jpg that holds
        ' text rather than a picture.
        Picture("template/default/images/trip/a.jpg", 90, 60)
        Picture("template/default/images/trip/c.png", 30, 30)
        File.WriteAllText(Images("trip/b.jpg"), "no picture")
        Site.Execute("delete from cms_photo; insert into cms_photo(cms_id) values (51)")
        ' At a width of 60, the 90x60 picture is scaled by 60/90, giving 60x40.
        Assert.Equal("图片生成完成<br/>", Site.Request("content", "BatchAddImages/trip*/60//51"))
        ' The folder's month follows the picture file's last write time, so it is read from the
        ' file rather than from a fixed value. one is the empty field and end marks that follow
        ' each entry's address.
        Dim month = File.GetLastWriteTime(Images("trip/a.jpg")).ToString("yyyyMM"), one = "[taldebex:1][taldebex:1][taldebex:1][taldebex:2][taldebex:3]"
        ' Entries are numbered by position in the folder. b.jpg keeps an empty second entry and
        ' c.png becomes _3_1.
        Assert.Equal("photo/" & month & "_water/51_1_1.png" & one & one & "photo/" & month & "_water/51_3_1.png" & one, Pic("photo", 51))
        Assert.Equal("60x40", SizeOf("photo/" & month & "_water/51_1_1.png"))
        Assert.Equal("90x60", SizeOf("photo/" & month & "_bak/51_1_1.jpg"))
    End Sub

    <Fact>
    Public Sub DownloadPicSavesOrRewritesThePicturesOfATemplate()
        Dim d = Picture("pics/t1.jpg", 50, 40)
        ' The form pairs are: the HTML to scan, the text before and after each address, the part
        ' an address must hold to be taken, the folder to download into, and the prefix for
        ' rewritten addresses.
        Dim form = {"pre_Code", "<img src=""" & Url("t1.jpg") & """><img src=""" & Url("none.jpg") & """><img src=""/x.gif"">", "picA", "src=""", "picB", """", "condition", "/pics/", "DownloadURL", "dl/", "ReplaceURL", "/img/"}
        ' The /code form only rewrites: each /pics/ address loses its host and moves under
        ' /img/dl/. /x.gif does not hold /pics/ and stays as it is.
        Assert.Equal("<img src=""/img/dl/pics/t1.jpg""><img src=""/img/dl/pics/none.jpg""><img src=""/x.gif"">", Site.Request("template", "DownloadPic/code", form))
        Dim shown = Site.Request("template", "DownloadPic", form)
        Assert.Contains("</a>图片下载成功", shown)
        Assert.Contains(Url("none.jpg") & "</a> 的图片地址无效", shown)
        Assert.EndsWith("下载完成", shown)
        Assert.Equal(d, File.ReadAllBytes(Images("dl/pics/t1.jpg")))
        ' A picture that cannot be fetched leaves no file behind.
        Assert.False(File.Exists(Images("dl/pics/none.jpg")))
    End Sub

    <Fact>
    Public Sub GenerateImagesFitsThePictureInTheSizeAndStaysInImages()
        Picture("template/default/images/gen/g.jpg", 90, 60)
        Dim name = Site.Request("ajax", "action=GenerateImages&W=45&H=45&PathPic=gen/g.jpg")
        ' The name is a numeric PNG in a folder named after the requested size.
        Assert.Matches("^45x45/\d+\.png$", name)
        ' The 90x60 picture is fitted into 45x45 by the smaller scale, 45/90, giving 45x30 with
        ' its shape kept.
        Assert.Equal("45x30", SizeOf(name))
        ' A PathPic that climbs out of the images folder gets an empty answer.
        Assert.Equal("", Site.Request("ajax", "action=GenerateImages&W=45&H=45&PathPic=../../../inc/inc.config"))
    End Sub
End Class
