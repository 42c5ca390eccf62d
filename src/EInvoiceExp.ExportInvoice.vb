' Builds the XML for one sales invoice in an e-invoice export, appends it to the shared document
' domE_Invoice and updates the run's invoice count and total. It reads the invoice header in one
' query and checks field lengths. It then writes, in a fixed order, the attributes, parties,
' invoice information, sums, item rows, an optional attachment and the payment block, through
' StartDOMElement, AddDOMElement, AddDOMAttribute, EndDOMElement and AddPartyElements. Settings
' come from class fields such as mRefType, mOBankAccount, mItemReserveFields and
' mFactoringPartnerID, and from user options read on each call. mDueAmount_PartnerID grows across
' calls, so later invoices of a partner already listed get a zero payable amount.
Option Compare Text

Imports System.Xml

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


Partial Public Class EInvoiceExp
  Implements ISAFImportExportNET


  ''' <summary>
  ''' Builds one Invoice element for the given SDInvoice and adds it to domE_Invoice. Returns True
  ''' only when the whole element was built, the export timestamp was written and the element was
  ''' appended. Every failure jumps to EXIT_INVOICE, which drops the element, so no partly
  ''' built invoice reaches the output. mErrText carries the message, and it can be empty when the
  ''' header row is not found.
  ''' </summary>
  Private Function ExportInvoice(ByRef SAFInvoice As ISAFObject) As Boolean

    ' Stays False on every early jump to EXIT_INVOICE; it becomes True only after the timestamp
    ' update and the counters, just before the element is attached.
    ExportInvoice = False

    Dim domInvoice As XmlElement
    Dim domInvoiceDetail As XmlElement = Nothing
    Dim domeInvoiceGr As XmlElement = Nothing
    Dim eItemEntry As XmlElement = Nothing
    Dim eItemEntryGr As XmlElement = Nothing
    Dim eAccountInfo As XmlElement = Nothing
    Dim eAcctngItmEntry As XmlElement = Nothing
    Dim eItemVAT As XmlElement = Nothing

    Dim deliveryPartyPosition As Integer
    Dim deliveryPartyFieldName As String = ""
    Dim deliveryPartyClassTable As String = ""
    Dim PartnerID As Integer

    ' i serves as a loop index in several places and, in the balance block, as a 0/1 flag meaning
    ' a previous balance row was found.
    Dim i As Integer

    ' penaltyA and BCUnpaidA stay 0 unless the contract-balance option finds a previous debt, so
    ' TotalToPay then equals TotalAmount.
    Dim penaltyA As Decimal
    Dim BCUnpaidA As Decimal
    ' dueA has two roles: it first holds TotalAmount for reconciling row VAT, then the payable
    ' amount, which the debt option may replace.
    Dim dueA As Decimal

    Dim deliveryOption As String = ""
    Dim deliveryClass As String = ""
    Dim deliveryPartyFieldName_SELECT As String = ""
    Dim FactoringContractNo As String = ""

    Dim ApproxDifference_Prev As Decimal

    Dim query As String = ""

    Dim SDInvoiceID As Integer
    Dim IDGDocument As Integer

    Dim SAFSelValues As ISAFObject
    Dim SAFObj As ISAFObject
    Dim qRS As ISAFObject
    Dim qParams As ISAFParams

    ' validInvoice first records whether the header passed the length checks and is later reused
    ' to mean the partner's debt has already been reported.
    Dim validInvoice As Boolean

    Dim rowNo As Integer
    Dim invoiceRowCount As Integer

    Dim rowsTotal As Decimal

    Dim rowTaxAmount As Decimal

    Dim connectAttributes As String = ""

    Dim ItemReserve_SourceSelect As String
    Dim ItemReserve_GroupBy As String

    ' Any runtime error, such as converting a null field, lands at EXIT_INVOICE like the explicit
    ' jumps; the label does not read Err, so mErrText then holds only what was set before.
    On Error GoTo EXIT_INVOICE

    ' The element stays detached from the output until the very end, which is what lets any
    ' failure simply discard it.
    domInvoice = domOB.CreateElement("Invoice")

    SDInvoiceID = SAFInvoice.Field("ID")

    ' For a consignment source, the linked invoice is exported. IDGDocument keeps the
    ' consignment ID for the ZensadexExport row query and the attachment. It stays 0 for any
    ' other source.
    If mRefType = "SDConsignmD" Then
      ' L_SDConsignmD links the consignment (IDRef) to its invoice; an IDSDInvoice of 0 means no
      ' invoice is linked, and the export stops with a message.
      query = "select IDSDInvoice from L_SDConsignmD with (nolock) where IDRef=" & SDInvoiceID

      SAFSelValues = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)

      If CInt(SAFSelValues.Field("IDSDInvoice")) = 0 Then
        mErrText = UIStrings.SStr(UIStrings.safStrings.str_SDInvoiceMissing)
        GoTo EXIT_INVOICE
      Else
        IDGDocument = SDInvoiceID
        SDInvoiceID = SAFSelValues.Field("IDSDInvoice")
      End If
    End If

    deliveryPartyFieldName = ""
    deliveryPartyClassTable = ""
    FactoringContractNo = ""
    deliveryPartyFieldName_SELECT = ""

    ' The option holds either 'Class.Field' or a bare column of the source document; for example,
    ' 'Partner.LegalAddr' splits into class Partner and field LegalAddr, and Partner maps to table
    ' GRCompany.
    deliveryOption = mSAFConnect.GetUserOption(0, "E_Invoice", "DeliveryParty")

    If deliveryOption <> "" Then
      ' The last dot separates the field from the class name, so everything before it becomes
      ' deliveryClass.
      deliveryPartyPosition = InStrRev(deliveryOption, ".", , CompareMethod.Text)

      If deliveryPartyPosition > 0 Then
        deliveryPartyFieldName = Right(deliveryOption, Len(deliveryOption) - deliveryPartyPosition)

        deliveryClass = Left(deliveryOption, deliveryPartyPosition - 1)

        ' Option Compare Text makes these comparisons ignore case; Worker, Partner/Owner and
        ' PartnerBAcc/OwnerBAcc map to fixed tables, and any other class name is taken as the
        ' table name itself.
        If deliveryClass = "Worker" Then
          deliveryPartyClassTable = "EREmployee"
        ElseIf deliveryClass = "Partner" Or deliveryClass = "Owner" Then
          deliveryPartyClassTable = "GRCompany"
        ElseIf deliveryClass = "PartnerBAcc" Or deliveryClass = "OwnerBAcc" Then
          deliveryPartyClassTable = "GRBankAccount"
        Else
          deliveryPartyClassTable = deliveryClass
        End If

        ' The invoice must have a column named "ID" followed by deliveryClass, because the subquery
        ' matches X.ID against it.
        deliveryPartyFieldName_SELECT = ", (select X." & deliveryPartyFieldName & " from " & deliveryPartyClassTable & " X with (nolock)" & " where X.ID=D.ID" & deliveryClass & ") as DeliveryPartyAddress"
      Else
        ' Without a dot, the value is read as a column of the invoice alias D, and the existence
        ' check below is made against mRefType.
        deliveryPartyFieldName = deliveryOption
        deliveryPartyFieldName_SELECT = ", D." & deliveryOption & " as DeliveryPartyAddress"
        deliveryPartyClassTable = mRefType
      End If

      ' A new object of the table's class serves only to test whether the field exists; if it does
      ' not, the whole delivery select is cleared, so no DeliveryParty element is written.
      SAFObj = mServer.NewObject(deliveryPartyClassTable)

      If (SAFObj.Fields.Exists(deliveryPartyFieldName)) = False Then
        deliveryPartyFieldName_SELECT = ""
      End If

      SAFObj.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
      SAFObj = Nothing

      ' The city column is appended to the same select string, and a missing city field also
      ' clears the address column. With no city option, an empty constant city is selected
      ' instead, so a city column exists whenever the address column does.
      deliveryOption = mSAFConnect.GetUserOption(0, "E_Invoice", "DeliveryPartyCity")

      If deliveryOption <> "" Then
        deliveryPartyPosition = InStrRev(deliveryOption, ".", , CompareMethod.Text)

        If deliveryPartyPosition > 0 Then
          deliveryPartyFieldName = Right(deliveryOption, Len(deliveryOption) - deliveryPartyPosition)

          deliveryClass = Left(deliveryOption, deliveryPartyPosition - 1)

          If deliveryClass = "Worker" Then
            deliveryPartyClassTable = "EREmployee"
          ElseIf deliveryClass = "Partner" Or deliveryClass = "Owner" Then
            deliveryPartyClassTable = "GRCompany"
          ElseIf deliveryClass = "PartnerBAcc" Or deliveryClass = "OwnerBAcc" Then
            deliveryPartyClassTable = "GRBankAccount"
          Else
            deliveryPartyClassTable = deliveryClass
          End If

          deliveryPartyFieldName_SELECT = deliveryPartyFieldName_SELECT & ", (select X." & deliveryPartyFieldName & " from " & deliveryPartyClassTable & " X with (nolock)" & " where X.ID=D.ID" & deliveryClass & ") as DeliveryPartyCity"
        Else
          deliveryPartyFieldName = deliveryOption
          deliveryPartyFieldName_SELECT = deliveryPartyFieldName_SELECT & ", D." & deliveryOption & " as DeliveryPartyCity"
          deliveryPartyClassTable = mRefType
        End If

        SAFObj = mServer.NewObject(deliveryPartyClassTable)

        If (SAFObj.Fields.Exists(deliveryPartyFieldName)) = False Then
          deliveryPartyFieldName_SELECT = ""
        End If

        SAFObj.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
        SAFObj = Nothing
      Else
        deliveryPartyFieldName_SELECT = deliveryPartyFieldName_SELECT & ", N'' as DeliveryPartyCity"
      End If
    End If

    ' Returns one row per invoice: C1 is the company at IDPartner (P_ columns), C2 the one at
    ' IDGRCompany (C_ columns) and C3 the configured factoring partner (F_ columns). DT sums GDTax
    ' per document, and TaxPercent comes only from the lowest IDGRTax, which is why it is used
    ' only when TaxCount is 1. E_mail falls back from contact person to invoice, then buyer
    ' invoice address, then buyer address. BA31 picks the factor's account by IsDefault, then
    ' ShowInReport.
    query = "select D.DocGUID, D.SourceDocNo, D.ReferenceNo, D.DocDate, D.PromptDate, cast(D.Explanation as nvarchar(1000)) as Explanation, CUR.Code as Cur_Code" & vbNewLine & _
       "   , D.TotalAmount, D.ApproxDifference, D.IDPartner, D.IDGRCompany, D.IDPartnerBAcc, D.PartnerName, D.CompanyName, D.Factoring" & vbNewLine & _
       "   , isnull((select count(*) from SDInvoiceRow X with (nolock) where D.ID=X.IDSDInvoice),0) as [rowCount]" & vbNewLine & _
       "   , C1.Code as P_Code, C1.RegNo as P_RegNo, C1.TaxOfficeCode as P_TaxOfficeCode, C1.LocationAddr as P_LocationAddr, C1.LegalAddr as P_LegalAddr, C1.LocationCity as P_LocationCity, C1.LegalCity as P_LegalCity" & vbNewLine & _
       vbTab & ", C1.DisableEInvoiceDebts" & vbNewLine & _
       "   , C1.ReferenceNoS as P_ReferenceNoS, C1.EInvoicePresent as P_EInvoicePresent, C1.channelID as P_channelID, C1.DirectDebit as P_DirectDebit" & vbNewLine & _
       "   , C2.Code as C_Code, C2.RegNo as C_RegNo, C2.TaxOfficeCode as C_TaxOfficeCode, C2.LocationAddr as C_LocationAddr, C2.LegalAddr as C_LegalAddr, C2.LocationCity as C_LocationCity, C2.LegalCity as C_LegalCity" & vbNewLine & _
       "   , C3.Code as F_Code, C3.Name as F_Name, C3.RegNo as F_RegNo, C3.TaxOfficeCode as F_TaxOfficeCode, C3.LocationAddr as F_LocationAddr, C3.LegalAddr as F_LegalAddr, C3.LocationCity as F_LocationCity, C3.LegalCity as F_LegalCity" & vbNewLine & _
       vbTab & ", isnull(BA3.BankAccNo,N'') as F_BankAccNo, isnull(B3.CorrespAccount,N'') as F_CorrespAccount, isnull(B3.Name,N'') as F_BankName" & vbNewLine & _
       "   , isnull(CP.IdentityCode,N'') as IdentityCode, isnull(CP.Phone,N'') as Phone, isnull(CP.Fax,N'') as Fax, isnull(CP.FirstName,N'') as FirstName, isnull(CP.SurName,N'') as SurName" & vbNewLine & _
       vbTab & ", coalesce(CP.E_mail,nullif(D.E_mail,N''),nullif(C2.InvoiceE_mail,N''),nullif(C2.E_mail,N''),N'') as E_mail" & vbNewLine & _
       "   , " & If(bU_ChannelAddress_Exists = True, "C1.U_ChannelAddress", "N''") & " as U_ChannelAddress" & _
       deliveryPartyFieldName_SELECT & vbNewLine & _
       "   , isnull(BA.BankAccNo,N'') as BankAccNo, isnull(B.CorrespAccount,N'') as CorrespAccount" & vbNewLine & _
       "   , isnull((select top 1 Y.SourceDocNo from GDocRel X with (nolock) inner join GDocument Y with (nolock) on Y.ID=X.IDPrevDoc where Y.RefType=N'SDInvoice' and D.ID=X.IDNextDoc),N'') as Prev_SourceDocNo" & vbNewLine & _
       "   , isnull((select top 1 X.PenaltyPercent from GRTermPaymentRow X with (nolock) where D.IDGRTermPayment=X.IDGRTermPayment),0) as PenaltyPercent" & vbNewLine & _
       "   , isnull(DT.C,0) as TaxCount, isnull(DT.A,0) as NetAmount, isnull(DT.TaxA,0) as TaxAmount, isnull(T.TaxPercent,0) as TaxPercent" & mDepID_SELECT & mCustomerRef_SELECT & vbNewLine & _
       "from SDInvoice D with (nolock)" & vbNewLine & _
       "   inner join GRCompany C1 with (nolock) on C1.ID=D.IDPartner" & vbNewLine & _
       "   inner join GRCompany C2 with (nolock) on C2.ID=D.IDGRCompany" & vbNewLine & _
       "   left join GRCompany C3 with (nolock) on C3.ID=" & mFactoringPartnerID & vbNewLine & _
       "   left join GRCompContPerson CP with (nolock) on CP.ID=D.IDGRCompContPerson" & vbNewLine & _
       "   left join GRBankAccount BA with (nolock) on BA.ID=D.IDPartnerBAcc" & vbNewLine & _
       "   left join GRBank B with (nolock) on B.ID=BA.IDGRBank" & vbNewLine & _
       "   left join GRCurrency CUR with (nolock) on CUR.ID=D.IDGRCurrency" & vbNewLine & _
       "   left join (select T.IDGDocument, min(T.IDGRTax) as IDGRTax, sum(T.Amount) as A, sum(T.TaxAmount) as TaxA, count(T.ID) as C from GDTax T with (nolock) group by T.IDGDocument) DT on D.ID=DT.IDGDocument" & vbNewLine & _
       "   left join GRTax T with (nolock) on T.ID=DT.IDGRTax" & vbNewLine & _
       vbTab & "left join (select C.ID as IDGRCompany, (select top 1 ID from GRBankAccount A with (nolock) where C.ID=A.IDGRCompany order by A.IsDefault desc, A.ShowInReport desc) as ID from GRCompany C with (nolock)) BA31 on C3.ID=BA31.IDGRCompany" & vbNewLine & _
       vbTab & "left join GRBankAccount BA3 with (nolock) on BA3.ID=BA31.ID" & vbNewLine & _
       "   left join GRBank B3 with (nolock) on B3.ID=BA3.IDGRBank" & vbNewLine & _
       "where D.ID=" & SDInvoiceID

    qRS = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
    With qRS
      If .EOF Then
        GoTo EXIT_INVOICE
      End If

      ' Checks run in order, and the first failure sets the message; g_ELMOEInvoice skips them
      ' all. For example, a 16-character P_RegNo fails the 15 limit and gives 'value - text',
      ' which the next step prefixes with the document number.
      validInvoice = False

      If g_ELMOEInvoice Then
        validInvoice = True
      ElseIf Len(Trim(.Field("SourceDocNo"))) > 100 Then
        mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrLenSourceDocNo)
      ElseIf Len(Trim(.Field("ReferenceNo"))) > 20 Then
        mErrText = Trim(.Field("ReferenceNo")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenReferenceNo)
      ElseIf Len(Trim(.Field("P_RegNo"))) > 15 Then
        mErrText = Trim(.Field("P_RegNo")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyRefNo)
      ElseIf Len(Trim(.Field("P_TaxOfficeCode"))) > 15 Then
        mErrText = Trim(.Field("P_TaxOfficeCode")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyVAT)
      ElseIf Len(Trim(.Field("P_LocationAddr"))) > 100 Then
        mErrText = Trim(.Field("P_LocationAddr")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
      ElseIf Len(Trim(.Field("P_LegalAddr"))) > 100 Then
        mErrText = Trim(.Field("P_LegalAddr")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
      ElseIf Len(Trim(.Field("C_RegNo"))) > 15 Then
        mErrText = Trim(.Field("C_RegNo")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyRefNo)
      ElseIf Len(Trim(.Field("C_TaxOfficeCode"))) > 15 Then
        mErrText = Trim(.Field("C_TaxOfficeCode")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyVAT)
      ElseIf Len(Trim(.Field("C_LocationAddr"))) > 100 Then
        mErrText = Trim(.Field("C_LocationAddr")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
      ElseIf Len(Trim(.Field("C_LegalAddr"))) > 100 Then
        mErrText = Trim(.Field("C_LegalAddr")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
      ElseIf Len(Trim(.Field("IdentityCode"))) > 15 Then
        mErrText = Trim(.Field("IdentityCode")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenContactID)
      ElseIf Len(Trim(.Field("Phone"))) > 100 Then
        mErrText = Trim(.Field("Phone")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenPhone)
      ElseIf Len(Trim(.Field("Fax"))) > 100 Then
        mErrText = Trim(.Field("Fax")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenFax)
      ElseIf Len(Trim(.Field("PartnerName"))) > 70 Then
        mErrText = Trim(.Field("PartnerName")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrPartnerName)
      ElseIf Trim(.Field("P_RegNo")) = "" Then
        ' An empty partner registration number is rejected, since it also supplies regNumber and
        ' the fallback channelAddress below.
        mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrPartnerRegNo)
      Else
        validInvoice = True
      End If

      If validInvoice = False Then
        mErrText = Trim(.Field("SourceDocNo")) & ": " & mErrText
        GoTo EXIT_INVOICE
      End If

      ' ApproxDifference_Prev is kept with it, so the last item row can be trued up to TotalAmount
      ' plus rounding.
      dueA = .Field("TotalAmount")
      ApproxDifference_Prev = .Field("ApproxDifference")

      ' A factoring contract applies only when the invoice is flagged Factoring and a contract
      ' number is configured; an empty FactoringContractNo suppresses the factoring attribute,
      ' FactorParty, FactorContractNumber and the factor payment details.
      If CBool(.Field("Factoring")) And mFactoringContractNo <> "" Then
        FactoringContractNo = mFactoringContractNo
      End If

      ' invoiceId joins the configured prefix and the invoice ID taken after any consignment swap;
      ' for example, prefix X and ID 57 give X57.
      AddDOMAttribute(domInvoice, "invoiceId", CStr(ParamsValue(mProperties, "InvoiceIDPrefix")) & CStr(SDInvoiceID))

      ' serviceId falls back from the invoice reference number to the partner's ReferenceNoS, then
      ' to the partner code with spaces removed and cut to 20 characters, so 'AB 12 34' becomes
      ' 'AB1234'.
      If Len(Trim(.Field("ReferenceNo"))) > 0 Then
        AddDOMAttribute(domInvoice, "serviceId", Trim(.Field("ReferenceNo")))
      ElseIf Len(Trim(.Field("P_ReferenceNoS"))) > 0 Then
        AddDOMAttribute(domInvoice, "serviceId", Trim(.Field("P_ReferenceNoS")))
      Else
        AddDOMAttribute(domInvoice, "serviceId", Left(Replace(Trim(.Field("P_Code")), " ", "", , , CompareMethod.Text), 20))
      End If

      AddDOMAttribute(domInvoice, "regNumber", Trim(.Field("P_RegNo")))

      If CBool(.Field("P_EInvoicePresent")) Then
        AddDOMAttribute(domInvoice, "presentment", "YES")
      Else
        AddDOMAttribute(domInvoice, "presentment", "NO")
      End If

      AddDOMAttribute(domInvoice, "invoiceGlobUniqId", .Field("DocGUID"))

      AddDOMAttribute(domInvoice, "sellerRegnumber", mOwnerRegNo)

      ' mOBankAccount is read as (column, account): column 0 is the account number, 2 the BIC, 3
      ' the bank name, 4 the contract ID and 5 the payee name. templateId is added only for one
      ' fixed BIC value on the first account.
      If mOBankAccount(2, 0) = "FOREEE2X" Then
        AddDOMAttribute(domInvoice, "templateId", "STANDARD")
      End If

      If Len(mOBankAccount(4, 0)) = 0 Then
        AddDOMAttribute(domInvoice, "sellerContractId", gContractID)
      Else
        AddDOMAttribute(domInvoice, "sellerContractId", mOBankAccount(4, 0))
      End If

      ' With no bank account on the invoice, the partner's account is looked up, preferring
      ' IsDefault, then ShowInReport. For direct debit, channelId is that bank's CorrespAccount,
      ' and channelAddress is the account number, at most 35 characters. For one fixed
      ' CorrespAccount value, and for partners without direct debit, channelAddress is the
      ' registration number.
      If CInt(.Field("IDPartnerBAcc")) = 0 Then
        query = "select top 1 A.BankAccNo, B.CorrespAccount" & vbNewLine & _
                "from GRBankAccount A with (nolock) inner join GRBank B with (nolock) on B.ID=A.IDGRBank" & vbNewLine & _
                "where A.IDGRCompany=" & .Field("IDPartner") & vbNewLine & _
                "order by A.IsDefault desc, A.ShowInReport desc"

        SAFSelValues = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)

        ' If no account row comes back, a partner without direct debit still gets channelAddress,
        ' plus channelId when P_channelID is set. g_ELMOEInvoice leaves both out, and a
        ' direct-debit partner gets neither.
        If SAFSelValues.EOF = False Then
          If CBool(.Field("P_DirectDebit")) Then
            AddDOMAttribute(domInvoice, "channelId", Trim(SAFSelValues.Field("CorrespAccount")))

            If CStr(SAFSelValues.Field("CorrespAccount")) = "NDEAEE2X" Then
              AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("P_RegNo")))
            Else
              If Len(Trim(SAFSelValues.Field("BankAccNo"))) > 35 Then
                mErrText = Trim(SAFSelValues.Field("BankAccNo")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenBankAccNo)
                GoTo EXIT_INVOICE
              End If

              AddDOMAttribute(domInvoice, "channelAddress", Trim(SAFSelValues.Field("BankAccNo")))
            End If
          Else
            If Len(Trim(.Field("P_channelID"))) > 0 Then
              AddDOMAttribute(domInvoice, "channelId", Trim(.Field("P_channelID")))
            End If

            If Not CBool(.Field("P_DirectDebit")) Then
              AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("P_RegNo")))
            End If
          End If

        ElseIf Not CBool(.Field("P_DirectDebit")) And Len(Trim(.Field("P_channelID"))) > 0 Then
          AddDOMAttribute(domInvoice, "channelId", Trim(.Field("P_channelID")))
          AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("P_RegNo")))
        ElseIf g_ELMOEInvoice Then
        ElseIf Not CBool(.Field("P_DirectDebit")) Then
          AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("P_RegNo")))
        End If

        SAFSelValues.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
        SAFSelValues = Nothing
      Else
        ' When the invoice names an account, the same rules apply to the joined BA and B columns
        ' instead of a second query.
        If CBool(.Field("P_DirectDebit")) Then
          AddDOMAttribute(domInvoice, "channelId", Trim(.Field("CorrespAccount")))
        ElseIf Len(Trim(.Field("P_channelID"))) > 0 Then
          AddDOMAttribute(domInvoice, "channelId", Trim(.Field("P_channelID")))
        End If

        If CStr(.Field("CorrespAccount")) = "NDEAEE2X" OrElse Not CBool(.Field("P_DirectDebit")) Then
          AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("P_RegNo")))
        Else
          If Len(Trim(.Field("BankAccNo"))) > 35 Then
            mErrText = Trim(.Field("BankAccNo")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenBankAccNo)
            GoTo EXIT_INVOICE
          End If
          AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("BankAccNo")))
        End If
      End If

      ' U_ChannelAddress is selected only when bU_ChannelAddress_Exists and is otherwise an empty
      ' string; a non-empty value is written as channelAddress after the rule-based one.
      If Trim(.Field("U_ChannelAddress")) <> "" Then
        AddDOMAttribute(domInvoice, "channelAddress", Trim(.Field("U_ChannelAddress")))
      End If

      If Len(FactoringContractNo) > 0 Then
        AddDOMAttribute(domInvoice, "factoring", "YES")
      End If

      ' On every completed invoice, InvoiceParties holds SellerParty, BuyerParty and PayerParty;
      ' RecipientParty, DeliveryParty and FactorParty are added only when their options allow.
      StartDOMElement(domParties, domInvoice, "InvoiceParties", 2)

      StartDOMElement(domParty, domParties, "SellerParty", 3)

      ' Seller data comes wholly from owner fields on the class, not from qRS, so it is the same
      ' on every invoice of the run.
      AddPartyElements("SellerParty", 0, mOwnerCode, mOwnerName, "", mOwnerRegNo, mOwnerTaxOfficeCode, mOContactName, mOContactIDCode, mOPhone, mOFax, mOContactE_mail, mOLegalAddr, mOLegalCity, mOLocationAddr, mOLocationCity)

      ' Writes one AccountInfo per owner account. When CheckIBAN returns the upper-cased number
      ' unchanged, the number goes to IBAN, and AccountNumber repeats it only if
      ' gIBANToAccountNumber is set; otherwise the number goes to AccountNumber and IBAN is empty.
      For i = 0 To UBound(mOBankAccount, 2)
        StartDOMElement(eAccountInfo, domParty, "AccountInfo", 4)

        If SAFServFunctions.CheckIBAN(UCase(mOBankAccount(0, i))) = UCase(mOBankAccount(0, i)) Then
          If gIBANToAccountNumber Then
            AddDOMElement(eAccountInfo, "AccountNumber", UCase(mOBankAccount(0, i)), 5, False)
          Else
            AddDOMElement(eAccountInfo, "AccountNumber", "", 5, False)
          End If

          AddDOMElement(eAccountInfo, "IBAN", UCase(mOBankAccount(0, i)), 5, False)
        Else
          AddDOMElement(eAccountInfo, "AccountNumber", UCase(mOBankAccount(0, i)), 5, False)
          AddDOMElement(eAccountInfo, "IBAN", "", 5, False)
        End If

        If Len(mOBankAccount(2, i)) > 0 Then
          AddDOMElement(eAccountInfo, "BIC", mOBankAccount(2, i), 5, False)
        End If

        If Len(mOBankAccount(3, i)) > 0 Then
          AddDOMElement(eAccountInfo, "BankName", mOBankAccount(3, i), 5, False)
        End If

        EndDOMElement(eAccountInfo, 4)
      Next i

      EndDOMElement(domParty, 3)

      StartDOMElement(domParty, domParties, "BuyerParty", 3)

      ' Buyer data comes from the C_ columns plus the contact person; the contact name is the
      ' trimmed first and last name joined by a space, so a missing contact yields a single space.
      ' A non-empty return from AddPartyElements is an error and aborts the invoice.
      mErrText = AddPartyElements("BuyerParty", 0, .Field("C_Code"), .Field("CompanyName"), .Field("DepId"), .Field("C_RegNo"), .Field("C_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("C_LegalAddr"), .Field("C_LegalCity"), .Field("C_LocationAddr"), .Field("C_LocationCity"))

      If mErrText <> "" Then
        GoTo EXIT_INVOICE
      End If

      EndDOMElement(domParty, 3)

      ' The option value 'Buyer' repeats the buyer data, and any other non-empty value uses the
      ' partner (P_) data, like PayerParty. The ID argument is 0 when the partner is the buyer
      ' company itself, and the partner ID otherwise.
      If CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "RecipientParty")) <> "" Then
        StartDOMElement(domParty, domParties, "RecipientParty", 3)

        If CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "RecipientParty")) = "Buyer" Then
          mErrText = AddPartyElements("RecipientParty", 0, .Field("C_Code"), .Field("CompanyName"), .Field("DepId"), .Field("C_RegNo"), .Field("C_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("C_LegalAddr"), .Field("C_LegalCity"), .Field("C_LocationAddr"), .Field("C_LocationCity"))
        Else
          mErrText = AddPartyElements("RecipientParty", If(CInt(.Field("IDPartner")) = CInt(.Field("IDGRCompany")), 0, CInt(.Field("IDPartner"))), .Field("P_Code"), .Field("PartnerName"), "", .Field("P_RegNo"), .Field("P_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("P_LegalAddr"), .Field("P_LegalCity"), .Field("P_LocationAddr"), .Field("P_LocationCity"))
        End If

        If mErrText <> "" Then
          GoTo EXIT_INVOICE
        End If

        EndDOMElement(domParty, 3)
      End If

      ' DeliveryParty appears only when the address column survived the field checks above; it
      ' carries the buyer's data, with location address and city replaced by the configured
      ' delivery columns.
      If InStr(deliveryPartyFieldName_SELECT, "DeliveryPartyAddress") > 0 Then
        StartDOMElement(domParty, domParties, "DeliveryParty", 3)

        mErrText = AddPartyElements("DeliveryParty", 0, .Field("C_Code"), .Field("CompanyName"), .Field("DepId"), .Field("C_RegNo"), .Field("C_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("C_LegalAddr"), .Field("C_LegalCity"), .Field("DeliveryPartyAddress"), .Field("DeliveryPartyCity"))

        If mErrText <> "" Then
          GoTo EXIT_INVOICE
        End If

        EndDOMElement(domParty, 3)
      End If


      StartDOMElement(domParty, domParties, "PayerParty", 3)

      mErrText = AddPartyElements("PayerParty", If(CInt(.Field("IDPartner")) = CInt(.Field("IDGRCompany")), 0, CInt(.Field("IDPartner"))), .Field("P_Code"), .Field("PartnerName"), "", .Field("P_RegNo"), .Field("P_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("P_LegalAddr"), .Field("P_LegalCity"), .Field("P_LocationAddr"), .Field("P_LocationCity"))


      If mErrText <> "" Then
        GoTo EXIT_INVOICE
      End If

      EndDOMElement(domParty, 3)

      ' FactorParty needs a factoring contract on this invoice, a factoring partner and a version
      ' other than 1.11. Its AccountInfo uses the factor's account chosen through BA31; IBAN
      ' always gets the account number, and AccountNumber repeats it only with
      ' gIBANToAccountNumber.
      If FactoringContractNo <> "" AndAlso mFactoringPartnerID <> 0 AndAlso mVersionNumber <> "1.11" Then
        StartDOMElement(domParty, domParties, "FactorParty", 3)

        mErrText = AddPartyElements("PayerParty", If(mFactoringPartnerID = CInt(.Field("IDGRCompany")), 0, mFactoringPartnerID), .Field("F_Code"), .Field("F_Name"), "", .Field("F_RegNo"), .Field("F_TaxOfficeCode"), Trim(.Field("FirstName")) & " " & Trim(.Field("SurName")), .Field("IdentityCode"), .Field("Phone"), .Field("Fax"), .Field("E_mail"), .Field("F_LegalAddr"), .Field("F_LegalCity"), .Field("F_LocationAddr"), .Field("F_LocationCity"))

        If mErrText <> "" Then
          GoTo EXIT_INVOICE
        End If

        If CStr(.Field("F_BankAccNo")) <> "" Then
          StartDOMElement(eAccountInfo, domParty, "AccountInfo", 4)

          If gIBANToAccountNumber Then
            AddDOMElement(eAccountInfo, "AccountNumber", UCase(.Field("F_BankAccNo")), 5, False)
          Else
            AddDOMElement(eAccountInfo, "AccountNumber", "", 5, False)
          End If

          AddDOMElement(eAccountInfo, "IBAN", UCase(.Field("F_BankAccNo")), 5, False)

          If Len(CStr(.Field("F_CorrespAccount"))) > 0 Then
            AddDOMElement(eAccountInfo, "BIC", CStr(.Field("F_CorrespAccount")), 5, False)
          End If

          If Len(CStr(.Field("F_BankName"))) > 0 Then
            AddDOMElement(eAccountInfo, "BankName", CStr(.Field("F_BankName")), 5, False)
          End If

          EndDOMElement(eAccountInfo, 4)
        End If

        EndDOMElement(domParty, 3)
      End If

      EndDOMElement(domParties, 2)

      StartDOMElement(domeInvoiceGr, domInvoice, "InvoiceInformation", 2)

      StartDOMElement(eItemEntry, domeInvoiceGr, "Type", 3)

      ' A negative TotalAmount marks a credit note: type CRE, plus SourceInvoice naming a previous
      ' SDInvoice linked through GDocRel when one exists. DocumentName below uses the same sign
      ' test.
      If CDec(.Field("TotalAmount")) < 0 Then
        AddDOMAttribute(eItemEntry, "type", "CRE")

        If Len(.Field("Prev_SourceDocNo")) = 0 Then
          EndDOMElement(eItemEntry, 0)
        Else
          AddDOMElement(eItemEntry, "SourceInvoice", .Field("Prev_SourceDocNo"), 4, False)
          EndDOMElement(eItemEntry, 3)
        End If
      Else
        AddDOMAttribute(eItemEntry, "type", "DEB")
        EndDOMElement(eItemEntry, 0)
      End If

      If Len(FactoringContractNo) > 0 Then
        AddDOMElement(domeInvoiceGr, "FactorContractNumber", FactoringContractNo, 3, False)
      End If

      ' ContractNumber comes from the register named by mContractNoRegister: Partner and Worker
      ' map to fixed tables, a listed name is used as the table, and any other name must be a
      ' field of mRefType read directly, or the export stops. Wrapping both sides in commas keeps
      ' a partial name such as GRTA from matching GRTAX.
      If mContractNoRegister <> "" Then
        query = ""

        If mContractNoRegister = "Partner" Then
          deliveryPartyClassTable = "GRCompany"
        ElseIf mContractNoRegister = "Worker" Then
          deliveryPartyClassTable = "EREmployee"
        ElseIf InStr(",GRCOMPCONTPERSON,DRINTRTRANSPORT,DRINTRTERMDELIVERY,DRINTRCUSTOMSPROC,GRPRICELIST,GRTERMPAYMENT,GRTERMDELIVERY,BRACCOUNT,DRSTORE,EREMPLOYEE,GAREGISTER1,GAREGISTER2,GAREGISTER3,GAREGISTER4,GAREGISTER5,GBREGISTER1,GBREGISTER2,GBREGISTER3,GBREGISTER4,GBREGISTER5,GDCONTRACT,GRCOMPANY,GRCURRENCY,GRDEPARTMENT,GRPROJECT,GRTAX,", "," & mContractNoRegister & ",", CompareMethod.Text) > 0 Then
          deliveryPartyClassTable = mContractNoRegister
        Else
          SAFObj = mServer.NewObject(mRefType)

          If (SAFObj.Fields.Exists(mContractNoRegister)) = False Then
            mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrContractNoRegister)
            GoTo EXIT_INVOICE
          End If

          SAFObj.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
          SAFObj = Nothing

          query = "select " & mContractNoRegister & " as Code from " & mRefType & " where ID=" & SDInvoiceID
        End If

        If query = "" Then
          ' The document column is ID followed by the register name, so Partner joins GRCompany on
          ' D.IDPartner and reads its Code.
          query = "select R.Code" & vbNewLine & _
                  "from GDocument D with (nolock) inner join " & deliveryPartyClassTable & " R with (nolock) on R.ID=D.ID" & mContractNoRegister & vbNewLine & _
                  "where D.ID=" & SDInvoiceID
        End If

        ' An empty Code leaves ContractNumber out of the output.
        SAFSelValues = mSAFConnect.Parent.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
        If CStr(SAFSelValues.Field("Code")) <> "" Then
          AddDOMElement(domeInvoiceGr, "ContractNumber", CStr(SAFSelValues.Field("Code")), 3, False)
        End If
      End If

      AddDOMElement(domeInvoiceGr, "DocumentName", If(CDec(.Field("TotalAmount")) < 0, "Kreeditarve", "Arve"), 3, False)
      AddDOMElement(domeInvoiceGr, "InvoiceNumber", CStr(.Field("SourceDocNo")), 3, False)

      ' The explanation is cut to 100 characters here; up to 500 characters of it go to
      ' AdditionalInformation after the items.
      If Len(Trim(.Field("Explanation"))) > 0 Then
        AddDOMElement(domeInvoiceGr, "InvoiceContentText", Left(Trim(.Field("Explanation")), 100), 3, False)
      End If

      AddDOMElement(domeInvoiceGr, "PaymentReferenceNumber", .Field("ReferenceNo"), 3, False)
      AddDOMElement(domeInvoiceGr, "InvoiceDate", CDate(.Field("DocDate")), 3, False)

      ' DueDate is written only when the prompt date falls after the invoice date. FineRatePerDay
      ' is written only when the prompt date is later than 1 Jan 1900 and the first term payment
      ' row has a non-zero penalty.
      If CDate(.Field("PromptDate")) > CDate(.Field("DocDate")) Then
        AddDOMElement(domeInvoiceGr, "DueDate", CDate(.Field("PromptDate")), 3, False)
      End If

      If CDate(.Field("PromptDate")) > #1/1/1900# And CDec(.Field("PenaltyPercent")) <> 0 Then
        AddDOMElement(domeInvoiceGr, "FineRatePerDay", .Field("PenaltyPercent"), 3, False)
      End If

      ' The import status is passed on as an extension only for these two values; the SoftwareID
      ' extension that follows is written on every invoice.
      If mEAKImportStatus = "Imported" Or mEAKImportStatus = "Sent" Then
        StartDOMElement(eItemEntry, domeInvoiceGr, "Extension", 3)
        AddDOMAttribute(eItemEntry, "extensionId", "eakStatusAfterImport")

        AddDOMElement(eItemEntry, "InformationContent", mEAKImportStatus, 4, False)
        EndDOMElement(eItemEntry, 3)
      End If

      StartDOMElement(eItemEntry, domeInvoiceGr, "Extension", 3)
      AddDOMAttribute(eItemEntry, "extensionId", "SoftwareID")
      AddDOMElement(eItemEntry, "InformationContent", "SAF_MELLARIA", 4, False)
      EndDOMElement(eItemEntry, 3)

      EndDOMElement(domeInvoiceGr, 2)

      StartDOMElement(domeInvoiceGr, domInvoice, "InvoiceSumGroup", 2)

      ' Previous due and penalty are read first from an external balance table, chosen by a name
      ' found in the connection's string attributes; errors there are ignored until error jumping
      ' is restored. If no row is found, a temporary VPIBalance record is created for this
      ' invoice, MakeReport is run on it, the result is read, and the record is deleted.
      If CBool(ParamsValue(mProperties, "EKKTContractBalance")) Then
        i = 0
        BCUnpaidA = 0
        penaltyA = 0

        On Error Resume Next

        connectAttributes = CStr(mSAFConnect.Attributes(ISAFConnectAttributeEnum.saStringAttributes))

        If InStr(connectAttributes, "Prironex_EUR", CompareMethod.Text) > 0 Then
          SAFSelValues = mServer.InitObject("select PrevDue, PrevPenalty from Prironex_EUR_toits.dbo.IBalance with (nolock) where InvoiceID=" & SDInvoiceID, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
        ElseIf InStr(connectAttributes, "Radix", CompareMethod.Text) > 0 Then
          SAFSelValues = mServer.InitObject("select PrevDue, PrevPenalty from Prironex_EUR_toits.dbo.IBalance_Radix with (nolock) where InvoiceID=" & SDInvoiceID, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
        ElseIf InStr(connectAttributes, "SYLANEX_Teenused", CompareMethod.Text) > 0 Then
          SAFSelValues = mServer.InitObject("select PrevDue, PrevPenalty from Prironex_EUR_toits.dbo.IBalance_SYLANEX with (nolock) where InvoiceID=" & SDInvoiceID, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
        Else
          SAFSelValues = Nothing
        End If

        On Error GoTo EXIT_INVOICE

        If SAFSelValues IsNot Nothing Then
          If SAFSelValues.EOF = False Then
            BCUnpaidA = SAFSelValues.Field("PrevDue")
            penaltyA = SAFSelValues.Field("PrevPenalty")

            i = 1
          End If

          SAFSelValues.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
        End If

        SAFSelValues = Nothing

        ' i is still 0 here when no external balance row was found.
        If i = 0 Then
          SAFObj = mSAFConnect.Parent.NewObject("VPIBalance")

          SAFObj.Init()
          SAFObj.AddNew()
          SAFObj.Field("SDInvoiceIDs") = CStr(SDInvoiceID)
          SAFObj.Update()

          qParams = mSAFConnect.Parent.newISAFParams()
          SAFServFunctions.ParamsValue(qParams, "ID", "1") = SAFObj.Field("ID")

          SAFObj.Execute("MakeReport", qParams, 0)

          ' PrevDue is the report amount minus the paid amount, floored at 0: A 120 and VA 80 give
          ' 40, while A 120 and VA 150 give 0. PrevPenalty is the total of a same-day
          ' Viivisarve-series invoice of the same partner, and documents of that series are
          ' excluded from A and VA.
          query = "select case when isnull(R.A,0)-isnull(R.VA,0)>0 then isnull(R.A,0)-isnull(R.VA,0) else 0 end as PrevDue" & vbNewLine & _
            vbTab & ", isnull((select top 1 X.TotalAmount" & vbNewLine & _
            vbTab & vbTab & "from SDInvoice X inner join GRDocSeries Y with (nolock) on Y.ID=X.IDGRDocSeries" & vbNewLine & _
            vbTab & vbTab & "where X.DocDate=" & SAFServFunctions.SQLDate(CDate(.Field("DocDate")), False, False) & " and X.IDPartner=B.IDGRCompany and Y.Code=N'Viivisarve'),0) as PrevPenalty" & vbNewLine & _
            "from VPIBalanceRow B with (nolock)" & vbNewLine & _
            vbTab & "left join (select A.IDSDInvoice, A.IDVPIBalance, sum(A.AmountBase) as A, sum(A.VAmountBase) as VA" & vbNewLine & _
            vbTab & vbTab & vbTab & "from VPIBalanceDoc A" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & "inner join GDocument D with (nolock) on D.ID=A.IDGDocument" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & "inner join GRDocSeries S with (nolock) on S.ID=D.IDGRDocSeries" & vbNewLine & _
            vbTab & vbTab & vbTab & "where A.IDSDInvoice<>A.IDGDocument and not (A.IDSourceDoc is null and A.SYS_FLAGS=1) and S.Code<>N'Viivisarve'" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & "and ((A.DocName=N'SDInvoice' and A.DocState=N'') or A.DocName<>N'SDInvoice')" & vbNewLine & _
            "               and not exists(select *" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "from VPIBalanceDoc X with (nolock)" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "where A.IDVPIBalance=X.IDVPIBalance and A.IDSourceDoc=X.IDGDocument and X.IDSDInvoice<>X.IDGDocument" & vbNewLine & _
            "                            and not (X.IDSourceDoc Is null and X.SYS_FLAGS=1) and X.DocState=N'F')" & vbNewLine & _
            vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "group by A.IDSDInvoice, A.IDVPIBalance) R on B.IDVPIBalance=R.IDVPIBalance and B.IDGDocument=R.IDSDInvoice" & vbNewLine & _
            "where B.IDVPIBalance=" & SAFObj.Field("ID")

          SAFSelValues = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
          If SAFSelValues.EOF = False Then
            BCUnpaidA = SAFSelValues.Field("PrevDue")
            penaltyA = SAFSelValues.Field("PrevPenalty")

            i = 1
          End If

          ' The temporary VPIBalance record is deleted once its rows have been read, before the
          ' objects are released.
          mSAFConnect.ExecuteSQL("delete from VPIBalance where ID=" & SAFObj.Field("ID"))

          SAFObj.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
          SAFObj = Nothing

          SAFSelValues.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
          SAFSelValues = Nothing

          qParams = Nothing
        End If

        ' Balance gives the invoice date as BalanceDate and the previous due as BalanceEnd; the
        ' penalty goes to PenaltySum below.
        If i > 0 Then
          StartDOMElement(eItemEntry, domeInvoiceGr, "Balance", 3)
          AddDOMElement(eItemEntry, "BalanceDate", CDate(.Field("DocDate")), 4, True)

          AddDOMElement(eItemEntry, "BalanceEnd", BCUnpaidA, 4, True)
          EndDOMElement(eItemEntry, 3)
        End If
      End If

      ' InvoiceSum is the net amount summed from GDTax, not from the item rows.
      AddDOMElement(domeInvoiceGr, "InvoiceSum", .Field("NetAmount"), 3, True)
      AddDOMElement(domeInvoiceGr, "PenaltySum", penaltyA, 3, True)
      AddDOMElement(domeInvoiceGr, "Rounding", .Field("ApproxDifference"), 3, True)


      ' With exactly one tax row, the header sums are used; otherwise GDTax is regrouped per rate,
      ' and when there are no tax rows that query returns nothing, so no VAT element is written.
      If CInt(.Field("TaxCount")) = 1 Then
        StartDOMElement(eItemEntry, domeInvoiceGr, "VAT", 4)
        AddDOMElement(eItemEntry, "SumBeforeVAT", .Field("NetAmount"), 5, True)
        AddDOMElement(eItemEntry, "VATRate", .Field("TaxPercent"), 5, True)
        AddDOMElement(eItemEntry, "VATSum", .Field("TaxAmount"), 5, True)
        EndDOMElement(eItemEntry, 4)
      Else
        query = "SELECT T.TaxPercent, SUM(D.Amount) AS A, SUM(D.TaxAmount) AS TaxA" & vbNewLine & _
     "FROM GDTax D INNER JOIN GRTax T ON T.ID=D.IDGRTax" & vbNewLine & _
     "WHERE D.IDGDocument=" & SDInvoiceID & vbNewLine & _
     "GROUP BY T.TaxPercent"

        SAFSelValues = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)

        Do Until SAFSelValues.EOF

          StartDOMElement(eItemEntry, domeInvoiceGr, "VAT", 4)
          AddDOMElement(eItemEntry, "SumBeforeVAT", SAFSelValues.Field("A"), 5, True)

          AddDOMElement(eItemEntry, "VATRate", SAFSelValues.Field("TaxPercent"), 5, True)
          AddDOMElement(eItemEntry, "VATSum", SAFSelValues.Field("TaxA"), 5, True)
          EndDOMElement(eItemEntry, 4)

          SAFSelValues.NextRec()
        Loop

        SAFSelValues.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
        SAFSelValues = Nothing
      End If

      AddDOMElement(domeInvoiceGr, "TotalSum", .Field("TotalAmount"), 3, True)
      ' TotalToPay adds any previous due and penalty: a total of 100, due of 30 and penalty of
      ' 2.50 give 132.50. Currency is the first three letters of the code, upper-cased.
      AddDOMElement(domeInvoiceGr, "TotalToPay", CDec(.Field("TotalAmount")) + BCUnpaidA + penaltyA, 3, True)
      AddDOMElement(domeInvoiceGr, "Currency", UCase(Left(.Field("Cur_Code"), 3)), 3, False)

      EndDOMElement(domeInvoiceGr, 2)
    End With

    domInvoiceDetail = Nothing
    eItemEntryGr = Nothing
    eItemEntry = Nothing
    ' These two strings gather the extra item-row select columns and their matching group-by
    ' terms, one pair per mItemReserveFields entry.
    ItemReserve_SourceSelect = ""
    ItemReserve_GroupBy = ""

    ' mItemReserveFields is read as (attribute, entry): 0 is the extensionId, 1 the column, 2 the
    ' table, 3 the link expression and 4 a type code. For the listed type codes, the value is
    ' converted with style 120 and cut to 10 characters, giving yyyy-mm-dd.
    If Not mItemReserveFields Is Nothing Then
      For i = 0 To UBound(mItemReserveFields, 2)
        Select Case mItemReserveFields(4, i)
          Case "8", "22", "23"
            ' A link of D.ID reads the column from the document, an L_ table is matched on IDRef,
            ' a link longer than four characters is matched against X.ID, and anything shorter
            ' reads the invoice row R. D.ID is tested first because it is itself four characters
            ' long.
            If mItemReserveFields(3, i) = "D.ID" Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", left(convert(nvarchar,D." & mItemReserveFields(1, i) & ",120),10) as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", left(convert(nvarchar,D." & mItemReserveFields(1, i) & ",120),10)"
            ElseIf Left(mItemReserveFields(2, i), 2) = "L_" Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", (select top 1 left(convert(nvarchar,X." & mItemReserveFields(1, i) & ",120),10) from " & mItemReserveFields(2, i) & " X with (nolock)" &
              " where D.ID=X.IDRef) as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", D.ID"
            ElseIf Len(mItemReserveFields(3, i)) > 4 Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", (select top 1 left(convert(nvarchar,X." & mItemReserveFields(1, i) & ",120),10) from " & mItemReserveFields(2, i) & " X with (nolock)" &
              " where X.ID=" & mItemReserveFields(3, i) & ") as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", " & mItemReserveFields(3, i)
            Else
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", left(convert(nvarchar,R." & mItemReserveFields(1, i) & ",120),10) as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", left(convert(nvarchar,R." & mItemReserveFields(1, i) & ",120),10)"
            End If
          Case Else
            If mItemReserveFields(3, i) = "D.ID" Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", D." & mItemReserveFields(1, i) & " as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", D." & mItemReserveFields(1, i)
            ElseIf Left(mItemReserveFields(2, i), 2) = "L_" Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", (select top 1 X." & mItemReserveFields(1, i) & " from " & mItemReserveFields(2, i) & " X with (nolock)" &
              " where D.ID=X.IDRef) as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", D.ID"
            ElseIf Len(mItemReserveFields(3, i)) > 4 Then
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", (select top 1 X." & mItemReserveFields(1, i) & " from " & mItemReserveFields(2, i) & " X with (nolock)" &
              " where X.ID=" & mItemReserveFields(3, i) & ") as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", " & mItemReserveFields(3, i)
            Else
              ItemReserve_SourceSelect = ItemReserve_SourceSelect & ", R." & mItemReserveFields(1, i) & " as ItemReserve_" & CStr(i)

              ItemReserve_GroupBy = ItemReserve_GroupBy & ", R." & mItemReserveFields(1, i)
            End If
        End Select
      Next
    End If

    StartDOMElement(domInvoiceDetail, domInvoice, "InvoiceItem", 2)

    StartDOMElement(eItemEntryGr, domInvoiceDetail, "InvoiceItemGroup", 3)

    query = "from SDInvoiceRow R" & vbNewLine & _
       "   inner join GRArticle A ON A.ID=R.IDGRArticle" & vbNewLine & _
       "   inner join GDocument D ON D.ID=R.IDSDInvoice" & vbNewLine & _
       "   inner join GRCompany C ON C.ID=D.IDGRCompany" & vbNewLine & _
       "   left join DRIntrCNCode E ON E.ID=A.IDDRIntrCNCode" & vbNewLine & _
       "   left join GRUnit U ON U.ID=R.IDGRUnit" & vbNewLine & _
       vbTab & "left join GRTax T1 ON T1.ID=R.IDGRTax" & vbNewLine & _
       vbTab & "left join GRTax T2 ON T2.ID=D.IDGRTax"

    ' GroupRows merges rows with the same code, EAN, unit and tax rate, summing quantity, tax and
    ' amount; Price is 0 there, so ItemPrice is later omitted. With mUseArticleClassification, the
    ' buyer class's code and barcode take precedence, and an empty tProductIDField falls back to
    ' the article code.
    If CBool(mSAFConnect.GetUserOption(0, "E_Invoice", "GroupRows", 0)) Then
      If mUseArticleClassification Then
        query = "select min(R.ID) as ID, isnull(CR.Code,case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end) as Code, isnull(CR.Code,case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end) as Name, isnull(CR.BarCode,E.Code) as EAN, U.Code AS ItemUnit, isnull(T1.TaxPercent,T2.TaxPercent) as TaxPercent" & vbNewLine & _
         "   , sum(R.Quantity) as Quantity, sum(R.TaxAmount) as TaxAmount, sum(R.Amount) as Amount, 0 as Price" & ItemReserve_SourceSelect & vbNewLine & query & vbNewLine & _
         "   left join (SELECT B.IDGRClass, B.IDGRArticle, min(B.Code) as Code, min(B.BarCode) as BarCode" & vbNewLine & _
         "           from GRClassRow B with (nolock)" & vbNewLine & _
         "           group by B.IDGRClass, B.IDGRArticle) CR ON A.ID=CR.IDGRArticle and CR.IDGRClass=C.IDGRClass" & vbNewLine & _
         "where D.RefType=N'SDInvoice' and D.ID=" & SDInvoiceID & vbNewLine & _
         "group by isnull(CR.Code,case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end), isnull(CR.BarCode,E.Code), U.Code, isnull(T1.TaxPercent,T2.TaxPercent)" & ItemReserve_GroupBy
      Else
        query = "select min(R.ID) as ID, case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end as Code, case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end as Name, E.Code AS EAN, U.Code as ItemUnit, isnull(T1.TaxPercent,T2.TaxPercent) as TaxPercent" & vbNewLine & _
         "   , sum(R.Quantity) as Quantity, sum(R.TaxAmount) as TaxAmount, sum(R.Amount) as Amount, 0 as Price" & ItemReserve_SourceSelect & vbNewLine & query & vbNewLine & _
         "where D.RefType=N'SDInvoice' and D.ID=" & SDInvoiceID & vbNewLine & _
         "group by case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end, E.Code, U.Code, isnull(T1.TaxPercent,T2.TaxPercent)" & ItemReserve_GroupBy
      End If
    Else
      ' P gives each company a unit-price accuracy: its own, else its settlement company's, else
      ' the UnitPriceDecimals option, else 5.
      query = query & vbNewLine & _
       vbTab & "left join (select C.ID as IDGRCompany" & vbNewLine & _
       vbTab & vbTab & vbTab & ", case when min(case C.UnitPriceAccuracy when 0 then isnull(C2.UnitPriceAccuracy,0) else C.UnitPriceAccuracy end)=0" & vbNewLine & _
       vbTab & vbTab & vbTab & vbTab & "then (select top 1 case when isnull(Optvalue,0)=0 then 5 else OptValue end from SAFUserOption with (nolock) where Category=N'GDocument' and Name=N'UnitPriceDecimals' and IDSAFUser IS NULL)" & vbNewLine & _
       vbTab & vbTab & vbTab & vbTab & "else min(case C.UnitPriceAccuracy when 0 then isnull(C2.UnitPriceAccuracy,0) else C.UnitPriceAccuracy end) end as Accuracy" & vbNewLine & _
       vbTab & vbTab & "from GRCompany C with (nolock)" & vbNewLine & _
       vbTab & vbTab & vbTab & "left join GRCompany C2 with (nolock) on C2.ID=C.IDSettlCompany" & vbNewLine & _
       vbTab & vbTab & "group by C.ID) P on C.ID=P.IDGRCompany"

      ' Price is the stored price when base quantity times price rounds to the amount; otherwise
      ' it is amount over base quantity at that accuracy, rounded to 4. For example, quantity 3,
      ' price 3.33 and amount 10.00 give 9.99, so the price becomes 3.3333; a quantity of 0 gives
      ' 0.
      If mUseArticleClassification Then
        query = "select R.ID, isnull(CR.Code,case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end) as Code, case when R.Name=N'' then A.Name else R.Name end as Name, isnull(CR.BarCode,E.Code) as EAN, U.Code AS ItemUnit, isnull(T1.TaxPercent,T2.TaxPercent) as TaxPercent" & vbNewLine & _
         "   , R.Quantity, R.TaxAmount, R.Amount" & ItemReserve_SourceSelect & vbNewLine & _
         "   , round(case when round(R.BaseQuantity*R.Price,2)=round(R.Amount,2) then R.Price else case R.BaseQuantity when 0 then 0 else round(R.Amount/R.BaseQuantity,isnull(P.Accuracy,5)) end end,4) as Price" & vbNewLine & query & vbNewLine & _
         "   left join (SELECT B.IDGRClass, B.IDGRArticle, min(B.Code) as Code, min(B.BarCode) as BarCode" & vbNewLine & _
         "           from GRClassRow B with (nolock)" & vbNewLine & _
         "           group by B.IDGRClass, B.IDGRArticle) CR ON A.ID=CR.IDGRArticle and CR.IDGRClass=C.IDGRClass" & vbNewLine & _
         "where D.RefType=N'SDInvoice' and D.ID=" & SDInvoiceID
      Else
        query = "select R.ID, case when isnull(" & tProductIDField & ",N'')=N'' then A.Code else " & tProductIDField & " end as Code, case when R.Name=N'' then A.Name else R.Name end as Name, E.Code AS EAN, U.Code as ItemUnit, isnull(T1.TaxPercent,T2.TaxPercent) as TaxPercent" & vbNewLine & _
         "   , R.Quantity, R.TaxAmount, R.Amount" & ItemReserve_SourceSelect & vbNewLine & _
         "   , round(case when round(R.BaseQuantity*R.Price,2)=round(R.Amount,2) then R.Price else case R.BaseQuantity when 0 then 0 else round(R.Amount/R.BaseQuantity,isnull(P.Accuracy,5)) end end,4) as Price" & vbNewLine & query & vbNewLine & _
         "where D.RefType=N'SDInvoice' and D.ID=" & SDInvoiceID
      End If
    End If


    ' When this property is set, the row query switches to the consignment's store rows.
    ' SDInvoiceRow and IDSDInvoice must be replaced before SDInvoice; in the other order they
    ' would become SDConsignmDRow and IDSDConsignmD. The last replace points D.ID at the
    ' consignment kept in IDGDocument.
    If CBool(ParamsValue(mProperties, "ZensadexExport")) Then
      query = Replace(query, "SDInvoiceRow", "DDStoreDRow")
      query = Replace(query, "IDSDInvoice", "IDGDocument")
      query = Replace(query, "SDInvoice", "SDConsignmD")
      query = Replace(query, "D.ID=" & SDInvoiceID, "D.ID=" & IDGDocument)
    End If

    SAFSelValues = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)
    ' rowsTotal starts at 0 and adds amount plus VAT per row; invoiceRowCount is the header's
    ' count of SDInvoiceRow rows.
    rowNo = 1
    invoiceRowCount = CInt(qRS.Field("rowCount"))

    With SAFSelValues
      Do Until .EOF

        ' A row without stored tax gets amount times rate, rounded to 2, so 100 at 20 percent
        ' gives 20.00.
        If CDec(.Field("TaxAmount")) = 0 Then
          rowTaxAmount = SAFServFunctions.Round(CDec(.Field("Amount")) * CDec(.Field("TaxPercent")) / 100, 2)
        Else
          rowTaxAmount = .Field("TaxAmount")
        End If

        rowsTotal = rowsTotal + CDec(.Field("Amount")) + rowTaxAmount

        ' On the row whose number equals the header row count, the gap between the running total
        ' and TotalAmount plus rounding is moved into that row's VAT. For example, rows totalling
        ' 120.01 against 120.00 with no rounding lower the last VAT by 0.01.
        If rowNo = invoiceRowCount Then
          If rowsTotal <> dueA + ApproxDifference_Prev Then
            rowTaxAmount = (rowTaxAmount + dueA + ApproxDifference_Prev) - rowsTotal
          End If
        End If

        StartDOMElement(eItemEntry, eItemEntryGr, "ItemEntry", 4)

        ' Row checks run before anything is added to the item, and a failure drops the whole
        ' invoice.
        If Len(Trim(.Field("EAN"))) > 100 Then
          mErrText = Trim(.Field("EAN")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrItemEAN)
          GoTo EXIT_INVOICE
        ElseIf Len(Trim(.Field("ItemUnit"))) > 20 Then
          mErrText = Trim(.Field("ItemUnit")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrItemUnit)
          GoTo EXIT_INVOICE
        End If

        ' The product ID is cut to 20 characters and the description to 500; CustomerRef is the
        ' header's value, repeated on every item.
        AddDOMElement(eItemEntry, "SellerProductId", Left(Trim(.Field("code")), 20), 5, False)

        If Trim(qRS.Field("CustomerRef")) <> "" Then
          AddDOMElement(eItemEntry, "CustomerRef", Left(Trim(qRS.Field("CustomerRef")), 100), 5, False)
        End If

        AddDOMElement(eItemEntry, "Description", Left(Trim(.Field("Name")), 500), 5, False)
        AddDOMElement(eItemEntry, "EAN", Trim(.Field("EAN")), 5, False)

        ' Writes one ItemReserve per non-empty reserve column, labelled with its configured
        ' extensionId.
        If Not mItemReserveFields Is Nothing Then
          For i = 0 To UBound(mItemReserveFields, 2)
            If Trim(.Field("ItemReserve_" & CStr(i))) <> "" Then
              StartDOMElement(eAcctngItmEntry, eItemEntry, "ItemReserve", 5)
              AddDOMAttribute(eAcctngItmEntry, "extensionId", mItemReserveFields(0, i))
              AddDOMElement(eAcctngItmEntry, "InformationContent", Trim(.Field("ItemReserve_" & CStr(i))), 6, False)
              EndDOMElement(eAcctngItmEntry, 5)
            End If
          Next
        End If

        StartDOMElement(eAcctngItmEntry, eItemEntry, "ItemDetailInfo", 5)

        AddDOMElement(eAcctngItmEntry, "ItemUnit", Trim(.Field("ItemUnit")), 6, False)
        AddDOMElement(eAcctngItmEntry, "ItemAmount", .Field("Quantity"), 6, True)

        ' ItemPrice is omitted when the price is 0, which covers every grouped row.
        If CDec(.Field("Price")) <> 0 Then
          AddDOMElement(eAcctngItmEntry, "ItemPrice", .Field("Price"), 6, True)
        End If

        EndDOMElement(eAcctngItmEntry, 5)

        ' For store rows, Cost minus Amount is written as a DSC Addition with fixed text; a
        ' difference of zero writes nothing.
        If CBool(ParamsValue(mProperties, "ZensadexExport")) Then
          query = "select R.Cost-R.Amount as Amount from DDStoreDRow R with (nolock) where R.ID=" & .Field("ID")

          SAFObj = mServer.InitObject(query, "", "", "", SAFRecordSetType.rsOpenForwardOnly)

          If SAFObj.EOF = False Then
            If CDec(SAFObj.Field("Amount")) <> 0 Then
              StartDOMElement(eAcctngItmEntry, eItemEntry, "Addition", 5)
              AddDOMAttribute(eAcctngItmEntry, "addCode", "DSC")
              AddDOMElement(eAcctngItmEntry, "AddContent", "Püsikliendi soodustus", 6, False)
              AddDOMElement(eAcctngItmEntry, "AddSum", CDec(SAFObj.Field("Amount")), 6, False)
              EndDOMElement(eAcctngItmEntry, 5)
            End If
          End If
        End If

        ' Row VAT uses the possibly adjusted rowTaxAmount, and ItemTotal is the amount plus that
        ' VAT, so the item totals match TotalAmount plus rounding whenever the adjustment ran.
        StartDOMElement(eItemVAT, eItemEntry, "VAT", 5)
        AddDOMElement(eItemVAT, "SumBeforeVAT", .Field("Amount"), 6, True)
        AddDOMElement(eItemVAT, "VATRate", .Field("TaxPercent"), 6, True)
        AddDOMElement(eItemVAT, "VATSum", rowTaxAmount, 6, True)

        EndDOMElement(eItemVAT, 5)

        AddDOMElement(eItemEntry, "ItemTotal", CDec(.Field("Amount")) + rowTaxAmount, 5, True)
        EndDOMElement(eItemEntry, 4)

        rowNo = rowNo + 1
        .NextRec()
      Loop

      .Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
    End With

    SAFSelValues = Nothing

    EndDOMElement(eItemEntryGr, 3)
    EndDOMElement(domInvoiceDetail, 2)

    If Len(Trim(qRS.Field("Explanation"))) > 0 Then
      StartDOMElement(domeInvoiceGr, domInvoice, "AdditionalInformation", 2)
      AddDOMElement(domeInvoiceGr, "InformationContent", Left(Trim(qRS.Field("Explanation")), 500), 3, False)
      EndDOMElement(domeInvoiceGr, 2)
    End If

    ' The attachment is requested only outside EAK mode, with the current user's AddPdf option on
    ' and a version other than 1.11; it receives both the invoice ID and the consignment ID, which
    ' is 0 for other sources.
    If Not CBool(ParamsValue(mProperties, "EAK")) And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "AddPdf", False)) AndAlso mVersionNumber <> "1.11" Then
      mErrText = AddAttachmentFile(domInvoice, SDInvoiceID, IDGDocument, False)
    End If

    ' With debt reporting on and not disabled for the partner, the payable amount becomes the
    ' partner's whole outstanding balance up to this invoice date. The first invoice of a partner
    ' carries that balance, and partners already in mDueAmount_PartnerID get 0.
    If gAddDebtsToDirectDebts And Not CBool(qRS.Field("DisableEInvoiceDebts")) Then
      PartnerID = qRS.Field("IDPartner")
      validInvoice = False

      For i = 0 To UBound(mDueAmount_PartnerID, 1)
        If mDueAmount_PartnerID(i) = PartnerID Then
          validInvoice = True
          Exit For
        End If
      Next

      If validInvoice Then
        dueA = 0
      Else
        ' DueBase is this invoice plus the partner's other SDInvoices up to its date, minus
        ' incoming voucher settlements of the partner's documents up to that date, with two
        ' balance-document cases excluded. When no row returns, dueA keeps TotalAmount.
        SAFSelValues = mServer.InitObject("select D.TotalAmountBase" & vbNewLine & _
    "       +isnull((select sum(X.TotalAmountBase) from GDocument X where X.RefType=N'SDInvoice' and X.DocDate<=D.DocDate and X.IDPartner=D.IDPartner and X.ID<>D.ID),0)" & vbNewLine & _
    "       -isnull(" & vbNewLine & _
    "           (select sum(case when R.IsOutgo=0 then 1 else -1 end*(R.AmountBase-R.PAmountBase+R.ApproxDifferenceBase)+R.RateDiffLoss-R.RateDiffProfit)" & vbNewLine & _
    "           from GDocument V" & vbNewLine & _
    "               inner join L_VDVoucher L on V.ID=L.IDRef" & vbNewLine & _
    "               inner join VDVoucherRow R with (nolock) on V.ID=R.IDVDVoucher" & vbNewLine & _
    "               left join GDocument G with (nolock) on G.ID=R.IDSourceDoc" & vbNewLine & _
    "           where V.RefType=N'VDVoucher' and L.IsOutgo=0" & vbNewLine & _
    "               and G.IDPartner=D.IDPartner" & vbNewLine & _
    "               and V.DocDate<=D.DocDate" & vbNewLine & _
    "               and not (V.DocName=N'VDBalanceDoc' and R.IsOutgo=0 and isnull(G.RefType,N'')=N'VDVoucher')" & vbNewLine & _
    "               and not (V.DocName=N'VDBalanceDoc' and R.IsOutgo=1 and isnull(G.RefType,N'')=N'PDInvoice')" & vbNewLine & _
    "           ),0) as DueBase" & vbNewLine & _
    "from GDocument D with (nolock)" & vbNewLine & _
    "where D.ID=" & SDInvoiceID, "", "", "", SAFRecordSetType.rsOpenForwardOnly)

        If SAFSelValues.EOF = False Then
          ' The partner is stored at the new upper bound, so the search above finds it on later
          ' invoices.
          ReDim Preserve mDueAmount_PartnerID(i + 1)

          mDueAmount_PartnerID(UBound(mDueAmount_PartnerID, 1)) = PartnerID

          dueA = SAFSelValues.Field("DueBase")
        End If

        SAFSelValues.Attributes(ISAFObjectAttributeEnum.saNoPreRetrieval) = True
        SAFSelValues = Nothing
      End If
    End If

    With qRS
      Dim InvoicePurpose As String

      ' The payment description is the trimmed document number, up to 100 characters; when that is
      ' empty and there is no reference number, the raw value is used.
      InvoicePurpose = Left(Trim(.Field("SourceDocNo")), 100)

      If Len(InvoicePurpose) = 0 And Len(Trim(.Field("ReferenceNo"))) = 0 Then
        InvoicePurpose = .Field("SourceDocNo")
      End If

      ' A negative amount, such as a credit note's total, is shown as 0 and makes Payable NO; for
      ' example, -50 gives a PaymentTotalSum of 0.
      If dueA < 0 Then dueA = 0

      StartDOMElement(domeInvoiceGr, domInvoice, "PaymentInfo", 2)

      AddDOMElement(domeInvoiceGr, "Currency", UCase(Left(.Field("Cur_Code"), 3)), 3, False)
      AddDOMElement(domeInvoiceGr, "PaymentRefId", Trim(.Field("ReferenceNo")), 3, False)
      AddDOMElement(domeInvoiceGr, "PaymentDescription", InvoicePurpose, 3, False)

      AddDOMElement(domeInvoiceGr, "Payable", If(dueA > 0, "YES", "NO"), 3, False)

      AddDOMElement(domeInvoiceGr, "PayDueDate", .Field("PromptDate"), 3, False)
      AddDOMElement(domeInvoiceGr, "PaymentTotalSum", dueA, 3, True)
      AddDOMElement(domeInvoiceGr, "PayerName", .Field("PartnerName"), 3, False)
      AddDOMElement(domeInvoiceGr, "PaymentId", .Field("SourceDocNo"), 3, False)

      ' Factored invoices with a factor account are paid to the factor; all others are paid to the
      ' owner's first account, under its payee name or else the owner's name. PayToAccount is
      ' empty when CheckIBAN does not return the number unchanged.
      If FactoringContractNo <> "" AndAlso CStr(.Field("F_BankAccNo")) <> "" Then
        If SAFServFunctions.CheckIBAN(.Field("F_BankAccNo")) = UCase(.Field("F_BankAccNo")) Then
          AddDOMElement(domeInvoiceGr, "PayToAccount", CStr(.Field("F_BankAccNo")), 3, False)
        Else
          AddDOMElement(domeInvoiceGr, "PayToAccount", "", 3, False)
        End If

        If CStr(.Field("F_Name")) <> "" Then
          AddDOMElement(domeInvoiceGr, "PayToName", CStr(.Field("F_Name")), 3, False)
        End If

        If CStr(.Field("F_CorrespAccount")) <> "" Then
          AddDOMElement(domeInvoiceGr, "PayToBIC", CStr(.Field("F_CorrespAccount")), 3, False)
        End If

      Else
        If SAFServFunctions.CheckIBAN(UCase(mOBankAccount(0, 0))) = UCase(mOBankAccount(0, 0)) Then
          AddDOMElement(domeInvoiceGr, "PayToAccount", mOBankAccount(0, 0), 3, False)
        Else
          AddDOMElement(domeInvoiceGr, "PayToAccount", "", 3, False)
        End If

        If mOBankAccount(5, 0) <> "" Then
          AddDOMElement(domeInvoiceGr, "PayToName", mOBankAccount(5, 0), 3, False)
        Else
          AddDOMElement(domeInvoiceGr, "PayToName", mOwnerName, 3, False)
        End If

        If Len(mOBankAccount(2, 0)) > 0 Then
          AddDOMElement(domeInvoiceGr, "PayToBIC", mOBankAccount(2, 0), 3, False)
        End If
      End If

      EndDOMElement(domeInvoiceGr, 2)
    End With

    ' Whitespace text nodes before the closing tag and before the element keep the written
    ' document indented.
    domInvoice.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))

    ' The export timestamp is written before the counters and the append; if it fails, the error
    ' jump discards the element and leaves the counters unchanged.
    mSAFConnect.ExecuteSQL("update L_SDInvoice set EInvoiceTS=getdate() where IDRef=" & SDInvoiceID, SQLExecuteEnum.sqlINSERT)

    ' mInvoicesTotal adds the payable amount, not TotalAmount, so a partner's debt or a zeroed
    ' repeat changes the run total.
    mInvoicesNumber = mInvoicesNumber + 1
    mInvoicesTotal = mInvoicesTotal + dueA

    ExportInvoice = True

    domE_Invoice.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
    domE_Invoice.AppendChild(domInvoice)

EXIT_INVOICE:
    ' Success and failure both end here; on failure, the detached element is released without ever
    ' having been appended.
    qRS = Nothing
    domInvoice = Nothing
  End Function

End Class
