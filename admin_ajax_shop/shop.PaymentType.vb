' Handles shop admin requests for payment types, order items and product lists. PaymentType picks
' edit, add or delete from Template.Arr(1). doModifyProductSave saves edited order-item rows.
' GetPackagePro writes product option tags filtered by keyword and price. SQL is sent through
' conn.db with {pre} prefixes, and numeric values and id lists pass through SafeSqlNumbers first.
' PaymentType and doModifyProductSave end by calling Fun.alertMsg with the referring page.
Imports System.Web

Partial Public Class shop

    Sub PaymentType()
        Select Case Template.Arr(1).ToString
            Case "edit"
                Dim sql As String, rs
                ' pre_id is a comma list of row ids. Each row found takes its new values from
                ' posted fields named with its id appended, so row 7 reads Name7, Discount7 and
                ' OrderID7.
                sql = "select {pre}id,{pre}Name,{pre}Discount,{pre}orderid from {pre}PaymentType where {pre}ID in(" & SafeSqlNumbers(Fun.getForm("pre_id", "post")) & ")"
                rs = conn.db(sql, "records3")
                Do While Not rs.eof
                    rs(1) = Fun.getForm("Name" & rs(0), "post")
                    rs(2) = Fun.getForm("Discount" & rs(0), "post")
                    rs(3) = Fun.getForm("OrderID" & rs(0), "post")
                    rs.update()
                    rs.movenext
                Loop
                rs.close : rs = Nothing
                ' Clears every default flag before setting the posted one, so at most one row
                ' stays default; if isDefault matches no id, none is default. With no isDefault
                ' posted the current default stays.
                If SafeSqlNumbers(Fun.getForm("isDefault", "post")) <> "" Then
                    conn.db("update {pre}PaymentType Set {pre}isDefault=0", "execute")
                    conn.db("update {pre}PaymentType Set {pre}IsDefault=1 Where {pre}ID=" & SafeSqlNumbers(Fun.getForm("isDefault", "post")), "execute")
                End If
            Case "add"
                Dim tName, discount, OrderID As String
                tName = HttpContext.Current.Request.Form("TypeName")
                ' An empty name or discount calls conn.die with a message. A blank OrderID becomes
                ' 0 so the insert still gets a number.
                If tName = "" Then
                    conn.die("请输入付款方式名!")
                End If
                discount = HttpContext.Current.Request.Form("Discount")
                If discount = "" Then
                    conn.die("加收费用必须用数字!")
                End If
                OrderID = HttpContext.Current.Request.Form("OrderID")
                If OrderID = "" Then
                    OrderID = 0
                End If
                ' The name is quoted by doubling single quotes. The discount and order id keep
                ' only digits, commas, periods and minus signs.
                conn.db("Insert into {pre}PaymentType({pre}Name,{pre}Discount,{pre}orderid)values('" & Replace(tName, "'", "''") & "'," & SafeSqlNumbers(discount) & "," & SafeSqlNumbers(OrderID) & ")", "execute")
            Case "del"
                Dim idArr As String
                ' Ids come from Template.Arr(2) when it is set, otherwise from the posted pre_id
                ' list. This lets both a single-row link and a bulk form delete.
                If Template.Arr(2) = "" Then
                    idArr = Fun.getForm("pre_id", "post")
                Else
                    idArr = Template.Arr(2)
                End If
                conn.db("Delete from {pre}PaymentType where {pre}id in(" & SafeSqlNumbers(idArr) & ")", "execute")
        End Select
        ' Runs after every branch, including an unmatched action, passing an empty message and the
        ' referring page.
        Fun.alertMsg("", Fun.getRefer())
    End Sub


    Sub doModifyProductSave()
        Dim sql As String, rs
        ' Uses the same per-id pattern as the payment-type edit, reading Amount, PriceOriginal,
        ' RealPrice and AttributeCart with the row id appended.
        sql = "select {pre}id,{pre}amount,{pre}priceOriginal,{pre}realprice,{pre}AttributeCart from {pre}orderitem where {pre}ID in(" & SafeSqlNumbers(Fun.getForm("pre_id", "post")) & ")"
        rs = conn.db(sql, "records3")
        Do While Not rs.eof
            rs(1) = Fun.getForm("Amount" & rs(0), "post")
            rs(2) = Fun.getForm("PriceOriginal" & rs(0), "post")
            rs(3) = Fun.getForm("RealPrice" & rs(0), "post")
            rs(4) = Fun.getForm("AttributeCart" & rs(0), "post")
            rs.update()
            rs.movenext
        Loop
        rs.close
        rs = Nothing
        Fun.alertMsg("恭喜，订单商品修改成功", Fun.getRefer())
    End Sub

    Sub GetPackagePro()
        Dim Keywords, strType, priceStart, priceEnd, sqlWhere, sql As String
        Dim rs
        Keywords = Template.Arr(1)
        strType = Template.Arr(3)
        priceStart = Template.Arr(4)
        ' Blank price bounds become 0 before they enter the filter.
        priceStart = IIf(priceStart = "", 0, priceStart)
        priceEnd = Template.Arr(5)
        priceEnd = IIf(priceEnd = "", 0, priceEnd)
        sqlWhere = " where {pre}recycle=0"
        If Keywords <> "" Then sqlWhere = sqlWhere & " and {pre}name like '%" & Replace(Keywords, "'", "''") & "%'"
        ' Type 1 bounds price, 2 bounds PriceOriginal and 3 bounds PriceMember, while other values
        ' add no price bound. For example, type 1 with bounds 5 and 20 adds price>=5 and
        ' price<=20.
        If Val(strType) <> 0 Then
            Select Case strType
                Case 1
                    sqlWhere = sqlWhere & " and {pre}price>=" & SafeSqlNumbers(priceStart) & " and {pre}price<=" & SafeSqlNumbers(priceEnd)
                Case 2
                    sqlWhere = sqlWhere & " and {pre}PriceOriginal>=" & SafeSqlNumbers(priceStart) & " and {pre}PriceOriginal<=" & SafeSqlNumbers(priceEnd)
                Case 3
                    sqlWhere = sqlWhere & " and {pre}PriceMember>=" & SafeSqlNumbers(priceStart) & " and {pre}PriceMember<=" & SafeSqlNumbers(priceEnd)
            End Select
        End If
        ' Returns at most 30 products that are not recycled, newest id first.
        sql = "select top 30 {pre}id,{pre}name from {pre}product" & sqlWhere & " order by {pre}id desc"
        rs = conn.db(sql, "records1")
        While Not rs.eof
            Fun.echo("<option value='" & rs(0) & "'>" & rs(1) & "</option>")
            rs.MoveNext
        End While
        rs.Close
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Keeps only digits, commas, periods and minus signs, so "12, 3a" becomes "12,3" and Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Function SafeSqlNumbers(ByVal value As Object) As String
        Dim text As String = If(value Is Nothing, "", value.ToString())
        Dim result As New System.Text.StringBuilder()
        For Each ch As Char In text
            If (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = ","c OrElse ch = "."c OrElse ch = "-"c Then
                result.Append(ch)
            End If
        Next
        Return result.ToString()
    End Function

End Class
