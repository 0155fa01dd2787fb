-- Erp.sql: the SQL Server database of the ERP (T-SQL), and the rows a first start needs.
-- Tables, views and functions carry the names and spellings the code uses. Bill numbers are
-- primary keys; there are no foreign keys (a save renames a header before it replaces the
-- header's items). Audit and "handled" columns are nullable with no default.
-- First login: user admin, password admin, department 01.

-- Core library: users, rights, log, settings, code lengths, company, currencies, units, departments
CREATE TABLE b_bm (BmNo nvarchar(50) NOT NULL PRIMARY KEY, BmName nvarchar(100) NULL, Tel nvarchar(50) NULL, Fax nvarchar(50) NULL)
GO
CREATE TABLE b_users (UserNo nvarchar(50) NOT NULL PRIMARY KEY, UserName nvarchar(100) NULL, Password nvarchar(50) NULL, BmNo nvarchar(50) NULL)
GO
CREATE TABLE b_UserImpower (UserNo nvarchar(50) NOT NULL, ImpowerName nvarchar(100) NOT NULL, PRIMARY KEY (UserNo, ImpowerName))
GO
CREATE TABLE b_SqlLog (UserName nvarchar(100) NULL, LogDate datetime NULL, LogText nvarchar(1000) NULL)
GO
CREATE TABLE b_SystemSet (SetName nvarchar(50) NOT NULL PRIMARY KEY, SetValue int NULL)
GO
CREATE TABLE b_longset (name nvarchar(50) NOT NULL PRIMARY KEY, long int NULL)
GO
CREATE TABLE b_Ltd (LtdName nvarchar(100) NULL, Address nvarchar(200) NULL, Tel nvarchar(50) NULL, Fax nvarchar(50) NULL)
GO
CREATE TABLE b_MoneySort (No nvarchar(50) NOT NULL PRIMARY KEY, MoneySortName nvarchar(50) NULL, Sign nvarchar(10) NULL, ExchangeRate float NULL, IsCurrent int NULL)
GO
CREATE TABLE b_dw (dwNO nvarchar(50) NOT NULL PRIMARY KEY, dwName nvarchar(50) NULL)
GO
CREATE TABLE syslogin (expname nvarchar(200) NULL, explogin nvarchar(100) NULL, expt nvarchar(50) NULL, exptohdd nvarchar(200) NULL)
GO

-- Base data
CREATE TABLE b_Employee (No nvarchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, Sex nvarchar(10) NULL, BmNo nvarchar(50) NULL, JobNo nvarchar(50) NULL, Diploma nvarchar(50) NULL, SkillStep nvarchar(50) NULL, HireDate datetime NULL)
GO
CREATE TABLE b_Job (JobNo nvarchar(50) NOT NULL PRIMARY KEY, JobName nvarchar(100) NULL)
GO
CREATE TABLE b_ProductClass (ClassNo nvarchar(50) NOT NULL PRIMARY KEY, ClassName nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_Product (No nvarchar(50) NOT NULL PRIMARY KEY, ProductName nvarchar(100) NULL, DwNo nvarchar(50) NULL, ClassNo nvarchar(50) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_ProductProperty (ProductNo nvarchar(50) NOT NULL PRIMARY KEY, Color nvarchar(100) NULL, ProducingArea nvarchar(100) NULL, Spec nvarchar(100) NULL, StorageUpper float NULL, StorageLow float NULL, Shape nvarchar(100) NULL, PeriodOfValidity nvarchar(100) NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_ProductPackingProperty (ProductNo nvarchar(50) NOT NULL PRIMARY KEY, Suttle float NULL, SuttleDwNo nvarchar(50) NULL, GrossWeight float NULL, GrossWeightDwNo nvarchar(50) NULL, Cubage float NULL, CubageDwNo nvarchar(50) NULL, L float NULL, LDwNo nvarchar(50) NULL, W float NULL, WDwNo nvarchar(50) NULL, H float NULL, HDwNo nvarchar(50) NULL, Note nvarchar(500) NULL, CountOfPack float NULL, PackUnitDwNo nvarchar(50) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_ProductLeatherProperty (ProductNo nvarchar(50) NOT NULL PRIMARY KEY, Specification nvarchar(100) NULL, HuaWen nvarchar(100) NULL, ColorNo nvarchar(100) NULL, Color nvarchar(100) NULL, Light nvarchar(100) NULL, BeiSi nvarchar(100) NULL, FaceDispose nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_Client (ClientNo nvarchar(50) NOT NULL PRIMARY KEY, ClientName nvarchar(100) NULL, LinkMan nvarchar(100) NULL, Tel1 nvarchar(50) NULL, Fax1 nvarchar(50) NULL, Address nvarchar(200) NULL, Rebate float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_Provide (No nvarchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, LinkMan nvarchar(100) NULL, Tel1 nvarchar(50) NULL, Fax1 nvarchar(50) NULL, Address nvarchar(200) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_PayableSet (No nvarchar(50) NOT NULL PRIMARY KEY, PayableName nvarchar(100) NULL, SortName nvarchar(100) NULL)
GO
CREATE TABLE b_ReceivableSet (No nvarchar(50) NOT NULL PRIMARY KEY, ReceivableName nvarchar(100) NULL, SortName nvarchar(100) NULL)
GO
CREATE TABLE b_InSort (InSortNo nvarchar(50) NOT NULL PRIMARY KEY, InSortName nvarchar(100) NULL)
GO
CREATE TABLE b_OutSort (OutSortNo nvarchar(50) NOT NULL PRIMARY KEY, OutSortName nvarchar(100) NULL)
GO
CREATE TABLE b_ToSort (ToSortNo nvarchar(50) NOT NULL PRIMARY KEY, ToSortName nvarchar(100) NULL)
GO
CREATE TABLE b_Bjsort (SortNo nvarchar(50) NOT NULL PRIMARY KEY, SortName nvarchar(100) NULL)
GO
CREATE TABLE b_SaleOrderSort (SortNo nvarchar(50) NOT NULL PRIMARY KEY, SortName nvarchar(100) NULL)
GO
CREATE TABLE b_ManufactureOrderSort (ManufactureSortNo nvarchar(50) NOT NULL PRIMARY KEY, SortName nvarchar(100) NULL)
GO
CREATE TABLE d_ManufactureUsedSort (UsedSortNo nvarchar(50) NOT NULL PRIMARY KEY, SortName nvarchar(100) NULL)
GO
CREATE TABLE d_ManufatureWorkBillSort (SortNo nvarchar(50) NOT NULL PRIMARY KEY, SortName nvarchar(100) NULL)
GO
CREATE TABLE b_ManufactureWorkShop (No nvarchar(50) NOT NULL PRIMARY KEY, WorkShopName nvarchar(100) NULL)
GO
CREATE TABLE b_costingMode (No int NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE b_CostList (Date datetime NOT NULL, ProductNo nvarchar(50) NULL, SumNumber float NULL, SumPrice float NULL)
GO
CREATE TABLE b_StorageOfBm (Date datetime NOT NULL, ProductNo nvarchar(50) NULL, Storage float NULL, BmNo nvarchar(50) NULL)
GO

-- Bills and their items
CREATE TABLE c_InBill (No nvarchar(50) NOT NULL PRIMARY KEY, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, InSortNo nvarchar(50) NULL, ProvideNo nvarchar(50) NULL, PayableNo nvarchar(50) NULL, MoneySortNo nvarchar(50) NULL, ExchangeRate float NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_InItems (InBillNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_OutBill (No nvarchar(50) NOT NULL PRIMARY KEY, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, OutSortNo nvarchar(50) NULL, ClientNo nvarchar(50) NULL, ReceivableNo nvarchar(50) NULL, MoneySortNo nvarchar(50) NULL, RealSumPrice float NULL, ExchangeRate float NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_OutItems (OutBillNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, CurrentTotalCost float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_RedOutBillCostList (OutBillNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitCost float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_ToBill (No nvarchar(50) NOT NULL PRIMARY KEY, SenderBmNo nvarchar(50) NULL, SenderEmployeeNo nvarchar(50) NULL, ReceiveBmNo nvarchar(50) NULL, ReceiveEmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, ToSortNo nvarchar(50) NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_ToItems (ToBillNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_QuoteBill (No nvarchar(50) NOT NULL PRIMARY KEY, ClientNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, BJSortNo nvarchar(50) NULL, QuoteBmNo nvarchar(50) NULL, QuoteEmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Remind nvarchar(50) NULL, RemindDateTime datetime NULL, BJPercent int NULL, ReceivableNo nvarchar(50) NULL, MoneySortNo nvarchar(50) NULL, ExchangeRate float NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_QuoteItems (QuoteBillNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, CurrentTotalCost float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_SaleOrderBill (No nvarchar(50) NOT NULL PRIMARY KEY, ClientNo nvarchar(50) NULL, DeliveryAddress nvarchar(200) NULL, DeliveryDate datetime NULL, ClientOrderNo nvarchar(50) NULL, SaleOrderSortNo nvarchar(50) NULL, Date datetime NOT NULL, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Note nvarchar(500) NULL, ReceivableNo nvarchar(50) NULL, MoneySortNo nvarchar(50) NULL, ExchangeRate float NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_SaleOrderItems (SaleOrderNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_BuyApplicationBill (No nvarchar(50) NOT NULL PRIMARY KEY, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, TimeLimit datetime NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, CompleteBuy nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_BuyApplicationItems (BuyApplicationNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_BuyOrderBill (No nvarchar(50) NOT NULL PRIMARY KEY, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, TimeLimit datetime NULL, ProvideNo nvarchar(50) NULL, PayableNo nvarchar(50) NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE c_BuyOrderItems (BuyOrderNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE c_cashlist (CountDate datetime NOT NULL, UserNo nvarchar(50) NULL, SaleSum float NULL, AccountReceivable float NULL, CashPayment float NULL, CashGathering float NULL)
GO

-- Manufacturing
CREATE TABLE d_BomManufacture (No nvarchar(50) NOT NULL PRIMARY KEY, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE d_BomList (BomNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE d_ManufactureOrderBill (No nvarchar(50) NOT NULL PRIMARY KEY, ClientNo nvarchar(50) NULL, DeliveryAddress nvarchar(200) NULL, DeliveryDate datetime NOT NULL, ClientOrderNo nvarchar(50) NULL, BmNo nvarchar(50) NULL, EmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Date datetime NOT NULL, Note nvarchar(500) NULL, ManufactureSortNo nvarchar(50) NULL, ReceivableNo nvarchar(50) NULL, MoneySortNo nvarchar(50) NULL, ExchangeRate float NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE d_ManufactureOrderItems (ManufactureOrderNO nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, UnitPrice float NULL, Note nvarchar(500) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE d_ManufactureWorkBill (WorkNo nvarchar(50) NOT NULL PRIMARY KEY, ManufacutureWorkBillSortNo nvarchar(50) NULL, ManufactureOrderNO nvarchar(50) NULL, Date datetime NOT NULL, ProductNo nvarchar(50) NULL, Number float NULL, Note nvarchar(500) NULL, UserNo nvarchar(50) NULL, PrincipalName nvarchar(100) NULL, WorkShopName nvarchar(100) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE d_ManufactureUsedProduct (No nvarchar(50) NOT NULL PRIMARY KEY, Date datetime NOT NULL, UsedSortNo nvarchar(50) NULL, WorkNo nvarchar(50) NULL, ReceiveWorkShopNo nvarchar(50) NULL, ReceiveEmployeeName nvarchar(100) NULL, SenderBmNo nvarchar(50) NULL, SenderEmployeeNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Note nvarchar(500) NULL,
 Auditing nvarchar(20) NULL, AuditingDate datetime NULL, AuditingUserNo nvarchar(50) NULL, Complete nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE d_ManufactureUsedItems (UsedNo nvarchar(50) NULL, ProductNo nvarchar(50) NULL, Number float NULL, Note nvarchar(500) NULL, CurrentTotalCost float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO

-- Receivable and payable ledgers
CREATE TABLE e_ReceivableReturnItems (RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY, OutBillNo nvarchar(50) NULL, Date datetime NOT NULL, UserNo nvarchar(50) NULL, Money float NULL, ExchangeRate float NULL, Note nvarchar(500) NULL)
GO
CREATE TABLE e_PayableReturnItems (RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY, InBillNo nvarchar(50) NULL, Date datetime NOT NULL, UserNo nvarchar(50) NULL, Money float NULL, ExchangeRate float NULL, Note nvarchar(500) NULL)
GO

-- Payroll
CREATE TABLE f_PayItem (PayNo nvarchar(50) NOT NULL PRIMARY KEY, PayName nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE f_DeductionItem (DeductionNo nvarchar(50) NOT NULL PRIMARY KEY, Name nvarchar(100) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE f_JobPay (JobNo nvarchar(50) NOT NULL PRIMARY KEY, Pay float NULL)
GO
CREATE TABLE f_LengthOfServicePay (Years int NOT NULL PRIMARY KEY, Pay float NULL)
GO
CREATE TABLE f_SkillStepPay (SkillStep nvarchar(50) NOT NULL PRIMARY KEY, Pay float NULL)
GO
CREATE TABLE f_EmployeeBasePay (EmployeeNo nvarchar(50) NULL, PayNo nvarchar(50) NULL, Pay float NULL, MonthAll nvarchar(10) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE f_EmployeeBasePayDeduction (EmployeeNo nvarchar(50) NULL, DeductionNo nvarchar(50) NULL, Pay float NULL, MonthAll nvarchar(10) NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE f_PayList (Date datetime NOT NULL, EmployeeNo nvarchar(50) NULL, PayNo nvarchar(50) NULL, Pay float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO
CREATE TABLE f_DeductionList (Date datetime NOT NULL, EmployeeNo nvarchar(50) NULL, DeductionNo nvarchar(50) NULL, Pay float NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY)
GO

-- Expenses; the account list of the Majordomo edition (RegSoft reads its last date)
CREATE TABLE g_ExpenditureList (BillNo nvarchar(50) NOT NULL PRIMARY KEY, Date datetime NOT NULL, BmNo nvarchar(50) NULL, UserNo nvarchar(50) NULL, Money float NULL, Note nvarchar(500) NULL, Astatus nvarchar(20) NULL, AuserNo nvarchar(50) NULL, Adate datetime NULL, RowGuid uniqueidentifier NOT NULL DEFAULT newid())
GO
CREATE TABLE Accountlist (Date datetime NULL)
GO

-- Functions
CREATE FUNCTION dbo.GetDateYYYYMMDD(@d datetime) RETURNS datetime AS BEGIN RETURN CONVERT(datetime, CONVERT(nchar(10), @d, 20)) END
GO
CREATE FUNCTION dbo.DateToStringYYYYMM(@d datetime) RETURNS nchar(6) AS BEGIN RETURN CONVERT(nchar(6), @d, 112) END
GO
CREATE FUNCTION dbo.NullToNumber(@n float) RETURNS float AS BEGIN RETURN ISNULL(@n, 0) END
GO

-- Views
CREATE VIEW InList AS SELECT c_InBill.No AS 入库单号, c_InBill.Date AS 日期, b_bm.BmName AS 入库部门, b_Employee.Name AS 收货人, b_users.UserName AS 操作员, b_Provide.Name AS 供应商名称, c_InBill.Note AS 单备注, c_InBill.Auditing AS 审核状态, c_InBill.AuditingDate AS 审核日期, c_InBill.Complete AS 处理情况
 FROM c_InBill LEFT OUTER JOIN b_bm ON c_InBill.BmNo = b_bm.BmNo LEFT OUTER JOIN b_Employee ON c_InBill.EmployeeNo = b_Employee.No LEFT OUTER JOIN b_users ON c_InBill.UserNo = b_users.UserNo LEFT OUTER JOIN b_Provide ON c_InBill.ProvideNo = b_Provide.No
GO
CREATE VIEW OutList AS SELECT c_OutBill.No AS 出库单号, c_OutBill.Date AS 日期, b_bm.BmName AS 出库部门, b_Employee.Name AS 出货人, b_users.UserName AS 操作员, b_Client.ClientName AS 客户名称, c_OutBill.RealSumPrice AS 实收金额, c_OutBill.Note AS 单备注, c_OutBill.Auditing AS 审核状态, c_OutBill.AuditingDate AS 审核日期, c_OutBill.Complete AS 处理情况
 FROM c_OutBill LEFT OUTER JOIN b_bm ON c_OutBill.BmNo = b_bm.BmNo LEFT OUTER JOIN b_Employee ON c_OutBill.EmployeeNo = b_Employee.No LEFT OUTER JOIN b_users ON c_OutBill.UserNo = b_users.UserNo LEFT OUTER JOIN b_Client ON c_OutBill.ClientNo = b_Client.ClientNo
GO
CREATE VIEW BjList AS SELECT c_QuoteBill.No AS 报价单号, c_QuoteBill.Date AS 日期, b_bm.BmName AS 报价部门, b_Employee.Name AS 报价人, b_users.UserName AS 操作员, b_Client.ClientName AS 客户名称, c_QuoteBill.Note AS 单备注, c_QuoteBill.Auditing AS 审核状态, c_QuoteBill.AuditingDate AS 审核日期, c_QuoteBill.Complete AS 处理情况
 FROM c_QuoteBill LEFT OUTER JOIN b_bm ON c_QuoteBill.QuoteBmNo = b_bm.BmNo LEFT OUTER JOIN b_Employee ON c_QuoteBill.QuoteEmployeeNo = b_Employee.No LEFT OUTER JOIN b_users ON c_QuoteBill.UserNo = b_users.UserNo LEFT OUTER JOIN b_Client ON c_QuoteBill.ClientNo = b_Client.ClientNo
GO
CREATE VIEW ManufactureOrderList AS SELECT d_ManufactureOrderBill.No AS 生产定单号, d_ManufactureOrderBill.Date AS 日期, d_ManufactureOrderBill.DeliveryDate AS 交货日期, b_bm.BmName AS 接单部门, b_Employee.Name AS 接单人员, b_users.UserName AS 操作员, b_Client.ClientName AS 客户名称, d_ManufactureOrderBill.ClientOrderNo AS 客户定单号, d_ManufactureOrderBill.Note AS 单备注, d_ManufactureOrderBill.Auditing AS 审核状态, d_ManufactureOrderBill.AuditingDate AS 审核日期, d_ManufactureOrderBill.Complete AS 处理情况
 FROM d_ManufactureOrderBill LEFT OUTER JOIN b_bm ON d_ManufactureOrderBill.BmNo = b_bm.BmNo LEFT OUTER JOIN b_Employee ON d_ManufactureOrderBill.EmployeeNo = b_Employee.No LEFT OUTER JOIN b_users ON d_ManufactureOrderBill.UserNo = b_users.UserNo LEFT OUTER JOIN b_Client ON d_ManufactureOrderBill.ClientNo = b_Client.ClientNo
GO
CREATE VIEW ManufactureUsedList AS SELECT d_ManufactureUsedProduct.No AS 领料单号, d_ManufactureUsedProduct.Date AS 日期, d_ManufactureUsedProduct.WorkNo AS 工作号, b_bm.BmName AS 发货部门, b_users.UserName AS 操作员, d_ManufactureUsedItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, d_ManufactureUsedItems.Number AS 数量, d_ManufactureUsedItems.CurrentTotalCost AS 当次领料成本, d_ManufactureUsedProduct.Auditing AS 审核状态, d_ManufactureUsedProduct.AuditingDate AS 审核时间, d_ManufactureUsedProduct.Complete AS 处理情况
 FROM d_ManufactureUsedItems LEFT OUTER JOIN d_ManufactureUsedProduct ON d_ManufactureUsedItems.UsedNo = d_ManufactureUsedProduct.No LEFT OUTER JOIN b_bm ON d_ManufactureUsedProduct.SenderBmNo = b_bm.BmNo LEFT OUTER JOIN b_users ON d_ManufactureUsedProduct.UserNo = b_users.UserNo LEFT OUTER JOIN b_Product ON d_ManufactureUsedItems.ProductNo = b_Product.No
GO
CREATE VIEW InItemList AS SELECT c_InItems.InBillNo AS 入库单号, c_InBill.Date AS 日期, c_InItems.ProductNo AS 产品编号, b_Product.ProductName AS 产品名称, b_dw.dwName AS 单位, c_InItems.Number AS 入库数量, c_InItems.UnitPrice AS 单价, c_InBill.ExchangeRate AS 汇率, b_bm.BmName AS 入库部门名称, b_Provide.Name AS 供货商名称, b_ProductClass.ClassName AS 产品类别名称, c_InBill.Auditing AS 审核状态
 FROM c_InItems LEFT OUTER JOIN c_InBill ON c_InItems.InBillNo = c_InBill.No LEFT OUTER JOIN b_Product ON c_InItems.ProductNo = b_Product.No LEFT OUTER JOIN b_dw ON b_Product.DwNo = b_dw.dwNO LEFT OUTER JOIN b_ProductClass ON b_Product.ClassNo = b_ProductClass.ClassNo LEFT OUTER JOIN b_bm ON c_InBill.BmNo = b_bm.BmNo LEFT OUTER JOIN b_Provide ON c_InBill.ProvideNo = b_Provide.No
GO
CREATE VIEW ExpenditureListView AS SELECT g_ExpenditureList.BillNo AS 单号, g_ExpenditureList.Date AS 日期, g_ExpenditureList.BmNo AS 部门编号, b_bm.BmName AS 部门名称, g_ExpenditureList.Money AS 费用金额, b_users.UserName AS 操作员, g_ExpenditureList.Note AS 备注, g_ExpenditureList.Astatus AS 审核状态, g_ExpenditureList.Adate AS 审核日期
 FROM g_ExpenditureList LEFT OUTER JOIN b_bm ON g_ExpenditureList.BmNo = b_bm.BmNo LEFT OUTER JOIN b_users ON g_ExpenditureList.UserNo = b_users.UserNo
GO

-- Rows for a first start
INSERT INTO b_bm (BmNo, BmName) VALUES ('01', N'总部')
GO
INSERT INTO b_users (UserNo, UserName, Password, BmNo) VALUES ('admin', 'admin', 'admin', '01')
GO
INSERT INTO b_MoneySort (No, MoneySortName, Sign, ExchangeRate, IsCurrent) VALUES ('01', N'人民币', N'￥', 1, 1)
GO
INSERT INTO b_Employee (No, Name, BmNo) VALUES ('admin', N'admin', '01')
GO
INSERT INTO b_PayableSet (No, PayableName, SortName) VALUES ('01', N'现金', N'现金')
GO
INSERT INTO b_ReceivableSet (No, ReceivableName) VALUES ('01', N'现金')
GO
INSERT INTO b_OutSort (OutSortNo, OutSortName) VALUES ('01', N'销售出库')
GO
INSERT INTO b_ManufactureOrderSort (ManufactureSortNo, SortName) VALUES ('01', N'常规')
GO
INSERT INTO b_dw (dwNO, dwName) VALUES ('01', N'个'), ('02', N'件'), ('03', N'箱'), ('04', N'千克'), ('05', N'米')
GO
INSERT INTO b_longset (name, long) VALUES ('InNo', 10), ('OutNo', 10), ('BjNo', 10), ('ManufactureOrderNo', 10), ('ClassNo1', 2), ('ClassNo2', 2), ('ClassNo3', 2)
GO
INSERT INTO b_SystemSet (SetName, SetValue) VALUES ('AuditingAndPeriod', 1), ('OutStorage', 1), ('ShowLeatherProperty', 0)
GO
INSERT INTO b_costingMode (No, Name, RowGuid) VALUES (1, N'全月一次加权平均法', newid())
GO
INSERT INTO b_UserImpower (UserNo, ImpowerName) VALUES
 ('admin', 'AuditExpenditureItem'), ('admin', 'AuditingMyBMBjBill'), ('admin', 'AuditingMyBMBuyApplicationBill'), ('admin', 'AuditingMyBMBuyOrderBill'), ('admin', 'AuditingMyBMInBill'), ('admin', 'AuditingMyBMManufactureOrderBill'),
 ('admin', 'AuditingMyBMOutBill'), ('admin', 'AuditingMyBMSaleOrderBill'), ('admin', 'AuditingMyBMToBill'), ('admin', 'AuditingMyBMUsedBill'), ('admin', 'AuditingMyselfBjBill'), ('admin', 'AuditingMyselfBuyApplicationBill'),
 ('admin', 'AuditingMyselfBuyOrderBill'), ('admin', 'AuditingMyselfInBill'), ('admin', 'AuditingMyselfManufactureOrderBill'), ('admin', 'AuditingMyselfOutBill'), ('admin', 'AuditingMyselfSaleOrderBill'), ('admin', 'AuditingMyselfToBill'),
 ('admin', 'AuditingMyselfUsedBill'), ('admin', 'AuditingOtherBMBjBill'), ('admin', 'AuditingOtherBMBuyApplicationBill'), ('admin', 'AuditingOtherBMBuyOrderBill'), ('admin', 'AuditingOtherBMInBill'), ('admin', 'AuditingOtherBMManufactureOrderBill'),
 ('admin', 'AuditingOtherBMOutBill'), ('admin', 'AuditingOtherBMSaleOrderBill'), ('admin', 'AuditingOtherBMToBill'), ('admin', 'AuditingOtherBMUsedBill'), ('admin', 'CostList'), ('admin', 'CostPrint'),
 ('admin', 'Costing'), ('admin', 'CreateBom'), ('admin', 'CreateManufacutureWorkBill'), ('admin', 'DeleteBom'), ('admin', 'DeleteEmployee'), ('admin', 'DeleteExpenditureItem'),
 ('admin', 'DeleteManufacutureWorkBill'), ('admin', 'DeleteMyBMBjBill'), ('admin', 'DeleteMyBMBuyApplicationBill'), ('admin', 'DeleteMyBMBuyOrderBill'), ('admin', 'DeleteMyBMInBill'), ('admin', 'DeleteMyBMManufactureOrderBill'),
 ('admin', 'DeleteMyBMOutBill'), ('admin', 'DeleteMyBMSaleOrderBill'), ('admin', 'DeleteMyBMToBill'), ('admin', 'DeleteMyBMUsedBill'), ('admin', 'DeleteMyselfBjBill'), ('admin', 'DeleteMyselfBuyApplicationBill'),
 ('admin', 'DeleteMyselfBuyOrderBill'), ('admin', 'DeleteMyselfInBill'), ('admin', 'DeleteMyselfManufactureOrderBill'), ('admin', 'DeleteMyselfOutBill'), ('admin', 'DeleteMyselfSaleOrderBill'), ('admin', 'DeleteMyselfToBill'),
 ('admin', 'DeleteMyselfUsedBill'), ('admin', 'DeleteOtherBMBjBill'), ('admin', 'DeleteOtherBMBuyApplicationBill'), ('admin', 'DeleteOtherBMBuyOrderBill'), ('admin', 'DeleteOtherBMInBill'), ('admin', 'DeleteOtherBMManufactureOrderBill'),
 ('admin', 'DeleteOtherBMOutBill'), ('admin', 'DeleteOtherBMSaleOrderBill'), ('admin', 'DeleteOtherBMToBill'), ('admin', 'DeleteOtherBMUsedBill'), ('admin', 'DeletePayableList'), ('admin', 'DeleteProduct'),
 ('admin', 'DeleteReceiveList'), ('admin', 'DimissionEmployee'), ('admin', 'DisposeBjBill'), ('admin', 'DisposeBuyApplicationBill'), ('admin', 'DisposeBuyOrderBill'), ('admin', 'DisposeInBill'),
 ('admin', 'DisposeManufactureOrderBill'), ('admin', 'DisposeManufacutureWorkBill'), ('admin', 'DisposeOutBill'), ('admin', 'DisposeSaleOrderBill'), ('admin', 'DisposeToBill'), ('admin', 'DisposeUsedBill'),
 ('admin', 'EditEmployee'), ('admin', 'EditProduct'), ('admin', 'ListManufacutureWorkBill'), ('admin', 'ListMyBMBjBill'), ('admin', 'ListMyBMBuyApplicationBill'), ('admin', 'ListMyBMBuyOrderBill'),
 ('admin', 'ListMyBMInBill'), ('admin', 'ListMyBMManufactureOrderBill'), ('admin', 'ListMyBMOutBill'), ('admin', 'ListMyBMSaleOrderBill'), ('admin', 'ListMyBMToBill'), ('admin', 'ListMyBMUsedBill'),
 ('admin', 'ListMyselfBjBill'), ('admin', 'ListMyselfBuyApplicationBill'), ('admin', 'ListMyselfBuyOrderBill'), ('admin', 'ListMyselfInBill'), ('admin', 'ListMyselfManufactureOrderBill'), ('admin', 'ListMyselfOutBill'),
 ('admin', 'ListMyselfSaleOrderBill'), ('admin', 'ListMyselfToBill'), ('admin', 'ListMyselfUsedBill'), ('admin', 'ListOtherBMBjBill'), ('admin', 'ListOtherBMBuyApplicationBill'), ('admin', 'ListOtherBMBuyOrderBill'),
 ('admin', 'ListOtherBMInBill'), ('admin', 'ListOtherBMManufactureOrderBill'), ('admin', 'ListOtherBMOutBill'), ('admin', 'ListOtherBMSaleOrderBill'), ('admin', 'ListOtherBMToBill'), ('admin', 'ListOtherBMUsedBill'),
 ('admin', 'ListPayableList'), ('admin', 'ListReceiveList'), ('admin', 'NewEmployee'), ('admin', 'NewInBill'), ('admin', 'NewOutBill'), ('admin', 'NewPayableList'),
 ('admin', 'NewProduct'), ('admin', 'NewReceiveList'), ('admin', 'PrintBom'), ('admin', 'PrintEmployee'), ('admin', 'PrintManufacutureWorkBill'), ('admin', 'PrintMyBMBjBill'),
 ('admin', 'PrintMyBMBuyApplicationBill'), ('admin', 'PrintMyBMBuyOrderBill'), ('admin', 'PrintMyBMInBill'), ('admin', 'PrintMyBMManufactureOrderBill'), ('admin', 'PrintMyBMOutBill'), ('admin', 'PrintMyBMSaleOrderBill'),
 ('admin', 'PrintMyBMToBill'), ('admin', 'PrintMyBMUsedBill'), ('admin', 'PrintMyselfBjBill'), ('admin', 'PrintMyselfBuyApplicationBill'), ('admin', 'PrintMyselfBuyOrderBill'), ('admin', 'PrintMyselfInBill'),
 ('admin', 'PrintMyselfManufactureOrderBill'), ('admin', 'PrintMyselfOutBill'), ('admin', 'PrintMyselfSaleOrderBill'), ('admin', 'PrintMyselfToBill'), ('admin', 'PrintMyselfUsedBill'), ('admin', 'PrintOtherBMBjBill'),
 ('admin', 'PrintOtherBMBuyApplicationBill'), ('admin', 'PrintOtherBMBuyOrderBill'), ('admin', 'PrintOtherBMInBill'), ('admin', 'PrintOtherBMManufactureOrderBill'), ('admin', 'PrintOtherBMOutBill'), ('admin', 'PrintOtherBMSaleOrderBill'),
 ('admin', 'PrintOtherBMToBill'), ('admin', 'PrintOtherBMUsedBill'), ('admin', 'PrintPayableList'), ('admin', 'PrintProduct'), ('admin', 'PrintReceiveList'), ('admin', 'ProductOutCount'),
 ('admin', 'ProductOutLyCount'), ('admin', 'StorageCount'), ('admin', 'ToExcelPayableList'), ('admin', 'ToExcelReceiveList'), ('admin', 'UpdateBom'), ('admin', 'UpdateManufacutureWorkBill'),
 ('admin', 'UpdateMyBMBjBill'), ('admin', 'UpdateMyBMBuyApplicationBill'), ('admin', 'UpdateMyBMBuyOrderBill'), ('admin', 'UpdateMyBMInBill'), ('admin', 'UpdateMyBMManufactureOrderBill'), ('admin', 'UpdateMyBMOutBill'),
 ('admin', 'UpdateMyBMSaleOrderBill'), ('admin', 'UpdateMyBMTToBill'), ('admin', 'UpdateMyBMUsedBill'), ('admin', 'UpdateMyselfBjBill'), ('admin', 'UpdateMyselfBuyApplicationBill'), ('admin', 'UpdateMyselfBuyOrderBill'),
 ('admin', 'UpdateMyselfInBill'), ('admin', 'UpdateMyselfManufactureOrderBill'), ('admin', 'UpdateMyselfOutBill'), ('admin', 'UpdateMyselfSaleOrderBill'), ('admin', 'UpdateMyselfToBill'), ('admin', 'UpdateMyselfUsedBill'),
 ('admin', 'UpdateOtherBMBjBill'), ('admin', 'UpdateOtherBMBuyApplicationBill'), ('admin', 'UpdateOtherBMBuyOrderBill'), ('admin', 'UpdateOtherBMInBill'), ('admin', 'UpdateOtherBMManufactureOrderBill'), ('admin', 'UpdateOtherBMOutBill'),
 ('admin', 'UpdateOtherBMSaleOrderBill'), ('admin', 'UpdateOtherBMToBill'), ('admin', 'UpdateOtherBMUsedBill'), ('admin', 'UpdatePayableList'), ('admin', 'UpdateReceiveList')
GO
