-- Stand-in for the host's database: the tables, columns and views that the plug-ins' SQL and
-- fields name, in SQLite. Text compares without case and defaults to '', amounts are float and
-- default to 0, dates are datetime.

create table GDocument (
  ID integer primary key autoincrement,
  RefType nvarchar collate nocase default '',
  DocNo nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  ReferenceNo nvarchar collate nocase default '',
  Explanation nvarchar collate nocase default '',
  PartnerName nvarchar collate nocase default '',
  CompanyName nvarchar collate nocase default '',
  PartnerAddr nvarchar collate nocase default '',
  CompanyAddr nvarchar collate nocase default '',
  Address nvarchar collate nocase default '',
  E_mail nvarchar collate nocase default '',
  DocGUID nvarchar collate nocase default '',
  KMDINF nvarchar collate nocase default '',
  DocName nvarchar collate nocase default '',
  FileSource nvarchar collate nocase default '',
  ExternalID nvarchar collate nocase default '',
  DocDate datetime,
  PromptDate datetime,
  DealDate datetime,
  TS datetime,
  ImportedTS datetime,
  TotalAmount float default 0,
  TotalAmountBase float default 0,
  ApproxDifference float default 0,
  Amount float default 0,
  TaxAmount float default 0,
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
  IDSAFFile integer,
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
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  DocDate datetime,
  Quantity float default 0,
  BaseQuantity float default 0,
  Price float default 0,
  Amount float default 0,
  TaxAmount float default 0,
  Cost float default 0,
  AmountBase float default 0,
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
  Explanation nvarchar collate nocase default '',
  IDGRCompany integer
);

create table PDInvoiceRow (
  ID integer primary key autoincrement,
  IDPDInvoice integer,
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  DocDate datetime,
  Quantity float default 0,
  BaseQuantity float default 0,
  Price float default 0,
  Amount float default 0,
  TaxAmount float default 0,
  Cost float default 0,
  AmountBase float default 0,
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
  Explanation nvarchar collate nocase default '',
  IDGRCompany integer
);

create table GDDraftRow (
  ID integer primary key autoincrement,
  IDGDDraft integer,
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  DocDate datetime,
  Quantity float default 0,
  BaseQuantity float default 0,
  Price float default 0,
  Amount float default 0,
  TaxAmount float default 0,
  Cost float default 0,
  AmountBase float default 0,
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
  Explanation nvarchar collate nocase default '',
  IDGRCompany integer
);

create table DDStoreDRow (
  ID integer primary key autoincrement,
  IDGDocument integer,
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  DocDate datetime,
  Quantity float default 0,
  BaseQuantity float default 0,
  Price float default 0,
  Amount float default 0,
  TaxAmount float default 0,
  Cost float default 0,
  AmountBase float default 0,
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
  Explanation nvarchar collate nocase default '',
  IDGRCompany integer
);

create table VDVoucherRow (
  ID integer primary key autoincrement,
  IDVDVoucher integer,
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  SourceDocNo nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  DocDate datetime,
  Quantity float default 0,
  BaseQuantity float default 0,
  Price float default 0,
  Amount float default 0,
  TaxAmount float default 0,
  Cost float default 0,
  AmountBase float default 0,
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
  PAmountBase float default 0,
  ApproxDifferenceBase float default 0,
  RateDiffLoss float default 0,
  RateDiffProfit float default 0,
  Explanation nvarchar collate nocase default '',
  IDGRCompany integer
);

create table GDTax (
  ID integer primary key autoincrement,
  IDGDocument integer,
  IDGRTax integer,
  Amount float default 0,
  TaxAmount float default 0
);

create table GDocRel (
  ID integer primary key autoincrement,
  IDPrevDoc integer,
  IDNextDoc integer
);

create table GRCompany (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  RegNo nvarchar collate nocase default '',
  TaxOfficeCode nvarchar collate nocase default '',
  LocationAddr nvarchar collate nocase default '',
  LegalAddr nvarchar collate nocase default '',
  LocationCity nvarchar collate nocase default '',
  LegalCity nvarchar collate nocase default '',
  Phone nvarchar collate nocase default '',
  Fax nvarchar collate nocase default '',
  E_mail nvarchar collate nocase default '',
  InvoiceE_mail nvarchar collate nocase default '',
  Country nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  ReferenceNoS nvarchar collate nocase default '',
  channelID nvarchar collate nocase default '',
  record_state nvarchar collate nocase default '',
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
  TS datetime,
  IDSAdvanceAccount integer,
  IDPAdvanceAccount integer,
  IDGRCompanyPriceCat integer,
  IDGRTax integer
);

