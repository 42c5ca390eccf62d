' Acts as an import/export component for a host that works through ISAFImportExportNET. The
' constructor builds a parameter set that the host reads and can replace through Properties. The
' host also hands in a callback, and SetOptions accepts any object and selection. Option Compare
' Text makes every string comparison in the class case-insensitive. The many module-level fields
' hold per-run state for the class's other members.
Option Compare Text
Imports System.Xml
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFVB6Helper
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFScriptProxy
Imports Mellaria.SAF.ServFunctions
Imports System.Windows.Forms

Partial Public Class EInvoiceExp
    Implements ISAFImportExportNET

    Private mCallback As ISAFCallback
    Private mProperties As ISAFParams

    ''' <summary>
    ''' Callback has no getter, so the stored reference can only come from the host's assignment and
    ''' is read only through mCallback.
    ''' </summary>
    Private WriteOnly Property Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the object the constructor created unless the host has assigned a different one
    ''' through the setter.
    ''' </summary>
    Private Property Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property
    Dim mSAFConnect As ISAFConnect
    Private domOB As XmlDocument = Nothing

    Dim domE_Invoice As XmlElement = Nothing, domParties As XmlElement = Nothing
    Dim mSAFObj As ISAFObject
    Dim mInvoicesNumber As Integer, mInvoicesTotal As Decimal

    Private mRowCount As Integer

    Dim mOwnerCode As String
    Dim mOwnerName As String
    Dim mOwnerRegNo As String
    Dim mOwnerTaxOfficeCode As String

    Dim mOContactName As String
    Dim mOContactIDCode As String
    Dim mOContactE_mail As String
    Dim mOPhone As String
    Dim mOFax As String
    Dim mOLocationAddr As String
    Dim mOLegalAddr As String
    Dim mOLocationCity As String
    Dim mOLegalCity As String


    Dim mOBankAccount(,) As String
    Dim mErrText As String
    Dim mEAKImportStatus As String
    Dim mDueAmount_PartnerID() As Integer

    Private mUseArticleClassification As Boolean
    Private mServer As ISAFServer
    Private bU_ChannelAddress_Exists As Boolean

    Dim gContractID As String
    Dim gIBANToAccountNumber As Boolean
    Dim tProductIDField As String
    Dim gAddDebtsToDirectDebts As Boolean

    Dim xmlValidationErrors As String
    Private mFileName As String
    Private mRefType As String

    Dim mContractNoRegister As String
    Dim mFactoringContractNo As String
    Private mItemReserveFields As String(,)
    Dim mFactoringPartnerID As Integer
    Dim mVersionNumber As String
    Dim mDepID_SELECT As String
    Dim mCustomerRef_SELECT As String


    ''' <summary>
    ''' VB.NET does not call a Class_Initialize routine on its own, which is why New calls it
    ''' explicitly right after the base constructor.
    ''' </summary>
    Private Sub Class_Initialize()
        mProperties = VB6Helper.VB6Helper.CreateParams()

        ' Fills three fixed keys: the licensing attribute, the file mask text from UIStrings, and
        ' a flag asking for a default report ID.
        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "NeedLicense") = SAFServerAttributeEnum.attLicensed
        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strFileMask, "", "")
        ServFunctions.SAFServFunctions.ParamsValue(mProperties, "NeedDefaultReportID") = True


    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' .NET never runs Class_Terminate automatically, so mProperties is cleared only when this is
    ''' called directly.
    ''' </summary>
    Private Sub Class_Terminate()
        mProperties = Nothing
    End Sub

    ''' <summary>
    ''' Returns True for any input without reading SAFObject or Selection.
    ''' </summary>
    Private Function SAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        SAFImportExportNET_SetOptions = True
    End Function

End Class
