' Registers a group of XML import and export plugins with the SAF host and builds them on request.
' The host first reads PluginTypes to learn each plugin's class name, the class it replaces,
' whether it imports or exports, the SAF data types it handles and its descriptions per language.
' It then calls CreatePlugin with a short name to get a new instance. CreatePlugin also sets the
' shared gSAFLanguage. The constructor loads the SAF strings first, so this happens before either
' method can run on the instance.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
    Implements ISAFPluginNET

    ''' <summary>
    ''' Calls LoadSAFStrings; its only caller here is the constructor, so it runs once for each new
    ''' DefaultPlugin.
    ''' </summary>
    Private Sub Class_Initialize()
        Call LoadSAFStrings()
    End Sub

    Public Sub New()
        Call Class_Initialize()
    End Sub

    ''' <summary>
    ''' Builds the plugin by matching Name, but first overwrites the global gSAFLanguage. That value
    ''' stays set after the call returns, so a later call with a different language replaces it for
    ''' everything that reads the global.
    ''' </summary>
    Private Function ISAFPluginNET_CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFTypeLibNET.SAFLanguageEnum = 1) As SAFPluginNET.ISAFImportExportNET Implements SAFPluginNET.ISAFPluginNET.CreatePlugin
        ' Undefined falls back to ENU. Any other value, including the optional default, is stored
        ' as given without checking.
        If Language = SAFLanguageEnum.SAFLanguageUndefined Then
            gSAFLanguage = SAFLanguageEnum.SAFLanguage_ENU
        Else
            gSAFLanguage = Language
        End If

        Dim plugin As SAFPluginNET.ISAFImportExportNET = Nothing

        ' Option Compare Text makes this match ignore case, so "einvoiceimp" still gives an
        ' EInvoiceImp. An unknown or empty name matches no Case, so the method returns Nothing
        ' instead of throwing.
        Select Case Name
            Case "EInvoiceExp"
                ' Each call creates a separate instance. Nothing is cached, so two calls with the
                ' same name return two independent objects.
                plugin = New EInvoiceExp
            Case "EInvoiceImp"
                plugin = New EInvoiceImp
            Case "CostReportImp"
                plugin = New CostReportImp
            Case "RegisterExp"
                plugin = New RegisterExp
            Case "POSReportImp"
                plugin = New POSReportImp
        End Select

        Return plugin
    End Function

    ''' <summary>
    ''' Builds a new set on every call with five entries: three imports followed by two exports.
    ''' Callers can change the returned set without affecting later calls.
    ''' </summary>
    Private Function ISAFPluginNET_PluginTypes() As HashSet(Of SAFPluginNET.IPluginTypeInfoNET) Implements SAFPluginNET.ISAFPluginNET.PluginTypes
        Dim pluginTypes As HashSet(Of SAFPluginNET.IPluginTypeInfoNET)
        pluginTypes = New HashSet(Of SAFPluginNET.IPluginTypeInfoNET)

        Dim current As SAFPluginNET.IPluginTypeInfoNET

        current = New SAFPluginNET.PluginTypeInfoNET
        With current
            .ClassName = "SAFEInvoiceImpExpNET.EInvoiceImp"
            .ClassToReplace = "SAFEInvoiceImpExp.EInvoiceImp"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFPluginImportData
            ' SupportedSAFTypes lists the SAF data types for this entry. This import shares its
            ' three types with the cost report entry below, so several plugins can offer the same
            ' type.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("GDDPurchase")
            ' Each entry has descriptions for exactly ENU, ETI and FIN. Dictionary.Add throws on a
            ' repeated key, so each language may appear only once per entry.
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLanguage_ENU, "E-Invoice import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_ETI, "E-arvete import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_FIN, "E-Invoice import (XML)")
        End With
        pluginTypes.Add(current)

        current = Nothing
        current = New SAFPluginNET.PluginTypeInfoNET
        With current
            .ClassName = "SAFEInvoiceImpExpNET.POSReportImp"
            .ClassToReplace = "SAFEInvoiceImpExp.POSReportImp"
            ' Marked as an import, like the entries above and below it. Only the last two entries
            ' use the export type.
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFPluginImportData
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLanguage_ENU, "POS report import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_ETI, "Kaardimaksete import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_FIN, "POS report import (XML)")
        End With
        pluginTypes.Add(current)

        current = Nothing
        current = New SAFPluginNET.PluginTypeInfoNET
        With current
            .ClassName = "SAFEInvoiceImpExpNET.CostReportImp"
            .ClassToReplace = "SAFEInvoiceImpExp.CostReport"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFPluginImportData
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("PDInvoice")
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("GDDPurchase")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLanguage_ENU, "Cost report import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_ETI, "Kuluaruande import (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_FIN, "Cost report import (XML)")
        End With
        pluginTypes.Add(current)
        current = Nothing

        current = New SAFPluginNET.PluginTypeInfoNET
        With current
            .ClassName = "SAFEInvoiceImpExpNET.EInvoiceExp"
            .ClassToReplace = "SAFEInvoiceImpExp.EInvoiceExp"
            ' PluginExportData marks this and the register entry as exports. CreatePlugin builds
            ' both from the short names "EInvoiceExp" and "RegisterExp".
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFPluginExportData
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("SDInvoice")
            .SupportedSAFTypes.Add("SDConsignmD")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLanguage_ENU, "E-Invoice export (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_ETI, "E-arvete eksport (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_FIN, "E-Invoice export (XML)")
        End With
        pluginTypes.Add(current)

        current = Nothing
        current = New SAFPluginNET.PluginTypeInfoNET
        With current
            .ClassName = "SAFEInvoiceImpExpNET.RegisterExp"
            .ClassToReplace = "SAFEInvoiceImpExp.RegisterExp"
            .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFPluginExportData
            ' The register export has the longest list, 18 types: eight single registers plus
            ' GARegister1–5 and GBRegister1–5.
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("BRAccount")
            .SupportedSAFTypes.Add("GRCompany")
            .SupportedSAFTypes.Add("GRArticle")
            .SupportedSAFTypes.Add("GRProject")
            .SupportedSAFTypes.Add("GRDepartment")
            .SupportedSAFTypes.Add("DRStore")
            .SupportedSAFTypes.Add("EREmployee")
            .SupportedSAFTypes.Add("GRUnit")
            .SupportedSAFTypes.Add("GARegister1")
            .SupportedSAFTypes.Add("GARegister2")
            .SupportedSAFTypes.Add("GARegister3")
            .SupportedSAFTypes.Add("GARegister4")
            .SupportedSAFTypes.Add("GARegister5")
            .SupportedSAFTypes.Add("GBRegister1")
            .SupportedSAFTypes.Add("GBRegister2")
            .SupportedSAFTypes.Add("GBRegister3")
            .SupportedSAFTypes.Add("GBRegister4")
            .SupportedSAFTypes.Add("GBRegister5")
            .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.SAFLanguage_ENU, "E-Invoice register export (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_ETI, "E-arvete registri eksport (XML)")
            .Description.Add(SAFLanguageEnum.SAFLanguage_FIN, "E-Invoice register export (XML)")
        End With
        pluginTypes.Add(current)
        current = Nothing

        ' The set holds the five PluginTypeInfoNET objects built above. It is returned with no
        ' further changes.
        Return pluginTypes
    End Function
End Class
