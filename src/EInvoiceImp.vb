' Imports an e-invoice XML file into the SAF application as sales invoices, purchase invoices or
' purchase drafts, chosen by the SAFType property. ImportData is the plugin entry point. It reads
' options, loads the EAK dimension map and validates the file against an XSD. It then walks every
' Invoice element, setting the shared domInvoice field before each call to ImportInvoice.
' ImportInvoice resolves partner, bank, currency, tax, article and register records through SQL
' lookups, writes one document header plus one row per item entry, and returns a result line that
' ImportData collects. Fields filled in ImportData must be set before ImportInvoice runs, and
' outcomes leave through the Properties object, a .err file next to the input, or callback
' dialogs.
Option Compare Text

Imports Mellaria.SAF.VB6Helper.VB6Helper

''' <summary>
''' Plugin object that keeps its settings for one import in private fields. ImportData fills them,
''' and ImportInvoice reads them for each invoice in the file.
''' </summary>
Public Class EInvoiceImp
    Implements SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Host callback for progress and message boxes. It may be Nothing, so every use is guarded,
    ''' and without it no dialogs are shown.
    ''' </summary>
    Private mCallback As SAF.SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Parameter bag shared with the host. Inputs such as SAFType, Operator, KI and EAK are read
    ''' from it, and outputs such as Messages, EAKError and EAKInvoices are written back to it.
    ''' </summary>
    Private mProperties As SAF.SAFParamsTypeLib.ISAFParams
    ''' <summary>
    ''' Connection passed to ImportData. ImportInvoice uses it for every option read, query and
    ''' insert, so it must be set before any invoice is processed.
    ''' </summary>
    Private mSAFConnect As SAF.SAFTypeLibNET.ISAFConnect

    ''' <summary>
    ''' Whole loaded XML document. ImportInvoice reads the file-level Header/FileId from it, and
    ''' ImportData drops it during cleanup.
    ''' </summary>
    Private domOB As System.Xml.XmlDocument
    Private domE_Invoice As System.Xml.XmlNode
    ''' <summary>
    ''' Current Invoice element. It is the For Each variable in ImportData, which is how
    ''' ImportInvoice learns which invoice to import.
    ''' </summary>
    Private domInvoice As System.Xml.XmlNode

    ''' <summary>
    ''' Document type and series from per-user options keyed by mRefType. A zero in either one stops
    ''' the import before any XML is read.
    ''' </summary>
    Private mDocTypeID As Integer
    Private mDocSeriesID As Integer

    ''' <summary>
    ''' ID of the own company. A partner whose UniqueCode resolves to this ID is treated as
    ''' unresolved, so the later RegNo and name searches still run.
    ''' </summary>
    Private mOwnerID As Integer
    ''' <summary>
    ''' Fallback article used for a row when none of the article lookups finds a single match.
    ''' </summary>
    Private mArticleID As Integer
    ''' <summary>
    ''' Fallback partner used when no company matches and AddNewCompany is off.
    ''' </summary>
    Private mCompanyID As Integer

    ''' <summary>
    ''' Parallel arrays indexed alike. Entry k pairs an XML dimension tag name with the register
    ''' table it maps to, and holds the ID looked up for the current row.
    ''' </summary>
    Private mEAKDimensionName() As String
    Private mEAKDimensionReg() As String
    Private mEAKDimensionRegID() As Integer
    ''' <summary>
    ''' True only when at least one EAKDimension option row was loaded. Every loop over the
    ''' dimension arrays is guarded by it, because the arrays stay Nothing otherwise.
    ''' </summary>
    Private mEAKDimensionImport As Boolean

    Private mEAKRegisterName() As String
    Private mEAKRegisterReg() As String
    Private mEAKRegisterRegID() As Integer
    Private mEAKRegisterImport As Boolean

    ''' <summary>
    ''' Created on the first imported invoice that carries an invoiceId attribute. It maps that
    ''' invoiceId to the new DocNo and is handed to the host as EAKInvoices when EAK is set.
    ''' </summary>
    Private dEAKInvoices As Dictionary(Of String, String)

    ''' <summary>
    ''' Holds SDInvoice, PDInvoice or GDDPurchase. It also serves as the document table name, the
    ''' user-option category, the source of the row table name and the translation key.
    ''' </summary>
    Private mRefType As String

    Private mUseArticleClassification As Boolean

    Private mUserID As Integer
    ''' <summary>
    ''' When True, the header VAT rate and VATSum are ignored and tax is taken only per row.
    ''' </summary>
    Private mUseRowTax As Boolean
    ''' <summary>
    ''' Register table name for contract numbers. Empty disables the contract lookup.
    ''' </summary>
    Private mContractNoRegister As String
    ''' <summary>
    ''' Register table name whose Code is matched against a row's CostObjective text. Empty disables
    ''' it.
    ''' </summary>
    Private mJournalEntryRegister As String

    ''' <summary>
    ''' Filled by ValidationEventHandler during the schema pass. Any non-empty value rejects the
    ''' file.
    ''' </summary>
    Private xmlValidationErrors As String

    ''' <summary>
    ''' Holds the file name until the invoice loop starts. After that it gathers a line for each
    ''' invoice with party, number and date, and in KI mode it prefixes file-level error messages.
    ''' </summary>
    Private mInvoiceData As String

    ''' <summary>
    ''' When set, header and row account fields are prefilled from the partner and article records.
    ''' </summary>
    Private mOptFillBRAccount As Boolean
    ''' <summary>
    ''' Account given to purchase rows whose article type is not S when mOptFillBRAccount is on.
    ''' </summary>
    Private mGoodsInTransitAccountID As Integer

    ''' <summary>
    ''' Operator name taken from the Operator property. Only one specific value changes behaviour,
    ''' in the ExternalID block of ImportInvoice.
    ''' </summary>
    Private mOperator As String

    Public Sub New()
        ' The constructor delegates to Class_Initialize, so Properties already holds a parameter
        ' object before the host assigns one.
        Call Class_Initialize()
    End Sub

    Protected Overrides Sub Finalize()
        ' Clears the parameter reference before the base finalizer runs.
        Call Class_Terminate()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Write-only. The host injects its callback here before calling ImportData.
    ''' </summary>
    Private WriteOnly Property Callback() As SAF.SAFTypeLibNET.ISAFCallback Implements SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As SAF.SAFTypeLibNET.ISAFCallback)
            mCallback = Value
        End Set
    End Property

    Private ReadOnly Property ImportFileMask() As String Implements SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ' File filter shown by the host's open-file dialog, built from a UI string.
            ImportFileMask = UIStrings.SStr(UIStrings.safStrings.str_SIPFiles, "", "")
        End Get
    End Property

    ''' <summary>
    ''' Lets the host read or replace the parameter bag that ImportData later reads inputs from and
    ''' writes results to.
    ''' </summary>
    Private Property PropertiesInterface() As SAF.SAFParamsTypeLib.ISAFParams Implements SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            PropertiesInterface = mProperties
        End Get
        Set(ByVal Value As SAF.SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property
    Private Sub Class_Initialize()
        ' Creates the default parameter object and marks the plugin as needing no license, so the
        ' host can query Properties before setting its own.
        mProperties = SAF.VB6Helper.VB6Helper.CreateParams
        SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAF.SAFTypeLibNET.SAFServerAttributeEnum.safSrvNeedsNoLicense

    End Sub
    Private Sub Class_Terminate()
        ' Drops the parameter object when the instance is finalized.
        mProperties = Nothing
    End Sub
    ''' <summary>
    ''' Always returns Nothing. The outcome is reported only through Properties, the .err file and
    ''' callback dialogs. Setup errors leave through the Done label with ErrorDescription holding
    ''' the text of the stage that failed.
    ''' </summary>
    Private Function ISAFImportExport_ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim i As Integer
        Dim j As Integer
        Dim MsgText As String
        Dim xmlSettings As System.Xml.XmlReaderSettings
        Dim xmlReader As System.Xml.XmlReader
        Dim vNodes As System.Xml.XmlNodeList
        Dim invoiceErrorsFound As Boolean
        Dim ErrorDescription As String = ""
        Dim ErrorDescriptionDetails As String = ""
        Dim ErrorSource As String
        Dim errFile As System.IO.StreamWriter
        Dim frmMessages As SAF.SAFCompNET.frmImpMessagesBase
        Dim mCountInvoices As Integer

        Dim oSql As SAF.SAFTypeLibNET.ISAFObject
        Dim oParams As SAF.SAFParamsTypeLib.ISAFParams

        ErrorSource = ""

        ISAFImportExport_ImportData = Nothing

        ' Any runtime error jumps to Done. ErrorDescription is preset before risky stages such as
        ' schema loading and XML loading, so an exception there is reported under that stage's
        ' message.
        On Error GoTo Done

        mSAFConnect = SAFConnect

        ' Without a connection nothing can be read or written. The function returns at once, with
        ' no message and no Properties update.
        If mSAFConnect Is Nothing Then Exit Function

        mUserID = mSAFConnect.UserID

        ' Holds the file name so that a file-level error before the invoice loop can be reported
        ' as "file: error" in KI mode.
        mInvoiceData = FileName

        ' Option Compare Text makes this check case-insensitive. Other files are refused as
        ' unreadable XML.
        If Right(FileName, 4) <> ".xml" Then ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrLoadingXML) : GoTo Done

        ' Only these three SAFType values are accepted. Each becomes mRefType, and anything else
        ' is reported together with the offending value.
        If CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "SDInvoice" Then
            mRefType = "SDInvoice"

        ElseIf CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "PDInvoice" Then
            mRefType = "PDInvoice"

        ElseIf CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "GDDPurchase" Then
            mRefType = "GDDPurchase"
        Else
            ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrDataError) & CStr(SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType"))
            GoTo Done
        End If

        ' Convert.ToString turns a missing Operator into an empty string instead of raising.
        mOperator = Convert.ToString(ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Operator"))

        ' The own-company option is required. Without it, a partner that is really the own company
        ' could not be told apart.
        mOwnerID = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)
        If mOwnerID = 0 Then ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrOwnerData) : GoTo Done
        mArticleID = mSAFConnect.GetUserOption(0, "E_Invoice", "GRArticle", 0, False)
        mCompanyID = mSAFConnect.GetUserOption(0, "E_Invoice", "GRCompany", 0, False)
        ' Both defaults are required, because ImportInvoice falls back to them for unmatched
        ' articles and partners.
        If mArticleID = 0 Or mCompanyID = 0 Then
            ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrDefaultRegisters)
            GoTo Done
        End If
        ' These options are read once per file and coerced implicitly to Boolean or String. The 0
        ' and "" defaults mean off or empty when an option is absent.
        mUseArticleClassification = mSAFConnect.GetUserOption(0, "E_Invoice", "UseArticleClassification", 0, False)
        mContractNoRegister = mSAFConnect.GetUserOption(0, "E_Invoice", "ContractNumber", "", False)
        mUseRowTax = mSAFConnect.GetUserOption(0, "E_Invoice", "UseRowTax", 0, False)
        mJournalEntryRegister = mSAFConnect.GetUserOption(0, "E_Invoice", "JournalEntryRegister", "", False)

        ' Keyed by user and document type, so different users and document types can choose
        ' differently whether accounts are prefilled.
        mOptFillBRAccount = mSAFConnect.GetUserOption(mUserID, mRefType, "FillBRAccount", 0, False)
        mGoodsInTransitAccountID = mSAFConnect.GetUserOption(mUserID, "Default_BRAccount", "GoodsInTransit", 0, False)

        'Read in EAK dimensions
        j = -1
        ' Loads each option whose name starts with the 13 characters "EAKDimension.". The rest of
        ' the name, from character 14, is the register table, and OptValue is a semicolon list of
        ' XML tag names. For example, Name EAKDimension.GRProject with OptValue "P1; P2" adds two
        ' entries, (P1, GRProject) and (P2, GRProject).
        oSql = mSAFConnect.Parent.InitObject("SELECT Name, OptValue FROM SAFUserOption WHERE Category='E_Invoice' AND LEFT(Name,13)='EAKDimension.'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
        Do While Not oSql.EOF
            MsgText = Trim(oSql.Field("OptValue"))
            ' j is the last filled index, starting at -1. Each entry grows both arrays by one so
            ' that they stay parallel.
            i = InStr(1, MsgText, ";", vbTextCompare)
            ' Adds one entry for each piece before a semicolon, then cuts that piece from MsgText.
            ' When no semicolon is left, i becomes 0.
            Do While i > 0
                ReDim Preserve mEAKDimensionName(j + 1)
                mEAKDimensionName(j + 1) = Trim(Mid(MsgText, 1, i - 1))
                ReDim Preserve mEAKDimensionReg(j + 1)
                mEAKDimensionReg(j + 1) = Trim(Mid(oSql.Field("Name"), 14))
                MsgText = Mid(MsgText, i + 1)
                i = InStr(1, MsgText, ";", vbTextCompare)
                j = j + 1
            Loop

            ' Adds the final piece. Since i is 0 here, Mid(MsgText, 1) is the whole remainder. An
            ' empty OptValue still adds one entry with an empty name, which never matches because
            ' tag names must be non-empty.
            ReDim Preserve mEAKDimensionName(j + 1)
            mEAKDimensionName(j + 1) = Trim(Mid(MsgText, i + 1))
            ReDim Preserve mEAKDimensionReg(j + 1)
            mEAKDimensionReg(j + 1) = Trim(Mid(oSql.Field("Name"), 14))
            j = j + 1

            oSql.NextRec()
        Loop
        oSql = Nothing
        ' The ID array gets the same upper bound as the name arrays. With no option rows the
        ' arrays stay unset and dimension handling stays off.
        If j >= 0 Then
            ReDim Preserve mEAKDimensionRegID(j)
            mEAKDimensionImport = True
        End If

        'DocType and DocSeries
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mRefType, "GRDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mRefType, "GRDocSeries", 0, False)
        If mDocTypeID = 0 Then
            ErrorDescription = mSAFConnect.Parent.Translate(mRefType, SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST) & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST)
            GoTo Done
        ElseIf mDocSeriesID = 0 Then
            ErrorDescription = mSAFConnect.Parent.Translate(mRefType, SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST)
            GoTo Done
        End If

        'XSD validation
        xmlSettings = New System.Xml.XmlReaderSettings
        ' Preset so that a failure while adding the schema or reading the file is reported as an
        ' XML error.
        ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!"
        ' The schema is e-invoice_ver1.2.xsd in the application directory, registered for the
        ' empty target namespace.
        xmlSettings.Schemas.Add("", My.Application.Info.DirectoryPath & "\e-invoice_ver1.2.xsd")
        xmlSettings.ValidationType = System.Xml.ValidationType.Schema
        AddHandler xmlSettings.ValidationEventHandler, AddressOf ValidationEventHandler
        ' Reading to the end is the only purpose of this loop. Each read lets the validating
        ' reader raise events, which ValidationEventHandler collects in xmlValidationErrors.
        xmlReader = System.Xml.XmlReader.Create(FileName, xmlSettings)
        xmlValidationErrors = ""
        While xmlReader.Read()
        End While
        xmlReader.Close()
        ' Warnings are appended like errors, so a file that only produces warnings is also
        ' rejected. The collected text is shown below the general XML error.
        If xmlValidationErrors <> "" Then
            ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!" & vbNewLine & vbNewLine & xmlValidationErrors
            domOB = Nothing
            GoTo Done
        Else
            ErrorDescription = ""
        End If

        'Reading XML
        ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrLoadingXML)

        domOB = New System.Xml.XmlDocument
        ' Whitespace text nodes stay in the tree. The ChildNodes loops in ImportInvoice must
        ' therefore skip them, by trimmed empty text or by a Nothing Attributes collection.
        domOB.PreserveWhitespace = True

        domOB.Load(FileName)

        ' Footer/TotalNumberInvoices takes priority over Header/TotalNumberInvoices. A missing or
        ' non-numeric count leaves 0 and rejects the file. The count only sizes the progress bar,
        ' since every Invoice element is processed whatever the count says.
        If domOB.SelectSingleNode("E_Invoice/Footer/TotalNumberInvoices") IsNot Nothing Then
            If IsNumeric(domOB.SelectSingleNode("E_Invoice/Footer/TotalNumberInvoices").InnerText) Then
                mCountInvoices = domOB.SelectSingleNode("E_Invoice/Footer/TotalNumberInvoices").InnerText
            End If
        ElseIf domOB.SelectSingleNode("E_Invoice/Header/TotalNumberInvoices") IsNot Nothing Then
            If IsNumeric(domOB.SelectSingleNode("E_Invoice/Header/TotalNumberInvoices").InnerText) Then
                mCountInvoices = domOB.SelectSingleNode("E_Invoice/Header/TotalNumberInvoices").InnerText
            End If
        End If
        If mCountInvoices = 0 Then
            ErrorDescription = UIStrings.SStr(UIStrings.safStrings.str_ErrXML)
            GoTo Done
        End If

        If mCallback IsNot Nothing Then
            ' The progress range is count + 1: one step is taken before the loop and one after
            ' each invoice.
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyBeginOperation, "", mCountInvoices + 1)
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyFirstInstance, "", Nothing)
        End If

        ErrorDescription = ""

        ' From here on, mInvoiceData gathers per-invoice summaries instead of the file name.
        mInvoiceData = ""

        ' GetElementsByTagName finds Invoice elements at any depth, in document order.
        vNodes = domOB.GetElementsByTagName("Invoice")
        For Each domInvoice In vNodes
            ' Every invoice is attempted even after an earlier one fails. Each writes its own
            ' document, so there is no all-or-nothing behaviour across the file.
            MsgText = ImportInvoice()

            If MsgText <> "" Then
                ' Any result line not ending in "OK!" marks the run as having invoice errors. All
                ' non-empty lines, successful ones included, go into the detail text.
                If Right(MsgText, 3) <> "OK!" Then invoiceErrorsFound = True
                ErrorDescriptionDetails = ErrorDescriptionDetails & MsgText & vbNewLine
            End If

            If mCallback IsNot Nothing Then mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyFirstInstance, "", Nothing)
        Next domInvoice

