' Admin handlers for the shop. They save customer address records, record a payment for an order,
' update an order's contact and invoice details, and add, edit or delete delivery types.
' Template.Arr holds the action name and target id. Every handler reads posted form fields and
' builds SQL with "{pre}" column and table prefixes. Text goes through SafeSqlText and ids through
' SafeSqlIds. The handler runs the SQL with conn.db and then sends the user back to the referring
' page with Fun.alertMsg.
Imports System.Web

Partial Class shop

    Sub ShopUserOrderSave()
        Dim UserAddress As String = "", Valuestr As String = ""
        Dim ArrField(), ArrProvince() As String
        Dim n As Integer, Province As String
        Province = ""

        ' One pass builds two strings in ArrField order: "col='val'" pairs for the update and a
        ' bare value list for the insert. A posted ContactMan of Li adds {pre}ContactMan='Li' to
        ' UserAddress and 'Li' to Valuestr.
        ArrField = Split("ContactMan,Address,Zip,Mobile,Email,QQ,Phone,UserName", ",")
        For n = 0 To UBound(ArrField)

            If n = 0 Then
                UserAddress = "{pre}" & ArrField(n) & "='" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
                Valuestr = "'" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
            Else
                UserAddress = UserAddress & ",{pre}" & ArrField(n) & "='" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
                Valuestr = Valuestr & ",'" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
            End If
        Next
        ' Province is stored as prov, town, city in that order, joined by "[taldebex:1]".
        ' DoModifyInfoSave writes the same format.
        ArrProvince = Split("prov,town,city", ",")
        For n = 0 To UBound(ArrProvince)
            If n = 0 Then
                Province = HttpContext.Current.Request.Form(ArrProvince(n))
            Else
                Province = Province & "[taldebex:1]" & HttpContext.Current.Request.Form(ArrProvince(n))
            End If
        Next
        ' Template.Arr(1) selects the statement. Any value other than edit or add runs no SQL but
        ' still shows the success message.
        Select Case Template.Arr(1).ToString
            Case "edit"
                conn.db("update {pre}ShopUserOrder set " & UserAddress & ",{pre}Province='" & SafeSqlText(Province) & "' where {pre}id=" & SafeSqlIds(Template.Arr(2)), "execute")
            Case "add"
                ' The column list joins ArrField with ",{pre}", and the literal "{pre}" in front
                ' prefixes the first column. This matches Valuestr position by position, and
                ' Province comes last in both lists.
                conn.db("insert into {pre}ShopUserOrder({pre}" & Join(ArrField, ",{pre}") & ",{pre}Province)values (" & Valuestr & ",'" & SafeSqlText(Province) & "')", "execute")
        End Select
        Fun.alertMsg("恭喜，信息修改成功！", Fun.getRefer)
    End Sub

    Sub DoPayMoney()
        Dim f_TotalPrice, f_FromMoney, f_ToMoney, PayDate, OrderID, Remark, SendMailToUser, SendMessageToUser As String
        Dim rs, rs_cart As Object
        OrderID = Template.Arr(1)
        ' An empty route id becomes "0" so the SQL below still has a value.
        If OrderID = "" Then OrderID = 0
        PayDate = Fun.getForm("PayDate", "post")
        Remark = Fun.getForm("Remark", "post")
        If Remark = "" Then Remark = "收到货款费用，订单号：" & OrderID
        SendMessageToUser = Fun.getForm("SendMessageToUser", "post")
        SendMailToUser = Fun.getForm("SendMailToUser", "post")
        If Not IsDate(PayDate) Then conn.die("支付日期格式有误")

        If Not conn.db("Select {pre}PayToUser From {pre}Order Where {pre}Paytouser=1 and {pre}OrderID='" & SafeSqlText(OrderID) & "'", "execute").eof Then conn.die("对不起，该订单已支付过。不能重复支付!")

        ' The inner lookup turns the OrderID into the order's numeric id. If no order matches, Val
        ' of "" gives 0 and no items come back. The inner join skips items whose product row is
        ' gone.
        rs_cart = conn.db("select a.{pre}TotalPrice from {pre}orderitem a inner join {pre}product b on a.{pre}proid=b.{pre}id where a.{pre}orderid=" & Val(conn.db("select {pre}id from {pre}Order where {pre}OrderID=?", "count", OrderID) & ""), "records3")

        While Not rs_cart.eof
            ' The admin account is looked up again for every item. If none exists, that item moves
            ' no money.
            rs = conn.db("select top 1 {pre}Name,{pre}RealName from {pre}user where {pre}name='admin'", "records1")
            If Not rs.eof Then
                f_TotalPrice = rs_cart(0)
                ' Multiplying by 100 and then dividing by 100 keeps the amount unchanged. An item
                ' total of 25.5 gives a FromMoney of 25.5 and a ToMoney of 0, so the full item
                ' total is passed on.
                f_FromMoney = f_TotalPrice * 100 / 100
                f_ToMoney = f_TotalPrice - f_FromMoney
                admin.MoneyInOrOut(rs(0), rs(1), f_FromMoney, 4, 1, PayDate, OrderID, Fun.rCookie("pre_username"), Remark, 0, 0, 0)
            End If
            rs.close()

            rs_cart.movenext()
        End While
        rs_cart.close() : rs_cart = Nothing
        rs = Nothing
        ' The flag is set only after every item has been processed.
        conn.db("Update {pre}Order Set {pre}PayToUser=1 where {pre}orderid='" & SafeSqlText(OrderID) & "'", "execute")
        Fun.alertMsg("恭喜你！,已将货款支付给卖方!", Fun.getRefer)
    End Sub

    Sub ShopUserOrderDel()
        conn.db("Delete from {pre}ShopUserOrder where {pre}id=" & SafeSqlIds(Template.Arr(1)), "execute")
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Sub DoModifyInfoSave()
        Dim ArrField() As String
        Dim n As Integer
        Dim Province, Valuestr, ValueInt As String
        Dim ValuestrInt As String = ""
        Valuestr = ""
        ArrField = Split("ContactMan,Address,Zip,Mobile,Email,QQ,Phone,ToCity,InvoiceContent,InvoiceCode,InvoiceAddress,InvoiceTel,InvoiceBank,InvoiceBankCard,Remark", ",")
        For n = 0 To UBound(ArrField)
            If n = 0 Then
                Valuestr = "{pre}" & ArrField(n) & "='" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
            Else
                Valuestr = Valuestr & ",{pre}" & ArrField(n) & "='" & SafeSqlText(HttpContext.Current.Request.Form(ArrField(n))) & "'"
            End If
        Next
        ArrField = Split("PaymentType,DeliverType,NeedInvoice", ",")
        For n = 0 To UBound(ArrField)
            ' SafeSqlIds keeps only digits, commas and minus signs, so "2x" becomes 2. An empty
            ' result becomes 0, which keeps the numeric assignment valid.
            ValueInt = SafeSqlIds(HttpContext.Current.Request.Form(ArrField(n)))
            If ValueInt = "" Then ValueInt = 0
            ' Each pair starts with a comma, so this string appends straight after Valuestr.
            ValuestrInt = ValuestrInt & ",{pre}" & ArrField(n) & "=" & ValueInt
        Next
        Province = HttpContext.Current.Request.Form("prov") & "[taldebex:1]" & HttpContext.Current.Request.Form("town") & "[taldebex:1]" & HttpContext.Current.Request.Form("city")

        ' The text fields, the numeric fields and the province are all written in one update.
        conn.db("update {pre}Order set " & Valuestr & ValuestrInt & ",{pre}province='" & SafeSqlText(Province) & "' where {pre}id=" & SafeSqlIds(Template.Arr(1)), "execute")

        Fun.alertMsg("恭喜，信息修改成功！", Fun.getRefer)
    End Sub

    Sub DeliveryType() '发货方式名称
        Select Case Template.Arr(1).ToString
            Case "edit" '修改
                Dim rs As Object, sql As String
                ' pre_id is the posted id list, such as "3,5". Each row's new values come from
                ' fields named with that row's id, such as Name3 and orderid3.
                sql = "select {pre}id,{pre}name,{pre}orderid,{pre}enname from {pre}DeliveryType where {pre}ID in(" & SafeSqlIds(Fun.getForm("pre_id", "post")) & ")"
                rs = conn.db(sql, "records3")
                While Not rs.eof
                    rs(1) = Fun.getForm("Name" & rs(0), "post")
                    rs(2) = Fun.getForm("orderid" & rs(0), "post")
                    rs(3) = Fun.getForm("enname" & rs(0), "post")
                    ' Each row's changes are written back before moving to the next row.
                    rs.update()
                    rs.movenext()
                End While
                rs.close() : rs = Nothing
                ' Clearing every default before setting the chosen one leaves at most one default
                ' row. Reversing these two statements would wipe out the new default. With no
                ' isDefault posted the current default stays.
                If SafeSqlIds(Fun.getForm("isDefault", "post")) <> "" Then
                    conn.db("update {pre}DeliveryType Set {pre}isDefault=0", "execute")
                    conn.db("update {pre}DeliveryType Set {pre}IsDefault=1 Where {pre}ID=" & SafeSqlIds(Fun.getForm("isDefault", "post")), "execute")
                End If
            Case "add" '添加
                Dim name, enname, orderid As String
                name = HttpContext.Current.Request.Form("name")
                If name = "" Then conn.die("请输入付款方式名!")
                enname = HttpContext.Current.Request.Form("enname")
                If enname = "" Then conn.die("加收费用必须用数字!")
                orderid = HttpContext.Current.Request.Form("orderid")
                ' A missing sort value is stored as 0.
                If orderid = "" Then orderid = 0
                conn.db("Insert into {pre}DeliveryType({pre}Name,{pre}enname,{pre}orderid)values('" & SafeSqlText(name) & "','" & SafeSqlText(enname) & "'," & SafeSqlIds(orderid) & ")", "execute")
            Case "del" '删除
                Dim pre_id As String
                ' An id in the route takes precedence. Otherwise the posted id list is used.
                If Template.Arr(2) = "" Then pre_id = Fun.getForm("pre_id", "post") Else pre_id = Template.Arr(2)
                conn.db("Delete from {pre}DeliveryType where {pre}id in(" & SafeSqlIds(pre_id) & ")", "execute")
        End Select
        Fun.alertMsg("", Fun.getRefer)
    End Sub

    Private Function SafeSqlText(ByVal value As Object) As String
        ' Appending "" turns Nothing into an empty string. Doubling each quote keeps the value
        ' inside one SQL literal, so O'Neil becomes O''Neil.
        Return CStr(value & "").Replace("'", "''")
    End Function

    Private Function SafeSqlIds(ByVal value As Object) As String
        Dim result As String = ""
        For Each ch As Char In CStr(value & "")
            ' Every other character is dropped, so "12,a3" becomes "12,3".
            If (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = ","c OrElse ch = "-"c Then result &= ch
        Next
        Return result
    End Function
End Class
