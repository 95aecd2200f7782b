' The drivers' caller: RtExample 001|002 ADDRESS [--ip IP] COMMAND [ARGS] [OPTIONS]
' makes the chosen driver's public calls against the printer at ADDRESS and prints what comes
' back, or the exception's message. Both drivers have the same public calls, so one late-bound
' object serves either.
Imports System.Globalization

Module Program

    Private Const Usage As String = "RtExample 001|002 ADDRESS [--ip IP] COMMAND" & vbLf &
        "  display TEXT" & vbLf &
        "  receipt PAID LINE... [--lottery CODE] [--abbuono AMOUNT] [--email ADDRESS] [--payment Contante|Assegno|Elettronico|Ticket|Credito|AltroPagamento] [--collected]" & vbLf &
        "      LINE is description;quantity;price;vat (a negative quantity is a refund) or a text line" & vbLf &
        "  zreport | xreport | xzreport | drawer | type | date" & vbLf &
        "  serial TYPE | reset [--clear-email] | void NUMBER yyyy-MM-dd SERIAL"

    <STAThread>
    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)
        Dim words As New List(Of String)
        ' Any "--" word except the two flags takes the next argument as its value, so "--email
        ' a@b" stores "a@b" and skips it. A repeated option keeps its last value. A trailing "--x"
        ' with no value falls through into words.
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--collected" OrElse args(i) = "--clear-email" Then
                options(args(i)) = String.Empty
            ElseIf args(i).StartsWith("--") AndAlso i + 1 < args.Length Then
                options(args(i)) = args(i + 1)
                i += 1
            Else
                words.Add(args(i))
            End If
        Next
        ' Driver, address and command are the minimum; anything less, or an unknown driver code,
        ' prints usage and exits 2.
        If words.Count < 3 OrElse (words(0) <> "001" AndAlso words(0) <> "002") Then
            Console.WriteLine(Usage)
            Return 2
        End If
        ' An empty IP makes the driver post straight to ADDRESS instead of going through it as a
        ' proxy.
        Dim ip As String = If(options.ContainsKey("--ip"), options("--ip"), String.Empty)
        Dim printer As Object
        If words(0) = "001" Then
            ' The driver may show a modal form, which is why Main runs on an STA thread.
            printer = New EpsonRT20.EpsonRT(words(1), ip)
        Else
            printer = New Global.EpsonRT.EpsonRT(words(1), ip)
        End If

        Try
            ' A missing positional argument such as words(3) throws ArgumentOutOfRangeException
            ' here. It is reported through the Catch with exit 1, not as usage.
            Select Case words(2)
                Case "display"
                    Console.WriteLine(printer.VisualizzaDisplay(words(3)))
                Case "receipt"
                    ' Words 0 to 3 are driver, address, command and PAID, so every later word is a
                    ' receipt line. "Caffe;2;1.20;1" becomes a sale of 2 at 1.20 with VAT 1. A
                    ' word with any other number of semicolons is printed as text.
                    For Each line As String In words.Skip(4)
                        Dim f() As String = line.Split(";"c)
                        If f.Length = 4 Then
                            printer.AggiungiRiga(f(0), CInt(f(1)), Decimal.Parse(f(2), CultureInfo.InvariantCulture), CInt(f(3)))
                        Else
                            printer.AggiungiTesto(line)
                        End If
                    Next
                    ' The enum type is taken from the live property, so the name must match a
                    ' member exactly or Parse throws.
                    If options.ContainsKey("--payment") Then printer.Pagamento = [Enum].Parse(printer.Pagamento.GetType(), options("--payment"))
                    ' Always assigned, so leaving out the flag sets it to False rather than
                    ' keeping a previous value.
                    printer.PagamentoElettronicoRiscosso = options.ContainsKey("--collected")
                    ' Under Mono, 002's trial box would install its context on this thread, and the
                    ' driver's web request, which waits on this thread, could then never complete.
                    If words(0) = "002" Then System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
                    ' Absent options fall back to no lottery code, an abbuono of "0" and no
                    ' e-mail.
                    Console.WriteLine(printer.StampaScontrino(If(options.ContainsKey("--lottery"), options("--lottery"), String.Empty),
                                                             Decimal.Parse(words(3), CultureInfo.InvariantCulture),
                                                             Decimal.Parse(If(options.ContainsKey("--abbuono"), options("--abbuono"), "0"), CultureInfo.InvariantCulture),
                                                             If(options.ContainsKey("--email"), options("--email"), String.Empty)))
                Case "zreport"
                    Console.WriteLine(printer.StampaRapportoChiusuraGiornaliera())
                Case "xreport"
                    Console.WriteLine(printer.StampaRapportoFinanziario())
                Case "xzreport"
                    Console.WriteLine(printer.StampaRapportoFinanziarioChiusuraGiornaliera())
                Case "drawer"
                    printer.AperturaCassetto()
                    ' The drawer call returns nothing, so "OK" stands for success.
                    Console.WriteLine("OK")
                Case "type"
                    Console.WriteLine(printer.GetTipoDispositivo())
                Case "serial"
                    Console.WriteLine(printer.GetNumeroSeriale(words(3)))
                Case "reset"
                    printer.ResetStampante(options.ContainsKey("--clear-email"))
                    Console.WriteLine("OK")
                Case "void"
                    Console.WriteLine(printer.AnnulloScontrino(words(3), Date.ParseExact(words(4), "yyyy-MM-dd", CultureInfo.InvariantCulture), words(5)))
                Case "date"
                    Console.WriteLine(printer.GetData())
                Case Else
                    Console.WriteLine(Usage)
                    Return 2
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
