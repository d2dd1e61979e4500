' Records a bank transfer against an order and removes delivery or invoice log rows. DoBankPay
' adds the posted amount to the order's received money, capping it at the order total, and sets
' Status to 1. It also sets the payment status, then lowers stock for each ordered product when
' the earlier Status was not 1. The two delete handlers take a comma-separated id list from
' Template.Arr(1) and pass it through SafeIdList before building the IN clause. Every handler that
' finishes ends with Fun.alertMsg back to the referring page.
Partial Class shop

    Sub DoBankPay()
        Dim rs, rs1, rs2 As Object
        Dim OldStatus, OldMoneyReceipt, Email, Msg As String
        Dim ID, PayMoney, ThisPayMoney, PayDate, PayRemark, ContactMan As String
        Dim SendMessageToUser, SendMailToUser As String
        Dim IdValue As Long
        ID = Template.Arr(1)
        ' A non-numeric id fails TryParse, leaving IdValue at 0, so ID becomes "0" before it is
        ' put into the SQL.
        Long.TryParse(ID, IdValue)
        ID = CStr(IdValue)
        PayDate = Fun.getForm("PayDate", "post")
        PayMoney = Fun.getForm("Money", "post")
        PayRemark = Fun.getForm("Remark", "post")
        SendMessageToUser = Fun.getForm("SendMessageToUser", "post")
        SendMailToUser = Fun.getForm("SendMailToUser", "post")
        If Not IsDate(PayDate) Then
            conn.die("付款日期格式有误")
        End If
        If Not IsNumeric(PayMoney) Then
            conn.die("输入的汇款金额不合法!")
        ElseIf PayMoney <= 0 Then
            conn.die("汇款金额必须大于0!")
        End If
        rs = conn.db("Select top 1 {pre}orderid,{pre}MoneyReceipt,{pre}MoneyTotal,{pre}Status,{pre}PayTime,{pre}Email,{pre}PayStatus,{pre}ContactMan,{pre}UserName,{pre}id From {pre}Order Where {pre}ID=" & ID, "records3")
        If rs.Eof Then
            rs.close()
            rs = Nothing
            Fun.die("参数错误!")
        Else
            If PayRemark = "" Then
                PayRemark = "支付订单费用，订单号：" & rs(0)
            End If
            OldMoneyReceipt = rs(1)
            ' Both sides are rounded to 2 places before the cap test. For example, with 80
            ' received, a 100 total and a 30 payment, 110 is more than 100, so the received amount
            ' is set to 100.
            If Math.Round(CDbl(rs(1)) + PayMoney, 2) > Math.Round(CDbl(rs(2)), 2) Then
                rs(1) = rs(2)
            Else
                rs(1) = CDbl(rs(1)) + PayMoney
            End If
            ' OldStatus keeps the order's Status from before this payment: stock goes down only once.
            OldStatus = CStr(CLng(rs(3)))
            rs(3) = 1
            rs(4) = Now
            rs.Update()
            Email = rs(5)
            ' If this payment completes an order that had received nothing, ThisPayMoney is the
            ' order total. For example, a 120 payment on a 100 order gives 100; otherwise it is
            ' the posted amount.
            If CLng(rs(1)) >= CLng(rs(2)) And CLng(OldMoneyReceipt) = 0 Then
                ThisPayMoney = rs(2)
            Else
                ThisPayMoney = PayMoney
            End If
            ' PayStatus is 1 when fully paid, 2 when partly paid and 0 when nothing has been
            ' received. The second Update saves it.
            If CDbl(rs(1)) >= CDbl(rs(2)) Then
                rs(6) = 1
            Else
                If CDbl(rs(1)) <> 0 Then
                    rs(6) = 2
                Else
                    rs(6) = 0
                End If
            End If
            rs.Update()
            ContactMan = rs(7)
            If SendMessageToUser = "1" And rs(8) <> "游客" Then
            End If
            If SendMailToUser = "1" And Email <> "" Then
            End If
            Msg = "恭喜你！保存汇款信息成功！"
            rs1 = conn.db("select {pre}id,{pre}name from {pre}product where {pre}id in(select {pre}proid from {pre}OrderItem where {pre}orderid=" & rs(9) & ")", "records1")
            Do While Not rs1.eof
                ' Only the first orderitem row found for each product is read.
                rs2 = conn.db("select {pre}amount,{pre}attrid from {pre}orderitem where {pre}orderid=" & rs(9) & " and {pre}proid=" & rs1(0), "records1")
                If Not rs2.eof Then
                    If OldStatus <> 1 Then
                        ' A nonzero attrid takes stock from that specification row, otherwise from
                        ' the product total. The >= guard leaves a row unchanged when stock is
                        ' short, so stock of 3 with a quantity of 5 stays 3.
                        If rs2(1) <> 0 Then
                            conn.db("update {pre}ShopSpecificationPrice set {pre}amount={pre}amount-" & rs2(0) & " Where {pre}amount>=" & rs2(0) & " and {pre}ID=" & rs2(1), "execute")
                        Else
                            conn.db("update {pre}product set {pre}totalnum={pre}totalnum-" & rs2(0) & " where {pre}totalnum>=" & rs2(0) & " and {pre}id=" & rs1(0), "execute")
                        End If
                    End If
                End If
                rs2.close()
                rs2 = Nothing
                rs1.movenext()
            Loop
            rs1.close()
            rs1 = Nothing
            rs.Close()
            rs = Nothing
            Fun.alertMsg(Msg, Fun.getRefer())
        End If
    End Sub

    Sub ShopOrderSaveBack()
    End Sub

    Sub logdeliverDel()
        conn.db("Delete from {pre}logdeliver where {pre}id in(" & SafeIdList(Template.Arr(1)) & ")", "execute")
        Fun.alertMsg("", Fun.getRefer())
    End Sub

    Sub loginvoiceDel()
        conn.db("Delete from {pre}loginvoice where {pre}id in(" & SafeIdList(Template.Arr(1)) & ")", "execute")
        Fun.alertMsg("", Fun.getRefer())
    End Sub

    ''' <summary>
    ''' Keeps only comma parts that parse as Long, in canonical form, so "3, x,07" gives "3,7". With
    ''' no valid part it returns "0", so the IN list is never empty.
    ''' </summary>
    Private Function SafeIdList(ByVal value As String) As String
        Dim ids As New List(Of String)
        Dim idNum As Long
        For Each part As String In (value & "").Split(","c)
            If Long.TryParse(part.Trim(), idNum) Then ids.Add(CStr(idNum))
        Next
        If ids.Count = 0 Then Return "0"
        Return String.Join(",", ids)
    End Function
End Class
