-- Tables of the transfer page, in their plainest form. Amounts of stock are kept in each material's smallest unit.
CREATE TABLE property (
  PropertyID INT PRIMARY KEY,
  AllowTranferWhenNoMaterialInStock TINYINT NOT NULL DEFAULT 0,
  PrintDefaultCystalOrPrintOtherCystal TINYINT NOT NULL DEFAULT 0,
  CanEditMultipleDocDetail TINYINT NOT NULL DEFAULT 0,
  AuthorizeWindowWhenApproveDocument TINYINT NOT NULL DEFAULT 0,
  MaterialQtyFormat VARCHAR(20) NOT NULL,
  CurrencyFormat VARCHAR(20) NOT NULL
);
CREATE TABLE inventory (
  InventoryID INT PRIMARY KEY,
  InventoryName VARCHAR(100) NOT NULL
);
-- Where a document of a type may send stock from an inventory.
CREATE TABLE inventoryroute (
  DocumentTypeID INT NOT NULL,
  FromInventoryID INT NOT NULL,
  ToInventoryID INT NOT NULL,
  PRIMARY KEY (DocumentTypeID, FromInventoryID, ToInventoryID)
);
CREATE TABLE staffrole (
  StaffRoleID INT PRIMARY KEY,
  RoleName VARCHAR(100) NOT NULL,
  CanCreateDocument TINYINT NOT NULL DEFAULT 0,
  CanApproveDocument TINYINT NOT NULL DEFAULT 0,
  CanCancelDocument TINYINT NOT NULL DEFAULT 0
);
-- The inventories a role may use for a document type.
CREATE TABLE staffroleinventory (
  StaffRoleID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  InventoryID INT NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID, DocumentTypeID, InventoryID)
);
CREATE TABLE staff (
  StaffID INT PRIMARY KEY,
  StaffRoleID INT NOT NULL,
  StaffFirstName VARCHAR(100) NOT NULL,
  StaffLastName VARCHAR(100) NOT NULL
);
CREATE TABLE documenttype (
  DocumentTypeID INT PRIMARY KEY,
  DocumentTypeName VARCHAR(100) NOT NULL,
  DocumentTypeNameEN VARCHAR(100) NOT NULL,
  DocumentPrefix VARCHAR(10) NOT NULL,
  NewDocumentOnlyFromTemplate TINYINT NOT NULL DEFAULT 0,
  CanEditDocDetailOnlyAmount TINYINT NOT NULL DEFAULT 0,
  IsUseCompareForm TINYINT NOT NULL DEFAULT 0,
  CanReceiveAmountUpToPercent DECIMAL(10,2) NOT NULL DEFAULT 0
);
CREATE TABLE material (
  MaterialID INT PRIMARY KEY,
  MaterialCode VARCHAR(30) NOT NULL UNIQUE,
  MaterialName VARCHAR(200) NOT NULL,
  DefaultAmount DECIMAL(18,4) NOT NULL DEFAULT 1
);
CREATE TABLE unit (
  UnitID INT PRIMARY KEY,
  UnitName VARCHAR(50) NOT NULL
);
-- An amount in the unit times UnitSmallRatio / UnitLargeRatio is the amount in the material's smallest unit.
CREATE TABLE materialunit (
  MaterialID INT NOT NULL,
  UnitID INT NOT NULL,
  UnitLargeRatio DECIMAL(18,4) NOT NULL,
  UnitSmallRatio DECIMAL(18,4) NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, UnitID)
);
-- ShopID is the inventory the document sends from. Status: 0 new, 1 open, 2 approved, 3/4 request partly/fully transferred, 99 cancelled.
CREATE TABLE document (
  DocumentID INT AUTO_INCREMENT PRIMARY KEY,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentNumber VARCHAR(30) NOT NULL,
  DocumentStatus INT NOT NULL,
  DocumentDate DATE NOT NULL,
  DueDate DATE NULL,
  ToInventoryID INT NOT NULL DEFAULT 0,
  DocumentNote VARCHAR(500) NOT NULL DEFAULT '',
  InvoiceRef VARCHAR(100) NOT NULL DEFAULT '',
  DocumentRefID INT NOT NULL DEFAULT 0,
  DocumentRefShopID INT NOT NULL DEFAULT 0,
  IsTemplate TINYINT NOT NULL DEFAULT 0,
  InsertStaffID INT NOT NULL DEFAULT 0,
  InsertDate DATETIME NULL,
  UpdateStaffID INT NOT NULL DEFAULT 0,
  UpdateDate DATETIME NULL,
  ApproveStaffID INT NOT NULL DEFAULT 0,
  ApproveDate DATETIME NULL,
  CancelStaffID INT NOT NULL DEFAULT 0,
  CancelDate DATETIME NULL
);
CREATE TABLE docdetail (
  DocDetailID INT AUTO_INCREMENT PRIMARY KEY,
  DocumentID INT NOT NULL,
  MaterialID INT NOT NULL,
  UnitID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  UnitSmallAmount DECIMAL(18,4) NOT NULL,
  ExtraText1 VARCHAR(500) NOT NULL DEFAULT '',
  KEY (DocumentID)
);
-- Opening stock (no DocumentID) and the movements of approved documents.
CREATE TABLE stockmovement (
  MovementID INT AUTO_INCREMENT PRIMARY KEY,
  InventoryID INT NOT NULL,
  MaterialID INT NOT NULL,
  StockDate DATE NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  DocumentID INT NULL,
  KEY (InventoryID, MaterialID, StockDate)
);
