Imports System.IO

''' <summary>
''' Tests for the EInvoiceImp plug-in. Each test builds its own TestHost, writes an E_Invoice XML
''' file and checks the rows the import leaves behind. The expected IDs in the asserts rely on the
''' insert order in Host: companies get 1 to 4, taxes get 1 (22%) and 2 (9%), and articles get 1 to
''' 3 in the order listed.
''' </summary>
Public Class EInvoiceImpTests

    ''' <summary>Owner 1, default partner 2, supplier 3 (44444444), Acme 4 (code C4), taxes 22% and
    ''' 9%, default article 1, A1 and B2 (EAN 4740000000001), and the options the import checks.</summary>
    Friend Shared Function Host(ParamArray More() As String) As TestHost
        ' The statements in More are appended after the base ones, so their rows take IDs after
        ' the base rows; the BUY company in the sales test becomes 5. The E_Invoice user options
        ' set the default article to ID 1 and the default partner to ID 2. The last insert
        ' cross-joins three document types with two option names, giving six rows that set
        ' GRDocType and GRDocSeries to 1 for PDInvoice, SDInvoice and GDDPurchase.
        Return New TestHost({
            "insert into SAFOption (Category, Name, OptValue) values ('Owner', 'GRCompany', '1')",
            "insert into GRCurrency (Code) values ('EUR')",
            "insert into GRBank (Code, Name) values ('22', 'Swedbank')",
            "insert into GRCompany (Code, Name, RegNo) values ('OUR', 'Our OÜ', '11111111'), ('DEF', 'Default', ''), ('SUP', 'Supplier AS', '44444444'), ('C4', 'Acme', '')",
            "insert into GRTax (Code, TaxPercent) values ('22', 22), ('9', 9)",
            "insert into GRUnit (Code) values ('pcs')",
            "insert into DRIntrCNCode (Code) values ('4740000000001')",
            "insert into GRArticle (Code, Name, IDGRUnit, IDDRIntrCNCode) values ('DEFAULT', 'Default article', 1, null), ('A1', 'Widget', 1, null), ('B2', 'Book', 1, 1)",
            "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'GRArticle', '1'), ('E_Invoice', 'GRCompany', '2')",
            "insert into SAFUserOption (Category, Name, OptValue) select T.Name, O.Name, '1' from (select 'PDInvoice' as Name union select 'SDInvoice' union select 'GDDPurchase') T, (select 'GRDocType' as Name union select 'GRDocSeries') O"}.Concat(More).ToArray())
    End Function

    ''' <summary>An invoice of the given seller with a row at 22% (A1, 100 + 22) and one at 9% (an unknown code, 30 + 2.70).</summary>
    Friend Shared Function Invoice(Id As String, Number As String, Seller As String, Optional Type As String = "DEB", Optional TotalSum As String = "154.70", Optional Currency As String = "EUR", Optional Extra As String = "") As String
        ' The A1 row is 2 × 50 = 100 net plus 22.00 VAT, giving 122.00. The ZZZ row has no price,
        ' and the tests expect its net to be 32.70 − 2.70 = 30. Together the rows make 130 net,
        ' 24.70 VAT and the default TotalSum of 154.70. Extra is placed between InvoiceItem and
        ' PaymentInfo, which is where tests put an attachment or a schema-breaking element.
        Return "<Invoice invoiceId=""" & Id & """><InvoiceParties><SellerParty>" & Seller & "</SellerParty><BuyerParty><Name>Our OÜ</Name><RegNumber>11111111</RegNumber></BuyerParty></InvoiceParties>" &
            "<InvoiceInformation><Type type=""" & Type & """/><InvoiceNumber>" & Number & "</InvoiceNumber><InvoiceDate>2026-12-05</InvoiceDate><DueDate>2026-12-19</DueDate></InvoiceInformation>" &
            "<InvoiceSumGroup><TotalSum>" & TotalSum & "</TotalSum></InvoiceSumGroup><InvoiceItem><InvoiceItemGroup>" &
            "<ItemEntry><SellerProductId>A1</SellerProductId><Description>Widget</Description><ItemDetailInfo><ItemAmount>2</ItemAmount><ItemPrice>50</ItemPrice></ItemDetailInfo><VAT><VATRate>22</VATRate><VATSum>22.00</VATSum></VAT><ItemTotal>122.00</ItemTotal></ItemEntry>" &
            "<ItemEntry><SellerProductId>ZZZ</SellerProductId><Description>Unknown thing</Description><ItemDetailInfo><ItemAmount>1</ItemAmount></ItemDetailInfo><VAT><VATRate>9</VATRate><VATSum>2.70</VATSum></VAT><ItemTotal>32.70</ItemTotal></ItemEntry>" &
            "</InvoiceItemGroup></InvoiceItem>" & Extra & "<PaymentInfo><Currency>" & Currency & "</Currency><PaymentRefId>77</PaymentRefId><PayToAccount>EE382200221020145685</PayToAccount></PaymentInfo></Invoice>"
    End Function

    ''' <summary>
    ''' This seller party matches company 3 by registration number, and its name matches that
    ''' company as well.
    ''' </summary>
    Friend Shared Function Supplier As String
        Return "<Name>Supplier AS</Name><RegNumber>44444444</RegNumber>"
    End Function

    ''' <summary>Writes an E_Invoice file of the invoices and imports it; returns the plug-in.</summary>
    Friend Shared Function Import(Host As TestHost, Plugin As Mellaria.SAF.SAFPluginNET.ISAFImportExportNET, ParamArray Invoices() As String) As Mellaria.SAF.SAFPluginNET.ISAFImportExportNET
        ' Every call writes the same in.xml in the host folder and overwrites the previous file;
        ' the duplicate test reads its refusals from in.err beside it.
        Dim file As String = Path.Combine(Host.Folder, "in.xml")
        ' The footer count follows the number of invoices passed, while TotalAmount is fixed at 0
        ' in every file these tests write.
        IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""UTF-8""?><E_Invoice><Header><Date>2026-12-10</Date><FileId>F1</FileId><AppId>EARVE</AppId><Version>1.2</Version></Header>" &
                             String.Join("", Invoices) & "<Footer><TotalNumberInvoices>" & Invoices.Length & "</TotalNumberInvoices><TotalAmount>0</TotalAmount></Footer></E_Invoice>")
        Plugin.ImportData(Host.Connect, file)
        ' Returning the plug-in lets callers read its properties, such as Messages or EAKInvoices,
        ' through host.Value.
        Return Plugin
    End Function

    <Fact>
    Public Sub EachInvoiceBecomesAPurchaseInvoiceWithRowsPartnerTaxesAndBankAccount()
        Using host = EInvoiceImpTests.Host()
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("X-1", "S-100", Supplier()), Invoice("X-2", "S-101", Supplier()))
            Assert.Contains("Data import finished", host.Messages)
            Dim invoices = host.Connect.InitObject("PDInvoice", "", "", "ID")
            Assert.Equal(2, invoices.Count)
            ' The cursor starts on the first invoice by ID, so these fields belong to S-100.
            ' Partner 3 is the supplier, found by its registration number.
            Assert.Equal("S-100", invoices("SourceDocNo"))
            Assert.Equal(3L, invoices("IDPartner"))
            Assert.Equal(154.7, invoices("TotalAmount"), 6)
            ' Amount is 130 = 100 + 30 and TaxAmount is 24.7 = 22 + 2.70. Rounding to six places
            ' absorbs floating-point noise in the sums.
            Assert.Equal({130.0, 24.7}, {Math.Round(invoices("Amount"), 6), Math.Round(invoices("TaxAmount"), 6)})
            Assert.Equal("77", invoices("ReferenceNo"))
            ' The PayToAccount is stored as a bank account of company 3, and the invoice links to
            ' it through IDPartnerBAcc.
            Assert.Equal("EE382200221020145685", host.Scalar("select BankAccNo from GRBankAccount where ID=" & invoices("IDPartnerBAcc") & " and IDGRCompany=3"))
            ' These are the rows of the first invoice in ID order, each joined to its tax so the
            ' matched percent can be read.
            Dim rows = host.Connect.InitObject("select IDGRArticle, Amount, TaxAmount, T.TaxPercent from PDInvoiceRow R join GRTax T on T.ID=R.IDGRTax where IDPDInvoice=1 order by R.ID")
            ' SellerProductId A1 matches article 2 by code, and the 22% rate matches the percent
            ' of tax 1.
            Assert.Equal({2L, 100.0, 22.0, 22.0}, {rows("IDGRArticle"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
            rows.NextRec()
            ' ZZZ matches no article, so the row gets default article 1 from the E_Invoice
            ' GRArticle option.
            Assert.Equal({1L, 30.0, 2.7, 9.0}, {rows("IDGRArticle"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
        End Using
    End Sub

    <Fact>
    Public Sub PartnerIsFoundByCodeRegistrationNumberNameOrNameWithoutLegalFormElseTheDefault()
        Using host = EInvoiceImpTests.Host()
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"),
                   Invoice("1", "N1", "<UniqueCode>C4</UniqueCode><Name>Whatever</Name>"), Invoice("2", "N2", "<Name>Other name</Name><RegNumber>44444444</RegNumber>"),
                   Invoice("3", "N3", "<Name>Acme</Name>"), Invoice("4", "N4", "<Name>Acme OÜ</Name>"), Invoice("5", "N5", "<Name>Stranger OÜ</Name>"))
            ' N1 matches by UniqueCode C4 even though its name is unrelated. N2 matches by
            ' registration number despite a different name. N3 matches the exact name of company
            ' 4. N4 matches once its trailing legal form is dropped. N5 matches nothing and falls
            ' back to default partner 2.
            Assert.Equal({4L, 3L, 4L, 4L, 2L}, Enumerable.Range(1, 5).Select(Function(i) host.Scalar("select IDPartner from PDInvoice where SourceDocNo='N" & i & "'")))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownPartnerIsCreatedWithAddNewCompany()
        ' With AddNewCompany set, an unmatched seller is created as a new company instead of
        ' taking default partner 2.
        Using host = EInvoiceImpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AddNewCompany', '1')")
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("1", "N1", "<Name>Stranger OÜ</Name><RegNumber>55555555</RegNumber><ContactData><MailAddress><PostalAddress1>Road 5</PostalAddress1><City>Võru</City></MailAddress></ContactData>"))
            Dim company = host.Connect.InitObject("GRCompany", "", "ID=" & host.Scalar("select IDPartner from PDInvoice"))
            ' LocationAddr joins PostalAddress1 and City with a comma and a space.
            Assert.Equal({"Stranger OÜ", "55555555", "Road 5, Võru"}, {company("Name"), company("RegNo"), company("LocationAddr")})
        End Using
    End Sub

    <Fact>
    Public Sub DuplicatesWhateverTheirContentCodeAndUnknownCurrencyAreRefusedPerInvoiceIntoTheErrFile()
        Using host = EInvoiceImpTests.Host()
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("1", "S-100", Supplier()))
            ' This second plug-in has its callback cleared, and the refusals from its run are read
            ' from in.err.
            Dim plugin = host.Plugin("EInvoiceImp", "SAFType=PDInvoice")
            plugin.Callback = Nothing
            ' The three invoices are an exact repeat of S-100, the same repeat with an
            ' InvoiceContentCode added, and S-102 in a currency GRCurrency lacks, since only EUR
            ' is there.
            Import(host, plugin, Invoice("1", "S-100", Supplier()), Invoice("1", "S-100", Supplier()).Replace("<InvoiceNumber>", "<InvoiceContentCode>ARVE</InvoiceContentCode><InvoiceNumber>"), Invoice("2", "S-102", Supplier(), Currency:="XXX"))
            Dim log = File.ReadAllText(Path.Combine(host.Folder, "in.err"))
            ' Both repeats are refused as duplicates with one log line each, so adding a content
            ' code does not let a repeat through.
            Assert.Equal(2, log.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains("S-100") AndAlso l.Contains("There is already same document!")).Count())
            Assert.Contains("S-102", log.Split({vbLf}, StringSplitOptions.None).Single(Function(l) l.Contains("Document currency is missing!")))
            ' Only the document from the first import exists. Each invoice of the second run is
            ' refused on its own, and nothing from that run is saved.
            Assert.Equal(1L, host.Scalar("select count(*) from GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub FileThatBreaksTheSchemaIsRefusedWhole()
        Using host = EInvoiceImpTests.Host()
            ' The second invoice carries an element the schema does not allow, and KI=1 sends the
            ' outcome to the plug-in's Messages.
            Dim plugin = Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice", "KI=1"), Invoice("1", "S-100", Supplier()), Invoice("2", "S-101", Supplier(), Extra:="<Unknown/>"))
            Assert.Contains("Invalid XML structure!", host.Value(plugin, "Messages"))
            ' No document is saved, not even the valid first invoice, so a schema failure refuses
            ' the whole file.
            Assert.Equal(0L, host.Scalar("select count(*) from GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub KiPutsTheOutcomeInMessagesAndEakMapsInvoiceIdsToDocNo()
        Using host = EInvoiceImpTests.Host()
            ' X-2 uses an unknown currency, so only X-1 is imported.
            Dim plugin = Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice", "KI=1", "EAK=1"), Invoice("X-1", "S-100", Supplier()), Invoice("X-2", "S-102", Supplier(), Currency:="XXX"))
            Assert.Contains("Document currency is missing!", host.Value(plugin, "Messages"))
            ' With KI=1 the finish message does not reach the host callback.
            Assert.DoesNotContain("Data import finished", host.Messages)
            ' EAKInvoices is keyed by the invoiceId attribute and holds the DocNo given to each
            ' imported document.
            Dim map As Dictionary(Of String, String) = host.Value(plugin, "EAKInvoices")
            Assert.Equal(CStr(host.Scalar("select DocNo from GDocument")), map("X-1"))
            ' A refused invoice gets no entry.
            Assert.False(map.ContainsKey("X-2"))
        End Using
    End Sub

    <Fact>
    Public Sub CreditNoteRowsAreNegativeAndTheTotalDifferenceIsRounding()
        Using host = EInvoiceImpTests.Host()
            ' This CRE invoice has a TotalSum of 155.00, which differs from the rows' 154.70.
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("1", "C-1", Supplier(), "CRE", "155.00"))
            ' Credit-note rows are stored as negatives, so 100 + 30 net becomes −130.
            Assert.Equal(-130.0, host.Scalar("select sum(Amount) from PDInvoiceRow"))
            ' The document total follows TotalSum with its sign flipped.
            Assert.Equal(-155.0, host.Scalar("select TotalAmount from GDocument"), 6)
            ' The difference −155 − (−154.70) = −0.30 is kept as ApproxDifference.
            Assert.Equal(-0.3, host.Scalar("select ApproxDifference from GDocument"), 6)
        End Using
    End Sub

    <Fact>
    Public Sub GrossModeMovesVatIntoTheRowAmounts()
        ' IsBruto switches the rows to gross amounts.
        Using host = EInvoiceImpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'IsBruto', '1')")
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("1", "S-100", Supplier()))
            ' Each row keeps its VAT-inclusive total (122 and 32.70) with zero TaxAmount and no
            ' tax. The filter accepts IDGRTax as either null or 0, and group_concat lists the rows
            ' in ID order.
            Assert.Equal("122.0,32.7", host.Scalar("select group_concat(Amount) from (select Amount from PDInvoiceRow where TaxAmount=0 and ifnull(IDGRTax,0)=0 order by ID)"))
        End Using
    End Sub

    <Fact>
    Public Sub SalesInvoicesTakeTheBuyerAndDraftsTheirRowsInGDDraftRow()
        Using host = EInvoiceImpTests.Host("insert into GRCompany (Code, Name, RegNo) values ('BUY', 'Buyer AS', '66666666')")
            ' The buyer is replaced with the new company, while the seller stays the supplier.
            Import(host, host.Plugin("EInvoiceImp", "SAFType=SDInvoice"), Invoice("1", "S-1", Supplier()).Replace("<BuyerParty><Name>Our OÜ</Name><RegNumber>11111111</RegNumber>", "<BuyerParty><Name>Buyer AS</Name><RegNumber>66666666</RegNumber>"))
            ' A sales invoice takes its partner from BuyerParty rather than SellerParty, so it
            ' gets company 5.
            Assert.Equal(5L, host.Scalar("select IDPartner from SDInvoice"))
            ' The second import into the same host creates a purchase draft.
            Import(host, host.Plugin("EInvoiceImp", "SAFType=GDDPurchase"), Invoice("2", "D-1", Supplier()))
            Dim draft = host.Scalar("select ID from GDDPurchase")
            ' Both rows are in GDDraftRow, with IDDoc and IDGDDraft each pointing at the draft.
            Assert.Equal(2L, host.Scalar("select count(*) from GDDraftRow where IDDoc=" & draft & " and IDGDDraft=" & draft))
            Assert.Equal(154.7, host.Scalar("select TotalAmount from GDDPurchase"), 6)
        End Using
    End Sub

    <Fact>
    Public Sub SavePdfToDatabaseStoresTheAttachmentAndLinksIt()
        Using host = EInvoiceImpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'SavePDFToDatabase', '1')")
            ' This is the Base64 of 13 ASCII bytes, matching the FileSize given in the attachment.
            Dim pdf = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%PDF-1.4 test"))
            Import(host, host.Plugin("EInvoiceImp", "SAFType=PDInvoice"), Invoice("1", "S-100", Supplier(), Extra:="<AttachmentFile><FileName>a.pdf</FileName><FileBase64>" & pdf & "</FileBase64><FileSize>13</FileSize></AttachmentFile>"))
            ' The decoded bytes are stored in SAFFile, and the document links to them through
            ' IDSAFFile.
            Assert.Equal("%PDF-1.4 test", Text.Encoding.ASCII.GetString(host.Scalar("select F.FileData from SAFFile F join GDocument D on D.IDSAFFile=F.ID")))
        End Using
    End Sub

End Class
