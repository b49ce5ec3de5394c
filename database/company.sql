-- One company's books (the database named by the company code). Schema only, no rows.
-- Voucher-type ids (VchTypeID; the report views pass them on as vchtypeid and parentvchtypeid):
--   1 sales, 2 salesreturn, 3 deliverynote, 4 salesorder, 5 purchase, 6 purchasereturn,
--   7 receiptnote, 8 purchaseorder, 9 quotation, 10 repacking;
--   report lists ledger 11, stock 12, analysis 13 (not voucher types, only kept distinct).
-- 1, 2, 4, 9 are kept in tblSales; 5, 6, 8 in tblPurchase; 3, 7, 10 in TBLstockjournal.
-- VwMSStock counts tblsalesItem lines of types 1 (out) and 2 (in), tblPurchaseItem lines of
-- types 5 (in) and 6 (out), and every stock journal line (QtyIn - QtyOut).
-- tblMobileSyncStatus: one row per recorded voucher or changed item (TableName tblSales,
-- tblPurchase, TBLstockjournal or tblItemMaster; refid = InvId, vchID or ItemID), and one
-- row per product with TableName = the product name and status 'Started' (any other status
-- stops the upload). An upload appends ',<logindetails id>,' to logindetailsid_sync_done.

CREATE TABLE tblCompanyMaster (
  kgst nvarchar(20),
  CompanyName nvarchar(100),
  Address nvarchar(200),
  City nvarchar(50),
  PostalCode nvarchar(10),
  StateOrProvince nvarchar(50),
  PhoneNumber nvarchar(20),
  Email_Id nvarchar(100)
)
GO
CREATE TABLE tblLedger (
  Lid int PRIMARY KEY,
  LName nvarchar(100),
  AccountGroupID int,
  CurrentBalance decimal(18,2),
  address nvarchar(200),
  Area nvarchar(50),
  Pincode nvarchar(10),
  stateid nvarchar(10),
  MobileNo nvarchar(20),
  emailaddress nvarchar(100),
  email nvarchar(100)
)
GO
CREATE TABLE tblhsncode (
  hsnid int PRIMARY KEY,
  hsncode nvarchar(20)
)
GO
CREATE TABLE tblItemMaster (
  ItemID int PRIMARY KEY,
  ItemCode nvarchar(30),
  ItemName nvarchar(100),
  Unit nvarchar(20),
  HSNID int,
  ProductType nvarchar(20),
  CID int,
  Category nvarchar(50),
  MNFID int,
  Manufacturer nvarchar(50),
  ROL float,
  PRate decimal(18,2)
)
GO
CREATE TABLE tblSales (
  InvId int PRIMARY KEY,
  InvNo nvarchar(30),
  InvDate datetime,
  VchTypeID int,
  VchType nvarchar(50),
  BillType nvarchar(30),
  LedgerId int,
  Party nvarchar(100),
  PartyAddress nvarchar(200),
  PartyGSTIN nvarchar(20),
  StateId nvarchar(10),
  GrossAmt decimal(18,2),
  ItemDiscountTotal decimal(18,2),
  Discount decimal(18,2),
  NetAmount decimal(18,2),
  CGSTTotal decimal(18,2),
  SGSTTotal decimal(18,2),
  IGSTTotal decimal(18,2),
  CessOnTax decimal(18,2),
  Cess decimal(18,2),
  Floodcesstot decimal(18,2),
  OtherExpense decimal(18,2),
  RoundOff decimal(18,2),
  BillAmt decimal(18,2),
  MOP nvarchar(20),
  CCID int,
  CCName nvarchar(50),
  SalesManID int,
  SalesMan nvarchar(50),
  BankName nvarchar(50),
  CouponsNotes nvarchar(100),
  CardPaid decimal(18,2),
  CashPaid decimal(18,2),
  CreditAmount decimal(18,2),
  WalletsAmount decimal(18,2),
  CouponsAmount decimal(18,2),
  ChequeAmount decimal(18,2),
  BankTransferAmount decimal(18,2),
  IRN nvarchar(100),
  ACKNO nvarchar(50),
  ACKDATE nvarchar(50)
)
GO
CREATE TABLE tblsalesItem (
  InvID int,
  SlNo int,
  ItemID int,
  Qty float,
  Rate decimal(18,2),
  ItemDiscount decimal(18,2),
  Discount decimal(18,2),
  IrateDiscount decimal(18,2),
  RateInclusive int,
  Amount decimal(18,2),
  ITaxableAmount decimal(18,2),
  TaxPer decimal(18,2),
  SGSTTaxPer decimal(18,2),
  CGSTTaxPer decimal(18,2),
  IGSTTaxPer decimal(18,2),
  SGSTTaxAmt decimal(18,2),
  CGSTTaxAmt decimal(18,2),
  IGSTTaxAmt decimal(18,2),
  IcessPer decimal(18,2),
  ICessOnTax decimal(18,2),
  ICompCessQty decimal(18,2),
  IFloodCessPer decimal(18,2),
  IFloodCessAmt decimal(18,2),
  InetAmount decimal(18,2),
  InetAmt decimal(18,2)
)
GO
CREATE TABLE tblPurchase (
  InvId int PRIMARY KEY,
  InvNo nvarchar(30),
  InvDate datetime,
  VchTypeID int,
  VchType nvarchar(50),
  MOP nvarchar(20),
  CCID int,
  CCName nvarchar(50),
  Discount decimal(18,2),
  BillAmt decimal(18,2),
  BankName nvarchar(50),
  CardPaid decimal(18,2),
  CashPaid decimal(18,2),
  CreditAmount decimal(18,2),
  WalletsAmount decimal(18,2),
  CouponsAmount decimal(18,2),
  ChequeAmount decimal(18,2),
  BankTransferAmount decimal(18,2)
)
GO
CREATE TABLE tblPurchaseItem (
  InvID int,
  ItemID int,
  Qty float
)
GO
CREATE TABLE TBLstockjournal (
  vchID int PRIMARY KEY,
  VchNo nvarchar(30),
  VchDate datetime,
  VchTypeID int,
  VchType nvarchar(50),
  CCID int,
  CCName nvarchar(50),
  LedgerId int,
  Party nvarchar(100),
  PartyGSTIN nvarchar(20),
  stateid nvarchar(10),
  GrossAmount decimal(18,2),
  ItemDiscountTotal decimal(18,2),
  IGSTTotal decimal(18,2),
  CGSTTotal decimal(18,2),
  Cessontax decimal(18,2),
  Floodcesstot decimal(18,2),
  otherexpense decimal(18,2),
  roundoff decimal(18,2),
  Billamt decimal(18,2)
)
GO
CREATE TABLE tblStockJournalDetail (
  vchid int,
  Slno int,
  ItemID int,
  QtyIn float,
  QtyOut float,
  SRate decimal(18,2),
  PRate decimal(18,2),
  RateInclusive int,
  DisAmount decimal(18,2),
  Amount decimal(18,2),
  ITaxableAmount decimal(18,2),
  TaxPer decimal(18,2),
  SGSTTaxAmt decimal(18,2),
  CGSTTaxAmt decimal(18,2),
  IGSTTaxAmt decimal(18,2),
  IcessPer decimal(18,2),
  ICessOnTax decimal(18,2),
  InetAmount decimal(18,2)
)
GO
CREATE TABLE tblEwayBill (
  ewayBillID int PRIMARY KEY,
  EwayBillNo nvarchar(20),
  InvID int,
  VchtypeID int,
  supplyType nvarchar(10),
  subSupplyType nvarchar(10),
  subSypplyDesc nvarchar(100),
  docType nvarchar(10),
  docNo nvarchar(30),
  docDate datetime,
  fromGstin nvarchar(20),
  LegalNameofconsignor nvarchar(100),
  fromAddr1 nvarchar(200),
  fromAddr2 nvarchar(200),
  fromPlace nvarchar(50),
  fromPincode nvarchar(10),
  fromStateCode nvarchar(10),
  actFromStateCode nvarchar(10),
  toGstin nvarchar(20),
  toTrdname nvarchar(100),
  toAddr1 nvarchar(200),
  toAddr2 nvarchar(200),
  Placeofconsignee nvarchar(50),
  Pincodeoftheconsignee nvarchar(10),
  toStateCode nvarchar(10),
  actToStateCode nvarchar(10),
  transMode int,
  vehicleType nvarchar(10),
  transDistance int,
  transporterId nvarchar(20),
  transporterName nvarchar(100),
  transDocNo nvarchar(30),
  transDocDate nvarchar(20),
  vehicleNo nvarchar(20),
  SubSupplyTypeText nvarchar(50),
  SupplyTypeText nvarchar(50)
)
GO
CREATE TABLE TblTransPurchaseSaleInfo (
  spplrInvcNo nvarchar(50),
  spplrTpin nvarchar(20),
  spplrNm nvarchar(100),
  spplrBhfId nvarchar(10),
  pmtTyCd nvarchar(10),
  cfmDt datetime,
  totItemCnt int,
  totTaxblAmt decimal(18,2),
  totTaxAmt decimal(18,2),
  totAmt decimal(18,2),
  remark nvarchar(200),
  itemSeq int,
  itemCd nvarchar(50),
  itemClsCd nvarchar(50),
  itemNm nvarchar(100),
  pkgUnitCd nvarchar(10),
  pkg int,
  qtyUnitCd nvarchar(10),
  qty float,
  prc decimal(18,2),
  splyAmt decimal(18,2),
  taxblAmt decimal(18,2),
  vatCatCd nvarchar(10),
  vatAmt decimal(18,2),
  dcAmt decimal(18,2),
  resultDt nvarchar(50),
  resultMsg nvarchar(500),
  resultCd nvarchar(10),
  data nvarchar(4000),
  resultDtUpdate nvarchar(50),
  resultMsgUpdate nvarchar(500),
  resultCdUpdate nvarchar(10),
  dataUpdate nvarchar(4000)
)
GO
CREATE TABLE tblMobileSyncStatus (
  UniqueID int PRIMARY KEY,
  TableName nvarchar(50),
  refid int,
  action nvarchar(20),
  actiondate datetime,
  status nvarchar(20),
  logindetailsid_sync_done nvarchar(4000)
)
GO
CREATE VIEW VwMSSales AS
SELECT m.UniqueID, m.action, m.TableName, m.refid, m.actiondate, m.logindetailsid_sync_done,
  s.VchTypeID AS ParentID, s.VchTypeID AS parentvchtypeid, s.VchType AS parentVchTYpe,
  s.VchTypeID, s.VchType, s.InvId, s.InvNo, s.InvDate, s.MOP, s.CCID, s.CCName,
  s.SalesManID, s.SalesMan, s.Discount, s.BillAmt, s.BankName, s.CouponsNotes,
  s.CardPaid, s.CashPaid, s.CreditAmount, s.WalletsAmount, s.CouponsAmount,
  s.ChequeAmount, s.BankTransferAmount
