' Admin handlers on the shop class for two actions on one order, both posted from a form:
' recording that an invoice was issued and refunding received money. Both read the order ID from
' Template.Arr(1) and validate the posted fields. They then open the order row in "records3" mode,
' write changes back with Update and end with Fun.alertMsg pointing to the referring page.
' DoSaveInvoice flags the order as invoiced and appends a LogInvoice row, while DoRefundMoney
' lowers MoneyReceipt, resets PayStatus and records the payout through admin.MoneyInOrOut.
Imports System.Web
Partial Class shop

    Public Sub DoSaveInvoice()
        Dim strContactMan, strEmail, strHandlerName, RID, strInvoiceType, strInvoiceContent, strInvoiceDate, strInvoiceNum, strMoneyTotal, strInvoiceTitle, strInvoiceCode, strInvoiceAddress, strInvoiceTel, strInvoiceBank, strInvoiceBankCard, strSendMail As String
        Dim rs, rsInvoice As Object
        Dim SendMailState, SendMsgState, strSuccMsg As String


        ' RID is the order's ID; it only reaches the SQL after passing through Fun.ChkClng.
        RID = Template.Arr(1)

        strInvoiceDate = Fun.getForm("InvoiceDate", "post")
        strInvoiceType = Fun.getForm("InvoiceType", "post")
        strInvoiceNum = Fun.getForm("InvoiceNum", "post")
        strInvoiceTitle = Fun.getForm("InvoiceTitle", "post")
        strInvoiceContent = Fun.getForm("InvoiceContent", "post")
        strMoneyTotal = Fun.getForm("MoneyTotal", "post")
        strInvoiceCode = Fun.getForm("InvoiceCode", "post")
        strInvoiceAddress = Fun.getForm("InvoiceAddress", "post")
        strInvoiceTel = Fun.getForm("InvoiceTel", "post")
        strInvoiceBank = Fun.getForm("InvoiceBank", "post")
        strInvoiceBankCard = Fun.getForm("InvoiceBankCard", "post")
        strHandlerName = Fun.getForm("HandlerName", "post")

        SendMsgState = Fun.ChkClng(Fun.getForm("SendMessageToUser", "post"))

        SendMailState = Fun.ChkClng(Fun.getForm("SendMailToUser", "post"))

        ' The date, issuer and title are checked in that order, and the first one that fails is
        ' reported through conn.die with its own message.
        if Not IsDate(strInvoiceDate) Then
            conn.die("开票日期格式有误")
        End if
        If strHandlerName = "" Then
            conn.die("开票人必须填写")
        End If
        If strInvoiceTitle = "" Then
            conn.die("发票抬头必须填写")
        End If
        rs = conn.db("Select top 1 {pre}Invoiced,{pre}Email,{pre}ContactMan,{pre}UserName,{pre}OrderID From {pre}Order Where {pre}ID=" & Fun.ChkClng(RID), "records3")
        If rs.Eof Then
            rs.close()
            rs = Nothing
            Fun.die("参数错误!")
        Else
            ' The Invoiced flag is set to 1 and saved on the order before the log row is written.
            rs(0) = 1
            rs.update()
            strEmail = rs(1)
            strContactMan = rs(2)
            ' There is no Where clause because this recordset is only used for AddNew, and the
            ' numeric indexes below follow this select list, so any change to the column order
            ' must be matched there.
            rsInvoice = conn.db("Select top 1 {pre}UserName,{pre}ClientName,{pre}OrderID,{pre}InvoiceType,{pre}InvoiceNum,{pre}InvoiceContent,{pre}InvoiceDate,{pre}InputTime,{pre}MoneyTotal,{pre}Inputer,{pre}HandlerName,{pre}InvoiceCode,{pre}InvoiceAddress,{pre}InvoiceTel,{pre}InvoiceBank,{pre}InvoiceBankCard From {pre}LogInvoice", "records3")
            rsInvoice.AddNew()
            ' UserName, ContactMan (stored as ClientName) and OrderID are copied from the order
            ' row, not from the form.
            rsInvoice(0) = rs(3)
            rsInvoice(1) = rs(2)
            rsInvoice(2) = rs(4)
            rsInvoice(3) = strInvoiceType
            rsInvoice(4) = strInvoiceNum
            rsInvoice(5) = strInvoiceContent
            rsInvoice(6) = strInvoiceDate
            rsInvoice(7) = Now()
            rsInvoice(8) = strMoneyTotal
            ' Inputer is the logged-in admin taken from the pre_username cookie, while HandlerName
            ' is the issuer typed into the form.
            rsInvoice(9) = conn.rCookie("pre_username")
            rsInvoice(10) = strHandlerName
            rsInvoice(11) = strInvoiceCode
            rsInvoice(12) = strInvoiceAddress
            rsInvoice(13) = strInvoiceTel
            rsInvoice(14) = strInvoiceBank
            rsInvoice(15) = strInvoiceBankCard

            rsInvoice.Update()
            rsInvoice.Close()
            rsInvoice = Nothing


            IF SendMsgState = 1 And Trim(rs(3)) <> "游览" THEN

            End If
            IF SendMailState = 1 And strEmail <> "" THEN

            End If
            strSendMail = ""
            strSuccMsg = "恭喜你！保存开发票信息成功！"

            ' The site-message notice is appended whenever the order's trimmed UserName differs
            ' from "游客".
            IF Trim(rs(3)) <> "游客" Then
                strSuccMsg = strSuccMsg & "已经向" & rs(3) & "会员发送了一条站内短信，通知他已经开发票！"
            End If
            If strSendMail = "OK" Then
                strSuccMsg = strSuccMsg & "已经向" & strEmail & "发送了一封邮件通知，通知他已经开发票！"
            End If
            ' The order recordset stays open until here because rs(3) is still read while the
            ' message is built.
            rs.Close()
            rs = Nothing
            Fun.alertMsg(strSuccMsg, Fun.getRefer)
        End if
    End Sub

    ' The reverse of DoBankPay: the order's received money goes down and the member's money up.
    Public Sub DoRefundMoney()
        Dim PayDate As String = Fun.getForm("PayDate", "post"), Money As String = Fun.getForm("Money", "post"), Remark As String = Fun.getForm("Remark", "post")
        If Not IsDate(PayDate) Then conn.die("退款日期格式有误")
        ' OrElse stops CDbl from running on a value that is not numeric.
        If Not IsNumeric(Money) OrElse CDbl(Money) <= 0 Then conn.die("退款金额必须大于0!")
        Dim rs = conn.db("Select top 1 {pre}OrderID,{pre}MoneyReceipt,{pre}PayStatus,{pre}UserName,{pre}ContactMan From {pre}Order Where {pre}ID=" & Fun.ChkClng(Template.Arr(1)), "records3")
        If rs.Eof Then rs.close() : Fun.die("参数错误!")
        ' This guard keeps MoneyReceipt from going below zero.
        If CDbl(Money) > CDbl(rs(1)) Then rs.close() : conn.die("退款金额不能大于已收款!")
        rs(1) = CDbl(rs(1)) - CDbl(Money)
        ' If 100 was received, a refund of 30 leaves 70 and PayStatus 2, and a refund of 100
        ' leaves 0 and PayStatus 0.
        rs(2) = IIf(rs(1) > 0, 2, 0)
        rs.Update()
        If Remark = "" Then Remark = "退还订单费用，订单号：" & rs(0)
        ' rs(3) and rs(4) give the member's UserName and ContactMan, and the operator comes from
        ' the pre_username cookie, here read through Fun.rCookie.
        admin.MoneyInOrOut(rs(3), rs(4), Money, 4, 1, PayDate, rs(0), Fun.rCookie("pre_username"), Remark, 0, 0, 0)
        rs.Close()
        Fun.alertMsg("恭喜你！退款成功！", Fun.getRefer)
    End Sub

End Class
