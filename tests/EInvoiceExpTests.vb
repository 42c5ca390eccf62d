Imports System.Xml.Linq

''' <summary>
''' Exports sales invoices and consignments with the EInvoiceExp plug-in and reads the E_Invoice XML
''' back to check parties, sums, rows, payment data and file splitting.
''' </summary>
Public Class EInvoiceExpTests

    ''' <summary>An owner with two bank accounts, two partners, one without a registration number,
    ''' invoices 1 and 2 with rows at 22% and 9%, invoice 3 to the partner without one, credit
    ''' invoice 4 of invoice 1.</summary>
    Friend Shared Function Host(ParamArray More() As String) As TestHost
        ' Companies 1 to 3 are the owner, a partner and a partner with no RegNo. Invoice 1 is 100
        ' at 22% plus 10 at 9%: 110 + 22.9 = 132.9. Invoice 2 is 61, invoice 3 is 12.2, and credit
        ' invoice 4 is −12.2. GDocRel links invoice 4 to invoice 1. Account 1 is an IBAN and
        ' account 2 is not.
        Return New TestHost({
            "insert into SAFOption (Category, Name, OptValue) values ('Owner', 'GRCompany', '1'), ('StoredProcs', 'ExportEInvoiceXML', '0')",
            "insert into GRCurrency (Code) values ('EUR')",
            "insert into GRBank (Code, Name, CorrespAccount) values ('22', 'Swedbank', 'HABAEE2X'), ('10', 'SEB', 'EEUHEE2X')",
            "insert into GRCompany (Code, Name, RegNo, TaxOfficeCode, LocationAddr, LocationCity) values ('OUR', 'Our OÜ', '11111111', 'EE111', 'Main 1', 'Tallinn'), ('P1', 'One AS', '22222222', 'EE222', 'Street 2', 'Tartu'), ('NR', 'No Reg OÜ', '', '', '', '')",
            "insert into GRBankAccount (IDGRCompany, IDGRBank, BankAccNo, Name, IsDefault, ShowInReport) values (1, 1, 'EE382200221020145685', 'Main account', 1, 1), (1, 2, '10220034796011', 'Second account', 0, 1)",
            "insert into GRTax (TaxPercent) values (22), (9)",
            "insert into GRUnit (Code) values ('pcs')",
            "insert into GRArticle (Code, Name, IDGRUnit) values ('A1', 'Widget', 1), ('B2', 'Book', 1)",
            "insert into GDocument (RefType, SourceDocNo, ReferenceNo, DocDate, PromptDate, IDPartner, IDGRCompany, PartnerName, CompanyName, IDGRCurrency, TotalAmount, TotalAmountBase, IDOwner) values " &
            "('SDInvoice', 'INV-1', '1234', '2026-12-01', '2026-12-15', 2, 2, 'One AS', 'One AS', 1, 132.9, 132.9, 1), ('SDInvoice', 'INV-2', '', '2026-12-02', '2026-12-16', 2, 2, 'One AS', 'One AS', 1, 61, 61, 1), " &
            "('SDInvoice', 'INV-3', '', '2026-12-03', '2026-12-17', 3, 3, 'No Reg OÜ', 'No Reg OÜ', 1, 12.2, 12.2, 1), ('SDInvoice', 'CRE-4', '', '2026-12-04', '2026-12-18', 2, 2, 'One AS', 'One AS', 1, -12.2, -12.2, 1)",
            "insert into L_SDInvoice (IDRef) values (1), (2), (3), (4)",
            "insert into GDocRel (IDPrevDoc, IDNextDoc) values (1, 4)",
            "insert into SDInvoiceRow (IDSDInvoice, IDDoc, IDGRArticle, Quantity, BaseQuantity, Price, Amount, TaxAmount, IDGRTax, IDGRUnit) values " &
            "(1, 1, 1, 2, 2, 50, 100, 22, 1, 1), (1, 1, 2, 1, 1, 10, 10, 0.9, 2, 1), (2, 2, 1, 1, 1, 50, 50, 11, 1, 1), (3, 3, 1, 1, 1, 10, 10, 2.2, 1, 1), (4, 4, 1, -1, -1, 10, -10, -2.2, 1, 1)",
            "insert into GDTax (IDGDocument, IDGRTax, Amount, TaxAmount) values (1, 1, 100, 22), (1, 2, 10, 0.9), (2, 1, 50, 11), (3, 1, 10, 2.2), (4, 1, -10, -2.2)"}.Concat(More).ToArray())
    End Function

    ''' <summary>
    ''' Only the Invoice children of the root are returned, leaving out Header and Footer.
    ''' </summary>
    Private Shared Function Invoices(Xml As String) As List(Of XElement)
        Return XDocument.Parse(Xml).Root.Elements("Invoice").ToList()
    End Function

    <Fact>
    Public Sub SelectedInvoicesBecomeOneValidatedFileWithPartiesSumsRowsAndPayment()
        Using host = EInvoiceExpTests.Host()
            Dim plugin = host.Plugin("EInvoiceExp")
            Dim file = XDocument.Parse(host.Export(plugin, "SDInvoice", {1, 2}))
            Dim invoice = file.Root.Elements("Invoice").First()
            Assert.Equal("1", invoice.Attribute("invoiceId").Value)
            Assert.Equal("Our OÜ", invoice.Element("InvoiceParties").Element("SellerParty").Element("Name").Value)
            ' Each bank account of the owner gives an AccountInfo, default first. The second
            ' number is not an IBAN, and CheckIBAN gives an empty string for such a number, so its
            ' IBAN element is empty.
            Assert.Equal({"EE382200221020145685", ""}, invoice.Element("InvoiceParties").Element("SellerParty").Elements("AccountInfo").Select(Function(e) e.Element("IBAN").Value))
            Assert.Equal("22222222", invoice.Element("InvoiceParties").Element("BuyerParty").Element("RegNumber").Value)
            ' 110.00 is the sum of the two rows before VAT (100 + 10). The VAT groups follow
            ' ascending rate, 9 then 22.
            Assert.Equal("110.00", invoice.Element("InvoiceSumGroup").Element("InvoiceSum").Value)
            Assert.Equal({"9.00", "22.00"}, invoice.Element("InvoiceSumGroup").Elements("VAT").Select(Function(e) e.Element("VATRate").Value))
            Assert.Equal({"A1", "B2"}, invoice.Descendants("ItemEntry").Select(Function(e) e.Element("SellerProductId").Value))
            ' The payment total includes VAT, 110 + 22 + 0.9 = 132.90, and is paid to the default
            ' account.
            Assert.Equal("132.90", invoice.Element("PaymentInfo").Element("PaymentTotalSum").Value)
            Assert.Equal("EE382200221020145685", invoice.Element("PaymentInfo").Element("PayToAccount").Value)
            Assert.Equal("2", file.Root.Element("Footer").Element("TotalNumberInvoices").Value)
            ' FileIDs and ErrorIDs hold one comma-joined entry per output file. With one file,
            ' both invoices share an entry and no errors are recorded. Each exported invoice is
            ' then stamped with EInvoiceTS.
            Assert.Equal({"1,2"}, host.Value(plugin, "FileIDs"))
            Assert.Equal({""}, host.Value(plugin, "ErrorIDs"))
            Assert.Contains("Data export finished", host.Messages)
            Assert.Equal(2L, host.Scalar("select count(*) from L_SDInvoice where EInvoiceTS is not null"))
        End Using
    End Sub

    <Fact>
    Public Sub PartnerWithoutRegistrationNumberStopsTheExportUnlessFilesAreSplit()
        Using host = EInvoiceExpTests.Host()
            ' Invoice 3's partner has an empty RegNo, so the export as a whole gives Nothing and a
            ' message naming the document.
            Assert.Null(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {3}))
            Assert.Contains(host.Messages, Function(m) m.StartsWith("INV-3: Customer registration no is empty!"))

            ' With one invoice per file, the failure stays in its own file: invoice 3 goes to the
            ' first ErrorIDs entry and invoice 4 is exported in the second file. The error is also
            ' logged in SAFLog against record 3.
            host.Connect.Run("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'FileDocCount', '1')")
            Dim plugin = host.Plugin("EInvoiceExp")
            host.Export(plugin, "SDInvoice", {3, 4})
            Assert.Equal({"3", ""}, host.Value(plugin, "ErrorIDs"))
            Assert.Equal({"", "4"}, host.Value(plugin, "FileIDs"))
            Assert.Single(Invoices(IO.File.ReadAllText(host.Value(plugin, "FileNames")(1))))
            Assert.Equal(1L, host.Scalar("select count(*) from SAFLog where RecID=3 and Description like '%registration no is empty%'"))
        End Using
    End Sub

    <Fact>
    Public Sub CreditInvoiceIsTypeCreWithItsSourceInvoice()
        Using host = EInvoiceExpTests.Host()
            ' Invoice 4 is negative and follows invoice 1 in GDocRel, so it is exported with type
            ' CRE and INV-1 as its SourceInvoice.
            Dim type = Invoices(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {4}))(0).Element("InvoiceInformation").Element("Type")
            Assert.Equal("CRE", type.Attribute("type").Value)
            Assert.Equal("INV-1", type.Element("SourceInvoice").Value)
        End Using
    End Sub

    <Fact>
    Public Sub LastRowTakesTheVatDifferenceToTheInvoiceTotal()
        ' The rows carry 22 + 0.9 of VAT on 110, which gives 132.9. Raising the total to 132.95
        ' leaves 0.05, which goes into the last row's VAT: 0.9 + 0.05 = 0.95.
        Using host = EInvoiceExpTests.Host("update GDocument set TotalAmount=132.95 where ID=1")
            Dim rows = Invoices(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {1}))(0).Descendants("ItemEntry").ToList()
            Assert.Equal("22.00", rows(0).Element("VAT").Element("VATSum").Value)
            Assert.Equal("0.95", rows(1).Element("VAT").Element("VATSum").Value)
        End Using
    End Sub

    <Fact>
    Public Sub FileDocCountSplitsIntoNumberedFiles()
        ' FileDocCount 1 gives one file per invoice, numbered with two digits in the order of the
        ' IDs passed. The credit invoice 4 lands in the third file.
        Using host = EInvoiceExpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'FileDocCount', '1')")
            Dim plugin = host.Plugin("EInvoiceExp")
            host.Export(plugin, "SDInvoice", {1, 2, 4})
            Dim names As String() = host.Value(plugin, "FileNames")
            Assert.Equal({"out_01.xml", "out_02.xml", "out_03.xml"}, names.Select(Function(n) IO.Path.GetFileName(n)))
            Assert.Equal({"1", "2", "4"}, names.Select(Function(n) Invoices(IO.File.ReadAllText(n)).Single().Attribute("invoiceId").Value))
            Assert.Equal({"1", "2", "4"}, host.Value(plugin, "FileIDs"))
            Assert.Equal({"", "", ""}, host.Value(plugin, "ErrorIDs"))
        End Using
    End Sub

    <Fact>
    Public Sub AskedBankAccountIsTheOneExportedAndCancelStopsTheExport()
        ' The answer chooses the account by its name, and only that account's number is exported.
        ' A Nothing answer cancels, and the export then gives Nothing.
        Using host = EInvoiceExpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AskBankAccountOnExport', '1')")
            host.Answer = "Second account"
            Dim seller = Invoices(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {1}))(0).Element("InvoiceParties").Element("SellerParty")
            Assert.Equal({"10220034796011"}, seller.Elements("AccountInfo").Select(Function(e) e.Element("AccountNumber").Value))
            host.Answer = Nothing
            Assert.Null(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {1}, "cancelled.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub ContractBalanceIsThePartnersUnpaidOtherInvoices()
        ' Giving company 3 a RegNo lets invoice 3 export. Voucher 5 is an incoming payment of 100
        ' against invoice 1.
        Using host = EInvoiceExpTests.Host("insert into GRDocSeries (Code) values ('A')", "update GDocument set IDGRDocSeries=1", "update GRCompany set RegNo='33333333' where ID=3",
                                           "insert into GDocument (RefType, DocDate) values ('VDVoucher', '2026-12-05')", "insert into L_VDVoucher (IDRef, IsOutgo) values (5, 0)",
                                           "insert into VDVoucherRow (IDVDVoucher, IDSourceDoc, AmountBase) values (5, 1, 100)")
            Dim sums = Invoices(host.Export(host.Plugin("EInvoiceExp", "EKKTContractBalance=1"), "SDInvoice", {2, 3})).Select(Function(e) e.Element("InvoiceSumGroup")).ToList()
            ' The balance takes partner 2's other invoices, leaving out invoice 2 itself: 132.9 −
            ' 100 paid − 12.2 credit = 20.70. Invoice 3's partner has no other invoice, so it gets
            ' no Balance element.
            Assert.Equal("20.70", sums(0).Element("Balance").Element("BalanceEnd").Value)
            Assert.Null(sums(1).Element("Balance"))
        End Using
    End Sub

    <Fact>
    Public Sub DeliveryPartyOfTheOwnerReadsTheOwnerCompany()
        ' Owner.LocationAddr takes the address field of the owner company ("Main 1"). Naming a
        ' field that does not exist drops the DeliveryParty element rather than failing.
        Using host = EInvoiceExpTests.Host("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'DeliveryParty', 'Owner.LocationAddr')")
            Dim delivery = Invoices(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {1}))(0).Element("InvoiceParties").Element("DeliveryParty")
            Assert.Equal("Main 1", delivery.Descendants("PostalAddress1").Single().Value)
            host.Connect.Run("update SAFUserOption set OptValue='Owner.NoSuchField' where Name='DeliveryParty'")
            Assert.Null(Invoices(host.Export(host.Plugin("EInvoiceExp"), "SDInvoice", {1}, "unknown.xml"))(0).Element("InvoiceParties").Element("DeliveryParty"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsignmentExportsItsLinkedInvoiceWithStoreDiscounts()
        ' Consignment 10 is linked to invoice 1, and 11 has no invoice. Its store rows cost 110
        ' against 100 and 10 against 10.
        Using host = EInvoiceExpTests.Host("insert into GDocument (ID, RefType, SourceDocNo, DocDate, IDGRCompany) values (10, 'SDConsignmD', 'CON-10', '2026-12-01', 2), (11, 'SDConsignmD', 'CON-11', '2026-12-01', 2)",
                                            "insert into L_SDConsignmD (IDRef, IDSDInvoice) values (10, 1), (11, null)",
                                            "insert into DDStoreDRow (IDGDocument, IDDoc, IDGRArticle, Quantity, BaseQuantity, Price, Amount, TaxAmount, Cost, IDGRTax, IDGRUnit) values (10, 10, 1, 2, 2, 50, 100, 22, 110, 1, 1), (10, 10, 2, 1, 1, 10, 10, 0.9, 10, 2, 1)")
            Dim invoice = Invoices(host.Export(host.Plugin("EInvoiceExp", "ZensadexExport=1"), "SDConsignmD", {10})).Single()
            Assert.Equal("INV-1", invoice.Element("InvoiceInformation").Element("InvoiceNumber").Value)
            ' With ZensadexExport, the first row's cost above its amount, 110 − 100, gives one
            ' Addition of 10.00. The second row adds nothing, and consignment 11 cannot be
            ' exported without a linked invoice.
            Assert.Equal({"10.00"}, invoice.Descendants("Addition").Select(Function(e) e.Element("AddSum").Value))
            Assert.Null(host.Export(host.Plugin("EInvoiceExp"), "SDConsignmD", {11}, "none.xml"))
            Assert.Contains(host.Messages, Function(m) m.StartsWith("Connected one sales invoice missing!"))
        End Using
    End Sub

End Class