FROM tblMobileSyncStatus m JOIN tblSales s ON m.TableName = 'tblSales' AND m.refid = s.InvId
GO
CREATE VIEW VwMSPurchase AS
SELECT m.UniqueID, m.action, m.TableName, m.refid, m.actiondate, m.logindetailsid_sync_done,
  p.VchTypeID AS ParentID, p.VchTypeID AS parentvchtypeid, p.VchType AS parentVchTYpe,
  p.VchTypeID, p.VchType, p.InvId, p.InvNo, p.InvDate, p.MOP, p.CCID, p.CCName,
  0 AS SalesManID, '' AS SalesMan, p.Discount, p.BillAmt, p.BankName, '' AS CouponsNotes,
  p.CardPaid, p.CashPaid, p.CreditAmount, p.WalletsAmount, p.CouponsAmount,
  p.ChequeAmount, p.BankTransferAmount
FROM tblMobileSyncStatus m JOIN tblPurchase p ON m.TableName = 'tblPurchase' AND m.refid = p.InvId
GO
CREATE VIEW VwMSOrder AS
SELECT * FROM VwMSSales
UNION ALL
SELECT * FROM VwMSPurchase
GO
CREATE VIEW VwMSStockJournal AS
SELECT m.UniqueID, m.action, m.TableName, m.refid, m.actiondate, m.logindetailsid_sync_done,
  j.VchTypeID AS ParentID, j.VchTypeID AS parentvchtypeid, j.VchType AS parentVchTYpe,
  j.VchTypeID, j.VchType, j.vchID AS InvId, j.VchNo AS InvNo, j.VchDate AS InvDate,
  '' AS MOP, j.CCID, j.CCName, 0 AS SalesManID, '' AS SalesMan, 0 AS Discount,
  j.Billamt AS BillAmt, '' AS BankName, '' AS CouponsNotes, 0 AS CardPaid, 0 AS CashPaid,
  0 AS CreditAmount, 0 AS WalletsAmount, 0 AS CouponsAmount, 0 AS ChequeAmount,
  0 AS BankTransferAmount
