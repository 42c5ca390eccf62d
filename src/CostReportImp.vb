Option Compare Text

Imports System.IO
Imports System.Xml

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Implements the host's import/export plug-in contract as an importer only. ImportData reads an
''' XML cost-report file, and ImportInvoice writes one document header for each CostReport element,
''' plus one row for each ItemEntry, into the objects named by the SAFType property. ImportData
''' reads the per-run settings into the fields below before its report loop, and ImportInvoice only
''' reads them, so ImportInvoice must run only from inside that loop. Option Compare Text makes
''' every string = and &lt;&gt; comparison in the class case-insensitive.
''' </summary>
Public Class CostReportImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Host callback for progress notices, message boxes and the error dialog. It may stay Nothing,
    ''' and every use is guarded by a Nothing check, so the import also runs with no UI at all.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    ''' <summary>
    ''' Parameter bag shared with the host. ImportData reads SAFType, KI and EAK from it and writes
    ''' Messages, EAKError or EAKInvoices back. The Properties property can replace the bag as a
    ''' whole.
    ''' </summary>
    Private mProperties As SAFParamsTypeLib.ISAFParams

    ''' <summary>
    ''' Connection handed in by ImportData. Every query, option lookup, SQL statement and log write
    ''' in both import methods goes through it, so it must be set before ImportInvoice runs.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect

    ''' <summary>
    ''' The whole loaded file. It is created only after the reading pass succeeds and is set to
    ''' Nothing again during ImportData's cleanup.
    ''' </summary>
    Private domOB As XmlDocument
    Private domE_Invoice As XmlNode
    ''' <summary>
    ''' The CostReport element being imported. ImportData's For Each assigns it before each
    ''' ImportInvoice call, and ImportInvoice reads every XPath relative to it instead of taking a
    ''' parameter.
    ''' </summary>
    Private domReport As XmlNode
    ''' <summary>
    ''' Document type and series from the current user's options for the chosen document kind.
    ''' ImportData stops with a translated error if either one is 0, so every header gets both.
    ''' </summary>
    Private mDocTypeID, mDocSeriesID As Integer
    ''' <summary>
    ''' mOwnerID must be non-zero or the run stops. mArticleID is the fallback article for rows that
    ''' match no article. mCompanyID is the fallback company when no match is found and company
    ''' creation is off. ImportData requires both defaults to be non-zero.
    ''' </summary>
    Private mOwnerID, mArticleID, mCompanyID As Integer

    ''' <summary>
    ''' Dimension names looked up as CostObjective dimension attributes. This array runs in parallel
    ''' with the next two: index i in each one describes the same dimension.
    ''' </summary>
    Private mEAKDimensionName() As String
    ''' <summary>
    ''' Register for each dimension, taken from the option name after its "EAKDimension." prefix.
    ''' Example: an option named EAKDimension.GRProject gives GRProject.
    ''' </summary>
    Private mEAKDimensionReg() As String
    ''' <summary>
    ''' ID found for each dimension on the current ItemEntry. All entries are reset to 0 at the
    ''' start of every item, so IDs never carry over from one row to the next.
    ''' </summary>
    Private mEAKDimensionRegID() As Integer
    ''' <summary>
    ''' True only when at least one dimension entry was parsed. Every use of the three arrays above
    ''' sits behind this flag, because without entries the arrays are never dimensioned.
    ''' </summary>
    Private mEAKDimensionImport As Boolean
    Private mEAKRegisterName() As String
    Private mEAKRegisterReg() As String
    Private mEAKRegisterRegID() As Integer
    Private mEAKRegisterImport As Boolean

    Private dEAKInvoices As Dictionary(Of String, String)

    ''' <summary>
    ''' Document kind: SDInvoice, PDInvoice or GDDPurchase. It is also the object name used to
    ''' create the header, the category of several per-user options, and the text used in messages.
    ''' </summary>
    Private mRefType As String
    Private mUseArticleClassification As Boolean

    Private mUserID As Integer

    Private mContractNoRegister, mJournalEntryRegister As String

    Private xmlValidationErrors As String

    ''' <summary>
    ''' Starts as the file name, so that failures before the report loop can name the file. It is
    ''' cleared before the loop; each ImportInvoice call then appends a "company, report id, date"
    ''' line, and the KI success message lists these lines.
    ''' </summary>
    Private mInvoiceData As String

    ''' <summary>
    ''' Per-user option for the current document kind. When set, the header account comes from the
    ''' partner record and row accounts come from article records or the goods-in-transit default.
    ''' </summary>
    Private mOptFillBRAccount As Boolean
    ''' <summary>
    ''' Account put on rows of non-SDInvoice documents whose article type is not "S", when
    ''' mOptFillBRAccount is on. A value of 0 leaves such rows without an account.
    ''' </summary>
    Private mGoodsInTransitAccountID As Integer

    ''' <summary>
    ''' Called from New, so the parameter bag exists and already carries NeedLicense before the host
    ''' first reads Properties.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()
        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.ePropSystem + 7
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Host entry point. It validates options and the file, imports each CostReport, then reports
    ''' the outcome. Success and failure both end in Local_Error, which branches on ErrMes,
    ''' bErrorsFound and the KI property. Before each risky phase ErrMes is set to that phase's
    ''' message, so an unexpected runtime error arrives at Local_Error with the message of the phase
    ''' it happened in; Err.Description is appended to it in the interactive branch. The return
    ''' value is always Nothing.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData
        Dim ErrMes As String = ""
        Dim oParams As SAFParamsTypeLib.ISAFParams
        ImportData = Nothing
        On Error GoTo Local_Error
        mSAFConnect = SAFConnect
        ' With no connection the function returns before Local_Error, so nothing is shown, written
        ' or stored in Messages.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If

        ' Cached for option lookups and for company defaults scoped to the current user.
        mUserID = mSAFConnect.UserID

        mInvoiceData = FileName

        ' Only the last four characters are checked. Under Option Compare Text ".XML" passes as
        ' well. Any other name is rejected as a loading error without opening the file.
        If Right(FileName, 4) <> ".xml" Then
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrLoadingXML)
            GoTo Local_Error
        End If


        ' SAFType selects the document kind. Any other value, including an empty one, stops the
        ' run, and that value is appended to the data-error text so the message shows what was
        ' received.
        If CStr(ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "SDInvoice" Then
            mRefType = "SDInvoice"
        ElseIf CStr(ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "PDInvoice" Then
            mRefType = "PDInvoice"
        ElseIf CStr(ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType")) = "GDDPurchase" Then
            mRefType = "GDDPurchase"
        Else
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrDataError) & CStr(ServFunctions.SAFServFunctions.ParamsValue(mProperties, "SAFType"))
            GoTo Local_Error
        End If

        ' The owner company is a global option (user 0). The run cannot continue without it.
        mOwnerID = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)
        If mOwnerID = 0 Then
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrOwnerData)
            GoTo Local_Error
        End If

        ' Both defaults come from the E_Invoice user options. Each must be non-zero, because
        ' ImportInvoice uses them as unconditional fallbacks.
        mArticleID = mSAFConnect.GetUserOption(0, "E_Invoice", "GRArticle", 0, False)
        mCompanyID = mSAFConnect.GetUserOption(0, "E_Invoice", "GRCompany", 0, False)
        If mArticleID = 0 Or mCompanyID = 0 Then
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrDefaultRegisters)
            GoTo Local_Error
        End If

        mUseArticleClassification = mSAFConnect.GetUserOption(0, "E_Invoice", "UseArticleClassification", 0, False)

        mContractNoRegister = mSAFConnect.GetUserOption(0, "E_Invoice", "ContractNumber", "", False)

        ' Read with the current user and the document kind as category, so each kind can turn
        ' account filling on or off separately.
        mOptFillBRAccount = mSAFConnect.GetUserOption(mUserID, mRefType, "FillBRAccount", 0, False)

        mGoodsInTransitAccountID = mSAFConnect.GetUserOption(mUserID, "Default_BRAccount", "GoodsInTransit", 0, False)


        'get document dimension registers from user options
        Dim iLastDimension As Integer = -1
        ' Each SAFUserOption row whose name starts with "EAKDimension." defines one register, and
        ' its OptValue holds one or more dimension names separated by semicolons. iLastDimension
        ' is the index of the last entry written. It starts at -1, so the first entry lands at
        ' index 0, and ReDim Preserve grows all arrays by one for each entry.
        Dim rOptions As SAFTypeLibNET.ISAFObject
        rOptions = mSAFConnect.Parent.InitObject("SELECT Name, OptValue FROM SAFUserOption WHERE Category='E_Invoice' AND LEFT(Name,13)='EAKDimension.'", _
                                      "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
        Dim sOptValue As String
        Dim iSemicolon As Integer
        Do While rOptions.EOF = False
            sOptValue = Trim(rOptions.Field("OptValue"))
            iSemicolon = InStr(1, sOptValue, ";")
            ' Each name in front of a semicolon becomes its own entry, paired with the same
            ' register. Example: Name "EAKDimension.GRProject" with OptValue "P1; P2" gives entry
            ' 0 = ("P1", "GRProject") and leaves " P2" to handle.
            Do While iSemicolon > 0
                ReDim Preserve mEAKDimensionName(iLastDimension + 1)
                mEAKDimensionName(iLastDimension + 1) = Trim(Mid(sOptValue, 1, iSemicolon - 1))
                ReDim Preserve mEAKDimensionReg(iLastDimension + 1)
                ' Mid from position 14 drops the 13-character "EAKDimension." prefix, keeping only
                ' the register name.
                mEAKDimensionReg(iLastDimension + 1) = Trim(Mid(rOptions.Field("Name"), 14))
                sOptValue = Mid(sOptValue, iSemicolon + 1)
                iSemicolon = InStr(1, sOptValue, ";")
                iLastDimension = iLastDimension + 1
            Loop
            ' After the inner loop iSemicolon is always 0, so Mid(sOptValue, 1) takes the whole
            ' remainder as the last name. In the example, entry 1 = ("P2", "GRProject"). A row
            ' with an empty OptValue still adds one entry with an empty name, which the item loop
            ' skips later.
            ReDim Preserve mEAKDimensionName(iLastDimension + 1)
            mEAKDimensionName(iLastDimension + 1) = Trim(Mid(sOptValue, iSemicolon + 1))
            ReDim Preserve mEAKDimensionReg(iLastDimension + 1)
            mEAKDimensionReg(iLastDimension + 1) = Trim(Mid(rOptions.Field("Name"), 14))
            iLastDimension = iLastDimension + 1
            rOptions.NextRec()
        Loop
        rOptions = Nothing

        ' The ID array is sized to the same upper bound as the name arrays, so one index covers
        ' all three arrays. With no option rows the import flag stays False.
        If iLastDimension >= 0 Then
            ReDim Preserve mEAKDimensionRegID(iLastDimension)
            mEAKDimensionImport = True
        End If

        ' Read per user under the document kind. A 0 in either value is caught just below.
        mDocTypeID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mRefType, "GRDocType", 0, False)
        mDocSeriesID = mSAFConnect.GetUserOption(mSAFConnect.UserID, mRefType, "GRDocSeries", 0, False)

        ' The type is checked before the series, so only one message is shown even when both are
        ' missing. Both parts of the message go through the host's translation.
        If mDocTypeID = 0 Then
            ErrMes = mSAFConnect.Parent.Translate(mRefType, SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) _
                & " - " & mSAFConnect.Parent.Translate("Err_DocTypeMissing", SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST)
            GoTo Local_Error
        ElseIf mDocSeriesID = 0 Then
            ErrMes = mSAFConnect.Parent.Translate(mRefType, SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) _
                & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST)
            GoTo Local_Error
        End If


        'validate xml to get errors
        ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) + "!"

        ' The reader just walks the whole file. A file that is not well-formed makes XmlReader
        ' throw here, and that error reaches Local_Error carrying the XML error message set just
        ' above.
        Dim xmlrs As XmlReaderSettings = New XmlReaderSettings()
        Dim xmlr As XmlReader = XmlReader.Create(FileName, xmlrs)
        ' Cleared before the pass. Any text in it afterwards stops the run and is shown below the
        ' XML error heading.
        xmlValidationErrors = ""
        Do While xmlr.Read()

        Loop
        xmlr.Close()

        If xmlValidationErrors <> "" Then
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) + "!" + vbCrLf + vbCrLf + xmlValidationErrors
            domOB = Nothing
            GoTo Local_Error
        End If

        ' From here on, a runtime error in Load is reported as a loading error rather than an XML
        ' error.
        ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrLoadingXML)

        domOB = New XmlDocument
        domOB.PreserveWhitespace = True
        domOB.Load(FileName)

        Dim iCt As Integer
        ' The footer count must be present, numeric and non-zero, otherwise the file is rejected.
        ' The count is used only as this gate and as the progress length; the loop below imports
        ' however many CostReport elements the document actually contains.
        If Not domOB.SelectSingleNode("E_CostReport/Footer/TotalNumberCostReports") Is Nothing Then
            If IsNumeric(domOB.SelectSingleNode("E_CostReport/Footer/TotalNumberCostReports").InnerText) Then
                iCt = domOB.SelectSingleNode("E_CostReport/Footer/TotalNumberCostReports").InnerText
            End If
        End If
        If iCt = 0 Then
            ErrMes = UIStrings.SStr(UIStrings.safStrings.str_ErrXML)
            GoTo Local_Error
        End If

        If Not mCallback Is Nothing Then
            ' The progress range is the count plus one: one step is posted right away and one more
            ' after each report.
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyStart, "", iCt + 1)
            mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyMessage, "", Nothing)
        End If

        ' Cleared so that the success path is told apart from a file-level failure. Failures
        ' inside a report are caught in ImportInvoice and come back as result lines, not through
        ' ErrMes.
        ErrMes = ""

        Dim reportNodeList As XmlNodeList

        Dim sResultLine As String
        Dim sResultDetails As String = ""
        Dim bErrorsFound As Boolean

        ' Reset so that the final message lists only the reports processed in this run.
        mInvoiceData = ""

        ' GetElementsByTagName finds CostReport elements at any depth, in document order, and each
        ' one becomes one document.
        reportNodeList = domOB.GetElementsByTagName("CostReport")

        For Each domReport In reportNodeList

            ' ImportInvoice reads domReport, which the For Each has just set. It returns either ""
            ' or a line that starts with the padded partner and report prefix.
            sResultLine = ImportInvoice()
            If sResultLine <> "" Then
                ' A line counts as a failure unless it ends with "OK!" (case-insensitive). Any
                ' failure sets bErrorsFound, and every non-empty line, good or bad, goes into
                ' sResultDetails for the error file, the dialog or the Messages value.
                If Right(sResultLine, 3) <> "OK!" Then
                    bErrorsFound = True
                End If
                sResultDetails = sResultDetails + sResultLine + vbCrLf
            End If

            If Not mCallback Is Nothing Then
                mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyMessage, "", Nothing)
            End If
        Next

    ' Reached by falling through after the loop, by an explicit GoTo, or by a runtime error under
    ' On Error GoTo.
    Local_Error:
        ' Captured first, so that errors raised by the cleanup lines under Resume Next cannot
        ' replace the description of the error that led here.
        Dim tmpError As String = Err.Description
        ' At this point the cleanup objects may be Nothing or already closed. Resume Next lets any
        ' such line fail without stopping the reporting below.
        On Error Resume Next

        domReport = Nothing
        reportNodeList = Nothing
        domOB = Nothing
        xmlr.Close()

        ' In KI mode results go only into the Messages property, with no file or dialog. A
        ' file-level error wins, then the per-report details when any report failed; otherwise a
        ' translated success line names the document kind and the lines collected in mInvoiceData.
        If ServFunctions.SAFServFunctions.ParamsValue(mProperties, "KI") Then
            If ErrMes <> "" Then
                ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = mInvoiceData + ": " + ErrMes
            ElseIf bErrorsFound Then
                ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = sResultDetails
            Else
                ServFunctions.SAFServFunctions.ParamsValue(mProperties, "Messages") = mSAFConnect.Parent.Translate(mRefType, _
                    SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) + " " + mSAFConnect.Parent.Translate("Imporditud", _
                    SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) + ": " + mInvoiceData
            End If
        Else
            ' Interactive mode, with three outcomes: some reports failed, all reports succeeded,
            ' or the file itself failed.
            If ErrMes = "" Then
                If bErrorsFound Then
                    ' EAK callers get a fixed marker in EAKError instead of the detail lines.
                    If ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then
                        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKError") = "Import invoice error!"
                    End If
                    ' The details are appended to a file beside the input, with ".xml" replaced by
                    ' ".err". vbTextCompare lets ".XML" match as well, and the True argument makes
                    ' StreamWriter append, so earlier runs stay above a timestamped separator.
                    Dim errFile As New StreamWriter(Replace(FileName, ".xml", ".err", , , vbTextCompare), True)
                    errFile.Write(vbCrLf & "****** Errors " & Today() & " " & TimeOfDay() & " ******" & vbCrLf & sResultDetails)
                    errFile.Close()
                    ' The dialog needs a callback. Without one, only the .err file records which
                    ' reports failed.
                    If Not mCallback Is Nothing Then
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyEnd, " ", Nothing)
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyLog, "", Nothing)
                        Dim frmMessages As New SAFCompNET.frmImpMessagesBase
                        frmMessages.Text = "E-Invoice import"
                        frmMessages.Messages = sResultDetails
                        frmMessages.ShowDialog()
                        frmMessages.Close()
                        frmMessages = Nothing
                    End If
                Else
                    ' All reports ended with "OK!". The user sees the generic import-success
                    ' message box.
                    If Not mCallback Is Nothing Then
                        mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyEnd, " ", Nothing)
                        mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ImportOK), SAFTypeLibNET.SAFMsgBoxStyle.vbOKOnly, "", "", 0)
                    End If
                End If
            Else
                ' File-level failure: the phase message is followed by the captured runtime
                ' description, which is empty when the jump was an explicit GoTo.
                If ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then
                    ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKError") = ErrMes + vbCrLf + tmpError
                End If
                If Not mCallback Is Nothing Then
                    mCallback.Notify(124, SAFTypeLibNET.enuSAFNotifies.eNotifyEnd, " ", Nothing)
                    mCallback.MsgBox(124, ErrMes + vbCrLf + tmpError, SAFTypeLibNET.SAFMsgBoxStyle.vbExclamation, "", "", 0)
                End If
            End If

            ' EAK callers also receive the dEAKInvoices dictionary whenever it holds an object,
            ' whatever the outcome.
            If ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAK") Then
                If Not dEAKInvoices Is Nothing Then
                    ServFunctions.SAFServFunctions.ParamsValue(mProperties, "EAKInvoices") = dEAKInvoices
                End If
            End If
        End If

        oParams = Nothing

        ' Clears Err so that no pending error is left behind when control returns to the host.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Imports the CostReport in domReport and returns one result line: the padded prefix plus
    ''' "OK!", a specific error, or the header's validation text. It resolves the own company and
    ''' the partner, then currency, bank account and header account. It creates the header, then one
    ''' row per ItemEntry of each Invoice element, an optional allowance row, the header AfterUpdate
    ''' hook, the audit log and the SourceDocNo back-fill. A runtime error jumps to ExitStep, and
    ''' whatever was already written stays in the database.
    ''' </summary>
    Private Function ImportInvoice() As String
        Dim iCt As Integer
        Dim partyNode, invoiceItemNode As XmlNode
        Dim domInvoiceNode, itemEntryNode As XmlNode
        Dim invoiceNodeList, itemNodeList As XmlNodeList

        Dim sSQL As String = ""

        Dim sCompRegNo, sCompName, sCompAddr As String
        Dim sPartRegNo, sPartName, sPartAddr As String
        Dim sClearName As String
        Dim lCompID, lPartID, lPartBACC, lInBRAccID As Integer
        Dim sCurrencyCode As String
        Dim iCurrID As Integer
        Dim dtDocDate, dtDealDate As DateTime

        Dim lInvoiceID As Integer

        Dim sDescription, sResultPrefix As String
        Dim beginDate, endDate As Date

        Dim sArticleName, sItemDescription, sArticleType As String
        Dim lUnitID As Integer

        Dim sDocNo, sInvoiceType, sDimCode, sDimName, sTaxCode, sLedgerCode As String
        ' GDDPurchase headers take their rows from the GDDraft row object, while the other kinds
        ' use their own name. Example: SDInvoice writes rows to SDInvoiceRow with link field
        ' IDSDInvoice; GDDPurchase writes to GDDraftRow and IDGDDraft.
        Dim sRowType As String = If(mRefType = "GDDPurchase", "GDDraft", mRefType)
        Dim dValue, dSAmount, dVATAmount, dTotalSum, dAllowance As Decimal, dVAT As Double

        Dim lArticleID, lBRAccountID As Integer

        Dim sOppositeAccount As String = ""

        Dim rSAObj, rCompany, rSAObj0 As SAFTypeLibNET.ISAFObject

        Dim _sql As String = ""

        Dim iI As Integer


        On Error GoTo ExitStep

        Dim mE_InvoiceOpr As String = mSAFConnect.GetUserOption(0, "E_Invoice", "ImportTS", "", False)

        Dim mIsBruto As Boolean = mSAFConnect.GetUserOption(0, "E_Invoice", "IsBruto", 0, False)


        Dim sCRType, sECReportID As String

        sCRType = ""
        sECReportID = ""
        ' Only the id and type attributes of the CostReport are read. A missing attribute leaves
        ' its variable "", so the report id in messages is blank and the travel block is skipped.
        For Each attr As XmlAttribute In domReport.Attributes
            If attr.Name = "id" Then
                sECReportID = attr.Value
            ElseIf attr.Name = "type" Then
                sCRType = attr.Value
            End If
        Next

        sPartRegNo = ""
        sPartName = ""
        sPartAddr = ""
        sCompRegNo = ""
        sCompName = ""
        sCompAddr = ""
        sClearName = ""

        '1.Seller party is our company.
        partyNode = domReport.SelectSingleNode("CostReportParties/SellerParty")
        ' RegNumber is optional. Name is read without a check, so a seller with no Name element
        ' raises an error that ends the report at ExitStep.
        If Not partyNode.SelectSingleNode("RegNumber") Is Nothing Then
            sCompRegNo = Trim(partyNode.SelectSingleNode("RegNumber").InnerText)
        End If
        sCompName = partyNode.SelectSingleNode("Name").InnerText
        ' The mail address is preferred, formatted as "City, PostalAddress1". The legal address is
        ' used only when no mail City exists or the resulting text is blank.
        If Not partyNode.SelectSingleNode("ContactData/MailAddress/City") Is Nothing Then
            sCompAddr = partyNode.SelectSingleNode("ContactData/MailAddress/City").InnerText & ", " & partyNode.SelectSingleNode("ContactData/MailAddress/PostalAddress1").InnerText
        End If
        If Trim(sCompAddr) = "" And Not partyNode.SelectSingleNode("ContactData/LegalAddress/City") Is Nothing Then
            sCompAddr = partyNode.SelectSingleNode("ContactData/LegalAddress/City").InnerText & ", " & partyNode.SelectSingleNode("ContactData/LegalAddress/PostalAddress1").InnerText
        End If

        mInvoiceData = mInvoiceData & sCompName

        ' The own company is matched in stages, each tried only while lCompID is still 0. The
        ' stages are: registration number (a single row, or when several rows match, the single
        ' one with no IDSettlCompany); exact name; name after ClearName; a LIKE search on the
        ' cleared name, checked row by row; Code or DXCode; then a new record or mCompanyID. The
        ' database address fills sCompAddr only when the file gave none. Single quotes are doubled
        ' so that values fit inside the N'...' literals.
        If sCompRegNo <> "" Then
            rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sCompRegNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
            ' Exactly one row is a match. More than one row retries with the IDSettlCompany
            ' restriction. Zero rows, or several after the retry, fall through to the name stages.
            If rCompany.Count = 1 Then
                lCompID = rCompany.Field("ID")
                If sCompAddr = "" Then
                    sCompAddr = rCompany.Field("LocationAddr")
                End If
            ElseIf rCompany.Count > 1 Then
                rCompany = Nothing
                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sCompRegNo, "'", "''") & "' and IDSettlCompany is null", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                If rCompany.Count = 1 Then
                    lCompID = rCompany.Field("ID")
                    If sCompAddr = "" Then
                        sCompAddr = rCompany.Field("LocationAddr")
                    End If
                End If
            End If
            rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
            rCompany = Nothing
        End If

        If lCompID = 0 Then
            ' When the file has a registration number that matched nothing, the name stages only
            ' accept records with an empty RegNo, so a record carrying a different number is never
            ' taken.
            If sCompRegNo = "" Then
                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sCompName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
            Else
                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sCompName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
            End If
            If rCompany.Count = 1 Then
                lCompID = rCompany.Field("ID")
                If sCompAddr = "" Then
                    sCompAddr = rCompany.Field("LocationAddr")
                End If
            End If
            rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
            rCompany = Nothing

            If lCompID = 0 Then
                ' ClearName drops the listed words. Example: "Acme AS" becomes "Acme". That
                ' matches a stored "Acme" directly here, and a stored "AS Acme" through the LIKE
                ' loop below, since that name also clears to "Acme".
                sClearName = ClearName(sCompName)
                If sCompRegNo = "" Then
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                Else
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                End If
                ' If the exact cleared-name query returns rows, its first row is used without any
                ' further check. Only an empty result leads to the LIKE search.
                If rCompany.EOF Then
                    'if company is defined with different code in SAF then
                    If sCompRegNo = "" Then
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    Else
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    End If
                    If Not rCompany.EOF Then
                        ' Walks the LIKE hits until one whose cleared name equals sClearName
                        ' exactly. "%Acme%" also returns "Acme Trade", but that clears to a
                        ' different name and is passed over. With no exact hit the recordset ends
                        ' at EOF, so lCompID stays 0.
                        Do While rCompany.EOF = False
                            If sClearName = ClearName(rCompany.Field("Name")) Then
                                Exit Do
                            End If
                            rCompany.NextRec()
                        Loop
                    End If
                End If
                If Not rCompany.EOF Then
                    lCompID = rCompany.Field("ID")
                    If sCompAddr = "" Then
                        sCompAddr = rCompany.Field("LocationAddr")
                    End If
                End If
                rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                rCompany = Nothing
            End If
        End If

        If lCompID = 0 Then
            ' When AddNewCompany is on, a record whose Code or DXCode equals the full file name is
            ' reused first, and only then is a new one created. When it is off, the default
            ' company from the options is used.
            If mSAFConnect.GetUserOption(0, "E_Invoice", "AddNewCompany", 0, False) Then
                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr" & vbCrLf & "FROM GRCompany" & vbCrLf & "WHERE Code=N'" & Replace(sCompName, "'", "''") & "' OR DXCode=N'" & Replace(sCompName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                If Not rCompany.EOF Then
                    lCompID = rCompany.Field("ID")
                    If sCompAddr = "" Then
                        sCompAddr = rCompany.Field("LocationAddr")
                    End If
                End If
                If lCompID = 0 Then
                    rCompany = Nothing
                    ' The "1=0" filter opens an empty recordset used only to add the new record.
                    rCompany = mSAFConnect.Parent.InitObject("GRCompany", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.eCreate)
                    With rCompany
                        .AddNew()
                        .Field("Code") = sCompName
                        .Field("Name") = sCompName
                        .Field("DXCode") = sCompName
                        .Field("LocationAddr") = sCompAddr
                        .Field("RegNo") = sCompRegNo
                        ' Advance, price-category, debt, purchase and tax defaults come from the
                        ' current user's GRCompany options. The new ID is read from the record
                        ' after Update.
                        .Field("IDSAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "SAdvanceAccount", 0, False)
                        .Field("IDPAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PAdvanceAccount", 0, False)
                        .Field("IDGRCompanyPriceCat") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRCompanyPriceCat", 0, False)
                        .Field("IDDebtAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "DebtAccount", 0, False)
                        .Field("IDPurchaseAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PurchaseAccount", 0, False)
                        .Field("IDGRTax") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRTax", 0, False)
                        .Update()
                        lCompID = .Field("ID")
                    End With
                End If
                rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                rCompany = Nothing
            Else
                lCompID = mCompanyID
            End If
        End If

        partyNode = Nothing

        '2.Buyer party is our customer/supplier.
        If Not domReport.SelectSingleNode("CostReportParties/RecipientParty") Is Nothing Then

            'read buyer
            partyNode = domReport.SelectSingleNode("CostReportParties/RecipientParty")
            ' The RecipientParty goes through the same cascade as the own company, filling lPartID
            ' and the sPart* variables, address rules included. Without a RecipientParty element
            ' lPartID stays 0 and is replaced by lCompID further down.
            If Not partyNode.SelectSingleNode("RegNumber") Is Nothing Then
                sPartRegNo = Trim(partyNode.SelectSingleNode("RegNumber").InnerText)
            End If
            sPartName = partyNode.SelectSingleNode("Name").InnerText
            If Not partyNode.SelectSingleNode("ContactData/MailAddress/City") Is Nothing Then
                sPartAddr = partyNode.SelectSingleNode("ContactData/MailAddress/City").InnerText & ", " & partyNode.SelectSingleNode("ContactData/MailAddress/PostalAddress1").InnerText
            End If
            If Trim(sPartAddr) = "" And Not partyNode.SelectSingleNode("ContactData/LegalAddress/City") Is Nothing Then
                sPartAddr = partyNode.SelectSingleNode("ContactData/LegalAddress/City").InnerText & ", " & partyNode.SelectSingleNode("ContactData/LegalAddress/PostalAddress1").InnerText
            End If
            If (sPartRegNo <> "") Then
                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sPartRegNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                If rCompany.Count = 1 Then
                    lPartID = rCompany.Field("ID")
                    If sPartAddr = "" Then
                        sPartAddr = rCompany.Field("LocationAddr")
                    End If
                ElseIf rCompany.Count > 1 Then
                    rCompany = Nothing
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sPartRegNo, "'", "''") & "' and IDSettlCompany is null", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If rCompany.Count = 1 Then
                        lPartID = rCompany.Field("ID")
                        If sPartAddr = "" Then
                            sPartAddr = rCompany.Field("LocationAddr")
                        End If
                    End If
                End If
                rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                rCompany = Nothing
            End If
            If lPartID = 0 Then
                If sPartRegNo = "" Then
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sPartName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                Else
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sPartName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                End If
                If rCompany.Count = 1 Then
                    lPartID = rCompany.Field("ID")
                    If sPartAddr = "" Then
                        sPartAddr = rCompany.Field("LocationAddr")
                    End If
                End If
                rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                rCompany = Nothing

                If lPartID = 0 Then
                    sClearName = ClearName(sPartName)
                    If sPartRegNo = "" Then
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    Else
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    End If
                    If rCompany.EOF Then
                        'if company is defined with different code in SAF then
                        If sPartRegNo = "" Then
                            rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        Else
                            rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        End If
                        If Not rCompany.EOF Then
                            Do While rCompany.EOF = False
                                If sClearName = ClearName(rCompany.Field("Name")) Then
                                    Exit Do
                                End If
                                rCompany.NextRec()
                            Loop
                        End If
                    End If
                    If Not rCompany.EOF Then
                        lPartID = rCompany.Field("ID")
                        If sPartAddr = "" Then
                            sPartAddr = rCompany.Field("LocationAddr")
                        End If
                    End If
                    rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rCompany = Nothing
                End If
            End If
            If lPartID = 0 Then
                If mSAFConnect.GetUserOption(0, "E_Invoice", "AddNewCompany", 0, False) Then
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr" & vbCrLf & "FROM GRCompany" & vbCrLf & "WHERE Code=N'" & Replace(sPartName, "'", "''") & "' OR DXCode=N'" & Replace(sPartName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rCompany.EOF Then
                        lPartID = rCompany.Field("ID")
                        If sPartAddr = "" Then
                            sPartAddr = rCompany.Field("LocationAddr")
                        End If
                    End If
                    If lPartID = 0 Then
                        rCompany = Nothing
                        rCompany = mSAFConnect.Parent.InitObject("GRCompany", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.eCreate)
                        With rCompany
                            .AddNew()
                            .Field("Code") = sPartName
                            .Field("Name") = sPartName
                            .Field("DXCode") = sPartName
                            .Field("LocationAddr") = sPartAddr
                            .Field("RegNo") = sPartRegNo
                            .Field("IDSAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "SAdvanceAccount", 0, False)
                            .Field("IDPAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PAdvanceAccount", 0, False)
                            .Field("IDGRCompanyPriceCat") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRCompanyPriceCat", 0, False)
                            .Field("IDDebtAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "DebtAccount", 0, False)
                            .Field("IDPurchaseAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PurchaseAccount", 0, False)
                            .Field("IDGRTax") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRTax", 0, False)
                            .Update()
                            lPartID = .Field("ID")
                        End With
                    End If
                    rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rCompany = Nothing
                Else
                    lPartID = mCompanyID
                End If
            End If

            partyNode = Nothing
        End If

        ' The report date is used as both document date and deal date. The implicit
        ' String-to-DateTime conversion follows the current culture, and a value it cannot parse
        ' ends the report at ExitStep.
        dtDocDate = domReport.SelectSingleNode("CostReportInformation/CostReportDate").InnerText
        dtDealDate = dtDocDate

        ' Completes this report's summary line as company name, report id and date, followed by a
        ' line break.
        mInvoiceData = mInvoiceData & ", " & sECReportID & ", " & dtDocDate & vbCrLf

        'client
        If lPartID = 0 Then
            ' With no partner resolved, the document is booked against the own company, and its
            ' name and address fill any blanks just below.
            lPartID = lCompID
        End If

        'partner name and address
        If sPartName = "" Then sPartName = sCompName
        If sPartAddr = "" Then sPartAddr = sCompAddr

        ' The partner name and the report id are cut or padded to 20 characters each, so that
        ' result lines align. Example: "Acme" becomes "Acme" plus 16 spaces, then a tab, " Doknr:
        ' ", the padded id, a tab, the date, a tab and " - ".
        sResultPrefix = Left(sPartName, 20) & New String(" "c, 20 - Len(Left(sPartName, 20))) _
            & vbTab & " Doknr: " & Left(sECReportID, 20) _
            & New String(" "c, 20 - Len(Left(sECReportID, 20))) & vbTab & dtDocDate & vbTab & " - "


        'Get invoice currency and bank account
        sCurrencyCode = ""
        iCurrID = 0
        ' With no Currency element the code stays "", and the lookup then searches for an empty
        ' currency code.
        If Not domReport.SelectSingleNode("CostReportSumGroup/Currency") Is Nothing Then
            sCurrencyCode = Trim(domReport.SelectSingleNode("CostReportSumGroup/Currency").InnerText)
        End If

        rSAObj = mSAFConnect.Parent.InitObject("SELECT ID FROM GRCurrency WHERE Code=N'" & Replace(sCurrencyCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
        ' Without a matching currency no header is created. The result is the prefix plus the
        ' currency message, and since Err is clear, ExitStep adds nothing to it.
        If rSAObj.EOF Then
            ImportInvoice = sResultPrefix + UIStrings.SStr(UIStrings.safStrings.str_ErrCurrencyMissing)
            rSAObj = Nothing
            GoTo ExitStep
        Else
            iCurrID = rSAObj.Field("ID")
        End If
        rSAObj = Nothing

        ' Partner bank account: the default one first, then one shown in reports. With no account,
        ' lPartBACC stays 0 and is still written to the header.
        rSAObj = mSAFConnect.Parent.InitObject("select top 1 ID" & vbCrLf _
            & "from GRBankAccount with (nolock)" & vbCrLf _
            & "where IDGRCompany=" & lPartID & vbCrLf _
            & "order by IsDefault desc, ShowInReport desc", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
        If Not rSAObj.EOF Then
            lPartBACC = rSAObj.Field("ID")
        End If
        rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
        rSAObj = Nothing

        'See on tähtis viide
        '? Is document as opposite account defined and if yes find account ID
        partyNode = domReport.SelectSingleNode("Invoice/InvoiceItem/InvoiceItemGroup/ItemEntry")
        If Not partyNode Is Nothing Then
            If Not partyNode.SelectSingleNode("ItemReserve[@extensionId=""OppositeAccount""]") Is Nothing Then
                invoiceItemNode = partyNode.SelectSingleNode("ItemReserve[@extensionId=""OppositeAccount""]")
                If invoiceItemNode.SelectSingleNode("InformationContent") Is Nothing = False Then
                    sOppositeAccount = invoiceItemNode.SelectSingleNode("InformationContent").InnerText
                    rSAObj = mSAFConnect.Parent.InitObject("select ID from BRAccount with (nolock) where Code='" & Replace(sOppositeAccount, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rSAObj.EOF Then
                        lInBRAccID = rSAObj.Field("ID")
                    End If
                    rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rSAObj = Nothing
                End If
                invoiceItemNode = Nothing
            End If
            partyNode = Nothing
        End If

        ' With no opposite account and account filling on, the header takes the partner's debt
        ' account for SDInvoice and its purchase account for the other kinds.
        If lInBRAccID = 0 And mOptFillBRAccount Then
            If mRefType = "SDInvoice" Then
                _sql = "select IDDebtAccount as AccountID from GRCompany with (nolock) where ID=" & lPartID
            Else
                _sql = "select IDPurchaseAccount as AccountID from GRCompany with (nolock) where ID=" & lPartID
            End If
            rSAObj = mSAFConnect.Parent.InitObject(_sql, "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
            If Not rSAObj.EOF Then
                lInBRAccID = rSAObj.Field("AccountID")
            End If
            rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
            rSAObj = Nothing
        End If

        sDescription = ""
        ' #12/30/1899# marks "not set" for the travel dates. The date range joins the description
        ' only when at least one of the two was read from the file.
        beginDate = #12/30/1899#
        endDate = #12/30/1899#

        Dim rHeader As ISAFObject
        ' The "0=1" filter gives an empty recordset for one new header. rHeader keeps the header
        ' after rSAObj is released, for the AfterUpdate call at the end.
        rHeader = mSAFConnect.Parent.InitObject(mRefType, "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.eCreate)

        rSAObj = rHeader

        ' Logging is turned off only around the header insert and turned back on after a valid
        ' Update.
        rSAObj.Execute("DisableLogging", Nothing, 0)

        rSAObj.AddNew()
        rSAObj.Field("IDEREmployee") = ServFunctions.SAFServFunctions.GetEmployeeID(mSAFConnect)
        rSAObj.Field("IDSAFUser") = mSAFConnect.UserID
        rSAObj.Field("IDGRDocType") = mDocTypeID
        rSAObj.Field("IDGRDocSeries") = mDocSeriesID
        rSAObj.Field("IDPartner") = lPartID
        rSAObj.Field("IDGRCompany") = lCompID
        rSAObj.Field("PartnerName") = sPartName
        rSAObj.Field("PartnerAddr") = sPartAddr
        rSAObj.Field("IDPartnerBAcc") = lPartBACC

        rSAObj.Field("CompanyName") = sCompName
        rSAObj.Field("CompanyAddr") = sCompAddr
        rSAObj.Field("DocDate") = dtDocDate
        rSAObj.Field("DealDate") = dtDealDate
        rSAObj.Field("IDGRCurrency") = iCurrID
        rSAObj.Field("KMDINF") = True
        rSAObj.Field("IDBRAccount") = lInBRAccID

        ' Payment term: the partner's sales term for SDInvoice, its purchase term
        ' (IDGRTermPaymentP) otherwise, using the first term row with PromptTime above 0.
        ' PromptDate is the report date plus PromptTime days; for example, a PromptTime of 14
        ' gives 14 days after DocDate. With no match, both fields stay unset.
        sSQL = "select top 1 P.ID, R.PromptTime" & vbCrLf _
            & "from GRCompany C with (nolock)" & vbCrLf _
            & vbTab & "inner join GRTermPayment P with (nolock) on P.ID=C." & If(mRefType = "SDInvoice", "IDGRTermPayment", "IDGRTermPaymentP") & vbCrLf _
            & vbTab & "inner join GRTermPaymentRow R with (nolock) on P.ID=R.IDGRTermPayment" & vbCrLf _
            & "where C.ID=" & lPartID & " and R.PromptTime>0"
        rSAObj0 = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
        If Not rSAObj0.EOF Then
            rSAObj.Field("IDGRTermPayment") = rSAObj0.Field("ID")
            rSAObj.Field("PromptDate") = DateAdd(DateInterval.Day, CInt(rSAObj0.Field("PromptTime")), dtDocDate)
        End If

        'FileSource
        If Not domReport.SelectSingleNode("CostReportInformation/CostReportUrl") Is Nothing Then
            rSAObj.Field("FileSource") = Trim(domReport.SelectSingleNode("CostReportInformation/CostReportUrl").InnerText)
        End If

        ' TotalSum is read only to decide the sign of credit rows later. Without it the value
        ' stays 0, and credit rows then keep their signs as given.
        If Not domReport.SelectSingleNode("CostReportSumGroup/TotalSum") Is Nothing Then
            ' The dot is swapped for the string that Vb6Format(0, ".") returns before the implicit
            ' String-to-Decimal conversion, which follows the current culture.
            dTotalSum = Replace(Trim(domReport.SelectSingleNode("CostReportSumGroup/TotalSum").InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))
        End If

        rSAObj.Field("ExternalID") = sECReportID

        ' For travel reports, the Purpose, the Destination country attribute, the City and the
        ' "begin - end" dates are joined with single spaces. LTrim drops the leading space
        ' whenever the earlier parts are empty. Example: an empty Purpose, country "C1" and City
        ' "Town" give "C1 Town".
        If sCRType = "COST_REPORT_TYPE_TRAVEL" Then
            partyNode = domReport.SelectSingleNode("TravelExtra/TravelInformation")
            If Not partyNode Is Nothing Then
                If Not partyNode.SelectSingleNode("Purpose") Is Nothing Then
                    sDescription = partyNode.SelectSingleNode("Purpose").InnerText
                End If
                invoiceItemNode = partyNode.SelectSingleNode("Destination")
                If Not invoiceItemNode Is Nothing Then
                    For Each xAttr As XmlAttribute In invoiceItemNode.Attributes
                        If xAttr.Name = "country" Then
                            sDescription = LTrim(sDescription & " " & xAttr.Value)
                            Exit For
                        End If
                    Next
                    If Not invoiceItemNode.SelectSingleNode("City") Is Nothing Then
                        sDescription = LTrim(sDescription & " " & invoiceItemNode.SelectSingleNode("City").InnerText)
                    End If
                End If
                invoiceItemNode = Nothing
                For Each xAttr As XmlAttribute In partyNode.Attributes
                    If xAttr.Name = "beginDate" Then
                        beginDate = xAttr.Value
                    ElseIf xAttr.Name = "endDate" Then
                        endDate = xAttr.Value
                    ElseIf xAttr.Name = "allowance" Then
                        ' The allowance uses the same separator swap. It is not written to the
                        ' header; after all rows it becomes one extra row, provided an allowance
                        ' article is configured.
                        dAllowance = Replace(Trim(xAttr.Value), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))
                    End If
                Next
                If Not (beginDate = #12/30/1899# And endDate = #12/30/1899#) Then
                    sDescription = LTrim(sDescription & " " & beginDate & " - " & endDate)
                End If
            End If
            partyNode = Nothing
        End If

        'Explanation
        If Not domReport.SelectSingleNode("CostReportSumGroup/AdvancePayment") Is Nothing Then
            ' The advance payment and the amount due are appended with translated labels, using
            ' the file's text exactly as written, without number formatting.
            sDescription = LTrim(sDescription & " " & mSAFConnect.Parent.Translate("APAmount", SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) & ": " & domReport.SelectSingleNode("CostReportSumGroup/AdvancePayment").InnerText)
        End If

        'Explanation
        If Not domReport.SelectSingleNode("CostReportSumGroup/TotalToPay") Is Nothing Then
            sDescription = LTrim(sDescription & " " & mSAFConnect.Parent.Translate("@DueAmount", SAFLanguageEnum.eLangESL, SAFLanguageEnum.eLangEST) & ": " & domReport.SelectSingleNode("CostReportSumGroup/TotalToPay").InnerText)
        End If

        If sDescription <> "" Then
            rSAObj.Field("Explanation") = sDescription
        End If

        ' The header must be saved first, because its ID is the link value of every row. An
        ' invalid header returns its validation text after the prefix and stops before any rows
        ' are written.
        rSAObj.Update()
        If rSAObj.IsValid Then
            lInvoiceID = rSAObj.Field("ID")
        Else
            ImportInvoice = sResultPrefix & Convert.ToString(rSAObj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safAttribValidationError))
            GoTo ExitStep
        End If

        rSAObj.Execute("EnableLogging", Nothing, 0)
        rSAObj = Nothing


        sInvoiceType = ""
        sDocNo = ""
        sArticleType = ""
        sLedgerCode = ""
        sTaxCode = ""

        ' Only Invoice elements directly under the CostReport are imported. A report without them
        ' still gets a header and, when applicable, the allowance row.
        invoiceNodeList = domReport.SelectNodes("Invoice")

        For Each domInvoiceNode In invoiceNodeList

            ' An Invoice-level SellerParty resets lPartID and runs the company cascade again, this
            ' time without address handling. The result becomes IDGRCompany on this invoice's
            ' rows. An Invoice with no SellerParty keeps lPartID from the previous Invoice, or the
            ' header partner for the first one.
            partyNode = domInvoiceNode.SelectSingleNode("InvoiceParties/SellerParty")
            If Not partyNode Is Nothing Then
                lPartID = 0
                sPartRegNo = ""
                If Not partyNode.SelectSingleNode("RegNumber") Is Nothing Then
                    sPartRegNo = Trim(partyNode.SelectSingleNode("RegNumber").InnerText)
                End If

                sPartName = partyNode.SelectSingleNode("Name").InnerText
                If sPartRegNo <> "" Then
                    rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sPartRegNo, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If rCompany.Count = 1 Then
                        lPartID = rCompany.Field("ID")
                    ElseIf rCompany.Count > 1 Then
                        rCompany = Nothing
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE RegNo=N'" & Replace(sPartRegNo, "'", "''") & "' and IDSettlCompany is null", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        If rCompany.Count = 1 Then
                            lPartID = rCompany.Field("ID")
                        End If
                    End If
                    rCompany = Nothing
                End If
                If lPartID = 0 Then
                    If sPartRegNo = "" Then
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sPartName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    Else
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sPartName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    End If
                    If rCompany.Count = 1 Then
                        lPartID = rCompany.Field("ID")
                    End If
                    rCompany = Nothing
                    If lPartID = 0 Then
                        sClearName = ClearName(sPartName)
                        If sPartRegNo = "" Then
                            rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        Else
                            rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr FROM GRCompany WHERE Name=N'" & Replace(sClearName, "'", "''") & "' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        End If
                        If rCompany.EOF Then
                            'if company is defined with different code in SAF then
                            If sPartRegNo = "" Then
                                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                            Else
                                rCompany = mSAFConnect.Parent.InitObject("SELECT ID, Name, LocationAddr FROM GRCompany WHERE Name like'%" & Replace(sClearName, "'", "''") & "%' and RegNo=N''", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                            End If
                            If Not rCompany.EOF Then
                                Do While rCompany.EOF = False
                                    If sClearName = ClearName(rCompany.Field("Name")) Then
                                        Exit Do
                                    End If
                                    rCompany.NextRec()
                                Loop
                            End If
                        End If
                        If Not rCompany.EOF Then
                            lPartID = rCompany.Field("ID")
                        End If
                        rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                        rCompany = Nothing
                    End If
                End If

                If lPartID = 0 Then
                    ' create COMPANY
                    If mSAFConnect.GetUserOption(0, "E_Invoice", "AddNewCompany", 0, False) Then
                        rCompany = mSAFConnect.Parent.InitObject("SELECT ID, LocationAddr" & vbCrLf & "FROM GRCompany" & vbCrLf & "WHERE Code=N'" & Replace(sPartName, "'", "''") & "' OR DXCode=N'" & Replace(sPartName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        If Not rCompany.EOF Then
                            lPartID = rCompany.Field("ID")
                        End If
                        If lPartID = 0 Then
                            rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                            rCompany = Nothing
                            rCompany = mSAFConnect.Parent.InitObject("GRCompany", "", "1=0", "", SAFTypeLibNET.SAFRecordSetType.eCreate)
                            With rCompany
                                .AddNew()
                                .Field("Code") = sPartName
                                .Field("Name") = sPartName
                                .Field("DXCode") = sPartName
                                .Field("RegNo") = sPartRegNo
                                .Field("IDSAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "SAdvanceAccount", 0, False)
                                .Field("IDPAdvanceAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PAdvanceAccount", 0, False)
                                .Field("IDGRCompanyPriceCat") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRCompanyPriceCat", 0, False)
                                .Field("IDDebtAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "DebtAccount", 0, False)
                                .Field("IDPurchaseAccount") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "PurchaseAccount", 0, False)
                                .Field("IDGRTax") = mSAFConnect.GetUserOption(mUserID, "GRCompany", "GRTax", 0, False)
                                .Update()
                                lPartID = .Field("ID")
                            End With
                        End If
                        rCompany.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                        rCompany = Nothing
                    Else
                        lPartID = mCompanyID
                    End If
                End If

                partyNode = Nothing
            End If


            ' The type attribute of InvoiceInformation/Type sets sInvoiceType. If the attribute is
            ' missing, the previous Invoice's value stays; "CRE" is the value that can flip the
            ' row signs.
            invoiceItemNode = domInvoiceNode.SelectSingleNode("InvoiceInformation/Type")
            For Each xAttr As XmlAttribute In invoiceItemNode.Attributes
                If xAttr.Name = "type" Then
                    sInvoiceType = xAttr.Value
                    Exit For
                End If
            Next
            invoiceItemNode = Nothing

            ' The invoice number and date replace dtDocDate and sDocNo for this invoice's rows.
            ' The values from the last Invoice are also used for the allowance row.
            sDocNo = Trim(domInvoiceNode.SelectSingleNode("InvoiceInformation/InvoiceNumber").InnerText)
            dtDocDate = domInvoiceNode.SelectSingleNode("InvoiceInformation/InvoiceDate").InnerText

            'Läbi looma üle arve kõik read

            itemNodeList = domInvoiceNode.SelectNodes("InvoiceItem/InvoiceItemGroup/ItemEntry")


            ' Each ItemEntry becomes exactly one row. Amounts, tax and article are reset first, so
            ' values from the previous item never leak into the next one.
            For Each itemEntryNode In itemNodeList


                lArticleID = 0
                sArticleName = ""

                dValue = 0
                dSAmount = 0
                sTaxCode = ""

                dVAT = 0
                dVATAmount = 0

                ' The dimension IDs are zeroed, then each configured name is looked up as a
                ' CostObjective with that dimension attribute under Accounting/JournalEntry, and
                ' its text is searched as a Code. A GRArticle register sets the row article
                ' directly; a Worker register searches EREmployee; any other register searches the
                ' table of that name. Entries with an empty name or empty text are skipped.
                If mEAKDimensionImport = True Then
                    For iI = 0 To UBound(mEAKDimensionName)
                        mEAKDimensionRegID(iI) = 0
                    Next

                    partyNode = itemEntryNode.SelectSingleNode("Accounting/JournalEntry")
                    If Not partyNode Is Nothing Then
                        For iI = 0 To UBound(mEAKDimensionName)
                            sDimCode = mEAKDimensionName(iI)
                            sDimName = ""
                            If Not partyNode.SelectSingleNode("CostObjective[@dimension=""" & sDimCode & """]") Is Nothing Then
                                sDimName = partyNode.SelectSingleNode("CostObjective[@dimension=""" & sDimCode & """]").InnerText
                            End If
                            If sDimCode <> "" And sDimName <> "" Then
                                If mEAKDimensionReg(iI) = "GRArticle" Then
                                    rSAObj = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM " & mEAKDimensionReg(iI) & " WHERE Code=N'" & Replace(sDimName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                                    If Not rSAObj.EOF Then
                                        lArticleID = rSAObj.Field("ID")
                                        lUnitID = rSAObj.Field("IDGRUnit")
                                        sArticleName = rSAObj.Field("Name")
                                        sArticleType = rSAObj.Field("ArticleType")
                                    End If
                                Else
                                    If mEAKDimensionReg(iI) = "Worker" Then
                                        rSAObj = mSAFConnect.Parent.InitObject("SELECT ID FROM EREmployee WHERE Code=N'" & Replace(sDimName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                                    Else
                                        rSAObj = mSAFConnect.Parent.InitObject("SELECT ID FROM " & mEAKDimensionReg(iI) & " WHERE Code=N'" & Replace(sDimName, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                                    End If
                                    If Not rSAObj.EOF Then
                                        mEAKDimensionRegID(iI) = rSAObj.Field("ID")
                                    End If
                                End If
                                rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                                rSAObj = Nothing

                            End If
                        Next
                    End If
                    partyNode = Nothing
                End If

                sItemDescription = Trim(itemEntryNode.SelectSingleNode("Description").InnerText)

                ' With no article from the dimensions, the item description is matched against
                ' article names. Only a single exact match counts, so ambiguous names fall through
                ' to the default article.
                If lArticleID = 0 And Not sItemDescription = "" Then
                    rSAObj = mSAFConnect.Parent.InitObject("SELECT ID, IDGRUnit, Name, ArticleType FROM GRArticle WHERE Name=N'" & Replace(sItemDescription, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If rSAObj.Count = 1 Then
                        lArticleID = rSAObj.Field("ID")
                        lUnitID = rSAObj.Field("IDGRUnit")
                        sArticleName = rSAObj.Field("Name")
                        sArticleType = rSAObj.Field("ArticleType")
                    End If
                    rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rSAObj = Nothing
                End If

                If lArticleID = 0 Then
                    ' The default article from the options fills the ID. Its unit, name and type
                    ' are loaded so the row stays consistent with it.
                    lArticleID = mArticleID
                    rSAObj = mSAFConnect.Parent.InitObject("SELECT IDGRUnit, Name, ArticleType FROM GRArticle WHERE ID=" & lArticleID, "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rSAObj.EOF Then
                        lUnitID = rSAObj.Field("IDGRUnit")
                        sArticleName = rSAObj.Field("Name")
                        sArticleType = rSAObj.Field("ArticleType")
                    End If
                    rSAObj.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rSAObj = Nothing
                End If

                ' An eakVatCode extension gives an explicit tax code, which takes priority over
                ' the VAT rate when the row's tax is chosen.
                If Not itemEntryNode.SelectSingleNode("ItemReserve[@extensionId=""eakVatCode""]") Is Nothing Then
                    invoiceItemNode = itemEntryNode.SelectSingleNode("ItemReserve[@extensionId=""eakVatCode""]")
                    If invoiceItemNode.SelectSingleNode("InformationContent") Is Nothing = False Then
                        sTaxCode = Trim(invoiceItemNode.SelectSingleNode("InformationContent").InnerText)
                    End If
                    invoiceItemNode = Nothing
                End If

                ' When the VAT currency differs from the report currency, ItemTotal becomes the
                ' amount and VAT is zero. Otherwise the rate, the VAT sum and the net sum are
                ' read. Each value is formatted "0.00" and converted back, so "100.5" gives
                ' 100.50. With no VAT element, both amounts stay 0.
                partyNode = itemEntryNode.SelectSingleNode("VAT")
                If Not partyNode Is Nothing Then
                    If sCurrencyCode <> Trim(partyNode.SelectSingleNode("Currency").InnerText) Then
                        If itemEntryNode.SelectSingleNode("ItemTotal") Is Nothing = False Then
                            dSAmount = VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(itemEntryNode.SelectSingleNode("ItemTotal").InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))), "0.00")
                            dVAT = 0
                            dVATAmount = 0
                        End If
                    Else
                        If Not partyNode.SelectSingleNode("VATRate") Is Nothing Then
                            dVAT = VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(partyNode.SelectSingleNode("VATRate").InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))), "0.00")
                        End If
                        If Not partyNode.SelectSingleNode("VATSum") Is Nothing Then
                            dVATAmount = VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(partyNode.SelectSingleNode("VATSum").InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))), "0.00")
                        End If
                        If Not partyNode.SelectSingleNode("SumBeforeVAT") Is Nothing Then
                            dSAmount = VB6Helper.VB6Helper.Vb6Format(CDbl(Replace(Trim(partyNode.SelectSingleNode("SumBeforeVAT").InnerText), ".", VB6Helper.VB6Helper.Vb6Format(0, "."))), "0.00")
                        End If
                    End If
                End If
                partyNode = Nothing

                Dim iRow As ISAFObject
                ' Each row gets its own empty recordset. "ID" & sRowType names the link field that
                ' points to the header.
                iRow = mSAFConnect.Parent.InitObject(sRowType & "Row", "", "0=1", "", SAFTypeLibNET.SAFRecordSetType.eCreate)

                rSAObj = iRow

                lBRAccountID = 0
                rSAObj.AddNew()
                rSAObj.Field("ID" & sRowType) = lInvoiceID
                rSAObj.Field("IDGRArticle") = lArticleID
                rSAObj.Field("IDGRUnit") = lUnitID
                rSAObj.Field("Name") = sArticleName
                rSAObj.Field("ArticleType") = sArticleType
                rSAObj.Field("IDGRCompany") = lPartID
                rSAObj.Field("Explanation") = sItemDescription
                rSAObj.Field("SourceDocNo") = sDocNo
                rSAObj.Field("DocDate") = dtDocDate

                ' An explicit tax code is looked up by Code. Otherwise the first tax with the same
                ' percentage is used, ordered by E_Invoice descending, then lowest ID. Example:
                ' with dVAT 20 and two 20% taxes of which one has the higher E_Invoice value, that
                ' one is chosen. With no match the row's tax stays unset.
                If sTaxCode <> "" Then
                    rSAObj0 = mSAFConnect.Parent.InitObject("SELECT ID FROM GRTax WHERE Code=N'" & Replace(sTaxCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rSAObj0.EOF Then
                        rSAObj.Field("IDGRTax") = rSAObj0.Field("ID")
                    End If
                Else
                    sSQL = "select top 1 ID from GRTax where TaxPercent=" & ServFunctions.SAFServFunctions.SQLDouble(dVAT) _
                        & " order by E_Invoice desc, ID"
                    rSAObj0 = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rSAObj0.EOF Then
                        rSAObj.Field("IDGRTax") = rSAObj0.Field("ID")
                    End If
                End If
                rSAObj0.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                rSAObj0 = Nothing

                ' Rows are negated only when the invoice type is CRE and the report total is
                ' positive. Example: net 100, VAT 20 and TotalSum 50 give Amount -100 and
                ' TaxAmount -20. With TotalSum 0 or below, the values stay as in the file.
                If sInvoiceType = "CRE" And dTotalSum > 0 Then
                    rSAObj.Field("Amount") = Decimal.Negate(dSAmount)
                    rSAObj.Field("TaxAmount") = Decimal.Negate(dVATAmount)
                Else
                    rSAObj.Field("Amount") = dSAmount
                    rSAObj.Field("TaxAmount") = dVATAmount
                End If


                ' The article's accounts decide the row account. SDInvoice uses IDRealAccount. The
                ' other kinds use IDExpenseAccount for article type "S" and the goods-in-transit
                ' default for everything else. A resulting 0 leaves the field unset.
                If mOptFillBRAccount Then
                    sSQL = "select IDRealAccount, IDExpenseAccount from GRArticle with (nolock) where ID=" & lArticleID
                    rSAObj0 = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                    If Not rSAObj0.EOF Then
                        If mRefType = "SDInvoice" Then
                            lBRAccountID = rSAObj0.Field("IDRealAccount")
                        Else
                            If sArticleType = "S" Then
                                lBRAccountID = rSAObj0.Field("IDExpenseAccount")
                            Else
                                lBRAccountID = mGoodsInTransitAccountID
                            End If
                        End If
                    End If
                    rSAObj0.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                    rSAObj0 = Nothing
                End If
                If lBRAccountID <> 0 Then
                    rSAObj.Field("IDBRAccount") = lBRAccountID
                End If

                ' A GeneralLedger code in the item overrides the article-based account, but only
                ' when a BRAccount with that code exists.
                If Not itemEntryNode.SelectSingleNode("Accounting/JournalEntry/GeneralLedger") Is Nothing Then
                    sLedgerCode = itemEntryNode.SelectSingleNode("Accounting/JournalEntry/GeneralLedger").InnerText
                    If sLedgerCode <> "" Then
                        rSAObj0 = mSAFConnect.Parent.InitObject("SELECT ID FROM BRAccount WHERE Code=N'" & Replace(sLedgerCode, "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.eRead)
                        If Not rSAObj0.EOF Then
                            rSAObj.Field("IDBRAccount") = rSAObj0.Field("ID")
                        End If
                        rSAObj0.Attributes(-1 - ISAFObjectAttributeEnum.eAllAttributes) = True
                        rSAObj0 = Nothing
                    End If
                End If

                ' Each dimension ID is written to the field "ID" plus its register name, and only
                ' if the row object has such a field, so a register with no matching field is
                ' passed over.
                If mEAKDimensionImport = True Then
                    For iI = 0 To UBound(mEAKDimensionName)
                        If mEAKDimensionRegID(iI) <> 0 Then
                            If rSAObj.Fields.Exists("ID" & mEAKDimensionReg(iI)) Then
                                rSAObj.Field("ID" & mEAKDimensionReg(iI)) = mEAKDimensionRegID(iI)
                            End If
                        End If
                    Next
                End If

                ' Global GARegister1-5 and GBRegister1-5 options fill the matching row fields only
                ' where they are still 0 after the dimensions. Example: option GARegister2 = "7"
                ' with IDGARegister2 at 0 sets it to 7. An empty or non-numeric option changes
                ' nothing.
                For iI = 1 To 5
                    sSQL = mSAFConnect.GetUserOption(0, "E_Invoice", "GARegister" & iI, "", False)
                    If IsNumeric(sSQL) And CInt(rSAObj.Field("IDGARegister" & CStr(iI))) = 0 Then
                        rSAObj.Field("IDGARegister" & CStr(iI)) = CInt(sSQL)
                    End If
                    sSQL = mSAFConnect.GetUserOption(0, "E_Invoice", "GBRegister" & iI, "", False)
                    If IsNumeric(sSQL) And CInt(rSAObj.Field("IDGBRegister" & CStr(iI))) = 0 Then
                        rSAObj.Field("IDGBRegister" & CStr(iI)) = CInt(sSQL)
                    End If
                Next

                rSAObj.Update()
                rSAObj = Nothing

                iRow = Nothing
            Next
            itemEntryNode = Nothing
            itemNodeList = Nothing
        Next

        domInvoiceNode = Nothing
        invoiceNodeList = Nothing

        ' iCt is reused here to hold the allowance article ID. A value of 0 means no allowance row
        ' is written.
        iCt = mSAFConnect.GetUserOption(0, "E_Invoice", "AllowanceArticle", 0, False)

        ' The allowance row is inserted with SQL rather than through the row object: quantity 1,
        ' the allowance as amount, unit and tax from the article, company, project and department
        ' from the header, and the article's expense account only when account filling is on. It
        ' takes sDocNo and dtDocDate from the last Invoice, or an empty number and the report date
        ' when there was none.
        If iCt <> 0 And dAllowance <> 0 Then
            'kui hüvitamise arve ja meie poolt on seatud vaikimisi andmed, siis luuakse hüvitamise arve rida
            sSQL = "insert into " & sRowType & "Row (ID" & sRowType & ", IDDoc, IDGRArticle, Name, ArticleType, SourceDocNo, DocDate" & vbCrLf _
                & vbTab & ", Quantity, BaseQuantity, Amount" & vbCrLf _
                & vbTab & ", IDGRUnit, IDGRCompany, IDGRProject, IDGRDepartment, IDGRTax, IDBRAccount)" & vbCrLf _
                & "select D.ID, D.ID, A.ID, A.Name, A.ArticleType, N'" & Replace(sDocNo, "'", "''") & "', " & ServFunctions.SAFServFunctions.SQLDate(dtDocDate, False, False) & vbCrLf _
                & vbTab & ", 1, 1, " & ServFunctions.SAFServFunctions.SQLDouble(dAllowance) & vbCrLf _
                & vbTab & ", A.IDGRUnit, D.IDPartner, D.IDGRProject, D.IDGRDepartment, A.IDGRTax, " & If(mOptFillBRAccount, "IDExpenseAccount", "NULL") & vbCrLf _
                & "from GDocument D with (nolock)" & vbCrLf _
                & vbTab & "inner join GRArticle A with (nolock) on A.ID=" & iCt & vbCrLf _
                & "where D.ID=" & lInvoiceID

            mSAFConnect.ExecuteSQL(sSQL, SAFTypeLibNET.SQLExecuteEnum.eSQLExecuteDefault)
        End If

        ' The AfterUpdate hook runs only while the header recordset is still on a record. It
        ' receives the new ID and runs after every row and the allowance row are stored.
        If Not (rHeader.EOF Or rHeader.BOF) Then
            Dim oParams As SAFParamsTypeLib.ISAFParams
            oParams = mSAFConnect.Parent.newISAFParams()

            ServFunctions.SAFServFunctions.ParamsValue(oParams, "ID", "1") = lInvoiceID
            rHeader.Execute("AfterUpdate", oParams, 0)

            ' The log entry is written only when the audit setting returns the tested value. The
            ' document date is passed as CInt of its OLE Automation value.
            If mSAFConnect.GetAudit(0, "Document", mRefType, 0, 8) = 8 Then
                mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.eActionInsert, mRefType, lInvoiceID, "Created from E-Invoice Import", "", CInt(dtDocDate.ToOADate()))
            End If

            oParams = Nothing
        End If

        ' Rows with an empty SourceDocNo take the header's SourceDocNo. Rows are joined to the
        ' header through IDDoc, so a row without an IDDoc equal to the header ID is not updated.
        sSQL = "update R" & vbCrLf _
            & "set SourceDocNo=D.SourceDocNo" & vbCrLf _
            & "from GDocument D with (nolock)" & vbCrLf _
            & vbTab & "inner join " & sRowType & "Row R on D.ID=R.IDDoc" & vbCrLf _
            & "where D.ID=" & lInvoiceID & " and R.SourceDocNO=N''"
        mSAFConnect.ExecuteSQL(sSQL, SAFTypeLibNET.SQLExecuteEnum.eSQLExecuteDefault)

        ' Success is signalled by the "OK!" suffix, which ImportData checks.
        ImportInvoice = sResultPrefix + "OK!"

ExitStep:

        ' Any pending error appends its description on a new line after the result already set. If
        ' no result was set yet, the description stands alone, and ImportData counts it as a
        ' failure because it does not end in "OK!".
        If Not Err.Description = "" OrElse Not Err.Number = 0 Then
            ImportInvoice = ImportInvoice & If(Not ImportInvoice = "", vbCrLf, "") & Err.Description
        End If

        rHeader = Nothing
    End Function

    Private Function GetSAFRegName(ByVal RegName As String) As String
        If RegName = "GRCompany" Or RegName = "GRProject" Or RegName = "GRDepartment" Or RegName = "GRTax" _
            Or RegName = "EREmployee" Or RegName = "BRAccount" Or RegName = "DRStore" _
            Or RegName = "GRTermDelivery" Or RegName = "DRIntrTermDelivery" Or RegName = "DRIntrTransport" Or RegName = "DRIntrCustomsProc" _
            Or RegName = "GARegister1" Or RegName = "GARegister2" Or RegName = "GARegister3" Or RegName = "GARegister4" Or RegName = "GARegister5" _
            Or RegName = "GBRegister1" Or RegName = "GBRegister2" Or RegName = "GBRegister3" Or RegName = "GBRegister4" Or RegName = "GBRegister5" Then
            Return RegName
        ElseIf RegName = "Worker" Then
            Return "EREmployee"
        ElseIf RegName = "Explanation" Or RegName = "Description" Or RegName = "DeliveryLocation" Then
            Return "SAFDataField"
        ElseIf RegName = "DeliveryDate" Then
            Return "DateField"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Splits the name on single spaces, blanks every word equal to AS, OÜ, MTÜ, FIE, TÜ or KÜ
    ''' (case-insensitive under Option Compare Text), then joins the words and trims the ends. "Acme
    ''' AS" and "as Acme" both give "Acme". A blanked inner word leaves a double space, so "A AS B"
    ''' gives "A  B" and only matches names cleared the same way.
    ''' </summary>
    Private Function ClearName(ByVal pName As String) As String
        Dim i As Integer
        Dim sFName() As String = Split(pName, " ", , vbTextCompare)
        For i = 0 To UBound(sFName)
            If sFName(i) = "AS" Or sFName(i) = "OÜ" Or sFName(i) = "MTÜ" Or sFName(i) = "FIE" Or sFName(i) = "TÜ" Or sFName(i) = "KÜ" Then
                sFName(i) = ""
            End If
        Next
        Return Trim(Join(sFName, " "))
    End Function


    '*********************************************
    'Properties
    '*********************************************

    Private Property Properties() As SAFParamsTypeLib.ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            ' Gives the host the current bag. A bag set through the setter replaces the one made
            ' in Class_Initialize, including its NeedLicense value.
            Properties = mProperties
        End Get
        Set(ByVal Value As SAFParamsTypeLib.ISAFParams)
            mProperties = Value
        End Set
    End Property

    Private WriteOnly Property Callback() As Mellaria.SAF.SAFTypeLibNET.ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFCallback)
            ' Stored as given, so passing Nothing turns off all progress, dialogs and message
            ' boxes.
            mCallback = Value
        End Set
    End Property


    '*********************************************
    'Methods
    '*********************************************
    Private ReadOnly Property ImportFileMask() As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ' The file-dialog filter comes from a UI string. ImportData still accepts only names
            ' ending in ".xml".
            ImportFileMask = UIStrings.SStr(UIStrings.safStrings.str_ImportFiles, "", "")
        End Get
    End Property

    Public Function ExportData(ByVal SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData

        ExportData = Nothing

    End Function

    Property IsNETPlugin As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Property Mode As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    Public Function SetOptions(ByVal SAFObject As Mellaria.SAF.SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.SetOptions

    End Function

    ''' <summary>
    ''' Adds each schema error or warning to xmlValidationErrors on a new line, prefixed with
    ''' "ERROR:" or "WARNING:". ImportData treats any text collected there after the reading pass as
    ''' a file-level failure.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        If e.Severity = Schema.XmlSeverityType.Error Then
            xmlValidationErrors = xmlValidationErrors + vbCrLf + "ERROR:" + e.Message
        ElseIf e.Severity = Schema.XmlSeverityType.Warning Then
            xmlValidationErrors = xmlValidationErrors + vbCrLf + "WARNING:" + e.Message
        End If
    End Sub

    Function ByteArrLength(ByVal abBytes() As Byte) As Long
        On Error Resume Next
        ByteArrLength = UBound(abBytes) - LBound(abBytes) + 1
    End Function

End Class
