Imports System.IO

''' <summary>
''' Imports E_CostReport files with the CostReportImp plug-in, using the database and host built by
''' EInvoiceImpTests.Host, and checks the purchase documents and rows that result.
''' </summary>
Public Class CostReportImpTests

    ''' <summary>A cost report of our company for the recipient, with a hotel invoice of the supplier at 9% and a taxi invoice at 22%, or the given Invoice elements.</summary>
    Private Shared Function Report(Optional Type As String = "COST_REPORT_TYPE_TRAVEL", Optional Recipient As String = "<Name>Jaan Tamm</Name>", Optional Currency As String = "EUR", Optional InvoiceType As String = "DEB", Optional Count As String = "<TotalNumberCostReports>1</TotalNumberCostReports>", Optional Invoices As String = Nothing) As String
        ' With the default arguments, the two invoices hold 100.00 + 9.00 and 25.00 + 5.50, which
        ' add up to the TotalSum of 139.50, and TravelInformation adds an allowance of 50.00.
        ' Invoices replaces both Invoice elements. Count:="" leaves the Footer empty. The second
        ' default invoice's seller has no RegNumber.
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><E_CostReport><CostReport id=""CR-1"" type=""" & Type & """>" &
            "<CostReportParties><SellerParty><Name>Our OÜ</Name><RegNumber>11111111</RegNumber></SellerParty><RecipientParty>" & Recipient & "</RecipientParty></CostReportParties>" &
            "<CostReportInformation><CostReportDate>2026-12-08</CostReportDate></CostReportInformation><CostReportSumGroup><Currency>" & Currency & "</Currency><TotalSum>139.50</TotalSum></CostReportSumGroup>" &
            "<TravelExtra><TravelInformation beginDate=""2026-12-01"" endDate=""2026-12-03"" allowance=""50.00""><Purpose>Fair</Purpose><Destination country=""FI""><City>Helsinki</City></Destination></TravelInformation></TravelExtra>" &
            If(Invoices, "<Invoice><InvoiceParties><SellerParty><Name>Supplier AS</Name><RegNumber>44444444</RegNumber></SellerParty></InvoiceParties><InvoiceInformation><Type type=""" & InvoiceType & """/><InvoiceNumber>H-1</InvoiceNumber><InvoiceDate>2026-12-02</InvoiceDate></InvoiceInformation>" &
            "<InvoiceItem><InvoiceItemGroup><ItemEntry><Description>Hotel</Description><VAT><SumBeforeVAT>100.00</SumBeforeVAT><VATRate>9</VATRate><VATSum>9.00</VATSum><Currency>EUR</Currency></VAT></ItemEntry></InvoiceItemGroup></InvoiceItem></Invoice>" &
            "<Invoice><InvoiceParties><SellerParty><Name>Supplier AS</Name></SellerParty></InvoiceParties><InvoiceInformation><Type type=""" & InvoiceType & """/><InvoiceNumber>T-7</InvoiceNumber><InvoiceDate>2026-12-03</InvoiceDate></InvoiceInformation>" &
            "<InvoiceItem><InvoiceItemGroup><ItemEntry><Description>Widget</Description><VAT><SumBeforeVAT>25.00</SumBeforeVAT><VATRate>22</VATRate><VATSum>5.50</VATSum><Currency>EUR</Currency></VAT></ItemEntry></InvoiceItemGroup></InvoiceItem></Invoice>") &
            "</CostReport><Footer>" & Count & "</Footer></E_CostReport>"
    End Function

    ''' <summary>An Invoice element of the seller with the given ItemEntry elements.</summary>
    Private Shared Function Invoice(Seller As String, ParamArray Items() As String) As String
        ' Each item string is wrapped in its own ItemEntry with the description "Item", so an
        ' empty string gives an entry with no VAT block at all.
        Return "<Invoice><InvoiceParties><SellerParty>" & Seller & "</SellerParty></InvoiceParties><InvoiceInformation><Type type=""DEB""/><InvoiceNumber>N</InvoiceNumber><InvoiceDate>2026-12-02</InvoiceDate></InvoiceInformation>" &
            "<InvoiceItem><InvoiceItemGroup>" & String.Join("", Items.Select(Function(item) "<ItemEntry><Description>Item</Description>" & item & "</ItemEntry>")) & "</InvoiceItemGroup></InvoiceItem></Invoice>"
    End Function

    ''' <summary>
    ''' The XML is written to cost.xml in the host's folder before each import, so consecutive
    ''' imports in one test overwrite it. Extra properties follow SAFType=PDInvoice, and the
    ''' GDDPurchase test relies on a later SAFType taking effect.
    ''' </summary>
    Private Shared Function Import(Host As TestHost, Xml As String, ParamArray Properties() As String) As Mellaria.SAF.SAFPluginNET.ISAFImportExportNET
        Dim file As String = Path.Combine(Host.Folder, "cost.xml")
        IO.File.WriteAllText(file, Xml)
        Dim plugin = Host.Plugin("CostReportImp", {"SAFType=PDInvoice"}.Concat(Properties).ToArray())
        plugin.ImportData(Host.Connect, file)
        Return plugin
    End Function

    <Fact>
    Public Sub TravelReportBecomesOneDocumentWithARowPerItemAndTheAllowance()
        ' The AllowanceArticle option names article 4, which the third row is expected to carry,
        ' so the Allowance article inserted here must end up with ID 4 on top of the base data.
        Using host = EInvoiceImpTests.Host("insert into GRArticle (Code, Name, ArticleType, IDGRUnit) values ('ALW', 'Allowance', 'S', 1)",
                                           "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AllowanceArticle', '4')")
            Import(host, Report())
            Assert.Contains("Data import finished", host.Messages)
            Dim document = host.Connect.InitObject("PDInvoice")
            ' The recipient's Name becomes PartnerName, and the id attribute of CostReport becomes
            ' ExternalID.
            Assert.Equal({1L, "Jaan Tamm", "CR-1"}, {document("IDGRCompany"), document("PartnerName"), document("ExternalID")})
            ' The explanation starts with the Purpose, the destination country attribute and the
            ' City, joined by spaces.
            Assert.StartsWith("Fair FI Helsinki", CStr(document("Explanation")))
            ' 100 + 9 + 25 + 5.5 gives 139.5 for the items with their VAT, and the 50 allowance
            ' brings it to 189.5, checked to 6 decimal places.
            Assert.Equal(189.5, document("TotalAmount"), 6)
            Dim rows = host.Connect.InitObject("select R.Explanation, R.SourceDocNo, R.Amount, R.TaxAmount, T.TaxPercent, R.IDGRArticle from PDInvoiceRow R left join GRTax T on T.ID=R.IDGRTax order by R.ID")
            ' Each ItemEntry gives one row. Description becomes Explanation, InvoiceNumber becomes
            ' SourceDocNo, SumBeforeVAT becomes Amount and VATSum becomes TaxAmount, and VATRate
            ' is matched to the GRTax row with that percent.
            Assert.Equal({"Hotel", "H-1", 100.0, 9.0, 9.0}, {rows("Explanation"), rows("SourceDocNo"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
            rows.NextRec()
            Assert.Equal({"Widget", "T-7", 25.0, 5.5, 22.0}, {rows("Explanation"), rows("SourceDocNo"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
            rows.NextRec()
            ' After the item rows comes a row for the allowance attribute (50.00), placed on the
            ' article named by AllowanceArticle.
            Assert.Equal({4L, 50.0}, {rows("IDGRArticle"), rows("Amount")})
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseDraftRowsAndTheAllowanceLandInGDDraftRow()
        Using host = EInvoiceImpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AllowanceArticle', '1')")
            Import(host, Report(), "SAFType=GDDPurchase", "KI=1")
            ' The purchase draft gets the same three rows (two items and the allowance) and the
            ' same 189.5 total as the PDInvoice case, this time with article 1 as the allowance
            ' article.
            Assert.Equal({3L, 189.5}, {host.Scalar("select count(*) from GDDraftRow where IDGDDraft=1"), host.Scalar("select TotalAmount from GDDPurchase")})
        End Using
    End Sub

    <Fact>
    Public Sub EachInvoiceHasItsOwnSellerAndEachItemItsOwnTaxAndAmount()
        Using host = EInvoiceImpTests.Host()
            ' In the first invoice, item one has no VATRate but has an eakVatCode reserve of 9,
            ' item two is at 22%, and item three is empty. The second invoice's seller has only a
            ' name.
            Import(host, Report(Invoices:=Invoice("<Name>Supplier AS</Name><RegNumber>44444444</RegNumber>",
                                                  "<ItemReserve extensionId=""eakVatCode""><InformationContent>9</InformationContent></ItemReserve><VAT><SumBeforeVAT>100.00</SumBeforeVAT><Currency>EUR</Currency></VAT>",
                                                  "<VAT><SumBeforeVAT>20.00</SumBeforeVAT><VATRate>22</VATRate><VATSum>4.40</VATSum><Currency>EUR</Currency></VAT>", "") &
                                          Invoice("<Name>Acme</Name>", "<VAT><SumBeforeVAT>25.00</SumBeforeVAT><VATRate>22</VATRate><Currency>EUR</Currency></VAT>")))
            Dim rows = host.Connect.InitObject("select R.IDGRCompany, R.Amount, T.TaxPercent from PDInvoiceRow R left join GRTax T on T.ID=R.IDGRTax order by R.ID")
            Dim found As New List(Of Object)
            Do While Not rows.EOF
                found.AddRange({rows("IDGRCompany"), rows("Amount"), rows("TaxPercent")})
                rows.NextRec()
            Loop
            ' Reading in row order: 100 at 9% is taken from the eakVatCode reserve. 20 at 22%
            ' comes next. The empty item gives amount 0 with no tax, so the left join yields
            ' Nothing. Those three rows belong to company 3, and the other seller's 25 at 22%
            ' belongs to company 4.
            Assert.Equal({3L, 100.0, 9.0, 3L, 20.0, 22.0, 3L, 0.0, Nothing, 4L, 25.0, 22.0}, found.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub CreditInvoiceRowsOfAPositiveReportAreNegative()
        Using host = EInvoiceImpTests.Host()
            ' CRE turns every row negative: −(100 + 25) = −125. Only SumBeforeVAT reaches Amount.
            ' With the OTHER report type, no travel text is written into the document's
            ' Explanation.
            Import(host, Report(Type:="COST_REPORT_TYPE_OTHER", InvoiceType:="CRE"))
            Assert.Equal(-125.0, host.Scalar("select sum(Amount) from PDInvoiceRow"))
            Assert.Equal("", host.Scalar("select Explanation from GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownRecipientIsCreatedWithAddNewCompanyElseTheDefault()
        Using host = EInvoiceImpTests.Host()
            Import(host, Report())
            ' Without AddNewCompany, a recipient with no match is booked to partner 2. After the
            ' option is set, the second import's recipient gets a company row carrying its
            ' RegNumber, and document 2 points to it.
            Assert.Equal(2L, host.Scalar("select IDPartner from GDocument"))
            host.Connect.Run("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AddNewCompany', '1')")
            Import(host, Report(Recipient:="<Name>Mari Maasikas</Name><RegNumber>48001010000</RegNumber>"))
            Assert.Equal("48001010000", host.Scalar("select C.RegNo from GDocument D join GRCompany C on C.ID=D.IDPartner where D.ID=2"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingCurrencyMissingCountAndMalformedFilesAreReported()
        Using host = EInvoiceImpTests.Host()
            Dim plugin = Host.Plugin("CostReportImp", "SAFType=PDInvoice")
            ' With no callback, the error text goes to cost.err beside the imported file. A
            ' currency the database does not know counts as missing.
            plugin.Callback = Nothing
            File.WriteAllText(Path.Combine(host.Folder, "cost.xml"), Report(Currency:="XXX"))
            plugin.ImportData(host.Connect, Path.Combine(host.Folder, "cost.xml"))
            Assert.Contains("Document currency is missing!", File.ReadAllText(Path.Combine(host.Folder, "cost.err")))
            ' Dropping TotalNumberCostReports makes the structure invalid. With KI=1 the message
            ' is read from the plug-in's own Messages value.
            Assert.Contains("Invalid XML structure", host.Value(Import(host, Report(Count:=""), "KI=1"), "Messages"))
            ' Removing the closing root tag makes the XML malformed. The count after it confirms
            ' that none of the three failed imports left a document behind.
            Import(host, Report().Replace("</E_CostReport>", ""))
            Assert.Contains(host.Messages, Function(text) text.StartsWith("Invalid XML structure!"))
            Assert.Equal(0L, host.Scalar("select count(*) from GDocument"))
            ' Without the Owner option the import stops with its own message and never reports
            ' that it finished.
            host.Connect.Run("delete from SAFOption where Category='Owner'")
            Import(host, Report())
            Assert.Contains(host.Messages, Function(text) text.StartsWith("Owner data missing!"))
            Assert.DoesNotContain("Data import finished", host.Messages)
        End Using
    End Sub

End Class
