' Stand-in for the host database's stored procedure ExportEInvoiceXML (called through
' ISAFConnect.Execute("ExecuteSP")): SQLite has no procedures, so this answers it plainly from
' the data. In: SPParams 2, "IDs:1,2; BankAccountID:3; ...". Out: 3 an E_Invoice document with an
' Invoice per sales invoice found, or for a consignment the sales invoice linked to it (with an
' empty AttachmentFile block), 4 an error text when none
' was found, 5 a file ID, 6 the IDs found, 7 the others.
Imports System.Xml
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.SAFTypeLibNET

    Partial Public Class SAFConnect

        Public Function Execute(Name As String, Params As ISAFParams) As Object Implements ISAFConnect.Execute
            If Name <> "ExecuteSP" OrElse CStr(SAFServFunctions.ParamsValue(Params, "Name")) <> "ExportEInvoiceXML" Then Return Nothing
            Dim ids As String = Split(Split(CStr(SAFServFunctions.ParamsValue(Params, "SPParams", "2", "Value")), ";")(0), ":")(1)
            Dim found As New List(Of String), others As New List(Of String)
            Dim total As Double = 0
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement("E_Invoice"))
            Dim header As XmlElement = root.AppendChild(doc.CreateElement("Header"))
            Dim fileId As String = Now.ToString("yyyyMMddHHmmss")
            header.AppendChild(doc.CreateElement("Date")).InnerText = Today.ToString("yyyy-MM-dd")
            header.AppendChild(doc.CreateElement("FileId")).InnerText = fileId
            For Each id In ids.Split(","c)
                Dim invoice As New SAFObject(Me, "", Command("select ID, SourceDocNo, TotalAmount from SDInvoice where ID=@p0 or ID=(select IDSDInvoice from L_SDConsignmD where IDRef=@p0)", id))
                If invoice.EOF Then
                    others.Add(id)
                    Continue For
                End If
                found.Add(id)
                total += CDbl(invoice("TotalAmount"))
                Dim element As XmlElement = root.AppendChild(doc.CreateElement("Invoice"))
                element.SetAttribute("invoiceId", CStr(invoice("ID")))
                element.AppendChild(doc.CreateElement("InvoiceInformation")).AppendChild(doc.CreateElement("InvoiceNumber")).InnerText = CStr(invoice("SourceDocNo"))
                Dim attachment As XmlElement = element.AppendChild(doc.CreateElement("AttachmentFile"))
                For Each part In {"FileName", "FileBase64", "FileSize"}
                    attachment.AppendChild(doc.CreateElement(part))
                Next
            Next
            Dim footer As XmlElement = root.AppendChild(doc.CreateElement("Footer"))
            footer.AppendChild(doc.CreateElement("TotalNumberInvoices")).InnerText = CStr(found.Count)
            footer.AppendChild(doc.CreateElement("TotalAmount")).InnerText = total.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            SAFServFunctions.ParamsValue(Params, "SPParams", "3", "Value") = "<?xml version=""1.0"" encoding=""UTF-8""?>" & doc.OuterXml
            SAFServFunctions.ParamsValue(Params, "SPParams", "4", "Value") = If(found.Count = 0, "No sales invoices found: " & ids, "")
            SAFServFunctions.ParamsValue(Params, "SPParams", "5", "Value") = fileId
            SAFServFunctions.ParamsValue(Params, "SPParams", "6", "Value") = String.Join(",", found)
            SAFServFunctions.ParamsValue(Params, "SPParams", "7", "Value") = String.Join(",", others)
            Return Nothing
        End Function

    End Class

End Namespace
