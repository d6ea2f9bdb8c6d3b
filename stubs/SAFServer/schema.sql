-- Stand-in server's own tables (IDs, options, rights, audit, log, translations) and the tables
-- of the other modules that the plug-ins read or write, with only the columns they use.
CREATE TABLE SAF_COUNTER (LastID INTEGER NOT NULL);
INSERT INTO SAF_COUNTER (LastID) VALUES (0);
CREATE TABLE SAF_OPTION (IDUser INTEGER NOT NULL DEFAULT 0, Section TEXT NOT NULL, Name TEXT NOT NULL, Value);
CREATE TABLE SAF_ACCESS (IDUser INTEGER NOT NULL, Kind TEXT NOT NULL, Name TEXT NOT NULL, Rights INTEGER NOT NULL);
CREATE TABLE SAF_AUDIT (IDUser INTEGER NOT NULL DEFAULT 0, Kind TEXT NOT NULL, Name TEXT NOT NULL, Level INTEGER NOT NULL);
CREATE TABLE SAF_LOG (ID INTEGER PRIMARY KEY, Action INTEGER, ObjectName TEXT, IDObject INTEGER, Text TEXT, Code TEXT, IDUser INTEGER, LogTime DATETIME);
CREATE TABLE SAF_TRANSLATE (Name TEXT PRIMARY KEY COLLATE NOCASE, Text TEXT);
CREATE TABLE EREmployee (ID INTEGER PRIMARY KEY, IDEREmployeeCat INTEGER, IDSAFUser INTEGER, Name TEXT);
-- The common document header of every document (vouchers, invoices, bookings).
CREATE TABLE GDocument (ID INTEGER PRIMARY KEY, SYS_FLAGS INTEGER, TS DATETIME, TOTALAMOUNT REAL, TOTALAMOUNTBASE REAL, TOTALAMOUNTREF REAL, TAXAMOUNT REAL, TAXAMOUNTBASE REAL, TAXAMOUNTREF REAL, SOURCEDOCNO TEXT, REXCHANGERATEREF REAL, REXCHANGERATE REAL, REFERENCENO TEXT, PROMPTDATE DATETIME, PENALTYPERCENT REAL, ISCHANGED INTEGER, ISCERTIFIED INTEGER, ISAPPROXIMATED INTEGER, GROSS_NET INTEGER, EXTERNALID TEXT, EXPLANATION TEXT, EXCHANGERATEREF REAL, EXCHANGERATE REAL, DOCSTATE TEXT, DOCNO INTEGER, DOCNAME TEXT, DOCGUID TEXT, DOCDATE DATETIME, DESCRIPTION TEXT, DEALSTATE TEXT, DEALDATE DATETIME, BOOKSTATE TEXT, APPROXDIFFERENCE REAL, APPROXDIFFERENCEBASE REAL, APPROXDIFFERENCEREF REAL, IDPARTNERBACC INTEGER, IDOWNERBACC INTEGER, IDGRDOCSERIES INTEGER, IDGRDOCTYPE INTEGER, IDGAREGISTER1 INTEGER, IDGAREGISTER2 INTEGER, IDGAREGISTER3 INTEGER, IDGAREGISTER4 INTEGER, IDGAREGISTER5 INTEGER, IDGBREGISTER1 INTEGER, IDGBREGISTER2 INTEGER, IDGBREGISTER3 INTEGER, IDGBREGISTER4 INTEGER, IDGBREGISTER5 INTEGER, IDDRSTORE INTEGER, IDGRDEPARTMENT INTEGER, IDGRPROJECT INTEGER, IDGRTAX INTEGER, IDGRCURRENCY INTEGER, IDSAFUSER INTEGER, IDOWNER INTEGER, IDPARTNER INTEGER, IDGRCOMPANY INTEGER, IDWORKER INTEGER, IDEREMPLOYEE INTEGER, IDGDCONTRACT INTEGER, IDSAFFILE INTEGER, IDBRACCOUNT INTEGER, REFTYPE TEXT);
CREATE TABLE SAF_LOCK (SAFType TEXT NOT NULL, IDObject INTEGER NOT NULL, IDUser INTEGER NOT NULL);
-- The report rows whose ...Base columns hold reference values (SwitchCurFields).
CREATE TABLE SAF_REFROWS (TableName TEXT NOT NULL COLLATE NOCASE, ID INTEGER NOT NULL, PRIMARY KEY (TableName, ID));

-- ===================================================================== GDocRel (table)
CREATE TABLE GDocRel (
  ID INTEGER PRIMARY KEY,
  IDNextDoc INTEGER,
  IDPrevDoc INTEGER,
  NextDocName TEXT,
  PrevCreated INTEGER,
  PrevDocName TEXT,
  PrevTargetID INTEGER,
  SessionID INTEGER,
  SortNo INTEGER
);

-- Registers' RECORD_STATE ('A' archived) is never NULL, as a register object's new text field
-- is "": the lookups filter with RECORD_STATE<>'A' (VDVoucher.CreateVoucher.vb, VDVoucher.ConvertSettlement.vb).
-- ===================================================================== GRCurrency (table)
CREATE TABLE GRCurrency (
  ID INTEGER PRIMARY KEY,
  Code TEXT,
  DivThreshold REAL,
  FixedRate REAL,
  RECORD_STATE TEXT DEFAULT ''
);

