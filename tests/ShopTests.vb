Imports System.Collections.Specialized
Imports System.Net
Imports Xunit

' The jobs of 012 shop, run through the site with a manager's cookies.
<Collection("site")>
Public Class ShopTests
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' The fields are name and value in turn, and they are posted with the manager's cookies to the
    ''' shop handler under the query given.
    ''' </summary>
    Private Function Shop(ByVal query As String, ByVal ParamArray fields() As String) As String
        Return Site.Request("shop", query, fields)
    End Function

    <Fact>
    Public Sub PubByxxMakesUnassignedCodesAndRefusesACountOfNought()
        ' Coupon 1201 is worth 10, and the codes made from it should carry that amount.
        Site.Execute("insert into cms_ShopCoupon(cms_id,cms_FaceValue) values (1201,10)")
        ' Site.Alert wraps the message in the same form that the handler answers with.
        Assert.Equal(Site.Alert("恭喜,批量生成了3张优惠券号!"), Shop("PubByxx/1201", "Num", "3"))
        ' Column joins rows with spaces. Each of the three codes is 11 characters long, starts
        ' with C, has no owner, is unused (0) and carries the face value as 10.0.
        Assert.Equal("11|0|10.0 11|0|10.0 11|0|10.0", Site.Column("ShopCouponUser", "length(cms_CouponNum)||'|'||cms_UseFlag||'|'||cms_AvailableMoney", "cms_CouponID=1201 and cms_UserName='' and cms_CouponNum like 'C%'"))
        Assert.Equal("对不起,输入的生成张数必须大于0", Shop("PubByxx/1201", "Num", "0"))
        ' A refused count of 0 adds nothing: the three codes from before stay alone.
        Assert.Equal(3L, Site.Scalar("select count(*) from cms_ShopCouponUser where cms_CouponID=1201"))
    End Sub

    <Fact>
    Public Sub PubByUserGroupSaveGivesACodeToEachMemberOfTheGroups()
        ' The users' group ids are 1202, 1203 and 1204, so a list of 1202 and 1203 reaches exactly
        ' two of them.
        Site.Execute("insert into cms_ShopCoupon(cms_id,cms_FaceValue) values (1202,25);
            insert into cms_user(cms_Name,cms_GroupID) values ('shop_g1',1202),('shop_g2',1203),('shop_g3',1204)")
        ' A space after the comma in the group list is accepted.
        Assert.Equal(Site.Alert("恭喜,成功发放2个用户!"), Shop("PubByUserGroupSave/1202", "GroupID", "1202, 1203"))
        Assert.Equal("shop_g1:25.0 shop_g2:25.0", Site.Column("ShopCouponUser", "cms_UserName||':'||cms_AvailableMoney", "cms_CouponID=1202"))
        ' A list with a non-numeric entry is refused as a whole, even though group 1204 has a
        ' member.
        Assert.Equal("对不起,您没有选择用户组", Shop("PubByUserGroupSave/1202", "GroupID", "1204;x"))
    End Sub

    <Fact>
    Public Sub PubByUserSaveGivesACodeToEachNamedUser()
        Site.Execute("insert into cms_ShopCoupon(cms_id,cms_FaceValue) values (1203,5)")
        ' Names are split at the comma and trimmed, and the quote in o'shop is stored as typed.
        Assert.Equal(Site.Alert("恭喜,成功发放2个用户!"), Shop("PubByUserSave/1203", "user", "shop_u1, o'shop"))
        Assert.Equal("shop_u1:5.0 o'shop:5.0", Site.Column("ShopCouponUser", "cms_UserName||':'||cms_AvailableMoney", "cms_CouponID=1203"))
        ' A blank user list is refused.
        Assert.Equal("对不起,您没有选择用户", Shop("PubByUserSave/1203", "user", " "))
    End Sub

    <Fact>
    Public Sub CouponSaveAddsAndEditsAndCouponDelDeletes()
        ' The fields alternate name and value, so fields(1) is the coupon name changed below.
        Dim fields = {"Coupon", "shop_c1", "BeginDate", "2024-01-01", "EndDate", "2024-12-31", "FaceValue", "10", "MaxDiscount", "5", "CouponType", "1", "MinAmount", "50", "Status", "1"}
        Assert.Equal("True", Shop("CouponSave/add", fields))
        fields(1) = "shop_c2"
        Assert.Equal("True", Shop("CouponSave/add", fields))
        Dim id = Site.Scalar("select cms_id from cms_ShopCoupon where cms_name='shop_c2'")
        ' The edit takes its id from the path. The quote in the new name is stored as typed, and
        ' an empty Alert marks success.
        Assert.Equal(Site.Alert(), Shop("CouponSave/edit/" & id, "Coupon", "shop_c2'", "BeginDate", "2024-06-01", "EndDate", "2024-09-30", "FaceValue", "20.5", "MaxDiscount", "1", "CouponType", "2", "MinAmount", "90", "Status", "0"))
        ' Numeric columns come back as reals, so 10 reads 10.0 and 20.5 reads 20.5; BeginDate is
        ' not in the checked columns.
        Assert.Equal("shop_c1|10.0|5.0|1|50.0|1|2024-12-31 shop_c2'|20.5|1.0|2|90.0|0|2024-09-30", Site.Column("ShopCoupon", "cms_name||'|'||cms_FaceValue||'|'||cms_MaxDiscount||'|'||cms_CouponType||'|'||cms_MinAmount||'|'||cms_Status||'|'||cms_EndDate", "cms_name like 'shop_c%'"))
        ' id - 1 is taken to be shop_c1's id, as the two were added one after the other, and the
        ' space after the comma is accepted.
        Assert.Equal("True", Shop("CouponDel/" & (id - 1) & ", " & id))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_ShopCoupon where cms_name like 'shop_c%'"))
    End Sub

    <Fact>
    Public Sub DeliveryUpdateAddsEditsAndDeletesRates()
        ' An empty Order is accepted, and the quote in ToCity is stored as typed.
        Assert.Equal(Site.Alert("恭喜您！保存设置成功！"), Shop("DeliveryUpdate/add", "Order", "", "ExpressID", "1", "ToCity", "Shop'ville", "carriage", "5", "fweight", "1", "cFee", "2", "wFee", "0.5", "DefaultCity", "FR"))
        Shop("DeliveryUpdate/add", "Order", "2", "ExpressID", "1", "ToCity", "ShopTown", "carriage", "6", "fweight", "1", "cFee", "2", "wFee", "1", "DefaultCity", "FR")
        ' The two ids come back in Column's order and are split at the spaces.
        Dim ids = Site.Column("Delivery", "cms_id", "cms_ToCity like 'Shop%'").Split(" "c)
        ' pre_id lists the rows to edit, each field name carries its row id, and isDefault names
        ' the one row that becomes default.
        Assert.Equal(Site.Alert(), Shop("DeliveryUpdate/edit", "pre_id", ids(0) & ", " & ids(1), "isDefault", ids(1),
                                  "ExpressID" & ids(0), "7", "Order" & ids(0), "3", "ToCity" & ids(0), "ShopA", "carriage" & ids(0), "4", "fweight" & ids(0), "1", "cFee" & ids(0), "1", "wFee" & ids(0), "1", "DefaultCity" & ids(0), "IT",
                                  "ExpressID" & ids(1), "8", "Order" & ids(1), "4", "ToCity" & ids(1), "ShopB", "carriage" & ids(1), "9", "fweight" & ids(1), "2", "cFee" & ids(1), "3", "wFee" & ids(1), "0", "DefaultCity" & ids(1), "DE"))
        ' The row named in isDefault gets 1 and the other 0; carriage is stored as a real.
        Assert.Equal("ShopA|7|3|4.0|IT|0 ShopB|8|4|9.0|DE|1", Site.Column("Delivery", "cms_ToCity||'|'||cms_ExpressID||'|'||cms_orderid||'|'||cms_carriage||'|'||cms_DefaultCity||'|'||cms_isDefault", "cms_ToCity like 'Shop%'"))
        ' An edit that posts no default keeps the current one.
        Assert.Equal(Site.Alert(), Shop("DeliveryUpdate/edit", "pre_id", ids(0), "ExpressID" & ids(0), "7", "Order" & ids(0), "3", "ToCity" & ids(0), "ShopC", "carriage" & ids(0), "4", "fweight" & ids(0), "1", "cFee" & ids(0), "1", "wFee" & ids(0), "1", "DefaultCity" & ids(0), "IT"))
        ' With no isDefault posted, ShopB keeps its default while ShopA is renamed ShopC.
        Assert.Equal("ShopC|0 ShopB|1", Site.Column("Delivery", "cms_ToCity||'|'||cms_isDefault", "cms_ToCity like 'Shop%'"))
        ' Deletion takes the id from the path.
        Assert.Equal(Site.Alert("删除成功！"), Shop("DeliveryUpdate/del/" & ids(0)))
        Assert.Equal("ShopB", Site.Column("Delivery", "cms_ToCity", "cms_ToCity like 'Shop%'"))
    End Sub

    <Fact>
    Public Sub DeliveryTypeAddsEditsAndDeletesKinds()
        ' An empty orderid is accepted.
        Assert.Equal(Site.Alert(), Shop("DeliveryType/add", "name", "ShopPost", "enname", "post", "orderid", ""))
        Shop("DeliveryType/add", "name", "ShopShip", "enname", "ship", "orderid", "3")
        ' An empty name is refused with a message and no row is added.
        Assert.Equal("请输入付款方式名!", Shop("DeliveryType/add", "name", "", "enname", "none"))
        Dim ids = Site.Column("DeliveryType", "cms_id", "cms_name like 'Shop%'").Split(" "c)
        ' pre_id lists both rows, each field name carries its row id, and isDefault picks the
        ' first row.
        Shop("DeliveryType/edit", "pre_id", ids(0) & "," & ids(1), "isDefault", ids(0), "Name" & ids(0), "ShopMail", "orderid" & ids(0), "7", "enname" & ids(0), "mail",
             "Name" & ids(1), "ShopBoat", "orderid" & ids(1), "8", "enname" & ids(1), "boat")
        Assert.Equal("ShopMail|mail|7|1 ShopBoat|boat|8|0", Site.Column("DeliveryType", "cms_name||'|'||cms_enname||'|'||cms_orderid||'|'||cms_isDefault", "cms_name like 'Shop%'"))
        Assert.Equal(Site.Alert(), Shop("DeliveryType/edit", "pre_id", ids(1), "Name" & ids(1), "ShopBoat", "orderid" & ids(1), "8", "enname" & ids(1), "raft"))
        ' An edit of ShopBoat alone, with no isDefault, leaves ShopMail as the default.
        Assert.Equal("mail|1 raft|0", Site.Column("DeliveryType", "cms_enname||'|'||cms_isDefault", "cms_name like 'Shop%'"))
        ' Deletion here takes its ids from the posted pre_id.
        Assert.Equal(Site.Alert(), Shop("DeliveryType/del", "pre_id", ids(0)))
        Assert.Equal("ShopBoat", Site.Column("DeliveryType", "cms_name", "cms_name like 'Shop%'"))
    End Sub

    <Fact>
    Public Sub PaymentTypeAddsEditsAndDeletesKinds()
        ' An empty OrderID is accepted.
        Assert.Equal(Site.Alert(), Shop("PaymentType/add", "TypeName", "ShopBank", "Discount", "0", "OrderID", ""))
        Shop("PaymentType/add", "TypeName", "ShopCard", "Discount", "1.5", "OrderID", "2")
        ' An empty Discount is refused with the numbers-only message.
        Assert.Equal("加收费用必须用数字!", Shop("PaymentType/add", "TypeName", "ShopCash", "Discount", ""))
        Dim ids = Site.Column("PaymentType", "cms_id", "cms_Name like 'Shop%'").Split(" "c)
        Shop("PaymentType/edit", "pre_id", ids(0) & "," & ids(1), "isDefault", ids(1), "Name" & ids(0), "ShopWire", "Discount" & ids(0), "0.5", "OrderID" & ids(0), "4",
             "Name" & ids(1), "ShopCredit", "Discount" & ids(1), "2", "OrderID" & ids(1), "5")
        ' Discount 2 is stored as 2.0, and isDefault goes to the second row as posted.
        Assert.Equal("ShopWire|0.5|4|0 ShopCredit|2.0|5|1", Site.Column("PaymentType", "cms_Name||'|'||cms_Discount||'|'||cms_orderid||'|'||cms_isDefault", "cms_Name like 'Shop%'"))
        Assert.Equal(Site.Alert(), Shop("PaymentType/edit", "pre_id", ids(0), "Name" & ids(0), "ShopCheque", "Discount" & ids(0), "0.5", "OrderID" & ids(0), "4"))
        ' An edit with no isDefault keeps ShopCredit as the default.
        Assert.Equal("ShopCheque|0 ShopCredit|1", Site.Column("PaymentType", "cms_Name||'|'||cms_isDefault", "cms_Name like 'Shop%'"))
        ' Both ids go in the path, split by a comma.
        Assert.Equal(Site.Alert(), Shop("PaymentType/del/" & ids(0) & "," & ids(1)))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_PaymentType where cms_Name like 'Shop%'"))
    End Sub

    <Fact>
    Public Sub ClientSignUpMarksTheOrderSignedAndItsDeliveryLog()
        ' The order starts at DeliverStatus 1 with one delivery log row.
        Site.Execute("insert into cms_Order(cms_id,cms_OrderID,cms_DeliverStatus) values (1205,'SO1205',1); insert into cms_LogDeliver(cms_OrderID) values ('SO1205')")
        Assert.Equal(Site.Alert(), Shop("ClientSignUp/1205"))
        ' Signing sets the order's DeliverStatus to 2 and its log's status to 1.
        Assert.Equal("2|1", Site.Scalar("select cms_DeliverStatus||'|'||(select cms_Status from cms_LogDeliver where cms_OrderID='SO1205') from cms_Order where cms_id=1205"))
        ' An id with no order is refused.
        Assert.Equal("参数错误!", Shop("ClientSignUp/1299999"))
    End Sub

    <Fact>
    Public Sub ModifyTotalPriceSetsTheTotalAndRefusesText()
        Site.Execute("insert into cms_Order(cms_id,cms_MoneyTotal) values (1206,30)")
        Assert.Equal(Site.Alert("恭喜,订单总价修改成功!"), Shop("ModifyTotalPrice/1206", "price", "88.8"))
        ' Text is refused, so the total set just before stays.
        Assert.Equal("输入的价格不对,请输入正确的数字!", Shop("ModifyTotalPrice/1206", "price", "abc"))
        ' Scalar hands back the stored real, which compares equal to 88.8.
        Assert.Equal(88.8, Site.Scalar("select cms_MoneyTotal from cms_Order where cms_id=1206"))
    End Sub

    <Fact>
    Public Sub DoModifyInfoSaveUpdatesTheOrder()
        Site.Execute("insert into cms_Order(cms_id) values (1207)")
        Assert.Equal(Site.Alert("恭喜，信息修改成功！"), Shop("DoModifyInfoSave/1207", "ContactMan", "Bob O'Brien", "Address", "1 Main St", "ToCity", "Paris", "Remark", "fast", "InvoiceBankCard", "BC",
                                                    "PaymentType", "2", "DeliverType", "x1", "NeedInvoice", "", "prov", "P", "town", "T", "city", "C"))
        ' The quoted contact name is stored as typed. DeliverType x1 is saved as 1 and an empty
        ' NeedInvoice as 0, while prov, town and city are joined with [taldebex:1] into
        ' cms_Province.
        Assert.Equal("Bob O'Brien|1 Main St|Paris|fast|BC|2|1|0|P[taldebex:1]T[taldebex:1]C", Site.Scalar("select cms_ContactMan||'|'||cms_Address||'|'||cms_ToCity||'|'||cms_Remark||'|'||cms_InvoiceBankCard||'|'||cms_PaymentType||'|'||cms_DeliverType||'|'||cms_NeedInvoice||'|'||cms_Province from cms_Order where cms_id=1207"))
    End Sub

    <Fact>
    Public Sub DoModifyProductSaveEditsEachPostedLine()
        Site.Execute("insert into cms_OrderItem(cms_id,cms_orderid) values (1208,1208),(1209,1208)")
        ' pre_id lists the lines, and each posted field carries its line's id.
        Assert.Equal(Site.Alert("恭喜，订单商品修改成功"), Shop("doModifyProductSave", "pre_id", "1208,1209", "Amount1208", "2", "PriceOriginal1208", "11", "RealPrice1208", "8.5", "AttributeCart1208", "red",
                                                      "Amount1209", "3", "PriceOriginal1209", "44", "RealPrice1209", "33", "AttributeCart1209", "L"))
        Assert.Equal("2|11.0|8.5|red 3|44.0|33.0|L", Site.Column("OrderItem", "cms_Amount||'|'||cms_PriceOriginal||'|'||cms_RealPrice||'|'||cms_AttributeCart", "cms_orderid=1208"))
    End Sub

    ' A product that is already a line of another order is still added to this one, once.
    <Fact>
    Public Sub ProAddToOrderAddsEachProductOnceAtTheMemberPrice()
        ' Product 1211 already sits in order 1299, which must not stop it being added to order
        ' 1210.
        Site.Execute("insert into cms_product(cms_id,cms_name,cms_price,cms_PriceMember,cms_ServiceTerm) values (1211,'p1',10,9,1),(1212,'p2',40,35,0);
            insert into cms_OrderItem(cms_orderid,cms_proid) values (1299,1211)")
        Assert.Equal(Site.Alert("恭喜，已成功将选中的商品加入订单中!"), Shop("ProAddToOrder/1210/1211, 1212"))
        ' 1212 is already in order 1210, so posting it again adds no second line.
        Shop("ProAddToOrder/1210/1212")
        ' PriceOriginal is the product price, while Price, RealPrice and TotalPrice are the member
        ' price for an amount of 1. ServiceTerm is copied from the product.
        Assert.Equal("1211|10.0|9.0|9.0|9.0|1|1 1212|40.0|35.0|35.0|35.0|1|0", Site.Column("OrderItem", "cms_proid||'|'||cms_PriceOriginal||'|'||cms_Price||'|'||cms_RealPrice||'|'||cms_TotalPrice||'|'||cms_Amount||'|'||cms_ServiceTerm", "cms_orderid=1210"))
        ' A list with a non-numeric entry is refused.
        Assert.Equal("参数错误!", Shop("ProAddToOrder/1210/1211;x"))
    End Sub

    <Fact>
    Public Sub GetPackageProListsMatchingProductsByPrice()
        Site.Execute("insert into cms_product(cms_id,cms_name,cms_price,cms_recycle) values (1213,'shopkw a',10,0),(1214,'shopkw b',20,0),(1215,'shopkw c',5,1)")
        ' The recycled 1215 is left out, and the rest come from the higher price down: 1214 at 20,
        ' then 1213 at 10.
        Assert.Equal("<option value='1214'>shopkw b</option><option value='1213'>shopkw a</option>", Shop("GetPackagePro/shopkw"))
        ' With the range 15 to 25, only the product at 20 stays.
        Assert.Equal("<option value='1214'>shopkw b</option>", Shop("GetPackagePro/shopkw//1/15/25"))
    End Sub

    <Fact>
    Public Sub OrderAllDelDeletesOrdersWithTheirLines()
        Site.Execute("insert into cms_Order(cms_id) values (1216),(1217),(1218); insert into cms_OrderItem(cms_orderid) values (1216),(1217),(1218)")
        ' Orders 1216 and 1217 are deleted from the posted pre_id.
        Assert.Equal(Site.Alert(), Shop("OrderAllDel", "pre_id", "1216, 1217"))
        ' With topic in the path and getRefer posted, the answer is a script that sends the
        ' browser to getRefer.
        Assert.Equal("<script>location.href='/admin/orders.html';</script>", Shop("OrderAllDel/1218/topic", "getRefer", "/admin/orders.html"))
        ' The sum counts both orders and lines, so 0 shows that each order went with its lines.
        Assert.Equal(0L, Site.Scalar("select (select count(*) from cms_Order where cms_id between 1216 and 1218)+(select count(*) from cms_OrderItem where cms_orderid between 1216 and 1218)"))
        ' The delete from the path writes one cms_Log row naming order 1218.
        Assert.Equal(1L, Site.Scalar("select count(*) from cms_Log where cms_des='商城→专题订单→订单编号→删除订单（订单ID为：1218）'"))
    End Sub

    <Fact>
    Public Sub ShopUserOrderSaveAddsAndEditsAndTheDelsDelete()
        Assert.Equal(Site.Alert("恭喜，信息修改成功！"), Shop("ShopUserOrderSave/add", "ContactMan", "Ann", "Address", "Road 1", "UserName", "shop_o1", "prov", "P1", "town", "T1", "city", "C1"))
        Shop("ShopUserOrderSave/add", "ContactMan", "Bob", "UserName", "shop_o2")
        Shop("ShopUserOrderSave/add", "ContactMan", "Cy", "UserName", "shop_o3")
        Dim ids = Site.Column("ShopUserOrder", "cms_id", "cms_UserName like 'shop_o%'").Split(" "c)
        Assert.Equal(Site.Alert("恭喜，信息修改成功！"), Shop("ShopUserOrderSave/edit/" & ids(1), "ContactMan", "Bob's", "Address", "Road 2", "Zip", "222", "UserName", "shop_o2", "prov", "P2", "town", "T2", "city", "C2"))
        Assert.Equal("Ann|Road 1|P1[taldebex:1]T1[taldebex:1]C1 Bob's|Road 2|P2[taldebex:1]T2[taldebex:1]C2 Cy||[taldebex:1][taldebex:1]", Site.Column("ShopUserOrder", "cms_ContactMan||'|'||cms_Address||'|'||cms_Province", "cms_UserName like 'shop_o%'"))
        Assert.Equal(Site.Alert(), Shop("ShopUserOrderDel/" & ids(0)))
        Assert.Equal(Site.Alert(), Shop("ShopUserOrderAllDel", "pre_id", ids(1) & ", " & ids(2)))
        Assert.Equal(0L, Site.Scalar("select count(*) from cms_ShopUserOrder where cms_UserName like 'shop_o%'"))
    End Sub

    ' An order is shipped once: a second shipment is refused and logs nothing.
    <Fact>
    Public Sub DoDeliverGoodsShipsOnceAndLogsTheShipment()
        Site.Execute("insert into cms_Order(cms_id,cms_OrderID,cms_UserName) values (1219,'SO1219','shop_d')")
        ' An empty express company is refused before anything is saved.
        Assert.Equal("快递公司必须填写", Shop("DoDeliverGoods/1219", "DeliverDate", "2024-05-01", "ExpressCompany", "", "ExpressNumber", "E1", "HandlerName", "Tom"))
        Assert.Equal(Site.Alert("恭喜你！保存发货信息成功！"), Shop("DoDeliverGoods/1219", "DeliverDate", "2024-05-01", "ExpressCompany", "EMS", "ExpressNumber", "E123", "HandlerName", "Tom", "Remark", "fragile"))
        ' The second shipment is refused, so the order and its one log row keep the first
        ' shipment's values.
        Assert.Equal("此订单已经发过货!", Shop("DoDeliverGoods/1219", "DeliverDate", "2024-05-02", "ExpressCompany", "UPS", "ExpressNumber", "U9", "HandlerName", "Tom"))
        Assert.Equal("1|2024-05-01", Site.Scalar("select cms_DeliverStatus||'|'||cms_DeliveryDate from cms_Order where cms_id=1219"))
        ' One delivery log row holds the order's user, the shipment details and a status of 0.
        Assert.Equal("shop_d|EMS|E123|Tom|fragile|2024-05-01|0", Site.Column("LogDeliver", "cms_UserName||'|'||cms_ExpressCompany||'|'||cms_ExpressNumber||'|'||cms_HandlerName||'|'||cms_Remark||'|'||cms_DeliverDate||'|'||cms_Status", "cms_OrderID='SO1219'"))
    End Sub

    <Fact>
    Public Sub DoSaveInvoiceMarksTheOrderAndLogsTheInvoice()
        Site.Execute("insert into cms_Order(cms_id,cms_OrderID,cms_UserName,cms_ContactMan) values (1220,'SO1220','游客','Guest')")
        ' An empty invoice title is refused.
        Assert.Equal("发票抬头必须填写", Shop("DoSaveInvoice/1220", "InvoiceDate", "2024-05-06", "InvoiceTitle", "", "HandlerName", "Ann"))
        Assert.Equal(Site.Alert("恭喜你！保存开发票信息成功！"), Shop("DoSaveInvoice/1220", "InvoiceDate", "2024-05-06", "InvoiceType", "VAT", "InvoiceNum", "N2", "InvoiceTitle", "Co", "MoneyTotal", "30", "HandlerName", "Ann", "InvoiceBank", "IB"))
        ' The order is marked with cms_Invoiced 1.
        Assert.Equal(1L, Site.Scalar("select cms_Invoiced from cms_Order where cms_id=1220"))
        ' The log takes the user and contact from the order. MoneyTotal 30 is stored as 30.0, and
        ' cms_Inputer holds admin.
        Assert.Equal("游客|Guest|VAT|N2|2024-05-06|30.0|admin|Ann|IB", Site.Column("LogInvoice", "cms_UserName||'|'||cms_ClientName||'|'||cms_InvoiceType||'|'||cms_InvoiceNum||'|'||cms_InvoiceDate||'|'||cms_MoneyTotal||'|'||cms_Inputer||'|'||cms_HandlerName||'|'||cms_InvoiceBank", "cms_OrderID='SO1220'"))
    End Sub

    ' The seller (the member named admin) is credited each line's total once; a second payout is refused.
    <Fact>
    Public Sub DoPayMoneyCreditsTheSellerOnce()
        ' The admin member is added only when missing, so a second run of the suite does not make
        ' a duplicate.
        Site.Execute("insert into cms_user(cms_Name,cms_RealName) select 'admin','Owner' where not exists (select 1 from cms_user where cms_Name='admin');
            insert into cms_product(cms_id) values (1221); insert into cms_Order(cms_id,cms_OrderID) values (1221,'SO1221');
            insert into cms_OrderItem(cms_orderid,cms_proid,cms_TotalPrice) values (1221,1221,18),(1221,1221,7.5)")
        ' The balance is read first, so the check below depends only on this payout.
        Dim money = CDbl(Site.Scalar("select cms_Money from cms_user where cms_Name='admin'"))
        ' A PayDate that is not a date is refused.
        Assert.Equal("支付日期格式有误", Shop("DoPayMoney/SO1221", "PayDate", "never"))
        Assert.Equal(Site.Alert("恭喜你！,已将货款支付给卖方!"), Shop("DoPayMoney/SO1221", "PayDate", "2024-05-07", "Remark", "payout"))
        Assert.Equal("对不起，该订单已支付过。不能重复支付!", Shop("DoPayMoney/SO1221", "PayDate", "2024-05-08"))
        Assert.Equal(1L, Site.Scalar("select cms_PayToUser from cms_Order where cms_id=1221"))
        ' The two lines, 18 and 7.5, credit 25.5 in all.
        Assert.Equal(money + 25.5, Site.Scalar("select cms_Money from cms_user where cms_Name='admin'"))
        ' Each line gets its own LogMoney row with IncomeOrPayOut 1 and the posted remark.
        Assert.Equal("18.0|1|payout 7.5|1|payout", Site.Column("LogMoney", "cms_Money||'|'||cms_IncomeOrPayOut||'|'||cms_Remark", "cms_OrderID='SO1221'"))
    End Sub

    ' Payments add up to the total at most; the stock goes down at the first payment only.
    <Fact>
    Public Sub DoBankPayAddsCappedPaymentsAndTakesStockOnce()
        ' Line one takes 3 of product 1222 with no attribute, and line two takes 2 of product 1230
        ' with attribute 1222. The order totals 55.5.
        Site.Execute("insert into cms_product(cms_id,cms_totalnum) values (1222,10),(1230,10); insert into cms_ShopSpecificationPrice(cms_id,cms_amount) values (1222,5);
            insert into cms_Order(cms_id,cms_OrderID,cms_MoneyTotal) values (1222,'SO1222',55.5);
            insert into cms_OrderItem(cms_orderid,cms_proid,cms_Amount,cms_attrid) values (1222,1222,3,0),(1222,1230,2,1222)")
        ' A payment of 0 is refused.
        Assert.Equal("汇款金额必须大于0!", Shop("DoBankPay/1222", "PayDate", "2024-05-09", "Money", "0"))
        Assert.Equal(Site.Alert("恭喜你！保存汇款信息成功！"), Shop("DoBankPay/1222", "PayDate", "2024-05-09", "Money", "20.25"))
        ' 20.25 of 55.5 is received, so PayStatus reads 2 and Status 1.
        Assert.Equal("20.25|55.5|1|2", Site.Scalar("select cms_MoneyReceipt||'|'||cms_MoneyTotal||'|'||cms_Status||'|'||cms_PayStatus from cms_Order where cms_id=1222"))
        ' 50 more would reach 70.25, so the receipt is capped at the total of 55.5.
        Shop("DoBankPay/1222", "PayDate", "2024-05-10", "Money", "50", "SendMessageToUser", "1")
        Assert.Equal("55.5|55.5|1|1", Site.Scalar("select cms_MoneyReceipt||'|'||cms_MoneyTotal||'|'||cms_Status||'|'||cms_PayStatus from cms_Order where cms_id=1222"))
        ' Stock worked through: product 1222 goes from 10 to 7, and line two's attribute row goes
        ' from 5 to 3 while product 1230 stays at 10. The second payment takes nothing more.
        Assert.Equal("7|10|3", Site.Scalar("select group_concat(cms_totalnum,'|')||'|'||(select cms_amount from cms_ShopSpecificationPrice where cms_id=1222) from (select cms_totalnum from cms_product where cms_id in (1222,1230) order by cms_id)"))
    End Sub

    ' A refund is above nought and at most what was received; the member's money goes up by it.
    <Fact>
    Public Sub DoRefundMoneyReturnsReceivedMoneyToTheMember()
        ' The member starts with 1 and the order has received its full 60.
        Site.Execute("insert into cms_user(cms_Name,cms_Money) values ('shop_r',1);
            insert into cms_Order(cms_id,cms_OrderID,cms_UserName,cms_ContactMan,cms_MoneyTotal,cms_MoneyReceipt,cms_PayStatus) values (1223,'SO1223','shop_r','Rae',60,60,1)")
        Assert.Equal("退款金额必须大于0!", Shop("DoRefundMoney/1223", "PayDate", "2024-05-11", "Money", "0"))
        ' 60.5 is above the 60 received.
        Assert.Equal("退款金额不能大于已收款!", Shop("DoRefundMoney/1223", "PayDate", "2024-05-11", "Money", "60.5"))
        Assert.Equal(Site.Alert("恭喜你！退款成功！"), Shop("DoRefundMoney/1223", "PayDate", "2024-05-11", "Money", "20.5", "Remark", "broken"))
        ' 60 - 20.5 leaves 39.5 received, and PayStatus becomes 2.
        Assert.Equal("39.5|2", Site.Scalar("select cms_MoneyReceipt||'|'||cms_PayStatus from cms_Order where cms_id=1223"))
        ' The member's 1 plus the 20.5 refund gives 21.5.
        Assert.Equal(21.5, Site.Scalar("select cms_Money from cms_user where cms_Name='shop_r'"))
        ' The log row takes the order's contact as the client name and keeps the posted remark.
        Assert.Equal("Rae|20.5|1|broken", Site.Column("LogMoney", "cms_ClientName||'|'||cms_Money||'|'||cms_IncomeOrPayOut||'|'||cms_Remark", "cms_OrderID='SO1223'"))
    End Sub

    <Fact>
    Public Sub LogDeliverDelAndLogInvoiceDelDeleteTheListedRows()
        Site.Execute("insert into cms_LogDeliver(cms_id) values (1224),(1225),(1226); insert into cms_LogInvoice(cms_id) values (1224),(1225)")
        ' The ids to delete come from the path, split by a comma.
        Assert.Equal(Site.Alert(), Shop("logdeliverDel/1224,1225"))
        ' The non-numeric x is passed over and both numeric ids are deleted.
        Assert.Equal(Site.Alert(), Shop("loginvoiceDel/1224, x,1225"))
        ' Only 1226 is left in the delivery log, and neither invoice row remains.
        Assert.Equal("1226|0", Site.Scalar("select group_concat(cms_id)||'|'||(select count(*) from cms_LogInvoice where cms_id in (1224,1225)) from cms_LogDeliver where cms_id between 1224 and 1226"))
    End Sub

    <Fact>
    Public Sub LimitBuySaveAddsAndEditsATask()
        ' An empty task name is refused.
        Assert.Equal("请输入任务名称!", Shop("LimitBuySave", "TaskName", ""))
        ' With no id in the path the task is added.
        Assert.Equal(Site.Alert("抢购任务添加成功！"), Shop("LimitBuySave", "TaskName", "shop_t", "LimitBuyBeginTime", "2024-06-01 12:00", "LimitBuyEndTime", "2024-06-01 13:00", "Status", "1", "TaskType", "1", "TemplateID", "2", "AddDate", "2024-05-01"))
        Dim id = Site.Scalar("select cms_id from cms_ShopLimitBuy where cms_TaskName='shop_t'")
        ' An id in the path turns the save into an edit of that task.
        Assert.Equal(Site.Alert("抢购任务修改成功！"), Shop("LimitBuySave/" & id, "TaskName", "shop_t2", "LimitBuyBeginTime", "2024-06-02 12:00", "LimitBuyEndTime", "2024-06-02 13:00", "Status", "0", "Intro", "cheap", "TaskType", "2", "TemplateID", "3", "AddDate", "2024-05-02"))
        Assert.Equal("shop_t2|2024-06-02 12:00|2024-06-02 13:00|0|cheap|2|3|2024-05-02", Site.Column("ShopLimitBuy", "cms_TaskName||'|'||cms_LimitBuyBeginTime||'|'||cms_LimitBuyEndTime||'|'||cms_Status||'|'||cms_Intro||'|'||cms_TaskType||'|'||cms_TemplateID||'|'||cms_AddDate", "cms_TaskName like 'shop_t%'"))
    End Sub

    <Fact>
    Public Sub BatchSaveLimitBuySetsTheSaleOnEachPostedProduct()
        Site.Execute("insert into cms_product(cms_id) values (1227),(1228),(1229)")
        ' pre_id lists the products, and one set of sale values is applied to each of them.
        Assert.Equal("恭喜,批量设置抢购商品成功!", Shop("BatchSaveLimitBuy", "pre_id", "1227, 1228", "IsLimitbuy", "1", "LimitBuyTaskID1", "4", "LimitBuyPrice", "7.5", "LimitBuyAmount", "20"))
        ' The unposted 1229 keeps 0 in each field, with the price reading 0.0.
        Assert.Equal("1|4|7.5|20 1|4|7.5|20 0|0|0.0|0", Site.Column("product", "cms_IsLimitbuy||'|'||cms_LimitBuyTaskID||'|'||cms_LimitBuyPrice||'|'||cms_LimitBuyAmount", "cms_id between 1227 and 1229"))
    End Sub

    <Fact>
    Public Sub DoExportSendsThePostedTableAsASpreadsheet()
        ' A WebClient is used directly, with the site's agent and login cookie, because the
        ' response headers have to be read.
        Using w As New WebClient()
            w.Headers.Add("User-Agent", Site.Agent)
            w.Headers.Add("Cookie", Site.LoginCookie)
            Dim body = w.UploadValues(Site.Url("/admin/ajax/admin_shop.aspx?DoExport"), New NameValueCollection From {{"content", "<table><tr><td>订单</td></tr></table>"}})
            Assert.Equal("attachment;filename=orderitem.xls", w.ResponseHeaders("Content-Disposition"))
            Assert.Equal("application/vnd.ms-excel", w.ResponseHeaders("Content-Type"))
            ' The answer is the posted table behind a UTF-8 meta tag.
            Assert.Equal("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><table><tr><td>订单</td></tr></table>", Encoding.UTF8.GetString(body))
        End Using
    End Sub
End Class
