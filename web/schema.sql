-- SQLite schema of the site database; {pre} written as cms_
CREATE TABLE IF NOT EXISTS cms_user (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_userName TEXT DEFAULT '', cms_Name TEXT DEFAULT '', cms_RealName TEXT DEFAULT '',
  cms_eMail TEXT DEFAULT '', cms_PassWord TEXT DEFAULT '', cms_Mobile TEXT DEFAULT '', cms_Question TEXT DEFAULT '', cms_Answer TEXT DEFAULT '',
  cms_face TEXT DEFAULT '', cms_medal TEXT DEFAULT '', cms_GroupID INTEGER NOT NULL DEFAULT 0, cms_ClubGradeID INTEGER NOT NULL DEFAULT 0,
  cms_gradeid INTEGER NOT NULL DEFAULT 0, cms_Locked INTEGER NOT NULL DEFAULT 0, cms_ChargeType INTEGER NOT NULL DEFAULT 0,
  cms_LoginTimes INTEGER NOT NULL DEFAULT 0, cms_EDays INTEGER NOT NULL DEFAULT 0, cms_Point INTEGER NOT NULL DEFAULT 0,
  cms_Money REAL NOT NULL DEFAULT 0, cms_LastLoginTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_JoinDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_BeginDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_UserGroup (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_Name TEXT DEFAULT '', cms_PowerList TEXT DEFAULT '', cms_Descript TEXT DEFAULT '',
  cms_TemplateFile TEXT DEFAULT '', cms_ValidEmail TEXT DEFAULT '', cms_GroupSetting TEXT DEFAULT '', cms_ChargeType INTEGER NOT NULL DEFAULT 0,
  cms_ValidDays INTEGER NOT NULL DEFAULT 0, cms_GroupPoint INTEGER NOT NULL DEFAULT 0, cms_FormID INTEGER NOT NULL DEFAULT 0,
  cms_ShowOnReg INTEGER NOT NULL DEFAULT 0, cms_UserType INTEGER NOT NULL DEFAULT 0, cms_SpaceSize INTEGER NOT NULL DEFAULT 0,
  cms_ValidType INTEGER NOT NULL DEFAULT 0, cms_Type INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_UserCard (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_CardNum TEXT DEFAULT '', cms_CardPass TEXT DEFAULT '', cms_GroupName TEXT DEFAULT '',
  cms_AllowGroupID TEXT DEFAULT '', cms_Money REAL NOT NULL DEFAULT 0, cms_ValidNum REAL NOT NULL DEFAULT 0, cms_ValidUnit INTEGER NOT NULL DEFAULT 0,
  cms_IsUsed INTEGER NOT NULL DEFAULT 0, cms_IsSale INTEGER NOT NULL DEFAULT 0, cms_GroupID INTEGER NOT NULL DEFAULT 0,
  cms_ExpireGroupID INTEGER NOT NULL DEFAULT 0, cms_CardType INTEGER NOT NULL DEFAULT 0,
  cms_AddDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')), cms_EndDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_LogEdays (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserName TEXT DEFAULT '', cms_user TEXT DEFAULT '', cms_descript TEXT DEFAULT '', cms_ip TEXT DEFAULT '',
  cms_InOrOutFlag INTEGER NOT NULL DEFAULT 0, cms_Edays INTEGER NOT NULL DEFAULT 0,
  cms_adddate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_LogPoint (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserName TEXT DEFAULT '', cms_user TEXT DEFAULT '', cms_descript TEXT DEFAULT '', cms_ip TEXT DEFAULT '',
  cms_ChannelID INTEGER NOT NULL DEFAULT 0, cms_InfoID INTEGER NOT NULL DEFAULT 0, cms_InOrOutFlag INTEGER NOT NULL DEFAULT 0,
  cms_Point INTEGER NOT NULL DEFAULT 0, cms_ContributeFlag INTEGER NOT NULL DEFAULT 0, cms_adddate TEXT DEFAULT '');
CREATE TABLE IF NOT EXISTS cms_LogMoney (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserName TEXT DEFAULT '', cms_ClientName TEXT DEFAULT '', cms_Money REAL NOT NULL DEFAULT 0,
  cms_MoneyType INTEGER NOT NULL DEFAULT 0, cms_IncomeOrPayOut INTEGER NOT NULL DEFAULT 0, cms_PayTime TEXT DEFAULT '', cms_OrderID TEXT DEFAULT '',
  cms_Inputer TEXT DEFAULT '', cms_Remark TEXT DEFAULT '', cms_ChannelID INTEGER NOT NULL DEFAULT 0, cms_InfoID INTEGER NOT NULL DEFAULT 0,
  cms_IP TEXT DEFAULT '', cms_LogTime TEXT DEFAULT '');
CREATE TABLE IF NOT EXISTS cms_Client (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_contact TEXT DEFAULT '', cms_email TEXT DEFAULT '', cms_Fixed TEXT DEFAULT '',
  cms_mobile TEXT DEFAULT '', cms_CompanyWeb TEXT DEFAULT '', cms_fromurl TEXT DEFAULT '', cms_address TEXT DEFAULT '', cms_sendemail TEXT DEFAULT '',
  cms_sendtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_TempClient (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_contact TEXT DEFAULT '', cms_email TEXT DEFAULT '', cms_Fixed TEXT DEFAULT '',
  cms_mobile TEXT DEFAULT '', cms_CompanyWeb TEXT DEFAULT '', cms_fromurl TEXT DEFAULT '', cms_address TEXT DEFAULT '',
  cms_inbase INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_books (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, m_mail TEXT DEFAULT '', m_ID INTEGER NOT NULL DEFAULT 0, m_hide INTEGER NOT NULL DEFAULT 0,
  m_send INTEGER NOT NULL DEFAULT 0, m_sendtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_ItemInfo (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_inputer TEXT DEFAULT '', id INTEGER NOT NULL DEFAULT 0, title TEXT DEFAULT '', Fname TEXT DEFAULT '',
  tid INTEGER NOT NULL DEFAULT 0, ChannelID INTEGER NOT NULL DEFAULT 0, InfoID INTEGER NOT NULL DEFAULT 0, Verific INTEGER NOT NULL DEFAULT 0,
  adddate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_Class (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, ID INTEGER NOT NULL DEFAULT 0, MailTF INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_manager (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_username TEXT DEFAULT '', cms_pwd TEXT DEFAULT '', cms_level TEXT DEFAULT '',
  cms_random TEXT DEFAULT '', cms_state INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_Log (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_Name TEXT DEFAULT '', cms_LoginIP TEXT DEFAULT '', cms_LoginOS TEXT DEFAULT '',
  cms_ScriptName TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_ResultTF INTEGER NOT NULL DEFAULT 0,
  cms_LoginTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_type (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_enname TEXT DEFAULT '', cms_template TEXT DEFAULT '',
  cms_subtemplate TEXT DEFAULT '', cms_keyword TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_unionid TEXT DEFAULT '',
  cms_upid INTEGER NOT NULL DEFAULT 0, cms_type INTEGER NOT NULL DEFAULT 0, cms_sort INTEGER NOT NULL DEFAULT 0, cms_hide INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_selflabel (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_content TEXT DEFAULT '',
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_topic (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_des TEXT DEFAULT '');
CREATE TABLE IF NOT EXISTS cms_info (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT);
CREATE TABLE IF NOT EXISTS cms_Task (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_TaskName TEXT DEFAULT '', cms_TaskURL TEXT DEFAULT '', cms_week TEXT DEFAULT '',
  cms_time TEXT DEFAULT '', cms_Remark TEXT DEFAULT '', cms_starttype INTEGER NOT NULL DEFAULT 0, cms_Isenable INTEGER NOT NULL DEFAULT 0,
  cms_limitnum INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_PaymentPlat (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_Name TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_AccountID TEXT DEFAULT '', cms_MD5Key TEXT DEFAULT '',
  cms_PlatReg TEXT DEFAULT '', cms_Rate REAL NOT NULL DEFAULT 0, cms_IsDisabled INTEGER NOT NULL DEFAULT 0, cms_RateByUser INTEGER NOT NULL DEFAULT 0,
  cms_OrderID INTEGER NOT NULL DEFAULT 0, cms_IsDefault INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_GuestMedal (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_Name TEXT DEFAULT '', cms_ICO TEXT DEFAULT '', cms_Descript TEXT DEFAULT '',
  cms_Expression TEXT DEFAULT '', cms_gradeid TEXT DEFAULT '', cms_Status INTEGER NOT NULL DEFAULT 0, cms_LQFS INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_AskGrade (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserTitle TEXT DEFAULT '', cms_Ico TEXT DEFAULT '', cms_Color TEXT DEFAULT '',
  cms_Score INTEGER NOT NULL DEFAULT 0, cms_clubpostnum INTEGER NOT NULL DEFAULT 0, cms_typeflag INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_GuestBoard (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_BoardName TEXT DEFAULT '', cms_Note TEXT DEFAULT '', cms_Locked INTEGER NOT NULL DEFAULT 0,
  cms_OrderID INTEGER NOT NULL DEFAULT 0, cms_ParentID INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_GuestBook (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_BoardID INTEGER NOT NULL DEFAULT 0, cms_DelTF INTEGER NOT NULL DEFAULT 0,
  cms_Verific INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_leaveword (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT);
CREATE TABLE IF NOT EXISTS cms_review (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_type INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_ads (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_enname TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_content TEXT DEFAULT '');
CREATE TABLE IF NOT EXISTS cms_link (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_type TEXT DEFAULT '', cms_name TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_url TEXT DEFAULT '',
  cms_des TEXT DEFAULT '', cms_sort INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_news (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_color TEXT DEFAULT '', cms_author TEXT DEFAULT '', cms_from TEXT DEFAULT '', cms_fromurl TEXT DEFAULT '',
  cms_outline TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_type INTEGER NOT NULL DEFAULT 0, cms_hit INTEGER NOT NULL DEFAULT 0,
  cms_dayhit INTEGER NOT NULL DEFAULT 0, cms_weekhit INTEGER NOT NULL DEFAULT 0, cms_monthhit INTEGER NOT NULL DEFAULT 0,
  cms_vid INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0, cms_note INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0,
  cms_recycle INTEGER NOT NULL DEFAULT 0, cms_digg INTEGER NOT NULL DEFAULT 0, cms_tread INTEGER NOT NULL DEFAULT 0,
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_photo (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_author TEXT DEFAULT '', cms_from TEXT DEFAULT '', cms_Origin TEXT DEFAULT '', cms_fromUrl TEXT DEFAULT '',
  cms_des TEXT DEFAULT '', cms_PictureContent TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_PhotoUrl TEXT DEFAULT '',
  cms_type INTEGER NOT NULL DEFAULT 0, cms_hit INTEGER NOT NULL DEFAULT 0, cms_HitsByDay INTEGER NOT NULL DEFAULT 0,
  cms_HitsByWeek INTEGER NOT NULL DEFAULT 0, cms_HitsByMonth INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0,
  cms_Slide INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0, cms_recycle INTEGER NOT NULL DEFAULT 0,
  cms_digg INTEGER NOT NULL DEFAULT 0, cms_tread INTEGER NOT NULL DEFAULT 0, cms_Addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_video (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_color TEXT DEFAULT '', cms_actor TEXT DEFAULT '', cms_director TEXT DEFAULT '', cms_lang TEXT DEFAULT '',
  cms_cntype TEXT DEFAULT '', cms_area TEXT DEFAULT '', cms_publisharea TEXT DEFAULT '', cms_from TEXT DEFAULT '', cms_note TEXT DEFAULT '',
  cms_fromUrl TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_playdata TEXT DEFAULT '', cms_downdata TEXT DEFAULT '',
  cms_type INTEGER NOT NULL DEFAULT 0, cms_state INTEGER NOT NULL DEFAULT 0, cms_year INTEGER NOT NULL DEFAULT 0,
  cms_publishyear INTEGER NOT NULL DEFAULT 0, cms_hit INTEGER NOT NULL DEFAULT 0, cms_dayhit INTEGER NOT NULL DEFAULT 0,
  cms_weekhit INTEGER NOT NULL DEFAULT 0, cms_monthhit INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0,
  cms_recycle INTEGER NOT NULL DEFAULT 0, cms_digg INTEGER NOT NULL DEFAULT 0, cms_tread INTEGER NOT NULL DEFAULT 0,
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_product (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_downdata TEXT DEFAULT '', cms_attribute TEXT DEFAULT '', cms_note TEXT DEFAULT '',
  cms_des TEXT DEFAULT '', cms_AttributeCart TEXT DEFAULT '', cms_Unit TEXT DEFAULT '', cms_brand TEXT DEFAULT '', cms_fromUrl TEXT DEFAULT '',
  cms_Property TEXT DEFAULT '', cms_price REAL NOT NULL DEFAULT 0, cms_PriceOriginal REAL NOT NULL DEFAULT 0, cms_PriceMember REAL NOT NULL DEFAULT 0,
  cms_PriceMarket REAL NOT NULL DEFAULT 0, cms_LimitBuyPrice REAL NOT NULL DEFAULT 0, cms_Discount REAL NOT NULL DEFAULT 0,
  cms_Weight REAL NOT NULL DEFAULT 0, cms_type INTEGER NOT NULL DEFAULT 0, cms_amount INTEGER NOT NULL DEFAULT 0,
  cms_totalnum INTEGER NOT NULL DEFAULT 0, cms_hit INTEGER NOT NULL DEFAULT 0, cms_dayhit INTEGER NOT NULL DEFAULT 0,
  cms_weekhit INTEGER NOT NULL DEFAULT 0, cms_monthhit INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0,
  cms_recycle INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0, cms_scoreSend INTEGER NOT NULL DEFAULT 0,
  cms_AlarmNum INTEGER NOT NULL DEFAULT 0, cms_SaleNum INTEGER NOT NULL DEFAULT 0, cms_IsLimitbuy INTEGER NOT NULL DEFAULT 0,
  cms_LimitBuyTaskID INTEGER NOT NULL DEFAULT 0, cms_LimitBuyAmount INTEGER NOT NULL DEFAULT 0, cms_ServiceTerm INTEGER NOT NULL DEFAULT 0,
  cms_digg INTEGER NOT NULL DEFAULT 0, cms_tread INTEGER NOT NULL DEFAULT 0, cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_StartDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_EndDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_tempnews (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_color TEXT DEFAULT '', cms_author TEXT DEFAULT '', cms_from TEXT DEFAULT '', cms_fromurl TEXT DEFAULT '',
  cms_outline TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_typename TEXT DEFAULT '', cms_type INTEGER NOT NULL DEFAULT 0,
  cms_hit INTEGER NOT NULL DEFAULT 0, cms_dayhit INTEGER NOT NULL DEFAULT 0, cms_weekhit INTEGER NOT NULL DEFAULT 0,
  cms_monthhit INTEGER NOT NULL DEFAULT 0, cms_vid INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0,
  cms_note INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0, cms_recycle INTEGER NOT NULL DEFAULT 0,
  cms_inbase INTEGER NOT NULL DEFAULT 0, cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_TempPhoto (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_KeyWord TEXT DEFAULT '', cms_Author TEXT DEFAULT '', cms_Origin TEXT DEFAULT '', cms_fromUrl TEXT DEFAULT '', cms_PictureContent TEXT DEFAULT '',
  cms_PhotoUrl TEXT DEFAULT '', cms_typename TEXT DEFAULT '', cms_type INTEGER NOT NULL DEFAULT 0, cms_Hit INTEGER NOT NULL DEFAULT 0,
  cms_HitsByDay INTEGER NOT NULL DEFAULT 0, cms_HitsByWeek INTEGER NOT NULL DEFAULT 0, cms_HitsByMonth INTEGER NOT NULL DEFAULT 0,
  cms_commend INTEGER NOT NULL DEFAULT 0, cms_Slide INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0,
  cms_recycle INTEGER NOT NULL DEFAULT 0, cms_inbase INTEGER NOT NULL DEFAULT 0,
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_tempvideo (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_enname TEXT DEFAULT '', cms_keyword TEXT DEFAULT '', cms_color TEXT DEFAULT '',
  cms_actor TEXT DEFAULT '', cms_director TEXT DEFAULT '', cms_lang TEXT DEFAULT '', cms_cntype TEXT DEFAULT '', cms_publisharea TEXT DEFAULT '',
  cms_note TEXT DEFAULT '', cms_fromUrl TEXT DEFAULT '', cms_typename TEXT DEFAULT '', cms_des TEXT DEFAULT '', cms_pic TEXT DEFAULT '',
  cms_playdata TEXT DEFAULT '', cms_type INTEGER NOT NULL DEFAULT 0, cms_state INTEGER NOT NULL DEFAULT 0, cms_publishyear INTEGER NOT NULL DEFAULT 0,
  cms_hit INTEGER NOT NULL DEFAULT 0, cms_commend INTEGER NOT NULL DEFAULT 0, cms_inbase INTEGER NOT NULL DEFAULT 0,
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_datetime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_TempProduct (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_letter TEXT DEFAULT '', cms_enname TEXT DEFAULT '',
  cms_keyword TEXT DEFAULT '', cms_pic TEXT DEFAULT '', cms_downdata TEXT DEFAULT '', cms_attribute TEXT DEFAULT '', cms_note TEXT DEFAULT '',
  cms_des TEXT DEFAULT '', cms_AttributeCart TEXT DEFAULT '', cms_Unit TEXT DEFAULT '', cms_brand TEXT DEFAULT '', cms_fromUrl TEXT DEFAULT '',
  cms_typename TEXT DEFAULT '', cms_price REAL NOT NULL DEFAULT 0, cms_PriceMarket REAL NOT NULL DEFAULT 0, cms_Discount REAL NOT NULL DEFAULT 0,
  cms_Weight REAL NOT NULL DEFAULT 0, cms_type INTEGER NOT NULL DEFAULT 0, cms_amount INTEGER NOT NULL DEFAULT 0, cms_hit INTEGER NOT NULL DEFAULT 0,
  cms_commend INTEGER NOT NULL DEFAULT 0, cms_score INTEGER NOT NULL DEFAULT 0, cms_scoreSend INTEGER NOT NULL DEFAULT 0,
  cms_AlarmNum INTEGER NOT NULL DEFAULT 0, cms_SellOut INTEGER NOT NULL DEFAULT 0, cms_inbase INTEGER NOT NULL DEFAULT 0,
  cms_addtime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_StartDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_EndDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_ShopBundleSale (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_ProID INTEGER NOT NULL DEFAULT 0, cms_KBProID INTEGER NOT NULL DEFAULT 0,
  cms_KBPrice REAL NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_Order (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_OrderID TEXT DEFAULT '', cms_UserName TEXT DEFAULT '', cms_ContactMan TEXT DEFAULT '',
  cms_Email TEXT DEFAULT '', cms_Address TEXT DEFAULT '', cms_Zip TEXT DEFAULT '', cms_Mobile TEXT DEFAULT '', cms_QQ TEXT DEFAULT '',
  cms_Phone TEXT DEFAULT '', cms_Province TEXT DEFAULT '', cms_ToCity TEXT DEFAULT '', cms_Remark TEXT DEFAULT '', cms_alipaytradeno TEXT DEFAULT '',
  cms_InvoiceContent TEXT DEFAULT '', cms_InvoiceCode TEXT DEFAULT '', cms_InvoiceAddress TEXT DEFAULT '', cms_InvoiceTel TEXT DEFAULT '',
  cms_InvoiceBank TEXT DEFAULT '', cms_InvoiceBankCard TEXT DEFAULT '', cms_MoneyTotal REAL NOT NULL DEFAULT 0, cms_MoneyReceipt REAL NOT NULL DEFAULT 0,
  cms_Status INTEGER NOT NULL DEFAULT 0, cms_PayStatus INTEGER NOT NULL DEFAULT 0, cms_PayToUser INTEGER NOT NULL DEFAULT 0,
  cms_DeliverStatus INTEGER NOT NULL DEFAULT 0, cms_Invoiced INTEGER NOT NULL DEFAULT 0, cms_NeedInvoice INTEGER NOT NULL DEFAULT 0,
  cms_PaymentType INTEGER NOT NULL DEFAULT 0, cms_DeliverType INTEGER NOT NULL DEFAULT 0, cms_PaymentPlatId INTEGER NOT NULL DEFAULT 0,
  cms_PayTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_DeliveryDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_OrderItem (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_AttributeCart TEXT DEFAULT '', cms_PriceOriginal REAL NOT NULL DEFAULT 0,
  cms_Price REAL NOT NULL DEFAULT 0, cms_RealPrice REAL NOT NULL DEFAULT 0, cms_TotalPrice REAL NOT NULL DEFAULT 0,
  cms_orderid INTEGER NOT NULL DEFAULT 0, cms_proid INTEGER NOT NULL DEFAULT 0, cms_attrid INTEGER NOT NULL DEFAULT 0,
  cms_Amount INTEGER NOT NULL DEFAULT 0, cms_ServiceTerm INTEGER NOT NULL DEFAULT 0, cms_IsChangedBuy INTEGER NOT NULL DEFAULT 0,
  cms_IsLimitBuy INTEGER NOT NULL DEFAULT 0, cms_LimitBuyTaskID INTEGER NOT NULL DEFAULT 0, cms_PackID INTEGER NOT NULL DEFAULT 0,
  cms_BundleSaleProID INTEGER NOT NULL DEFAULT 0, cms_BeginDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_ShopUserOrder (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserName TEXT DEFAULT '', cms_ContactMan TEXT DEFAULT '', cms_Address TEXT DEFAULT '',
  cms_Zip TEXT DEFAULT '', cms_Mobile TEXT DEFAULT '', cms_Email TEXT DEFAULT '', cms_QQ TEXT DEFAULT '', cms_Phone TEXT DEFAULT '',
  cms_Province TEXT DEFAULT '');
CREATE TABLE IF NOT EXISTS cms_ShopCoupon (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_FaceValue REAL NOT NULL DEFAULT 0, cms_MaxDiscount REAL NOT NULL DEFAULT 0,
  cms_MinAmount REAL NOT NULL DEFAULT 0, cms_CouponType INTEGER NOT NULL DEFAULT 0, cms_Status INTEGER NOT NULL DEFAULT 0,
  cms_BeginDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_EndDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')), cms_AddDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_ShopCouponUser (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_CouponNum TEXT DEFAULT '', cms_UserName TEXT DEFAULT '', cms_OrderID TEXT DEFAULT '',
  cms_AvailableMoney REAL NOT NULL DEFAULT 0, cms_CouponID INTEGER NOT NULL DEFAULT 0, cms_UseFlag INTEGER NOT NULL DEFAULT 0,
  cms_AddDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_ShopSpecificationPrice (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_amount INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_ShopLimitBuy (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_TaskName TEXT DEFAULT '', cms_Intro TEXT DEFAULT '', cms_TaskType INTEGER NOT NULL DEFAULT 0,
  cms_Status INTEGER NOT NULL DEFAULT 0, cms_TemplateID INTEGER NOT NULL DEFAULT 0,
  cms_LimitBuyBeginTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_LimitBuyEndTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_LimitBuyPayTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_AddDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
CREATE TABLE IF NOT EXISTS cms_Delivery (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_ToCity TEXT DEFAULT '', cms_DefaultCity TEXT DEFAULT '', cms_carriage REAL NOT NULL DEFAULT 0,
  cms_fweight REAL NOT NULL DEFAULT 0, cms_cFee REAL NOT NULL DEFAULT 0, cms_wFee REAL NOT NULL DEFAULT 0, cms_ExpressID INTEGER NOT NULL DEFAULT 0,
  cms_orderid INTEGER NOT NULL DEFAULT 0, cms_isDefault INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_DeliveryType (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_name TEXT DEFAULT '', cms_enname TEXT DEFAULT '', cms_orderid INTEGER NOT NULL DEFAULT 0,
  cms_isDefault INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_PaymentType (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_Name TEXT DEFAULT '', cms_Discount REAL NOT NULL DEFAULT 0, cms_orderid INTEGER NOT NULL DEFAULT 0,
  cms_isDefault INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_LogDeliver (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_OrderID TEXT DEFAULT '', cms_UserName TEXT DEFAULT '', cms_ExpressCompany TEXT DEFAULT '',
  cms_ExpressNumber TEXT DEFAULT '', cms_HandlerName TEXT DEFAULT '', cms_Remark TEXT DEFAULT '', cms_DeliverDate TEXT DEFAULT '',
  cms_Status INTEGER NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS cms_LogInvoice (
  cms_id INTEGER PRIMARY KEY AUTOINCREMENT, cms_UserName TEXT DEFAULT '', cms_ClientName TEXT DEFAULT '', cms_OrderID TEXT DEFAULT '',
  cms_InvoiceType TEXT DEFAULT '', cms_InvoiceNum TEXT DEFAULT '', cms_InvoiceContent TEXT DEFAULT '', cms_Inputer TEXT DEFAULT '',
  cms_HandlerName TEXT DEFAULT '', cms_InvoiceCode TEXT DEFAULT '', cms_InvoiceAddress TEXT DEFAULT '', cms_InvoiceTel TEXT DEFAULT '',
  cms_InvoiceBank TEXT DEFAULT '', cms_InvoiceBankCard TEXT DEFAULT '', cms_MoneyTotal REAL NOT NULL DEFAULT 0,
  cms_InvoiceDate TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')),
  cms_InputTime TEXT DEFAULT (strftime('%Y-%m-%d %H:%M:%S','now','localtime')));
