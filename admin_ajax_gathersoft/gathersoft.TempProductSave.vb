' Saves an edited product from the temporary collection table: it reads the posted form fields,
' packs the picture groups into one delimited string, and writes everything with a single UPDATE
' on {pre}tempproduct keyed by the posted id. Numeric fields that fail Fun.isNum fall back to 0
' and are written unquoted. Text fields pass through QuoteSqlText before they go inside quoted SQL
' literals. After executing the update it logs the edit through admin.InsertLog and calls
' Fun.alertMsg with Fun.getRefer.
Partial Public Class gathersoft
    '临时库产品保存***************************************
    Sub TempProductSave()
        Dim Arr As String = Template.Arr(1)
        Dim Num As Integer = 0
        Dim AlarmNum, BgColorStr, EndDate As String
        Dim BgColor() As String
        Dim PicId As String
        Dim PicIdArr() As String
        Dim j, i As Integer
        Dim Content, Name, [Type], pic, Downdata, Attribute, Note, KeyWord, Price, Amount, Hit, Commend, AttributeCart, Unit, Discount, Weight, ScoreSend, Score, PriceMarket, SellOut, Sql, ID, Letter, StartDate, brand, fromUrl As String
        ID = Fun.getForm("pre_id", "post")
        ' A non-numeric id becomes 0, so the where clause then targets id 0.
        If Not Fun.isNum(ID) Then ID = 0

        Name = Fun.getForm("pre_title", "post")
        [Type] = Fun.getForm("pre_type", "post")
        ' The category is concatenated into the SQL without quotes, so it must be numeric;
        ' otherwise Fun.die is reached before any write.
        If Fun.isNul([Type]) OrElse Not Fun.isNum([Type]) Then Fun.die("请选择分类")

        BgColorStr = Fun.getForm("bgcolor", "post")
        ' BgColor(j) is the colour for the j-th picture group; the added leading space only
        ' affects the first entry and is removed by Trim where it is used, e.g. "red,blue" gives "
        ' red" and "blue".
        BgColor = Split(" " & BgColorStr, ",")

        PicId = Fun.getForm("picid", "post")
        ' Each id in picid names one group whose files, widths and heights come from the fields
        ' pic<id>, W<id> and H<id>; ids are trimmed before the names are built.
        PicIdArr = Split(PicId, ",")
        pic = ""
        For j = 0 To UBound(PicIdArr)
            Dim AttributePic(), AttributeW(), AttributeH() As String
            AttributePic = Split(Fun.getForm("pic" & Trim(PicIdArr(j)), "post"), ",")
            ' Widths and heights are indexed by the same i as the file list, so the i-th file is
            ' paired with the i-th width and height.
            AttributeW = Split(" " & Fun.getForm("W" & Trim(PicIdArr(j)), "post"), ",")
            AttributeH = Split(" " & Fun.getForm("H" & Trim(PicIdArr(j)), "post"), ",")
            Dim StrList As String = ""
            For i = 0 To UBound(AttributePic)
                ' Each picture becomes "file[taldebex:1]colour[taldebex:1]W[taldebex:1]H[taldebex:2]", and
                ' each group ends with "[taldebex:3]". For example, pic1="a.jpg,b.jpg", colour
                ' "red", W="100,200", H="50,60" gives
                ' "a.jpg[taldebex:1]red[taldebex:1]100[taldebex:1]50[taldebex:2]b.jpg[taldebex:1]red[taldebex:1]200[taldebex:1]60[taldebex:2][taldebex:3]".
                StrList = StrList & Trim(AttributePic(i)) & "[taldebex:1]" & Trim(BgColor(j)) & "[taldebex:1]" & Trim(AttributeW(i)) & "[taldebex:1]" & Trim(AttributeH(i)) & "[taldebex:2]"
            Next
            ' Groups are appended in the order their ids appear in picid.
            pic = pic & StrList & "[taldebex:3]"
        Next
        Downdata = Fun.getForm("pre_downdata", "post")
        Attribute = Fun.getForm("pre_attribute", "post")
        Note = Fun.getForm("pre_note", "post")
        ' Carriage returns and line feeds are removed so the keyword is stored on one line.
        KeyWord = Replace(Replace(Fun.getForm("keyword", "post"), Chr(13), ""), Chr(10), "") '关键词
        Price = Fun.getForm("pre_price", "post")
        If Not Fun.isNum(Price) Then Price = 0
        Amount = Fun.getForm("pre_amount", "post")
        If Not Fun.isNum(Amount) Then Amount = 0
        Hit = Fun.getForm("pre_hit", "post")
        If Not Fun.isNum(Hit) Then Hit = 0
        Commend = Fun.getForm("pre_commend", "post")
        ' CInt rounds a decimal value, e.g. "2.6" becomes 3, and the result is stored back as text
        ' for the SQL string.
        If Fun.isNum(Commend) Then
            Commend = CInt(Commend)
        Else
            Commend = 0
        End If

        AttributeCart = Fun.getForm("AttributeCart", "post")
        Content = Fun.getForm("pre_content", "post")

        Unit = Fun.getForm("Unit", "post")
        brand = Fun.getForm("brand", "post")
        fromUrl = Fun.getForm("pre_fromUrl", "post")
        AlarmNum = Fun.getForm("AlarmNum", "post")
        If Not Fun.isNum(AlarmNum) Then AlarmNum = 0
        Weight = Fun.getForm("Weight", "post")
        If Not Fun.isNum(Weight) Then Weight = 0
        ScoreSend = Fun.getForm("pre_score_send", "post")
        If Not Fun.isNum(ScoreSend) Then ScoreSend = 0
        Score = Fun.getForm("pre_score", "post")
        If Not Fun.isNum(Score) Then Score = 0
        PriceMarket = Fun.getForm("Price_Market", "post")
        If Not Fun.isNum(PriceMarket) Then PriceMarket = 0
        Discount = Fun.getForm("Discount", "post")
        If Not Fun.isNum(Discount) Then Discount = 0
        SellOut = Fun.getForm("pre_sellOut", "post")
        If Not Fun.isNum(SellOut) Then SellOut = 0
        StartDate = Fun.getForm("StartDate", "post")
        ' An empty date becomes Now(), which is turned into text when it is assigned and is then
        ' quoted like any other text value.
        If Fun.isNul(StartDate) Then StartDate = Now()
        EndDate = Fun.getForm("EndDate", "post")
        If Fun.isNul(EndDate) Then EndDate = Now()
        Letter = ""
        ' Letter is empty here, so both letter and enname are written as empty strings; addtime
        ' takes the SQL expression from the SqlNowString config entry rather than a quoted value.
        Sql = "{pre}letter='" & QuoteSqlText(Left(Letter, 1)) & "',{pre}keyword='" & QuoteSqlText(KeyWord) & "',{pre}hit=" & Hit & ",{pre}name='" & QuoteSqlText(Name) & "',{pre}type=" & [Type] & ",{pre}pic='" & QuoteSqlText(pic) & "',{pre}des='" & QuoteSqlText(Content) & "',{pre}enname='" & QuoteSqlText(Letter) & "',{pre}commend=" & Commend & ",{pre}downdata='" & QuoteSqlText(Downdata) & "',{pre}attribute='" & QuoteSqlText(Attribute) & "',{pre}price=" & Price & ",{pre}amount=" & Amount & ",{pre}addtime=" & Fun.getconfig("SqlNowString") & ",{pre}note='" & QuoteSqlText(Note) & "',{pre}AttributeCart='" & QuoteSqlText(AttributeCart) & "',{pre}Unit='" & QuoteSqlText(Unit) & "',{pre}Discount=" & Discount & ",{pre}AlarmNum=" & AlarmNum & ",{pre}Weight=" & Weight & ",{pre}scoreSend=" & ScoreSend & ",{pre}score=" & Score & ",{pre}PriceMarket=" & PriceMarket & ",{pre}SellOut=" & SellOut & ",{pre}StartDate='" & QuoteSqlText(StartDate) & "',{pre}EndDate='" & QuoteSqlText(EndDate) & "',{pre}brand='" & QuoteSqlText(brand) & "',{pre}fromUrl='" & QuoteSqlText(fromUrl) & "'"
        Sql = "update {pre}tempproduct set " & Sql & " where {pre}id=" & ID
        conn.db(Sql, "execute")
        ' The log entry records the id that was edited.
        admin.InsertLog(1, "采集→临时库→编辑→确认保存（商品ID为：" & ID & "）")
        Fun.alertMsg("商品修改成功！", Fun.getRefer)
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil; Nothing yields an empty string.
    ''' </summary>
    Private Function QuoteSqlText(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Replace(Value, "'", "''")
    End Function
End Class
