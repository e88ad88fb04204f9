-- Sample data: HQ and two branches, staff of two roles, materials, document types and a template

INSERT INTO programproperty (PropertyName, PropertyValue) VALUES
  ('MaterialQtyFormat', '#,##0.00'),
  ('PrintDefaultCystalOrPrintOtherCystal', '1'),
  ('CanEditMultipleDocDetail', '1'),
  ('AuthorizeWindowWhenApproveDocument', '0');

INSERT INTO inventory (InventoryID, InventoryName) VALUES
  (1, 'HQ'), (2, 'Branch Siam'), (3, 'Branch Silom');

INSERT INTO staffrole (StaffRoleID, StaffRoleName, CanPODocument, CanCancelDocument) VALUES
  (1, 'Manager', 1, 1), (2, 'Branch staff', 1, 0);

INSERT INTO staffroleinventory (StaffRoleID, InventoryID, IsDefault) VALUES
  (1, 1, 1), (1, 2, 0), (1, 3, 0), (2, 2, 1), (2, 3, 0);

INSERT INTO staffs (StaffID, StaffRoleID, StaffFirstName, StaffLastName) VALUES
  (1, 1, 'Somchai', 'Dee'), (2, 2, 'Suda', 'Jaidee');

INSERT INTO ipconnection (ConnectionID, IPConnection, DatabaseName) VALUES
  (1, '127.0.0.1', 'inventory');

INSERT INTO documenttype (DocumentTypeID, DocumentTypeName, DocumentTypeHeader, NewDocumentOnlyFromTemplate, CanEditDocDetailOnlyAmount, RequestOnlineMode) VALUES
  (17, 'Request Document', 'RQ', 0, 0, 1),
  (25, 'Transfer Document', 'TR', 0, 0, 1);

INSERT INTO documenttypeinventory (DocumentTypeID, FromInventoryID, ToInventoryID) VALUES
  (17, 1, 2), (17, 1, 3), (17, 2, 1), (17, 3, 1);

INSERT INTO unitlarge (UnitLargeID, UnitLargeName) VALUES
  (1, 'Kg'), (2, 'Bag'), (3, 'Piece'), (4, 'Box');

INSERT INTO materials (MaterialID, MaterialCode, MaterialName, AddAmount) VALUES
  (1, 'M001', 'Flour', 1), (2, 'M002', 'Sugar', 1), (3, 'M003', 'Egg', 12);

INSERT INTO materialunit (MaterialID, UnitLargeID, IsDefault, DefaultPrice) VALUES
  (1, 1, 1, 30), (1, 2, 0, 700), (2, 1, 1, 25), (2, 2, 0, 600), (3, 3, 1, 4), (3, 4, 0, 120);

INSERT INTO documenttemplate (TemplateID, ShopID, DocumentTypeID, TemplateName) VALUES
  (1, 1, 17, 'Weekly bakery request');

INSERT INTO documenttemplatedetail (TemplateID, ShopID, MaterialID, Amount, UnitID) VALUES
  (1, 1, 1, 10, 1), (1, 1, 3, 30, 3);
