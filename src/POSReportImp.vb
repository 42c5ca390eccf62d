' Imports a POS settlement report from XML by turning each transaction into one
' semicolon-separated line appended to a text file beside the source. The host sets Callback and
' Properties, then calls ImportData, which walks company, outlet terminals, batches, card groups
' and transactions in nesting order. CreateLogFile must run before AddLogEntry, because it fixes
' m_LogName, resets the counters and deletes any old file. Every failure jumps to one finishing
' block that reports through the callback. Option Compare Text makes string comparisons such as
' the extension check case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Xml
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.VB6Helper.VB6Helper
Imports UIStrings

Public Class POSReportImp
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Holds the parsed report only while ImportData runs; the finishing block releases it.
    ''' </summary>
    Private domOB As XmlDocument
    ''' <summary>
    ''' An empty m_LogName means no usable output file: CreateLogFile sets or clears it, and
    ''' AddLogEntry skips the file write while it is empty.
    ''' </summary>
    Dim m_LogName As String
    ''' <summary>
    ''' m_LogCount counts only lines actually written to the file, while m_LogText keeps every entry
    ''' in memory, including those whose write failed.
    ''' </summary>
    Dim m_LogCount As Integer
    Dim m_LogText As String


    Private WriteOnly Property Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            mCallback = value
        End Set
    End Property
    Private ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = SStr(SAFStrings.str_EDINetFiles, "", "")
        End Get
    End Property
    Private Property Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            mProperties = value
        End Set
        Get
            Properties = mProperties
        End Get
    End Property

    Private Sub Class_Initialize()
        ' Parameters are built at construction so the host can read the NeedLicense requirement
        ' before any import.
        mProperties = CreateParams()
        ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.SAFAttrEInvoice
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub


    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub


    ''' <summary>
    ''' Returns Nothing on every path; the outcome shows only in the output file and the callback
    ''' messages.
    ''' </summary>
    Private Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Dim Success As Boolean
        Dim nodeBatch As XmlElement
        Dim nodesBatch As XmlNodeList
        Dim nodesCardGroup As XmlNodeList
        Dim nodeCardGroup As XmlElement
        Dim nodePOS As XmlNode
        Dim nodeTerm As XmlElement
        Dim nodesTerm As XmlNodeList
        Dim nodeTransaction As XmlElement
        Dim nodesTransaction As XmlNodeList
        Dim CardGroup As String
        Dim POSName As String
        Dim ValueDate As Date
        Dim LineEntry As String
        Dim SAFErrNumber As Integer
        Dim SAFErrDescription As String
        Dim ImportError As String = ""
        Dim Terminal As String

        ImportData = Nothing
        On Error GoTo finished  'Any error shows a Msg dialog

        mSAFConnect = SAFConnect
        ' Returning here skips the finishing block, so no caption, progress or message
        ' notifications are sent.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If

        ' ImportError is still empty here, so the failure message shows the current error number,
        ' which is normally 0 on this path.
        If Right(FileName, 4) <> ".xml" Then GoTo finished

        ' For "C:\in\pos.xml" the output becomes "C:\in\pos.xml.err"; any existing file of that
        ' name is deleted first because ReCreate is True.
        CreateLogFile(FileName, ".err", True)

        If m_LogName = "" Then GoTo finished

        ' Set before parsing, so any error from here on reports this string instead of the raw
        ' error number; it is cleared only after every transaction is written.
        ImportError = SStr(SAFStrings.str_ErrLoadingXML)

        domOB = New Xml.XmlDocument
        ' With no resolver, DTDs and other external resources named in the file are not fetched.
        domOB.XmlResolver = Nothing
        domOB.Load(FileName)
        ' If the root element is missing, SelectSingleNode returns Nothing and reading Attributes
        ' raises, which also lands in the finishing block.
        If domOB.SelectSingleNode("posreport").Attributes.GetNamedItem("per_end") Is Nothing Then GoTo finished

        nodePOS = domOB.SelectSingleNode("posreport/company")
        If nodePOS Is Nothing Then
            GoTo finished
        Else
            POSName = nodePOS.SelectSingleNode("name").InnerText
        End If

        nodesTerm = nodePOS.SelectNodes("outlet/terminal")
        If Not (nodesTerm Is Nothing) Then
            For Each nodeTerm In nodesTerm
                ' A terminal or batch without its id or value_date child raises here; CDate parses
                ' the date text using the current culture.
                Terminal = nodeTerm.SelectSingleNode("id").InnerText
                nodesBatch = nodeTerm.SelectNodes("batch")
                If Not (nodesBatch Is Nothing) Then
                    For Each nodeBatch In nodesBatch
                        ValueDate = CDate(nodeBatch.SelectSingleNode("value_date").InnerText)
                        nodesCardGroup = nodeBatch.SelectNodes("card_group")
                        If Not (nodesCardGroup Is Nothing) Then
                            For Each nodeCardGroup In nodesCardGroup
                                ' Every line gets the fixed group "C", whatever the card_group
                                ' node contains.
                                CardGroup = "C"

                                nodesTransaction = nodeCardGroup.SelectNodes("transaction")
                                If Not (nodesTransaction Is Nothing) Then
                                    For Each nodeTransaction In nodesTransaction
                                        ' With stan " 001 ", fee "0.5", terminal "T1", ret_ref_nr
                                        ' "R9", amount "10" and currency "EUR", this gives "; C;
                                        ' <date>; 001; ; 0.50;T1; R9; 10.00;EUR" (dot decimal
                                        ' separator assumed). A missing child element raises and
                                        ' stops the import.
                                        LineEntry = "; " & _
                                                    CardGroup & "; " & _
                                                    ValueDate & "; " & _
                                                    Trim(nodeTransaction.SelectSingleNode("stan").InnerText) & "; ; " & _
                                                    Vb6Format(nodeTransaction.SelectSingleNode("fee_amount").InnerText, "Fixed") & ";" & _
                                                    Terminal & "; " & _
                                                    Trim(nodeTransaction.SelectSingleNode("ret_ref_nr").InnerText) & "; " & _
                                                    Vb6Format(nodeTransaction.SelectSingleNode("paym_amount").InnerText, "Fixed") & ";" & _
                                                    Trim(nodeTransaction.SelectSingleNode("paym_currency").InnerText)

                                        ' Each line is written as soon as it is built, so lines
                                        ' from before a failure stay in the file.
                                        AddLogEntry(LineEntry)
                                    Next
                                    nodesTransaction = Nothing
                                End If
                            Next
                            nodesCardGroup = Nothing
                        End If
                    Next
                    nodesBatch = Nothing
                End If
            Next
            nodesTerm = Nothing
        End If


        ImportError = ""
        Success = True

finished:
        ' Captured first because the On Error statement below clears Err.
        SAFErrNumber = Err.Number
        SAFErrDescription = Err.Description
        On Error Resume Next
        domOB = Nothing
        ' Without a callback, a failure produces no message at all.
        If Not (mCallback Is Nothing) Then
            mCallback.Notify(SAFStrings.str_EDIIn_Title, SAFTypeLibNET.enuSAFNotifies.SAFNotifyUpdateCaption, "", Nothing)
            If Not Success Then
                If ImportError = "" Then
                    ' This branch applies when failure came before the XML stage, so the error
                    ' number and description are shown.
                    mCallback.MsgBox(SAFStrings.str_EDIIn_Title, mSAFConnect.Parent.Translate("Err_BankImport", SAFLanguageEnum.SafLegacy, SAFLanguageEnum.SAFLanguageDB) & " (" & CStr(SAFErrNumber) & ")" & vbCrLf & SAFErrDescription, SAFMsgBoxStyle.SAFMsgBoxIconExclamation Or SAFMsgBoxStyle.SAFMsgBoxOKOnly, "", "", 0)
                Else
                    mCallback.MsgBox(SAFStrings.str_EDIIn_Title, mSAFConnect.Parent.Translate("Err_BankImport", SAFLanguageEnum.SafLegacy, SAFLanguageEnum.SAFLanguageDB) & vbCrLf & ImportError, SAFMsgBoxStyle.SAFMsgBoxIconExclamation Or SAFMsgBoxStyle.SAFMsgBoxOKOnly, "", "", 0)
                End If
            End If
            mCallback.Notify(SAFStrings.str_EDIIn_Title, SAFTypeLibNET.enuSAFNotifies.SAFNotifyEndProgress, "", Nothing)
        End If
        ' Errors ignored under Resume Next are cleared so they do not reach the caller.
        Err.Clear()
    End Function

    ''' <summary>
    ''' If GetFolderPath raises, Resume Next skips the Return and the function yields Nothing.
    ''' </summary>
    Function GetPersonalFolder() As String
        On Error Resume Next
        Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
    End Function

    ''' <summary>
    ''' Sets m_LogName from the source name, or clears it to "" on any error. Empty source goes to
    ''' the Personal folder. A source already ending in the extension is stripped and rebuilt into
    ''' itself, so the extension is appended again ("x.err" becomes "x.err.err"). Any other source
    ''' just gets the extension appended.
    ''' </summary>
    Private Function CreateLogFile(ByRef SourceName As String, Optional ByVal Extension As String = ".errors.txt", Optional ByRef ReCreate As Boolean = True) As String
        On Error GoTo err_CreateLogFile
        m_LogCount = 0
        m_LogText = ""
        m_LogName = ""
        Extension = If(Left(Extension, 1) = ".", "", ".") & Extension
        Dim extlen As Short

        ' extlen is the length of the last dotted segment: for ".errors.txt" the last dot is at 8,
        ' giving 11 - 8 + 1 = 4, so only ".txt" is compared.
        extlen = Len(Extension) - InStrRev(Extension, ".", , CompareMethod.Text) + 1
        If (SourceName = "") Then
            m_LogName = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\" & Format(Today, "yyyymmdd") & Extension
        ElseIf Right(Extension, extlen) = Right(SourceName, extlen) Then
            m_LogName = Left(SourceName, Len(SourceName) - extlen) & Extension
            If m_LogName = SourceName Then
                m_LogName = SourceName & Extension
            End If
        Else
            m_LogName = SourceName & Extension
        End If
        If ReCreate AndAlso File.Exists(m_LogName) Then
            File.Delete(m_LogName)
        End If
        CreateLogFile = m_LogName
        Exit Function
