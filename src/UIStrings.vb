' Holds every user-facing message of the plugin in English and Estonian and returns the one for
' the current language. LoadSAFStrings fills a table indexed by message ID and language through
' Map_Str. SStr later reads that table using the public gSAFLanguage, falls back to English, then
' replaces each "%s" with the caller's arguments. LoadSAFStrings must run before the first SStr
' call, because until then the table is not allocated and reading it fails.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET

Module UIStrings

    ''' <summary>
    ''' IDs are consecutive integers starting at 0, so each one is also a row index into the message
    ''' table. str_First and str_Last only bound the range and have no text, so any new ID must go
    ''' between them for the table to stay large enough.
    ''' </summary>
    Public Enum safStrings
        ''' <summary>
        ''' SStr rejects this value and returns an empty string, so real messages start at 1.
        ''' </summary>
        str_First = 0

        str_ImportOK
        str_ExportOK
        strFileMask

        str_ImportBank
        str_Date
        str_ImportStructure
        str_Import

        str_ErrDataError
        str_ExpDataError
        str_ErrExportCodesNotFound

        str_ErrLoadingXML
        str_ErrXML

        str_ErrOwnerData
        str_ErrDefaultRegisters
        str_ErrInsertRecord
        str_ErrRefNoEmpty
        str_ErrDocNoEmpty
        str_ErrDocDate
        str_ErrPartnerCode
        str_ErrPartnerBAcc
        str_ErrBAccFormat
        str_ErrArticleCode
        str_ErrAmountIsEmpty
        str_ErrQuantityIsEmpty
        str_ErrTaxPercent
        str_ErrAdd

        str_ErrTaxMissing
        str_ErrCurrencyMissing
        str_ErrSameDocNo

        str_MesFormCaption

        str_ErrPartnerRegNo
        str_ErrLenSourceDocNo
        str_ErrLenReferenceNo
        str_ErrLenCompanyCode
        str_ErrLenCompanyName
        str_ErrLenCompanyRefNo
        str_ErrLenBankAccNo
        str_ErrLenCompanyVAT
        str_ErrLenContactName
        str_ErrLenContactID
        str_ErrLenPhone
        str_ErrLenFax
        str_ErrAddr
        str_ErrItemCode
        str_ErrItemEAN
        str_ErrItemUnit
        str_ErrPartnerName
        str_ErrLenCode
        str_ErrLenAccountCode

        str_ErrRegNo
        str_SDInvoiceMissing
        str_ErrContractNoRegister

        str_ExcelFile
        str_ImportFiles
        str_SIPFiles
        str_EDINetFiles
        str_EDIIn_Title
        ''' <summary>
        ''' Must stay last, because LoadSAFStrings sizes the table from it and SStr treats it, like
        ''' str_First, as out of range.
        ''' </summary>
        str_Last

    End Enum

    ''' <summary>
    ''' Selects the column SStr reads; nothing in this module assigns it, and every lookup reads it
    ''' afresh.
    ''' </summary>
    Public gSAFLanguage As SAFLanguageEnum
    ''' <summary>
    ''' Rows are message IDs and columns are SAFLanguageEnum values; a cell that Map_Str never wrote
    ''' stays Nothing.
    ''' </summary>
    Private strArray(,) As String

    ''' <summary>
    ''' Must run before any SStr call; it reallocates the table, so calling it again discards and
    ''' rebuilds every entry. No Russian text is passed here, so Map_Str stores English in the
    ''' Russian column for every message.
    ''' </summary>
    Sub LoadSAFStrings()
        ' ReDim without Preserve; the upper bound str_Last gives one row per ID, and column bound
        ' 5 must be at least the largest SAFLanguageEnum value Map_Str writes.
        ReDim strArray(UIStrings.safStrings.str_Last, 5)

        ' ----- Plugin strings -----
        Call Map_Str(safStrings.str_ImportOK, "Data import finished", "Andmete import lõpetatud")
        Call Map_Str(safStrings.str_ExportOK, "Data export finished", "Andmete eksport lõpetatud")
        ' Both "%s" markers are filled only when SStr gets two arguments; with one argument the
        ' second marker is dropped, as traced in SStr.
        Call Map_Str(safStrings.strFileMask, "E-Invoice file (*%s.xml)|*%s.xml", "E-arvete fail (*%s.xml)|*%s.xml")

        Call Map_Str(safStrings.str_ImportBank, "Import Invoices...", "Arvete import...")
        Call Map_Str(safStrings.str_Date, "Date", "Kuupäev")
        Call Map_Str(safStrings.str_ImportStructure, "Loading file structure...", "Faili struktuuri lugemine...")
        Call Map_Str(safStrings.str_Import, "Import data...", "Andmete import...")

        Call Map_Str(safStrings.str_ErrDataError, "Data import error: ", "Viga andmete impordil: ")
        Call Map_Str(safStrings.str_ExpDataError, "Data export error: ", "Viga andmete ekspordil: ")
        Call Map_Str(safStrings.str_ErrExportCodesNotFound, "Export codes for %s not found", "Puuduvad %s koodid")
        Call Map_Str(safStrings.str_ErrLoadingXML, "Invalid XML file. Cannot load.", "Viga XML faili avamisel.")
        Call Map_Str(safStrings.str_ErrXML, "Invalid XML structure", "Vigane XMLi struktuur")

        Call Map_Str(safStrings.str_ErrOwnerData, "Owner data missing!", "Omafirma andmed puudu!")
        Call Map_Str(safStrings.str_ErrDefaultRegisters, "E-invoice default registers missing!", "E-arve vaikimisi registrid kirjeldamata!")
        Call Map_Str(safStrings.str_ErrInsertRecord, "Error on inserting invoices!", "Vead arvete lisamisel!")
        Call Map_Str(safStrings.str_ErrRefNoEmpty, "Reference number is empty!", "Viitenumber on tühi!")
        Call Map_Str(safStrings.str_ErrDocNoEmpty, "Document number is empty!", "Dokumendi number on tühi!")
        Call Map_Str(safStrings.str_ErrDocDate, "Document date is missing or represented in wrong format!", "Dokumendi kuupäev on vigane või puudub!")

        Call Map_Str(safStrings.str_ErrPartnerCode, "Customer code is empty!", "Kliendi kood on tühi!")
        Call Map_Str(safStrings.str_ErrPartnerBAcc, "Customer's account number is missing!", "Kliendi pangakonto number puudub!")
        Call Map_Str(safStrings.str_ErrBAccFormat, "Bank account has an invalid value!", "Pangakonto formaat ei ole korrektne!")
        Call Map_Str(safStrings.str_ErrArticleCode, "Article code is empty!", "Artikli kood on tühi!")
        Call Map_Str(safStrings.str_ErrAmountIsEmpty, "Amount is empty!", "Summa on täitmata!")
        Call Map_Str(safStrings.str_ErrQuantityIsEmpty, "Quantity is empty!", "Kogus on täitmata!")
        Call Map_Str(safStrings.str_ErrTaxPercent, "Tax percent is empty!", "Maksuprotsent on täitmata!")
        ' The placeholder puts the item where each language needs it, so "X" gives "Can not add X"
        ' and "X lisamine ebaõnnestus!".
        Call Map_Str(safStrings.str_ErrAdd, "Can not add %s", "%s lisamine ebaõnnestus!")

        Call Map_Str(safStrings.str_ErrTaxMissing, "There is not current tax percent in SAF - ", "SAFis ei ole kasutusel maksu protsendiga ")
        Call Map_Str(safStrings.str_ErrCurrencyMissing, "Document currency is missing!", "Dokumendi valuuta puudub!")
        Call Map_Str(safStrings.str_ErrSameDocNo, "There is already same document!", "Eksisteerib juba sama dokument!")

        Call Map_Str(safStrings.str_MesFormCaption, "SAF import log", "SAF import log")

        Call Map_Str(safStrings.str_ErrPartnerRegNo, "Customer registration no is empty!", "Maksja registri nr on tühi!")
        Call Map_Str(safStrings.str_ErrLenSourceDocNo, "Document number exceeded 100 symbols!", "Dokumendi number ületab 100 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenReferenceNo, "Document reference number exceeded 20 symbols!", "Dokumendi viitenumber ületab 20 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenCompanyCode, "Company code exceeded 20 symbols!", "Firma kood ületab 20 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenCompanyName, "Company name exceeded 70 symbols!", "Firma nimi ületab 70 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenCompanyRefNo, "Company's registration no exceeded 15 symbols!", "Firma registri nr ületab 15 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenBankAccNo, "Bank account number exceeded 35 symbols!", "Pangakonto number ületab 35 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenCompanyVAT, "Company's VAT number exceeded 15 symbols!", "Firma VAT number ületab 15 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenContactName, "Contact person name exceeded 70 symbols!", "Kontaktisiku nimi ületab 70 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenContactID, "Contact person ID exceeded 15 symbols!", "Kontaktisiku ID ületab 15 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenPhone, "Phone number exceeded 100 symbols!", "Telefoninumber ületab 100 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenFax, "Fax number exceeded 100 symbols!", "Faksi number ületab 100 tähemärki!")
        Call Map_Str(safStrings.str_ErrAddr, "Address exceeded 100 symbols!", "Aadress ületab 100 tähemärki!")
        Call Map_Str(safStrings.str_ErrItemCode, "Item code exceeded 20 symbols!", "Artikli kood ületab 20 tähemärki!")
        Call Map_Str(safStrings.str_ErrItemEAN, "Item EAN exceeded 100 symbols!", "Artikli EAN ületab 100 tähemärki!")
        Call Map_Str(safStrings.str_ErrItemUnit, "Item unit exceeded 20 symbols!", "Ühiku kood ületab 20 tähemärki!")
        Call Map_Str(safStrings.str_ErrPartnerName, "Partner name exceeded 70 symbols!", "Partneri nimi ületab 70 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenCode, "Code exceeded 20 symbols!", "Kood ületab 20 tähemärki!")
        Call Map_Str(safStrings.str_ErrLenAccountCode, "Account code exceeded 10 symbols!", "Konto kood ületab 10 tähemärki!")

        Call Map_Str(safStrings.str_ErrRegNo, "Registration no is empty!", "Registri nr on tühi!")
        Call Map_Str(safStrings.str_SDInvoiceMissing, "Connected one sales invoice missing!", "Puudub üks seotud müügiarve!")

        Call Map_Str(safStrings.str_ErrContractNoRegister, "Error on Contract number option!", "Lepingu numbri valik vigane!")

        ' Uses the same two-marker pattern as the file mask, so the suffix must be passed twice to
        ' appear in both the description and the filter.
        Call Map_Str(safStrings.str_ExcelFile, "Register file (*%s.xml)|*%s.xml", "Registri fail (*%s.xml)|*%s.xml")
        Call Map_Str(safStrings.str_ImportFiles, "Cost report file (*%s.xml)|*%s.xml", "Kuluaruande fail (*%s.xml)|*%s.xml")
        Call Map_Str(safStrings.str_SIPFiles, "E-Invoice file (*%s.xml)|*%s.xml", "E-arvete fail (*%s.xml)|*%s.xml")
        Call Map_Str(safStrings.str_EDINetFiles, "POS report file (*%s.xml)|*%s.xml", "Kaardimaksete fail (*%s.xml)|*%s.xml")
        Call Map_Str(safStrings.str_EDIIn_Title, "POS report import", "Kaardimaksete import")

    End Sub

    ''' <summary>
    ''' English is always written, and an empty Estonian or Russian text falls back to the English
    ''' one, so those three columns are filled for every mapped ID.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.SAF_Eng) = s_Eng
        strArray(sID, SAFLanguageEnum.SAF_Est) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.SAF_Rus) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

    ''' <summary>
    ''' Returns the message for sID in gSAFLanguage with each "%s" replaced in order by Params, or
    ''' an empty string for a sentinel or out-of-range sID.
    ''' </summary>
    Public Function SStr(ByVal sID As safStrings, ParamArray Params() As Object) As String
        Dim tstr As String = ""
        Dim varr() As String
        Dim i, j As Integer

        ' Excludes both sentinels and any integer cast outside the enum range, which would
        ' otherwise index outside the table.
        If (sID > safStrings.str_First) And (sID < safStrings.str_Last) Then

            ' A gSAFLanguage outside the SAF_Eng to SAF_Rus range is not used as a column and
            ' leads to the English text below.
            If (gSAFLanguage >= SAFLanguageEnum.SAF_Eng) And (gSAFLanguage <= SAFLanguageEnum.SAF_Rus) Then
                tstr = strArray(sID, gSAFLanguage)
            End If

            ' Also covers a cell Map_Str never filled; if the English cell is empty too, the
            ' result stays empty.
            If Len(tstr) = 0 Then
                tstr = strArray(sID, SAFLanguageEnum.SAF_Eng)
            End If

            ' With no arguments the ParamArray is empty (UBound -1 below LBound 0), so the text is
            ' returned with any "%s" left in it literally.
            If UBound(Params) >= LBound(Params) Then
                ' Text comparison means "%S" also counts as a marker. Split yields one more piece
                ' than there are markers, e.g. "(*%s.xml)|*%s.xml" gives "(*", ".xml)|*" and
                ' ".xml".
                varr = Split(tstr, "%s", , CompareMethod.Text)
                tstr = ""

                ' Loops over whichever is longer, pieces or arguments, so neither is cut off.
                j = UBound(Params)
                If (UBound(varr) > j) Then
                    j = UBound(varr)
                End If

                ' Each step appends piece i, then argument i. For "(*%s.xml)|*%s.xml" with the
                ' single argument "_A", step 0 gives "(*_A", step 1 adds ".xml)|*", and step 2
                ' adds ".xml", so the result is "(*_A.xml)|*.xml" and the unmatched marker
                ' vanishes. Surplus arguments are appended after the last piece.
                For i = 0 To j
                    If i <= UBound(varr) Then
                        tstr = tstr & varr(i)
                    End If
                    If i <= UBound(Params) Then
                        tstr = tstr & CStr(Params(i))
                    End If
                Next i
            End If
        Else
            tstr = ""
        End If
        SStr = tstr

    End Function

End Module