FROM tblMobileSyncStatus m JOIN TBLstockjournal j ON m.TableName = 'TBLstockjournal' AND m.refid = j.vchID
GO
CREATE VIEW VwMSAAnalysis AS
SELECT VchType, InvDate,
  CASE WHEN MOP = 'CASH' THEN BillAmt ELSE 0 END AS CASH,
  CASE WHEN MOP = 'CREDIT' THEN BillAmt ELSE 0 END AS CREDIT,
  CASE WHEN MOP = 'CASH' OR MOP = 'CREDIT' THEN 0 ELSE BillAmt END AS MIXED,
  BillAmt AS TotalInv
FROM (SELECT VchType, InvDate, MOP, BillAmt FROM tblSales
      UNION ALL
      SELECT VchType, InvDate, MOP, BillAmt FROM tblPurchase) v
GO
CREATE VIEW VwMSStock AS
SELECT m.UniqueID, m.logindetailsid_sync_done, i.ItemID AS ItemId, i.ItemCode,
  i.ItemName AS Itemname, i.ProductType, i.CID, i.Category, i.MNFID, i.Manufacturer,
  i.ROL, x.CCID AS ccid, x.CCName AS CostCentre, x.Qty AS TotalQty, x.Qty * i.PRate AS Value
FROM tblMobileSyncStatus m
JOIN tblItemMaster i ON m.TableName = 'tblItemMaster' AND m.refid = i.ItemID
JOIN (SELECT d.ItemID, h.CCID, h.CCName,
        d.Qty * CASE h.VchTypeID WHEN 1 THEN -1 WHEN 2 THEN 1 ELSE 0 END AS Qty
      FROM tblsalesItem d JOIN tblSales h ON h.InvId = d.InvID
      UNION ALL
      SELECT d.ItemID, h.CCID, h.CCName,
        d.Qty * CASE h.VchTypeID WHEN 5 THEN 1 WHEN 6 THEN -1 ELSE 0 END
      FROM tblPurchaseItem d JOIN tblPurchase h ON h.InvId = d.InvID
      UNION ALL
      SELECT d.ItemID, h.CCID, h.CCName, ISNULL(d.QtyIn, 0) - ISNULL(d.QtyOut, 0)
      FROM tblStockJournalDetail d JOIN TBLstockjournal h ON h.vchID = d.vchid) x
  ON x.ItemID = i.ItemID
GO
CREATE VIEW VwLedgerBalance AS
SELECT Lid AS LedgerID, LName AS LedgerName, AccountGroupID, CurrentBalance
FROM tblLedger
GO