err_CreateLogFile:
        m_LogName = ""
    End Function

    ''' <summary>
    ''' Opens, appends and closes the file for every entry, so each line reaches disk on its own.
    ''' Returns True only when the line was written, and False when no name is set or the retry
    ''' fails.
    ''' </summary>
    Private Function AddLogEntry(ByRef LogEntry As String) As Boolean
        Dim fs As StreamWriter = Nothing
        Dim e As Exception

        ' The in-memory text grows even when the file write is skipped or fails.
        m_LogText = m_LogText + LogEntry + vbCrLf

        If m_LogName <> "" Then
            Err.Clear()
            Try
                fs = New StreamWriter(m_LogName, True)
            Catch e
                ' Only access-denied errors are retried, once, after a 100 ms wait. Any other error
                ' is raised again.
                If TypeOf e Is System.Security.SecurityException OrElse TypeOf e Is UnauthorizedAccessException Then
                    Thread.Sleep(100)
                    Try
                        fs = New StreamWriter(m_LogName, True)
                    Catch
                        GoTo EntryDone
                    End Try
                Else
                    Throw
                End If
            End Try
            fs.WriteLine(LogEntry)
            fs.Close()
            m_LogCount = m_LogCount + 1
            AddLogEntry = True
EntryDone:
        End If
    End Function

    ''' <summary>
    ''' Export is not supported; the host always gets Nothing.
    ''' </summary>
    Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        Return Nothing
    End Function

    Property IsNETPlugin() As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin

    Property Mode() As String Implements SAFPluginNET.ISAFImportExportNET.Mode

    ''' <summary>
    ''' Nothing converts to False for the Boolean result, so no options are ever set.
    ''' </summary>
    Public Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        Return Nothing
    End Function
End Class
