Imports System.IO
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ScriptProxy

''' <summary>Does the host's part for a test: a fresh stand-in database, plug-ins made through
''' DefaultPlugin, and a callback that records what it is told.</summary>
Public Class TestHost
    Implements ISAFCallback, IDisposable

    ''' <summary>
    ''' The folder name adds a new GUID in "N" form (32 hex digits, no dashes), so each instance
    ''' gets its own database file; Dispose deletes the folder with everything in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "safhost-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Connect As SAFConnect
    Public ReadOnly Messages As New List(Of String)
    Public Answer As String

    ''' <summary>
    ''' Statements run in the order given, so later ones can use tables made by earlier ones.
    ''' </summary>
    Public Sub New(ParamArray SQL() As String)
        Directory.CreateDirectory(Folder)
        Connect = New SAFConnect(Path.Combine(Folder, "test.db"))
        For Each statement In SQL
            Connect.Run(statement)
        Next
    End Sub

    Public Function Plugin(Name As String, ParamArray Properties() As String) As ISAFImportExportNET
        Dim result = CType(New Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin(), ISAFPluginNET).CreatePlugin(Name)
        result.Callback = Me
        ' SBEProxy is set before the caller's pairs, so a pair named SBEProxy replaces it.
        SAFServFunctions.ParamsValue(result.Properties, "SBEProxy") = New SAFSBEproxy
        For Each pair In Properties
            ' The name ends at the first "=" and the value is the rest, so "Filter=a=b" sets
            ' Filter to "a=b"; a pair with no "=" sets a property named by the whole text to that
            ' same text.
            SAFServFunctions.ParamsValue(result.Properties, pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        Return result
    End Function

    ''' <summary>Exports the records of a type (the given IDs, else all) and returns the file's text, or Nothing without a file.</summary>
    Public Function Export(Plugin As ISAFImportExportNET, Type As String, Optional IDs As Integer() = Nothing, Optional FileName As String = "out.xml") As String
        Dim file As String = Path.Combine(Folder, FileName)
        ' With no IDs the filter is empty and every record of the type is loaded; IDs {3,7} give
        ' "ID IN (3,7)".
        Dim data = Connect.InitObject(Type, "", If(IDs Is Nothing, "", "ID IN (" & String.Join(",", IDs) & ")"))
        ' ExportData runs only if SetOptions returns True.
        If Plugin.SetOptions(data, IDs) Then Plugin.ExportData(data, IDs, file)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    Public Function Value(Plugin As ISAFImportExportNET, Name As String) As Object
        Return SAFServFunctions.ParamsValue(Plugin.Properties, Name)
    End Function

    Public Function Scalar(SQL As String) As Object
        Return Connect.Command(SQL).ExecuteScalar()
    End Function

    Public Function Notify(ID As Integer, What As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
        ' Blank or whitespace-only texts are not recorded.
        If Trim(Text) <> "" Then Messages.Add(Text)
        Return True
    End Function

    Public Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As Object Implements ISAFCallback.MsgBox
        ' Every text is recorded, even an empty one, and 1 is returned whatever the style.
        Messages.Add(Text)
        Return 1
    End Function

    Public Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Text As String) As Boolean Implements ISAFCallback.InputBox
        ' With no Answer set this reports False; otherwise Answer goes into the first key, so
        ' Params must be a SAFParams holding at least one value.
        If Answer Is Nothing Then Return False
        SAFServFunctions.ParamsValue(Params, CType(Params, SAFParams).Values.Keys.First()) = Answer
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The database is disposed first so its file is no longer held open when the folder is
        ' deleted.
        Connect.Db.Dispose()
        Directory.Delete(Folder, True)
    End Sub

End Class
