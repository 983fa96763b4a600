-- Tables that the page's classes query
CREATE TABLE IF NOT EXISTS productlevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelName VARCHAR(200) NOT NULL
);
CREATE TABLE IF NOT EXISTS staffroleinventory (
  StaffRoleID INT NOT NULL,
  InventoryID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  PRIMARY KEY (StaffRoleID, InventoryID, DocumentTypeID)
);
CREATE TABLE IF NOT EXISTS inventoryview (
  InventoryID INT NOT NULL,
  ViewInventoryID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  PRIMARY KEY (InventoryID, ViewInventoryID, DocumentTypeID)
);
CREATE TABLE IF NOT EXISTS ipconnection (
  IPConnectionID INT NOT NULL PRIMARY KEY,
  IPConnection VARCHAR(100) NOT NULL,
  DatabaseName VARCHAR(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentNumber VARCHAR(50) NOT NULL,
  DocumentStatus INT NOT NULL,
  InventoryID INT NOT NULL,
  ToInventoryID INT NOT NULL,
  DocumentDate DATETIME NOT NULL,
  DueDate DATETIME NULL,
  DocumentNote VARCHAR(500) NOT NULL DEFAULT '',
  RefDocumentID INT NULL,
  RefDocumentShopID INT NULL,
  BatchID INT NULL,
  BatchShopID INT NULL,
  PRIMARY KEY (DocumentID, ShopID)
);
CREATE TABLE IF NOT EXISTS documentbatch (
  BatchID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  InventoryID INT NOT NULL,
  BatchNumber VARCHAR(50) NOT NULL,
  BatchStatus INT NOT NULL,
  BatchDate DATETIME NOT NULL,
  DueDate DATETIME NULL,
  BatchNote VARCHAR(500) NOT NULL DEFAULT '',
  PRIMARY KEY (BatchID, ShopID)
);
