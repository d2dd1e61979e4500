' Saves a product from the admin form, either updating an existing row or inserting a new one,
' depending on the action word taken from Template.Arr(1). Every posted field is read first, and
' numeric fields fall back to 0 when they are empty or not numeric. Those numbers are then bound
' as positional ? parameters through conn.db. Text fields are written into the SQL as
' single-quoted literals after passing through SqlLiteralText. Each branch then writes an admin
' log entry and echoes a result message.
Imports System.Web
Partial Public Class content

#Region" 商品管理 "
    '产品管理＝保存,保存中含有添加与修改功能
    Sub ProductSave()
        ' Only "edit" and "add" are handled by the Select Case below; any other value reads the
        ' form but writes nothing.
        Dim mType As String
        mType=Template.Arr(1)
        Dim AlarmNum,AttributeCart,brand,fromUrl,Weight,scoreSend,score,PriceMarket,SaleNum,StartDate,EndDate,IsLimitbuy,LimitBuyTaskID,LimitBuyPrice,LimitBuyAmount As String
        Dim id, name, type, pic, downdata, attribute, note, keyword, price, amount, hit, commend, des, enname, propertyStr, Unit, Discount As String
        Dim sql,num As String
        
        num=0
        enname=""
        ' The id is used only by the edit branch, where it is concatenated into the where clause,
        ' so a non-numeric value becomes 0.
        id=fun.getForm("pre_id","post")
         '判断ID格式是否合格（防止XSS漏洞）
        If Not fun.isNum(id) then
            id=0
        end if
        name=fun.getForm("pre_name","post")
        type=fun.getForm("pre_type","post")
        ' type goes to the SQL as a number, so a non-numeric value is rejected here rather
        ' than defaulted.
        If fun.isNul(type) OrElse Not IsNumeric(type) Then
            fun.die("请选择分类")
        End If
        pic = fun.getForm("pic","post")
        downdata = fun.getForm("pre_downdata","post")
        attribute = fun.getForm("pre_attribute","post")
        note = fun.getForm("pre_note","post")
        ' Carriage returns and line feeds are removed from the keywords, so "a" CR LF "b" is
        ' stored as "ab".
        keyword = Replace(Replace(fun.getForm("keyword","post"),Chr(13),""),Chr(10),"")
        price = fun.getForm("pre_price","post")
        '判断价格格式是否合格,不合格置0
        If Not fun.isNum(price) Then price = 0
        amount = fun.getForm("pre_amount","post")
        '判断库存格式是否合格
        If Not fun.isNum(amount) Then amount = 0
        hit = fun.getForm("pre_hit","post")
        If Not fun.isNum(hit) Then hit = 0
        commend = fun.getForm("pre_commend","post")
        ' commend is concatenated straight into the SQL text instead of being bound as a
        ' parameter, so it is reduced to an integer or 0 here.
        If fun.isNum(commend) Then
          commend = CInt(commend)
        Else
          commend = 0
        End If
        ' All spaces are stripped from the property string, so "red, blue" becomes "red,blue".
        propertyStr = Replace(fun.getForm("Property","post")," ","")
        AttributeCart = fun.getForm("AttributeCart","post")
        des = fun.getForm("pre_content","post")
        Unit=fun.getForm("Unit","post")
        brand = fun.getForm("brand","post")  '品牌
        fromUrl = fun.getForm("pre_fromUrl","post")

        AlarmNum=fun.getForm("AlarmNum","post")
        If Not fun.isNum(AlarmNum) Then AlarmNum = 0
        Weight=fun.getForm("Weight","post")
        If fun.isNul(Weight) OrElse Not IsNumeric(Weight) Then Weight = 0
        scoreSend=fun.getForm("pre_score_send","post")
        If fun.isNul(scoreSend) OrElse Not IsNumeric(scoreSend) Then scoreSend = 0
        score=fun.getForm("pre_score","post")
        If fun.isNul(score) OrElse Not IsNumeric(score) Then score = 0
        PriceMarket=fun.getForm("Price_Market","post")
        If fun.isNul(PriceMarket) OrElse Not IsNumeric(PriceMarket) Then PriceMarket = 0

        Discount=fun.getForm("Discount","post")
        If fun.isNul(Discount) OrElse Not IsNumeric(Discount) Then Discount = 0
        SaleNum=fun.getForm("pre_SaleNum","post")
        If fun.isNul(SaleNum) OrElse Not IsNumeric(SaleNum) Then SaleNum = 0
        StartDate=fun.getForm("StartDate","post")
        ' Empty dates default to the current time, which becomes text because the variable is a
        ' String. That text is later embedded as a quoted literal.
        If fun.isNul(StartDate) Then StartDate = Now
        EndDate=fun.getForm("EndDate","post")
        If fun.isNul(EndDate) Then EndDate = Now
        '限购信息
        IsLimitbuy=fun.getForm("IsLimitbuy","post")
        ' IsLimitbuy also chooses which field name is read on the next line. For example, a value
        ' of 2 reads "LimitBuyTaskID2" and 0 reads "LimitBuyTaskID0".
        If IsLimitbuy = "" OrElse Not IsNumeric(IsLimitbuy) Then IsLimitbuy=0
        LimitBuyTaskID=fun.getForm("LimitBuyTaskID"&IsLimitbuy,"post")
        If LimitBuyTaskID = "" OrElse Not IsNumeric(LimitBuyTaskID) Then LimitBuyTaskID=0
        LimitBuyPrice=fun.getForm("LimitBuyPrice","post")
        If Not IsNumeric(LimitBuyPrice) Then LimitBuyPrice=0
        LimitBuyAmount=fun.getForm("LimitBuyAmount","post")
        If Not IsNumeric(LimitBuyAmount) Then LimitBuyAmount=0

        Select Case mType
          Case "edit"
            '修改
            sql="{pre}LimitBuyAmount=?,{pre}LimitBuyPrice=?,{pre}LimitBuyTaskID=?,{pre}IsLimitbuy=?,{pre}letter='" & SqlLiteralText(Left(enname,1)) & "',{pre}keyword='" & SqlLiteralText(keyword) & "',{pre}hit=?,{pre}name='" & SqlLiteralText(name) & "',{pre}type=?,{pre}pic='" & SqlLiteralText(pic) & "',{pre}des='" & SqlLiteralText(des) & "',{pre}enname='" & SqlLiteralText(enname) & "',{pre}commend=" & commend & ",{pre}downdata='" & SqlLiteralText(downdata) & "',{pre}attribute='" & SqlLiteralText(attribute) & "',{pre}price=?,{pre}amount=?,{pre}addtime=" & fun.getconfig("SqlNowString") & ",{pre}note='" & SqlLiteralText(note) & "',{pre}AttributeCart='" & SqlLiteralText(AttributeCart) & "',{pre}Unit='" & SqlLiteralText(Unit) & "',{pre}Discount=?,{pre}AlarmNum=?,{pre}Weight=?,{pre}scoreSend=?,{pre}score=?,{pre}PriceMarket=?,{pre}SaleNum=?,{pre}StartDate='" & SqlLiteralText(StartDate) & "',{pre}EndDate='" & SqlLiteralText(EndDate) & "',{pre}brand='" & SqlLiteralText(brand) & "',{pre}fromUrl='" & SqlLiteralText(fromUrl) & "',{pre}Property='" & SqlLiteralText(propertyStr) & "'"
            sql="update {pre}product set " & sql & " where {pre}id=" & id
            ' The CDbl arguments fill the ? placeholders strictly by position, from LimitBuyAmount
            ' first through SaleNum last. Adding or moving a placeholder in the SQL requires the
            ' same change in this argument list.
            conn.db(sql,"execute",CDbl(LimitBuyAmount),CDbl(LimitBuyPrice),CDbl(LimitBuyTaskID),CDbl(IsLimitbuy),CDbl(hit),CDbl(type),CDbl(price),CDbl(amount),CDbl(Discount),CDbl(AlarmNum),CDbl(Weight),CDbl(scoreSend),CDbl(score),CDbl(PriceMarket),CDbl(SaleNum))
            admin.InsertLog(1,"数据→商品管理→编辑→确认保存（商品ID为：" & id & "")

            ' Bundle sales are handled only for edits, using the same id that the update targeted.
            addBundleSale(id)

            fun.echo("商品修改成功！")
          Case "add"
            '添加
            sql="insert into {pre}product({pre}name,{pre}type,{pre}pic,{pre}downdata,{pre}attribute,{pre}note,{pre}keyword,{pre}price,{pre}amount,{pre}hit,{pre}commend,{pre}des,{pre}enname,{pre}letter,{pre}datetime,{pre}addtime,{pre}recycle,{pre}dayhit,{pre}weekhit,{pre}monthhit,{pre}score,{pre}AttributeCart,{pre}Unit,{pre}Discount,{pre}AlarmNum,{pre}Weight,{pre}scoreSend,{pre}PriceMarket,{pre}SaleNum,{pre}StartDate,{pre}EndDate,{pre}brand,{pre}fromUrl,{pre}IsLimitbuy,{pre}LimitBuyTaskID,{pre}LimitBuyPrice,{pre}LimitBuyAmount,{pre}Property) values ('" & SqlLiteralText(name) & "',?,'" & SqlLiteralText(pic) & "','" & SqlLiteralText(downdata) & "','" & SqlLiteralText(attribute) & "','" & SqlLiteralText(note) & "','" & SqlLiteralText(keyword) & "',?,?,?," & commend & ",'" & SqlLiteralText(des) & "','" & SqlLiteralText(enname) & "','" & SqlLiteralText(left(enname,1)) & "'," & fun.getconfig("SqlNowString") & "," & fun.getconfig("SqlNowString") & ",0,0,0,0,?,'" & SqlLiteralText(AttributeCart) & "','" & SqlLiteralText(Unit) & "',?,?,?,?,?,?,'" & SqlLiteralText(StartDate) & "','" & SqlLiteralText(EndDate) & "','" & SqlLiteralText(brand) & "','" & SqlLiteralText(fromUrl) & "',?,?,?,?,'" & SqlLiteralText(propertyStr) & "')"
            ' The binding order here differs from the edit branch: type comes first and
            ' LimitBuyAmount last, matching the order of ? in this insert.
            conn.db(sql,"execute",CDbl(type),CDbl(price),CDbl(amount),CDbl(hit),CDbl(score),CDbl(Discount),CDbl(AlarmNum),CDbl(Weight),CDbl(scoreSend),CDbl(PriceMarket),CDbl(SaleNum),CDbl(IsLimitbuy),CDbl(LimitBuyTaskID),CDbl(LimitBuyPrice),CDbl(LimitBuyAmount))
            admin.InsertLog(1,"数据→商品添加")
            fun.echo("商品添加成功！")
        End Select

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, turning
    ''' "O'Brien" into "O''Brien". Nothing becomes an empty string.
    ''' </summary>
    Private Function SqlLiteralText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

#End Region


End Class
