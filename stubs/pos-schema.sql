-- Stand-in for the POS database: the tables and columns that src/ reads, typed so that the
-- library's inserts succeed under MariaDB's default strict mode. The library creates its own
-- Summary_*, Report*, DummyTran* and Export_* tables.

CREATE TABLE OrderTransaction (
  TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL DEFAULT 0, SaleDate date NOT NULL,
  ReceiptID int NOT NULL DEFAULT 0, ReceiptMonth tinyint NOT NULL DEFAULT 0, ReceiptYear smallint NOT NULL DEFAULT 0,
  TransactionStatusID tinyint NOT NULL DEFAULT 0, DocType smallint NOT NULL DEFAULT 0, SaleMode tinyint NOT NULL DEFAULT 1,
  NoCustomer smallint NOT NULL DEFAULT 0, SessionID int NOT NULL DEFAULT 0, CloseComputerID int NOT NULL DEFAULT 0,
  TableID int NOT NULL DEFAULT 0, OpenTime datetime NULL, PaidTime datetime NULL, CloseTime datetime NULL, VoidTime datetime NULL,
  OpenStaffID int NOT NULL DEFAULT 0, PaidStaffID int NOT NULL DEFAULT 0, VoidStaffID int NOT NULL DEFAULT 0, VoidReason text NULL,
  VATPercent decimal(5,2) NOT NULL DEFAULT 0, TransactionVATable decimal(18,4) NOT NULL DEFAULT 0,
  TransactionVAT decimal(18,4) NOT NULL DEFAULT 0, TransactionExcludeVAT decimal(18,4) NOT NULL DEFAULT 0,
  TransactionExemptVAT decimal(18,4) NOT NULL DEFAULT 0, ServiceCharge decimal(18,4) NOT NULL DEFAULT 0,
  ServiceChargeVAT decimal(18,4) NOT NULL DEFAULT 0, ReceiptTotalAmount decimal(18,4) NOT NULL DEFAULT 0,
  ReceiptDiscount decimal(18,4) NOT NULL DEFAULT 0, ReceiptProductRetailPrice decimal(18,4) NOT NULL DEFAULT 0,
  ReceiptSalePrice decimal(18,4) NOT NULL DEFAULT 0, ReceiptPayPrice decimal(18,4) NOT NULL DEFAULT 0,
  OtherIncome decimal(18,4) NOT NULL DEFAULT 0, OtherIncomeVAT decimal(18,4) NOT NULL DEFAULT 0,
  OtherAmountDiscount decimal(18,4) NOT NULL DEFAULT 0, MemberDiscountID int NOT NULL DEFAULT 0,
  MemberPriceDiscountID int NOT NULL DEFAULT 0, StaffDiscountID int NOT NULL DEFAULT 0, CouponDiscountID int NOT NULL DEFAULT 0,
  CouponDiscountTypeID int NOT NULL DEFAULT 0, MemberPriceGroupID int NOT NULL DEFAULT 0, StaffPriceGroupID int NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)) ENGINE = InnoDB;

CREATE TABLE OrderDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, ProductID int NOT NULL DEFAULT 0,
  OtherFoodName varchar(50) NOT NULL DEFAULT '', Amount decimal(18,4) NOT NULL DEFAULT 0, Price decimal(18,4) NOT NULL DEFAULT 0,
  RetailPrice decimal(18,4) NOT NULL DEFAULT 0, OrderStatusID tinyint NOT NULL DEFAULT 1, ProductSetType smallint NOT NULL DEFAULT 0,
  VATType tinyint NOT NULL DEFAULT 1, SaleMode tinyint NOT NULL DEFAULT 1, PromotionPriceID int NOT NULL DEFAULT 0,
  PromotionNPriceID int NOT NULL DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)) ENGINE = InnoDB;

