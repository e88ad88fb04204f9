-- The tables the request document page reads and writes (MariaDB)

CREATE TABLE programproperty (
  PropertyName VARCHAR(100) NOT NULL PRIMARY KEY,
  PropertyValue VARCHAR(255) NOT NULL
);

CREATE TABLE inventory (
  InventoryID INT NOT NULL PRIMARY KEY,
  InventoryName VARCHAR(100) NOT NULL
);

CREATE TABLE staffrole (
  StaffRoleID INT NOT NULL PRIMARY KEY,
  StaffRoleName VARCHAR(100) NOT NULL,
  CanPODocument TINYINT NOT NULL DEFAULT 0,
  CanCancelDocument TINYINT NOT NULL DEFAULT 0
);

-- the inventories a staff role works in
CREATE TABLE staffroleinventory (
  StaffRoleID INT NOT NULL,
  InventoryID INT NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (StaffRoleID, InventoryID)
);

CREATE TABLE staffs (
  StaffID INT NOT NULL PRIMARY KEY,
  StaffRoleID INT NOT NULL,
  StaffFirstName VARCHAR(100) NOT NULL,
  StaffLastName VARCHAR(100) NOT NULL
);

-- the HQ address that a branch reaches
CREATE TABLE ipconnection (
  ConnectionID INT NOT NULL PRIMARY KEY,
  IPConnection VARCHAR(100) NOT NULL,
  DatabaseName VARCHAR(100) NOT NULL
);

CREATE TABLE documenttype (
  DocumentTypeID INT NOT NULL PRIMARY KEY,
  DocumentTypeName VARCHAR(100) NOT NULL,
  DocumentTypeHeader VARCHAR(10) NOT NULL,
  NewDocumentOnlyFromTemplate TINYINT NOT NULL DEFAULT 0,
  CanEditDocDetailOnlyAmount TINYINT NOT NULL DEFAULT 0,
  RequestOnlineMode TINYINT NOT NULL DEFAULT 0
);

-- the inventories a document type may be raised from, and where it goes
CREATE TABLE documenttypeinventory (
  DocumentTypeID INT NOT NULL,
  FromInventoryID INT NOT NULL,
  ToInventoryID INT NOT NULL,
  PRIMARY KEY (DocumentTypeID, FromInventoryID, ToInventoryID)
);

CREATE TABLE unitlarge (
  UnitLargeID INT NOT NULL PRIMARY KEY,
  UnitLargeName VARCHAR(50) NOT NULL
);

CREATE TABLE materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL UNIQUE,
  MaterialName VARCHAR(200) NOT NULL,
  AddAmount DECIMAL(18,4) NOT NULL DEFAULT 1
);

CREATE TABLE materialunit (
  MaterialID INT NOT NULL,
  UnitLargeID INT NOT NULL,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  DefaultPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, UnitLargeID)
);

CREATE TABLE document (
  DocumentID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentNumber VARCHAR(30) NOT NULL,
  DocumentStatus INT NOT NULL DEFAULT 0,
  DocumentDate DATE NOT NULL,
  DueDate DATE NULL,
  DocumentToInventoryID INT NOT NULL DEFAULT 0,
  DocumentNote VARCHAR(255) NOT NULL DEFAULT '',
  InvoiceRef VARCHAR(50) NOT NULL DEFAULT '',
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
  DocDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  UnitID INT NOT NULL
);

CREATE TABLE documenttemplate (
  TemplateID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  TemplateName VARCHAR(100) NOT NULL,
  PRIMARY KEY (TemplateID, ShopID)
);

CREATE TABLE documenttemplatedetail (
  TemplateID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  UnitID INT NOT NULL
);
