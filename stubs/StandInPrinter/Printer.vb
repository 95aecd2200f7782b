' Stand-in for the RT fiscal printer's web service, which is a device that can't be had here.
' It listens on 127.0.0.1, reads each POSTed SOAP body and answers it from a little state of its
' own: the Z (closure) number, the receipt number, the day's total, the receipts it issued, the
' e-mail copy address and the display text. It answers two forms: "/cgi-bin/fpmate.cgi" (the
' printer elements of 002) and "/hasar<DeviceID>" (the directIO commands of 001).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class Printer
    Implements IDisposable

    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const PrintNs As String = "http://www.epson-pos.com/schemas/2011/03/epos-print"
    Private Const SpgNs As String = "http://www.brarevia.org/Schemas/2001/"
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Private Enum Form
        Fpmate
        Print
        Spg
    End Enum

    Private ReadOnly listener As TcpListener

    ''' <summary>One request as it arrived: request target, Host header and body.</summary>
    Public Class Request
        Public Target, Host, Body As String
    End Class

    Public ReadOnly Received As New List(Of Request)
    Public ReadOnly Property Port As Integer
    Public Property DeviceType As String = "I"
    ''' <summary>The device data the serial command answers: 2+6+2+2 characters.</summary>
    Public Property DeviceData As String = "01" & "000042" & "20" & "99"
    Public Property ZNumber As Integer = 1
    Public Property ReceiptNumber As Integer = 0
    Public Property DayTotal As Decimal = 0
    Public ReadOnly Issued As New HashSet(Of String)
    Public Property Email As String = String.Empty
    Public Property Display As String = String.Empty

    ''' <summary>Starts listening on 127.0.0.1 at the port; 0 takes a free one.</summary>
    Public Sub New(iPort As Integer)
        listener = New TcpListener(IPAddress.Loopback, iPort)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

    Private Sub Listen()
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Serve(stream)
                End Using
            Loop
        Catch ex As SocketException
            ' Stop() ends the wait for the next connection.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(stream As Stream)
        Dim head As New StringBuilder()
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return
            head.Append(ChrW(b))
        Loop
        Dim lines() As String = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In lines.Skip(1)
            headers(line.Substring(0, line.IndexOf(":"c))) = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Next
        Dim body(If(headers.ContainsKey("Content-Length"), CInt(headers("Content-Length")), 0) - 1) As Byte
        Dim read As Integer = 0
        Do While read < body.Length
            Dim n As Integer = stream.Read(body, read, body.Length - read)
            If n = 0 Then Exit Do
            read += n
        Loop
        Dim req As New Request With {.Target = lines(0).Split(" "c)(1), .Host = If(headers.ContainsKey("Host"), headers("Host"), ""), .Body = Encoding.UTF8.GetString(body)}
        Received.Add(req)

        Dim status As String = "200 OK"
        Dim reply As String
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(req.Body)
            If req.Target.Contains("/cgi-bin/fpmate.cgi") Then
                reply = AnswerFpmate(doc)
            ElseIf req.Target.Contains("/hasar") Then
                reply = AnswerHasar(doc)
            Else
                status = "404 Not Found"
                reply = String.Empty
            End If
        Catch ex As XmlException
            status = "400 Bad Request"
            reply = ex.Message
        End Try
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
        Dim header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(header, 0, header.Length)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>The printer elements of 002, answered as soapenv:Envelope/soapenv:Body/response.</summary>
    Private Function AnswerFpmate(doc As XmlDocument) As String
        Dim command As XmlElement = CType(doc.DocumentElement.SelectSingleNode("*/*/*"), XmlElement)
        Select Case If(command Is Nothing, String.Empty, command.LocalName)
            Case "beginFiscalReceipt"
                Return Receipt(Form.Fpmate, doc, "d/M/yyyy", "H:mm")
            Case "printRecMessage"
                Dim parts() As String = command.GetAttribute("message").Split(" "c)
                Return Void(Form.Fpmate, parts(0) = "VOID", String.Join("-", parts.Skip(1).Take(2)))
            Case "printZReport", "printXZReport"
                Return Report(Form.Fpmate, True)
            Case "printXReport"
                Return Report(Form.Fpmate, False)
            Case "displayText"
                Display = command.GetAttribute("data")
                Return Reply(Form.Fpmate, True, String.Empty, "lastCommand", command.LocalName)
            Case "openDrawer", "resetPrinter"
                Return Reply(Form.Fpmate, True, String.Empty, "lastCommand", command.LocalName)
            Case "queryPrinterStatus"
                Return RealTimeStatus(Form.Fpmate)
            Case "getDate"
                Return DateReply(Form.Fpmate)
            Case "directIO"
                Dim data As String = command.GetAttribute("data")
                Select Case command.GetAttribute("command")
                    Case "3217"
                        Return Reply(Form.Fpmate, True, String.Empty, "lastCommand", "3217", "responseCommand", "3217", "responseData", DeviceData)
                    Case "1146"
                        ' operator(2) "00" flag "00" address(64) spaces(64)
                        Email = If(data.Substring(4, 1) = "1", data.Substring(7, 64).Trim(), String.Empty)
                        Return Reply(Form.Fpmate, True, String.Empty, "lastCommand", "1146", "responseCommand", "1146")
                End Select
        End Select
        Return Reply(Form.Fpmate, False, "UNKNOWN_COMMAND")
    End Function

    ''' <summary>The directIO commands of 001 inside its printerCommand (the printer namespace),
    ''' answered as s:Envelope/s:Body/response in that namespace, or as spg:Response for the serial
    ''' and e-mail commands. Sale lines whose total is not among them are refused.</summary>
    Private Function AnswerHasar(doc As XmlDocument) As String
        Dim ios As XmlNodeList = doc.GetElementsByTagName("directIO", PrintNs)
        For Each io As XmlElement In ios
            If io.GetAttribute("command") = "1790" Then
                Dim data As String = io.GetAttribute("data")
                If Not data.Contains("<receiptData>") Then Return Receipt(Form.Print, doc, String.Empty, "yyyy-MM-dd'T'HH:mm:ss")
                Dim fragment As New XmlDocument()
                fragment.LoadXml("<v>" & data.Substring(data.IndexOf("<"c)) & "</v>")
                Return Void(Form.Print, True, fragment.SelectSingleNode("v/receiptData").InnerText)
            End If
        Next
        If doc.GetElementsByTagName("printRecItem", PrintNs).Count > 0 Then Return Reply(Form.Print, False, "RECEIPT_NOT_CLOSED")
        If ios.Count = 0 Then Return Reply(Form.Print, False, "UNKNOWN_COMMAND")
        Dim first As XmlElement = CType(ios(0), XmlElement)
        Dim fields() As String = first.GetAttribute("data").Split(","c)
        If first.GetAttribute("command") = "1000" AndAlso fields.Length > 2 Then
            Display = String.Join(",", fields.Skip(2))
            Return Reply(Form.Print, True, String.Empty, "lastcommand", "1000")
        End If
        If first.GetAttribute("command") <> "1100" OrElse fields.Length < 2 Then Return Reply(Form.Print, False, "UNKNOWN_COMMAND")
        Select Case fields(1)
            Case "21", "13"
                Return Report(Form.Print, True)
            Case "39"
                Return Report(Form.Print, False)
            Case "17", "10"
                Return Reply(Form.Print, True, String.Empty, "lastcommand", "1100," & fields(1), "cpurel", State())
            Case "20"
                Return RealTimeStatus(Form.Print)
            Case "19"
                Return Reply(Form.Spg, True, String.Empty, "LastCommand", "1100,19", "ResponseCommand", "19", "ResponseData", DeviceData)
            Case "18"
                Return DateReply(Form.Print)
        End Select
        If fields(1).StartsWith("5") AndAlso fields(1).Length >= 8 Then
            ' "5" operator(2) "00" flag "00" address(64) spaces(64)
            Email = If(fields(1).Substring(5, 1) = "3", fields(1).Substring(8).Trim(), String.Empty)
            Return Reply(Form.Spg, True, String.Empty, "LastCommand", "1100,5", "ResponseCommand", "5")
        End If
        Return Reply(Form.Print, False, "UNKNOWN_COMMAND")
    End Function

    ''' <summary>Adds up the sale lines less the refund lines; a receipt with neither is refused.</summary>
    Private Function Receipt(f As Form, doc As XmlDocument, dateFormat As String, timeFormat As String) As String
        Dim amount As Decimal = 0
        Dim lines As Integer = 0
        For Each kind As String In {"printRecItem", "printRecRefund"}
            For Each line As XmlElement In doc.GetElementsByTagName(kind)
                Dim value As Decimal = CInt(line.GetAttribute("quantity")) * Decimal.Parse(line.GetAttribute("unitPrice"), Inv)
                amount += If(kind = "printRecRefund", -value, value)
                lines += 1
            Next
        Next
        If lines = 0 Then Return Reply(f, False, "EMPTY_RECEIPT", "printerStatus", State())
        ReceiptNumber += 1
        DayTotal += amount
        Issued.Add(ZNumber & "-" & ReceiptNumber)
        Dim now As Date = Date.Now
        Return Reply(f, True, String.Empty, "lastCommand", "endFiscalReceipt", "printerStatus", State(),
                     "fiscalReceiptNumber", ReceiptNumber.ToString(), "fiscalReceiptAmount", amount.ToString(Inv),
                     "fiscalReceiptDate", If(dateFormat = String.Empty, String.Empty, now.ToString(dateFormat, Inv)),
                     "fiscalReceiptTime", now.ToString(timeFormat, Inv), "zRepNumber", ZNumber.ToString())
    End Function

    ''' <summary>Succeeds only for "zzzz-nnnn" of a receipt this stand-in issued.</summary>
    Private Function Void(f As Form, wellFormed As Boolean, number As String) As String
        Dim parts() As String = number.Split("-"c)
        Dim z, n As Integer
        If wellFormed AndAlso parts.Length = 2 AndAlso Integer.TryParse(parts(0), z) AndAlso Integer.TryParse(parts(1), n) AndAlso Issued.Contains(z & "-" & n) Then
            Return Reply(f, True, String.Empty, "lastCommand", "void", "printerStatus", State())
        End If
        Return Reply(f, False, "UNKNOWN_RECEIPT", "printerStatus", State())
    End Function

    ''' <summary>Answers the Z number and the day's total; a closure then starts a new day.</summary>
    Private Function Report(f As Form, closure As Boolean) As String
        Dim answer As String
        If f = Form.Fpmate Then
            answer = Reply(f, True, String.Empty, "printerStatus", State(), "zRepNumber", ZNumber.ToString(), "dailyAmount", DayTotal.ToString(Inv))
        Else
            answer = Reply(f, True, String.Empty, "PrinterStatus", State(), "ZRepNumber", ZNumber.ToString(), "DailyAmount", DayTotal.ToString(Inv))
        End If
        If closure Then
            ZNumber += 1
            ReceiptNumber = 0
            DayTotal = 0
        End If
        Return answer
    End Function

    Private Function RealTimeStatus(f As Form) As String
        Dim names() As String = {"rtType", "rtMainStatus", "rtSubStatus", "rtDailyOpen", "rtNoWorkingPeriod", "rtFileToSend", "rtOldFileToSend", "rtFileRejected", "rtExpiryCD", "rtExpiryCA", "rtTrainingMode", "rtUpgradeResult"}
        Dim values() As String = {DeviceType, "02", If(ReceiptNumber > 0, "08", "07"), If(ReceiptNumber > 0, "1", "0"), "0", ReceiptNumber.ToString(), "0", "0", Date.Today.AddYears(1).ToString("yyyyMMdd"), Date.Today.AddYears(1).ToString("yyyyMMdd"), "0", "0"}
        Dim fields As New List(Of String)
        For i As Integer = 0 To names.Length - 1
            fields.Add(If(f = Form.Print, names(i).ToLowerInvariant(), names(i)))
            fields.Add(values(i))
        Next
        Return Reply(f, True, String.Empty, fields.ToArray())
    End Function

    Private Function DateReply(f As Form) As String
        Dim now As Date = Date.Now
        Return Reply(f, True, String.Empty, "day", now.Day.ToString(), "month", now.Month.ToString(), "year", now.Year.ToString(), "hour", now.Hour.ToString(), "minute", now.Minute.ToString())
    End Function

    ''' <summary>Whether the fiscal day has receipts.</summary>
    Private Function State() As String
        Return If(ReceiptNumber > 0, "open", "closed")
    End Function

    ''' <summary>Writes the reply envelope; fields are name and value pairs.</summary>
    Private Function Reply(f As Form, success As Boolean, code As String, ParamArray fields() As String) As String
        Dim inner As New StringBuilder()
        For i As Integer = 0 To fields.Length - 2 Step 2
            inner.AppendFormat("<{0}{1}>{2}</{0}{1}>", If(f = Form.Spg, "spg:", String.Empty), fields(i), SecurityElement.Escape(fields(i + 1)))
        Next
        Dim attributes As String = String.Format("success=""{0}"" code=""{1}"" status=""{2}""", success.ToString().ToLowerInvariant(), code, State())
        Select Case f
            Case Form.Fpmate
                Return "<soapenv:Envelope xmlns:soapenv=""" & SoapNs & """><soapenv:Body><response " & attributes & "><addInfo>" & inner.ToString() & "</addInfo></response></soapenv:Body></soapenv:Envelope>"
            Case Form.Print
                Return "<s:Envelope xmlns:s=""" & SoapNs & """><s:Body><response xmlns=""" & PrintNs & """ " & attributes & ">" & inner.ToString() & "</response></s:Body></s:Envelope>"
            Case Else
                Return "<soapenv:Envelope xmlns:soapenv=""" & SoapNs & """><soapenv:Body><spg:Response xmlns:spg=""" & SpgNs & """ " & attributes & ">" & inner.ToString() & "</spg:Response></soapenv:Body></soapenv:Envelope>"
        End Select
    End Function

End Class
