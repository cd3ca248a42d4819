-- Stand-in schema: the tables of Printing.mdb and mb23.mdb as SQLite, with only the columns MandiSynch reads.
-- Dates are stored as 'yyyy-MM-dd'.
CREATE TABLE Printing3 (M3 TEXT, T21 TEXT, T22 TEXT, N2 INTEGER);
CREATE TABLE AccountsGroup (AccountsGroupID INTEGER PRIMARY KEY, AccountsGroupName TEXT, UnderGroupID INTEGER);
CREATE TABLE Account (AccountID INTEGER PRIMARY KEY, AccountName TEXT, Address TEXT, Address2 TEXT, City TEXT,
  OT1 TEXT, phone TEXT, OT4 TEXT, OT5 TEXT, AccountsGroupID INTEGER, AccountsGroupName TEXT,
  OpBal REAL, DC TEXT, OpBal1 REAL, Amount1 REAL);
CREATE TABLE Ledger (VoucherID INTEGER, vid INTEGER, AccountID INTEGER, EntryDate DATETIME, TranType TEXT,
  Amount REAL, Amount1 REAL, DC TEXT, ShortNarration TEXT);
CREATE TABLE [Transaction] (EntryDate DATETIME, TransactionType TEXT, AccountID INTEGER, AccountName TEXT,
  Nug REAL, Weight REAL, BasicAmount REAL, Commission REAL, Market REAL, RDF REAL, CSC REAL, Labour REAL,
  ON2 REAL, ON10 REAL, Subtotal REAL, CrateAmount REAL);
CREATE TABLE Crate (CrateID INTEGER PRIMARY KEY, EntryDate DATETIME, VchNo TEXT, TransactionType TEXT,
  AccountID INTEGER, AccountName TEXT, CrateTypeID INTEGER, CrateTypeName TEXT, Qty REAL, Qty1 REAL, OM1 TEXT);
CREATE TABLE Voucher (EntryDate DATETIME, TransactionType TEXT, SellerID INTEGER);
CREATE TABLE CrateType (CrateTypeID INTEGER PRIMARY KEY, CrateTypeName TEXT);
CREATE TABLE Items (ItemID INTEGER PRIMARY KEY, ItemName TEXT);
CREATE TABLE LotStock (StockHolderName TEXT, StoreName TEXT, ItemName TEXT, LotNo TEXT, EntryDate DATETIME,
  PurchaseBillNo TEXT, NugBalance REAL);