create table GRCompContPerson (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IsDefault integer,
  ShowInReport integer,
  FirstName nvarchar collate nocase default '',
  SurName nvarchar collate nocase default '',
  IdentityCode nvarchar collate nocase default '',
  Phone nvarchar collate nocase default '',
  Fax nvarchar collate nocase default '',
  E_mail nvarchar collate nocase default ''
);

create table GRBank (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  CorrespAccount nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default ''
);

create table GRBankAccount (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IDGRBank integer,
  IsDefault integer,
  ShowInReport integer,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  BankAccNo nvarchar collate nocase default '',
  IBAN nvarchar collate nocase default '',
  ReferenceNo nvarchar collate nocase default '',
  ContractID nvarchar collate nocase default '',
  PayerName nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default ''
);

create table GRCurrency (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default ''
);

create table GRTax (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  TaxPercent float default 0,
  E_Invoice integer
);

create table GRArticle (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  ArticleType nvarchar collate nocase default '',
  Description nvarchar collate nocase default '',
  record_state nvarchar collate nocase default '',
  BarCode nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  IDGRUnit integer,
  IDExpenseAccount integer,
  IDRealAccount integer,
  IDDRIntrCNCode integer,
  IDGRTax integer
);

create table GRUnit (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default ''
);

create table BRAccount (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default ''
);

create table EREmployee (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  FirstName nvarchar collate nocase default '',
  SurName nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default ''
);

create table GRProject (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GRDepartment (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table DRStore (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GARegister1 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GARegister2 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GARegister3 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GARegister4 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GARegister5 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GBRegister1 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GBRegister2 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GBRegister3 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GBRegister4 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GBRegister5 (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table DRIntrCNCode (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GRDocType (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GRDocSeries (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GRClass (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  TS datetime
);

create table GRClassRow (
  ID integer primary key autoincrement,
  IDGRClass integer,
  IDGRArticle integer,
  Code nvarchar collate nocase default '',
  BarCode nvarchar collate nocase default ''
);

create table GRTermPayment (
  ID integer primary key autoincrement,
  Code nvarchar collate nocase default '',
  Name nvarchar collate nocase default ''
);

create table GRTermPaymentRow (
  ID integer primary key autoincrement,
  IDGRTermPayment integer,
  PromptTime integer,
  PenaltyPercent float default 0
);

create table GRReport (
  ID integer primary key autoincrement,
  Name nvarchar collate nocase default '',
  SAFType nvarchar collate nocase default ''
);

create table GRCompReport (
  ID integer primary key autoincrement,
  IDGRCompany integer,
  IDGRReport integer,
  DocName nvarchar collate nocase default ''
);

create table VPIBalance (
  ID integer primary key autoincrement,
  SDInvoiceIDs nvarchar collate nocase default ''
);

create table VPIBalanceRow (
  ID integer primary key autoincrement,
  IDVPIBalance integer,
  IDGRCompany integer,
  IDSDInvoice integer,
  IDGDocument integer,
  DueBase float default 0,
  Amount float default 0
);

create table VPIBalanceDoc (
  ID integer primary key autoincrement,
  IDVPIBalance integer,
  IDSDInvoice integer,
  IDGDocument integer,
  IDSourceDoc integer,
  SYS_FLAGS integer,
  DocName nvarchar collate nocase default '',
  DocState nvarchar collate nocase default '',
  AmountBase float default 0,
  VAmountBase float default 0
);

create table SAFUserOption (
  ID integer primary key autoincrement,
  IDSAFUser integer,
  Category nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  OptValue nvarchar collate nocase default ''
);

create table SAFOption (
  ID integer primary key autoincrement,
  Category nvarchar collate nocase default '',
  Name nvarchar collate nocase default '',
  OptValue nvarchar collate nocase default ''
);

create table SAFUser (
  ID integer primary key autoincrement,
  Name nvarchar collate nocase default '',
  IDEREmployee integer
);

create table SAFLog (
  ID integer primary key autoincrement,
  TS datetime,
  Action integer,
  RecID integer,
  IDSAFUser integer,
  Description nvarchar collate nocase default '',
  SAFType nvarchar collate nocase default ''
);

create table SAFFile (
  ID integer primary key autoincrement,
  FileName nvarchar collate nocase default '',
  FileSource nvarchar collate nocase default '',
  DXCode nvarchar collate nocase default '',
  FileData blob,
  TS datetime,
  Name nvarchar collate nocase default '',
  Description nvarchar collate nocase default ''
);

insert into SAFUser (ID, Name) values (1, 'admin');
