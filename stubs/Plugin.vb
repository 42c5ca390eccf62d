' Stand-in for the host's plug-in contract (Mellaria.SAF.SAFPluginNET): the interfaces a plug-in
' assembly implements and the type info it returns.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFPluginNET

    Public Interface ISAFPluginNET
        Function CreatePlugin(Name As String, Optional Language As SAFLanguageEnum = 1) As ISAFImportExportNET
        Function PluginTypes() As HashSet(Of IPluginTypeInfoNET)
    End Interface

    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As ISAFCallback
        Property Properties As ISAFParams
        Function ImportData(SAFConnect As ISAFConnect, FileName As String) As Object
        Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object
        Function SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface

    Public Interface IPluginTypeInfoNET
        Property ClassName As String
        Property ClassToReplace As String
        Property PluginType As SAFPluginTypeEnum
        Property SupportedSAFTypes As HashSet(Of String)
        Property Description As Dictionary(Of SAFLanguageEnum, String)
    End Interface

    Public Class PluginTypeInfoNET
        Implements IPluginTypeInfoNET
        Public Property ClassName As String Implements IPluginTypeInfoNET.ClassName
        Public Property ClassToReplace As String Implements IPluginTypeInfoNET.ClassToReplace
        Public Property PluginType As SAFPluginTypeEnum Implements IPluginTypeInfoNET.PluginType
        Public Property SupportedSAFTypes As HashSet(Of String) Implements IPluginTypeInfoNET.SupportedSAFTypes
        Public Property Description As Dictionary(Of SAFLanguageEnum, String) Implements IPluginTypeInfoNET.Description
    End Class

End Namespace
