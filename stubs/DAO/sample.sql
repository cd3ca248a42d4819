-- Sample rows for the company database of the start command (stubs/start).
INSERT INTO AccountsGroup VALUES (16, 'Sundry Debtors', 0), (17, 'Sundry Creditors', 0), (30, 'Retail Buyers', 16);
INSERT INTO Account VALUES
  (1, 'Ram''s Fruits', 'Shop 4, Mandi', NULL, 'Azadpur', 'Block A', '011-2767', '98100 00001', 'R1', 30, 'Retail Buyers', 1500, 'D', 1500, 0),
  (2, 'Shyam Traders', 'Gate 2', 'Row 7', 'Nashik', NULL, NULL, '98100 00002', NULL, 17, 'Sundry Creditors', 800, 'C', -800, 0),
  (3, 'Gopal Sabzi', NULL, NULL, 'Azadpur', NULL, NULL, NULL, NULL, 16, 'Sundry Debtors', 0, 'D', 0, 0);
INSERT INTO Ledger VALUES
  (101, 1, 1, '2026-12-13', 'Sale', 1200, 1200, 'D', 'Apples 20 nug'),
  (102, 2, 1, '2026-12-13', 'Sale', 300, 300, 'D', NULL),
  (103, 3, 1, '2026-12-14', 'Receipt', 1000, -1000, 'C', 'Cash "part"'),
  (104, 4, 2, '2026-12-14', 'Purchase', 2500, -2500, 'C', 'Onion lot 7');
INSERT INTO [Transaction] VALUES
  ('2026-12-13', 'Sale', 1, 'Ram''s Fruits', 20, 400, 1200, 60, 12, 3, 2, 10, 0, 0, 1287, 0),
  ('2026-12-14', 'DailySale', 1, 'Ram''s Fruits', 10, 200, 600, 30, 6, 1, 1, 5, 0, 0, 643, 40),
  ('2026-12-14', 'Quick Sale', 3, 'Gopal Sabzi', 5, 100, 250, 12, 2, 1, 0, 3, 0, 0, 268, 0);
INSERT INTO Crate VALUES
  (1, '2026-12-13', 'C-1', 'Crates Issue', 1, 'Ram''s Fruits', 1, 'Plastic 20kg', 10, 10, 'issued at gate'),
  (2, '2026-12-14', 'C-2', 'Crates Receive', 1, 'Ram''s Fruits', 1, 'Plastic 20kg', 4, -4, NULL);
INSERT INTO Voucher VALUES ('2026-12-14', 'Quick Receipt', 1);
INSERT INTO CrateType VALUES (1, 'Plastic 20kg'), (2, 'Wooden ''Peti''');
INSERT INTO Items VALUES (1, 'Apple'), (2, 'Onion');
INSERT INTO LotStock VALUES
  ('Shyam Traders', 'Main', 'Onion', 'L7', '2026-12-14', 'PB-7', 120),
  ('Shyam Traders', 'Main', 'Onion', 'L7', '2026-12-14', 'PB-7', -20),
  ('Shyam Traders', 'Main', 'Apple', 'L3', '2026-12-10', 'PB-3', 0.004);
