-- Test data; dates count back from today (@d0), so that the page's default range (the 1st of the month to today) holds the last counts
SET @d0 = CURDATE();
INSERT INTO inventorygroup VALUES (1, 'Main stores'), (2, 'Branches'), (3, 'Closed');
INSERT INTO inventory VALUES (1, 'HQ01', 'Head office', 1), (2, 'BR01', 'Branch one', 2), (3, 'BR02', 'Branch two', 2), (4, 'OLD01', 'Old store', 3);
INSERT INTO staffroleinventory VALUES (1, 1), (1, 2), (1, 3), (2, 2);
INSERT INTO staffs VALUES (1, 'Somchai', 'Jaidee');
INSERT INTO programproperty VALUES (1, '1');
INSERT INTO materialgroup VALUES (1, 'Food'), (2, 'Drink');
INSERT INTO materialdept VALUES (1, 'Meat', 1), (2, 'Vegetable', 1), (3, 'Soft drink', 2);
INSERT INTO materials VALUES (1, 'M001', 'Pork', 'kg', 1), (2, 'V001', 'Cabbage', 'kg', 2), (3, 'D001', 'Cola', 'can', 3), (4, 'M002', 'Beef', 'kg', 1);
INSERT INTO document VALUES
  (1, 30, 1, @d0 - INTERVAL 14 DAY), (2, 1, 1, @d0 - INTERVAL 14 DAY),
  (3, 1, 1, @d0 - INTERVAL 10 DAY), (4, 2, 1, @d0 - INTERVAL 10 DAY), (5, 3, 1, @d0 - INTERVAL 10 DAY), (6, 4, 1, @d0 - INTERVAL 10 DAY),
  (7, 3, 1, @d0 - INTERVAL 7 DAY), (8, 30, 1, @d0 - INTERVAL 7 DAY),
  (9, 1, 1, @d0 - INTERVAL 3 DAY), (10, 3, 1, @d0 - INTERVAL 3 DAY), (11, 30, 1, @d0),
  (12, 1, 2, @d0 - INTERVAL 20 DAY), (13, 30, 2, @d0 - INTERVAL 7 DAY), (14, 1, 2, @d0 - INTERVAL 4 DAY),
  (15, 3, 2, @d0 - INTERVAL 2 DAY), (16, 30, 2, @d0), (17, 1, 4, @d0 - INTERVAL 1 DAY), (18, 30, 4, @d0);
INSERT INTO docdetail VALUES
  (1, 1, 10), (2, 1, 100),
  (3, 1, 20), (4, 1, 1), (5, 1, 8), (6, 1, 2),
  (7, 1, 2), (8, 1, 18), (8, 2, 5),
  (9, 1, 5), (10, 1, 5), (11, 1, 16), (11, 2, 4),
  (12, 3, 20), (13, 1, 3), (14, 1, 7),
  (15, 3, 6), (16, 1, 9), (16, 3, 12), (17, 4, 5), (18, 4, 5);
