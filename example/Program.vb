' The host's part, in short: opens the stand-in database, creates a plug-in through DefaultPlugin,
' hands it a callback and Properties, runs ImportData or SetOptions and ExportData, and prints
' the Properties that come back.
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ScriptProxy

Module Program

    Function Main(args As String()) As Integer
        ' The "list" mode needs only the database and that word, while every other mode needs
        ' database, plug-in, type and file, so "db Inv SDInvoice" fails.
        If args.Length < 2 OrElse (args(1) <> "list" AndAlso args.Length < 4) Then
            Console.WriteLine("usage: Example <database> list | <database> <plug-in> <type> <file> [Name=Value ...]")
            Return 2
        End If
        Dim connect As New SAFConnect(args(0))
        Dim host As ISAFPluginNET = New Mellaria.SAF.SAFEInvoiceImpExpNET.DefaultPlugin
        If args(1) = "list" Then
            For Each info In host.PluginTypes()
                Console.WriteLine(info.ClassName & vbTab & If(info.PluginType = SAFPluginTypeEnum.SAFPluginImportData, "import", "export") & vbTab &
                                  String.Join(",", info.SupportedSAFTypes) & vbTab & info.Description(SAFLanguageEnum.SAFLanguage_ENU))
            Next
            Return 0
        End If

        Dim pairs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In args.Skip(4)
            ' Each key is the text before the first "=" and its value is everything after it. Keys
            ' ignore case and a later duplicate wins. A pair with no "=" gets IndexOf -1, so
            ' "Flag" becomes Flag=Flag.
            pairs(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        Dim language As SAFLanguageEnum = SAFLanguageEnum.SAFLanguage_ENU
        ' The value is prefixed and parsed ignoring case, so "enu" gives SAFLanguage_ENU. An
        ' unknown value makes Enum.Parse throw.
        If pairs.ContainsKey("Language") Then language = [Enum].Parse(GetType(SAFLanguageEnum), "SAFLanguage_" & pairs("Language"), True)
        Dim plugin As ISAFImportExportNET = host.CreatePlugin(args(1), language)
        If plugin Is Nothing Then
            Console.WriteLine("No plug-in " & args(1))
            Return 2
        End If
        plugin.Callback = New ConsoleCallback
        Dim proxy As New SAFSBEproxy
        For Each pair In pairs
            If pair.Key = "SellerID" Then proxy.Values("SellerID") = pair.Value
            ' SellerID goes both to the proxy and to Properties. Language and IDs are used only by
            ' the host.
            If pair.Key <> "Language" AndAlso pair.Key <> "IDs" Then SAFServFunctions.ParamsValue(plugin.Properties, pair.Key) = pair.Value
        Next
        ' This is set after the loop, so any SBEProxy pair given on the command line is replaced
        ' by the proxy.
        SAFServFunctions.ParamsValue(plugin.Properties, "SBEProxy") = proxy

        ' Import or export is decided by finding the PluginTypes entry whose ClassName ends with
        ' the plug-in's own class name. First throws if no entry matches.
        Dim isImport As Boolean = host.PluginTypes().First(Function(info) info.ClassName.EndsWith("." & plugin.GetType().Name)).PluginType = SAFPluginTypeEnum.SAFPluginImportData
        If isImport Then
            If Not pairs.ContainsKey("SAFType") Then SAFServFunctions.ParamsValue(plugin.Properties, "SAFType") = args(2)
            plugin.ImportData(connect, args(3))
        Else
            Dim selection As Object = Nothing
            ' "IDs=5,7" yields the array {5,7} for Selection and the filter "ID IN (5,7)" on the
            ' next line. A non-numeric ID makes CInt throw.
            If pairs.ContainsKey("IDs") Then selection = pairs("IDs").Split(","c).Select(Function(id) CInt(id)).ToArray()
            Dim data As ISAFObject = connect.InitObject(args(2), "", If(selection Is Nothing, "", "ID IN (" & pairs("IDs") & ")"))
            ' ExportData runs only when SetOptions returns True.
            If plugin.SetOptions(data, selection) Then plugin.ExportData(data, selection, args(3))
        End If

        For Each value In CType(plugin.Properties, SAFParams).Values
            Print(value.Key, value.Value)
        Next
        Return 0
    End Function

    Private Sub Print(Name As String, Value As Object)
        ' Strings are IEnumerable, so they are tested first to print on one line. The proxy prints
        ' as "(proxy)".
        If TypeOf Value Is String OrElse Not TypeOf Value Is IEnumerable Then
            Console.WriteLine(Name & " = " & CStr(If(TypeOf Value Is SAFSBEproxy, "(proxy)", Value)))
        ElseIf TypeOf Value Is IDictionary Then
            For Each entry As DictionaryEntry In CType(Value, IDictionary)
                Console.WriteLine(Name & "(" & CStr(entry.Key) & ") = " & CStr(entry.Value))
            Next
        Else
            Dim i As Integer = 0
            For Each item In CType(Value, IEnumerable)
                Console.WriteLine(Name & "(" & i & ") = " & CStr(item))
                i += 1
            Next
        End If
    End Sub

    ''' <summary>The host's callback: prints notices and messages, and asks for a choice on standard input.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback

        Public Function Notify(ID As Integer, What As enuSAFNotifies, Text As String, Value As Object) As Boolean Implements ISAFCallback.Notify
            If Trim(Text) <> "" Then Console.WriteLine(Text)
            ' Returning True lets the export's progress loop go on, because a False from
            ' doProgress cancels it.
            Return True
        End Function

        Public Function MsgBox(ID As Integer, Text As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As Object Implements ISAFCallback.MsgBox
            Console.WriteLine(Text)
            ' Every message gets 1, whatever buttons Style asks for.
            Return 1
        End Function

        Public Function InputBox(ID As Integer, Params As ISAFParams, Style As SAFMsgBoxStyle, Text As String) As Boolean Implements ISAFCallback.InputBox
            ' Only the first key is offered, and its value must be an enumerable list of choices.
            ' The typed answer replaces that list, and an empty line returns False, which the
            ' export treats as cancel.
            Dim key As String = CType(Params, SAFParams).Values.Keys.First()
            Console.WriteLine(Text & " Choose " & key & " (empty cancels):")
            For Each choice In CType(SAFServFunctions.ParamsValue(Params, key), IEnumerable)
                Console.WriteLine("  " & CStr(choice))
            Next
            Dim answer As String = Console.ReadLine()
            If String.IsNullOrEmpty(answer) Then Return False
            SAFServFunctions.ParamsValue(Params, key) = answer
            Return True
        End Function
    End Class

End Module
