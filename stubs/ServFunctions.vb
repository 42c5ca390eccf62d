' Stand-in for the host's service functions (Mellaria.SAF.ServFunctions): params access, stored
' procedure parameters, bank account helpers, SQL literals and small utilities.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        Public Enum ReadMode
            Standard = 0
        End Enum

        ''' <summary>Reads or writes a value under a path of keys; a missing value reads as Nothing.</summary>
        Public Property ParamsValue(Params As ISAFParams, ParamArray Keys() As String) As Object
            Get
                Dim current As Object = Params
                For Each key As String In Keys
                    Dim p As SAFParams = TryCast(current, SAFParams)
                    If p Is Nothing OrElse Not p.Values.TryGetValue(key, current) Then Return Nothing
                Next
                Return current
            End Get
            Set(value As Object)
                Dim p As SAFParams = Params
                For i As Integer = 0 To Keys.Length - 2
                    Dim inner As Object = Nothing
                    If Not p.Values.TryGetValue(Keys(i), inner) OrElse TypeOf inner IsNot SAFParams Then
                        inner = New SAFParams
                        p.Values(Keys(i)) = inner
                    End If
                    p = inner
                Next
                p.Values(Keys(Keys.Length - 1)) = value
            End Set
        End Property

        ''' <summary>One stored-procedure parameter under SPParams/Index.</summary>
        Public Sub AddSPParams(Params As ISAFParams, Index As Integer, Type As Integer, Direction As Integer, Value As Object, Size As Integer)
            Dim key As String = CStr(Index)
            ParamsValue(Params, "SPParams", key, "Type") = Type
            ParamsValue(Params, "SPParams", key, "Direction") = Direction
            ParamsValue(Params, "SPParams", key, "Size") = Size
            ParamsValue(Params, "SPParams", key, "Value") = Value
        End Sub

        Private ReadOnly IbanValidator As New IbanNet.IbanValidator()

        ''' <summary>The account unchanged when it is a valid IBAN, else an empty string.</summary>
        Public Function CheckIBAN(Account As Object) As String
            Dim text As String = If(Account Is Nothing OrElse IsDBNull(Account), "", CStr(Account))
            If IbanValidator.Validate(text).IsValid Then Return text
            Return ""
        End Function

        ''' <summary>The bank code of an IBAN; any other text (a bank name) is returned trimmed.</summary>
        Public Function GetBankCode(AccountOrBankName As Object) As String
            Dim text As String = If(AccountOrBankName Is Nothing OrElse IsDBNull(AccountOrBankName), "", Trim(CStr(AccountOrBankName)))
            Dim iban As IbanNet.Iban = Nothing
            If New IbanNet.IbanParser(IbanNet.Registry.IbanRegistry.Default).TryParse(text, iban) Then
                Return iban.BankIdentifier
            End If
            Return text
        End Function

        ''' <summary>A date literal equal to what the stand-in stores for that date.</summary>
        Public Function SQLDate(Value As Date, Optional Flag1 As Boolean = False, Optional Flag2 As Boolean = False) As String
            Return "'" & Value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        Public Function SQLDouble(Value As Double) As String
            Return Value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function Round(Value As Object, Digits As Integer) As Decimal
            Return Math.Round(CDec(Value), Digits, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>The employee linked to the connection's user, else 0.</summary>
        Public Function GetEmployeeID(Connect As ISAFConnect) As Integer
            Dim rs As ISAFObject = Connect.Parent.InitObject("select IDEREmployee from SAFUser where ID=" & CStr(Connect.UserID))
            If rs.EOF OrElse rs("IDEREmployee") Is Nothing Then Return 0
            Return CInt(rs("IDEREmployee"))
        End Function

        Public Function File2Bin(FileName As String, Mode As ReadMode) As Byte()
            Return IO.File.ReadAllBytes(FileName)
        End Function

    End Module

End Namespace
