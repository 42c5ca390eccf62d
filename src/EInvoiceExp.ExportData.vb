' Exports the selected sales invoices or consignment documents to e-invoice XML files and
' publishes the file names, exported IDs, failed IDs and file identifiers back through
' mProperties. When the FileDocCount user option is set and the selection is large enough, the
' export is split into several numbered files. When the ExportEInvoiceXML stored-procedure option
' is on, each batch's XML comes ready-made from that procedure and may get PDF attachments;
' otherwise the method loads owner, bank and custom-field settings into class fields, builds each
' file with ExportInvoice and validates it against an XSD. Both paths walk mSAFObj forward, count
' consumed rows in intRowsDone and number files with i_crt. Apart from an empty selection or a
' cancelled progress notification, control ends at the ERROR_EXPORT or EXIT_EXPORT label, where
' the outcome is reported. Option Compare Text makes the string comparisons and Like tests here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Xml.Schema
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper


Partial Public Class EInvoiceExp
	Implements ISAFImportExportNET
	
	''' <summary>
	''' Selection may be an array of IDs, a single numeric ID, a ready filter string or Nothing.
	''' FileName is the target path, which may get a batch suffix or be renamed. The result is
	''' always Nothing, because the only assignment to it is the one below; callers read outcomes
	''' from mProperties.
	''' </summary>
	Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
		
		Dim i_crt As Integer
		Dim bSilent As Boolean
		Dim pBankAccountID As Integer
		Dim vSellerID As Integer
		Dim arrFailedIDs() As String
		Dim arrExportedIDs() As String
		Dim elNodeFooter As XmlElement
		Dim elNodeHeader As XmlElement
		Dim elCollection As XmlNodeList
		Dim elNode As XmlElement
		Dim i As Integer
		Dim k, j, l As Integer
		Dim nsmgr As XmlNamespaceManager
		Dim nodeProcInstruct As XmlNode
		Dim objProxy As SAFSBEproxy
		Dim sBankAccNo As String
		Dim intRowsDone As Integer, z As Integer
		Dim sSPError As String
		Dim strRelErr As String = ""
		Dim sFailedIDs As String
		Dim ExportError As String
		Dim sProcInput As String
		Dim sCurObj As String
		Dim BatchSize As Integer
		Dim sErrorIDs() As String
		Dim sFileId As String
		Dim ArraySDIDs() As String
		Dim FileIDTexts() As String
		Dim NewFileNm As String
		Dim ArraySDFiles() As String
		Dim TempStr As String = ""
		Dim sFileIDs As String
		Dim sDepIDType As String
		Dim objB As ISAFObject
		Dim objC As ISAFObject
		Dim sKeyFields As String
		Dim xCom As ISAFParams
		Dim FileRecCount As Integer
		Dim sBatchIDs As String
		Dim sProcOptions As String
		Dim strSQL As String = ""
		Dim Name As String
		Dim sFileContent As String
		Dim XMLValidationSetting As System.Xml.XmlReaderSettings
		Dim ctr As Integer

		ISAFImportExportNET_ExportData = Nothing
		
		' Preset to the generic export error so that an early jump to ERROR_EXPORT still reports
		' something when no runtime error was raised; an unknown document type and a cancelled
		' bank prompt rely on this.
		mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)
		
		' Reset to one slot at the start of every export, before any invoice is processed.
		ReDim mDueAmount_PartnerID(0)
		
		If Not IsNothing(Selection) Then
			If IsArray(Selection) Then
				' The IDs are joined with a leading comma, which Mid(TempStr, 2) strips below;
				' {12, 15} gives ',12,15' and then 'ID IN (12,15)'.
				For i = LBound(CType(Selection, Array), 1) To UBound(CType(Selection, Array), 1)
					TempStr = TempStr & "," & CStr(CType(Selection, Array).GetValue(i))
				Next 
				' After the loop i is UBound + 1, so for a zero-based array this holds only when
				' exactly one ID was selected; a single record then asks for RefreshCurrent, like
				' the numeric case.
				If i = 1 Then
					SAFServFunctions.ParamsValue(mProperties, New String(){"Refresh"}) = "RefreshCurrent"
				End If
				sKeyFields = "ID IN (" & Mid(TempStr, 2) & ")"
			ElseIf IsNumeric(Selection) Then 
				sKeyFields = "ID=" & CStr(Selection)
				SAFServFunctions.ParamsValue(mProperties, New String(){"Refresh"}) = "RefreshCurrent"
			Else
				' Any other value is taken as a ready-made filter expression; with no selection
				' the object's own current filter is reused.
				sKeyFields = CStr(Selection)
			End If
		Else
			sKeyFields = SAFObject.Filter
		End If
		
		' Only these two document types are exported. mRefType later picks SDInvoiceRow or
		' DDStoreDRow for item-reserve fields and triggers the consignment lookup of reference
		' IDs.
		If SAFObject.SAFType = "SDInvoice" Then
			mRefType = "SDInvoice"
		ElseIf SAFObject.SAFType = "SDConsignmD" Then 
			mRefType = "SDConsignmD"
		Else
			GoTo ERROR_EXPORT
		End If
		
		' mSAFObj is a fresh recordset over the selected keys. Both batch loops read it with
		' NextRec and stop when intRowsDone equals its Count.
		mSAFObj = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", sKeyFields, "", SAFRecordSetType.SAFDynaRecordSet)
		
		mSAFConnect = SAFObject.SAFConnect
		' An empty selection exits with no message and without touching mProperties.
		If (mSAFObj.EOF And mSAFObj.BOF) Then
			Exit Function
		End If
		
		mServer = SAFObject.SAFConnect.Parent
		
		If Not mCallback Is Nothing Then
			' The bar gets Count + 1 steps; the XML-building loop advances it once per record.
			mCallback.Notify(123, enuSAFNotifies.doProgress, "", 1)
			mCallback.Notify(123, enuSAFNotifies.doStartProgress, "", mSAFObj.Count + 1)
		End If
		
		If CBool(SAFServFunctions.ParamsValue(mProperties, New String() {"EAK"})) Then
			mEAKImportStatus = UCase(CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "EAKImportStatus", "Sent", False)))
		End If
		sFileContent = ""
		sSPError = ""
		sProcOptions = ""
		sProcInput = ""
		intRowsDone = 0
		sBatchIDs = ""
		ExportError = ""
		ReDim ArraySDFiles(-1)
		ReDim ArraySDIDs(-1)
		ReDim sErrorIDs(-1)
		ReDim FileIDTexts(-1)
		' The proxy is optional. Without it vSellerID stays 0 and the owner company is used later.
		On Error Resume Next
		objProxy = SAFServFunctions.ParamsValue(mProperties, New String() {"SBEProxy"})
		If CInt(objProxy.Values("SellerID")) > 0 Then
			vSellerID = CInt(objProxy.Values("SellerID"))
		End If
		objProxy = Nothing
		' From here on any runtime error jumps to ERROR_EXPORT, where Err.Description is shown
		' beside mErrText.
		On Error GoTo ERROR_EXPORT
		FileRecCount = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "FileDocCount", 0, False))
		' Batching applies only when the selection is at least ten percent larger than
		' FileDocCount. With FileDocCount 100, 105 records give one file of 105, while 150 records
		' give batches of 100 and 50. A zero option always means one file. i_crt starts at 1 here
		' so that the XML-building path suffixes its files from _01.
		If (mSAFObj.Count < FileRecCount * 1.1) Or (FileRecCount = 0) Then
			BatchSize = mSAFObj.Count
		Else
			i_crt = 1
			BatchSize = FileRecCount
		End If
		' The option defaults to on, so the stored-procedure path is taken unless it is switched
		' off. That path ends with GoTo EXIT_EXPORT and never reaches the in-process builder
		' below.
		If CBool(mSAFConnect.GetOption(0, "StoredProcs", "ExportEInvoiceXML", 1, False)) Then
			' An explicit BankAccountID property wins. Otherwise the user is asked only when the
			' option is set and a callback exists; if neither applies, no bank account is passed
			' to the procedure.
			If CInt(SAFServFunctions.ParamsValue(mProperties, New String() {"BankAccountID"})) > 0 Then
				sProcOptions = sProcOptions & "; BankAccountID:" & CInt(SAFServFunctions.ParamsValue(mProperties, New String() {"BankAccountID"}))
			ElseIf CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "AskBankAccountOnExport", 0, False)) And Not mCallback Is Nothing Then
				' The list shows the accounts of the company in the Owner option, default first.
				' The dialog returns the chosen name, which is mapped back to the first account
				' with that name, so duplicate names resolve to the first ID and no match leaves
				' pBankAccountID at 0.
				Dim objBankList As ISAFObject = mSAFConnect.Parent.InitObject("select ID, Name, ReferenceNo, IsDefault, PayerName" & vbCrLf & "from GRBankAccount" & vbCrLf & "where IDGRCompany=" & CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) & " and (ShowInReport<>0 or IsDefault<>0 or PayerName<>N'')" & vbCrLf & "order by IsDefault desc", "", "", "", SAFRecordSetType.SAFDynaRecordSet)
				Dim i1 As Integer = 0
				Dim arrAccountNames(objBankList.Count - 1) As Object
				Dim sChosenAccount As String
				Dim arrAccountIDs(objBankList.Count - 1) As Object
				Do While Not objBankList.EOF
					arrAccountNames(i1) = objBankList.Field("Name")
					arrAccountIDs(i1) = objBankList.Field("ID")
					i1 = i1 + 1
					objBankList.NextRec()
				Loop
				xCom = mSAFConnect.Parent.newISAFParams
				SAFServFunctions.ParamsValue(xCom, New String() {"GRBankAccount"}) = arrAccountNames
				If mCallback.InputBox(1001, xCom, SAFMsgBoxStyle.OKCancel, "") Then
					sChosenAccount = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"GRBankAccount"}))
					For i = 0 To UBound(arrAccountNames, 1)
						If CStr(arrAccountNames(i)) = sChosenAccount Then
							pBankAccountID = CInt(arrAccountIDs(i))
							Exit For
						End If
					Next
				Else
					' Cancelling aborts the whole export with the generic error text set at the
					' start.
					GoTo ERROR_EXPORT
				End If
				objBankList = Nothing
				sProcOptions = sProcOptions & "; BankAccountID:" & pBankAccountID
			End If
			If CBool(SAFServFunctions.ParamsValue(mProperties, New String() {"EAK"})) Then
				sProcOptions = sProcOptions & "; EAK:1"
			End If
			If vSellerID <> 0 Then sProcOptions = sProcOptions & "; OwnerID:" & vSellerID
			' sProcOptions accumulates '; Key:Value' pairs, such as '; BankAccountID:5; EAK:1;
			' OwnerID:7'.
			If CStr(SAFServFunctions.ParamsValue(mProperties, New String() {"InvoiceIDPrefix"})) <> "" Then sProcOptions = sProcOptions & "; InvoiceIDPrefix:" & CStr(SAFServFunctions.ParamsValue(mProperties, New String() {"InvoiceIDPrefix"}))
			' This path numbers files from zero and decides on suffixes by FileRecCount instead.
			' With FileDocCount set, even a single batch is therefore written as _01.
			i_crt = 0
			' Each pass takes up to BatchSize rows. The loop ends when the rows consumed equal the
			' selection count.
			While intRowsDone <> mSAFObj.Count
				z = 0
				sBatchIDs = ""
				While Not (mSAFObj.EOF Or z = BatchSize)
					sBatchIDs = sBatchIDs & "," & CStr(mSAFObj.Field("ID"))
					z = z + 1
					mSAFObj.NextRec()
				End While
				' For IDs 3, 8 and 9 with the options above, the input becomes 'IDs:3,8,9;
				' BankAccountID:5; EAK:1; OwnerID:7'.
				sProcInput = "IDs:" & Mid(sBatchIDs, 2) & sProcOptions
				xCom = mSAFConnect.Parent.newISAFParams
				SAFServFunctions.ParamsValue(xCom, New String() {"Name"}) = "ExportEInvoiceXML"
				' Parameter 2 carries that input string. Parameters 3 to 7 are read back after
				' execution as the file content, error text, file identifier, exported IDs and
				' failed IDs, in that order.
				SAFServFunctions.AddSPParams(xCom, 1, 3, 1, 0, 0)
				SAFServFunctions.AddSPParams(xCom, 2, 203, 1, sProcInput, 0)
				SAFServFunctions.AddSPParams(xCom, 3, 203, 2, Nothing, 0)
				SAFServFunctions.AddSPParams(xCom, 4, 203, 2, Nothing, 0)
				SAFServFunctions.AddSPParams(xCom, 5, 200, 2, Nothing, 20)
				SAFServFunctions.AddSPParams(xCom, 6, 203, 2, Nothing, 0)
				SAFServFunctions.AddSPParams(xCom, 7, 203, 2, Nothing, 0)
				mSAFConnect.Execute("ExecuteSP", xCom)
				sFileContent = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"SPParams", "3", "Value"}))
				sSPError = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"SPParams", "4", "Value"}))
				sFileId = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"SPParams", "5", "Value"}))
				sFileIDs = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"SPParams", "6", "Value"}))
				sFailedIDs = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"SPParams", "7", "Value"}))
				xCom = Nothing
				' When files are split, a procedure error is logged to SAFLog under the batch's first
				' ID and the next batch continues. Otherwise the export aborts. After the loop
				' mErrText keeps only a failed PDF's error, so these errors reach the caller only
				' through SAFLog and the returned arrays.
				If (sSPError <> "") Then
					mErrText = sSPError
					If (FileRecCount > 0) Then
						' Single quotes in the message are doubled so that it stays a valid SQL
						' literal. The log row uses the first ID of the batch as RecID.
						mSAFConnect.ExecuteSQL("insert into SAFLog (TS, Action, Description, SAFType, RecID, IDSAFUser)" & vbCrLf & "values (getdate(), 2, 'E-invoice export error! " & Replace(mErrText, "'", "''") & "', N'SDInvoice', " & Split(Mid(sBatchIDs, 2), ",")(0) & ", " & CStr(mSAFConnect.UserID) & ")", SQLExecuteEnum.SQLExecuteDefault)
					Else
						GoTo ERROR_EXPORT
					End If
				End If
				If (FileRecCount > 0) Then
					' For example, out.xml becomes out_01.xml for the first batch and out_02.xml
					' for the second.
					NewFileNm = Replace(FileName, ".xml", "_" & VB6Helper.VB6Helper.Vb6Format(i_crt + 1, "00") & ".xml")
				Else
					NewFileNm = FileName
				End If
				' The four arrays grow in step, so index n describes file n: its path, exported
				' IDs, failed IDs and file identifier.
				ReDim Preserve ArraySDFiles(i_crt)
				ArraySDFiles(i_crt) = NewFileNm
				ReDim Preserve ArraySDIDs(i_crt)
				ArraySDIDs(i_crt) = sFileIDs
				ReDim Preserve sErrorIDs(i_crt)
				sErrorIDs(i_crt) = sFailedIDs
				ReDim Preserve FileIDTexts(i_crt)
				FileIDTexts(i_crt) = sFileId

				' In split mode the file is written even when the procedure reported an error. An
				' existing file with the same name is overwritten.
				IO.File.WriteAllText(NewFileNm, sFileContent)

				' PDFs are embedded only outside EAK mode, when the AddPdf user option is on and
				' the version is not 1.11. The written file is reloaded, edited and saved back in
				' place.
				If Not CBool(SAFServFunctions.ParamsValue(mProperties, New String() {"EAK"})) And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "AddPdf", False, False)) AndAlso mVersionNumber <> "1.11" Then
					domOB = New XmlDocument
					domOB.PreserveWhitespace = True
					domOB.Load(NewFileNm)
					mFileName = NewFileNm

					elCollection = domOB.GetElementsByTagName("Invoice")

					For Each elNode In elCollection
						' Each Invoice element's invoiceId attribute is taken as the document ID.
						' For consignments the linked IDRef from L_SDConsignmD is passed as RefID;
						' otherwise RefID stays 0.
						Dim DocID As Integer = elNode.Attributes.GetNamedItem("invoiceId").InnerText, RefID As Integer = 0
						If mRefType = "SDConsignmD" Then
							strSQL = "select IDRef from L_SDConsignmD with (nolock) where IDSDInvoice=" & CStr(DocID)
							objB = mServer.InitObject(strSQL, "", "", "", SAFRecordSetType.SAFDynaRecordSet)
							If CInt(objB.Field("IDRef")) <> 0 Then RefID = CInt(objB.Field("IDRef"))
							objB.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
							objB = Nothing
						End If
						mErrText = AddAttachmentFile(elNode, DocID, RefID, True)
						' ExportError keeps the latest non-empty attachment error, so one failed
						' PDF doesn't stop the others.
						If mErrText <> "" Then ExportError = mErrText
					Next

					domOB.Save(NewFileNm)
					domOB = Nothing
				End If

				' intRowsDone grows by the rows this batch actually consumed, which ends the outer
				' loop once every selected record has been sent.
				intRowsDone = intRowsDone + z
				i_crt = i_crt + 1
			End While
			SAFServFunctions.ParamsValue(mProperties, New String() {"FileNames"}) = ArraySDFiles
			SAFServFunctions.ParamsValue(mProperties, New String() {"FileIDs"}) = ArraySDIDs
			SAFServFunctions.ParamsValue(mProperties, New String() {"ErrorIDs"}) = sErrorIDs
			SAFServFunctions.ParamsValue(mProperties, New String() {"FileIDText"}) = FileIDTexts
			mErrText = ExportError
			' Jumping straight to EXIT_EXPORT leaves strRelErr empty and skips the cleanup under
			' ERROR_EXPORT.
			GoTo EXIT_EXPORT
		End If

		' The in-process builder starts here. These options are read once per export, before any
		' invoice is built.
		mUseArticleClassification = CBool(mSAFConnect.GetUserOption(0, "E_Invoice", "UseArticleClassification", 0, False))
		gContractID = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "ContractID", "", False))
		gIBANToAccountNumber = CBool(mSAFConnect.GetUserOption(0, "E_Invoice", "IBANToAccountNumber", 0, False))
		gAddDebtsToDirectDebts = CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "AddDebtsToDirectDebits", True, False))
		mContractNoRegister = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "ContractNumber", "", False))
		mFactoringContractNo = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "FactoringContractNo", "", False))
		mFactoringPartnerID = CInt(mSAFConnect.GetUserOption(0, "E_Invoice", "FactPartner", 0, False))
		mVersionNumber = CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "VersionNumber", "1.2", False))
		tProductIDField = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "SellerProductId", "", False))
		' 'NO' exports an empty SQL literal and a blank value uses A.Code. Any other value must be
		' a GRArticle field, so 'EAN' becomes 'A.EAN'; an unknown field falls back to A.Code.
		If tProductIDField = "NO" Then
			tProductIDField = "''"
		ElseIf tProductIDField = "" Then 
			tProductIDField = "A.Code"
		Else
			objB = mServer.NewObject("GRArticle")
			If (objB.Fields().Exists(tProductIDField)) Then
				tProductIDField = "A." & tProductIDField
			Else
				tProductIDField = "A.Code"
			End If
			objB.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objB = Nothing
		End If
		objB = mServer.NewObject("GRCompany")
		' The flag is only ever set to True here, so it keeps any earlier value when the field is
		' missing.
		If (objB.Fields().Exists("U_ChannelAddress")) Then
			bU_ChannelAddress_Exists = True
		End If
		
		sDepIDType = ""
		
		Dim objItemReserve As ISAFObject
		
		' Only global ItemReserve.* options (IDSAFUser is null) with a non-empty value are read,
		' and the prefix is stripped, so 'ItemReserve.Color' yields the Name 'Color'.
		strSQL = "select replace(Name,N'ItemReserve.',N'') as Name, OptValue" & vbCrLf & "from SAFUserOption with (nolock)" & vbCrLf & "where Category=N'E_Invoice' and Name like N'ItemReserve.%' and cast(isnull(OptValue,N'') as nvarchar(127))<>N'' and IDSAFUser is null"
		
		objItemReserve = mSAFConnect.Parent.InitObject(strSQL, "", "", "", SAFRecordSetType.SAFDynaRecordSet)
		
		ctr = 0
		Do While Not objItemReserve.EOF
			j = 0
			sDepIDType = ""
			TempStr = Trim(CStr(objItemReserve.Field("OptValue")))
			' get table type from Native Db table name
			j = InStrRev(TempStr, ".", , vbTextCompare)
			If j > 0 Then
				sCurObj = Right(TempStr, Len(TempStr) - j)
				If Left(TempStr, 10) = "GDocument." AndAlso j < 11 Then
					sDepIDType = "GDocument"
				ElseIf Left(TempStr, 10) = "GDocument." Then 
					sDepIDType = Right(Left(TempStr, j - 1), j - 11)
				Else
					sDepIDType = Left(TempStr, j - 1)
				End If
				' Worker, Partner or Owner, and their bank-account forms map to fixed object
				' names; any other type name is used as the object name directly.
				If sDepIDType = "Worker" Then
					Name = "EREmployee"
				ElseIf sDepIDType = "Partner" Or sDepIDType = "Owner" Then 
					Name = "GRCompany"
				ElseIf sDepIDType = "PartnerBAcc" Or sDepIDType = "OwnerBAcc" Then 
					Name = "GRBankAccount"
				Else
					Name = sDepIDType
				End If
			Else
				' A bare field name refers to the document row object that matches mRefType.
				sCurObj = TempStr
				If mRefType = "SDInvoice" Then
					Name = "SDInvoiceRow"
				Else
					Name = "DDStoreDRow"
				End If
			End If
			' A leading 'L_' is dropped only to create the object used for the field check; column
			' 2 still stores the name with the prefix.
			If Left(Name, 2) = "L_" Then
				objC = mServer.NewObject(Right(Name, Len(Name) - 2))
			Else
				objC = mServer.NewObject(Name)
			End If
			' Entries that name a field the object lacks are skipped silently, and ctr counts only
			' the kept ones. ReDim Preserve can grow only the last dimension, so entries run along
			' the second index.
			If (objC.Fields().Exists(sCurObj)) Then
				ReDim Preserve mItemReserveFields(4, ctr)
				mItemReserveFields(0, ctr) = Trim(CStr(objItemReserve.Field("Name")))
				mItemReserveFields(1, ctr) = sCurObj
				mItemReserveFields(2, ctr) = Name
				' Column 3 is the ID column the value joins on: 'GDocument.Partner.Code' gives
				' 'D.IDPartner', 'GDocument.Code' gives 'D.ID', 'Partner.Code' gives 'R.IDPartner'
				' and a bare 'Qty' gives 'R.ID'. Column 4 holds the field's type code.
				mItemReserveFields(3, ctr) = If(Left(TempStr, 10) = "GDocument.", "D.", "R.") & "ID" & If(sDepIDType = "GDocument", "", sDepIDType)
				mItemReserveFields(4, ctr) = CStr(objC.Fields().Item(sCurObj).FType)
				ctr = ctr + 1
			End If
			objC.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objC = Nothing
			objItemReserve.NextRec()
		Loop 
		objItemReserve.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
		objItemReserve = Nothing
		
		' add a custom field for department
		TempStr = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "Export_DepID", "", False))
		' 'Type.Field' becomes a correlated subquery on the document's ID<Type> column.
		' 'Partner.RegNo' gives ', (select X.RegNo from GRCompany X with (nolock) where
		' X.ID=D.IDPartner) as DepId', while a bare field reads D.<field> from the document
		' object.
		If TempStr <> "" Then
			' get table type from Native Db table name
			j = InStrRev(TempStr, ".", , vbTextCompare)
			If j > 0 Then
				sCurObj = Right(TempStr, Len(TempStr) - j)
				sDepIDType = Left(TempStr, j - 1)
				If sDepIDType = "Worker" Then
					Name = "EREmployee"
				ElseIf sDepIDType = "Partner" Or sDepIDType = "Owner" Then 
					Name = "GRCompany"
				ElseIf sDepIDType = "PartnerBAcc" Or sDepIDType = "OwnerBAcc" Then 
					Name = "GRBankAccount"
				Else
					Name = sDepIDType
				End If
			Else
				Name = mRefType
				sCurObj = TempStr
			End If
			objC = mServer.NewObject(Name)
			' If the field doesn't exist, mDepID_SELECT is not assigned and keeps its previous
			' value.
			If (objC.Fields().Exists(sCurObj)) Then
				If j > 0 Then
					mDepID_SELECT = ", (select X." & sCurObj & " from " & Name & " X with (nolock) where X.ID=D.ID" & sDepIDType & ") as DepId"
				Else
					mDepID_SELECT = ", D." & sCurObj & " as DepId"
				End If
			End If
			objC.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objC = Nothing
		Else
			mDepID_SELECT = ", N'' as DepId"
		End If
		
		' add a custom field for customer
		TempStr = CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "CustomerRef", "", False))
		' Follows the same rules as the department field, producing the CustomerRef column
		' instead.
		If TempStr <> "" Then
			' get table type from Native Db table name
			j = InStrRev(TempStr, ".", , vbTextCompare)
			If j > 0 Then
				sCurObj = Right(TempStr, Len(TempStr) - j)
				sDepIDType = Left(TempStr, j - 1)
				If sDepIDType = "Worker" Then
					Name = "EREmployee"
				ElseIf sDepIDType = "Partner" Or sDepIDType = "Owner" Then 
					Name = "GRCompany"
				ElseIf sDepIDType = "PartnerBAcc" Or sDepIDType = "OwnerBAcc" Then 
					Name = "GRBankAccount"
				Else
					Name = sDepIDType
				End If
			Else
				Name = mRefType
				sCurObj = TempStr
			End If
			objC = mServer.NewObject(Name)
			If (objC.Fields().Exists(sCurObj)) Then
				If j > 0 Then
					mCustomerRef_SELECT = ", (select X." & sCurObj & " from " & Name & " X with (nolock) where X.ID=D.ID" & sDepIDType & ") as CustomerRef"
				Else
					mCustomerRef_SELECT = ", D." & sCurObj & " as CustomerRef"
				End If
			End If
			objC.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objC = Nothing
		Else
			mCustomerRef_SELECT = ", N'' as CustomerRef"
		End If
		' Without a proxy seller, the owner company from the options is used. If that is also 0,
		' the whole builder below is skipped and the generic error text set at the start is
		' reported.
		If vSellerID = 0 Then vSellerID = CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False))
		If vSellerID <> 0 Then
			' The left join keeps the company row even when it has no contact persons. The
			' ordering puts the default contact first, then the shown-in-report one, and only the
			' first row is read.
			objB = mSAFConnect.Parent.InitObject("select C.Code, C.Name, C.RegNo, C.TaxOfficeCode, C.LocationAddr, C.LegalAddr, C.Phone, C.Fax" & vbCrLf & "   , (isnull(P.FirstName,N'')+N' '+isnull(P.SurName,N'')) as ContactName, P.IdentityCode, P.E_mail, C.LocationCity, C.LegalCity" & vbCrLf & "from GRCompany C left join GRCompContPerson P on C.ID=P.IDGRCompany" & vbCrLf & "where C.ID=" & CStr(vSellerID) & vbCrLf & "order by cast(isnull(P.IsDefault,0) as int) desc, cast(isnull(P.ShowInReport,0) as int) desc", "", "", "", SAFRecordSetType.SAFDynaRecordSet)
			If objB.EOF Then
				mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrOwnerData)
				
				GoTo ERROR_EXPORT
			Else
				mOwnerCode = Trim(CStr(objB.Field("code")))
				mOwnerName = Trim(CStr(objB.Field("Name")))
				mOwnerRegNo = Trim(CStr(objB.Field("RegNo")))
				mOwnerTaxOfficeCode = Trim(CStr(objB.Field("TaxOfficeCode")))
				mOContactName = Trim(CStr(objB.Field("ContactName")))
				mOContactIDCode = CStr(objB.Field("IdentityCode"))
				mOContactE_mail = Trim(CStr(objB.Field("E_mail")))
				mOPhone = CStr(objB.Field("Phone"))
				mOFax = CStr(objB.Field("Fax"))
				mOLocationAddr = CStr(objB.Field("LocationAddr"))
				mOLegalAddr = CStr(objB.Field("LegalAddr"))
				mOLocationCity = CStr(objB.Field("LocationCity"))
				mOLegalCity = CStr(objB.Field("LegalCity"))
			End If
			objB.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objB = Nothing
			
			' The first limit exceeded aborts the export with that value in the message. The
			' limits are 20 for the code, 70 for names, 15 for registry, VAT and contact IDs, and
			' 100 for phone, fax and addresses.
			If Len(mOwnerCode) > 20 Then
				mErrText = Trim(mOwnerCode) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyCode)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOwnerName) > 70 Then 
				mErrText = Trim(mOwnerName) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyName)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOwnerRegNo) > 15 Then 
				mErrText = Trim(mOwnerRegNo) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyRefNo)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOwnerTaxOfficeCode) > 15 Then 
				mErrText = Trim(mOwnerTaxOfficeCode) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenCompanyVAT)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOContactName) > 70 Then 
				mErrText = Trim(mOContactName) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenContactName)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOContactIDCode) > 15 Then 
				mErrText = Trim(mOContactIDCode) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenContactID)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOPhone) > 100 Then 
				mErrText = Trim(mOPhone) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenPhone)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOFax) > 100 Then 
				mErrText = Trim(mOFax) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrLenFax)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOLocationAddr) > 100 Then 
				mErrText = Trim(mOLocationAddr) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
				
				GoTo ERROR_EXPORT
			ElseIf Len(mOLegalAddr) > 100 Then 
				mErrText = Trim(mOLegalAddr) & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrAddr)
				
				GoTo ERROR_EXPORT
			End If
			
			' Bank rows come from the explicit ID, from the user's choice in the same prompt as
			' the procedure path, or from all of the seller's default or shown-in-report accounts,
			' default first.
			If CInt(SAFServFunctions.ParamsValue(mProperties, New String() {"BankAccountID"})) > 0 Then
				objB = mSAFConnect.Parent.InitObject("SELECT A.BankAccNo, A.IBAN, B.CorrespAccount, B.Name, A.IsDefault, A.ContractID, A.PayerName" & vbCrLf & "FROM GRBankAccount A INNER JOIN GRBank B ON B.ID=A.IDGRBank" & vbCrLf & "WHERE A.ID=" & CStr(CInt(SAFServFunctions.ParamsValue(mProperties, New String() {"BankAccountID"}))), "", "", "", SAFRecordSetType.SAFDynaRecordSet)
			ElseIf CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "AskBankAccountOnExport", 0, False)) And Not mCallback Is Nothing Then
				Dim objBankList As ISAFObject = mSAFConnect.Parent.InitObject("select ID, Name, ReferenceNo, IsDefault, PayerName" & vbCrLf & "from GRBankAccount" & vbCrLf & "where IDGRCompany=" & CInt(mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) & " and (ShowInReport<>0 or IsDefault<>0 or PayerName<>N'')" & vbCrLf & "order by IsDefault desc", "", "", "", SAFRecordSetType.SAFDynaRecordSet)
				Dim i1 As Integer = 0
				Dim arrAccountNames(objBankList.Count - 1) As Object, arrAccountIDs(objBankList.Count - 1) As Object
				Dim sChosenAccount As String
				Do While Not objBankList.EOF
					arrAccountNames(i1) = objBankList.Field("Name")
					arrAccountIDs(i1) = objBankList.Field("ID")
					i1 = i1 + 1
					objBankList.NextRec()
				Loop
				xCom = mSAFConnect.Parent.newISAFParams
				SAFServFunctions.ParamsValue(xCom, New String() {"GRBankAccount"}) = arrAccountNames
				If mCallback.InputBox(1001, xCom, SAFMsgBoxStyle.OKCancel, "") Then
					sChosenAccount = CStr(SAFServFunctions.ParamsValue(xCom, New String() {"GRBankAccount"}))
					For i = 0 To UBound(arrAccountNames, 1)
						If CStr(arrAccountNames(i)) = sChosenAccount Then
							pBankAccountID = CInt(arrAccountIDs(i))
							Exit For
						End If
					Next
				Else
					GoTo ERROR_EXPORT
				End If
				objBankList = Nothing
				objB = mSAFConnect.Parent.InitObject("select A.BankAccNo, A.IBAN, B.CorrespAccount, B.Name, A.IsDefault, A.ContractID, A.PayerName" & vbCrLf & "from GRBankAccount A with (nolock) inner join GRBank B with (nolock) on B.ID=A.IDGRBank" & vbCrLf & "where A.ID=" & CStr(pBankAccountID), "", "", "", SAFRecordSetType.SAFDynaRecordSet)
			Else
				objB = mSAFConnect.Parent.InitObject("SELECT A.BankAccNo, A.IBAN, B.CorrespAccount, B.Name, A.IsDefault, A.ContractID, A.PayerName" & vbCrLf & "FROM GRBankAccount A INNER JOIN GRBank B ON B.ID=A.IDGRBank" & vbCrLf & "WHERE A.IDGRCompany=" & CStr(vSellerID) & " AND (A.ShowInReport<>0 OR A.IsDefault<>0)" & vbCrLf & "ORDER BY A.IsDefault DESC", "", "", "", SAFRecordSetType.SAFDynaRecordSet)
			End If
			' Having no bank account at all aborts the export with the owner-data error.
			If objB.EOF Then
				mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrOwnerData)
				
				GoTo ERROR_EXPORT
			End If
			i = 0
			Do While Not objB.EOF
				sBankAccNo = Trim(CStr(objB.Field("BankAccNo")))
				If Len(sBankAccNo) > 35 Then
					mErrText = sBankAccNo & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrBAccFormat)
					
					GoTo ERROR_EXPORT
				End If
				' Each character must be a letter or a digit; 'EE38 2200' fails at the space.
				' Anything over 35 characters has already failed before this loop.
				For j = 1 To Len(sBankAccNo)
					If UCase(Mid(sBankAccNo, j, 1)) Like "[!A-Z|0-9]" Then
						mErrText = sBankAccNo & " - " & UIStrings.SStr(UIStrings.safStrings.str_ErrBAccFormat)
						
						GoTo ERROR_EXPORT
					End If
				Next j
				
				' Columns are account number, IBAN, correspondent account, bank name, contract ID
				' and payer name. Row 0 drives the header fields below.
				ReDim Preserve mOBankAccount(5, i)
				mOBankAccount(0, i) = Trim(CStr(objB.Field("BankAccNo")))
				mOBankAccount(1, i) = Trim(CStr(objB.Field("IBAN")))
				mOBankAccount(2, i) = Trim(CStr(objB.Field("CorrespAccount")))
				mOBankAccount(3, i) = Trim(CStr(objB.Field("Name")))
				mOBankAccount(4, i) = Trim(CStr(objB.Field("ContractID")))
				mOBankAccount(5, i) = Trim(CStr(objB.Field("PayerName")))
				i = i + 1
				objB.NextRec()
			Loop 
			objB.Attributes(ISAFObjectAttributeEnum.InsertVal) = True
			objB = Nothing
		
			' Reset to the generic text before building, so a jump to ERROR_EXPORT during the loop
			' still reports an error.
			mErrText = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)
			Do While intRowsDone <> mSAFObj.Count
				z = 0
				mInvoicesNumber = Nothing
				mInvoicesTotal = Nothing
				sFileIDs = ""
				sFailedIDs = ""
				k = 0
				l = 0
				' Both ID buffers start with six slots and grow by 1000 when full; k and l count
				' the slots in use.
				ReDim arrFailedIDs(5)
				ReDim arrExportedIDs(5)
				domOB = New XmlDocument
				domOB.PreserveWhitespace = True
				nodeProcInstruct = domOB.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'")
				domOB.AppendChild(nodeProcInstruct)
				nodeProcInstruct = Nothing
				domE_Invoice = domOB.CreateElement("E_Invoice")
				domOB.AppendChild(domE_Invoice)
				nsmgr = New XmlNamespaceManager(domOB.NameTable)
				nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
				AddDOMAttribute(domE_Invoice, "xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
				
				' The file identifier is a random seven-digit number followed by the current date
				' and time as an OLE date with eight decimals, with its decimal separator removed.
				sFileId = VB6Helper.VB6Helper.Vb6Format(Int((9999999 - 1 + 1) * Rnd() + 1), "0000000") & Replace(VB6Helper.VB6Helper.Vb6Format(Date.FromOADate(Today.ToOADate + TimeOfDay.ToOADate), "0.00000000"), VB6Helper.VB6Helper.Vb6Format(0, "."), "")
				domE_Invoice.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
				elNodeHeader = domOB.CreateElement("Header")
				domE_Invoice.AppendChild(elNodeHeader)
				AddDOMElement(elNodeHeader, "Date", Today, 2, False)
				AddDOMElement(elNodeHeader, "FileId", sFileId, 2, False)
				AddDOMElement(elNodeHeader, "AppId", "EARVE", 2, False)
				' Only a user setting of exactly 1.11 keeps 1.11; any other value, including none,
				' writes 1.2.
				If CStr(mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "VersionNumber", "", False)) = "1.11" Then
					mVersionNumber = "1.11"
				Else
					mVersionNumber = "1.2"
				End If
				AddDOMElement(elNodeHeader, "Version", mVersionNumber, 2, False)
				
				' When the first bank account's correspondent account is FOREEE2X, the header gets
				' fixed SenderId and ReceiverId values. ContractId then comes from that account,
				' or from the ContractID option when the account has none.
				If mOBankAccount(2, 0) = "FOREEE2X" Then
					AddDOMElement(elNodeHeader, "SenderId", "DANSKE", 2, False)
					AddDOMElement(elNodeHeader, "ReceiverId", "DANSKE", 2, False)
					If mOBankAccount(4, 0) = "" Then
						AddDOMElement(elNodeHeader, "ContractId", CStr(mSAFConnect.GetUserOption(0, "E_Invoice", "ContractID", "", False)), 2, False)
					Else
						AddDOMElement(elNodeHeader, "ContractId", mOBankAccount(4, 0), 2, False)
					End If
				End If
				
				' For that account or when g_ELMOEInvoice is set, and outside EAK mode, the first
				' file's name gets '.EARVE.<YYYYMMDD>.<FileId>' before '.xml'. Later batches, with
				' i_crt above 1, keep that renamed base and only add their suffix.
				If ((mOBankAccount(2, 0) = "FOREEE2X" Or g_ELMOEInvoice) And i_crt <= 1) And Not CBool(SAFServFunctions.ParamsValue(mProperties, New String() {"EAK"})) Then
					FileName = Left(FileName, Len(FileName) - 4) & "." & "EARVE" & "." & VB6Helper.VB6Helper.Vb6Format(Today, "YYYYMMDD") & "." & sFileId & ".xml"
				End If
				mFileName = FileName
				
				elNodeHeader.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
				
				elNodeHeader = Nothing
				
				' Here arrFailedIDs collects the IDs for which ExportInvoice returned False, and
				' arrExportedIDs the IDs that succeeded. They feed ErrorIDs and FileIDs
				' respectively.
				Do Until mSAFObj.EOF Or (z = BatchSize)
					If k > UBound(arrFailedIDs, 1) Then
						ReDim Preserve arrFailedIDs(UBound(arrFailedIDs, 1) + 1000)
					End If

					If l > UBound(arrExportedIDs, 1) Then
						ReDim Preserve arrExportedIDs(UBound(arrExportedIDs, 1) + 1000)
					End If

					' With FileDocCount set, a failed invoice is logged with whatever mErrText
					' holds at that moment and then skipped. Without it, the first failure aborts
					' the export.
					If Not ExportInvoice(mSAFObj) Then
						arrFailedIDs(k) = CStr(mSAFObj.Field("ID"))
						k = k + 1

						If FileRecCount > 0 Then
							ExportError = UIStrings.SStr(UIStrings.safStrings.str_ExpDataError)
							mSAFConnect.ExecuteSQL("insert into SAFLog (TS, Action, Description, SAFType, RecID, IDSAFUser)" & vbCrLf & "values (getdate(), 2, 'E-invoice export error! " & Replace(mErrText, "'", "''") & "', N'SDInvoice', " & CStr(mSAFObj.Field("ID")) & ", " & CStr(mSAFConnect.UserID) & ")", SQLExecuteEnum.SQLExecuteDefault)
						Else
							GoTo ERROR_EXPORT
						End If
					Else
						arrExportedIDs(l) = CStr(mSAFObj.Field("ID"))
						l = l + 1
					End If

					If Not mCallback Is Nothing Then
						' A False reply from the progress notification stops at once: the current
						' batch is not saved, nothing is published to mProperties and no message
						' is shown.
						If Not mCallback.Notify(123, enuSAFNotifies.doProgress, "", Nothing) Then
							Exit Function
						End If
					End If

					z = z + 1
					
					mSAFObj.NextRec()
				Loop 
				
				' An empty list keeps one empty element, so Join returns an empty string.
				If l > 0 Then
					ReDim Preserve arrExportedIDs(l - 1)
				Else
					ReDim Preserve arrExportedIDs(0)
				End If

				If k > 0 Then
					ReDim Preserve arrFailedIDs(k - 1)
				Else
					ReDim Preserve arrFailedIDs(0)
				End If

				sFileIDs = Join(arrExportedIDs, ",")

				sFailedIDs = Join(arrFailedIDs, ",")

				domE_Invoice.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
				elNodeFooter = domOB.CreateElement("Footer")
				domE_Invoice.AppendChild(elNodeFooter)
				' mInvoicesNumber and mInvoicesTotal were cleared at the start of this batch, so
				' the footer does not carry values from an earlier file.
				AddDOMElement(elNodeFooter, "TotalNumberInvoices", mInvoicesNumber, 2, False)
				AddDOMElement(elNodeFooter, "TotalAmount", mInvoicesTotal, 2, True)
				elNodeFooter.AppendChild(domOB.CreateTextNode(vbCrLf & vbTab))
				elNodeFooter = Nothing
				domE_Invoice.AppendChild(domOB.CreateTextNode(vbCrLf))
				' When batching, i_crt starts at 1, so files get _01 and _02 at indexes 0 and 1.
				' Without batching, the single file keeps its name at index 0.
				If i_crt > 0 Then
					NewFileNm = Replace(FileName, ".xml", "_" & VB6Helper.VB6Helper.Vb6Format(i_crt, "00") & ".xml")
					ReDim Preserve ArraySDFiles(i_crt - 1)
					ArraySDFiles(i_crt - 1) = NewFileNm
					ReDim Preserve ArraySDIDs(i_crt - 1)
					ArraySDIDs(i_crt - 1) = sFileIDs
					ReDim Preserve sErrorIDs(i_crt - 1)
					sErrorIDs(i_crt - 1) = sFailedIDs
					ReDim Preserve FileIDTexts(i_crt - 1)
					FileIDTexts(i_crt - 1) = sFileId
				Else
					NewFileNm = FileName
					ReDim Preserve ArraySDFiles(0)
					ArraySDFiles(0) = NewFileNm
					ReDim Preserve ArraySDIDs(0)
					ArraySDIDs(0) = sFileIDs
					ReDim Preserve sErrorIDs(0)
					sErrorIDs(0) = sFailedIDs
					ReDim Preserve FileIDTexts(0)
					FileIDTexts(0) = sFileId
				End If
				' VALIDATION ...
				domOB.Save(NewFileNm)
				
				' The saved file is re-read through a validating XmlReader, and reading it to the
				' end raises an event for each schema violation. The schema is always the 1.2 file
				' from the application folder.
				XMLValidationSetting = New System.Xml.XmlReaderSettings
				XMLValidationSetting.Schemas.Add("", My.Application.Info.DirectoryPath & "\e-invoice_ver1.2.xsd")
				XMLValidationSetting.ValidationType = ValidationType.Schema
				AddHandler XMLValidationSetting.ValidationEventHandler, AddressOf ValidationEventHandler
				Dim xmlReadSchema As XmlReader
				xmlReadSchema = XmlReader.Create(NewFileNm, XMLValidationSetting)
				xmlValidationErrors = ""
				While xmlReadSchema.Read()
				End While
				xmlReadSchema.Close()
				' Validation errors only set mErrText: the file stays written and later batches
				' still run.
				If xmlValidationErrors <> "" Then mErrText = UIStrings.SStr(UIStrings.safStrings.str_ErrXML) & "!" & vbCrLf & vbCrLf & xmlValidationErrors

				' The xsi:noNamespaceSchemaLocation attribute is added only after validation,
				' naming the schema for mVersionNumber, and the file is then saved again.
				domE_Invoice.SetAttribute("noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "e-invoice_ver" & mVersionNumber & ".xsd")

				domOB.Save(NewFileNm)
				intRowsDone = intRowsDone + z
				i_crt = i_crt + 1
				domE_Invoice = Nothing : domOB = Nothing
			Loop 
			
			SAFServFunctions.ParamsValue(mProperties, New String(){"FileNames"}) = ArraySDFiles
			SAFServFunctions.ParamsValue(mProperties, New String(){"FileIDs"}) = ArraySDIDs
			SAFServFunctions.ParamsValue(mProperties, New String(){"ErrorIDs"}) = sErrorIDs
			SAFServFunctions.ParamsValue(mProperties, New String(){"FileIDText"}) = FileIDTexts
			If ExportError <> "" Then
				mErrText = ExportError
			End If
		End If
		
ERROR_EXPORT: 
		
		' Reached by any GoTo, by a runtime error, or by falling out of the builder. A runtime
		' error with no message of its own gets the text 'Error: '.
		If Err.Number <> 0 Or mErrText <> "" Then
			If mErrText = "" Then
				mErrText = "Error: "
			End If
		End If

		' Err.Description is captured before the next On Error statement resets Err, so it can be
		' appended to the message below.
		strRelErr = Err.Description
		On Error Resume Next
		domE_Invoice = Nothing
		domOB = Nothing
		' Clearing the filter and releasing the recordset run under Resume Next, so a failure here
		' is ignored.
		mSAFObj.Filter = ""
		mSAFObj = Nothing
		
EXIT_EXPORT: 
		
		' On success, EAK exports stay silent; with a callback the log is closed and an OK box
		' appears; without one, the Error property is set to 'OK'.
		If mErrText = "" Then
			If CBool(SAFServFunctions.ParamsValue(mProperties, New String(){"EAK"})) Then
			Else
				If Not mCallback Is Nothing Then
					mCallback.Notify(124, enuSAFNotifies.doEndLog, "", Nothing)
					
					If Not bSilent Then
						mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.str_ExportOK), SAFMsgBoxStyle.OKOnly, "", "", 0)
					End If
				Else
					SAFServFunctions.ParamsValue(mProperties, New String(){"Error"}) = "OK"
				End If
			End If
			
		Else
			' For EAK or ZensadexExport, errors go to EAKError instead of a message box.
			If CBool(SAFServFunctions.ParamsValue(mProperties, New String(){"EAK"})) Or CBool(SAFServFunctions.ParamsValue(mProperties, New String(){"ZensadexExport"})) Then 
				SAFServFunctions.ParamsValue(mProperties, New String(){"EAKError"}) = mErrText & vbCrLf & strRelErr
			Else
				If Not mCallback Is Nothing Then
					mCallback.Notify(124, enuSAFNotifies.doEndLog, " ", Nothing)
					' The message pairs mErrText with any runtime description captured at
					' ERROR_EXPORT.
					mCallback.MsgBox(124, mErrText & vbCrLf & strRelErr, SAFMsgBoxStyle.OKOnly + SAFMsgBoxStyle.Exclamation, "", "", 0)
				Else
					SAFServFunctions.ParamsValue(mProperties, New String(){"Error"}) = mErrText & vbCrLf & strRelErr
				End If
			End If
		End If
		
		' Err is cleared so that the Resume Next cleanup leaves no error state behind for the
		' caller.
		Err.Clear()

	End Function
End Class
