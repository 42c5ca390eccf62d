-- Stand-in for the host's database: the tables, columns and views that the plug-ins' SQL and
-- fields name, in SQLite. Text compares without case, amounts are float, dates datetime.

create table GDocument (
  ID integer primary key autoincrement,
  RefType nvarchar collate nocase,
  DocNo nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  ReferenceNo nvarchar collate nocase,
  Explanation nvarchar collate nocase,
  PartnerName nvarchar collate nocase,
  CompanyName nvarchar collate nocase,
  PartnerAddr nvarchar collate nocase,
  CompanyAddr nvarchar collate nocase,
  Address nvarchar collate nocase,
  E_mail nvarchar collate nocase,
  DocGUID nvarchar collate nocase,
  KMDINF nvarchar collate nocase,
  DocName nvarchar collate nocase,
  ExternalID nvarchar collate nocase,
  DocDate datetime,
  PromptDate datetime,
  DealDate datetime,
  TS datetime,
  TotalAmount float,
  TotalAmountBase float,
  ApproxDifference float,
  Amount float,
  TaxAmount float,
  IDPartner integer,
  IDGRCompany integer,
  IDPartnerBAcc integer,
  IDGRCurrency integer,
  IDGRCompContPerson integer,
  IDGRTermPayment integer,
  IDGRDocSeries integer,
  IDGRDocType integer,
  IDGRTax integer,
  IDGRDepartment integer,
  IDGRProject integer,
  IDEREmployee integer,
  IDWorker integer,
  IDOwner integer,
  IDGRCompanyPriceCat integer,
  IDBRAccount integer,
  IDDebtAccount integer,
  IDPurchaseAccount integer,
  IDPAdvanceAccount integer,
  IDSAdvanceAccount integer,
  IDSAFUser integer,
  DocState integer,
  SYS_FLAGS integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer
);

create table L_SDInvoice (
  IDRef integer primary key,
  Factoring integer,
  EInvoiceTS datetime
);

create view SDInvoice as select D.*, L.* from GDocument D inner join L_SDInvoice L on L.IDRef=D.ID;

create table L_PDInvoice (
  IDRef integer primary key,
  EInvoiceTS datetime
);

create view PDInvoice as select D.*, L.* from GDocument D inner join L_PDInvoice L on L.IDRef=D.ID;

create table L_GDDPurchase (
  IDRef integer primary key
);

create view GDDPurchase as select D.*, L.* from GDocument D inner join L_GDDPurchase L on L.IDRef=D.ID;

create table L_SDConsignmD (
  IDRef integer primary key,
  IDSDInvoice integer
);

create view SDConsignmD as select D.*, L.* from GDocument D inner join L_SDConsignmD L on L.IDRef=D.ID;

create table L_VDVoucher (
  IDRef integer primary key,
  IsOutgo integer
);

create view VDVoucher as select D.*, L.* from GDocument D inner join L_VDVoucher L on L.IDRef=D.ID;

create table L_VDBank (
  IDRef integer primary key
);

create view VDBank as select D.*, L.* from GDocument D inner join L_VDBank L on L.IDRef=D.ID;

create table SDInvoiceRow (
  ID integer primary key autoincrement,
  IDSDInvoice integer,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  Description nvarchar collate nocase,
  DocDate datetime,
  Quantity float,
  BaseQuantity float,
  Price float,
  Amount float,
  TaxAmount float,
  Cost float,
  AmountBase float,
  IDDoc integer,
  IDGRArticle integer,
  IDGRTax integer,
  IDGRUnit integer,
  IDBRAccount integer,
  IDGRDepartment integer,
  IDGRProject integer,
  SortNo integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer
);

create table PDInvoiceRow (
  ID integer primary key autoincrement,
  IDPDInvoice integer,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  Description nvarchar collate nocase,
  DocDate datetime,
  Quantity float,
  BaseQuantity float,
  Price float,
  Amount float,
  TaxAmount float,
  Cost float,
  AmountBase float,
  IDDoc integer,
  IDGRArticle integer,
  IDGRTax integer,
  IDGRUnit integer,
  IDBRAccount integer,
  IDGRDepartment integer,
  IDGRProject integer,
  SortNo integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer
);

