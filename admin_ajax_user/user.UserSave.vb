Partial Public Class user
    ''' <summary>
    ''' Form fields are collected into Arr by fixed index and written to the user table, for the add
    ''' or edit action the route chooses.
    ''' </summary>
    Sub UserSave()   '保存用户
        Dim SQL As String
        Dim Arr(15) As String
        Arr(0) = Fun.getForm("GroupID", "post") ' 权限组
        Arr(1) = Fun.getForm("clubgradeid", "post") ' 会员等级
        Arr(2) = Fun.getForm("gradeid", "post")   ' 区县审核
        ' Empty grade, locked and charge type fields default to 0. Other numeric fields rely on
        ' SqlNumber, which also gives 0.
        If Arr(2) = "" Then Arr(2) = 0
        Arr(3) = Fun.getForm("locked", "post") ' 禁用状态
        If Arr(3) = "" Then Arr(3) = 0
        Arr(4) = Fun.getForm("UserName", "post") ' 用户名
        Arr(5) = Fun.getForm("Email", "post")    ' E-mail
        Arr(6) = Fun.getForm("Password", "post") ' 密码
        Arr(7) = Fun.getForm("mobile", "post")   ' 手机
        Arr(8) = Fun.getForm("Question", "post") ' 问题
        Arr(9) = Fun.getForm("Answer", "post")   ' 答案
        Arr(10) = Fun.getForm("ChargeType", "post") ' 注册省
        If Arr(10) = "" Then Arr(10) = 0
        Arr(11) = Fun.getForm("BeginDate", "post") ' 开通日期
        Arr(12) = Fun.getForm("EDays", "post") ' 有效日数
        Arr(13) = Fun.getForm("Point", "post") ' 积分
        Arr(14) = Fun.getForm("Money", "post") ' 资金
        Arr(15) = Fun.getForm("UserFace", "post") ' 头像地址

        Select Case Template.Arr(1).ToString
            Case "add" '添加
                ' Add writes only eleven columns; begin date, days, points, money and face are set
                ' only by edit. The password is stored through Fun.MD5 with 16.
                SQL = "insert into {pre}user({pre}GroupID,{pre}ClubGradeID,{pre}gradeid,{pre}Locked,{pre}Name,{pre}eMail,{pre}PassWord,{pre}Mobile,{pre}Question,{pre}Answer,{pre}ChargeType) values (" & SqlNumber(Arr(0)) & "," & SqlNumber(Arr(1)) & "," & SqlNumber(Arr(2)) & "," & SqlNumber(Arr(3)) & ",'" & SqlText(Arr(4)) & "','" & SqlText(Arr(5)) & "','" & Fun.MD5(Arr(6), 16) & "','" & SqlText(Arr(7)) & "','" & SqlText(Arr(8)) & "','" & SqlText(Arr(9)) & "'," & SqlNumber(Arr(10)) & ")"
                conn.db(SQL, "execute")
                Fun.alertMsg("恭喜," & Arr(4) & "用户添加成功!", Fun.getRefer)
            Case "edit" '修改
                ' The edit statement never sets gradeid, so only add writes Arr(2).
                SQL = " {pre}Name='" & SqlText(Arr(4)) & "',{pre}eMail='" & SqlText(Arr(5)) & "'"
                ' A blank password leaves the stored hash unchanged.
                If Arr(6) <> "" Then SQL = SQL & ",{pre}PassWord='" & Fun.MD5(Arr(6), 16) & "'"
                SQL = SQL & ",{pre}Mobile='" & SqlText(Arr(7)) & "',{pre}Question='" & SqlText(Arr(8)) & "',{pre}Answer='" & SqlText(Arr(9)) & "',{pre}GroupID=" & SqlNumber(Arr(0)) & ",{pre}clubgradeid=" & SqlNumber(Arr(1)) & ",{pre}locked=" & SqlNumber(Arr(3)) & ",{pre}ChargeType=" & SqlNumber(Arr(10)) & ",{pre}face='" & SqlText(Arr(15)) & "',{pre}BeginDate='" & SqlText(Arr(11)) & "',{pre}EDays=" & SqlNumber(Arr(12)) & ",{pre}Point=" & SqlNumber(Arr(13)) & ",{pre}Money=" & SqlNumber(Arr(14))
                ' The row id comes from the route. Non-numeric text becomes 0 through SqlNumber,
                ' so the WHERE then matches id 0.
                conn.db("update {pre}user set" & SQL & " where {pre}id=" & SqlNumber(Template.Arr(2)), "execute")

                Fun.alertMsg("恭喜," & Arr(4) & "用户修改成功!", Fun.getRefer)
        End Select
    End Sub
    Sub RenewSave() ' 保存充值
        Dim InOrOut As String = Fun.getForm("InOrOut", "post")
        Dim Money As String = Fun.getForm("Money", "post")
        Dim PayTime As String = Fun.getForm("PayTime", "post")
        Dim Remark As String = Fun.getForm("Remark", "post")
        If Not IsDate(PayTime) Then
            Fun.die("日期格式有误")
        End If
        ' OrElse means the <= 0 comparison runs only on numeric text.
        If Not IsNumeric(Money) OrElse Money <= 0 Then
            Fun.die("金额比须大于0")
        End If
        If Remark = "" Then
            Fun.die("请输入备注")
        End If
        ' Only the name and real name are read. They identify the user to admin.MoneyInOrOut,
        ' which gets the posted InOrOut value unchanged.
        Dim Record = conn.db("select top 1 {pre}Name,{pre}RealName from {pre}user where {pre}id=" & SqlNumber(Template.Arr(1)), "records1")
        If Record.Eof Then
            Fun.alertMsg("操作失败!", Fun.getRefer)
        Else
            admin.MoneyInOrOut(Record(0), Record(1), Money, 1, InOrOut, PayTime, "0", Fun.rCookie("pre_username"), Remark, 0, 0, 0)
            Fun.alertMsg("操作成功!", Fun.getRefer)
        End If
        Record = Nothing
    End Sub

    ''' <summary>
    ''' Doubles single quotes so text stays inside a quoted SQL literal: O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function

    ''' <summary>
    ''' Numeric text passes through as written and anything else becomes "0": "12" gives 12, while
    ''' "" or "abc" gives 0.
    ''' </summary>
    Private Function SqlNumber(ByVal Value As Object) As String
        If IsNumeric(Value) Then Return CStr(Value)
        Return "0"
    End Function

End Class
