' Stand-in for the host's params object (Mellaria.SAF.SAFParamsTypeLib): named values, keys
' without case; a value may itself be a params object.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(Name As String) As Boolean
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Public ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function Exists(Name As String) As Boolean Implements ISAFParams.Exists
            Return Values.ContainsKey(Name)
        End Function
    End Class

End Namespace