-- ===================================================================== GRCurValue (table)
CREATE TABLE GRCurValue (
  ID INTEGER PRIMARY KEY,
  ChangeDate DATETIME,
  ConversionRate REAL,
  IDGRCurrency INTEGER
);

-- ===================================================================== GRCompany (table)
CREATE TABLE GRCompany (
  ID INTEGER PRIMARY KEY,
  Code TEXT,
  DisableKMDInf INTEGER,
  IDDebtAccount INTEGER,
  IDGRCompanyCat INTEGER,
  IDGRTermPayment INTEGER,
  IDPurchaseAccount INTEGER,
  LocationAddr TEXT,
  Name TEXT,
  ReferenceNoS TEXT,
  RegNo TEXT
);

-- ===================================================================== GRBankAccount (table)
CREATE TABLE GRBankAccount (
  ID INTEGER PRIMARY KEY,
  IDBRAccount INTEGER,
  IDGRCompany INTEGER,
  IDGRCurrency INTEGER,
  IsDefault INTEGER,
  Name TEXT,
  RECORD_STATE TEXT DEFAULT '',
  ReferenceNo TEXT
);

-- ===================================================================== BRAccount (table)
CREATE TABLE BRAccount (
  ID INTEGER PRIMARY KEY,
  Code TEXT,
  IDBRAccountCat INTEGER
);

