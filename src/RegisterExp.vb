' Exports the records of one object type to an XML file, in either an Envoice layout or a default
' layout chosen by the Operator parameter. ExportData builds a record filter from the selection,
' reopens the records and picks the register and header element names. It then creates the
' document root and calls ExportRegister once per record. ExportRegister writes each record
' through AddDOMElement, StartDOMElement and EndDOMElement, which all append to the shared domOB
' document and add line-break and tab text nodes to indent the output. The dom fields and
' m-prefixed fields hold per-export state, and text comparison makes every string equality test
' case-insensitive, so 'Eremployee' matches 'EREmployee'.
Option Compare Text

Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

Public Class RegisterExp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through Callback and may be Nothing, so each use is guarded.
    ''' </summary>
    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Parameter bag shared with the host: it carries inputs such as Operator and EAK, and this
    ''' class writes Refresh and EAKError into it.
    ''' </summary>
    Private mProperties As ISAFParams
    Private mSAFConnect As ISAFConnect
    Private mSAFObj As ISAFObject
    ''' <summary>
    ''' Doubles as the outcome flag: ExportData sets it to a generic error text at the start and
    ''' clears it only after the file is saved, and ExportRegister may overwrite it with a specific
    ''' validation message, so a non-empty value at errHandler means failure.
    ''' </summary>
    Private mErrText As String
    ''' <summary>
    ''' mRegisterName names each record element, except for Envoice Dimension records, and
    ''' mHeaderName names the element that collects them.
    ''' </summary>
    Private mSAFType As String
    Private mHeaderName As String
    Private mRegisterName As String
    ''' <summary>
    ''' Indentation depth of record elements: 1 when the header element is the document root, 2 when
    ''' it is nested inside Dimensioonid; fields are written one level deeper.
    ''' </summary>
    Private mTabPosition As Integer

    ''' <summary>
    ''' The host supplies the callback used for progress notifications and message boxes.
    ''' </summary>
    Private WriteOnly Property Callback() As ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property Properties() As ISAFParams Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(ByVal value As ISAFParams)
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Seeds the parameter bag: NeedLicense gets the hidden attribute and FileMask the localized
    ''' Excel file string.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = CreateParams()
        SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.SAFAttHidden
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.str_ExcelFile, "", "")
    End Sub
    ''' <summary>
    ''' Runs Class_Initialize so a newly constructed plugin already has its parameter bag.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Document under construction and its current container elements; domDimension is only set
    ''' when the default layout wraps the header in Dimensioonid.
    ''' </summary>
    Private domOB As XmlDocument
    Private domDimension As XmlElement
    Private domHeader As XmlElement

    ''' <summary>
    ''' Accepts without showing any options, so export proceeds straight to ExportData.
    ''' </summary>
    Private Function SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.SetOptions
        SetOptions = True
    End Function

    ''' <summary>
    ''' Always returns Nothing; the outcome goes to the callback, or into EAKError when EAK is set.
    ''' Every path, the normal one included, falls through to errHandler, which tells success from
    ''' failure by whether mErrText is empty.
    ''' </summary>
    Private Function ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ExportData
        Dim bSilent As Boolean
        Dim iCount As Integer
        Dim sSelection As String = ""
        Dim filter As String
        Dim c As XmlNode
        Dim sOperator As String = ""
        ExportData = Nothing
        On Error GoTo errHandler
        mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)
        ' Example: array {5, 7} gives sSelection ",5,7", Mid drops the leading comma, filter "ID
        ' IN (5,7)"; the number 5 gives "ID=5"; any other value is used as the filter text itself;
        ' Nothing keeps the object's current filter.
        If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                For iCount = LBound(Selection) To UBound(Selection)
                    sSelection = sSelection & "," & CStr(CType(Selection, Array).GetValue(iCount))
                Next
                ' After the loop iCount is one past UBound, so a zero-based array holding a single
                ' ID leaves it at 1 and the host is told to refresh only the current record, as
                ' for a single numeric selection.
                If iCount = 1 Then
                    SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                End If
                filter = "ID IN (" & Mid(sSelection, 2) & ")"
            ElseIf IsNumeric(Selection) Then
                filter = "ID=" & CStr(Selection)
                SAFServFunctions.ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            Else
                filter = CStr(Selection)
            End If
        Else
            filter = SAFObject.Filter
        End If
        mSAFType = SAFObject.SAFType
        mRegisterName = ""
        mSAFConnect = SAFObject.SAFConnect
        ' Opens the records of the same type with the computed filter on a keyset cursor instead
        ' of walking the caller's object.
        mSAFObj = mSAFConnect.Parent.InitObject(mSAFType, "", filter, "", SAFRecordSetType.SAFCursorKeyset)
        ' EOF and BOF together mean no rows: the function returns Nothing before any document,
        ' file or notification is made.
        If (mSAFObj.EOF AndAlso mSAFObj.BOF) Then
            Exit Function
        End If
        If Not (mCallback Is Nothing) Then mCallback.Notify(123, enuSAFNotifies.SAFCallbackRowsStatus, "", mSAFObj.Count)
        ' Whitespace is preserved because indentation is written as explicit text nodes; the XML
        ' declaration is added as a processing instruction so it appears in the saved file.
        domOB = New XmlDocument
        domOB.PreserveWhitespace = True
        c = domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
        domOB.AppendChild(c)
        c = Nothing
        ' Operator is optional; without it sOperator stays empty and the default layout is used.
        If mProperties.Exists("Operator") = True Then
            sOperator = Convert.ToString(SAFServFunctions.ParamsValue(mProperties, "Operator"))
        End If
        ' Envoice layout: four types have fixed element names; every other type is written as
        ' Dimension elements under a Dimensions root, its group told by mRegisterName.
        If sOperator = "Envoice" Then
            If mSAFType = "BRAccount" Then
                'Kontoplaan
                mRegisterName = "Account"
                mHeaderName = "Accounts"
            ElseIf mSAFType = "GRCompany" Then
                mRegisterName = "Contact"
                mHeaderName = "Contacts"
            ElseIf mSAFType = "GRArticle" Then
                mRegisterName = "Item"
                mHeaderName = "Items"
            ElseIf mSAFType = "GRUnit" Then
                mRegisterName = "Unit"
                mHeaderName = "Units"
            Else
                ' Looks up a configured register name for this type in SAFOption; single quotes in
                ' the type name are doubled so it stays inside the string literal.
                Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("select OptValue from SAFOption with (nolock) where Category=N'RegisterName' and Name=N'" & Replace(mSAFType, "'", "''") & "'", "", "", "", SAFRecordSetType.SAFCursorKeyset)
                If Not rs.EOF Then
                    mRegisterName = rs.Field("OptValue")
                End If
                rs = Nothing
                ' Without a configured name, the type name is run through Translate between the
                ' Estonian and English language settings; spaces then become underscores because
                ' XML element names cannot contain them, e.g. "Cost Center" becomes "Cost_Center".
                If mRegisterName = "" Then
                    mRegisterName = mSAFConnect.Parent.Translate(mSAFType, SAFLanguageEnum.SAFEstonian, SAFLanguageEnum.SAFEnglish)
                End If
                mRegisterName = Replace(mRegisterName, " ", "_", , , CompareMethod.Text)
                mHeaderName = "Dimensions"
            End If
            ' In the Envoice layout the header is always the document root, so records sit one tab
            ' deep.
            mTabPosition = 1
            domHeader = domOB.CreateElement(mHeaderName)
            domOB.AppendChild(domHeader)
        Else
            ' Default layout: three types have fixed element names; for others the header is the
            ' register name with a trailing underscore.
            If mSAFType = "BRAccount" Then
                'Kontoplaan
                mRegisterName = "Kontoplaan"
                mHeaderName = "Kontoplaanid"
            ElseIf mSAFType = "EREmployee" Then
                'Isik
                mRegisterName = "Isik"
                mHeaderName = "Isikud"
            ElseIf mSAFType = "GRCompany" Then
                'Hankija
                mRegisterName = "Hankija"
                mHeaderName = "Hankijad"
            Else
                Dim rs As ISAFObject = mSAFConnect.Parent.InitObject("select OptValue from SAFOption with (nolock) where Category=N'RegisterName' and Name=N'" & Replace(mSAFType, "'", "''") & "'", "", "", "", SAFRecordSetType.SAFCursorKeyset)
                If Not rs.EOF Then
                    mRegisterName = rs.Field("OptValue")
                End If
                rs = Nothing
                If mRegisterName = "" Then
                    mRegisterName = mSAFConnect.Parent.Translate(mSAFType, SAFLanguageEnum.SAFEstonian, SAFLanguageEnum.SAFEnglish)
                End If
                mRegisterName = Replace(mRegisterName, " ", "_", , , CompareMethod.Text)
                mHeaderName = mRegisterName & "_"
            End If
            ' Accounts and companies get the header as root; every other type, employees included,
            ' is nested in a Dimensioonid root with a leading line break and tab, pushing records
            ' to depth 2.
            If mSAFType = "BRAccount" OrElse mSAFType = "GRCompany" Then
                mTabPosition = 1
                domHeader = domOB.CreateElement(mHeaderName)
                domOB.AppendChild(domHeader)
            Else
                mTabPosition = 2
                domDimension = domOB.CreateElement("Dimensioonid")
                domOB.AppendChild(domDimension)
                domDimension.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
                domHeader = domOB.CreateElement(mHeaderName)
                domDimension.AppendChild(domHeader)
            End If
        End If
        ' A record that fails validation or raises an error stops the whole export without saving;
        ' the message is whatever ExportRegister or this function left in mErrText.
        Do While Not mSAFObj.EOF
            If Not ExportRegister(mSAFObj, sOperator) Then
                GoTo errHandler
            End If
            If Not mCallback Is Nothing Then mCallback.Notify(123, enuSAFNotifies.SAFCallbackRecord, "", Nothing)
            mSAFObj.NextRec()
        Loop
        ' Writes the line break before the closing tags: a root header closes at column zero,
        ' otherwise the header closes one tab deep and the Dimensioonid wrapper, when present,
        ' gets its own line break.
        If mSAFType = "BRAccount" OrElse mSAFType = "GRCompany" OrElse (sOperator = "Envoice" AndAlso (mSAFType = "GRArticle" OrElse mSAFType = "GRUnit")) Then
            domHeader.AppendChild(domOB.CreateTextNode(vbCrLf))
        Else
            domHeader.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
            If Not domDimension Is Nothing Then
                domDimension.AppendChild(domOB.CreateTextNode(vbCrLf))
            End If
        End If
        ' Containers are released before saving so the next export does not start with them.
        domHeader = Nothing
        domDimension = Nothing
        ' Clearing mErrText only after Save succeeds is what marks the run as successful at
        ' errHandler.
        domOB.Save(FileName)
        mErrText = ""