CREATE TABLE OrderDiscountDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, TotalPrice decimal(18,4) NOT NULL DEFAULT 0,
  TotalRetailPrice decimal(18,4) NOT NULL DEFAULT 0, SalePrice decimal(18,4) NOT NULL DEFAULT 0,
  MemberDiscount decimal(18,4) NOT NULL DEFAULT 0, StaffDiscount decimal(18,4) NOT NULL DEFAULT 0,
  CouponDiscount decimal(18,4) NOT NULL DEFAULT 0, VoucherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  OtherPercentDiscount decimal(18,4) NOT NULL DEFAULT 0, EachProductOtherDiscount decimal(18,4) NOT NULL DEFAULT 0,
  PricePromotionDiscount decimal(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID, OrderDetailID)) ENGINE = InnoDB;

CREATE TABLE OrderPromotionDiscountDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, PriceGroupID int NOT NULL DEFAULT 0,
  DiscountPrice decimal(18,4) NOT NULL DEFAULT 0, PriceAfterDiscount decimal(18,4) NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE OrderProductLinkDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, OrderLinkID int NOT NULL DEFAULT 0,
  ProductID int NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE OrderSpaProductSetLinkDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, OrderLinkID int NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE PayDetail (
  TransactionID int NOT NULL, ComputerID int NOT NULL, PayDetailID int NOT NULL, PayTypeID int NOT NULL DEFAULT 0,
  SmartcardType int NOT NULL DEFAULT 0, Amount decimal(18,4) NOT NULL DEFAULT 0, PaymentVAT decimal(18,4) NOT NULL DEFAULT 0,
  PrepaidDiscountPercent decimal(10,4) NOT NULL DEFAULT 0, IsFromEDC tinyint NOT NULL DEFAULT 0, PaidByName varchar(100) NULL,
  PRIMARY KEY (TransactionID, ComputerID, PayDetailID)) ENGINE = InnoDB;

