' Adds chosen products to an order and records the shipment of an order, for admin requests. Both
' routines read their IDs from Template.Arr and stop with a message on bad input. ProAddToOrder
' loads the products and writes one order item row for each product the order lacks.
' DoDeliverGoods validates the posted delivery form, marks the order as delivered and writes a
' matching delivery log row.
Imports System.Text.RegularExpressions

Partial Public Class shop

    '将选中的商品加入到订单
    Sub ProAddToOrder()
        Dim OrderID As String = Template.Arr(1), Proids As String = Template.Arr(2)
        If Proids = "" Then conn.die("对不起，您没有选择商品!")
        ' Only digit lists reach the IN clause below: "3, 7,12" passes, while "3;7" or "3," fails.
        If Proids <> "" AndAlso Not Regex.IsMatch(Proids, "^\s*\d+\s*(,\s*\d+\s*)*$") Then conn.die("参数错误!")
        ' The loop reads fields by position: rs(0) id, rs(1) Price, rs(2) PriceMember, rs(3)
        ' ServiceTerm.
        Dim sql = "select {pre}id,{pre}Price,{pre}PriceMember,{pre}ServiceTerm from {pre}product where {pre}id in(" & Proids & ")"
        Dim rs = conn.db(sql, "records1")
        Dim sql1 As String
        Dim rs1
        While Not rs.eof

            ' A new line is written only when this order has no order item row for this product.
            sql1 = "select top 1 {pre}orderid,{pre}proid,{pre}PriceOriginal,{pre}Price,{pre}IsChangedBuy,{pre}LimitBuyTaskID,{pre}IsLimitBuy,{pre}RealPrice,{pre}Amount,{pre}AttributeCart,{pre}TotalPrice,{pre}BeginDate,{pre}ServiceTerm,{pre}PackID,{pre}BundleSaleProID from {pre}orderitem where {pre}proid=" & rs(0) & " and {pre}orderid=" & Fun.ChkClng(OrderID)
            rs1 = conn.db(sql1, "records3")
            If rs1.eof Then
                ' The quantity is fixed at 1, so Price, RealPrice and TotalPrice all take
                ' PriceMember, while PriceOriginal keeps Price.
                rs1.addnew()
                rs1(0) = OrderID
                rs1(1) = rs(0)
                rs1(2) = rs(1)
                rs1(3) = rs(2)
                rs1(4) = 0
                rs1(5) = 0
                rs1(6) = 0      '特惠(0)/限时限量(1)
                rs1(7) = rs(2)
                rs1(8) = 1      '数量
                rs1(9) = ""     '属性,暂时一款只有1件
                rs1(10) = rs(2)
                rs1(11) = Now()
                rs1(12) = rs(3)
                rs1(13) = 0     '礼品(0)
                rs1(14) = 0     '活动(0,pid)
                rs1.update()
            End If
            ' The per-product recordset is closed on each pass, whether or not a row was added.
            rs1.close() : rs1 = Nothing
            rs.movenext
        End While
        rs.close() : rs = Nothing
        Fun.alertMsg("恭喜，已成功将选中的商品加入订单中!", Fun.getRefer)
    End Sub

    '订单发货
    Public Sub DoDeliverGoods()
        Dim ID As String = Template.Arr(1)
        Dim DeliveryDate As String = Fun.getForm("DeliverDate", "post")
        Dim ExpressCompany As String = Fun.getForm("ExpressCompany", "post")
        Dim ExpressNumber As String = Fun.getForm("ExpressNumber", "post")
        Dim HandlerName As String = Fun.getForm("HandlerName", "post")
        Dim Remark As String = Fun.getForm("Remark", "post")
        Dim SendMessageToUser As String = Fun.getForm("SendMessageToUser", "post")
        Dim SendMailToUser As String = Fun.getForm("SendMailToUser", "post")
        ' The form fields are checked in this order, and each check gives its own message.
        If Not IsDate(DeliveryDate) Then
            conn.die("发货日期格式有误")
        End If
        If HandlerName = "" Then
            conn.die("经手人必须填写")
        End If
        If ExpressCompany = "" Then
            conn.die("快递公司必须填写")
        End If
        If ExpressNumber = "" Then
            conn.die("快递单号必须填写")
        End If
        ' A non-empty ID must be all digits, because it is joined into the SQL below.
        If ID <> "" AndAlso Not Regex.IsMatch(ID, "^\d+$") Then
            Fun.die("参数错误!")
        End If
        Dim rs1 = conn.db("Select top 1 {pre}DeliverStatus,{pre}alipaytradeno,{pre}PaymentPlatId,{pre}DeliveryDate,{pre}Email,{pre}Contactman,{pre}OrderID,{pre}UserName From {pre}Order Where {pre}ID=" & ID, "records3")
        If rs1.eof Then
            rs1.close() : rs1 = Nothing
            Fun.die("参数错误!")
        Else
            ' A DeliverStatus of 1 means the order has already shipped, so a second delivery is
            ' refused.
            If rs1(0) = 1 Then
                conn.die("此订单已经发过货!")
            End If
        End If
        ' The order row is updated first: rs1(0) is DeliverStatus and rs1(3) is DeliveryDate.
        rs1(0) = 1
        rs1(3) = DeliveryDate
        rs1.update()
        ' The log takes the order number rs1(6) and user name rs1(7) from the still-open order
        ' row, fills the ? placeholders in order, and starts with Status 0.
        conn.db("insert into {pre}LogDeliver({pre}OrderID,{pre}UserName,{pre}ExpressCompany,{pre}ExpressNumber,{pre}HandlerName,{pre}Remark,{pre}DeliverDate,{pre}Status) values(?,?,?,?,?,?,?,0)", "execute", rs1(6), rs1(7), ExpressCompany, ExpressNumber, HandlerName, Remark, DeliveryDate)
        rs1.close() : rs1 = Nothing
        Fun.alertMsg("恭喜你！保存发货信息成功！", Fun.getRefer)
    End Sub

End Class