errHandler:
        ' Description is captured first because executing On Error Resume Next resets the Err
        ' object; the cleanup below then carries on even if mSAFObj was never opened.
        Dim ErrDesc As String = Err.Description
        On Error Resume Next
        domOB = Nothing
        mSAFObj.Filter = ""
        mSAFObj = Nothing
        ' With EAK set, success is silent and failure text goes into EAKError; otherwise the
        ' callback gets a done notification and a message box.
        If mErrText = "" Then
            If SAFServFunctions.ParamsValue(mProperties, "EAK") Then
            Else
                If Not (mCallback Is Nothing) Then
                    mCallback.Notify(124, enuSAFNotifies.SAFCallbackdone, "", Nothing)
                    If Not bSilent Then mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ExportOK), SAFMsgBoxStyle.SAFMsgOKOnly, "", "", 0)
                End If
            End If
        Else
            If SAFServFunctions.ParamsValue(mProperties, "EAK") Then
                SAFServFunctions.ParamsValue(mProperties, "EAKError") = mErrText & vbCrLf & ErrDesc
            Else
                If Not (mCallback Is Nothing) Then
                    mCallback.Notify(124, enuSAFNotifies.SAFCallbackdone, " ", Nothing)
                    mCallback.MsgBox(124, mErrText & vbCrLf & ErrDesc, SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                End If
            End If
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Appends one element for the current row of SAFRegister under domHeader and returns True only
    ''' when it reaches the end of its branch; validation failures and runtime errors jump to
    ''' errHandler and leave the result False. Element names, truncation lengths and checks depend
    ''' on the layout and on mSAFType.
    ''' </summary>
    Private Function ExportRegister(ByRef SAFRegister As ISAFObject, Optional ByVal pOperator As String = "") As Boolean

        Dim AddressNode As XmlElement = Nothing
        Dim AccountsNode As XmlElement = Nothing
        Dim PurchaseDetailsNode As XmlElement = Nothing
        Dim SalesDetailsNode As XmlElement = Nothing
        Dim Account As XmlElement = Nothing
        Dim rsDetail As ISAFObject
        Dim regNode As XmlElement

        On Error GoTo errHandler
        If pOperator = "Envoice" Then
            ' Opening indentation: a line break plus one tab at depth 1, or plus two tabs at depth
            ' 2.
            domHeader.AppendChild(domOB.CreateTextNode(vbCrLf & If(mTabPosition = 1, "", vbTab) & vbTab))
            ' Envoice types without fixed names share the generic Dimension element.
            If domHeader.Name = "Dimensions" Then
                regNode = domOB.CreateElement("Dimension")
            Else
                regNode = domOB.CreateElement(mRegisterName)
            End If
            domHeader.AppendChild(regNode)
            With SAFRegister
                If mSAFType = "BRAccount" Then
                    AddDOMElement(regNode, "Number", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                ElseIf mSAFType = "GRCompany" Then
                    If Trim(.Field("RegNo")) = "" Then

                    End If
                    ' Companies are always written as juridical, and a blank country defaults to
                    ' EE.
                    AddDOMElement(regNode, "Type", "JURIDICAL", mTabPosition + 1)
                    AddDOMElement(regNode, "ERPCode", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                    AddDOMElement(regNode, "RegNumber", Trim(.Field("RegNo")), mTabPosition + 1)
                    Dim RegCountry As String = Trim(.Field("Country"))
                    If RegCountry = "" Then
                        RegCountry = "EE"
                    End If
                    AddDOMElement(regNode, "RegCountryCode", RegCountry, mTabPosition + 1)
                    AddDOMElement(regNode, "VatRegNumber", Trim(.Field("TaxOfficeCode")), mTabPosition + 1)
                    ' Keeps only the first of several entries: "first, second; third" is cut at
                    ' the semicolon to "first, second", then at the comma to "first".
                    Dim Email As String = Trim(.Field("e_mail"))
                    If Email.Contains(";") Then
                        Email = Email.Substring(0, Email.IndexOf(";"))
                    End If
                    If Email.Contains(",") Then
                        Email = Email.Substring(0, Email.IndexOf(","))
                    End If
                    AddDOMElement(regNode, "Email", Email.Trim, mTabPosition + 1)
                    AddDOMElement(regNode, "PhoneNumber", Trim(.Field("phone")), mTabPosition + 1)
                    StartDOMElement(AddressNode, regNode, "Address", mTabPosition + 1)
                    AddDOMElement(AddressNode, "Address", Trim(.Field("LocationAddr")), mTabPosition + 2)
                    AddDOMElement(AddressNode, "City", Trim(.Field("LocationCity")), mTabPosition + 2)
                    EndDOMElement(AddressNode, mTabPosition + 1)
                    ' Only bank accounts flagged ShowInReport are exported, and Accounts is
                    ' written only when at least one exists; account number and BIC are cut to 35
                    ' characters, bank name to 60.
                    rsDetail = mSAFConnect.Parent.InitObject("SELECT A.BankAccNo, A.IBAN, B.CorrespAccount, B.Name" & vbCrLf &
                                                                "FROM GRBankAccount A INNER JOIN GRBank B ON B.ID=A.IDGRBank" & vbCrLf &
                                                                "WHERE A.IDGRCompany=" & CStr(.Field("ID")) & " AND A.ShowInReport=1", "", "", "", SAFRecordSetType.SAFCursorKeyset)
                    If Not rsDetail.EOF Then
                        StartDOMElement(AccountsNode, regNode, "Accounts", mTabPosition + 1)
                        Do While Not rsDetail.EOF
                            StartDOMElement(Account, AccountsNode, "Account", mTabPosition + 2)
                            AddDOMElement(Account, "AccountNumber", Left(Trim(rsDetail.Field("BankAccNo")), 35), mTabPosition + 3)
                            AddDOMElement(Account, "BIC", Left(Trim(rsDetail.Field("CorrespAccount")), 35), mTabPosition + 3)
                            AddDOMElement(Account, "Name", Left(Trim(rsDetail.Field("Name")), 60), mTabPosition + 3)
                            EndDOMElement(Account, mTabPosition + 2)
                            rsDetail.NextRec()
                        Loop
                        EndDOMElement(AccountsNode, mTabPosition + 1)
                    End If
                    rsDetail = Nothing
                ElseIf mSAFType = "Eremployee" Then
                    AddDOMElement(regNode, "DimensionGroupCode", mRegisterName, mTabPosition + 1)
                    AddDOMElement(regNode, "Code", Trim(.Field("code")), mTabPosition + 1)
                    Dim name As String = Left(Trim(CStr(.Field("FirstName")) & " " & CStr(.Field("Surname"))), 70)
                    If name = "" Then name = Trim(.Field("code"))
                    AddDOMElement(regNode, "Name", name, mTabPosition + 1)
                ElseIf mSAFType = "GRUnit" Then
                    AddDOMElement(regNode, "Code", Left(.Field("code"), 30), mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(.Field("name"), 50), mTabPosition + 1)
                ElseIf mSAFType = "GRArticle" Then
                    AddDOMElement(regNode, "Code", Left(.Field("code"), 100), mTabPosition + 1)
                    ' Only S maps to SERVICE; G, P and any other code map to PRODUCT.
                    Dim itemType As String = CStr(.Field("ArticleType"))
                    If itemType = "G" Then
                        itemType = "PRODUCT"
                    ElseIf itemType = "S" Then
                        itemType = "SERVICE"
                    ElseIf itemType = "P" Then
                        itemType = "PRODUCT"
                    Else
                        itemType = "PRODUCT"
                    End If
                    AddDOMElement(regNode, "Type", itemType, mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(.Field("name"), 255), mTabPosition + 1)
                    ' record_state A marks an archived article; anything else is exported as
                    ' active.
                    If CStr(.Field("record_state")) = "A" Then
                        AddDOMElement(regNode, "Status", "ARCHIVED", mTabPosition + 1)
                    Else
                        AddDOMElement(regNode, "Status", "ACTIVE", mTabPosition + 1)
                    End If
                    AddDOMElement(regNode, "IsSold", "YES", mTabPosition + 1)
                    AddDOMElement(regNode, "IsPurchased", "YES", mTabPosition + 1)
                    AddDOMElement(regNode, "UnitCode", Left(Convert.ToString(.Field("GRUnit.Code")), 30), mTabPosition + 1)

                    AddDOMElement(regNode, "Description", Left(Convert.ToString(.Field("description")), 255), mTabPosition + 1)
                    StartDOMElement(PurchaseDetailsNode, regNode, "PurchaseDetails", mTabPosition + 1)
                    Dim accountCode As String

                    ' Services use their expense account; other articles use the GoodsInTransit
                    ' user option, an account ID looked up to its code, falling back to the
                    ' expense account when the option is empty. If the ID lookup finds no row, the
                    ' raw option value is written.
                    If CStr(.Field("ArticleType")) = "S" Then
                        accountCode = Convert.ToString(.Field("ExpenseAccount.Code"))
                    Else
                        accountCode = Convert.ToString(mSAFConnect.GetUserOption(0, "Default_BRAccount", "GoodsInTransit", "", False))

                        If accountCode = "" Then
                            accountCode = Convert.ToString(.Field("ExpenseAccount.Code"))
                        Else
                            'get code from id
                            rsDetail = mSAFConnect.Parent.
                                InitObject("select code from braccount where id=" & accountCode, "", "", "", SAFRecordSetType.SAFCursorStatic)
                            If Not rsDetail.EOF Then
                                accountCode = Convert.ToString(rsDetail.Field("code"))
                            End If
                        End If
                    End If
                    AddDOMElement(PurchaseDetailsNode, "AccountCode", accountCode, mTabPosition + 2)
                    EndDOMElement(PurchaseDetailsNode, mTabPosition + 1)
                    StartDOMElement(SalesDetailsNode, regNode, "SalesDetails", mTabPosition + 1)
                    AddDOMElement(SalesDetailsNode, "AccountCode", Convert.ToString(.Field("RealAccount.Code")), mTabPosition + 2)
                    EndDOMElement(SalesDetailsNode, mTabPosition + 1)
                Else
                    AddDOMElement(regNode, "DimensionGroupCode", mRegisterName, mTabPosition + 1)
                    AddDOMElement(regNode, "Code", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                End If
            End With
            ' Closing indentation before the record's end tag, matching the opening one.
            regNode.AppendChild(domOB.CreateTextNode(vbCrLf & If(mTabPosition = 1, "", vbTab) & vbTab))
            ExportRegister = True
        Else
            domHeader.AppendChild(domOB.CreateTextNode(vbCrLf & If(mTabPosition = 1, "", vbTab) & vbTab))
            regNode = domOB.CreateElement(mRegisterName)
            domHeader.AppendChild(regNode)
            With SAFRegister
                ' Codes over 20 characters stop the export; the record element is already
                ' appended, but the document is never saved. Account codes have a stricter limit
                ' of 10.
                If Len(Trim(.Field("code"))) > 20 Then
                    mErrText = Trim(.Field("code")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCode)
                    GoTo errHandler
                End If
                If mSAFType = "BRAccount" Then
                    If Len(Trim(.Field("code"))) > 10 Then
                        mErrText = Trim(.Field("code")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenAccountCode)
                        GoTo errHandler
                    End If
                    AddDOMElement(regNode, "AccountNum", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "AccountName", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                ElseIf mSAFType = "EREmployee" Then
                    AddDOMElement(regNode, "Num", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "FirstName", Left(Trim(.Field("FirstName")), 70), mTabPosition + 1)
                    AddDOMElement(regNode, "LastName", Left(Trim(.Field("SurName")), 70), mTabPosition + 1)
                ElseIf mSAFType = "GRCompany" Then
                    ' Companies need a registration number of 1 to 15 characters.
                    If Trim(.Field("RegNo")) = "" Then
                        mErrText = Trim(.Field("code")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrRegNo)
                        GoTo errHandler
                    ElseIf Len(Trim(.Field("RegNo"))) > 15 Then
                        mErrText = Trim(.Field("Code")) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyRefNo)
                        GoTo errHandler
                    End If
                    AddDOMElement(regNode, "CoRegNum", Trim(.Field("RegNo")), mTabPosition + 1)
                    ' AccountNum gets the untrimmed code while ClientCode gets the trimmed one.
                    AddDOMElement(regNode, "AccountNum", CStr(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "ClientCode", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "Name", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                    ' Same bank-account query as the Envoice branch, written as Pangakontod with
                    ' name and number only.
                    rsDetail = mSAFConnect.Parent.InitObject("SELECT A.BankAccNo, A.IBAN, B.CorrespAccount, B.Name" & vbCrLf &
                                                                "FROM GRBankAccount A INNER JOIN GRBank B ON B.ID=A.IDGRBank" & vbCrLf &
                                                                "WHERE A.IDGRCompany=" & CStr(.Field("ID")) & " AND A.ShowInReport=1", "", "", "", SAFRecordSetType.SAFCursorKeyset)
                    If Not rsDetail.EOF Then
                        StartDOMElement(AccountsNode, regNode, "Pangakontod", mTabPosition + 1)
                        Do While Not rsDetail.EOF
                            StartDOMElement(Account, AccountsNode, "Pangakonto", mTabPosition + 2)
                            AddDOMElement(Account, "Name", Left(Trim(rsDetail.Field("Name")), 60), mTabPosition + 3)
                            AddDOMElement(Account, "AccountNum", Left(Trim(rsDetail.Field("BankAccNo")), 35), mTabPosition + 3)
                            EndDOMElement(Account, mTabPosition + 2)
                            rsDetail.NextRec()
                        Loop
                        EndDOMElement(AccountsNode, mTabPosition + 1)
                    End If
                    rsDetail = Nothing
                    ' Only the first contact is used; the ordering puts the default contact first,
                    ' then those shown in reports. Phone, fax and e-mail are left out when blank,
                    ' and Account is reused as the container.
                    rsDetail = mSAFConnect.Parent.InitObject("SELECT Phone, Fax, (FirstName+' '+SurName) AS ContactName, E_mail" & vbCrLf &
                                                                "FROM GRCompContPerson" & vbCrLf &
                                                                "WHERE IDGRCompany=" & CStr(.Field("ID")) & vbCrLf &
                                                                "ORDER BY IsDefault DESC, ShowInReport DESC", "", "", "", SAFRecordSetType.SAFCursorKeyset)
                    If Not rsDetail.EOF Then
                        StartDOMElement(Account, regNode, "Kontaktid", mTabPosition + 1)
                        AddDOMElement(Account, "Kontaktisik", Trim(rsDetail.Field("ContactName")), mTabPosition + 2)
                        If Trim(rsDetail.Field("Phone")) <> "" Then
                            AddDOMElement(Account, "Telefon", Trim(rsDetail.Field("Phone")), mTabPosition + 2)
                        End If
                        If Trim(rsDetail.Field("Fax")) <> "" Then
                            AddDOMElement(Account, "Faks", Trim(rsDetail.Field("Fax")), mTabPosition + 2)
                        End If
                        If Trim(rsDetail.Field("E_mail")) <> "" Then
                            AddDOMElement(Account, "Email", Trim(rsDetail.Field("E_mail")), mTabPosition + 2)
                        End If
                        EndDOMElement(Account, mTabPosition + 1)
                    End If
                    rsDetail = Nothing
                Else
                    AddDOMElement(regNode, "Num", Trim(.Field("code")), mTabPosition + 1)
                    AddDOMElement(regNode, "Description", Left(Trim(.Field("Name")), 70), mTabPosition + 1)
                End If
            End With
            regNode.AppendChild(domOB.CreateTextNode(vbCrLf & If(mTabPosition = 1, "", vbTab) & vbTab))
            ExportRegister = True
        End If
' Reached on success too; only releases local references, the result is already set.
errHandler:
        Account = Nothing
        regNode = Nothing
    End Function

    ''' <summary>
    ''' SetAttributeNode replaces any existing attribute of the same name on ParentNode.
    ''' </summary>
    Private Sub AddDOMAttribute(ByRef ParentNode As XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        Dim DomAttribute As XmlAttribute
        DomAttribute = domOB.CreateAttribute(AttributeName)
        DomAttribute.Value = AttributeValue
        ParentNode.SetAttributeNode(DomAttribute)
        DomAttribute = Nothing
    End Sub

    ''' <summary>
    ''' Appends a line break and TabNum tabs, then the element with the formatted value as text; an
    ''' empty value gives an empty element. Numbers get a period decimal point and two decimals,
    ''' four for ItemAmount; dates become year-month-day; everything else goes through CStr.
    ''' </summary>
    Private Sub AddDOMElement(ByRef ParentNode As XmlElement, ByVal ElementName As String, ByVal ElementValue As Object, Optional ByVal TabNum As Integer = 0, Optional ByVal ForceNumericValue As Boolean = False)
        Dim NewElement As XmlElement
        If TypeName(ElementValue) = "Currency" Or TypeName(ElementValue) = "Double" Or TypeName(ElementValue) = "Decimal" Or ElementName = "FineRatePerDay" Then
            ' CInt rounds, so a value such as 0.4 counts as zero and is written empty unless
            ' ForceNumericValue asks for "0".
            If CInt(ElementValue) = 0 Then
                If ForceNumericValue Then
                    ElementValue = "0"
                Else
                    ElementValue = ""
                End If
            Else
                If ElementName = "ItemAmount" Then
                    ' Example: 1.5 formats as "1.5000", the CDbl and CStr round trip drops
                    ' trailing zeros to "1.5", then the separator Vb6Format yields is replaced by
                    ' a period.
                    ElementValue = Replace(CStr(CDbl(Vb6Format(ElementValue, "0.0000"))), Vb6Format(0, "."), ".", , , CompareMethod.Text)
                Else
                    ElementValue = Replace(Vb6Format(ElementValue, "0.00"), Vb6Format(0, "."), ".", , , CompareMethod.Text)
                End If
            End If
        ElseIf TypeName(ElementValue) = "Date" Then
            ' Month and day are left-padded to two digits, e.g. month 3 becomes "03".
            ElementValue = CStr(Year(ElementValue)) & "-" & New String("0"c, 2 - Len(CStr(Month(ElementValue)))) & CStr(Month(ElementValue)) & "-" & New String("0"c, 2 - Len(CStr(Day(ElementValue)))) & CStr(Day(ElementValue))
        Else
            ElementValue = CStr(ElementValue)
        End If
        ' An empty E-mailAddress is skipped entirely rather than written as an empty element.
        If ElementName = "E-mailAddress" And CStr(ElementValue) = "" Then
        Else
            ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
            NewElement = domOB.CreateElement(ElementName)
            If Len(ElementValue) > 0 Then NewElement.InnerText = CStr(ElementValue)
            ParentNode.AppendChild(NewElement)
            NewElement = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Writes the indentation and opens a container, handing it back through ChildNode for the
    ''' caller to fill; pair it with EndDOMElement.
    ''' </summary>
    Private Sub StartDOMElement(ByRef ChildNode As XmlElement, ByRef ParentNode As XmlElement, ByVal ElementName As String, Optional ByVal TabNum As Integer = 0)
        ParentNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ChildNode = domOB.CreateElement(ElementName)
        ParentNode.AppendChild(ChildNode)
    End Sub

    ''' <summary>
    ''' Adds indentation before the container's closing tag, skipped at depth 0, and clears the
    ''' caller's reference through ByRef.
    ''' </summary>
    Private Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Integer = 0)
        If TabNum <> 0 Then
            ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        End If
        ChildNode = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when reading the field raises no error; otherwise errHandler is reached with
    ''' the result still at its default False.
    ''' </summary>
    Private Function FieldExists(ByRef SAFObj As ISAFObject, ByVal FieldName As String) As Boolean
        Dim sStr As Object
        On Error GoTo ErrHandler
        sStr = SAFObj.Field(FieldName)
        FieldExists = True
ErrHandler:
    End Function

    ''' <summary>
    ''' Performs no import and returns Nothing; ImportFileMask is likewise empty.
    ''' </summary>
    Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportData

        ImportData = Nothing
    End Function

    Public ReadOnly Property ImportFileMask As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = ""
        End Get
    End Property

    Public Property IsNETPlugin() As Boolean Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Public Property Mode() As String Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Mode

End Class
