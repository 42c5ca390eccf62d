Imports System.IO

''' <summary>
''' Tests for POSReportImp, which reads a card-payment report and writes one line per transaction to
''' an .err file next to it.
''' </summary>
Public Class POSReportImpTests

    ''' <summary>
    ''' Terminal T1 has one batch with two transactions, and T2 has one batch with one transaction
    ''' whose value date can be replaced. Root lets a test drop the per_end attribute.
    ''' </summary>
    Private Shared Function Report(Optional SecondDate As String = "2026-12-10", Optional Root As String = "<posreport per_end=""2026-12-10"">") As String
        Return Root & "<company><name>Our</name><outlet>" &
            "<terminal><id>T1</id><batch><value_date>2026-12-09</value_date><card_group><transaction><stan>001</stan><fee_amount>0.5</fee_amount><ret_ref_nr>R1</ret_ref_nr><paym_amount>12.5</paym_amount><paym_currency>EUR</paym_currency></transaction>" &
            "<transaction><stan>002</stan><fee_amount>1</fee_amount><ret_ref_nr>R2</ret_ref_nr><paym_amount>40</paym_amount><paym_currency>EUR</paym_currency></transaction></card_group></batch></terminal>" &
            "<terminal><id>T2</id><batch><value_date>" & SecondDate & "</value_date><card_group><transaction><stan>003</stan><fee_amount>0.25</fee_amount><ret_ref_nr>R3</ret_ref_nr><paym_amount>7.1</paym_amount><paym_currency>EUR</paym_currency></transaction></card_group></batch></terminal>" &
            "</outlet></company></posreport>"
    End Function

    ''' <summary>
    ''' Returns the text of the .err file, or Nothing when the import leaves no such file.
    ''' </summary>
    Private Shared Function Import(Host As TestHost, Name As String, Content As String) As String
        Dim file As String = Path.Combine(Host.Folder, Name)
        IO.File.WriteAllText(file, Content)
        Host.Plugin("POSReportImp").ImportData(Host.Connect, file)
        Return If(IO.File.Exists(file & ".err"), IO.File.ReadAllText(file & ".err"), Nothing)
    End Function

    <Fact>
    Public Sub EachCardTransactionBecomesALineOfTheLogFile()
        Using host = New TestHost()
            ' This is a leftover .err file from an earlier run; the assert shows it is replaced
            ' rather than appended to.
            File.WriteAllText(Path.Combine(host.Folder, "report.xml.err"), "older run" & vbCrLf)
            Dim lines = Import(host, "report.xml", Report()).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Each line holds the batch value date, stan, fee and payment amount with two
            ' decimals, terminal ID, ret_ref_nr and currency. The date comes from CStr of the
            ' date, so it follows the current culture.
            Assert.Equal({"; C; " & CStr(#12/9/2026#) & "; 001; ; 0.50;T1; R1; 12.50;EUR", "; C; " & CStr(#12/9/2026#) & "; 002; ; 1.00;T1; R2; 40.00;EUR", "; C; " & CStr(#12/10/2026#) & "; 003; ; 0.25;T2; R3; 7.10;EUR"}, lines)
            Assert.Empty(host.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub BrokenFilesAreReportedThroughTheCallback()
        Using host = New TestHost()
            ' A root without per_end, text that is not XML, and a .txt file name each leave no
            ' .err file.
            Assert.Null(Import(host, "noend.xml", Report(Root:="<posreport>")))
            Assert.Null(Import(host, "broken.xml", "not xml"))
            Assert.Null(Import(host, "report.txt", Report()))
            ' The batch with an unparsable date is dropped, leaving only T1's two lines.
            Assert.Equal(2, Import(host, "baddate.xml", Report(SecondDate:="not a date")).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
            ' The four calls add four Err_BankImport messages, three of which are the load
            ' failure.
            Assert.Equal(4, host.Messages.Where(Function(m) m.StartsWith("Err_BankImport")).Count())
            Assert.Equal(3, host.Messages.Where(Function(m) m.Contains("Invalid XML file. Cannot load.")).Count())
        End Using
    End Sub

End Class