create table GDDraftRow (
  ID integer primary key autoincrement,
  IDGDDraft integer,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  Description nvarchar collate nocase,
  DocDate datetime,
  Quantity float,
  BaseQuantity float,
  Price float,
  Amount float,
  TaxAmount float,
  Cost float,
  AmountBase float,
  IDDoc integer,
  IDGRArticle integer,
  IDGRTax integer,
  IDGRUnit integer,
  IDBRAccount integer,
  IDGRDepartment integer,
  IDGRProject integer,
  SortNo integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer
);

create table DDStoreDRow (
  ID integer primary key autoincrement,
  IDGDocument integer,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  Description nvarchar collate nocase,
  DocDate datetime,
  Quantity float,
  BaseQuantity float,
  Price float,
  Amount float,
  TaxAmount float,
  Cost float,
  AmountBase float,
  IDDoc integer,
  IDGRArticle integer,
  IDGRTax integer,
  IDGRUnit integer,
  IDBRAccount integer,
  IDGRDepartment integer,
  IDGRProject integer,
  SortNo integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer
);

create table VDVoucherRow (
  ID integer primary key autoincrement,
  IDVDVoucher integer,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  SourceDocNo nvarchar collate nocase,
  Description nvarchar collate nocase,
  DocDate datetime,
  Quantity float,
  BaseQuantity float,
  Price float,
  Amount float,
  TaxAmount float,
  Cost float,
  AmountBase float,
  IDDoc integer,
  IDGRArticle integer,
  IDGRTax integer,
  IDGRUnit integer,
  IDBRAccount integer,
  IDGRDepartment integer,
  IDGRProject integer,
  SortNo integer,
  IDGARegister1 integer,
  IDGARegister2 integer,
  IDGARegister3 integer,
  IDGARegister4 integer,
  IDGARegister5 integer,
  IDGBRegister1 integer,
  IDGBRegister2 integer,
  IDGBRegister3 integer,
  IDGBRegister4 integer,
  IDGBRegister5 integer,
  IDSourceDoc integer,
  IsOutgo integer,
  PAmountBase float,
  ApproxDifferenceBase float,
  RateDiffLoss float,
  RateDiffProfit float
);

create table GDTax (
  ID integer primary key autoincrement,
  IDGDocument integer,
  IDGRTax integer,
  Amount float,
  TaxAmount float
);

create table GDocRel (
  ID integer primary key autoincrement,
  IDPrevDoc integer,
  IDNextDoc integer
);

create table GRCompany (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  RegNo nvarchar collate nocase,
  TaxOfficeCode nvarchar collate nocase,
  LocationAddr nvarchar collate nocase,
  LegalAddr nvarchar collate nocase,
  LocationCity nvarchar collate nocase,
  LegalCity nvarchar collate nocase,
  Phone nvarchar collate nocase,
  Fax nvarchar collate nocase,
  E_mail nvarchar collate nocase,
  InvoiceE_mail nvarchar collate nocase,
  Country nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  ReferenceNoS nvarchar collate nocase,
  channelID nvarchar collate nocase,
  record_state nvarchar collate nocase,
  EInvoicePresent integer,
  DirectDebit integer,
  DisableEInvoiceDebts integer,
  IDGRClass integer,
  IDSettlCompany integer,
  UnitPriceAccuracy integer,
  IDGRTermPayment integer,
  IDGRTermPaymentP integer,
  IDDebtAccount integer,
  IDPurchaseAccount integer,
  IDGRCurrency integer,
  TS datetime
);

create table GRCompContPerson (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IsDefault integer,
  ShowInReport integer,
  FirstName nvarchar collate nocase,
  SurName nvarchar collate nocase,
  IdentityCode nvarchar collate nocase,
  Phone nvarchar collate nocase,
  Fax nvarchar collate nocase,
  E_mail nvarchar collate nocase
);

