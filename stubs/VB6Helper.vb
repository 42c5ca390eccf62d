' Stand-in for the host's VB6 helper module (Mellaria.SAF.VB6Helper): params creation and VB6's
' Format for the formats the plug-ins pass.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.VB6Helper

    Public Module VB6Helper

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        Public Function Vb6Format(Value As Object, Format As String) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
            Select Case Format
                Case "."
                    Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                Case "Fixed"
                    Return CDbl(Value).ToString("0.00")
                Case "YYYYMMDD"
                    Return CDate(Value).ToString("yyyyMMdd")
                Case "ddmmyy"
                    Return CDate(Value).ToString("ddMMyy")
                Case Else
                    ' A date in a number format is its day number, as in VB6.
                    If TypeOf Value Is Date Then Value = CDate(Value).ToOADate()
                    Return CDec(Value).ToString(Format)
            End Select
        End Function

    End Module

End Namespace
