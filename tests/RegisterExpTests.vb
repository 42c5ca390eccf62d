Imports System.Xml.Linq

''' <summary>
''' Tests for RegisterExp, which exports register tables to XML in a national layout, or in another
''' layout when Operator=Envoice is set. IDs in the expectations follow the insert order in Host.
''' </summary>
Public Class RegisterExpTests

    ''' <summary>
    ''' One company has two bank accounts shown in reports and one hidden, plus two contact persons
    ''' of which the second is the default. There are two articles: G1 of type G with record_state A
    ''' and S1 of type S with an empty state. Both have expense account 1 (code 1000) and
    ''' IDRealAccount 2 (code 2000).
    ''' </summary>
    Private Shared Function Host() As TestHost
        Return New TestHost(
            "insert into BRAccount (Code, Name) values ('1000', 'Cash'), ('2000', 'Bank')",
            "insert into GRBank (Code, Name, CorrespAccount) values ('22', 'Swedbank', 'HABAEE2X')",
            "insert into GRCompany (Code, Name, RegNo, TaxOfficeCode, E_mail, LocationAddr, LocationCity) values ('ACME', 'Acme', '10000001', 'EE1', 'a@acme.ee;b@acme.ee', 'Road 1', 'Tallinn')",
            "insert into GRBankAccount (IDGRCompany, IDGRBank, BankAccNo, Name, ShowInReport) values (1, 1, 'EE382200221020145685', 'Main', 1), (1, 1, '221020145686', 'Second', 1), (1, 1, '999', 'Hidden', 0)",
            "insert into GRCompContPerson (IDGRCompany, FirstName, SurName, Phone, IsDefault) values (1, 'Mari', 'Maasikas', '1', 0), (1, 'Jaan', 'Tamm', '2', 1)",
            "insert into GRUnit (Code, Name) values ('pcs', 'Pieces')",
            "insert into GRArticle (Code, Name, ArticleType, IDGRUnit, IDExpenseAccount, IDRealAccount, record_state) values ('G1', 'Goods', 'G', 1, 1, 2, 'A'), ('S1', 'Service', 'S', 1, 1, 2, '')")
    End Function

    <Fact>
    Public Sub NationalLayoutExportsAccountsAndCompaniesWithBankAccountsAndDefaultContact()
        Using host = RegisterExpTests.Host()
            Dim accounts = XDocument.Parse(host.Export(host.Plugin("RegisterExp"), "BRAccount"))
            ' Each account becomes one Kontoplaan element carrying its code as AccountNum.
            Assert.Equal({"1000", "2000"}, accounts.Root.Elements("Kontoplaan").Select(Function(e) e.Element("AccountNum").Value))
            Assert.Contains("Data export finished", host.Messages)

            Dim company = XDocument.Parse(host.Export(host.Plugin("RegisterExp"), "GRCompany")).Root.Element("Hankija")
            Assert.Equal("10000001", company.Element("CoRegNum").Value)
            ' Only accounts with ShowInReport set are listed, so the account flagged 0 is left
            ' out.
            Assert.Equal({"EE382200221020145685", "221020145686"}, company.Element("Pangakontod").Elements().Select(Function(e) e.Element("AccountNum").Value))
            ' The contact is the IsDefault person, written as first name and surname.
            Assert.Equal("Jaan Tamm", company.Element("Kontaktid").Element("Kontaktisik").Value)
        End Using
    End Sub

    <Fact>
    Public Sub OtherRegistersAreWrappedInDimensioonidUnderTheirOptionName()
        Using host = New TestHost("insert into EREmployee (Code, FirstName, SurName) values ('E1', 'Jaan', 'Tamm')",
                                  "insert into GRProject (Code, Name) values ('P1', 'First')",
                                  "insert into SAFOption (Category, Name, OptValue) values ('RegisterName', 'GRProject', 'Cost Center')")
            ' Employees go under Isikud/Isik, with SurName written as LastName.
            Dim person = XDocument.Parse(host.Export(host.Plugin("RegisterExp"), "EREmployee")).Root.Element("Isikud").Element("Isik")
            Assert.Equal("Tamm", person.Element("LastName").Value)
            ' The RegisterName option renames the GRProject elements. The space in its value
            ' becomes an underscore for the record element, and the wrapper adds one more trailing
            ' underscore.
            Dim project = XDocument.Parse(host.Export(host.Plugin("RegisterExp"), "GRProject")).Root.Element("Cost_Center_").Element("Cost_Center")
            Assert.Equal("First", project.Element("Description").Value)
        End Using
    End Sub

    <Fact>
    Public Sub EnvoiceLayoutExportsContactsItemsUnitsAndDimensions()
        Using host = RegisterExpTests.Host()
            Dim contact = XDocument.Parse(host.Export(host.Plugin("RegisterExp", "Operator=Envoice"), "GRCompany")).Root.Element("Contact")
            ' Only the first address of the semicolon-separated E_mail value is exported.
            Assert.Equal("a@acme.ee", contact.Element("Email").Value)
            Assert.Equal("EE", contact.Element("RegCountryCode").Value)
            Assert.Equal("Tallinn", contact.Element("Address").Element("City").Value)
            ' The hidden bank account is left out in this layout too.
            Assert.Equal(2, contact.Element("Accounts").Elements("Account").Count())

            Dim items = XDocument.Parse(host.Export(host.Plugin("RegisterExp", "Operator=Envoice"), "GRArticle")).Root.Elements("Item").ToList()
            ' Article type G becomes PRODUCT and type S becomes SERVICE.
            Assert.Equal({"PRODUCT", "SERVICE"}, items.Select(Function(e) e.Element("Type").Value))
            ' record_state A becomes ARCHIVED, and the empty state becomes ACTIVE.
            Assert.Equal({"ARCHIVED", "ACTIVE"}, items.Select(Function(e) e.Element("Status").Value))
            ' UnitCode is the unit's Code, while the GRUnit export below writes its Name.
            Assert.Equal("pcs", items(0).Element("UnitCode").Value)
            ' The sales account code is taken from the article's IDRealAccount.
            Assert.Equal("2000", items(0).Element("SalesDetails").Element("AccountCode").Value)

            ' One plug-in is used for both exports below.
            Dim plugin = host.Plugin("RegisterExp", "Operator=Envoice")
            Assert.Equal("Pieces", XDocument.Parse(host.Export(plugin, "GRUnit")).Root.Element("Unit").Element("Name").Value)
            host.Connect.Run("insert into GRProject (Code, Name) values ('P1', 'First')")
            Dim dimension = XDocument.Parse(host.Export(plugin, "GRProject")).Root.Element("Dimension")
            ' A dimension carries its source table name as its group code.
            Assert.Equal("GRProject", dimension.Element("DimensionGroupCode").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ArticlePurchaseAccountIsTheExpenseAccountForServicesAndTheGoodsInTransitAccountOtherwise()
        Using host = RegisterExpTests.Host()
            ' Each call builds a new plug-in, exports the articles and returns each item's
            ' purchase account code in order.
            Dim purchase = Function() XDocument.Parse(host.Export(host.Plugin("RegisterExp", "Operator=Envoice"), "GRArticle")).Root.Elements("Item").Select(Function(e) e.Element("PurchaseDetails").Element("AccountCode").Value).ToArray()
            ' Without the option, both articles use expense account 1000.
            Assert.Equal({"1000", "1000"}, purchase())
            host.Connect.Run("insert into SAFUserOption (Category, Name, OptValue) values ('Default_BRAccount', 'GoodsInTransit', '2')")
            ' With a GoodsInTransit default of account 2, the goods article takes 2000 while the
            ' service keeps its expense account.
            Assert.Equal({"2000", "1000"}, purchase())
        End Using
    End Sub

    <Fact>
    Public Sub NationalLayoutRefusesLongCodesAndCompaniesWithoutOrWithALongRegistrationNumber()
        ' The data holds an 11-character account code, a 21-character project code and a company
        ' with no RegNo.
        Using host = New TestHost("insert into BRAccount (Code, Name) values ('12345678901', 'Long account')",
                                  "insert into GRProject (Code, Name) values ('123456789012345678901', 'Long code')",
                                  "insert into GRCompany (Code, Name) values ('NOREG', 'No reg')")
            ' A code over its limit makes the export return Nothing, and the message starts with
            ' that code.
            Assert.Null(host.Export(host.Plugin("RegisterExp"), "BRAccount"))
            Assert.Contains(host.Messages, Function(m) m.StartsWith("12345678901 - Account code exceeded 10 symbols!"))
            Assert.Null(host.Export(host.Plugin("RegisterExp"), "GRProject"))
            Assert.Contains(host.Messages, Function(m) m.StartsWith("123456789012345678901 - Code exceeded 20 symbols!"))
            ' With EAK=1 the error is read from the plug-in's EAKError property.
            Dim eak = host.Plugin("RegisterExp", "EAK=1")
            Assert.Null(host.Export(eak, "GRCompany"))
            Assert.StartsWith("NOREG - Registration no is empty!", host.Value(eak, "EAKError"))
            ' A 16-character RegNo breaks the 15-character limit.
            host.Connect.Run("update GRCompany set RegNo='1234567890123456'")
            Assert.Null(host.Export(host.Plugin("RegisterExp"), "GRCompany"))
            Assert.Contains(host.Messages, Function(m) m.StartsWith("NOREG - Company's registration no exceeded 15 symbols!"))
        End Using
    End Sub

End Class
