' Saves bundle-sale pairs for a product and writes static HTML pages for products. addBundleSale
' reads a posted list of "id|price" entries and inserts or updates one ShopBundleSale row per
' entry. ProductMakeArticle selects the requested products that are not recycled and passes each
' id to ProductArticle, which renders the product template and writes it to
' product/article/{id}.html.
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class content

    '添加配套商品
    Public Sub addBundleSale(ID As Integer)
        Dim KBProList As String, i As Integer, kbp As String(), kbPro As String(), rs As Object
        KBProList = Fun.getForm("KBProList", "post")
        If Not Fun.IsNul(KBProList) Then
            ' Spaces are stripped first, so "5 | 20, 6|30" splits into the entries "5|20" and
            ' "6|30".
            KBProList = Replace(KBProList, " ", "")
            kbPro = Split(KBProList, ",")
            For i = 0 To UBound(kbPro)
                kbp = Split(kbPro(i), "|")
                rs = conn.db("Select top 1 {pre}ProID,{pre}KBProID,{pre}KBPrice From {pre}ShopBundleSale Where {pre}KBProID=" & Regex.Replace(kbp(0), "[^0-9]", "") & " And {pre}ProID=" & ID, "records3")
                ' A matching row is updated in place, so posting the same pair again changes its
                ' price without adding a duplicate row.
                If rs.Eof Then rs.AddNew
                rs(0) = ID
                rs(1) = kbp(0)
                rs(2) = kbp(1)
                rs.Update
                rs.Close
                rs = Nothing
            Next
        End If
    End Sub
    '生成单个产品
    Public Sub ProductMakeArticle(ids As String)
        Dim rs As Object, sql As String
        ' Only digits and commas are kept for the IN list, so "3, 7a" becomes "3,7".
        If ids IsNot Nothing Then ids = Regex.Replace(ids, "[^0-9,]", "")
        sql = "select {pre}id from {pre}product where {pre}recycle=0 and {pre}id in(" & ids & ")"
        rs = conn.db(sql, "records1")
        Do While Not rs.EOF
            ProductArticle(rs(0))
            rs.movenext
        Loop
        rs = Nothing
    End Sub
    Public Sub ProductArticle(id As Integer)
        Dim Path As String
        Path = "/" & Template.sitePath & "product/article/" & id & ".html"
        Template.requestArrey("product/article/" & id, 11)
        ' Parsing follows requestArrey for this id, and createTextFile then writes the
        ' Template.Content this produces.
        Template.parseIndex("/" & Template.sitePath & "template/" & Template.defaultTemplate & "/" & Template.templateFileFolder & "/" & Template.ProductTemplatePath)
        Template.createTextFile(Template.Content, Path, "")
        Fun.echo("已生成内容页：<a href='" & Path & "' target=""_blank"">" & Path & "</a><br/>")
    End Sub

End Class