-- ===================================================================== GRDepartment / GRProject (tables)
-- Registers read only for their category (the reports' IDGRDepartmentCat, IDGRProjectCat).
CREATE TABLE GRDepartment (
  ID INTEGER PRIMARY KEY,
  IDGRDepartmentCat INTEGER
);
CREATE TABLE GRProject (
  ID INTEGER PRIMARY KEY,
  IDGRProjectCat INTEGER
);

-- ===================================================================== GRDocSeries / GRDocType (tables)
CREATE TABLE GRDocSeries (
  ID INTEGER PRIMARY KEY,
  Formula TEXT
);
CREATE TABLE GRDocType (
  ID INTEGER PRIMARY KEY
);

-- ===================================================================== GRTax (table)
CREATE TABLE GRTax (
  ID INTEGER PRIMARY KEY,
  IDTaxClass INTEGER,
  TaxCommentP TEXT,
  TaxCommentS TEXT,
  TaxPercent REAL,
  TaxRateS TEXT
);

-- ===================================================================== GDTax (table: tax lines of a document)
CREATE TABLE GDTax (
  ID INTEGER PRIMARY KEY,
  AmountBase REAL,
  AmountRef REAL,
  IDGDocument INTEGER,
  TaxAmount REAL
);

-- ===================================================================== GRTermPayment / GRTermPaymentRow (tables)
CREATE TABLE GRTermPayment (
  ID INTEGER PRIMARY KEY,
  Code TEXT
);
CREATE TABLE GRTermPaymentRow (
  ID INTEGER PRIMARY KEY,
  IDGRTermPayment INTEGER,
  PenaltyPercent REAL,
  PromptTime INTEGER
);

-- ===================================================================== GRArticle (table)
CREATE TABLE GRArticle (
  ID INTEGER PRIMARY KEY,
  ArticleType INTEGER,
  IDGRUnit INTEGER,
  IDRealAccount INTEGER
);

-- ===================================================================== SAFUser / EREmployee (tables)
CREATE TABLE SAFUser (
  ID INTEGER PRIMARY KEY,
  Name TEXT
);

-- ===================================================================== Bookings
CREATE TABLE BBooking (
  ID INTEGER PRIMARY KEY,
  IDDoc INTEGER
);
CREATE TABLE BTBooking (
  ID INTEGER PRIMARY KEY,
  IDDoc INTEGER
);

-- BDBookingO is a document like VDVoucher: L_BDBookingO (IDRef = GDocument.ID) + GDocument.
CREATE TABLE L_BDBookingO (
  IDRef INTEGER PRIMARY KEY,
  IDSourceDoc INTEGER
);
CREATE TABLE BDBookingORow (
  ID INTEGER PRIMARY KEY,
  Amount REAL,
  AmountBase REAL,
  IDBDBookingO INTEGER,
  IDC_Account INTEGER,
  IDC_DRStore INTEGER,
  IDC_GARegister1 INTEGER, IDC_GARegister2 INTEGER, IDC_GARegister3 INTEGER, IDC_GARegister4 INTEGER, IDC_GARegister5 INTEGER,
  IDC_GRCompany INTEGER,
  IDC_GRDepartment INTEGER,
  IDC_GRProject INTEGER,
  IDD_Account INTEGER,
  IDD_DRStore INTEGER,
  IDD_GARegister1 INTEGER, IDD_GARegister2 INTEGER, IDD_GARegister3 INTEGER, IDD_GARegister4 INTEGER, IDD_GARegister5 INTEGER,
  IDD_GRCompany INTEGER,
  IDD_GRDepartment INTEGER,
  IDD_GRProject INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER,
  IDGRArticle INTEGER,
  IDWorker INTEGER
);

-- ===================================================================== WDocumentRow (table)
CREATE TABLE WDocumentRow (
  ID INTEGER PRIMARY KEY,
  IDVDVoucherRow INTEGER
);

-- ===================================================================== Sales / purchase invoices
-- SDInvoice and PDInvoice are documents kept like VDVoucher: an L_ table keyed by IDRef plus
-- GDocument. The SQL reads them only as views (FROM SDInvoice D / PDInvoice D; D.ID is the
-- GDocument ID; the joins are D.ID=P.IDGDocument, D.ID=R.IDSDInvoice and D.ID=REL.IDPrevDoc).
-- It writes them through the object (InitObject("SDInvoice","","0=1") + AddNew/Field/Update,
-- VPIMadeOutDoc.vb:335) and deletes them with DELETE FROM GDocument WHERE ID= (VPIMadeOutDoc.vb:536).
CREATE TABLE L_SDInvoice (
  CompanyAddr TEXT,
  CompanyName TEXT,
  IDGRTermPayment INTEGER,
  IDRef INTEGER PRIMARY KEY,
  KMDInf INTEGER,
  PartnerAddr TEXT,
  PartnerName TEXT
);
CREATE TABLE L_PDInvoice (
  IDRef INTEGER PRIMARY KEY,
  KMDInf INTEGER
);

CREATE TABLE SDInvoiceRow (
  ID INTEGER PRIMARY KEY,
  Amount REAL,
  AmountBase REAL,
  AmountRef REAL,
  ArticleType INTEGER,
  BaseQuantity REAL,
  DocDate DATETIME,
  Explanation TEXT,
  IDBRAccount INTEGER,
  IDDoc INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER,
  IDGRArticle INTEGER,
  IDGRCompany INTEGER,
  IDGRDepartment INTEGER,
  IDGRProject INTEGER,
  IDGRTax INTEGER,
  IDGRUnit INTEGER,
  IDSDInvoice INTEGER,
  IDWorker INTEGER,
  Name TEXT,
  Quantity REAL,
  SourceDocNo TEXT,
  SourceIDFirst INTEGER,
  TaxAmount REAL,
  TaxAmountBase REAL,
  TaxAmountRef REAL
);
CREATE TABLE SDInvoiceRowPenalty (
  ID INTEGER PRIMARY KEY,
  Amount REAL,
  AmountBase REAL,
  AmountRef REAL,
  BeginPeriod DATETIME,
  DayCount INTEGER,
  DueAmount REAL,
  DueAmountBase REAL,
  DueAmountRef REAL,
  EndPeriod DATETIME,
  IDSDInvoiceRow INTEGER,
  IDSourceDoc INTEGER,
  InvPAmount REAL,
  InvPAmountBase REAL,
  InvPAmountRef REAL,
  PAmount REAL,
  PAmountBase REAL,
  PAmountRef REAL,
  PenaltyPercent REAL
);
CREATE TABLE PDInvoiceRow (
  ID INTEGER PRIMARY KEY,
  AmountBase REAL,
  AmountRef REAL,
  DocDate DATETIME,
  IDGRArticle INTEGER,
  IDGRCompany INTEGER,
  IDGRTax INTEGER,
  IDPDInvoice INTEGER,
  SourceDocNo TEXT,
  TaxAmountBase REAL,
  TaxAmountRef REAL
);

-- Detail documents used to find chains of invoices (VDBalanceDoc.cls.vb:379, used with
-- RefType SDInvoice -> SDConsignmD, otherwise PDReceiptD):
CREATE TABLE SDConsignmD (
  ID INTEGER PRIMARY KEY,
  IDSDInvoice INTEGER
);
CREATE TABLE PDReceiptD (
  ID INTEGER PRIMARY KEY,
  IDPDInvoice INTEGER
);

-- ===================================================================== Bank transactions
CREATE TABLE SAFBTransaction (
  ID INTEGER PRIMARY KEY,
  BookingDate DATETIME,
  IDGDocument INTEGER,
  IDGRBankAccount INTEGER,
  IDGRCurrency INTEGER,
  IDSourceDoc INTEGER
);

-- Documents of other modules, kept like the vouchers: GDocument and their own table (IDRef = ID).
CREATE VIEW SDInvoice AS SELECT * FROM L_SDInvoice INNER JOIN GDocument ON L_SDInvoice.IDRef = GDocument.ID;
CREATE VIEW PDInvoice AS SELECT * FROM L_PDInvoice INNER JOIN GDocument ON L_PDInvoice.IDRef = GDocument.ID;
CREATE VIEW BDBookingO AS SELECT * FROM L_BDBookingO INNER JOIN GDocument ON L_BDBookingO.IDRef = GDocument.ID;
CREATE VIEW Q_SAFBTransaction AS SELECT ID, IDGRBankAccount, IDGRCurrency FROM SAFBTransaction;
INSERT INTO SAF_OPTION (IDUser, Section, Name, Value) VALUES (0, 'StoredProcs', 'VPIBalance_MakeReport', 0);
