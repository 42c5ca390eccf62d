' Builds the XML elements of an e-invoice export through the shared document domOB, with each
' child preceded by a newline-and-tabs text node so the output is indented. AddDOMElement turns
' numbers, dates and text into their XML text form and appends one element. StartDOMElement opens
' a container element and hands it back to the caller, who fills it. AddPartyElements writes one
' party's block into domParty, which the caller must set first, and returns an error text or an
' empty string. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.VB6Helper
Imports System.Xml
Imports Mellaria.SAF.SAFServFunctions
Imports System.Text.RegularExpressions

Partial Public Class EInvoiceExp
	Implements ISAFImportExportNET
	
    ''' <summary>
    ''' Party element that AddPartyElements appends to; it is set outside this code before each
    ''' call.
    ''' </summary>
    Private domParty As XmlElement
	
    ''' <summary>
    ''' XmlElement.SetAttributeNode replaces any existing attribute of the same name, so calling
    ''' this again with that name overwrites the value.
    ''' </summary>
    Private Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        Dim DOMAttr As XmlAttribute
        DOMAttr = domOB.CreateAttribute(AttributeName)
        DOMAttr.Value = AttributeValue
        ParentNode.SetAttributeNode(DOMAttr)
        DOMAttr = Nothing
    End Sub

    ''' <summary>
    ''' TabNum sets how many tabs follow the line break, which is the indentation depth. A zero
    ''' number gives an empty element, or "0" when ForceNumericValue is set.
    ''' </summary>
    Private Sub AddDOMElement(ByRef ParentNode As XmlElement, ByVal ElementName As String, ByVal ElementValue As Object, Optional ByVal TabNum As Integer = 0, Optional ByVal ForceNumericValue As Boolean = False)
        Dim DOMElement As XmlElement
        Dim sType As String = TypeName(ElementValue)

        ' FineRatePerDay takes the numeric path whatever its type, so its value must convert with
        ' CDec.
        If sType = "Currency" Or sType = "Double" Or sType = "Decimal" Or ElementName = "FineRatePerDay" Then
            If CDec(ElementValue) = 0 Then
                If ForceNumericValue Then
                    ElementValue = "0"
                Else
                    ElementValue = ""
                End If
            ElseIf ElementName = "ItemAmount" Then
                ' Four decimals are rounded and then trailing zeros dropped through CDbl: 12.5
                ' formats as 12.5000, prints as 12.5, and any other decimal separator is changed
                ' to a period.
                ElementValue = Replace(CStr(CDbl(Vb6Format(ElementValue, "0.0000"))), Vb6Format(0, "."), ".")
            ElseIf ElementName = "ItemPrice" Then
                ElementValue = Replace(CStr(CDbl(Vb6Format(ElementValue, "0.0000"))), Vb6Format(0, "."), ".")
            Else
                ' All other amounts keep exactly two decimals, so 7 becomes 7.00.
                ElementValue = Replace(Vb6Format(ElementValue, "0.00"), Vb6Format(0, "."), ".")
            End If
        ElseIf sType = "Date" Then
            ' Dates before this cutoff are treated as unset and produce no element at all.
            If CDate(ElementValue) < #2/2/1900# Then
                Exit Sub
            End If

            ' Gives yyyy-mm-dd: a month of 3 is padded to "03", and a day of 14 stays "14".
            ElementValue = CStr(Year(ElementValue)) & "-" & _
                     New String("0"c, 2 - Len(CStr(Month(ElementValue)))) & CStr(Month(ElementValue)) & "-" & _
                     New String("0"c, 2 - Len(CStr(Day(ElementValue)))) & CStr(Day(ElementValue))
        Else
            ' Strips control characters that XML 1.0 does not allow, plus U+FFFE and U+FFFF. Tab,
            ' line feed and carriage return are kept.
            ElementValue = Regex.Replace(CStr(ElementValue), "[\u0000-\u0008\u000B\u000C\u000E-\u001F\uFFFE\uFFFF]", String.Empty)
        End If

        ' An empty e-mail address is left out entirely rather than written as an empty element.
        If ElementName = "E-mailAddress" And CStr(ElementValue) = "" Then Exit Sub

        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        DOMElement = domOB.CreateElement(ElementName)
        ' When the value is empty, the element is appended with no text and stays empty.
        If Len(ElementValue) > 0 Then
            DOMElement.InnerText = CStr(ElementValue)
        End If
        ParentNode.AppendChild(DOMElement)
        DOMElement = Nothing
    End Sub

    ''' <summary>
    ''' ChildNode is passed ByRef and receives the new element, so the caller can add children to it
    ''' before calling EndDOMElement.
    ''' </summary>
    Private Sub StartDOMElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal ElementName As String, Optional ByVal TabNum As Integer = 0)
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ChildNode = domOB.CreateElement(ElementName)
        ParentNode.AppendChild(ChildNode)
    End Sub

    ''' <summary>
    ''' Each listed character becomes an underscore, so "A/B:C" gives "A_B_C".
    ''' </summary>
    Private Function ReplaceFileNameChars(ByVal FileName As String) As String
        FileName = Replace(FileName, """", "_")
        FileName = Replace(FileName, "?", "_")
        FileName = Replace(FileName, ":", "_")
        FileName = Replace(FileName, "*", "_")
        FileName = Replace(FileName, "/", "_")
        FileName = Replace(FileName, "\", "_")
        FileName = Replace(FileName, "<", "_")
        FileName = Replace(FileName, ">", "_")
        FileName = Replace(FileName, "|", "_")
        FileName = Replace(FileName, "+", "_")
        FileName = Replace(FileName, "[", "_")
        FileName = Replace(FileName, "]", "_")
        FileName = Replace(FileName, "=", "_")
        FileName = Replace(FileName, ";", "_")
        FileName = Replace(FileName, ",", "_")

        Return FileName
    End Function

    ''' <summary>
    ''' Returns "" on success, or the offending value followed by a localised message when a contact
    ''' field from the database is too long.
    ''' </summary>
    Private Function AddPartyElements(ByVal PartyName As String, ByVal IDGRCompany As Integer, ByVal Code As String, ByVal Name As String, ByVal Department As String, _
                                     ByVal RegNumber As String, ByVal VATRegNumber As String, _
                                     ByVal ContactName As String, ByVal ContactPersonCode As String, ByVal ContactPhone As String, _
                                     ByVal ContactFax As String, ByVal ContactEmail As String, _
                                     ByVal LegalAddr As String, ByVal LegalCity As String, _
                                     ByVal LocationAddr As String, ByVal LocationCity As String) As String
        Dim DOMContactData As XmlElement = Nothing
        Dim DOMAddress As XmlElement = Nothing
        Dim rContactPerson As ISAFObject

        ' Code is trimmed and cut to its first 20 characters.
        AddDOMElement(domParty, "UniqueCode", Left(Trim(Code), 20), 4)
        AddDOMElement(domParty, "Name", Trim(Name), 4)

        ' The department element is written only for the buyer party, and only when the department
        ' is not blank.
        If PartyName = "BuyerParty" Then
            If Trim(Department) <> "" Then
                AddDOMElement(domParty, "DepId", Left(Trim(Department), 100), 4)
            End If
        End If

        AddDOMElement(domParty, "RegNumber", Trim(RegNumber), 4)
        AddDOMElement(domParty, "VATRegNumber", Trim(VATRegNumber), 4)

        StartDOMElement(DOMContactData, domParty, "ContactData", 4)
        ' When the ID is zero, the contact details passed in are used. Otherwise they come from
        ' the company's contact-person table.
        If IDGRCompany = 0 Then
            AddDOMElement(DOMContactData, "ContactName", Trim(ContactName), 5)
            AddDOMElement(DOMContactData, "ContactPersonCode", Trim(ContactPersonCode), 5)
            AddDOMElement(DOMContactData, "PhoneNumber", Trim(ContactPhone), 5)
            AddDOMElement(DOMContactData, "FaxNumber", Trim(ContactFax), 5)
            AddDOMElement(DOMContactData, "E-mailAddress", Trim(ContactEmail), 5)
        Else
            ' Rows are ordered so the default contact comes first, then those shown in reports.
            ' Only that first row is read.
            rContactPerson = mServer.InitObject("SELECT Phone, Fax, (FirstName+N' '+SurName) as ContactName, IdentityCode, E_mail" & vbCrLf & _
            "FROM GRCompContPerson" & vbCrLf & _
            "WHERE IDGRCompany=" & CStr(IDGRCompany) & vbCrLf & _
                "ORDER BY cast(IsDefault as int) DESC, cast(ShowInReport as int) DESC", "", "", "", SAFRecordSetType.saCmdText)
            If Not rContactPerson.EOF Then
                ' Checks run in this order and only the first failure is reported. For example, an
                ' 80-character name reports the name error even if the phone is also too long.
                If Len(Trim(rContactPerson.Field("ContactName"))) > 70 Then
                    AddPartyElements = Trim(rContactPerson.Field("ContactName")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenContactName)
                ElseIf Len(Trim(rContactPerson.Field("IdentityCode"))) > 15 Then
                    AddPartyElements = Trim(rContactPerson.Field("IdentityCode")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenContactID)
                ElseIf Len(Trim(rContactPerson.Field("Phone"))) > 100 Then
                    AddPartyElements = Trim(rContactPerson.Field("Phone")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenPhone)
                ElseIf Len(Trim(rContactPerson.Field("Fax"))) > 100 Then
                    AddPartyElements = Trim(rContactPerson.Field("Fax")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenFax)
                End If
                ' On failure the recordset is closed before returning. Elements already appended
                ' to domParty and ContactData are left in place.
                If AddPartyElements <> "" Then
                    rContactPerson.Attributes(ISAFObjectAttributeEnum.saCloseObjectForce Or ISAFObjectAttributeEnum.saUnlockObject) = True
                    Exit Function
                End If
            End If
            AddDOMElement(DOMContactData, "ContactName", Trim(rContactPerson.Field("ContactName")), 5)
            AddDOMElement(DOMContactData, "ContactPersonCode", Trim(rContactPerson.Field("IdentityCode")), 5)
            AddDOMElement(DOMContactData, "PhoneNumber", Trim(rContactPerson.Field("Phone")), 5)
            AddDOMElement(DOMContactData, "FaxNumber", Trim(rContactPerson.Field("Fax")), 5)
            AddDOMElement(DOMContactData, "E-mailAddress", Trim(rContactPerson.Field("E_mail")), 5)
            rContactPerson.Attributes(ISAFObjectAttributeEnum.saCloseObjectForce Or ISAFObjectAttributeEnum.saUnlockObject) = True
            rContactPerson = Nothing
        End If
        ' Each address block is written only when its address line is not empty.
        If Len(LegalAddr) > 0 Then
            StartDOMElement(DOMAddress, DOMContactData, "LegalAddress", 5)
            AddDOMElement(DOMAddress, "PostalAddress1", LegalAddr, 6)
            ' A blank city is sent as a single space. The City element then holds that space as
            ' text rather than being written empty.
            AddDOMElement(DOMAddress, "City", If(LegalCity = "", " ", LegalCity), 6)
            EndDOMElement(DOMAddress, 5)
        End If
        If Len(LocationAddr) > 0 Then
            StartDOMElement(DOMAddress, DOMContactData, "MailAddress", 5)
            AddDOMElement(DOMAddress, "PostalAddress1", LocationAddr, 6)
            AddDOMElement(DOMAddress, "City", If(LocationCity = "", " ", LocationCity), 6)
            EndDOMElement(DOMAddress, 5)
        End If
        EndDOMElement(DOMContactData, 4)

        ' Clears the return value on the success path.
        AddPartyElements = ""
    End Function

End Class
