-- Sample data: four inventories, three roles, three materials with their units, opening stock,
-- an approved request document (type 17) and a template of the transfer type (3).
INSERT INTO property VALUES (1, 0, 0, 1, 0, '#,##0.00', '#,##0.00');

INSERT INTO inventory VALUES (1, 'คลังสินค้ากลาง Central warehouse'), (2, 'สาขาสยาม Siam branch'), (3, 'สาขาสีลม Silom branch'), (4, 'ครัวกลาง Central kitchen');
INSERT INTO inventoryroute VALUES (3, 1, 2), (3, 1, 3), (3, 1, 4), (3, 2, 1), (3, 2, 3), (3, 3, 1), (3, 4, 1), (3, 4, 2);

INSERT INTO staffrole VALUES (1, 'Manager', 1, 1, 1), (2, 'Clerk', 1, 0, 0), (3, 'Viewer', 0, 0, 0);
INSERT INTO staffroleinventory VALUES (1, 3, 1, 1), (1, 3, 2, 0), (1, 3, 3, 0), (1, 3, 4, 0), (2, 3, 2, 1), (2, 3, 3, 0), (3, 3, 1, 1);
INSERT INTO staff VALUES (1, 1, 'สมชาย', 'ใจดี'), (2, 2, 'Suda', 'Rakdee'), (3, 3, 'Anan', 'Meesuk');

INSERT INTO documenttype VALUES (3, 'โอนสินค้าผ่านคลัง', 'Transfer between inventories', 'TR', 0, 0, 0, 10),
                                (17, 'ขอสินค้าผ่านฝ่ายผลิต/คลัง', 'Request from production/warehouse', 'RQ', 0, 0, 0, 0);

INSERT INTO material VALUES (1, 'M001', 'น้ำตาลทราย Sugar', 1), (2, 'M002', 'แป้งสาลี Flour', 1), (3, 'M003', 'นมสด Fresh milk', 2);
INSERT INTO unit VALUES (1, 'กรัม g'), (2, 'กิโลกรัม kg'), (3, 'ถุง 25 kg bag'), (4, 'มิลลิลิตร ml'), (5, 'ลิตร litre'), (6, 'กล่อง 12 litre box');
INSERT INTO materialunit VALUES (1, 1, 1, 1, 0), (1, 2, 1, 1000, 1),
                                (2, 2, 1, 1, 0), (2, 3, 1, 25, 1),
                                (3, 4, 1, 1, 0), (3, 5, 1, 1000, 1), (3, 6, 1, 12000, 0);

INSERT INTO stockmovement (InventoryID, MaterialID, StockDate, Amount) VALUES
  (1, 1, '2020-01-01', 50000), (1, 2, '2020-01-01', 40), (1, 3, '2020-01-01', 24000),
  (2, 1, '2020-01-01', 5000), (2, 2, '2020-01-01', 5);

INSERT INTO document (DocumentID, ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, DocumentDate, ToInventoryID, DocumentNote, IsTemplate, InsertStaffID, ApproveStaffID)
  VALUES (1, 2, 17, 'RQ000001', 2, '2026-12-01', 1, 'Weekly request', 0, 2, 1),
         (2, 1, 3, 'TP000002', 2, '2026-12-01', 3, 'Silom weekly delivery', 1, 1, 1);
INSERT INTO docdetail (DocumentID, MaterialID, UnitID, Amount, UnitSmallAmount) VALUES
  (1, 1, 2, 2, 2000), (1, 2, 3, 1, 25),
  (2, 3, 5, 2, 2000), (2, 1, 2, 1, 1000);
