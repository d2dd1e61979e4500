Imports Xunit

Public Class SettingsTests
    ' Every setting is read through parseAttr.
    <Fact>
    Public Sub ParseAttrKeepsQuotedValuesAndLetsTheLaterKeyWin()
        ' Key lookup ignores case: CacheTime=7 replaces cacheTime=5, the quoted value keeps its =
        ' and space, and 'note adds no key.
        Dim attr = New MainClass.MainClass_Fun().parseAttr("siteName=""My site=1"" cacheTime=5 'note" & vbCrLf & "CacheTime=7")
        Assert.Equal("My site=1", attr("siteName"))
        Assert.Equal("7", attr("cachetime"))
        Assert.Equal(2, attr.Count)
    End Sub
End Class
