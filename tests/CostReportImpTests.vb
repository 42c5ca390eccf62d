Imports System.IO

Public Class CostReportImpTests

    ''' <summary>A cost report of our company for the recipient, with a hotel invoice of the supplier at 9% and a taxi invoice at 22%.</summary>
    Private Shared Function Report(Optional Type As String = "COST_REPORT_TYPE_TRAVEL", Optional Recipient As String = "<Name>Jaan Tamm</Name>", Optional Currency As String = "EUR", Optional InvoiceType As String = "DEB", Optional Count As String = "<TotalNumberCostReports>1</TotalNumberCostReports>") As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><E_CostReport><CostReport id=""CR-1"" type=""" & Type & """>" &
            "<CostReportParties><SellerParty><Name>Our OÜ</Name><RegNumber>11111111</RegNumber></SellerParty><RecipientParty>" & Recipient & "</RecipientParty></CostReportParties>" &
            "<CostReportInformation><CostReportDate>2026-12-08</CostReportDate></CostReportInformation><CostReportSumGroup><Currency>" & Currency & "</Currency><TotalSum>139.50</TotalSum></CostReportSumGroup>" &
            "<TravelExtra><TravelInformation beginDate=""2026-12-01"" endDate=""2026-12-03"" allowance=""50.00""><Purpose>Fair</Purpose><Destination country=""FI""><City>Helsinki</City></Destination></TravelInformation></TravelExtra>" &
            "<Invoice><InvoiceParties><SellerParty><Name>Supplier AS</Name><RegNumber>44444444</RegNumber></SellerParty></InvoiceParties><InvoiceInformation><Type type=""" & InvoiceType & """/><InvoiceNumber>H-1</InvoiceNumber><InvoiceDate>2026-12-02</InvoiceDate></InvoiceInformation>" &
            "<InvoiceItem><InvoiceItemGroup><ItemEntry><Description>Hotel</Description><VAT><SumBeforeVAT>100.00</SumBeforeVAT><VATRate>9</VATRate><VATSum>9.00</VATSum><Currency>EUR</Currency></VAT></ItemEntry></InvoiceItemGroup></InvoiceItem></Invoice>" &
            "<Invoice><InvoiceParties><SellerParty><Name>Supplier AS</Name></SellerParty></InvoiceParties><InvoiceInformation><Type type=""" & InvoiceType & """/><InvoiceNumber>T-7</InvoiceNumber><InvoiceDate>2026-12-03</InvoiceDate></InvoiceInformation>" &
            "<InvoiceItem><InvoiceItemGroup><ItemEntry><Description>Widget</Description><VAT><SumBeforeVAT>25.00</SumBeforeVAT><VATRate>22</VATRate><VATSum>5.50</VATSum><Currency>EUR</Currency></VAT></ItemEntry></InvoiceItemGroup></InvoiceItem></Invoice>" &
            "</CostReport><Footer>" & Count & "</Footer></E_CostReport>"
    End Function

    Private Shared Function Import(Host As TestHost, Xml As String, ParamArray Properties() As String) As Mellaria.SAF.SAFPluginNET.ISAFImportExportNET
        Dim file As String = Path.Combine(Host.Folder, "cost.xml")
        IO.File.WriteAllText(file, Xml)
        Dim plugin = Host.Plugin("CostReportImp", {"SAFType=PDInvoice"}.Concat(Properties).ToArray())
        plugin.ImportData(Host.Connect, file)
        Return plugin
    End Function

    <Fact>
    Public Sub TravelReportBecomesOneDocumentWithARowPerItemAndTheAllowance()
        Using host = EInvoiceImpTests.Host("insert into GRArticle (Code, Name, ArticleType, IDGRUnit) values ('ALW', 'Allowance', 'S', 1)",
                                           "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AllowanceArticle', '4')")
            Import(host, Report())
            Assert.Contains("Data import finished", host.Messages)
            Dim document = host.Connect.InitObject("PDInvoice")
            Assert.Equal({1L, "Jaan Tamm", "CR-1"}, {document("IDGRCompany"), document("PartnerName"), document("ExternalID")})
            Assert.StartsWith("Fair FI Helsinki", CStr(document("Explanation")))
            Assert.Equal(189.5, document("TotalAmount"), 6)
            Dim rows = host.Connect.InitObject("select R.Explanation, R.SourceDocNo, R.Amount, R.TaxAmount, T.TaxPercent, R.IDGRArticle from PDInvoiceRow R left join GRTax T on T.ID=R.IDGRTax order by R.ID")
            Assert.Equal({"Hotel", "H-1", 100.0, 9.0, 9.0}, {rows("Explanation"), rows("SourceDocNo"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
            rows.NextRec()
            Assert.Equal({"Widget", "T-7", 25.0, 5.5, 22.0}, {rows("Explanation"), rows("SourceDocNo"), rows("Amount"), rows("TaxAmount"), rows("TaxPercent")})
            rows.NextRec()
            Assert.Equal({4L, 50.0}, {rows("IDGRArticle"), rows("Amount")})
        End Using
    End Sub

    <Fact>
    Public Sub CreditInvoiceRowsOfAPositiveReportAreNegative()
        Using host = EInvoiceImpTests.Host()
            Import(host, Report(Type:="COST_REPORT_TYPE_OTHER", InvoiceType:="CRE"))
            Assert.Equal(-125.0, host.Scalar("select sum(Amount) from PDInvoiceRow"))
            Assert.Equal("", host.Scalar("select Explanation from GDocument"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownRecipientIsCreatedWithAddNewCompanyElseTheDefault()
        Using host = EInvoiceImpTests.Host()
            Import(host, Report())
            Assert.Equal(2L, host.Scalar("select IDPartner from GDocument"))
            host.Connect.Run("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AddNewCompany', '1')")
            Import(host, Report(Recipient:="<Name>Mari Maasikas</Name><RegNumber>48001010000</RegNumber>"))
            Assert.Equal("48001010000", host.Scalar("select C.RegNo from GDocument D join GRCompany C on C.ID=D.IDPartner where D.ID=2"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingCurrencyAndMissingCountAreReported()
        Using host = EInvoiceImpTests.Host()
            Dim plugin = Host.Plugin("CostReportImp", "SAFType=PDInvoice")
            plugin.Callback = Nothing
            File.WriteAllText(Path.Combine(host.Folder, "cost.xml"), Report(Currency:="XXX"))
            plugin.ImportData(host.Connect, Path.Combine(host.Folder, "cost.xml"))
            Assert.Contains("Document currency is missing!", File.ReadAllText(Path.Combine(host.Folder, "cost.err")))
            Assert.Contains("Invalid XML structure", host.Value(Import(host, Report(Count:=""), "KI=1"), "Messages"))
            Assert.Equal(0L, host.Scalar("select count(*) from GDocument"))
        End Using
    End Sub

End Class
