Imports System.Xml.Linq

''' <summary>
''' Export tests for EInvoiceExp that run on the data set built by EInvoiceExpTests.Host, with its
''' StoredProcs options deleted. The invoice IDs and numbers in the asserts come from that data set.
''' </summary>
Public Class EInvoiceProcedureTests

    <Fact>
    Public Sub ProcedureWritesEachBatchWithPdfAttachments()
        ' AddPdf and EAKReport are switched on and a report is registered for SDInvoice, so each
        ' exported invoice carries a PDF.
        Using host = EInvoiceExpTests.Host("delete from SAFOption where Category='StoredProcs'",
                                            "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AddPdf', '1'), ('E_Invoice', 'EAKReport', '1')",
                                            "insert into GRReport (Name, SAFType) values ('Invoice', 'SDInvoice')")
            Dim plugin = host.Plugin("EInvoiceExp")
            ' Only the selected IDs are exported, and they come out in the order given.
            Dim invoices = XDocument.Parse(host.Export(plugin, "SDInvoice", {1, 2, 4})).Root.Elements("Invoice").ToList()
            Assert.Equal({"1", "2", "4"}, invoices.Select(Function(e) e.Attribute("invoiceId").Value))
            Dim pdf = Convert.FromBase64String(invoices(0).Element("AttachmentFile").Element("FileBase64").Value)
            Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(pdf))
            ' FileSize is the byte count of the decoded PDF, not the length of the Base64 text.
            Assert.Equal(CStr(pdf.Length), invoices(0).Element("AttachmentFile").Element("FileSize").Value)
            ' One file holds all three invoices, and its IDs are recorded comma-joined.
            Assert.Equal({"1,2,4"}, host.Value(plugin, "FileIDs"))
            Assert.Contains("Data export finished", host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ProcedureExportsTheSalesInvoiceLinkedToAConsignment()
        ' Consignment 10 links to sales invoice 1 through L_SDConsignmD, and the only report
        ' registered is the one for SDConsignmD.
        Using host = EInvoiceExpTests.Host("delete from SAFOption where Category='StoredProcs'",
                                            "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'AddPdf', '1'), ('E_Invoice', 'EAKReport', '1')",
                                            "insert into GRReport (Name, SAFType) values ('Consignment', 'SDConsignmD')",
                                            "insert into GDocument (ID, RefType, SourceDocNo, DocDate, IDGRCompany) values (10, 'SDConsignmD', 'CON-10', '2026-12-01', 2)",
                                            "insert into L_SDConsignmD (IDRef, IDSDInvoice) values (10, 1)")
            Dim plugin = host.Plugin("EInvoiceExp")
            ' Exporting a consignment writes the sales invoice linked to it.
            Dim invoice = XDocument.Parse(host.Export(plugin, "SDConsignmD", {10})).Root.Elements("Invoice").Single()
            Assert.Equal({"1", "INV-1"}, {invoice.Attribute("invoiceId").Value, invoice.Element("InvoiceInformation").Element("InvoiceNumber").Value})
            Assert.StartsWith("%PDF", Text.Encoding.ASCII.GetString(Convert.FromBase64String(invoice.Element("AttachmentFile").Element("FileBase64").Value)))
            ' FileIDs records the selected consignment ID, not the invoice ID.
            Assert.Equal({"10"}, host.Value(plugin, "FileIDs"))
            host.Connect.Run("insert into GDocument (ID, RefType, SourceDocNo, DocDate, IDGRCompany) values (11, 'SDConsignmD', 'CON-11', '2026-12-01', 2)")
            ' Consignment 11 has no linked invoice.
            host.Connect.Run("insert into L_SDConsignmD (IDRef, IDSDInvoice) values (11, null)")
            host.Connect.Run("insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'FileDocCount', '1')")
            plugin = host.Plugin("EInvoiceExp")
            ' With FileDocCount set to 1, each consignment gets its own batch.
            host.Export(plugin, "SDConsignmD", {10, 11}, "split.xml")
            ' The batch for consignment 11 exports nothing, so its entry is empty.
            Assert.Equal({"10", ""}, host.Value(plugin, "FileIDs"))
            ' The unexported consignment leaves one SAFLog row under its ID.
            Assert.Equal(1L, host.Scalar("select count(*) from SAFLog where RecID=11"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcedureBatchesFollowFileDocCountIntoNumberedFiles()
        Using host = EInvoiceExpTests.Host("delete from SAFOption where Category='StoredProcs'",
                                            "insert into SAFUserOption (Category, Name, OptValue) values ('E_Invoice', 'FileDocCount', '2')")
            Dim plugin = host.Plugin("EInvoiceExp")
            host.Export(plugin, "SDInvoice", {1, 2, 3, 4})
            Dim names As String() = host.Value(plugin, "FileNames")
            ' Batches are written to numbered files, with a two-digit suffix added to the base
            ' name.
            Assert.Equal({"out_01.xml", "out_02.xml"}, names.Select(Function(n) IO.Path.GetFileName(n)))
            Assert.Equal({"1,2", "3,4"}, host.Value(plugin, "FileIDs"))
            ' The second file holds invoices 3 and 4.
            Assert.Equal(2, XDocument.Load(names(1)).Root.Elements("Invoice").Count())
        End Using
    End Sub

End Class
