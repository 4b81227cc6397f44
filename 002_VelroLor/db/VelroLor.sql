-- VelroLor 数据库结构与初始数据 (T-SQL, 按 GO 分批, 可用 sqlcmd -i 载入)
-- 表名前缀 YT_ 与 web.config 的 TablePrefix 一致
-- 后台帐号: admin / admin888

CREATE TABLE [YT_Setup] (
    [S_WebSetting] ntext NOT NULL DEFAULT '',
    [S_VirtualStr] nvarchar(1000) NOT NULL DEFAULT '',
    [S_UserReg] nvarchar(200) NOT NULL DEFAULT '',
    [S_UserSet] nvarchar(200) NOT NULL DEFAULT '',
    [S_ComReg] nvarchar(50) NOT NULL DEFAULT '',
    [S_UpSet] nvarchar(500) NOT NULL DEFAULT '',
    [S_AuthEmailHtml] ntext NOT NULL DEFAULT '',
    [S_AuthMobileMessage] nvarchar(500) NOT NULL DEFAULT '',
    [S_SmsID] nvarchar(100) NOT NULL DEFAULT '',
    [S_SmsPass] nvarchar(100) NOT NULL DEFAULT '',
    [S_VerifyQA] ntext NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Admin] (
    [A_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [A_UserName] nvarchar(50) NOT NULL,
    [A_UserPass] nvarchar(32) NOT NULL,
    [A_Permissions] nvarchar(1000) NOT NULL DEFAULT '',
    [A_CityID] int NOT NULL DEFAULT 0,
    [A_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [A_PID] int NOT NULL DEFAULT 0,
    [A_Path] nvarchar(255) NOT NULL DEFAULT ',',
    [A_LoginIP] nvarchar(50) NULL,
    [A_LoginDate] datetime NULL
)
GO

CREATE TABLE [YT_User] (
    [U_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [U_UserName] nvarchar(50) NOT NULL,
    [U_UserPass] nvarchar(32) NOT NULL DEFAULT '',
    [U_Email] nvarchar(100) NOT NULL DEFAULT '',
    [U_Tel] nvarchar(50) NOT NULL DEFAULT '',
    [U_QQ] nvarchar(50) NOT NULL DEFAULT '',
    [U_RealName] nvarchar(50) NOT NULL DEFAULT '',
    [U_Mark] int NOT NULL DEFAULT 0,
    [U_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [U_Activation] nvarchar(50) NOT NULL DEFAULT '',
    [U_Activation1] int NULL,
    [U_LoginIP] nvarchar(50) NOT NULL DEFAULT '',
    [U_LoginDate] datetime NULL,
    [U_RegDate] datetime NOT NULL DEFAULT GETDATE(),
    [U_UserFace] nvarchar(255) NOT NULL DEFAULT '',
    [U_Question] nvarchar(100) NOT NULL DEFAULT '',
    [U_Answer] nvarchar(32) NOT NULL DEFAULT '',
    [U_Virtual] int NOT NULL DEFAULT 0,
    [U_Infos] int NOT NULL DEFAULT 0,
    [U_AuthEmail] int NOT NULL DEFAULT 0,
    [U_AuthMobile] int NOT NULL DEFAULT 0,
    [U_AuthRealName] int NOT NULL DEFAULT 0,
    [U_IDPic] nvarchar(255) NOT NULL DEFAULT '',
    [U_Pic_1] nvarchar(500) NOT NULL DEFAULT '',
    [U_Pic_2] nvarchar(500) NOT NULL DEFAULT '',
    [U_Date_1] datetime NULL,
    [U_Date_2] datetime NULL,
    [U_Longstr_1] nvarchar(500) NOT NULL DEFAULT '',
    [U_Longstr_2] nvarchar(500) NOT NULL DEFAULT '',
    [U_text_1] ntext NOT NULL DEFAULT '',
    [U_text_2] ntext NOT NULL DEFAULT '',
    [U_int_1] int NOT NULL DEFAULT 0,
    [U_int_2] int NOT NULL DEFAULT 0,
    [U_int_3] int NOT NULL DEFAULT 0,
    [U_int_4] int NOT NULL DEFAULT 0,
    [U_int_5] int NOT NULL DEFAULT 0,
    [U_str_1] nvarchar(255) NOT NULL DEFAULT '',
    [U_str_2] nvarchar(255) NOT NULL DEFAULT '',
    [U_str_3] nvarchar(255) NOT NULL DEFAULT '',
    [U_str_4] nvarchar(255) NOT NULL DEFAULT '',
    [U_str_5] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComMark] int NOT NULL DEFAULT 0,
    [U_ComName] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComCityID] int NOT NULL DEFAULT 0,
    [U_ComCityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [U_ComIndustryID] int NOT NULL DEFAULT 0,
    [U_ComIndustryPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [U_ComText] ntext NOT NULL DEFAULT '',
    [U_ComAdd] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComContact] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComTel] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComFax] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComZipCode] nvarchar(20) NOT NULL DEFAULT '',
    [U_ComWebSite] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComEmail] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComLegalRepresentative] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComMapNid] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComQQ] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComAliIm] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComMsn] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComLicensePic] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComLogo] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComBackgroundPic] nvarchar(255) NOT NULL DEFAULT '',
    [U_ComRegDate] datetime NOT NULL DEFAULT '2000-1-1',
    [U_ComTemplateID] int NOT NULL DEFAULT 0,
    [U_ComTemplateDate] datetime NOT NULL DEFAULT '2000-1-1',
    [U_ComPopularity] int NOT NULL DEFAULT 0,
    [U_ComScore_1] int NOT NULL DEFAULT 0,
    [U_ComScore_2] int NOT NULL DEFAULT 0,
    [U_ComScore_3] int NOT NULL DEFAULT 0,
    [U_ComScore_4] int NOT NULL DEFAULT 0,
    [U_ComScore_5] int NOT NULL DEFAULT 0,
    [U_ComScoreCount] int NOT NULL DEFAULT 0,
    [U_ComHaoScoreRate] int NOT NULL DEFAULT 0,
    [U_ComComments_0] int NOT NULL DEFAULT 0,
    [U_ComComments_1] int NOT NULL DEFAULT 0,
    [U_ComComments_2] int NOT NULL DEFAULT 0,
    [U_ComComments_3] int NOT NULL DEFAULT 0,
    [U_ComDomain] nvarchar(100) NOT NULL DEFAULT '',
    [U_ComDomainMark] int NOT NULL DEFAULT 0,
    [U_ComDomainStopDate] datetime NOT NULL DEFAULT '2000-1-1',
    [U_ComProductOrderOpen] int NOT NULL DEFAULT 0,
    [U_ComTj] int NOT NULL DEFAULT 0,
    [U_AlipayPartner] nvarchar(100) NOT NULL DEFAULT '',
    [U_AlipayKey] nvarchar(100) NOT NULL DEFAULT '',
    [U_AlipayEmail] nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_City] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_PID] int NOT NULL DEFAULT 0,
    [C_Path] nvarchar(255) NOT NULL DEFAULT '',
    [C_Name] nvarchar(100) NOT NULL,
    [C_OrderID] int NOT NULL DEFAULT 0,
    [C_RootID] int NOT NULL DEFAULT 0,
    [C_Template] int NOT NULL DEFAULT 0,
    [C_IndexTemplate] int NOT NULL DEFAULT 0,
    [C_Mark] int NOT NULL DEFAULT 1,
    [C_WebSet] nvarchar(2000) NOT NULL DEFAULT '',
    [C_Domain] nvarchar(100) NOT NULL DEFAULT '',
    [C_PDomain] nvarchar(100) NOT NULL DEFAULT '',
    [C_Zm] nvarchar(10) NOT NULL DEFAULT '',
    [C_Hot] int NOT NULL DEFAULT 0,
    [C_Color] nvarchar(20) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Category] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0,
    [T_Money] int NOT NULL DEFAULT 0,
    [T_Color] nvarchar(20) NOT NULL DEFAULT '',
    [T_RootID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_NewsCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0,
    [T_RootID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ProductCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0,
    [T_RootID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_WebCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0,
    [T_Color] nvarchar(20) NOT NULL DEFAULT '',
    [T_RootID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_LabelCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_HelpCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Name] nvarchar(100) NOT NULL,
    [T_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_Industry] (
    [I_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [I_Pid] int NOT NULL DEFAULT 0,
    [I_Path] nvarchar(255) NOT NULL DEFAULT '',
    [I_Name] nvarchar(100) NOT NULL,
    [I_OrderID] int NOT NULL DEFAULT 0,
    [I_RootID] int NOT NULL DEFAULT 0,
    [I_Comments] nvarchar(500) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Info] (
    [I_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [I_UserID] int NOT NULL DEFAULT 1,
    [I_Title] nvarchar(255) NOT NULL,
    [I_Text] ntext NOT NULL DEFAULT '',
    [I_CityID] int NOT NULL DEFAULT 0,
    [I_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [I_CategoryID] int NOT NULL DEFAULT 0,
    [I_CategoryPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [I_Pic] nvarchar(2000) NOT NULL DEFAULT '',
    [I_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [I_Pics] int NOT NULL DEFAULT 0,
    [I_StartDate] datetime NOT NULL DEFAULT GETDATE(),
    [I_StopDate] datetime NOT NULL DEFAULT GETDATE(),
    [I_AddDate] datetime NOT NULL DEFAULT GETDATE(),
    [I_Mark] int NOT NULL DEFAULT 0,
    [I_Top] int NOT NULL DEFAULT 0,
    [I_Bidding] int NOT NULL DEFAULT 0,
    [I_BiddingStopDate] datetime NOT NULL DEFAULT '2000-1-1',
    [I_Color] nvarchar(20) NOT NULL DEFAULT '',
    [I_Optional] nvarchar(20) NOT NULL DEFAULT '0,0,0,0',
    [I_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [I_IP] nvarchar(50) NOT NULL DEFAULT '',
    [I_RealName] nvarchar(50) NOT NULL DEFAULT '',
    [I_Email] nvarchar(100) NOT NULL DEFAULT '',
    [I_QQ] nvarchar(50) NOT NULL DEFAULT '',
    [I_Tel] nvarchar(50) NOT NULL DEFAULT '',
    [I_Popularity] int NOT NULL DEFAULT 0,
    [I_int_1] int NOT NULL DEFAULT 0,
    [I_int_2] int NOT NULL DEFAULT 0,
    [I_int_3] int NOT NULL DEFAULT 0,
    [I_int_4] int NOT NULL DEFAULT 0,
    [I_int_5] int NOT NULL DEFAULT 0,
    [I_int_6] int NOT NULL DEFAULT 0,
    [I_int_7] int NOT NULL DEFAULT 0,
    [I_int_8] int NOT NULL DEFAULT 0,
    [I_int_9] int NOT NULL DEFAULT 0,
    [I_int_10] int NOT NULL DEFAULT 0,
    [I_int_11] int NOT NULL DEFAULT 0,
    [I_int_12] int NOT NULL DEFAULT 0,
    [I_int_13] int NOT NULL DEFAULT 0,
    [I_int_14] int NOT NULL DEFAULT 0,
    [I_int_15] int NOT NULL DEFAULT 0,
    [I_str_1] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_2] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_3] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_4] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_5] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_6] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_7] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_8] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_9] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_10] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_11] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_12] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_13] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_14] nvarchar(50) NOT NULL DEFAULT '',
    [I_str_15] nvarchar(50) NOT NULL DEFAULT '',
    [I_numeric_1] decimal(18,2) NOT NULL DEFAULT 0,
    [I_numeric_2] decimal(18,2) NOT NULL DEFAULT 0,
    [I_numeric_3] decimal(18,2) NOT NULL DEFAULT 0,
    [I_numeric_4] decimal(18,2) NOT NULL DEFAULT 0,
    [I_numeric_5] decimal(18,2) NOT NULL DEFAULT 0,
    [I_Date_1] datetime NULL,
    [I_Date_2] datetime NULL,
    [I_Longstr_1] nvarchar(500) NOT NULL DEFAULT '',
    [I_Longstr_2] nvarchar(500) NOT NULL DEFAULT '',
    [I_text_1] ntext NOT NULL DEFAULT '',
    [I_text_2] ntext NOT NULL DEFAULT '',
    [I_pic_1] nvarchar(500) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_News] (
    [N_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [N_Title] nvarchar(255) NOT NULL,
    [N_CityID] int NOT NULL DEFAULT 0,
    [N_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [N_CategoryID] int NOT NULL DEFAULT 0,
    [N_CategoryPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [N_Url] nvarchar(255) NOT NULL DEFAULT '',
    [N_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [N_Text] ntext NOT NULL DEFAULT '',
    [N_Source] nvarchar(50) NOT NULL DEFAULT '',
    [N_Author] nvarchar(50) NOT NULL DEFAULT '',
    [N_Popularity] int NOT NULL DEFAULT 0,
    [N_Tj] int NOT NULL DEFAULT 0,
    [N_Hdp] int NOT NULL DEFAULT 0,
    [N_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [N_Pic] nvarchar(2000) NOT NULL DEFAULT '',
    [N_Pics] int NOT NULL DEFAULT 0,
    [N_Mark] int NOT NULL DEFAULT 0,
    [N_StartDate] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_Comments] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_Adid] int NOT NULL DEFAULT 0,
    [C_UserID] int NOT NULL DEFAULT 1,
    [C_Text] ntext NOT NULL DEFAULT '',
    [C_IP] nvarchar(50) NOT NULL DEFAULT '',
    [C_Type] int NOT NULL DEFAULT 0,
    [C_Mark] int NOT NULL DEFAULT 0,
    [C_Date] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_InfoReport] (
    [R_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [R_Adid] int NOT NULL DEFAULT 0,
    [R_Text] ntext NOT NULL DEFAULT '',
    [R_IP] nvarchar(50) NOT NULL DEFAULT '',
    [R_Date] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_Favorites] (
    [F_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [F_ADID] int NOT NULL DEFAULT 0,
    [F_UserID] int NOT NULL DEFAULT 0,
    [F_Date] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_Message] (
    [M_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [M_Type] int NOT NULL DEFAULT 0,
    [M_Title] nvarchar(255) NOT NULL DEFAULT '',
    [M_Text] ntext NOT NULL DEFAULT '',
    [M_IP] nvarchar(50) NOT NULL DEFAULT '',
    [M_SUserID] int NOT NULL DEFAULT 1,
    [M_RUserID] int NOT NULL DEFAULT 1,
    [M_AdminID] int NOT NULL DEFAULT 0,
    [M_Date] datetime NOT NULL DEFAULT GETDATE(),
    [M_Mark] nvarchar(max) NOT NULL DEFAULT ','
)
GO

CREATE TABLE [YT_Consume] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_UserID] int NOT NULL DEFAULT 0,
    [C_Type] int NOT NULL DEFAULT 0,
    [C_Virtual] int NOT NULL DEFAULT 0,
    [C_Cause] nvarchar(255) NOT NULL DEFAULT '',
    [C_Date] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_Recharge] (
    [R_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [R_UserID] int NOT NULL DEFAULT 0,
    [R_Amount] decimal(18,2) NOT NULL DEFAULT 0,
    [R_Virtual] int NOT NULL DEFAULT 0,
    [R_Mark] int NOT NULL DEFAULT 0,
    [R_OrderDate] datetime NOT NULL DEFAULT GETDATE(),
    [R_RechargeDate] datetime NULL,
    [R_Way] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_UpFile] (
    [F_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [F_FileName] nvarchar(255) NOT NULL DEFAULT '',
    [F_IP] nvarchar(50) NOT NULL DEFAULT '',
    [F_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [F_DY] int NOT NULL DEFAULT 0,
    [F_Date] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_UserFace] (
    [F_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [F_Name] nvarchar(100) NOT NULL DEFAULT '',
    [F_Pic] nvarchar(255) NOT NULL DEFAULT '',
    [F_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [F_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_Ad] (
    [A_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [A_CityID] int NOT NULL DEFAULT 0,
    [A_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [A_Text] ntext NOT NULL DEFAULT '',
    [A_Url] nvarchar(255) NOT NULL DEFAULT '',
    [A_StopDate] datetime NOT NULL DEFAULT GETDATE(),
    [A_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [A_Type] int NOT NULL DEFAULT 0,
    [A_Ads] int NOT NULL DEFAULT 0,
    [A_Description] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Link] (
    [L_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [L_CityID] int NOT NULL DEFAULT 0,
    [L_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [L_Pic] nvarchar(255) NOT NULL DEFAULT '',
    [L_Url] nvarchar(255) NOT NULL DEFAULT '',
    [L_Name] nvarchar(100) NOT NULL DEFAULT '',
    [L_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [L_Type] int NOT NULL DEFAULT 0,
    [L_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_CommonTel] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_CityID] int NOT NULL DEFAULT 0,
    [C_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [C_Name] nvarchar(100) NOT NULL DEFAULT '',
    [C_Tel] nvarchar(50) NOT NULL DEFAULT '',
    [C_Color] nvarchar(20) NOT NULL DEFAULT '',
    [C_Top] int NOT NULL DEFAULT 0,
    [C_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_CommonWeb] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_CityID] int NOT NULL DEFAULT 0,
    [C_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [C_CategoryID] int NOT NULL DEFAULT 0,
    [C_CategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [C_Name] nvarchar(100) NOT NULL DEFAULT '',
    [C_Url] nvarchar(255) NOT NULL DEFAULT '',
    [C_Color] nvarchar(20) NOT NULL DEFAULT '',
    [C_Top] int NOT NULL DEFAULT 0,
    [C_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_Help] (
    [H_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [H_Title] nvarchar(255) NOT NULL DEFAULT '',
    [H_CityID] int NOT NULL DEFAULT 0,
    [H_CityPath] nvarchar(255) NOT NULL DEFAULT ',0,',
    [H_CategoryID] int NOT NULL DEFAULT 0,
    [H_Text] ntext NOT NULL DEFAULT '',
    [H_RanNum] nvarchar(50) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Options] (
    [O_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [O_Name] nvarchar(100) NOT NULL DEFAULT '',
    [O_OrderID] int NOT NULL DEFAULT 0,
    [O_Pid] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_Label] (
    [L_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [L_Name] nvarchar(100) NOT NULL DEFAULT '',
    [L_Text] ntext NOT NULL DEFAULT '',
    [L_Remark] nvarchar(255) NOT NULL DEFAULT '',
    [L_Type] int NOT NULL DEFAULT 0,
    [L_CategoryID] int NOT NULL DEFAULT 0,
    [L_CategoryPath] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_Template] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Name] nvarchar(100) NOT NULL DEFAULT '',
    [T_Folder] nvarchar(50) NOT NULL DEFAULT '',
    [T_Type] int NOT NULL DEFAULT 0,
    [T_Default] int NOT NULL DEFAULT 0,
    [T_PicAdSize] nvarchar(2000) NOT NULL DEFAULT '',
    [T_WzAdSize] nvarchar(2000) NOT NULL DEFAULT '',
    [T_DmAdSize] nvarchar(2000) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_TemplateData] (
    [D_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [D_TID] int NOT NULL DEFAULT 0,
    [D_Type] int NOT NULL DEFAULT 0,
    [D_PageName] nvarchar(50) NOT NULL DEFAULT '',
    [D_CategoryID] int NOT NULL DEFAULT 0,
    [D_CategoryPID] int NOT NULL DEFAULT 0,
    [D_CategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [D_Default] int NOT NULL DEFAULT 0,
    [D_Text] ntext NOT NULL DEFAULT '',
    [D_DataUpDate] datetime NOT NULL DEFAULT GETDATE(),
    [D_HtmlUpDate] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_ComTemplate] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_Name] nvarchar(100) NOT NULL DEFAULT '',
    [C_Folder] nvarchar(50) NOT NULL DEFAULT '',
    [C_Money] int NOT NULL DEFAULT 0,
    [C_Text] ntext NOT NULL DEFAULT '',
    [C_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [C_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [C_Url] nvarchar(255) NOT NULL DEFAULT '',
    [C_Default] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ComCategory] (
    [T_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [T_Pid] int NOT NULL DEFAULT 0,
    [T_Path] nvarchar(255) NOT NULL DEFAULT '',
    [T_Name] nvarchar(100) NOT NULL DEFAULT '',
    [T_OrderID] int NOT NULL DEFAULT 0,
    [T_ComID] int NOT NULL DEFAULT 0,
    [T_Type] int NOT NULL DEFAULT 0,
    [T_Target] nvarchar(10) NOT NULL DEFAULT '',
    [T_SelcolType] nvarchar(50) NOT NULL DEFAULT '',
    [T_Url] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [YT_ComProduct] (
    [P_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [P_ComID] int NOT NULL DEFAULT 0,
    [P_Name] nvarchar(100) NOT NULL DEFAULT '',
    [P_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [P_CategoryID] int NOT NULL DEFAULT 0,
    [P_CategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [P_ComCategoryID] int NOT NULL DEFAULT 0,
    [P_ComCategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [P_Price] decimal(18,2) NOT NULL DEFAULT 0,
    [P_Specification] nvarchar(255) NOT NULL DEFAULT '',
    [P_Text] ntext NOT NULL DEFAULT '',
    [P_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [P_Type] int NOT NULL DEFAULT 0,
    [P_Ems] int NOT NULL DEFAULT 0,
    [P_EmsAdd] int NOT NULL DEFAULT 0,
    [P_KuaiDi] int NOT NULL DEFAULT 0,
    [P_KuaiDiAdd] int NOT NULL DEFAULT 0,
    [P_PingYou] int NOT NULL DEFAULT 0,
    [P_PingYouAdd] int NOT NULL DEFAULT 0,
    [P_Add] nvarchar(255) NOT NULL DEFAULT '',
    [P_Freight] int NOT NULL DEFAULT 0,
    [P_Tj] int NOT NULL DEFAULT 0,
    [P_Popularity] int NOT NULL DEFAULT 0,
    [P_CountOrder] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ProductOrder] (
    [O_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [O_UserID] int NOT NULL DEFAULT 0,
    [O_PID] int NOT NULL DEFAULT 0,
    [O_ComID] int NOT NULL DEFAULT 0,
    [O_Quantity] int NOT NULL DEFAULT 0,
    [O_RealName] nvarchar(50) NOT NULL DEFAULT '',
    [O_Tel] nvarchar(50) NOT NULL DEFAULT '',
    [O_Mobile] nvarchar(50) NOT NULL DEFAULT '',
    [O_Add] nvarchar(100) NOT NULL DEFAULT '',
    [O_Text] ntext NOT NULL DEFAULT '',
    [O_Zip] nvarchar(20) NOT NULL DEFAULT '',
    [O_Price] decimal(18,2) NOT NULL DEFAULT 0,
    [O_Count] decimal(18,2) NOT NULL DEFAULT 0,
    [O_LogisticsType] nvarchar(20) NOT NULL DEFAULT '',
    [O_TradeStatus] nvarchar(50) NOT NULL DEFAULT '',
    [O_trade_no] nvarchar(64) NOT NULL DEFAULT '',
    [O_StartDate] datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE [YT_ComAbout] (
    [A_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [A_ComID] int NOT NULL DEFAULT 0,
    [A_Title] nvarchar(255) NOT NULL DEFAULT '',
    [A_Text] ntext NOT NULL DEFAULT '',
    [A_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [A_OrderID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ComAd] (
    [A_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [A_ComID] int NOT NULL DEFAULT 0,
    [A_Title] nvarchar(255) NOT NULL DEFAULT '',
    [A_Url] nvarchar(255) NOT NULL DEFAULT '',
    [A_Pic] nvarchar(255) NOT NULL DEFAULT '',
    [A_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [A_OrderID] int NOT NULL DEFAULT 0
)
GO

-- C_StartDate 只存日期(午夜), 代码以 C_StartDate='<今天>' 限制每日一条点评
CREATE TABLE [YT_ComComments] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_ComID] int NOT NULL DEFAULT 0,
    [C_UserID] int NOT NULL DEFAULT 0,
    [C_Text] ntext NOT NULL DEFAULT '',
    [C_Score] int NOT NULL DEFAULT 0,
    [C_Comments_0] int NOT NULL DEFAULT 0,
    [C_Comments_1] int NOT NULL DEFAULT 0,
    [C_Comments_2] int NOT NULL DEFAULT 0,
    [C_Comments_3] int NOT NULL DEFAULT 0,
    [C_StartDate] datetime NOT NULL DEFAULT CONVERT(date, GETDATE())
)
GO

CREATE TABLE [YT_ComCoupons] (
    [C_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [C_ComID] int NOT NULL DEFAULT 0,
    [C_Title] nvarchar(255) NOT NULL DEFAULT '',
    [C_Text] ntext NOT NULL DEFAULT '',
    [C_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [C_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [C_Pic] nvarchar(255) NOT NULL DEFAULT '',
    [C_StopDate] datetime NOT NULL DEFAULT GETDATE(),
    [C_Tj] int NOT NULL DEFAULT 0,
    [C_Popularity] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ComMessage] (
    [M_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [M_ComID] int NOT NULL DEFAULT 0,
    [M_Message] ntext NOT NULL DEFAULT '',
    [M_Contact] nvarchar(100) NOT NULL DEFAULT '',
    [M_MessageDate] datetime NOT NULL DEFAULT GETDATE(),
    [M_Reply] ntext NOT NULL DEFAULT '',
    [M_ReplyDate] datetime NULL
)
GO

CREATE TABLE [YT_ComNews] (
    [N_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [N_ComID] int NOT NULL DEFAULT 0,
    [N_Title] nvarchar(255) NOT NULL DEFAULT '',
    [N_Text] ntext NOT NULL DEFAULT '',
    [N_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [N_ComCategoryID] int NOT NULL DEFAULT 0,
    [N_ComCategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [N_PreviewPic] nvarchar(255) NOT NULL DEFAULT '',
    [N_Tj] int NOT NULL DEFAULT 0,
    [N_Popularity] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ComOnline] (
    [O_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [O_ComID] int NOT NULL DEFAULT 0,
    [O_Name] nvarchar(100) NOT NULL DEFAULT '',
    [O_Uin] nvarchar(50) NOT NULL DEFAULT '',
    [O_Type] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_ComPhotos] (
    [P_ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [P_ComID] int NOT NULL DEFAULT 0,
    [P_Title] nvarchar(255) NOT NULL DEFAULT '',
    [P_Text] ntext NOT NULL DEFAULT '',
    [P_Pic] nvarchar(255) NOT NULL DEFAULT '',
    [P_RanNum] nvarchar(50) NOT NULL DEFAULT '',
    [P_ComCategoryID] int NOT NULL DEFAULT 0,
    [P_ComCategoryPath] nvarchar(255) NOT NULL DEFAULT '',
    [P_Popularity] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [YT_IPData] (
    [I_Enaddr] bigint NOT NULL DEFAULT 0,
    [I_Address] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE PROCEDURE YT_Page
    @Fieldstr nvarchar(4000),
    @tblName nvarchar(4000),
    @Where nvarchar(4000),
    @Orderby nvarchar(1000),
    @pageSize int,
    @page int,
    @Counts int
AS
-- 分页: 返回第 @page 页(从1开始)的 @pageSize 行, 只含 @Fieldstr 所列字段
-- @Where 不含 Where 关键字(可为空), @Orderby 含 Order By; @Counts 由调用者先行统计, 此处不用
DECLARE @sql nvarchar(max)
IF @page < 1 SET @page = 1
IF @Orderby = '' SET @Orderby = 'Order By 1'
SET @sql = 'Select ' + @Fieldstr + ' From ' + @tblName
IF @Where <> '' SET @sql = @sql + ' Where ' + @Where
SET @sql = @sql + ' ' + @Orderby + ' OFFSET ' + CAST((@page - 1) * @pageSize AS nvarchar(20)) + ' ROWS FETCH NEXT ' + CAST(@pageSize AS nvarchar(20)) + ' ROWS ONLY'
EXEC (@sql)
GO

-- 初始数据 ------------------------------------------------------------------

-- 站点设置(单行); 各字段以 | 分隔, 序号含义见 Admin_Sysset
INSERT INTO [YT_Setup] ([S_WebSetting],[S_VirtualStr],[S_UserReg],[S_UserSet],[S_ComReg],[S_UpSet],[S_AuthEmailHtml],[S_AuthMobileMessage],[S_SmsID],[S_SmsPass],[S_VerifyQA])
VALUES (
    N'VelroLor|VelroLor|VelroLor 城市分类信息与商铺黄页|分类信息,商铺,黄页|||127.0.0.1:8080|||0|Copyright &copy; VelroLor|noreply@velrolor.local||||2525|127.0.0.1|||1|1|1|0|0|10|10|10|0|0|1|0|0|0|1|1|1|1|0|1|0|0|1|1|0|0|1|1|0|0|0|0|||0|0|0|1|1',
    N'金币|个|10|100|1|2|0|0|10|0|2||||5|5|5||',
    N'1|0|0|0|0|0|0|3|16|0|1|0|1|1|0|',
    N'1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|1|0|',
    N'10|1',
    N'0|0||3|10|10',
    N'<p>{@username@}，您好！</p><p>请点击下面的链接完成邮箱认证：</p><p><a href="{$url$}" target="_blank">{$url$}</a></p>',
    N'您的验证码是：{$rannum$}',
    N'velrolor',
    N'velrolor',
    N'1+1=?∮一年有几个季节？‖2∮4'
)
GO

-- 游客/系统会员: 必须是第一行, U_ID=1 (游客发布的信息记在 I_UserID=1, M_RUserID=1 为群发)
INSERT INTO [YT_User] ([U_UserName],[U_UserPass],[U_Mark]) VALUES (N'guest', '', 1)
GO

-- 超级管理员 admin / admin888 (A_UserPass = MD5 32位小写的第9-24位)
INSERT INTO [YT_Admin] ([A_UserName],[A_UserPass],[A_Permissions],[A_CityID],[A_CityPath],[A_PID],[A_Path],[A_LoginIP])
VALUES (N'admin', '469e80d32c0559f8', ',0,', 0, ',0,', 0, ',', '')
GO

-- 默认网站模板(T_Type 0)与默认商铺风格(T_Type 1); 广告尺寸为每个广告位(0-10)一项 "宽|高‖"
INSERT INTO [YT_Template] ([T_Name],[T_Folder],[T_Type],[T_Default],[T_PicAdSize],[T_WzAdSize],[T_DmAdSize])
VALUES (N'默认模板', N'Default', 0, 1, N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖', N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖', N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖')
INSERT INTO [YT_Template] ([T_Name],[T_Folder],[T_Type],[T_Default],[T_PicAdSize],[T_WzAdSize],[T_DmAdSize])
VALUES (N'默认风格', N'Default', 1, 1, N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖', N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖', N'0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖0|0‖')
GO

-- 默认商铺模板(免费)
INSERT INTO [YT_ComTemplate] ([C_Name],[C_Folder],[C_Money],[C_Text],[C_RanNum],[C_PreviewPic],[C_Url],[C_Default])
VALUES (N'默认模板', N'Default', 0, N'系统默认商铺模板', '20260101000000', '', '', 1)
GO

-- 顶级城市、信息分类、新闻分类、行业、产品分类 (路径 ,0,<id>,)
INSERT INTO [YT_City] ([C_PID],[C_Path],[C_Name],[C_OrderID],[C_RootID],[C_Template],[C_IndexTemplate],[C_Mark],[C_WebSet],[C_Domain],[C_PDomain],[C_Zm],[C_Hot],[C_Color])
VALUES (0, ',0,1,', N'北京', 1, 1, 0, 0, 1, N'|||||||||', '', '', 'b', 1, '')
INSERT INTO [YT_Category] ([T_Pid],[T_Path],[T_Name],[T_OrderID],[T_Money],[T_Color],[T_RootID])
VALUES (0, ',0,1,', N'二手物品', 1, 0, '', 1)
INSERT INTO [YT_NewsCategory] ([T_Pid],[T_Path],[T_Name],[T_OrderID],[T_RootID])
VALUES (0, ',0,1,', N'本地新闻', 1, 1)
INSERT INTO [YT_Industry] ([I_Pid],[I_Path],[I_Name],[I_OrderID],[I_RootID],[I_Comments])
VALUES (0, ',0,1,', N'生活服务', 1, 1, N'服务,质量,环境,价格')
INSERT INTO [YT_ProductCategory] ([T_Pid],[T_Path],[T_Name],[T_OrderID],[T_RootID])
VALUES (0, ',0,1,', N'数码产品', 1, 1)
GO
