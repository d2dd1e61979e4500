' Handles admin coupon requests: creating and editing coupon definitions, deleting them, and
' issuing a coupon to posted users. Route values (action, ID) come from Template.Arr, field values
' from posted form data, and every statement runs through conn.db. Numeric fields pass through
' SqlNumber, while text fields have single quotes doubled.
partial Public Class shop
	Public Sub PubByUserSave()
		Dim i As Integer, Sql, FaceValue, UserList As String
		UserList = Fun.getForm("user","post")
		' Spaces are stripped, so "a, b" splits into "a" and "b". Repeated names each get their
		' own coupon row.
		UserList = Replace(UserList, " ", "")
		If UserList = "" Then
			Fun.die("对不起,您没有选择用户")
		Else
			Dim arrUserList As String() : arrUserList = Split(UserList, ",")
			Dim CouponID As String : CouponID = Int(Template.Arr(1))
			' Each issued row starts with AvailableMoney equal to the coupon's face value.
			FaceValue = conn.db("Select top 1 {pre}FaceValue From {pre}ShopCoupon Where {pre}ID=" & CouponID, "execute")(0)
			' After the loop, i is UBound+1: for "a,b,c" it ends at 3, the count shown in the
			' success message.
			For i = 0 To UBound(arrUserList)
				Sql = "insert into {pre}ShopCouponUser({pre}CouponID,{pre}CouponNum,{pre}UserName,{pre}UseFlag,{pre}AddDate,{pre}AvailableMoney) values (" & CouponID & ",'" & GetCouponNum() & "','" & Replace(arrUserList(i), "'", "''") & "',0," & Fun.getconfig("SqlNowString") & "," & FaceValue & ")"
				conn.db(Sql, "execute")
			Next
			Fun.alertMsg("恭喜,成功发放" & i & "个用户!",Fun.getRefer())
		End If
	End Sub
	Public Sub CouponDel()
		Dim DelID As String : DelID = Template.Arr(1)
		DelID = Fun.replaceStr(DelID, " ", "")
		' Deletion runs only if isNum accepts the ID text. True is echoed either way.
		If Fun.isNum(DelID) Then
			conn.db("DELETE FROM {pre}ShopCoupon WHERE {pre}ID in(" & DelID & ")", "execute")
		End If
		Fun.echo(true)
	End Sub
	Public Sub CouponSave()
		Dim DoType, Sql,CouponID,Coupon,BeginDate,EndDate,FaceValue,MaxDiscount,CouponType,MinAmount,Status As String
		DoType = Template.Arr(1)	
		' Val gives 0 for non-numeric text, so the edit update then targets ID 0.
		CouponID = Val(Template.Arr(2))
		Coupon = Fun.getForm("Coupon","post")
		BeginDate = Fun.getForm("BeginDate","post")
		EndDate = Fun.getForm("EndDate","post")
		' SqlNumber throws on non-numeric input, so nothing is written.
		FaceValue = SqlNumber(Fun.getForm("FaceValue","post"))
		MaxDiscount = SqlNumber(Fun.getForm("MaxDiscount","post"))
		CouponType = SqlNumber(Fun.getForm("CouponType","post"))
		MinAmount = SqlNumber(Fun.getForm("MinAmount","post"))
		Status = SqlNumber(Fun.getForm("Status","post"))
		' Any action other than edit or add writes nothing and sends no response.
		Select Case DoType
		Case "edit"
			Sql = "{pre}name='" & Replace(Coupon, "'", "''") & "',{pre}BeginDate='" & Replace(BeginDate, "'", "''") & "',{pre}EndDate='" & Replace(EndDate, "'", "''") & "',{pre}FaceValue=" & FaceValue & ",{pre}MaxDiscount=" & MaxDiscount & ",{pre}CouponType=" & CouponType & ",{pre}MinAmount=" & MinAmount & ",{pre}Status=" & Status & ",{pre}AddDate="
			Sql = Sql & Fun.getconfig("SqlNowString")
			Sql = "update {pre}ShopCoupon set " & Sql & " where {pre}ID=" & CouponID
			conn.db(Sql, "execute")
			Fun.alertMsg("",Fun.getRefer())
		case "add"
			Sql = "insert into {pre}ShopCoupon({pre}name,{pre}BeginDate,{pre}EndDate,{pre}FaceValue,{pre}MaxDiscount,{pre}CouponType,{pre}MinAmount,{pre}Status,{pre}AddDate) values ('" & Replace(Coupon, "'", "''") & "','" & Replace(BeginDate, "'", "''") & "','" & Replace(EndDate, "'", "''") & "'," & FaceValue & "," & MaxDiscount & "," & CouponType & "," & MinAmount & "," & Status & ","
			Sql = Sql & Fun.getconfig("SqlNowString") & ")"
			conn.db(Sql, "execute")
			Fun.echo(true)
		End Select
	End Sub
	Private Function SqlNumber(ByVal Value As String) As String
		Dim n As Double
		If Value IsNot Nothing AndAlso Double.TryParse(Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, n) AndAlso Not Double.IsNaN(n) AndAlso Not Double.IsInfinity(n) Then
			' With the invariant culture, "2.50" becomes "2.5". "1,5" fails to parse and reaches
			' the throw.
			Return n.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
		End If
		Throw New FormatException()
	End Function
End Class
