Imports System.Web
Imports System.Globalization

Partial Public Class shop

    ''保存抢购任务
    Public Sub LimitBuySave()
        Dim TaskName, TemplateID, Intro, LimitBuyBeginTime, LimitBuyEndTime, LimitBuyPayTime, TaskType, Status, ID, AddDate As String '定义一个保存需要的变量
        Dim rs As Object

        TaskName = Fun.getForm("TaskName", "post") '定义一个变量 获取form表单中请求的TaskName的数据  

        LimitBuyBeginTime = Fun.getForm("LimitBuyBeginTime", "post")

        LimitBuyEndTime = Fun.getForm("LimitBuyEndTime", "post")

        LimitBuyPayTime = Fun.getForm("LimitBuyPayTime", "post")

        ' Begin and end times that are not dates fall back to the current server time, while
        ' LimitBuyPayTime gets no such check and is stored as posted.
        If Not IsDate(LimitBuyBeginTime) Then LimitBuyBeginTime = Now()
        If Not IsDate(LimitBuyEndTime) Then LimitBuyEndTime = Now()

        Status = Fun.getForm("Status", "post")
        Intro = Fun.getForm("Intro", "post") '定义一个变量 获取form表单中请求的Intro的数据  

        ID = Template.Arr(1) '获取值给变量ID

        Dim idValue As Long
        ' An empty or non-integer route value such as "abc" or "1.5" gives 0. The next line
        ' rewrites ID from the parsed number, so "007" becomes "7" and only digits reach the
        ' query.
        If ID = "" OrElse Not Long.TryParse(ID, NumberStyles.Integer, CultureInfo.InvariantCulture, idValue) Then idValue = 0 '如果ID的值为空 重新赋值为0
        ID = idValue.ToString(CultureInfo.InvariantCulture)

        TaskType = Fun.getForm("TaskType", "post")
        TemplateID = Fun.getForm("TemplateID", "post")
        AddDate = Fun.getForm("AddDate", "post")

        If Not IsDate(AddDate) Then AddDate = Now()


        If Fun.IsNul(TaskName) Then conn.die("请输入任务名称!")

        ' The column order fixes the indexes 0 to 8 written below. ID sits at index 9 and is never
        ' written.
        Dim sql As String = "Select top 1 {pre}TaskName,{pre}LimitBuyBeginTime,{pre}LimitBuyEndTime,{pre}LimitBuyPayTime,{pre}TaskType,{pre}Intro,{pre}Status,{pre}AddDate,{pre}TemplateID,{pre}ID From {pre}ShopLimitBuy Where {pre}ID=" & ID
        rs = conn.db(sql, "records3") '执行查询记录 

        ' An ID that matches no row makes a new record, so one call serves both adding and
        ' editing.
        If rs.Eof Then rs.AddNEW() '如果记录集的指针Eof 向记录集添加新数据
        rs(0) = TaskName '设置记录集第一列的值为 TaskName
        rs(1) = LimitBuyBeginTime
        rs(2) = LimitBuyEndTime
        rs(3) = LimitBuyPayTime
        rs(4) = TaskType '设置记录集第五列的值为 TaskType

        rs(5) = Intro

        rs(6) = Status

        rs(7) = AddDate

        rs(8) = TemplateID

        rs.Update()    '更新数据库记录
        rs.MoveLast()
        rs.Close()
        rs = Nothing
        ' The message follows the parsed ID, not whether a row was added: 0 reports an add, and
        ' any other value reports an edit.
        If ID = 0 Then '如果ID等于0
            Fun.alertMsg("抢购任务添加成功！", Fun.getRefer) '输出一个对话框
        Else '否则
            Fun.alertMsg("抢购任务修改成功！", Fun.getRefer)
        End If

    End Sub


    ''批量设置抢购商品
    Public Sub BatchSaveLimitBuy()
        ' The limited-sale fields that ProductSave writes, set on every posted product (pre_id).
        Dim IsLimitbuy As Double = Val(Fun.getForm("IsLimitbuy", "post"))
        ' The task ID field name ends with the IsLimitbuy value, e.g. IsLimitbuy 1 reads
        ' LimitBuyTaskID1 and 0 reads LimitBuyTaskID0.
        Dim LimitBuyTaskID As String = Fun.getForm("LimitBuyTaskID" & IsLimitbuy, "post"), LimitBuyPrice As String = Fun.getForm("LimitBuyPrice", "post"), LimitBuyAmount As String = Fun.getForm("LimitBuyAmount", "post")
        ' The four values go in as parameters, each through Val, so "abc" becomes 0 and "12.5x"
        ' becomes 12.5. Only the id list from SafeIdList is joined into the SQL text.
        conn.db("update {pre}product set {pre}IsLimitbuy=?,{pre}LimitBuyTaskID=?,{pre}LimitBuyPrice=?,{pre}LimitBuyAmount=? where {pre}id in(" & SafeIdList(Fun.getForm("pre_id", "post")) & ")", "execute", IsLimitbuy, Val(LimitBuyTaskID), Val(LimitBuyPrice), Val(LimitBuyAmount))
        conn.die("恭喜,批量设置抢购商品成功!")
    End Sub

    '修改订单总价
    Public Sub ModifyTotalPrice()

        Dim id As String = Template.Arr(1)

        ' Request without a collection name searches the query string, form, cookies and server
        ' variables, so price may come from any of them.
        Dim price As String = HttpContext.Current.Request("price")

        Dim idValue As Long
        ' An id that is not a whole number, or is 0, is rejected before the update.
        If Not Long.TryParse(id, NumberStyles.Integer, CultureInfo.InvariantCulture, idValue) OrElse idValue = 0 Then conn.die("参数出错!")

        Dim priceValue As Decimal
        ' Invariant culture with NumberStyles.Number accepts a sign and thousands commas, so
        ' "1,234.50" parses as 1234.50 and is written as "1234.50" with a period, whatever the
        ' server locale.
        If Not Decimal.TryParse(price, NumberStyles.Number, CultureInfo.InvariantCulture, priceValue) Then conn.die("输入的价格不对,请输入正确的数字!")

        conn.db("update {pre}order set {pre}moneytotal=" & priceValue.ToString(CultureInfo.InvariantCulture) & " where {pre}id=" & idValue.ToString(CultureInfo.InvariantCulture), "execute")

        Fun.alertMsg("恭喜,订单总价修改成功!", Fun.getRefer)

    End Sub


End Class
