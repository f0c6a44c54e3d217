-- The tables of the back office's database that the costing jobs read and write.
-- Only the columns that the code uses. The work tables (Dummy*, Flexible_*, FlexibleQty_*,
-- StdCost*, <name>_Begin/_Rec/_Stock) are made by the code itself.

CREATE TABLE ProductLevel (ProductLevelID int PRIMARY KEY, ProductLevelName varchar(100), ProductLevelOrder int DEFAULT 0,
  IsShop int DEFAULT 0, IsInv int DEFAULT 0, CalculateCostType int DEFAULT 0, Deleted int DEFAULT 0);
CREATE TABLE StaffAccess (StaffRoleID int, ProductLevelID int);
CREATE TABLE StaffRoleAccessInventory (StaffRoleID int, ProductLevelID int);
CREATE TABLE Property (PropertyID int PRIMARY KEY, ImportDataToCopyTable int DEFAULT 0, EnableNotInRevenue int DEFAULT 0);
CREATE TABLE ProgramPropertyValue (ProgramTypeID int, PropertyID int, KeyID int, PropertyValue int);
CREATE TABLE ErrorLog (ErrorTime datetime, ErrorMessage text);

CREATE TABLE ProductGroup (ProductGroupID int PRIMARY KEY, ProductGroupCode varchar(50), ProductGroupName varchar(100),
  ProductLevelID int, Deleted int DEFAULT 0);
CREATE TABLE ProductDept (ProductDeptID int PRIMARY KEY, ProductGroupID int, ProductDeptCode varchar(50), ProductDeptName varchar(100),
  Deleted int DEFAULT 0);
CREATE TABLE Products (ProductID int PRIMARY KEY, ProductCode varchar(50), ProductName varchar(100), ProductName1 varchar(100),
  ProductDeptID int, ProductSet int DEFAULT 0, Deleted int DEFAULT 0);
CREATE TABLE ProductType (ProductTypeID int PRIMARY KEY, NotInRevenue int DEFAULT 0);
CREATE TABLE ProductCostGroup (ProductCostGroupID int PRIMARY KEY, CostGroupName varchar(100), StartDate datetime, EndDate datetime,
  InsertStaffID int, UpdateStaffID int, InsertDate datetime, UpdateDate datetime);
CREATE TABLE ProductCostGroupLinkShop (ProductCostGroupID int, ProductLevelID int);
-- Two layouts share this table: costs by ProductCode, and costs by ProductID in a ProductCostGroup.
CREATE TABLE ProductCostTable (ProductCostGroupID int, ProductID int, ProductCode varchar(50), ProductCost decimal(18,4));
CREATE TABLE PComponentGroup (PGroupID int, ProductID int, SaleMode int DEFAULT 1, SetGroupNo int DEFAULT 0, EndDate datetime);
CREATE TABLE ProductComponent (PGroupID int, ProductID int, SaleMode int DEFAULT 1, MaterialID int, MaterialAmount decimal(18,4),
  UnitSmallID int);

CREATE TABLE MaterialGroup (MaterialGroupID int PRIMARY KEY, MaterialGroupCode varchar(50), MaterialGroupName varchar(100),
  Deleted int DEFAULT 0);
CREATE TABLE MaterialDept (MaterialDeptID int PRIMARY KEY, MaterialGroupID int, MaterialDeptCode varchar(50), MaterialDeptName varchar(100),
  Deleted int DEFAULT 0);
CREATE TABLE Materials (MaterialID int PRIMARY KEY, MaterialCode varchar(50), MaterialName varchar(100), MaterialDeptID int,
  UnitSmallID int, Deleted int DEFAULT 0);
CREATE TABLE UnitLarge (UnitLargeID int PRIMARY KEY, UnitLargeName varchar(100));
CREATE TABLE UnitSmall (UnitSmallID int PRIMARY KEY, UnitSmallName varchar(100));
CREATE TABLE UnitRatio (UnitLargeID int, UnitSmallID int, UnitSmallRatio decimal(18,4));
CREATE TABLE MaterialCostGroup (MaterialCostGroupID int PRIMARY KEY, CostGroupName varchar(100) NOT NULL DEFAULT '', StartDate datetime, EndDate datetime,
  InsertStaffID int, UpdateStaffID int, InsertDate datetime, UpdateDate datetime);