Done:
        ' Done is reached both after normal completion and after an error jump. Err.Number is
        ' non-zero only in the error case, and then the full exception text is preferred over the
        ' short description.
        If Err.Number <> 0 Then
            ErrorSource = Err.GetException.ToString
            If ErrorSource = "" Then
                ErrorSource = Err.Description
            End If
        End If

        ' Cleanup runs under Resume Next. For example, closing xmlReader when it was never created
        ' raises, and that error is ignored.
        On Error Resume Next

        xmlReader.Close()

        ' Adds a newline between the detail lines and the exception text only when both are
        ' non-empty.
        ErrorDescriptionDetails = ErrorDescriptionDetails & If(ErrorDescriptionDetails <> "" And ErrorSource <> "", vbNewLine, "") & ErrorSource

        domInvoice = Nothing
        vNodes = Nothing
        domOB = Nothing

        ' In KI mode results go only to the Messages property, and no dialogs or .err file are
        ' produced. The order of precedence is a file-level error, then the per-invoice details,
        ' then a translated success line.
        If SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "KI") Then
            If ErrorDescription <> "" Then
                ' If the failure came before the invoice loop, mInvoiceData still holds the file
                ' name. Otherwise it holds the summaries of the invoices processed so far.
                SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = mInvoiceData & ": " & ErrorDescription
            ElseIf invoiceErrorsFound Then
                SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = ErrorDescriptionDetails
            Else
                SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = mSAFConnect.Parent.Translate(mRefType, SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST) & " " & mSAFConnect.Parent.Translate("Imporditud", SAFTypeLibNET.SAFLanguageEnum.safLanguageCurrent, SAFTypeLibNET.SAFLanguageEnum.safLanguageEST) & ": " & mInvoiceData
            End If

        Else
            If ErrorDescription = "" Then
                ' Invoice-level problems, or an exception after the loop started with
                ' ErrorDescription already cleared, are handled here.
                If invoiceErrorsFound Or (ErrorSource <> "") Then
                    If SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKError") = "Import invoice error!" & vbNewLine & ErrorSource

                    ' Appends to a .err file next to the input, under a timestamp banner, so
                    ' repeated runs add to the same log.
                    errFile = New IO.StreamWriter(Replace(FileName, ".xml", ".err"), True)
                    errFile.Write(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & ErrorDescriptionDetails & vbNewLine & ErrorSource)
                    errFile.Close()

                    ' The message dialog is shown only when a callback exists, and it closes the
                    ' progress operation first.
                    If mCallback IsNot Nothing Then
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyFinalInstance, " ", Nothing)
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyEndOperation, "", Nothing)
                        frmMessages = New SAF.SAFCompNET.frmImpMessagesBase
                        frmMessages.Text = "E-Invoice import"
                        frmMessages.Messages = ErrorDescriptionDetails
                        frmMessages.ShowDialog()
                        frmMessages.Close()
                        frmMessages = Nothing
                    End If

                Else
                    ' Success path. It finishes the progress display and shows the import-OK
                    ' message.
                    If mCallback IsNot Nothing Then
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyFinalInstance, " ", Nothing)
                        mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ImportOK), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgBoxOKOnly, "", "", 0)
                    End If

                End If
            Else
                ' File-level failure. With EAK set, the error is also stored in EAKError for the
                ' caller.
                If SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKError") = ErrorDescription & vbNewLine & ErrorSource

                If mCallback IsNot Nothing Then
                    mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.safNotifyFinalInstance, " ", Nothing)
                    mCallback.MsgBox(124, ErrorDescription & vbNewLine & ErrorSource, SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgBoxExclamation, "", "", 0)
                End If

            End If
        End If

        ' The invoiceId-to-DocNo map is published only when EAK is set and at least one invoice
        ' with an invoiceId was imported.
        If SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then
            If dEAKInvoices IsNot Nothing Then
                SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKInvoices") = dEAKInvoices
            End If
        End If

        oParams = Nothing

        ' Clears any error left over from the Resume Next cleanup, so that nothing leaks to the
        ' host.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Imports the Invoice node in domInvoice into mRefType. The result starts with the resultPrefix
    ''' prefix and ends with "OK!" on success; otherwise it ends with the error text. The caller
    ''' treats any result not ending in "OK!" as a failure.
    ''' </summary>
    Private Function ImportInvoice() As String

        Dim aParent As System.Xml.XmlNode
        Dim aNode As System.Xml.XmlNode
        Dim numberList As System.Xml.XmlNodeList

        Dim partnerParty As System.Xml.XmlNode
        Dim bankaccount As System.Xml.XmlNode
        Dim domInvoiceNode As System.Xml.XmlNode
        Dim infoNode As System.Xml.XmlNode
        Dim regNode As System.Xml.XmlNode

        Dim isBruto As Boolean
        Dim dealDate As Date
        Dim invoiceDate As Date
        Dim paymentDate As Date

        Dim companyID As Integer
        Dim depID As Integer
        Dim currID As Integer
        Dim myID As Integer
        Dim safFileID As Integer
        Dim currCODE As String
        Dim partyName As String
        Dim companyName As String
        Dim clearedName As String
        Dim compAddress As String
        Dim regNo As String
        Dim bankAccNo As String
        Dim bankName As String
        Dim iban As String
        Dim guidCode As String
        Dim payToAccount As String
        Dim partnerName As String
        Dim fileId As String
        Dim invoiceNumber As String
        Dim contractNo As String
        Dim invoiceKind As String
        Dim resultPrefix As String
        Dim invoiceId As String
        Dim docNo As String
        Dim ret As String = ""

        Dim vatPercent As Double
        Dim vatAmount As Decimal
        Dim totalAmount As Decimal
        Dim TotalSum As Decimal
        Dim amountBeforeVAT As Decimal
        Dim itemTotal As Decimal

        Dim articleCode As String
        Dim articleID As Integer
        Dim articleName As String
        Dim articleDescription As String
        Dim articleType As String
        Dim articleVatCode As String
        Dim articlebarcode As String
        Dim unitID As Integer

        Dim RegName As String
        Dim RegValue As String
        Dim RegData As String
        Dim mySafRegName As String
        Dim OppositeAccount As String
        Dim registerOption As String
        Dim setClause As String

        Dim fileData() As Byte

        Dim i As Integer
        Dim k As Integer

        Dim oSql As SAF.SAFTypeLibNET.ISAFObject
        Dim oInvoice As SAF.SAFTypeLibNET.ISAFObject
        Dim oRows As SAF.SAFTypeLibNET.ISAFObject
        Dim oParams As SAF.SAFParamsTypeLib.ISAFParams

        invoiceId = ""

        ' Every exit, normal or by explicit jump, ends at ErrorHandler. Explicit jumps set the
        ' result first and leave Err at 0, so nothing is appended. A runtime error appends its
        ' description to whatever result exists, which is empty if it happened before resultPrefix
        ' was assigned.
        On Error GoTo ErrorHandler

        ImportInvoice = ""

        ' Read for each invoice. When set, VAT is folded into the amounts and the tax links are
        ' cleared on the header and on every row.
        isBruto = mSAFConnect.GetUserOption(0, "E_Invoice", "IsBruto", 0, False)
        regNo = ""
        compAddress = ""
        bankAccNo = ""
        bankName = ""
        partnerName = ""
        fileId = ""

        ' The file-level FileId is used only together with mOperator in the ExternalID block.
        If domOB.SelectSingleNode("E_Invoice/Header/FileId") IsNot Nothing Then
            fileId = domOB.SelectSingleNode("E_Invoice/Header/FileId").InnerText
        End If

        ' For sales invoices the partner is the buyer, for purchases the seller. partnerParty holds
        ' that party either way.
        If mRefType = "SDInvoice" Then
            partnerParty = domInvoice.SelectSingleNode("InvoiceParties/BuyerParty")
        Else
            partnerParty = domInvoice.SelectSingleNode("InvoiceParties/SellerParty")
        End If

        ' An invoiceId attribute sets ExternalID on the document and adds an entry to
        ' dEAKInvoices.
        If domInvoice.Attributes.GetNamedItem("invoiceId") IsNot Nothing Then
            invoiceId = domInvoice.Attributes.GetNamedItem("invoiceId").InnerText
        End If

        ' A missing party element raises here, before resultPrefix is built. The result line then holds
        ' only the error text.
        If partnerParty.SelectSingleNode("RegNumber") IsNot Nothing Then regNo = Trim(partnerParty.SelectSingleNode("RegNumber").InnerText)

        ' The party Name element is required. If it is missing, the call raises and the invoice
        ' ends with the error text alone.
        partyName = partnerParty.SelectSingleNode("Name").InnerText

        ' Only sales invoices take a department, from the seller's DepId code. depID stays 0
        ' otherwise and is written to both the header and the rows.
        If mRefType = "SDInvoice" Then
            If domInvoice.SelectSingleNode("InvoiceParties/SellerParty/DepId") IsNot Nothing Then
                If Trim(domInvoice.SelectSingleNode("InvoiceParties/SellerParty/DepId").InnerText) <> "" Then
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRDepartment with (nolock) WHERE Code=N'" & Replace(Trim(domInvoice.SelectSingleNode("InvoiceParties/SellerParty/DepId").InnerText), "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then depID = oSql.Field("ID")
                    oSql.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribCloseCursorOnDisconnect) = True
                    oSql = Nothing
                End If
            End If
        End If

        ' Builds "PostalAddress1, City" from the mail address, dropping the comma when City is
        ' empty. For example, "Main 1" and "Town" give "Main 1, Town". PostalAddress1 is read
        ' whenever City exists.
        If partnerParty.SelectSingleNode("ContactData/MailAddress/City") IsNot Nothing Then
            compAddress = Trim(partnerParty.SelectSingleNode("ContactData/MailAddress/City").InnerText)
            compAddress = Trim(partnerParty.SelectSingleNode("ContactData/MailAddress/PostalAddress1").InnerText) & If(compAddress = "", "", ", " & compAddress)
        End If

        ' The legal address is used only when the mail address produced nothing.
        If Trim(compAddress) = "" And Not partnerParty.SelectSingleNode("ContactData/LegalAddress/City") Is Nothing Then
            compAddress = Trim(partnerParty.SelectSingleNode("ContactData/LegalAddress/City").InnerText)
            compAddress = Trim(partnerParty.SelectSingleNode("ContactData/LegalAddress/PostalAddress1").InnerText) & If(compAddress = "", "", ", " & compAddress)
        End If

        mInvoiceData = mInvoiceData & partyName

        ' Partner matching is a cascade that stops at the first hit. It tries UniqueCode as
        ' GRCompany.Code, then RegNo, then the exact name, then the name with legal-form words
        ' removed, then a LIKE scan, and finally creates a company or falls back to mCompanyID. At
        ' each step a match fills compAddress only if the XML gave no address.
        If partnerParty.SelectSingleNode("UniqueCode") IsNot Nothing Then
            If Trim(partnerParty.SelectSingleNode("UniqueCode").InnerText) <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Code=N'" & Replace(Trim(partnerParty.SelectSingleNode("UniqueCode").InnerText), "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                ' Only a single match counts. A code that matches the own company is set back to
                ' 0, so the remaining searches still run.
                If oSql.Count = 1 Then
                    If oSql.Field("ID") = mOwnerID Then
                        companyID = 0
                    Else
                        companyID = oSql.Field("ID")
                        If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
                    End If
                End If
                oSql = Nothing
            End If
        End If
        ' A RegNo that matches several companies is retried with IDSettlCompany null. It is
        ' accepted only if that narrows the result to one.
        If companyID = 0 AndAlso regNo <> "" Then
            oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(regNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
            If oSql.Count = 1 Then
                companyID = oSql.Field("ID")
                If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
            ElseIf oSql.Count > 1 Then
                oSql = Nothing
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(regNo, "'", "''") & "' and IDSettlCompany is null", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    companyID = oSql.Field("ID")
                    If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
                End If
            End If
            oSql = Nothing
        End If
        If companyID = 0 Then
            ' When the XML has a RegNo, the name searches only consider companies with an empty
            ' RegNo. A same-named company with some other RegNo is therefore never picked.
            If regNo = "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(partyName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
            Else
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(partyName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
            End If
            If oSql.Count = 1 Then
                companyID = oSql.Field("ID")
                If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
            End If
            oSql = Nothing

            If companyID = 0 Then
                ' ClearName already doubles quotes, so clearedName goes into the SQL literal as it
                ' is. For example, "AS Foo Bar" becomes "Foo Bar".
                clearedName = ClearName(partyName)
                If regNo = "" Then
                    ' Unlike the steps above, this exact query accepts its first row even when
                    ' several companies share the cleared name.
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & clearedName & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                Else
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & clearedName & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                End If
                ' If the exact cleared name finds nothing, the LIKE query is scanned for a row
                ' whose own cleared name equals clearedName. The loop stops on that row or runs to
                ' EOF, and the check below relies on that cursor position.
                If oSql.EOF Then
                    If regNo = "" Then
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & clearedName & "%'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    Else
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & clearedName & "%' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    End If
                    If Not oSql.EOF Then
                        Do While Not oSql.EOF
                            If clearedName = ClearName(oSql.Field("Name")) Then
                                Exit Do
                            End If
                            oSql.NextRec()
                        Loop
                    End If
                End If
                If Not oSql.EOF Then
                    companyID = oSql.Field("ID")
                    If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
                End If
                oSql = Nothing
                clearedName = ""
            End If
        End If

        If companyID = 0 Then
            ' With AddNewCompany on, a company whose Code or DXCode equals the party name is
            ' reused first. Only if none exists is a new GRCompany inserted.
            If mSAFConnect.GetUserOption(0, "E_Invoice", "AddNewCompany", 0, False) Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr" & vbNewLine &
                    "FROM GRCompany" & vbNewLine &
                    "WHERE Code=N'" & Replace(partyName, "'", "''") & "' OR DXCode=N'" & Replace(partyName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If Not oSql.EOF Then
                    companyID = oSql.Field("ID")
                    If compAddress = "" Then compAddress = oSql.Field("LocationAddr")
                End If
                If companyID = 0 Then
                    oSql = Nothing
                    ' The filter 1=0 opens an empty append recordset. The new company takes its
                    ' name as Code, Name and DXCode, and its default accounts, price category and
                    ' tax from the user's GRCompany options.
                    oSql = mSAFConnect.Parent.InitObject("GRCompany", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
                    With oSql
                        .AddNew()
                        .let_Field("Code", partyName)
                        .let_Field("Name", partyName)
                        .let_Field("DXCode", partyName)
                        .let_Field("LocationAddr", compAddress)
                        .let_Field("RegNo", regNo)
                        .let_Field("IDSAdvanceAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "SAdvanceAccount", 0, False))
                        .let_Field("IDPAdvanceAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "PAdvanceAccount", 0, False))
                        .let_Field("IDGRCompanyPriceCat", mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRCompanyPriceCat", 0, False))
                        .let_Field("IDDebtAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "DebtAccount", 0, False))
                        .let_Field("IDPurchaseAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "PurchaseAccount", 0, False))
                        .let_Field("IDGRTax", mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRTax", 0, False))
                        .Update()
                        ' The new ID can be read only after Update has saved the record.
                        companyID = .Field("ID")
                    End With
                    oSql = Nothing
                End If
                oSql = Nothing
            Else
                ' Without AddNewCompany, every unmatched partner is booked against the configured
                ' default company.
                companyID = mCompanyID
            End If
        End If

        guidCode = ""
        iban = ""

        ' Runs only with ImportAccountInfo on and a resolved company. Each AccountInfo adds a
        ' missing GRBankAccount: by IBAN, using the bank whose Code equals GetBankCode(iban), or
        ' else by account number when a bank name is given.
        If CBool(mSAFConnect.GetUserOption(0, "E_Invoice", "ImportAccountInfo", 0, False)) And companyID <> 0 Then

            numberList = partnerParty.SelectNodes("AccountInfo")
            For Each aParent In numberList
                bankAccNo = ""
                bankName = ""
                iban = ""

                If aParent.SelectSingleNode("AccountNumber") IsNot Nothing Then bankAccNo = Trim(aParent.SelectSingleNode("AccountNumber").InnerText)

                If aParent.SelectSingleNode("IBAN") IsNot Nothing Then iban = Trim(aParent.SelectSingleNode("IBAN").InnerText)

                If aParent.SelectSingleNode("BankName") IsNot Nothing Then bankName = Trim(aParent.SelectSingleNode("BankName").InnerText)

                If iban <> "" Then

                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(iban, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If oSql.EOF Then
                        guidCode = Guid.NewGuid.ToString
                        ' INSERT ... SELECT from GRBank inserts nothing when no bank matches the
                        ' code, so an unknown bank silently adds no account. Code and DXCode get a
                        ' fresh GUID.
                        ret = "insert into GRBankAccount (IDGRBank, IDGRCompany, BankAccNo, Name, Code, DXCode)" & vbNewLine &
                                "select distinct B.ID, " & companyID & ", '" & Replace(iban, "'", "''") & "', '" & Replace(iban, "'", "''") & "', '" & guidCode & "', '" & guidCode & "'" & vbNewLine &
                                "from GRBank B with (nolock)" & vbNewLine &
                                "where B.Code=N'" & Replace(ServFunctions.SAFServFunctions.GetBankCode(iban), "'", "''") & "'"
                        mSAFConnect.ExecuteSQL(ret, SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)
                    End If
                    oSql = Nothing

                ElseIf bankAccNo <> "" AndAlso bankName <> "" Then

                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(bankAccNo, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If oSql.EOF Then
                        guidCode = Guid.NewGuid.ToString
                        ' Here the bank is matched on GRBank.Name against GetBankCode(bankName),
                        ' not on Code.
                        ret = "insert into GRBankAccount (IDGRBank, IDGRCompany, BankAccNo, Name, Code, DXCode)" & vbNewLine &
                                "select distinct B.ID, " & companyID & ", '" & Replace(bankAccNo, "'", "''") & "', '" & Replace(bankAccNo, "'", "''") & "', '" & guidCode & "', '" & guidCode & "'" & vbNewLine &
                                "from GRBank B with (nolock)" & vbNewLine &
                                "where B.Name=N'" & Replace(ServFunctions.SAFServFunctions.GetBankCode(bankName), "'", "''") & "'"
                        mSAFConnect.ExecuteSQL(ret, SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)
                    End If
                    oSql = Nothing

                End If

            Next aParent
            aParent = Nothing
            numberList = Nothing

            guidCode = ""
        End If

        ' Only the first AccountInfo feeds bankAccNo and bankName. Those values pick IDPartnerBAcc
        ' later when there is no PayToAccount, or on sales invoices.
        If partnerParty.SelectSingleNode("AccountInfo") IsNot Nothing Then
            bankaccount = partnerParty.SelectSingleNode("AccountInfo")

            If bankaccount.SelectSingleNode("AccountNumber") IsNot Nothing Then
                bankAccNo = Trim(bankaccount.SelectSingleNode("AccountNumber").InnerText)
            End If

            If bankaccount.SelectSingleNode("BankName") IsNot Nothing Then
                bankName = Trim(bankaccount.SelectSingleNode("BankName").InnerText)
            End If

            bankaccount = Nothing

        End If

        partnerParty = Nothing
        invoiceKind = ""

        ' InvoiceInformation, InvoiceNumber and InvoiceDate are required. A missing element
        ' raises, and the invoice fails with only the error text.
        domInvoiceNode = domInvoice.SelectSingleNode("InvoiceInformation")

        invoiceNumber = Trim(domInvoiceNode.SelectSingleNode("InvoiceNumber").InnerText)

        invoiceDate = domInvoiceNode.SelectSingleNode("InvoiceDate").InnerText

        ' Without DueDate, paymentDate stays at the default Date value. The payment-term block
        ' relies on that by testing for dates after the year 1900.
        If domInvoiceNode.SelectSingleNode("DueDate") IsNot Nothing Then
            paymentDate = CDate(domInvoiceNode.SelectSingleNode("DueDate").InnerText)
        End If

        mInvoiceData = mInvoiceData & ", " & invoiceNumber & ", " & CStr(invoiceDate) & vbNewLine

        If domInvoiceNode.SelectSingleNode("Type") IsNot Nothing Then
            infoNode = domInvoiceNode.SelectSingleNode("Type")
            ' The type attribute is needed once a Type element exists. Its value CRE later flips
            ' the sign of row amounts.
            invoiceKind = infoNode.Attributes.GetNamedItem("type").InnerText 'CRE
            infoNode = Nothing
        End If

        If domInvoiceNode.SelectSingleNode("Extension[@extensionId=""eakTransactionDate""]") IsNot Nothing Then
            infoNode = domInvoiceNode.SelectSingleNode("Extension[@extensionId=""eakTransactionDate""]")
            If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                dealDate = infoNode.SelectSingleNode("InformationContent").InnerText
            End If
            infoNode = Nothing
        End If

        ' ToOADate of the default Date is 0, so this tests whether the extension left dealDate
        ' unset. The fallbacks are Period/EndDate, then InvoiceDate.
        If CInt(dealDate.ToOADate) = 0 Then
            If domInvoiceNode.SelectSingleNode("Period") IsNot Nothing Then
                If domInvoiceNode.SelectSingleNode("Period").SelectSingleNode("EndDate") IsNot Nothing Then
                    dealDate = domInvoiceNode.SelectSingleNode("Period").SelectSingleNode("EndDate").InnerText
                Else
                    dealDate = invoiceDate
                End If
            Else
                dealDate = invoiceDate
            End If
        End If

        companyName = partyName

        ' For purchases a non-empty PayToName replaces partyName as the partner name. companyName
        ' keeps the party's own name.
        If Not (domInvoice.SelectSingleNode("PaymentInfo") Is Nothing) And mRefType <> "SDInvoice" Then
            domInvoiceNode = domInvoice.SelectSingleNode("PaymentInfo")
            If domInvoiceNode.SelectSingleNode("PayToName") IsNot Nothing Then
                If Trim(domInvoiceNode.SelectSingleNode("PayToName").InnerText) <> "" Then
                    partyName = Trim(domInvoiceNode.SelectSingleNode("PayToName").InnerText)
                End If
            End If
        End If
        domInvoiceNode = Nothing

        ' Builds a fixed-width report prefix: the name and number are cut or padded to 20
        ' characters, and the date is tab-separated. For example, "Foo Ltd" becomes "Foo Ltd" plus
        ' 13 spaces, a tab, " Doknr: ", the padded number, a tab, the date, a tab, and " - ".
        resultPrefix = Left(partyName, 20) & New String(" "c, 20 - Len(Left(partyName, 20))) & vbTab & " Doknr: " & Left(invoiceNumber, 20) & New String(" "c, 20 - Len(Left(invoiceNumber, 20))) & vbTab & invoiceDate & vbTab & " - "

        currCODE = ""
        If domInvoice.SelectSingleNode("PaymentInfo/Currency") IsNot Nothing Then currCODE = Trim(domInvoice.SelectSingleNode("PaymentInfo/Currency").InnerText)
        ' An unknown currency code, or an empty one that matches nothing, stops the invoice with a
        ' currency error before any document is written.
        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRCurrency WHERE Code=N'" & Replace(currCODE, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
        If oSql.EOF Then
            ImportInvoice = resultPrefix & UIStrings.SStr(UIStrings.safStrings.str_ErrCurrencyMissing)
            oSql = Nothing
            GoTo ErrorHandler
        Else
            currID = oSql.Field("ID")
        End If
        oSql = Nothing

        'partnerID
        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mRefType & vbNewLine &
                            "WHERE SourceDocNo=N'" & Replace(invoiceNumber, "'", "''") & "' AND DocDate=" & ServFunctions.SAFServFunctions.SQLDate(invoiceDate, False, True) & " AND PartnerName=N'" & Replace(partyName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
        If Not oSql.EOF Then

            ' For an existing document with this content code, the code sets U_Kinnitatud on the
            ' L_ table row when the document object has that field. It then returns an empty
            ' result, which ImportData neither counts as an error nor reports.
            If domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentCode") IsNot Nothing Then
                If Trim(domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentCode").InnerText) = "KINNITATUD" Then

                    oInvoice = mSAFConnect.Parent.InitObject(mRefType, "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
                    If oInvoice.Fields.Exists("U_Kinnitatud") Then
                        mSAFConnect.ExecuteSQL("update L_" & mRefType & " set U_Kinnitatud=1 where IDRef=" & oSql.Field("ID"), SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)
                    End If
                    oInvoice = Nothing
                    oSql = Nothing
                    GoTo ErrorHandler
                End If
            End If
            ' Any other duplicate is reported as a same-document-number error, and no new document
            ' is made.
            ImportInvoice = resultPrefix & UIStrings.SStr(UIStrings.safStrings.str_ErrSameDocNo)
            oSql = Nothing
            GoTo ErrorHandler
        End If
        oSql = Nothing
        mySafRegName = ""
        RegData = ""
        payToAccount = ""
        OppositeAccount = ""
        fileData = Nothing

        ' Opens an empty append recordset for the document table. Logging is disabled while fields
        ' are filled and re-enabled after a valid Update.
        oInvoice = mSAFConnect.Parent.InitObject(mRefType, "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
        With oInvoice
            .Execute("DisableLogging", Nothing, 0)
            .AddNew()
            .Field("IDEREmployee") = ServFunctions.SAFServFunctions.GetEmployeeID(mSAFConnect)
            .Field("IDSAFUser") = mSAFConnect.UserID
            .Field("IDGRDocType") = mDocTypeID
            .Field("IDGRDocSeries") = mDocSeriesID
            ' IDPartner and IDGRCompany start out equal. The payer block below may later repoint
            ' IDPartner and companyID to a different company.
            .Field("IDPartner") = companyID
            .Field("IDGRCompany") = companyID
            .Field("PartnerName") = partyName
            .Field("PartnerAddr") = compAddress
            .Field("CompanyName") = companyName
            .Field("CompanyAddr") = compAddress
            .Field("SourceDocNo") = invoiceNumber
            ' The DocDate option "EndPeriod" uses the deal date, which is the transaction date,
            ' the period end or the invoice date. Any other value uses the invoice date.
            If mSAFConnect.GetUserOption(0, "E_Invoice", "DocDate", "", False) = "EndPeriod" Then
                .Field("DocDate") = dealDate
            Else
                .Field("DocDate") = invoiceDate
            End If
            .Field("DealDate") = dealDate
            ' Prefills the header account from the partner: the debt account for sales, the
            ' purchase account otherwise. An eakOppositeAccount found later overrides it.
            If mOptFillBRAccount Then
                If mRefType = "SDInvoice" Then
                    ret = "select IDDebtAccount as AccountID from GRCompany with (nolock) where ID=" & companyID
                Else
                    ret = "select IDPurchaseAccount as AccountID from GRCompany with (nolock) where ID=" & companyID
                End If
                oSql = mSAFConnect.Parent.InitObject(ret, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If Not oSql.EOF Then .Field("IDBRAccount") = CInt(oSql.Field("AccountID"))
                oSql.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribCloseCursorOnDisconnect) = True
                oSql = Nothing
            End If

            If domInvoice.SelectSingleNode("InvoiceInformation/PaymentMethod") IsNot Nothing Then

                If Trim(domInvoice.SelectSingleNode("InvoiceInformation/PaymentMethod").InnerText) <> "" Then

                    ' With a real DueDate, the term is only looked up by code. Without one, the
                    ' term's smallest row PromptTime sets the due date. For example, a PromptTime
                    ' of 14 gives PromptDate = invoiceDate + 14 days.
                    If paymentDate > #1/1/1900# Then
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRTermPayment with (nolock) WHERE Code=N'" & Replace(Trim(domInvoice.SelectSingleNode("InvoiceInformation/PaymentMethod").InnerText), "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If Not oSql.EOF Then .Field("IDGRTermPayment") = CInt(oSql.Field("ID"))
                    Else
                        oSql = mSAFConnect.Parent.InitObject("select P.ID, min(R.PromptTime) as PromptTime" & vbNewLine &
                            "from GRTermPayment P with (nolock) inner join GRTermPaymentRow R with (nolock) on P.ID=R.IDGRTermPayment" & vbNewLine &
                            "where P.Code=N'" & Replace(Trim(domInvoice.SelectSingleNode("InvoiceInformation/PaymentMethod").InnerText), "'", "''") & "'" & vbNewLine &
                            "group by P.ID", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If Not oSql.EOF Then
                            .Field("IDGRTermPayment") = CInt(oSql.Field("ID"))
                            paymentDate = DateAdd(DateInterval.Day, CInt(oSql.Field("PromptTime")), invoiceDate)
                        End If
                    End If

                    oSql.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribCloseCursorOnDisconnect) = True
                    oSql = Nothing

                End If
            End If
            ' Written even when still the default Date, which happens when there is no DueDate and
            ' no matching term with rows.
            .Field("PromptDate") = paymentDate
            .Field("IDGRDepartment") = depID

            ' On a new document, this content code sets U_Kinnitatud when the field exists,
            ' matching what the duplicate branch does to an existing document.
            If domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentCode") IsNot Nothing Then
                If Trim(domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentCode").InnerText) = "KINNITATUD" Then
                    If .Fields.Exists("U_Kinnitatud") Then
                        .let_Field("U_Kinnitatud", 1)
                    End If
                End If
            End If

            If domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentText") IsNot Nothing Then
                .Field("Explanation") = Trim(domInvoice.SelectSingleNode("InvoiceInformation/InvoiceContentText").InnerText)
            End If
            '"invoiceURL"
            If domInvoice.SelectSingleNode("InvoiceInformation/Extension[@extensionId=""eakInvoiceURL""]") IsNot Nothing Then
                infoNode = domInvoice.SelectSingleNode("InvoiceInformation/Extension[@extensionId=""eakInvoiceURL""]")
                If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                    .Field("FileSource") = Trim(infoNode.SelectSingleNode("InformationContent").InnerText)
                End If
                infoNode = Nothing
            End If

            ' Header dimensions come from the children of
            ' InvoiceSumGroup/Accounting/JournalEntry/CostObjective. A child's tag name is matched
            ' to a configured dimension, and its text is looked up as Code in the mapped table,
            ' with Worker read from EREmployee. The found ID is written to a field named ID plus
            ' the configured register name.
            If mEAKDimensionImport Then
                'EAK dimensioonid
                For i = 0 To UBound(mEAKDimensionName)
                    mEAKDimensionRegID(i) = 0
                Next i
                infoNode = domInvoice.SelectSingleNode("InvoiceSumGroup/Accounting/JournalEntry/CostObjective")
                If infoNode IsNot Nothing Then
                    If infoNode.HasChildNodes Then
                        numberList = infoNode.ChildNodes
                        For Each aNode In numberList
                            RegName = Trim(aNode.Name)
                            RegValue = Trim(aNode.InnerText)
                            If RegName <> "" AndAlso RegValue <> "" Then
                                For k = 0 To UBound(mEAKDimensionName)
                                    If RegName = mEAKDimensionName(k) Then
                                        If mEAKDimensionReg(k) = "Worker" Then
                                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM EREmployee WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                        Else
                                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mEAKDimensionReg(k) & " WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                        End If
                                        If Not oSql.EOF Then .let_Field("ID" & mEAKDimensionReg(k), oSql.Field("ID"))
                                        oSql = Nothing
                                    End If
                                Next k
                            End If
                        Next aNode
                    End If
                End If
                aNode = Nothing
                numberList = Nothing
                infoNode = Nothing
            End If

            ' Only the first ItemEntry that has an eakOppositeAccount is read. Its account code
            ' replaces the header IDBRAccount.
            If domInvoice.SelectSingleNode("InvoiceItem/InvoiceItemGroup/ItemEntry/ItemReserve[@extensionId=""eakOppositeAccount""]") IsNot Nothing Then
                infoNode = domInvoice.SelectSingleNode("InvoiceItem/InvoiceItemGroup/ItemEntry/ItemReserve[@extensionId=""eakOppositeAccount""]")
                If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                    OppositeAccount = Trim(infoNode.SelectSingleNode("InformationContent").InnerText)
                End If
                infoNode = Nothing
                If OppositeAccount <> "" Then
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM BRAccount WHERE Code=N'" & Replace(OppositeAccount, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then
                        .Field("IDBRAccount") = oSql.Field("ID")
                    End If
                    oSql = Nothing
                End If
            End If

            domInvoiceNode = domInvoice.SelectSingleNode("InvoiceSumGroup")
            ' InvoiceSumGroup must exist here. Numeric text in the file uses '.', which is
            ' replaced throughout with the decimal separator that Vb6Format(0, ".") returns before
            ' implicit conversion.
            If domInvoiceNode.SelectSingleNode("Rounding") IsNot Nothing Then
                'arvelduse ümardamine
                .Field("ApproxDifference") = Replace(Trim(domInvoiceNode.SelectSingleNode("Rounding").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
            End If
            domInvoiceNode = Nothing

            If domInvoice.SelectSingleNode("PaymentInfo") IsNot Nothing Then
                domInvoiceNode = domInvoice.SelectSingleNode("PaymentInfo")
                ' PaymentRefId is used directly. Otherwise ReferenceNo comes from the partner's
                ' bank accounts, with a default one (IsDefault non-zero, ABS covering -1) first.
                If domInvoiceNode.SelectSingleNode("PaymentRefId") IsNot Nothing Then
                    .Field("ReferenceNo") = Trim(domInvoiceNode.SelectSingleNode("PaymentRefId").InnerText)
                Else
                    oSql = mSAFConnect.Parent.InitObject("SELECT ReferenceNo, IsDefault FROM GRBankAccount WHERE IDGRCompany=" & companyID & " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then .Field("ReferenceNo") = oSql.Field("ReferenceNo")
                    oSql = Nothing
                End If
                If domInvoiceNode.SelectSingleNode("PayToAccount") IsNot Nothing Then payToAccount = Trim(domInvoiceNode.SelectSingleNode("PayToAccount").InnerText)
                ' partnerName is set only by a non-empty PayerParty name for sales or a non-empty
                ' PayToName for purchases. It also replaces the header PartnerName.
                If mRefType = "SDInvoice" Then
                    If domInvoice.SelectSingleNode("InvoiceParties/PayerParty/Name") IsNot Nothing Then
                        If Trim(domInvoice.SelectSingleNode("InvoiceParties/PayerParty/Name").InnerText) <> "" Then
                            partnerName = Trim(domInvoice.SelectSingleNode("InvoiceParties/PayerParty/Name").InnerText)
                            .Field("PartnerName") = partnerName
                        End If

                    End If
                ElseIf domInvoiceNode.SelectSingleNode("PayToName") IsNot Nothing Then
                    If Trim(domInvoiceNode.SelectSingleNode("PayToName").InnerText) <> "" Then
                        partnerName = Trim(domInvoiceNode.SelectSingleNode("PayToName").InnerText)
                        .Field("PartnerName") = partnerName
                    End If

                End If
                domInvoiceNode = Nothing
            End If

            .Field("IDGRCurrency") = currID


            ' Applies to sales always, and to purchases when UsePayerName is on. A payer or payee
            ' name that differs from the party name re-resolves the partner. The SortNo union
            ' ranks Code, then DXCode, then Name with the PayToAccount bank account, then plain
            ' Name. Equal names leave IDPartner as it is.
            If CBool(mSAFConnect.GetUserOption(0, "E_Invoice", "UsePayerName", 0, False)) Or mRefType = "SDInvoice" Then
                If partnerName = companyName Then

                ElseIf partnerName <> "" Then
                    oSql = mSAFConnect.Parent.InitObject("select top 1 A.ID, A.LocationAddr" & vbNewLine &
                        "from (select ID, LocationAddr, 1 as SortNo from GRCompany with (nolock) where Code=N'" & Replace(partnerName, "'", "''") & "'" & vbNewLine &
                        "       union all select ID, LocationAddr, 2 as SortNo from GRCompany with (nolock) where DXCode=N'" & Replace(partnerName, "'", "''") & "'" & vbNewLine &
                        "       union all select ID, LocationAddr, 3 as SortNo from GRCompany with (nolock)" & vbNewLine &
                        "               where Name=N'" & Replace(partnerName, "'", "''") & "'" & vbNewLine &
                        "                   and exists (select * from GRBankAccount X where GRCompany.ID=X.IDGRCompany and X.BankAccNo=N'" & Replace(payToAccount, "'", "''") & "')" & vbNewLine &
                        "       union all select ID, LocationAddr, 4 as SortNo from GRCompany with (nolock) where Name=N'" & Replace(partnerName, "'", "''") & "') A" & vbNewLine &
                        "order by A.SortNo", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    ' No match creates a company named after partnerName when AddNewCompany is on,
                    ' or else uses mCompanyID.
                    If oSql.EOF Then
                        If mSAFConnect.GetUserOption(0, "E_Invoice", "AddNewCompany", 0, False) Then
                            oSql = Nothing
                            oSql = mSAFConnect.Parent.InitObject("GRCompany", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
                            With oSql
                                .AddNew()
                                .let_Field("Code", partnerName)
                                .let_Field("Name", partnerName)
                                .let_Field("DXCode", partnerName)
                                .let_Field("IDSAdvanceAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "SAdvanceAccount", 0, False))
                                .let_Field("IDPAdvanceAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "PAdvanceAccount", 0, False))
                                .let_Field("IDGRCompanyPriceCat", mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRCompanyPriceCat", 0, False))
                                .let_Field("IDDebtAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "DebtAccount", 0, False))
                                .let_Field("IDPurchaseAccount", mSAFConnect.GetUserOption(mUserID, "GRCompany", "PurchaseAccount", 0, False))
                                .let_Field("IDGRTax", mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRTax", 0, False))
                                .Update()
                                companyID = .Field("ID")
                            End With
                        Else
                            companyID = mCompanyID
                        End If
                    Else
                        companyID = oSql.Field("ID")
                        .Field("PartnerAddr") = oSql.Field("LocationAddr")
                    End If
                    oSql.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribCloseCursorOnDisconnect) = True
                    oSql = Nothing
                    ' companyID now points at the payer. Bank account lookups and the rows'
                    ' IDGRCompany use it, while the header IDGRCompany keeps the party's ID.
                    oInvoice.Field("IDPartner") = companyID
                End If
            End If

            ' For purchases with a PayToAccount, the partner's matching bank account is used. If
            ' it is missing, it is inserted under the bank found by GetBankCode and then re-read
            ' to get its ID. With no matching bank, IDPartnerBAcc stays unset.
            If payToAccount <> "" AndAlso mRefType <> "SDInvoice" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(payToAccount, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.EOF Then

                    oSql = Nothing
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBank WHERE Code=N'" & Replace(ServFunctions.SAFServFunctions.GetBankCode(payToAccount), "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then
                        guidCode = Guid.NewGuid.ToString
                        mSAFConnect.ExecuteSQL("INSERT INTO GRBankAccount (IDGRBank, IDGRCompany, BankAccNo, Name, Code, DXCode)" & vbNewLine &
                            "VALUES (" & CStr(oSql.Field("ID")) & ", " & companyID & ", '" & Replace(payToAccount, "'", "''") & "', '" & Replace(payToAccount, "'", "''") & "', '" & guidCode & "', '" & guidCode & "')", SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteDirect)
                        oSql = Nothing
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(payToAccount, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If Not oSql.EOF Then .Field("IDPartnerBAcc") = oSql.Field("ID")
                    End If
                Else
                    .Field("IDPartnerBAcc") = oSql.Field("ID")
                End If
                oSql = Nothing
            Else
                ' Otherwise the first AccountInfo's number is used. A missing account with a bank
                ' name is inserted under the bank matched by name, and a missing account without a
                ' bank name falls back to the partner's default account.
                If bankAccNo <> "" Then
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(bankAccNo, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If oSql.EOF Then
                        If bankName <> "" Then
                            oSql = Nothing
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBank WHERE Name=N'" & Replace(bankName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then
                                guidCode = Guid.NewGuid.ToString
                                mSAFConnect.ExecuteSQL("INSERT INTO GRBankAccount (IDGRBank, IDGRCompany, BankAccNo, Name, Code, DXCode)" & vbNewLine &
                                    "VALUES (" & CStr(oSql.Field("ID")) & ", " & companyID & ", '" & Replace(bankAccNo, "'", "''") & "', '" & Replace(bankAccNo, "'", "''") & "', '" & guidCode & "', '" & guidCode & "')", SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteDirect)
                                oSql = Nothing
                                oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRBankAccount WHERE BankAccNo=N'" & Replace(bankAccNo, "'", "''") & "' AND IDGRCompany=" & companyID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                If Not oSql.EOF Then .Field("IDPartnerBAcc") = oSql.Field("ID")
                            End If
                        Else
                            oSql = Nothing
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID, IsDefault FROM GRBankAccount WHERE IDGRCompany=" & companyID & " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then .Field("IDPartnerBAcc") = oSql.Field("ID")
                        End If
                    Else
                        .Field("IDPartnerBAcc") = oSql.Field("ID")
                    End If
                    oSql = Nothing
                Else 'Vaikimisi partneri pangakonto
                    ' With no account number at all, the partner's default bank account is used,
                    ' preferring IsDefault.
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID, IsDefault FROM GRBankAccount WHERE IDGRCompany=" & companyID & " ORDER BY ABS(IsDefault) DESC", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then .Field("IDPartnerBAcc") = oSql.Field("ID")
                    oSql = Nothing
                End If
            End If

            'Arve summad
            If domInvoice.SelectSingleNode("InvoiceSumGroup") IsNot Nothing Then
                domInvoiceNode = domInvoice.SelectSingleNode("InvoiceSumGroup")

                vatPercent = 0

                ' Header tax is set only when row tax is off. The "top 1 ... order by E_Invoice
                ' desc, ID" lookup prefers a tax flagged for e-invoices, then the lowest ID. For
                ' example, VATRate "20.00" selects a GRTax with TaxPercent 20.
                If Not mUseRowTax Then
                    If domInvoiceNode.SelectSingleNode("VAT/VATRate") IsNot Nothing Then
                        If IsNumeric(Replace(Trim(domInvoiceNode.SelectSingleNode("VAT/VATRate").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)) Then vatPercent = Replace(Trim(domInvoiceNode.SelectSingleNode("VAT/VATRate").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
                        If vatPercent <> 0 Then
                            ret = "select top 1 ID from GRTax where TaxPercent=" & ServFunctions.SAFServFunctions.SQLDouble(vatPercent) & " order by E_Invoice desc, ID"
                            oSql = mSAFConnect.Parent.InitObject(ret, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then .Field("IDGRTax") = oSql.Field("ID")
                            oSql = Nothing
                        End If
                    End If
                    ' VATSum is copied only when a tax record was found, so the header never has a
                    ' tax amount without a tax code.
                    If CInt(.Field("IDGRTax")) <> 0 Then
                        If domInvoiceNode.SelectSingleNode("VAT/VATSum") IsNot Nothing Then .Field("TaxAmount") = Replace(Trim(domInvoiceNode.SelectSingleNode("VAT/VATSum").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
                    End If
                End If

                ' TotalSum stays 0 when absent. It drives both the credit sign flip on rows and
                ' the final rounding adjustment.
                If domInvoiceNode.SelectSingleNode("TotalSum") IsNot Nothing Then
                    TotalSum = Replace(Trim(domInvoiceNode.SelectSingleNode("TotalSum").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
                End If
            End If

            ' Header SAF_Reg entries are mapped by GetSAFRegName. DeliveryDate fills a date field,
            ' text types fill the field with the same name, and register types look up data as
            ' Code and set ID plus the type name. For example, type Worker with data E1 looks up
            ' EREmployee code E1 and sets IDWorker.
            numberList = domInvoice.SelectNodes("SAF_RegGroup/SAF_Reg")
            For Each regNode In numberList
                mySafRegName = ""
                RegData = ""
                If regNode.SelectSingleNode("type") IsNot Nothing Then
                    mySafRegName = GetSAFRegName(Trim(regNode.SelectSingleNode("type").InnerText))
                End If
                If regNode.SelectSingleNode("data") IsNot Nothing Then
                    RegData = Trim(regNode.SelectSingleNode("data").InnerText)
                End If
                If RegData <> "" Then
                    If mySafRegName = "DateField" And IsDate(RegData) Then
                        .let_Field(Trim(regNode.SelectSingleNode("type").InnerText), CDate(RegData))
                    ElseIf mySafRegName = "SAFDataField" Then
                        .let_Field(Trim(regNode.SelectSingleNode("type").InnerText), RegData)
                    ElseIf mySafRegName <> "" Then
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mySafRegName & " WHERE Code=N'" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If Not oSql.EOF Then .let_Field("ID" & Trim(regNode.SelectSingleNode("type").InnerText), oSql.Field("ID"))
                        oSql = Nothing
                    End If
                End If
            Next regNode

            .let_Field("ImportedTS", Now)

            ' In bruto mode the header tax, whether from the sums or from SAF_Reg, is cleared
            ' after both have run.
            If isBruto Then
                .Field("IDGRTax") = 0
                .Field("TaxAmount") = 0
            End If

            'GARegister & GBRegister import
            For i = 1 To 5
                registerOption = mSAFConnect.GetUserOption(0, "E_Invoice", "GARegister" & CStr(i), "", False)
                If IsNumeric(registerOption) Then
                    If CInt(.Field("IDGARegister" & CStr(i))) = 0 Then .let_Field("IDGARegister" & CStr(i), CInt(registerOption))
                End If
                registerOption = mSAFConnect.GetUserOption(0, "E_Invoice", "GBRegister" & CStr(i), "", False)
                If IsNumeric(registerOption) Then
                    If CInt(.Field("IDGBRegister" & CStr(i))) = 0 Then .let_Field("IDGBRegister" & CStr(i), CInt(registerOption))
                End If
            Next

            ' The contract number is matched by Code, then DXCode. If both miss, it is inserted
            ' and re-read, except for GRArticle and GRCompany, which are only linked when found.
            If mContractNoRegister <> "" AndAlso domInvoice.SelectSingleNode("InvoiceInformation/ContractNumber") IsNot Nothing Then
                contractNo = Trim(domInvoice.SelectSingleNode("InvoiceInformation/ContractNumber").InnerText)
                If contractNo <> "" Then
                    If .Fields.Exists("ID" & mContractNoRegister) Then
                        oSql = mSAFConnect.Parent.InitObject("select ID from " & mContractNoRegister & " with (nolock) where Code=N'" & Replace(contractNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If oSql.EOF Then
                            oSql = mSAFConnect.Parent.InitObject("select ID from " & mContractNoRegister & " with (nolock) where DXCode=N'" & Replace(contractNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If oSql.EOF AndAlso mContractNoRegister <> "GRArticle" AndAlso mContractNoRegister <> "GRCompany" Then
                                mSAFConnect.ExecuteSQL("insert into " & mContractNoRegister & " (Code, Name, DXCode, TS)" & vbNewLine &
                                    "values (N'" & Replace(contractNo, "'", "''") & "', N'" & Replace(contractNo, "'", "''") & "', N'" & Replace(contractNo, "'", "''") & "', getdate())", SAFTypeLibNET.SQLExecuteEnum.safSQLExecuteDefault)
                                oSql = mSAFConnect.Parent.InitObject("select ID from " & mContractNoRegister & " with (nolock) where Code=N'" & Replace(contractNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                If Not oSql.EOF Then .let_Field("ID" & mContractNoRegister, oSql.Field("ID"))
                            Else
                                .let_Field("ID" & mContractNoRegister, oSql.Field("ID"))
                            End If
                        Else
                            .let_Field("ID" & mContractNoRegister, oSql.Field("ID"))
                        End If
                        oSql = Nothing
                    End If
                End If
            End If

            ' Embedded PDF storage: the invoicePDFFormat content takes priority over
            ' AttachmentFile/FileBase64.
            If mSAFConnect.GetUserOption(0, "E_Invoice", "SavePDFToDatabase", 0, False) Then

                If domInvoice.SelectSingleNode("AdditionalInformation[@extensionId=""invoicePDFFormat""]") IsNot Nothing Then
                    domInvoiceNode = domInvoice.SelectSingleNode("AdditionalInformation/CustomContent/any/Content")
                    If domInvoiceNode IsNot Nothing Then fileData = Convert.FromBase64String(domInvoiceNode.InnerText)
                    domInvoiceNode = Nothing
                ElseIf domInvoice.SelectSingleNode("AttachmentFile/FileBase64") IsNot Nothing Then
                    domInvoiceNode = domInvoice.SelectSingleNode("AttachmentFile/FileBase64")
                    If domInvoiceNode IsNot Nothing Then
                        ' A bad FileBase64 value is ignored and leaves fileData Nothing, so no
                        ' file is stored. Err stays set, which is why the success path clears it
                        ' before ErrorHandler.
                        On Error Resume Next
                        fileData = Convert.FromBase64String(domInvoiceNode.InnerText)
                        On Error GoTo ErrorHandler
                    End If
                    domInvoiceNode = Nothing
                End If
                ' ByteArrLength returns 0 for Nothing, which skips the SAFFile insert when nothing
                ' was decoded.
                If ByteArrLength(fileData) > 0 Then
                    oSql = mSAFConnect.Parent.InitObject("SAFFile", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
                    With oSql
                        .AddNew()
                        .Field("TS") = Now
                        .Field("Name") = "EInvoice_" & invoiceNumber & ".pdf"
                        .Field("FileName") = "EInvoice_" & invoiceNumber & ".pdf"
                        .Field("Description") = "EInvoice XML invoicePDFFormat: " & invoiceNumber
                        .Field("FileData") = fileData
                        .Update()
                        ' safFileID holds the new SAFFile ID here, and only a non-zero ID is
                        ' linked to the document.
                        safFileID = .Field("ID")
                    End With
                    If safFileID <> 0 Then .Field("IDSAFFile") = safFileID

                End If

            End If

            ' When mOperator equals the one operator name tested and the file header has a FileId,
            ' neither ExternalID nor FileSource is taken from the invoiceId attribute.
            If mOperator = "Fitek" AndAlso fileId <> "" Then
                If Convert.ToString(.Field("FileSource")) = "" Then
                End If
            Else

                ' Copies invoiceId into ExternalID. It also becomes FileSource when no invoice URL
                ' was stored and the value starts with the fixed seven-character prefix tested.
                For Each aPrp As Xml.XmlAttribute In Me.domInvoice.Attributes
                    If aPrp.Name = "invoiceId" Then
                        .Field("ExternalID") = aPrp.Value
                        If Convert.ToString(.Field("FileSource")) = "" Then
                            If Left(aPrp.Value, 7) = "Envoice" Then
                                .Field("FileSource") = aPrp.Value
                            End If

                        End If
                        Exit For
                    End If
                Next aPrp

            End If

            ' If validation fails, no rows are written and the validation text follows the resultPrefix
            ' prefix. myID is set only for a valid save.
            .Update()

            If .IsValid Then
                myID = .Field("ID")
            Else
                ImportInvoice = resultPrefix & Convert.ToString(.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribValidationError))
                GoTo ErrorHandler
            End If

            ' Logging is turned back on only after a valid save.
            .Execute("EnableLogging", Nothing, 0)
        End With

        articleType = ""

        ' One row per ItemEntry, each linked to the saved header through myID. Rows are saved one
        ' by one and are not checked for validity.
        numberList = domInvoice.SelectNodes("InvoiceItem/InvoiceItemGroup/ItemEntry")
        For Each aParent In numberList
            articleCode = ""
            articlebarcode = ""
            articleID = 0
            articleName = ""
            vatPercent = 0
            amountBeforeVAT = 0
            vatAmount = 0
            articleVatCode = ""

            ' Row dimensions have two sources. eakCostObjectives children carry the dimension name
            ' in their first attribute, while CostObjective children carry it as the tag name. A
            ' dimension mapped to GRArticle sets the row's article and unit directly instead of a
            ' register ID.
            If mEAKDimensionImport Then
                For i = 0 To UBound(mEAKDimensionName)
                    mEAKDimensionRegID(i) = 0
                Next i
                'Dimensioonid
                If aParent.SelectSingleNode("ItemReserve[@extensionId=""eakCostObjectives""]") IsNot Nothing Then
                    infoNode = aParent.SelectSingleNode("ItemReserve[@extensionId=""eakCostObjectives""]")
                    regNode = infoNode.SelectSingleNode("CustomContent/CostObjectives")
                    If regNode IsNot Nothing Then
                        If regNode.HasChildNodes Then
                            ' Reusing numberList does not disturb the enclosing loop, because For
                            ' Each took its enumerator when that loop began.
                            numberList = regNode.ChildNodes
                            For Each aNode In numberList
                                ' Whitespace text nodes kept by PreserveWhitespace have no
                                ' attribute collection, and this check skips them.
                                If aNode.Attributes IsNot Nothing Then
                                    RegName = Trim(aNode.Attributes(0).Value)
                                    RegValue = Trim(aNode.InnerText)
                                    If RegName <> "" AndAlso RegValue <> "" Then
                                        For k = 0 To UBound(mEAKDimensionName)
                                            If RegName = mEAKDimensionName(k) Then
                                                If mEAKDimensionReg(k) = "GRArticle" Then
                                                    oSql = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM " & mEAKDimensionReg(k) & " WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                    If Not oSql.EOF Then
                                                        articleID = oSql.Field("ID")
                                                        unitID = oSql.Field("IDGRUnit")
                                                        articleName = oSql.Field("Name")
                                                        articleType = oSql.Field("ArticleType")
                                                    End If
                                                Else
                                                    If mEAKDimensionReg(k) = "Worker" Then
                                                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM EREmployee WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                    Else
                                                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mEAKDimensionReg(k) & " WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                    End If
                                                    If Not oSql.EOF Then mEAKDimensionRegID(k) = oSql.Field("ID")
                                                End If
                                                oSql = Nothing
                                            End If
                                        Next k
                                    End If
                                End If
                            Next aNode
                        End If
                    End If
                Else
                    regNode = aParent.SelectSingleNode("Accounting/JournalEntry/CostObjective")
                    If regNode IsNot Nothing Then
                        If regNode.HasChildNodes Then
                            numberList = regNode.ChildNodes
                            For Each aNode In numberList
                                RegName = Trim(aNode.Name)
                                RegValue = Trim(aNode.InnerText)
                                If RegName <> "" AndAlso RegValue <> "" Then
                                    For k = 0 To UBound(mEAKDimensionName)
                                        If RegName = mEAKDimensionName(k) Then
                                            If mEAKDimensionReg(k) = "GRArticle" Then
                                                oSql = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM " & mEAKDimensionReg(k) & " WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                If Not oSql.EOF Then
                                                    articleID = oSql.Field("ID")
                                                    unitID = oSql.Field("IDGRUnit")
                                                    articleName = oSql.Field("Name")
                                                    articleType = oSql.Field("ArticleType")
                                                End If
                                            Else
                                                If mEAKDimensionReg(k) = "Worker" Then
                                                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM EREmployee WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                Else
                                                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mEAKDimensionReg(k) & " WHERE Code=N'" & Replace(RegValue, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                                                End If
                                                If Not oSql.EOF Then mEAKDimensionRegID(k) = oSql.Field("ID")
                                            End If
                                            oSql = Nothing
                                        End If
                                    Next k
                                End If
                            Next aNode
                        End If
                    End If
                End If
                aNode = Nothing
                numberList = Nothing
                regNode = Nothing
                infoNode = Nothing
            End If

            If aParent.SelectSingleNode("ItemReserve[@extensionId=""eakVatCode""]") IsNot Nothing Then
                infoNode = aParent.SelectSingleNode("ItemReserve[@extensionId=""eakVatCode""]")
                If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                    articleVatCode = Trim(infoNode.SelectSingleNode("InformationContent").InnerText)
                End If
                infoNode = Nothing
            End If

            ' Description is required on every ItemEntry. Its absence raises after the header has
            ' been saved, leaving a document with only the rows written before it.
            articleDescription = Trim(aParent.SelectSingleNode("Description").InnerText)

            If aParent.SelectSingleNode("EAN") IsNot Nothing Then articlebarcode = Trim(aParent.SelectSingleNode("EAN").InnerText)

            ' Article code priority is eakBuyerProductId, eakSellerProductId, BuyerProductId,
            ' SellerProductId, then Code. The first non-empty value wins.
            If aParent.SelectSingleNode("ItemReserve[@extensionId=""eakBuyerProductId""]") IsNot Nothing Then
                infoNode = aParent.SelectSingleNode("ItemReserve[@extensionId=""eakBuyerProductId""]")
                If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                    articleCode = Trim(infoNode.SelectSingleNode("InformationContent").InnerText)
                End If
                infoNode = Nothing
            End If
            If articleCode = "" Then
                If aParent.SelectSingleNode("ItemReserve[@extensionId=""eakSellerProductId""]") IsNot Nothing Then
                    infoNode = aParent.SelectSingleNode("ItemReserve[@extensionId=""eakSellerProductId""]")
                    If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                        articleCode = Trim(infoNode.SelectSingleNode("InformationContent").InnerText)
                    End If
                    infoNode = Nothing
                End If
            End If
            If articleCode = "" Then
                If aParent.SelectSingleNode("BuyerProductId") IsNot Nothing Then articleCode = Trim(aParent.SelectSingleNode("BuyerProductId").InnerText)
            End If
            If articleCode = "" Then
                If aParent.SelectSingleNode("SellerProductId") IsNot Nothing Then articleCode = Trim(aParent.SelectSingleNode("SellerProductId").InnerText)
            End If
            If articleCode = "" Then
                If aParent.SelectSingleNode("Code") IsNot Nothing Then articleCode = Trim(aParent.SelectSingleNode("Code").InnerText)
            End If

            ' Article resolution continues only while articleID is 0. It tries the partner's
            ' classification by barcode, then by code, then a CN code equal to the barcode, then
            ' article Code, then article Name equal to the description, and finally mArticleID.
            ' Every lookup needs exactly one row.
            If articleID = 0 AndAlso mUseArticleClassification AndAlso articlebarcode <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT top 1 A.ID, A.IDGRUnit, A.Name, A.ArticleType" & vbNewLine &
                    "FROM GRCompany C with (nolock) INNER JOIN GRClass CL with (nolock) ON CL.ID=C.IDGRClass" & vbNewLine &
                    "   INNER JOIN GRClassRow R with (nolock) ON CL.ID=R.IDGRClass" & vbNewLine &
                    "   INNER JOIN GRArticle A with (nolock) ON A.ID=R.IDGRArticle" & vbNewLine &
                    "WHERE C.ID=" & companyID & " AND R.BarCode=N'" & Replace(articlebarcode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    articleID = oSql.Field("ID")
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If
            If articleID = 0 AndAlso mUseArticleClassification AndAlso articleCode <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT top 1 A.ID, A.IDGRUnit, A.Name, A.ArticleType" & vbNewLine &
                        "FROM GRCompany C with (nolock) INNER JOIN GRClass CL with (nolock) ON CL.ID=C.IDGRClass" & vbNewLine &
                        "   INNER JOIN GRClassRow R with (nolock) ON CL.ID=R.IDGRClass" & vbNewLine &
                        "   INNER JOIN GRArticle A with (nolock) ON A.ID=R.IDGRArticle" & vbNewLine &
                        "WHERE C.ID=" & companyID & " AND R.Code=N'" & Replace(articleCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    articleID = oSql.Field("ID")
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If

            If articleID = 0 AndAlso articlebarcode <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT A.ID, A.IDGRUnit, A.Name, A.ArticleType" & vbNewLine &
                        "FROM GRArticle A INNER JOIN DRIntrCNCode C ON A.IDDRIntrCNCode=C.ID" & vbNewLine &
                        "WHERE C.Code=N'" & Replace(articlebarcode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    articleID = oSql.Field("ID")
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If

            If articleID = 0 AndAlso articleCode <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM GRArticle WHERE Code=N'" & Replace(articleCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    articleID = oSql.Field("ID")
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If

            If articleID = 0 AndAlso articleDescription <> "" Then
                oSql = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM GRArticle WHERE Name=N'" & Replace(articleDescription, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If oSql.Count = 1 Then
                    articleID = oSql.Field("ID")
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If

            If articleID = 0 Then
                articleID = mArticleID
                oSql = mSAFConnect.Parent.InitObject("SELECT IDGRUnit, Name, ArticleType FROM GRArticle WHERE ID=" & articleID, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                If Not oSql.EOF Then
                    unitID = oSql.Field("IDGRUnit")
                    articleName = oSql.Field("Name")
                    articleType = oSql.Field("ArticleType")
                End If
                oSql = Nothing
            End If

            If aParent.SelectSingleNode("ItemTotal") IsNot Nothing Then
                ' The amount is rounded to two decimals as text, then converted back to Decimal. A
                ' missing ItemTotal becomes 0.
                totalAmount = Vb6Format(CDbl(Replace(Trim(aParent.SelectSingleNode("ItemTotal").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")
            Else
                totalAmount = Nothing
            End If

            domInvoiceNode = aParent.SelectSingleNode("VAT")

            If domInvoiceNode IsNot Nothing Then

                If domInvoiceNode.SelectSingleNode("VATRate") IsNot Nothing Then
                    vatPercent = Vb6Format(CDbl(Replace(Trim(domInvoiceNode.SelectSingleNode("VATRate").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")
                End If

                If domInvoiceNode.SelectSingleNode("VATSum") IsNot Nothing Then vatAmount = Vb6Format(CDbl(Replace(Trim(domInvoiceNode.SelectSingleNode("VATSum").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")

                ' SumBeforeVAT is read only when ItemTotal is 0 or missing.
                If totalAmount = 0 And domInvoiceNode.SelectSingleNode("SumBeforeVAT") IsNot Nothing Then
                    amountBeforeVAT = Vb6Format(CDbl(Replace(Trim(domInvoiceNode.SelectSingleNode("SumBeforeVAT").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")
                End If
            End If
            domInvoiceNode = Nothing

            ' The net amount is SumBeforeVAT when it is the only figure, else ItemTotal minus
            ' VATSum. For example, ItemTotal 120.00 with VATSum 20.00 gives 100.00, and no
            ' ItemTotal with SumBeforeVAT 50.00 gives 50.00.
            If totalAmount = 0 AndAlso amountBeforeVAT <> 0 Then
                itemTotal = amountBeforeVAT
            Else
                itemTotal = totalAmount - vatAmount
            End If

            ' Draft purchases write to GDDraftRow, linked by IDGDDraft. The other types write to
            ' the document table name plus "Row", linked by ID plus that name.
            If mRefType = "GDDPurchase" Then
                oRows = mSAFConnect.Parent.InitObject("GDDraftRow", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
            Else
                oRows = mSAFConnect.Parent.InitObject(mRefType & "Row", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeAppend)
            End If

            With oRows
                .AddNew()
                If mRefType = "GDDPurchase" Then
                    .let_Field("IDGDDraft", myID)
                Else
                    .let_Field("ID" & mRefType, myID)
                End If
                .Field("IDGRArticle") = articleID
                .Field("IDGRUnit") = unitID
                ' The XML description is preferred as the row name. The article's own name is used
                ' only when the description is empty.
                .Field("Name") = If(articleDescription = "", articleName, articleDescription)
                .Field("ArticleType") = articleType
                .Field("IDGRCompany") = companyID
                .Field("Explanation") = articleDescription
                .Field("IDGRDepartment") = depID
                ' Row account prefill uses the article's IDRealAccount for sales. For purchases it
                ' uses IDExpenseAccount when the article type is S, and mGoodsInTransitAccountID
                ' for any other type. A GeneralLedger entry later overrides it.
                If mOptFillBRAccount Then
                    ret = "select IDRealAccount, IDExpenseAccount from GRArticle with (nolock) where ID=" & articleID
                    oSql = mSAFConnect.Parent.InitObject(ret, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then
                        If mRefType = "SDInvoice" Then
                            .Field("IDBRAccount") = CInt(oSql.Field("IDRealAccount"))
                        Else
                            If articleType = "S" Then
                                .Field("IDBRAccount") = CInt(oSql.Field("IDExpenseAccount"))
                            Else
                                .Field("IDBRAccount") = mGoodsInTransitAccountID
                            End If
                        End If
                    End If
                    oSql.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribCloseCursorOnDisconnect) = True
                    oSql = Nothing
                End If

                ' Quantity and price are read from ItemDetailInfo when present, otherwise directly
                ' from ItemEntry. BaseQuantity mirrors Quantity.
                infoNode = aParent.SelectSingleNode("ItemDetailInfo")
                If infoNode IsNot Nothing Then
                    If infoNode.SelectSingleNode("ItemAmount") IsNot Nothing Then
                        .Field("Quantity") = Replace(Trim(infoNode.SelectSingleNode("ItemAmount").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
                    End If
                    If infoNode.SelectSingleNode("ItemPrice") IsNot Nothing Then
                        If Trim(infoNode.SelectSingleNode("ItemPrice").InnerText) <> "" Then
                            .Field("Price") = Vb6Format(CDbl(Replace(Trim(infoNode.SelectSingleNode("ItemPrice").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")
                        End If
                    End If
                Else
                    If aParent.SelectSingleNode("ItemAmount") IsNot Nothing Then
                        .Field("Quantity") = Replace(Trim(aParent.SelectSingleNode("ItemAmount").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)
                    End If
                    If aParent.SelectSingleNode("ItemPrice") IsNot Nothing Then
                        If Trim(aParent.SelectSingleNode("ItemPrice").InnerText) <> "" Then
                            .Field("Price") = Vb6Format(CDbl(Replace(Trim(aParent.SelectSingleNode("ItemPrice").InnerText), ".", Vb6Format(0, "."), 1, -1, CompareMethod.Text)), "0.00")
                        End If
                    End If
                End If
                infoNode = Nothing
                .Field("BaseQuantity") = .Field("Quantity")

                ' An explicit VAT code beats the rate, and the rate lookup uses the same e-invoice
                ' preference as the header.
                If articleVatCode <> "" Then
                    oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRTax WHERE Code=N'" & Replace(articleVatCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then .Field("IDGRTax") = oSql.Field("ID")
                    oSql = Nothing
                ElseIf vatPercent <> 0 Then
                    ret = "select top 1 ID from GRTax where TaxPercent=" & ServFunctions.SAFServFunctions.SQLDouble(vatPercent) & " order by E_Invoice desc, ID"
                    oSql = mSAFConnect.Parent.InitObject(ret, "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                    If Not oSql.EOF Then .Field("IDGRTax") = oSql.Field("ID")
                    oSql = Nothing
                End If

                ' Bruto mode folds tax into the amount. For example, 100 net with 20 VAT stores
                ' Amount 120, TaxAmount 0 and no tax code.
                If isBruto Then
                    itemTotal = itemTotal + vatAmount
                    vatAmount = Nothing
                    .Field("IDGRTax") = 0
                End If

                ' Credit notes with a positive TotalSum store negative amounts. For example, CRE
                ' with TotalSum 120 and row values 100 and 20 gives -100 and -20. A file that
                ' already has a negative TotalSum keeps the amounts as given.
                If invoiceKind = "CRE" And TotalSum > 0 Then
                    .Field("Amount") = -itemTotal
                    .Field("TaxAmount") = -vatAmount
                Else
                    .Field("Amount") = itemTotal
                    .Field("TaxAmount") = vatAmount
                End If

                ' The row SAF_Reg loop works like the header one, except that the GRArticle type
                ' replaces the row's article, unit, name and article type.
                numberList = aParent.SelectNodes("SAF_RegGroup/SAF_Reg")

                For Each regNode In numberList

                    If regNode.SelectSingleNode("type") IsNot Nothing Then
                        mySafRegName = GetSAFRegName(Trim(regNode.SelectSingleNode("type").InnerText))
                    End If

                    If regNode.SelectSingleNode("data") IsNot Nothing Then
                        RegData = Trim(regNode.SelectSingleNode("data").InnerText)
                    End If

                    If RegData <> "" Then
                        If mySafRegName = "DateField" AndAlso IsDate(RegData) Then
                            .let_Field(Trim(regNode.SelectSingleNode("type").InnerText), CDate(RegData))
                        ElseIf mySafRegName = "SAFDataField" Then
                            .let_Field(Trim(regNode.SelectSingleNode("type").InnerText), RegData)
                        ElseIf mySafRegName = "GRArticle" Then
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM GRArticle WHERE Code='" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then
                                .let_Field("IDGRArticle", oSql.Field("ID"))
                                .let_Field("IDGRUnit", oSql.Field("IDGRUnit"))
                                .let_Field("Name", oSql.Field("Name"))
                                .let_Field("ArticleType", oSql.Field("ArticleType"))
                            End If
                            oSql = Nothing
                        ElseIf mySafRegName <> "" Then
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mySafRegName & " WHERE Code=N'" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then .let_Field("ID" & Trim(regNode.SelectSingleNode("type").InnerText), oSql.Field("ID"))
                            oSql = Nothing
                        End If
                    End If
                Next regNode

                ' The whole text content of CostObjective, including the text of any child
                ' elements, is matched as a Code in the configured journal entry register.
                If mJournalEntryRegister <> "" Then
                    RegData = ""
                    If aParent.SelectSingleNode("Accounting/JournalEntry/CostObjective") IsNot Nothing Then
                        RegData = Trim(aParent.SelectSingleNode("Accounting/JournalEntry/CostObjective").InnerText)
                        If RegData <> "" Then
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mJournalEntryRegister & " WHERE Code=N'" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then
                                If .Fields.Exists("ID" & mJournalEntryRegister) Then .Field("ID" & mJournalEntryRegister) = oSql.Field("ID")
                            End If
                            oSql = Nothing
                        End If
                    End If
                End If
                ' GeneralLedger runs after the prefill, so an account code in the file overrides
                ' the article-based account.
                If aParent.SelectSingleNode("Accounting/JournalEntry/GeneralLedger") IsNot Nothing Then
                    RegData = aParent.SelectSingleNode("Accounting/JournalEntry/GeneralLedger").InnerText
                    If RegData <> "" Then
                        oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM BRAccount WHERE Code=N'" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                        If Not oSql.EOF Then .Field("IDBRAccount") = oSql.Field("ID")
                        oSql = Nothing
                    End If
                End If

                ' Dimension IDs are written after SAF_Reg, so they win for the same field. Only
                ' fields that exist on the row are set.
                If mEAKDimensionImport Then
                    'EAK dimensioonid
                    For i = 0 To UBound(mEAKDimensionName)
                        If mEAKDimensionRegID(i) <> 0 Then
                            If .Fields.Exists("ID" & mEAKDimensionReg(i)) Then .let_Field("ID" & mEAKDimensionReg(i), mEAKDimensionRegID(i))
                        End If
                    Next i
                End If

                'EAK GARegister & GBRegister import
                For i = 1 To 5
                    registerOption = mSAFConnect.GetUserOption(0, "E_Invoice", "GARegister" & CStr(i), "", False)
                    If IsNumeric(registerOption) And CInt(.Field("IDGARegister" & CStr(i))) = 0 Then .let_Field("IDGARegister" & CStr(i), CInt(registerOption))
                    registerOption = mSAFConnect.GetUserOption(0, "E_Invoice", "GBRegister" & CStr(i), "", False)
                    If IsNumeric(registerOption) And CInt(.Field("IDGBRegister" & CStr(i))) = 0 Then .let_Field("IDGBRegister" & CStr(i), CInt(registerOption))
                Next

                If aParent.SelectSingleNode("ItemReserve[@extensionId=""projekt""]") IsNot Nothing Then
                    infoNode = aParent.SelectSingleNode("ItemReserve[@extensionId=""projekt""]")
                    If infoNode.SelectSingleNode("InformationContent") IsNot Nothing Then
                        RegData = ""
                        RegData = infoNode.SelectSingleNode("InformationContent").InnerText
                        If RegData <> "" Then
                            oSql = mSAFConnect.Parent.InitObject("SELECT ID FROM GRProject with (nolock) WHERE Code=N'" & Replace(RegData, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.safRecordSetTypeSQL)
                            If Not oSql.EOF Then .Field("IDGRProject") = oSql.Field("ID")
                            oSql = Nothing
                        End If
                    End If
                End If

                .Update()
            End With
            oRows = Nothing

        Next aParent
        aParent = Nothing
        numberList = Nothing

        setClause = ""

        ' Post-processing runs only when the header recordset is positioned on the saved document.
        If Not (oInvoice.EOF Or oInvoice.BOF) Then
            If mEAKDimensionImport Then
                ' Fills header dimension fields that are still null from the document's row with
                ' the highest ID. For example, the clause ",
                ' IDGRProject=isnull(D.IDGRProject,R.IDGRProject)" loses its leading ", " through
                ' Mid(setClause, 3).
                If mSAFConnect.GetUserOption(0, "E_Invoice", "CopyFirstRowRegisters", 0, False) Then
                    i = 0
                    For i = 0 To UBound(mEAKDimensionName)
                        If oInvoice.Fields.Exists("ID" & mEAKDimensionReg(i)) Then
                            setClause = setClause & ", ID" & mEAKDimensionReg(i) & "=isnull(D.ID" & mEAKDimensionReg(i) & ",R.ID" & mEAKDimensionReg(i) & ")"
                        End If
                    Next i

                    If setClause <> "" Then
                        mSAFConnect.ExecuteSQL("update D" & vbNewLine &
                            "set " & Mid(setClause, 3) & vbNewLine &
                            "from GDocument D, " & If(mRefType = "GDDPurchase", "GDDraft", mRefType) & "Row R" & vbNewLine &
                            "where D.ID=" & myID & " and R.ID=(select max(ID) from " & If(mRefType = "GDDPurchase", "GDDraft", mRefType) & "Row where ID" & If(mRefType = "GDDPurchase", "GDDraft", mRefType) & "=" & myID & ")", SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)
                    End If
                End If
            End If

            If mRefType = "GDDPurchase" Then
                ' Draft rows need IDDoc set to their draft ID after insert.
                mSAFConnect.ExecuteSQL("update GDDraftRow set IDDoc=IDGDDraft where IDGDDraft=" & myID, SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)
            End If

            ' AfterUpdate receives the new document ID so the document can recompute its totals
            ' and dependent data.
            oParams = mSAFConnect.Parent.newISAFParams
            SAF.ServFunctions.SAFServFunctions.ParamsValue(oParams, "ID", "1") = myID
            oInvoice.Execute("AfterUpdate", oParams, 0)
            ' A creation log entry is written only when the document-type audit mask includes 8.
            ' Its text says whether the import came from EAK.
            If mSAFConnect.GetAudit(0, "Document", mRefType, 0, 8) = 8 Then
                If SAF.ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then
                    mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.safLogActionCreate, mRefType, myID, "Created from EAK Import", invoiceNumber, CInt(invoiceDate.ToOADate()))
                Else
                    mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.safLogActionCreate, mRefType, myID, "Created from E-Invoice Import", invoiceNumber, CInt(invoiceDate.ToOADate()))
                End If
            End If

            ' Any difference between the computed total and the file's TotalSum is added to
            ' ApproxDifference, and AfterUpdate runs again. For credit notes the target is
            ' negated. For example, TotalSum 120 with computed -119.99 adds -120 - (-119.99) =
            ' -0.01.
            If CDec(oInvoice.Field("TotalAmount")) <> TotalSum Then
                mSAFConnect.ExecuteSQL("UPDATE GDocument" & vbNewLine &
                                       "SET ApproxDifference=ApproxDifference+" & ServFunctions.SAFServFunctions.SQLDouble(If(invoiceKind = "CRE" And TotalSum > 0, -TotalSum, TotalSum) - CDec(oInvoice.Field("TotalAmount"))) & vbNewLine &
                                       " WHERE ID=" & myID, SAFTypeLibNET.SQLExecuteEnum.safSQLExecute)

                oInvoice.Execute("AfterUpdate", oParams, 0)
            End If
            oParams = Nothing
        End If

        If invoiceId <> "" Then

            ' DocNo is read after AfterUpdate, once the number has been assigned.
            docNo = oInvoice.Field("DocNo")

            If dEAKInvoices Is Nothing Then
                dEAKInvoices = New Dictionary(Of String, String)
            End If

            ' A second invoice with the same invoiceId raises on Add. By then its document is
            ' saved, and its result line is only the error text.
            dEAKInvoices.Add(invoiceId, docNo)

        End If

        ' Err.Clear keeps an error ignored in the attachment decode from being appended to this
        ' success result.
        ImportInvoice = resultPrefix & "OK!"

        Err.Clear()

ErrorHandler:
        ' Also checks the description, so that an error whose number is 0 but which has text is
        ' still reported.
        If Err.Description <> "" OrElse Err.Number <> 0 Then
            ImportInvoice = ImportInvoice & If(ImportInvoice <> "", vbNewLine, "") & Err.Description
        End If

        oInvoice = Nothing
    End Function

    ''' <summary>
    ''' Maps an SAF_Reg type to the table that holds its codes. Worker maps to EREmployee, three
    ''' text fields give SAFDataField, DeliveryDate gives DateField, and unknown types give "" so
    ''' that they are ignored.
    ''' </summary>
    Private Function GetSAFRegName(ByVal RegName As String) As String
        If (((((RegName = "GRCompany") Or (RegName = "GRProject")) _
                    Or (RegName = "GRDepartment")) _
                    Or (RegName = "GRArticle")) _
                    Or (RegName = "GRTax")) _
                    Or (RegName = "EREmployee") _
                    Or (RegName = "BRAccount") _
                    Or (RegName = "DRStore") _
                    Or (RegName = "GRTermDelivery") _
                    Or (RegName = "DRIntrTermDelivery") _
                    Or (RegName = "DRIntrTransport") _
                    Or (RegName = "DRIntrCustomsProc") _
                    Or (RegName = "GARegister1") _
                    Or (RegName = "GARegister2") _
                    Or (RegName = "GARegister3") _
                    Or (RegName = "GARegister4") _
                    Or (RegName = "GARegister5") _
                    Or (RegName = "GBRegister1") _
                    Or (RegName = "GBRegister2") _
                    Or (RegName = "GBRegister3") _
                    Or (RegName = "GBRegister4") _
                    Or (RegName = "GBRegister5") Then
            GetSAFRegName = RegName
        ElseIf RegName = "Worker" Then
            GetSAFRegName = "EREmployee"
        ElseIf (RegName = "Explanation") Or (RegName = "Description") Or (RegName = "DeliveryLocation") Then
            GetSAFRegName = "SAFDataField"
        ElseIf RegName = "DeliveryDate" Then
            GetSAFRegName = "DateField"
        Else
            GetSAFRegName = ""
        End If
    End Function

    ''' <summary>
    ''' Splits on single spaces and blanks out the listed legal-form tokens, case-insensitively
    ''' under Option Compare Text. It then rejoins, trims and doubles quotes for SQL. For example,
    ''' "AS Foo Bar" gives "Foo Bar", while "Foo AS Bar" keeps a double space, giving "Foo  Bar".
    ''' </summary>
    Private Function ClearName(ByVal pName As String) As String
        Dim i As Integer
        Dim vNames() As String

        vNames = Split(pName, " ", , vbTextCompare)

        For i = 0 To UBound(vNames)
            If vNames(i) = "AS" Or vNames(i) = "OÜ" Or vNames(i) = "MTÜ" Or vNames(i) = "FIE" Or vNames(i) = "TÜ" Or vNames(i) = "KÜ" Then
                vNames(i) = ""
            End If
        Next i

        ClearName = Replace(Trim(Join(vNames, " ")), "'", "''")
    End Function

    ''' <summary>
    ''' Export is not provided and always returns Nothing.
    ''' </summary>
    Public Function ExportData(ByVal SAFObject As SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        ExportData = Nothing
    End Function

    Public Property IsNETPlugin As Boolean Implements SAF.SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements SAF.SAFPluginNET.ISAFImportExportNET.Mode

    Public Function SetOptions(ByVal SAFObject As SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAF.SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function

    ''' <summary>
    ''' Collects both errors and warnings, each on its own line with a severity prefix. ImportData
    ''' rejects the file if anything was collected.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        If e.Severity = System.Xml.Schema.XmlSeverityType.Error Then
            xmlValidationErrors = xmlValidationErrors & vbNewLine & "ERROR:" & e.Message
        ElseIf e.Severity = System.Xml.Schema.XmlSeverityType.Warning Then
            xmlValidationErrors = xmlValidationErrors & vbNewLine & "WARNING:" & e.Message
        End If
    End Sub

    ''' <summary>
    ''' Returns the element count of the array, or 0 for Nothing, since the return value is never
    ''' assigned and keeps its default. An empty array also gives 0, because UBound - LBound + 1 is
    ''' -1 - 0 + 1.
    ''' </summary>
    Public Function ByteArrLength(ByVal abBytes() As Byte) As Long
        Try
            If abBytes IsNot Nothing Then
                ByteArrLength = UBound(abBytes) - LBound(abBytes) + 1
            End If
        Catch ex As Exception
        End Try
    End Function
End Class
