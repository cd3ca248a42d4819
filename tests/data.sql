-- Company rows for the tests: only what their assertions need.
INSERT INTO AccountsGroup VALUES (16, 'Sundry Debtors', 0), (17, 'Sundry Creditors', 0), (30, 'Retail', 16), (40, 'Expenses', 0);
INSERT INTO Account (AccountID, AccountName, City, AccountsGroupID, AccountsGroupName, OpBal, DC, OpBal1, Amount1) VALUES
  (1, 'Ram''s', 'Azadpur', 30, 'Retail', 100, 'D', 100, 0),
  (2, 'Shyam', NULL, 17, 'Sundry Creditors', 50, 'C', -50, 0),
  (3, 'Zero', NULL, 16, 'Sundry Debtors', 0, 'D', 0, 0),
  (4, 'Rent', NULL, 40, 'Expenses', 10, 'D', 10, 0);
INSERT INTO Ledger VALUES
  (11, 1, 1, '2026-12-01', 'Sale', 60, 60, 'D', 'n1'),
  (12, 2, 1, '2026-12-01', 'Sale', 40, 40, 'D', NULL),
  (15, 5, 1, '2026-12-01', 'Receipt', 10, -10, 'C', 'r'),
  (13, 3, 1, '2026-12-02', 'Receipt', 140, -140, 'C', 'cash'),
  (14, 4, 4, '2026-12-02', 'Rent', 10, 10, 'D', 'rent');
INSERT INTO [Transaction] (EntryDate, TransactionType, AccountID, AccountName, Nug, Commission, Market, RDF, CSC, Labour, ON2, Subtotal) VALUES
  ('2026-12-01', 'Sale', 1, 'Ram''s', 9, 9, 9, 9, 9, 9, 9, 99),
  ('2026-12-03', 'DailySale', 1, 'Ram''s', 4, 10, 2, 1, 1, 6, 50, 120),
  ('2026-12-05', 'Purchase', 1, 'Ram''s', 7, 7, 7, 7, 7, 7, 7, 77);
INSERT INTO Crate (CrateID, EntryDate, VchNo, TransactionType, AccountID, AccountName, CrateTypeID, CrateTypeName, Qty, Qty1) VALUES
  (1, '2026-12-01', 'C1', 'Crates Issue', 1, 'Ram''s', 1, 'Peti', 10, 10),
  (2, '2026-12-02', 'C2', 'Crates Receive', 1, 'Ram''s', 1, 'Peti', 4, -4),
  (3, '2026-12-02', 'C3', 'Crates Receive', 2, 'Shyam', 1, 'Peti', 3, -3);
INSERT INTO Voucher VALUES ('2026-12-02', 'Quick Receipt', 1), ('2026-12-04', 'Receipt', 1);
INSERT INTO CrateType VALUES (1, 'Peti''s');
INSERT INTO Items VALUES (1, 'Kinnow''s "A\B"');
INSERT INTO LotStock VALUES ('Shyam', 'Main', 'Onion', 'L1', '2026-12-02', 'PB1', 10), ('Shyam', 'Main', 'Onion', 'L1', '2026-12-02', 'PB1', -2),
  ('Shyam', 'Main', 'Apple', 'L2', '2026-12-02', 'PB2', 0.004);
