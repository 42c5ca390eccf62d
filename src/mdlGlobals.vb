' Holds shared settings as public module fields that any code in the project can read and change;
' nothing here sets them, so the Booleans start False and the strings Nothing.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET

Module mdlGlobals

    '-------------------------------------------------------------------------
    ' Model presets
    '-------------------------------------------------------------------------
    Public tRegistersFromSourceDoc As Boolean
    Public tRowsFromSourceDoc      As Boolean
    Public tINSERTRegisters        As String
    Public tSELECTRegistersD       As String
    Public tSELECTRegistersR       As String

    Public g_ELMOEInvoice As Boolean

End Module