create table GRBank (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  CorrespAccount nvarchar collate nocase,
  DXCode nvarchar collate nocase
);

create table GRBankAccount (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IDGRBank integer,
  IsDefault integer,
  ShowInReport integer,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  BankAccNo nvarchar collate nocase,
  IBAN nvarchar collate nocase,
  ReferenceNo nvarchar collate nocase,
  ContractID nvarchar collate nocase,
  PayerName nvarchar collate nocase,
  DXCode nvarchar collate nocase
);

create table GRCurrency (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase
);

create table GRTax (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  TaxPercent float,
  E_Invoice integer
);

create table GRArticle (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  ArticleType nvarchar collate nocase,
  Description nvarchar collate nocase,
  record_state nvarchar collate nocase,
  BarCode nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  IDGRUnit integer,
  IDExpenseAccount integer,
  IDRealAccount integer,
  IDDRIntrCNCode integer,
  IDGRTax integer
);

create table GRUnit (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase
);

create table BRAccount (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase
);

create table EREmployee (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  FirstName nvarchar collate nocase,
  SurName nvarchar collate nocase,
  DXCode nvarchar collate nocase
);

create table GRProject (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GRDepartment (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table DRStore (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GARegister1 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GARegister2 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GARegister3 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GARegister4 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GARegister5 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GBRegister1 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GBRegister2 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GBRegister3 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GBRegister4 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GBRegister5 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table DRIntrCNCode (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GRDocType (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GRDocSeries (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GRClass (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  TS datetime
);

create table GRClassRow (
  ID integer primary key autoincrement,
  IDGRClass integer,
  IDGRArticle integer,
  Code nvarchar collate nocase,
  BarCode nvarchar collate nocase
);

create table GRTermPayment (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase,
  Name nvarchar collate nocase
);

create table GRTermPaymentRow (
  ID integer primary key autoincrement,
  IDGRTermPayment integer,
  PromptTime integer,
  PenaltyPercent float
);

create table GRReport (
  ID integer primary key autoincrement,
  Name nvarchar collate nocase,
  SAFType nvarchar collate nocase
);

create table GRCompReport (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IDGRReport integer,
  DocName nvarchar collate nocase
);

create table VPIBalance (
  ID integer primary key autoincrement,
  SDInvoiceIDs nvarchar collate nocase
);

create table VPIBalanceRow (
  ID integer primary key autoincrement,
  IDVPIBalance integer,
  IDGRCompany integer,
  IDSDInvoice integer,
  IDGDocument integer,
  DueBase float,
  Amount float
);

create table VPIBalanceDoc (
  ID integer primary key autoincrement,
  IDVPIBalance integer,
  IDSDInvoice integer,
  IDGDocument integer,
  IDSourceDoc integer,
  SYS_FLAGS integer,
  AmountBase float,
  VAmountBase float
);

create table SAFUserOption (
  ID integer primary key autoincrement,
  IDSAFUser integer,
  Category nvarchar collate nocase,
  Name nvarchar collate nocase,
  OptValue nvarchar collate nocase
);

create table SAFOption (
  ID integer primary key autoincrement,
  Category nvarchar collate nocase,
  Name nvarchar collate nocase,
  OptValue nvarchar collate nocase
);

create table SAFUser (
  ID integer primary key autoincrement,
  Name nvarchar collate nocase,
  IDEREmployee integer
);

create table SAFLog (
  ID integer primary key autoincrement,
  TS datetime,
  Action integer,
  RecID integer,
  IDSAFUser integer,
  Description nvarchar collate nocase,
  SAFType nvarchar collate nocase
);

create table SAFFile (
  ID integer primary key autoincrement,
  FileName nvarchar collate nocase,
  FileSource nvarchar collate nocase,
  DXCode nvarchar collate nocase,
  FileData blob,
  TS datetime
);

insert into SAFUser (ID, Name) values (1, 'admin');
