' Handles admin shop requests: init checks permissions, then runs the handler named by
' Template.Arr(0), and many handlers read an ID from Template.Arr(1). Handlers read posted form
' fields and work through conn.db, which takes SQL containing a {pre} token and a mode string such
' as "records1", "records3" or "execute". Most handlers finish with Fun.alertMsg pointing back to
' the referring page. The coupon handlers first read a coupon's FaceValue and then add
' ShopCouponUser rows, each with a generated coupon number.
Imports System.Web
Imports System.Text.RegularExpressions
Imports MainClass

Partial Public Class shop
	''' <summary>
	''' These are declared As Object, so every call made through them is resolved at run time.
	''' </summary>
	Dim Template, Fun, conn, admin As Object
	Public Sub New()
		Template = New MainClass_Template
		Fun = New MainClass_Fun
		conn = New MainClass_DB
		admin = New admin_fun.admin_Global
	End Sub

	Sub init()
		' The permission check runs before dispatch; if Arr(0) matches no case, nothing else
		' happens.
		Call New MainClass_Global.MainClass_Global().checkPower()
		Select Case Template.Arr(0).ToString()
				Case "PubByUserGroupSave" : PubByUserGroupSave()
				Case "PubByUserSave" : PubByUserSave()
				Case "CouponDel" : CouponDel()
				Case "CouponSave" : CouponSave()
				Case "DeliveryUpdate" : DeliveryUpdate()
				Case "ClientSignUp" : ClientSignUp()
				Case "ModifyTotalPrice" : ModifyTotalPrice()
				Case "OrderAllDel" : OrderAllDel()
				Case "ShopUserOrderSave" : ShopUserOrderSave()
				Case "ShopUserOrderDel" : ShopUserOrderDel()
				Case "DoModifyInfoSave" : DoModifyInfoSave()
				Case "PaymentType" : PaymentType()
				Case "DeliveryType" : DeliveryType()
				Case "doModifyProductSave" : doModifyProductSave()
				Case "GetPackagePro" : GetPackagePro()
				Case "ProAddToOrder" : ProAddToOrder()
				Case "DoDeliverGoods" : DoDeliverGoods()
				Case "DoSaveInvoice" : DoSaveInvoice()
				Case "DoPayMoney" : DoPayMoney()
				Case "DoRefundMoney" : DoRefundMoney()
				Case "DoBankPay" : DoBankPay()
				Case "ShopOrderSaveBack" : ShopOrderSaveBack()
				Case "logdeliverDel" : logdeliverDel()
				Case "loginvoiceDel" : loginvoiceDel()
				Case "LimitBuySave" : LimitBuySave()
				Case "BatchSaveLimitBuy" : BatchSaveLimitBuy()
				Case "DoExport" : DoExport()
				Case "ShopUserOrderAllDel" : ShopUserOrderAllDel()
				Case "PubByxx" : PubByxx()
		End Select
	End Sub

Sub PubByxx()
	Dim CouponID As String, FaceValue As String, CouponNum As String, rs As Object
	CouponID = Fun.ChkClng(Template.Arr(1))
	CouponNum = Fun.ChkClng(Fun.getForm("Num","post"))
	' CouponNum is a String holding the ChkClng result, so this comparison relies on implicit
	' conversion.
	If CouponNum = 0 Then conn.die("对不起,输入的生成张数必须大于0")
	rs = conn.db("Select top 1 {pre}FaceValue From {pre}ShopCoupon Where {pre}ID=" & CouponID,"records1")
	' An unknown coupon ID closes the recordset and ends with no message.
	If rs.Eof And rs.Bof Then
		rs.Close() : rs = Nothing
	Else
		FaceValue = rs(0)
		rs.Close()
		Dim i As Integer
		For i = 1 To CouponNum
			' The Where 1=0 query opens an empty recordset only so that AddNew can append a row;
			' it is reopened on each pass because the loop closes it.
			rs = conn.db("Select top 1 {pre}CouponID,{pre}CouponNum,{pre}UserName,{pre}OrderID,{pre}UseFlag,{pre}AddDate,{pre}AvailableMoney From {pre}ShopCouponUser Where 1=0","records3")
			rs.AddNew()
			rs(0) = CouponID
			rs(1) = GetCouponNum()
			rs(2) = ""
			rs(3) = ""
			rs(4) = 0
			rs(5) = Now
			rs(6) = FaceValue
			rs.Update()
			rs.Close()
		Next
		rs = Nothing
		' After the For loop, i is one past CouponNum, so i - 1 is the count: with Num=5, i ends
		' at 6 and the message reports 5.
		Fun.alertMsg("恭喜,批量生成了" & i - 1 & "张优惠券号!", Fun.getRefer)
	End If
End Sub

Function GetCouponNum() As String
	GetCouponNum = "C" & Fun.MakeRandom(10)
End Function

Sub DoExport()
	' The attachment header makes the browser save the posted content as orderitem.xls, and the
	' meta line tells the reader to decode it as UTF-8.
	HttpContext.Current.Response.AddHeader("Content-Disposition","attachment;filename=orderitem.xls")
	HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
	HttpContext.Current.Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">")
	HttpContext.Current.Response.Write(HttpContext.Current.Request.Form("content"))
End Sub

Sub ShopUserOrderAllDel()
	Dim ID As String
	ID = Template.Arr(1)
	' An ID from Arr(1) takes precedence; otherwise the posted pre_id is used with its spaces
	' removed, so "3, 7" becomes "3,7".
	If ID = "" Then
		ID = Fun.getForm("pre_id","post")
		ID = Fun.replaceStr(ID," ","")
	End If
	If Fun.isNum(ID) Then conn.db("DELETE FROM {pre}ShopUserOrder WHERE {pre}ID in(" & ID & ")","execute")
	Fun.alertMsg("", Fun.getRefer())
End Sub

Sub ClientSignUp()
	Dim ID As String, rs As Object
	ID = Fun.ChkClng(Template.Arr(1))
	rs = conn.db("Select top 1 {pre}DeliverStatus,{pre}OrderID From {pre}Order Where {pre}ID=" & ID,"records3")
	' For a missing order, the recordset is closed and Fun.die ends the request.
	If rs.Eof Then rs.close() : rs = Nothing : Fun.die("参数错误!")
	rs(0) = 2
	rs.update()
	' rs(1) is read before Close, and its apostrophes are doubled so the OrderID stays a single
	' SQL string literal.
	conn.db("update {pre}LogDeliver Set {pre}Status=1 Where {pre}OrderID='" & Replace(rs(1) & "", "'", "''") & "'", "execute")
	rs.Close() : rs = Nothing
	Fun.alertMsg("", Fun.getRefer())
End Sub

Sub PubByUserGroupSave()
	Dim CouponID As String, GroupID As String, n As Integer, FaceValue As String, rs As Object, rs2 As Object, sql2 As String
	CouponID = Fun.ChkClng(Template.Arr(1))
	GroupID = Fun.getForm("GroupID","post")
	' Only a comma-separated list of integers is accepted, spaces allowed, such as "1, 4,9",
	' before it is spliced into the IN clause.
	If GroupID = "" OrElse Not Regex.IsMatch(GroupID, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
		Fun.echo("对不起,您没有选择用户组")
	Else
		rs2 = conn.db("Select {pre}Name From {pre}User Where {pre}GroupID in(" & GroupID & ")","records1")
		rs = conn.db("Select top 1 {pre}FaceValue From {pre}ShopCoupon Where {pre}ID=" & CouponID,"records1")
		If rs.eof Then rs.Close() : rs = Nothing : Exit Sub
		FaceValue = rs(0)
		rs.Close()
		Do While Not rs2.eof
			n = n + 1
			' One insert is made per matched user, and n counts them; the date value is the SQL
			' text taken from the SqlNowString config entry.
			sql2 = "insert into {pre}ShopCouponUser({pre}CouponID,{pre}CouponNum,{pre}UserName,{pre}UseFlag,{pre}AddDate,{pre}AvailableMoney) values (" & CouponID & ",'" & GetCouponNum() & "','" & Replace(rs2(0) & "", "'", "''") & "',0," & Fun.getconfig("SqlNowString") & "," & FaceValue & ")"
			Call conn.db(sql2,"execute") : rs2.MoveNext()
		Loop
		rs2.Close() : rs2 = Nothing
		Fun.alertMsg("恭喜,成功发放" & n & "个用户!", Fun.getRefer())
	End If
End Sub

End Class
