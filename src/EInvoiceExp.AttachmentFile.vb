' Builds the PDF attachment of an exported e-invoice. It picks a report, builds the PDF name from
' a pattern of literals and document fields, has the report proxy export the PDF, and
' Base64-encodes it into an AttachmentFile element of the invoice XML, either appended or written
' into an existing element. The file also holds an empty import side of the plugin interface, a
' schema validation callback that collects messages in shared text, and an email-format check.
' Option Compare Text makes plain string comparisons, such as the mRefType checks,
' case-insensitive; the InStr calls ask for binary comparison explicitly.
Option Compare Text

Imports System.Linq
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports Mellaria.SAF.ScriptProxy

Partial Public Class EInvoiceExp
    Implements ISAFImportExportNET

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode
    ''' <summary>
    ''' Returns Nothing without touching the file, so no import happens through this plugin.
    ''' </summary>
    Public Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ImportData = Nothing
    End Function

    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = ""
        End Get
    End Property

    ''' <summary>
    ''' Adds a newline plus TabNum tabs before the closing tag, so TabNum 2 indents the closing tag
    ''' two levels; TabNum 0 adds no whitespace. Because ChildNode is ByRef, the caller's variable
    ''' is cleared, which marks that element as done.
    ''' </summary>
    Private Sub EndDOMElement(ByRef ChildNode As XmlElement, Optional ByVal TabNum As Integer = 0)
        If TabNum <> 0 Then ChildNode.AppendChild(domOB.CreateTextNode(vbCrLf & New String(vbTab, TabNum)))
        ChildNode = Nothing
    End Sub

    ''' <summary>
    ''' Only Error and Warning messages are kept, each on a new line with its prefix.
    ''' xmlValidationErrors keeps growing across calls, so the caller must clear it before each
    ''' validation run.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        If e.Severity = XmlSeverityType.Error Then
            xmlValidationErrors = xmlValidationErrors & vbCrLf & "ERROR:" & e.Message
        ElseIf e.Severity = XmlSeverityType.Warning Then
            xmlValidationErrors = xmlValidationErrors & vbCrLf & "WARNING:" & e.Message
        End If
    End Sub

    ''' <summary>
    ''' The MailAddress constructor throws on text it cannot parse, and on Nothing or empty input.
    ''' Any such exception turns into False; the parsed address is not used.
    ''' </summary>
    Public Function IsEmailFormat(EmailStr As String) As Boolean
        Dim address As System.Net.Mail.MailAddress
        Try
            address = New System.Net.Mail.MailAddress(EmailStr)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns "" on success and also when nothing was attached, or the error text once the export
    ''' step fails. NewAttachmentTag True fills an AttachmentFile element already in domInvoice
    ''' instead of appending a new one.
    ''' </summary>
    Private Function AddAttachmentFile(ByRef domInvoice As XmlElement, ID As Integer, SourceID As Integer, Optional NewAttachmentTag As Boolean = False) As String
        Dim eInvPrint As SAFSBEproxy
        Dim ReportID As Integer, i As Integer, n As Integer, d As Integer
        Dim rsPrintReport As ISAFObject
        Dim PDFFileName As String
        Dim PDFNameText As String = ""
        Dim bytReportFileStream() As Byte, ReportFileStream64 As String
        Dim objAttachmentFile As XmlElement = Nothing, child As XmlNode
        Dim NumElem As Integer, strArray() As String, PrintField As ISAFObject, FieldName As String, FieldValue As Object
        Dim PDFNamePattern As String
        ' The report is chosen only when no ready PDF is supplied. The order is SelectedReportID,
        ' then the user's EAKReport option, then the report set for the invoice's company, then
        ' DefaultReportID.
        If Not ParamsValue(mProperties, "PDFFileExist") Then
            If mProperties.Exists("SelectedReportID") Then ReportID = ParamsValue(mProperties, "SelectedReportID")
            If ReportID = 0 Then
                ReportID = mSAFConnect.GetUserOption(mSAFConnect.UserID, "E_Invoice", "EAKReport", 0)
                ' The user's report is kept only if its GRReport row exists and its SAFType
                ' matches mRefType; otherwise the company lookup runs.
                rsPrintReport = mSAFConnect.Parent.InitObject("select SAFType from GRReport where ID=" & ReportID)
                If rsPrintReport.EOF Then
                    ReportID = 0
                ElseIf CStr(rsPrintReport("SAFType")) <> mRefType Then
                    ReportID = 0
                End If
                If ReportID = 0 Then
                    ' Quotes in mRefType are doubled so it stays a valid SQL string literal.
                    rsPrintReport = mSAFConnect.Parent.InitObject("select IDGRReport " & vbCrLf &
                                                   "from GRCompReport" & vbCrLf &
                                                   "where DocName=N'" & Replace(mRefType, "'", "''") & "' and IDGRCompany=" &
                                                   "(select IDGRCompany from SDInvoice where ID=" & ID & ")")
                    If Not rsPrintReport.EOF Then
                        ReportID = rsPrintReport("idgrreport")
                    End If
                    If ReportID = 0 Then
                        If mProperties.Exists("DefaultReportID") Then ReportID = ParamsValue(mProperties, "DefaultReportID")
                    End If
                    rsPrintReport.Attributes(ISAFObjectAttributeEnum.safAttrForceUpdate) = True
                    rsPrintReport = Nothing
                End If
            End If
        End If
        ' An explicit PDFFileName parameter wins; the name pattern is used only when it is empty.
        PDFFileName = ParamsValue(mProperties, "PDFFileName")
        If PDFFileName = "" Then
            ' The pattern comes from the user option for user 0 and is split on "+". The default
            ' "SourceDocNo+'.'+DocDate" joins the document number, a dot and the formatted date.
            PDFNamePattern = Trim(mSAFConnect.GetUserOption(0, "E_Invoice", "PDFFileName", "SourceDocNo+'.'+DocDate", False))
            strArray = Split(PDFNamePattern, "+")
            NumElem = UBound(strArray)
            ' For SDConsignmD the fields, and later the export, use the source document SourceID
            ' instead of ID.
            If mRefType = "SDConsignmD" Then
                rsPrintReport = mSAFConnect.Parent.InitObject(mRefType, , "ID=" & SourceID)
            Else
                rsPrintReport = mSAFConnect.Parent.InitObject(mRefType, , "ID=" & ID)
            End If
            For n = 0 To NumElem
                strArray(n) = Trim(strArray(n))
                If strArray(n) <> "" Then
                    ' A part containing a quote is a literal, and Mid drops its first and last
                    ' characters, so 'x' gives x. This assumes quotes at both ends.
                    If InStr(1, strArray(n), "'", CompareMethod.Binary) > 0 Then
                        PDFNameText = PDFNameText & Mid(strArray(n), 2, Len(strArray(n)) - 2)
                    Else
                        ' The loop leaves i at the last dot and d one past it. For "A.B.C", i is 4
                        ' and d is 5, so the related object "A.B" is looked up and field "C" is
                        ' read from it.
                        If InStr(1, strArray(n), ".", CompareMethod.Binary) > 0 Then
                            d = 1
                            While InStr(d, strArray(n), ".", CompareMethod.Binary) > 0
                                i = InStr(d, strArray(n), ".", CompareMethod.Binary)
                                d = i + 1
                            End While
                            PrintField = rsPrintReport.Field(Mid(strArray(n), 1, i - 1))
                            FieldName = UCase(Mid(strArray(n), d))
                        Else
                            PrintField = rsPrintReport
                            FieldName = UCase(strArray(n))
                        End If
                        FieldValue = PrintField.Field(FieldName)
                        ' Dates are written as ddmmyy, two digits each. The listed numeric types
                        ' are written with two decimals, so 12 becomes "12.00". Every other type
                        ' is appended as is.
                        If PrintField.Fields(FieldName).FType = SAFDataType.safDate Then
                            PDFNameText = PDFNameText & Vb6Format(FieldValue, "ddmmyy")
                        ElseIf PrintField.Fields(FieldName).FType = SAFDataType.safSmallInt Or PrintField.Fields(FieldName).FType = SAFDataType.safTinyint Or PrintField.Fields(FieldName).FType = SAFDataType.safCurrency Or
                                PrintField.Fields(FieldName).FType = SAFDataType.safInt Or PrintField.Fields(FieldName).FType = SAFDataType.safJoinSO Or PrintField.Fields(FieldName).FType = SAFDataType.safFloat Then
                            PDFNameText = PDFNameText & Vb6Format(CDec(FieldValue), "0.00")
                        Else
                            PDFNameText = PDFNameText & FieldValue
                        End If
                    End If

                End If
            Next n
            rsPrintReport.Attributes(ISAFObjectAttributeEnum.safAttrForceUpdate) = True
            rsPrintReport = Nothing
            ' With an empty result, the last four characters of mFileName (its extension) are
            ' replaced by "_xml.pdf". Otherwise the cleaned name goes into mFileName's folder.
            If PDFNameText = "" Then
                PDFFileName = Left(mFileName, Len(mFileName) - 4) & "_xml.pdf"
            Else
                PDFFileName = Left(mFileName, InStrRev(mFileName, "\")) & ReplaceFileNameChars(PDFNameText) & "_xml.pdf"
            End If
        End If
        ' When no report was found and no ready PDF is flagged, nothing is attached and the result
        ' is still "".
        If ReportID <> 0 Then
            eInvPrint = ParamsValue(mProperties, "SBEProxy")
            ' The old file is deleted first, so the File.Exists check after the export only sees
            ' output from this export.
            If File.Exists(PDFFileName) Then File.Delete(PDFFileName)
            ' Any error from here on ends the function with the error's description as its result.
            On Error GoTo ErrorLbl
            If mRefType = "SDConsignmD" Then
                eInvPrint.ExportReport(ReportID, SourceID, PDFFileName)
            Else
                eInvPrint.ExportReport(ReportID, ID, PDFFileName)
            End If
            ' If the export wrote no file, no element is added.
            If Not File.Exists(PDFFileName) Then
            Else
                bytReportFileStream = File2Bin(PDFFileName, SAFServFunctions.ReadMode.Standard)
                ReportFileStream64 = Convert.ToBase64String(bytReportFileStream)
                ' The exported file is temporary. After it is read it is deleted, and only the
                ' file name remains, with "_xml.pdf" turned back into ".pdf".
                File.Delete(PDFFileName)
                PDFFileName = Replace(Right(PDFFileName, Len(PDFFileName) - InStrRev(PDFFileName, "\")), "_xml.pdf", ".pdf")
                If NewAttachmentTag Then
                    ' Only the first existing AttachmentFile is updated, and it must have
                    ' FileName, FileBase64 and FileSize children. If there is none, nothing is
                    ' written.
                    child = domInvoice.SelectSingleNode("AttachmentFile")
                    If child IsNot Nothing Then
                        ' Right keeps the last 100 characters, so a long name loses its start but
                        ' keeps its extension.
                        child.SelectSingleNode("FileName").InnerText = Right(PDFFileName, 100)
                        child.SelectSingleNode("FileBase64").InnerText = ReportFileStream64
                        child.SelectSingleNode("FileSize").InnerText = bytReportFileStream.Length
                    End If
                Else
                    ' Levels 2 and 3 set the indentation of the new element and its children.
                    StartDOMElement(objAttachmentFile, domInvoice, "AttachmentFile", 2)
                    AddDOMElement(objAttachmentFile, "FileName", Right(PDFFileName, 100), 3)
                    AddDOMElement(objAttachmentFile, "FileBase64", ReportFileStream64, 3)
                    AddDOMElement(objAttachmentFile, "FileSize", bytReportFileStream.Length, 3)
                    EndDOMElement(objAttachmentFile, 2)
                End If
            End If
        ElseIf ParamsValue(mProperties, "PDFFileExist") Then
            ' A supplied PDF is read in place. It is neither deleted nor renamed, and a missing
            ' file adds nothing.
            If File.Exists(PDFFileName) Then
                bytReportFileStream = File2Bin(PDFFileName, SAFServFunctions.ReadMode.Standard)
                ReportFileStream64 = Convert.ToBase64String(bytReportFileStream)
                PDFFileName = Right(PDFFileName, Len(PDFFileName) - InStrRev(PDFFileName, "\"))
                If NewAttachmentTag Then
                    child = domInvoice.SelectSingleNode("AttachmentFile")
                    If child IsNot Nothing Then
                        child.SelectSingleNode("FileName").InnerText = Right(PDFFileName, 100)
                        child.SelectSingleNode("FileBase64").InnerText = ReportFileStream64
                        child.SelectSingleNode("FileSize").InnerText = bytReportFileStream.Length
                    End If
                Else
                    StartDOMElement(objAttachmentFile, domInvoice, "AttachmentFile", 2)
                    AddDOMElement(objAttachmentFile, "FileName", Right(PDFFileName, 100), 3)
                    AddDOMElement(objAttachmentFile, "FileBase64", ReportFileStream64, 3)
                    AddDOMElement(objAttachmentFile, "FileSize", bytReportFileStream.Length, 3)
                    EndDOMElement(objAttachmentFile, 2)
                End If
            End If
        End If
        AddAttachmentFile = ""
        Exit Function
ErrorLbl:
        AddAttachmentFile = Err.Description
    End Function

End Class
