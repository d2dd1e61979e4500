' Moves a batch of posted news IDs into one category by sanitizing both inputs, updating matching
' rows, logging the change and redirecting back.
Partial Public Class content

	'新闻批量移动分类
    Sub NewsSetType()
        Dim type_ID, NewsID As String
        type_ID = Fun.getForm("movetype","post")
        NewsID = Fun.replaceStr(Fun.getForm("pre_id","post")," ","")
        ' Keeps only digits and commas and trims edge commas, so "3,5x,7," becomes "3,5,7".
        If NewsID IsNot Nothing Then NewsID = System.Text.RegularExpressions.Regex.Replace(NewsID, "[^0-9,]", "").Trim(","c)
        if Fun.isNul(NewsID) Then Fun.die("请选择需要移动分类的数据")
        Dim typeNum As Integer
        If Not Integer.TryParse(type_ID, typeNum) Then Fun.die("请选择需要移动到的分类")
        ' The parsed integer replaces the raw text, so only a number reaches the SQL.
        type_ID = typeNum.ToString()

        conn.db("update {pre}news set {pre}type="&type_ID &" where {pre}id in("&NewsID &")","execute")
        admin.InsertLog(1,"数据→新闻管理→批量移动（将新闻ID为:["&NewsID &"]的新闻移动到分类ID为:["&type_ID &"]下）")
        Fun.alertMsg("",Fun.getRefer())
    End Sub

End Class