CREATE TABLE MaterialCostGroupLinkInventory (MaterialCostGroupID int, InventoryID int);
CREATE TABLE MaterialCostTable (MaterialCostGroupID int, MaterialID int, SelectUnitLargeID int, MaterialPrice decimal(18,4),
  UnitSmallID int, UnitSmallRatio decimal(18,4));
CREATE TABLE MaterialTransferPriceGroup (MaterialCostGroupID int PRIMARY KEY, CostGroupName varchar(100), StartDate datetime,
  EndDate datetime, InsertStaffID int, UpdateStaffID int, InsertDate datetime, UpdateDate datetime);
CREATE TABLE MaterialTransferPriceTable (MaterialCostGroupID int, MaterialID int, SelectUnitLargeID int, MaterialPrice decimal(18,4),
  UnitSmallID int, UnitSmallRatio decimal(18,4));

CREATE TABLE Document (DocumentID int, ShopID int, DocumentTypeID int, DocumentStatus int, DocumentDate datetime, ProductLevelID int);
CREATE TABLE DocDetail (DocumentID int, ShopID int, ProductID int, ProductPricePerUnit decimal(18,4), ProductNetPrice decimal(18,4),
  UnitSmallAmount decimal(18,4));
CREATE TABLE DocumentType (DocumentTypeID int, ShopID int, ComputerID int, LangID int, DocumentTypeHeader varchar(20),
  MovementInStock int DEFAULT 0, CalculateStandardProfitLoss int DEFAULT 0);

CREATE TABLE OrderTransaction (TransactionID int, ComputerID int, CloseComputerID int, ShopID int, SaleDate datetime,
  TransactionStatusID int, ReceiptID int DEFAULT 0, ReceiptMonth int, ReceiptYear int, DocType int, NoCustomer int DEFAULT 0,
  ServiceCharge decimal(18,4) DEFAULT 0, ServiceChargeVAT decimal(18,4) DEFAULT 0, TransactionVAT decimal(18,4) DEFAULT 0,
  TransactionExcludeVAT decimal(18,4) DEFAULT 0, OtherAmountDiscount decimal(18,4) DEFAULT 0, VATPercent decimal(18,4) DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE OrderDetail (TransactionID int, ComputerID int, OrderDetailID int, ProductID int, ProductSetType int DEFAULT 0,
  SaleMode int DEFAULT 1, Amount decimal(18,4), OrderStatusID int DEFAULT 1, VATType int DEFAULT 0, HasServiceCharge int DEFAULT 0,
  OtherFoodName varchar(100), PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderDiscountDetail (TransactionID int, ComputerID int, OrderDetailID int, TotalRetailPrice decimal(18,4) DEFAULT 0,
  TotalPrice decimal(18,4) DEFAULT 0, SalePrice decimal(18,4) DEFAULT 0, MemberDiscount decimal(18,4) DEFAULT 0,
  StaffDiscount decimal(18,4) DEFAULT 0, CouponDiscount decimal(18,4) DEFAULT 0, VoucherDiscount decimal(18,4) DEFAULT 0,
  OtherPercentDiscount decimal(18,4) DEFAULT 0, EachProductOtherDiscount decimal(18,4) DEFAULT 0,
  PricePromotionDiscount decimal(18,4) DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID));
CREATE TABLE OrderProductLinkDetail (TransactionID int, ComputerID int, OrderDetailID int, OrderLinkID int, ProductID int);
CREATE TABLE OrderSpaProductSetLinkDetail (TransactionID int, ComputerID int, OrderDetailID int, OrderLinkID int, ProductID int);
CREATE TABLE PackageHistory (TransactionID int, ComputerID int, OrderDetailID int, CommissionPrice decimal(18,4),
  CommissionPriceVAT decimal(18,4));
CREATE TABLE PayType (TypeID int PRIMARY KEY, PayType varchar(50));
CREATE TABLE PayByCreditMoney (PayTypeID int, ShopID int, PayDate datetime, PayAmount decimal(18,4), PaymentVAT decimal(18,4),
  CreditMoneyStatusID int);

-- The report settings row that every report reads.
INSERT INTO Property (PropertyID, ImportDataToCopyTable, EnableNotInRevenue) VALUES (1, 0, 0);
