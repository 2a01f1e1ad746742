-- Tables that the page and its classes read and write
CREATE TABLE inventorygroup (InventoryGroupID INT PRIMARY KEY, InventoryGroupName VARCHAR(100) NOT NULL);
CREATE TABLE inventory (InventoryID INT PRIMARY KEY, InventoryCode VARCHAR(20) NOT NULL, InventoryName VARCHAR(100) NOT NULL, InventoryGroupID INT NOT NULL);
CREATE TABLE staffroleinventory (StaffRoleID INT NOT NULL, InventoryID INT NOT NULL, PRIMARY KEY (StaffRoleID, InventoryID));
CREATE TABLE staffs (StaffID INT PRIMARY KEY, StaffFirstName VARCHAR(50) NOT NULL, StaffLastName VARCHAR(50) NOT NULL);
CREATE TABLE programproperty (PropertyID INT PRIMARY KEY, PropertyValue VARCHAR(100) NOT NULL);
CREATE TABLE errorlog (ErrorID INT AUTO_INCREMENT PRIMARY KEY, ErrorDate DATETIME NOT NULL, ErrorDetail TEXT NOT NULL);
CREATE TABLE materialgroup (MaterialGroupID INT PRIMARY KEY, MaterialGroupName VARCHAR(100) NOT NULL);
CREATE TABLE materialdept (MaterialDeptID INT PRIMARY KEY, MaterialDeptName VARCHAR(100) NOT NULL, MaterialGroupID INT NOT NULL);
CREATE TABLE materials (MaterialID INT PRIMARY KEY, MaterialCode VARCHAR(20) NOT NULL, MaterialName VARCHAR(100) NOT NULL,
  UnitName VARCHAR(20) NOT NULL, MaterialDeptID INT NOT NULL);
-- MovementInStock: +1 adds to stock, -1 takes from it, 0 is no stock card column (the stock count)
CREATE TABLE documenttype (DocumentTypeID INT PRIMARY KEY, DocumentTypeName VARCHAR(100) NOT NULL, DocumentTypeHeader VARCHAR(100) NOT NULL,
  MovementInStock INT NOT NULL, IsSale TINYINT(1) NOT NULL DEFAULT 0, IsWaste TINYINT(1) NOT NULL DEFAULT 0);
CREATE TABLE document (DocumentID INT PRIMARY KEY, DocumentTypeID INT NOT NULL, InventoryID INT NOT NULL, DocumentDate DATE NOT NULL);
CREATE TABLE docdetail (DocumentID INT NOT NULL, MaterialID INT NOT NULL, Amount DECIMAL(18,4) NOT NULL);

INSERT INTO documenttype VALUES
  (1, 'รับสินค้า', 'Receive', 1, 0, 0),
  (2, 'เบิกสินค้า', 'Issue', -1, 0, 0),
  (3, 'ขาย', 'Sale', -1, 1, 0),
  (4, 'ของเสีย', 'Waste', -1, 0, 1),
  (30, 'ตรวจนับสต็อก', 'Stock count', 0, 0, 0);
