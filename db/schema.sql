-- The tables of the Prefinish Document page and its libraries. Re-running it starts them afresh.
DROP TABLE IF EXISTS property, productlevel, staffrole, staffs, documenttype, documenttypeinventory, document,
  docdetail, materials, materialunit, prefinishrecipe, prefinishstandardpar, materialstock, documentstockmove;

-- One row. AllowTranferWhenNoMaterialInStock: 2 approves a document whose raw materials are short.
-- HasPrefinishFeature: 2 shows the transfer-to inventory. The decimals format the amounts.
CREATE TABLE property (
  AllowTranferWhenNoMaterialInStock INT NOT NULL DEFAULT 1,
  HasPrefinishFeature INT NOT NULL DEFAULT 2,
  QtyDecimal INT NOT NULL DEFAULT 2,
  MaterialQtyDecimal INT NOT NULL DEFAULT 2
);
INSERT INTO property VALUES (1, 2, 2, 2);

-- Inventories; inventory 1 is the head office.
CREATE TABLE productlevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelName VARCHAR(100) NOT NULL
);

-- A role's permissions on documents (1 = allowed).
CREATE TABLE staffrole (
  StaffRoleID INT NOT NULL PRIMARY KEY,
  StaffRoleName VARCHAR(100) NOT NULL,
  CanPODocument TINYINT NOT NULL DEFAULT 0,
  CanApproveDocument TINYINT NOT NULL DEFAULT 0,
  CanCancelDocument TINYINT NOT NULL DEFAULT 0,
  CanEditMultipleDocDetail TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE staffs (
  StaffID INT NOT NULL PRIMARY KEY,
  StaffRoleID INT NOT NULL,
  StaffFirstName VARCHAR(100) NOT NULL,
  StaffLastName VARCHAR(100) NOT NULL
);

CREATE TABLE documenttype (
  DocumentTypeID INT NOT NULL PRIMARY KEY,
  DocumentTypeName VARCHAR(100) NOT NULL,
  NewDocumentOnlyFromTemplate TINYINT NOT NULL DEFAULT 0,
  HasOrderAmountDocumentForPrefinish TINYINT NOT NULL DEFAULT 0
);
INSERT INTO documenttype VALUES (12, 'Prefinish Document', 0, 0);

-- The inventories that a role may pick for a document type; none set, every inventory is offered.
CREATE TABLE documenttypeinventory (
  DocumentTypeID INT NOT NULL,
  StaffRoleID INT NOT NULL,
  InventoryID INT NOT NULL,
  PRIMARY KEY (DocumentTypeID, StaffRoleID, InventoryID)
);

-- DocumentStatus: 0 working, 1 saved, 2 approved, 99 cancelled. DocumentNumber runs per type and shop
-- from the first save. A template (IsTemplate 1) gives its lines to new documents of its type.
CREATE TABLE document (
  DocumentID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  IsTemplate TINYINT NOT NULL DEFAULT 0,
  DocumentNumber INT NOT NULL DEFAULT 0,
  DocumentStatus INT NOT NULL DEFAULT 0,
  DocumentDate DATE NOT NULL,
  DueDate DATE NULL,
  InventoryID INT NOT NULL,
  ToInventoryID INT NOT NULL DEFAULT 0,
  DocumentRefNumber VARCHAR(50) NOT NULL DEFAULT '',
  DocumentNote VARCHAR(255) NOT NULL DEFAULT '',
  InsertStaffID INT NOT NULL DEFAULT 0,
  UpdateStaffID INT NOT NULL DEFAULT 0,
  ApproveStaffID INT NOT NULL DEFAULT 0,
  ApproveDate DATETIME NULL,
  CancelStaffID INT NOT NULL DEFAULT 0
);

-- A document's lines: Amount (and the order amount) in the unit UnitLargeID of the material.
CREATE TABLE docdetail (
  DocDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  OrderAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  UnitLargeID INT NOT NULL
);

CREATE TABLE materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL UNIQUE,
  MaterialName VARCHAR(100) NOT NULL,
  IsPrefinish TINYINT NOT NULL DEFAULT 0
);

-- A material's units: UnitLargeRatio of this unit hold UnitSmallRatio small units.
CREATE TABLE materialunit (
  MaterialID INT NOT NULL,
  UnitLargeID INT NOT NULL,
  UnitLargeName VARCHAR(50) NOT NULL,
  UnitLargeRatio DECIMAL(18,4) NOT NULL DEFAULT 1,
  UnitSmallRatio DECIMAL(18,4) NOT NULL DEFAULT 1,
  DefaultPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  IsDefault TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (MaterialID, UnitLargeID)
);

-- The small units of a raw material that one small unit of a prefinish material takes.
CREATE TABLE prefinishrecipe (
  PrefinishMaterialID INT NOT NULL,
  MaterialID INT NOT NULL,
  SmallAmount DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (PrefinishMaterialID, MaterialID)
);

CREATE TABLE prefinishstandardpar (
  InventoryID INT NOT NULL,
  MaterialID INT NOT NULL,
  PARSmallAmount DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (InventoryID, MaterialID)
);

-- Stock in small units, and the moves an approved document made (undone when it is cancelled).
CREATE TABLE materialstock (
  InventoryID INT NOT NULL,
  MaterialID INT NOT NULL,
  SmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (InventoryID, MaterialID)
);

CREATE TABLE documentstockmove (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  InventoryID INT NOT NULL,
  MaterialID INT NOT NULL,
  SmallAmount DECIMAL(18,4) NOT NULL
);