CREATE TABLE PayType (
  TypeID int NOT NULL PRIMARY KEY, PayType varchar(100) NOT NULL DEFAULT '', DisplayName varchar(100) NOT NULL DEFAULT '',
  IsSale tinyint NOT NULL DEFAULT 1, IsVAT tinyint NOT NULL DEFAULT 1, IsOtherReceipt tinyint NOT NULL DEFAULT 0,
  IsPrepaid tinyint NOT NULL DEFAULT 0, PayTypeOrdering int NOT NULL DEFAULT 0, ConvertPayTypeTo int NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE PayByVoucher (TransactionID int NOT NULL, ComputerID int NOT NULL, PriceGroupID int NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE PromotionPriceGroup (PriceGroupID int NOT NULL PRIMARY KEY, PromotionPriceName varchar(100) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE ProductLevel (
  ProductLevelID int NOT NULL PRIMARY KEY, ProductLevelCode varchar(10) NOT NULL DEFAULT '', ProductLevelName varchar(50) NOT NULL DEFAULT '',
  ProductLevelOrder int NOT NULL DEFAULT 0, Deleted tinyint NOT NULL DEFAULT 0, IsShop tinyint NOT NULL DEFAULT 1) ENGINE = InnoDB;

CREATE TABLE Products (
  ProductID int NOT NULL PRIMARY KEY, ProductDeptID int NOT NULL DEFAULT 0, ProductCode varchar(20) NOT NULL DEFAULT '',
  ProductBarCode varchar(20) NOT NULL DEFAULT '', ProductName varchar(80) NOT NULL DEFAULT '', ProductName1 varchar(80) NOT NULL DEFAULT '',
  ProductDesp varchar(255) NOT NULL DEFAULT '', TakeAway int NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE ProductDept (
  ProductDeptID int NOT NULL PRIMARY KEY, ProductGroupID int NOT NULL DEFAULT 0, ProductDeptCode varchar(20) NOT NULL DEFAULT '',
  ProductDeptName varchar(100) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE ProductGroup (
  ProductGroupID int NOT NULL PRIMARY KEY, ProductGroupCode varchar(20) NOT NULL DEFAULT '', ProductGroupName varchar(100) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE DummyGroupOrdering (GroupOrdering int NOT NULL PRIMARY KEY, ProductGroupCode varchar(20) NOT NULL DEFAULT '') ENGINE = InnoDB;
CREATE TABLE DummyDeptOrdering (DeptOrdering int NOT NULL PRIMARY KEY, ProductDeptCode varchar(20) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE SaleMode (
  SaleModeID int NOT NULL PRIMARY KEY, SaleModeName varchar(100) NOT NULL DEFAULT '', PositionPrefix tinyint NOT NULL DEFAULT 0,
  PrefixText varchar(20) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE TableNo (TableID int NOT NULL PRIMARY KEY, TableName varchar(100) NOT NULL DEFAULT '', ZoneID int NOT NULL DEFAULT 0) ENGINE = InnoDB;
CREATE TABLE TableZone (ZoneID int NOT NULL PRIMARY KEY, ZoneName varchar(50) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE Session (
  SessionID int NOT NULL, ComputerID int NOT NULL, ProductLevelID int NOT NULL DEFAULT 0, SessionDate date NOT NULL,
  OpenSessionAmount decimal(18,4) NOT NULL DEFAULT 0, CloseSessionAmount decimal(18,4) NOT NULL DEFAULT 0,
  OpenSessionDateTime datetime NULL, CloseSessionDateTime datetime NULL, OpenStaffID int NOT NULL DEFAULT 0,
  CloseStaffID int NOT NULL DEFAULT 0, PRIMARY KEY (SessionID, ComputerID)) ENGINE = InnoDB;

CREATE TABLE SessionEndDayDetail (
  ProductLevelID int NOT NULL, SessionDate date NOT NULL, IsEndDay tinyint NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, SessionDate)) ENGINE = InnoDB;

CREATE TABLE ComputerName (
  ComputerID int NOT NULL PRIMARY KEY, ComputerName varchar(100) NOT NULL DEFAULT '', RegistrationNumber varchar(100) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE Staffs (StaffID int NOT NULL PRIMARY KEY, StaffFirstName varchar(100) NOT NULL DEFAULT '', StaffLastName varchar(100) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE CashOutOrderTransaction (
  ShopID int NOT NULL DEFAULT 0, CashOutDate date NOT NULL, SessionID int NOT NULL DEFAULT 0, ComputerID int NOT NULL DEFAULT 0,
  ReceiptID int NOT NULL DEFAULT 0, TransactionStatusID tinyint NOT NULL DEFAULT 0, CashMovement smallint NOT NULL DEFAULT 0,
  TotalCashOutPrice decimal(18,4) NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE DepositTransaction (
  TransactionID int NOT NULL, ComputerID int NOT NULL, SessionID int NOT NULL DEFAULT 0, CloseComputerID int NOT NULL DEFAULT 0,
  DepositStatusID tinyint NOT NULL DEFAULT 0, PRIMARY KEY (TransactionID, ComputerID)) ENGINE = InnoDB;

CREATE TABLE OrderProcessDetail (
  ProductLevelID int NOT NULL DEFAULT 0, OrderDate date NOT NULL, ProductID int NOT NULL DEFAULT 0, SubmitOrderDateTime datetime NULL,
  FinishDateTime datetime NULL, ProductAmount decimal(18,4) NOT NULL DEFAULT 0, ProcessStatus tinyint NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE KDS_OrderProcessDetail (
  ShopID int NOT NULL DEFAULT 0, OrderDate date NOT NULL, ProductID int NOT NULL DEFAULT 0, KDSStartTime datetime NULL,
  KDSFinishTime datetime NULL, ProductAmount decimal(18,4) NOT NULL DEFAULT 0, KDSStatus tinyint NOT NULL DEFAULT 0,
  KDSStep tinyint NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE ProgramPropertyValue (
  ProgramTypeID int NOT NULL, PropertyID int NOT NULL, KeyID int NOT NULL, PropertyValue varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)) ENGINE = InnoDB;

CREATE TABLE Property (PropertyID int NOT NULL PRIMARY KEY, PropertyName varchar(100) NOT NULL DEFAULT '', PropertyValue varchar(255) NOT NULL DEFAULT '') ENGINE = InnoDB;

CREATE TABLE CompanyProfile (CompanyID int NOT NULL PRIMARY KEY, CompanyVAT decimal(5,2) NOT NULL DEFAULT 0) ENGINE = InnoDB;

CREATE TABLE ErrorDetail (ErrorID int NOT NULL AUTO_INCREMENT PRIMARY KEY, ErrorText text NULL, ErrorDateTime datetime NULL) ENGINE = InnoDB;
