''' <summary>
''' Turns the XML text of a SOAP reply from a fiscal printer into three read-only result objects: a
''' status reply, a fiscal receipt reply and a printer clock reply. Each class does all its parsing
''' in its constructor, so every property is set once there and never changes afterwards. The
''' envelope and response prefixes are bound to namespaces before any XPath query runs. Missing
''' nodes become Nothing, empty text or zero instead of raising errors. The classes share no state,
''' and each keeps its own copy of the small null-tolerant reading helpers.
''' </summary>
Friend Class PrinterStatusResponse

    Public ReadOnly Property success As Boolean
    Public ReadOnly Property code As String
    Public ReadOnly Property status As String
    Public ReadOnly Property lastCommand As String
    Public ReadOnly Property printerStatus As String

    ''' <summary>
    ''' Being private, this stops code from creating an instance without a reply to parse.
    ''' </summary>
    Private Sub New()
        'non definita
    End Sub

    Friend Sub New(xmlResponse As String)
        Dim doc As New Xml.XmlDocument
        ' LoadXml throws an XmlException on text that is not well-formed, so a bad reply fails
        ' here before any property is set.
        doc.LoadXml(xmlResponse)
        Dim nsmgr As New Xml.XmlNamespaceManager(doc.NameTable)
        ' XPath needs its prefixes mapped through the namespace manager. The prefixes "p" and "s"
        ' belong only to these queries, so the prefixes used in the reply itself do not matter.
        nsmgr.AddNamespace("p", "http://www.epson-pos.com/schemas/2011/03/epos-print")
        nsmgr.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        ' SelectSingleNode gives Nothing when the envelope, body or response element is absent.
        ' The helpers below accept that and return Nothing or empty text.
        Dim xmlResponseNode As Xml.XmlElement = doc.SelectSingleNode("/s:Envelope/s:Body/p:response", nsmgr)
        success = CBool(SafeGetElementAttribute(xmlResponseNode, "success"))
        code = SafeGetElementAttribute(xmlResponseNode, "code")
        status = SafeGetElementAttribute(xmlResponseNode, "status")
        lastCommand = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:lastCommand", nsmgr))
        printerStatus = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:printerStatus", nsmgr))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the element is missing. When the element exists but lacks the
    ''' attribute, GetAttribute returns an empty string, so the two cases can be told apart.
    ''' </summary>
    Private Function SafeGetElementAttribute(xn As Xml.XmlElement, attrName As String) As String
        Dim retVal As String = Nothing
        If xn IsNot Nothing Then
            retVal = xn.GetAttribute(attrName)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' A missing element gives an empty string, never Nothing, so callers can test with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Private Function SafeGetNodeContent(xn As Xml.XmlElement) As String
        Dim retVal As String = String.Empty
        If xn IsNot Nothing Then
            retVal = xn.InnerText
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Joins the non-empty parts among printerStatus and code with "; ", for example
    ''' "printerStatus=X; code=Y". It returns an empty string when both are empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim retVal As String = String.Empty
        If Not String.IsNullOrEmpty(printerStatus) Then
            If Not String.IsNullOrEmpty(retVal) Then retVal &= "; "
            retVal &= "printerStatus=" & printerStatus
        End If
        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(retVal) Then retVal &= "; "
            retVal &= "code=" & code
        End If
        Return retVal
    End Function
End Class

Friend Class FiscalReceiptResponse

    Public ReadOnly Property success As Boolean
    Public ReadOnly Property code As String
    Public ReadOnly Property status As String
    Public ReadOnly Property lastCommand As String
    Public ReadOnly Property printerStatus As String
    Public ReadOnly Property fiscalReceiptNumber As String
    Public ReadOnly Property fiscalReceiptAmount As Decimal
    Public ReadOnly Property fiscalReceiptDateTime As Date?
    Public ReadOnly Property zRepNumber As String

    Private Sub New()
        'non definita
    End Sub

    ''' <summary>
    ''' dateFormat is the exact pattern used to parse the receipt date and time joined by a single
    ''' space. It must therefore contain a space between its date and time parts.
    ''' </summary>
    Friend Sub New(xmlResponse As String, dateFormat As String)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xmlResponse)
        Dim nsmgr As New Xml.XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("p", "http://www.epson-pos.com/schemas/2011/03/epos-print")
        nsmgr.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        Dim xmlResponseNode As Xml.XmlElement = doc.SelectSingleNode("/s:Envelope/s:Body/p:response", nsmgr)
        success = CBool(SafeGetElementAttribute(xmlResponseNode, "success"))
        code = SafeGetElementAttribute(xmlResponseNode, "code")
        status = SafeGetElementAttribute(xmlResponseNode, "status")
        lastCommand = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:lastCommand", nsmgr))
        printerStatus = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:printerStatus", nsmgr))
        fiscalReceiptNumber = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:fiscalReceiptNumber", nsmgr))
        fiscalReceiptAmount = SafeGetNodeDecimalContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:fiscalReceiptAmount", nsmgr))
        ' The date and time arrive in separate nodes. They are read as text first, so a missing
        ' node reaches the converter as an empty string.
        fiscalReceiptDateTime = SafeConvertDateTime(
            SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:fiscalReceiptDate", nsmgr)),
            SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:fiscalReceiptTime", nsmgr)),
            dateFormat
        )
        zRepNumber = SafeGetNodeContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:zRepNumber", nsmgr))
    End Sub

    Private Function SafeGetElementAttribute(xn As Xml.XmlElement, attrName As String) As String
        Dim retVal As String = Nothing
        If xn IsNot Nothing Then
            retVal = xn.GetAttribute(attrName)
        End If
        Return retVal
    End Function

    Private Function SafeGetNodeContent(xn As Xml.XmlElement) As String
        Dim retVal As String = String.Empty
        If xn IsNot Nothing Then
            retVal = xn.InnerText
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' A missing or empty amount gives 0, the default Decimal, so a zero amount cannot be told
    ''' apart from an absent one. The text is read in the invariant culture, as the device writes
    ''' it with a point, whatever the thread's culture.
    ''' </summary>
    Private Function SafeGetNodeDecimalContent(xn As Xml.XmlElement) As Decimal
        Dim retVal As Decimal = Nothing
        If xn IsNot Nothing Then
            If Not String.IsNullOrEmpty(xn.InnerText) Then
                retVal = Decimal.Parse(xn.InnerText, Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        Return retVal
    End Function


    Private Function SafeConvertDateTime(fiscalReceiptDate As String, fiscalReceiptTime As String, dateFormat As String) As Date
        Try
            ' This is the normal path. With date "D" and time "T1", the parsed text is "D T1",
            ' matched exactly against dateFormat in the invariant culture.
            If Not String.IsNullOrEmpty(fiscalReceiptDate) Then
                Return Date.ParseExact(fiscalReceiptDate & " " & fiscalReceiptTime, dateFormat, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            ElseIf Not String.IsNullOrEmpty(fiscalReceiptTime) Then
                ' Without a date, the time node is taken as a combined date-time with a "T"
                ' separator. CDate then reads it in the current culture, not the invariant one.
                Return CDate(fiscalReceiptTime.Replace("T", " "))
            Else
                ' When both values are empty, the receipt time becomes the moment of parsing, not
                ' a time the printer reported.
                Return Now()
            End If
        Catch ex As Exception
            ' The raw date, time and format go into the message so a rejected reply can be
            ' diagnosed. The original exception is kept only as text.
            Throw New Exception("Response error: invalid response (date, time, format): " & fiscalReceiptDate & " " & fiscalReceiptTime & " " & dateFormat & " - " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The key exists only for a successful reply that carries both numbers; otherwise it is empty.
    ''' Each number is padded to four digits, so zRepNumber "12" and fiscalReceiptNumber "7" give
    ''' "0012-0007". PadLeft never shortens, so "12345" stays five characters.
    ''' </summary>
    Public Function GetFiscalReceiptKey() As String
        If success Then
            If Not String.IsNullOrEmpty(zRepNumber) Then
                If Not String.IsNullOrEmpty(fiscalReceiptNumber) Then
                    Return zRepNumber.PadLeft(4, "0"c) & "-" & fiscalReceiptNumber.PadLeft(4, "0"c)
                End If
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the same text as the status reply's ToString, from printerStatus and code only.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim retVal As String = String.Empty
        If Not String.IsNullOrEmpty(printerStatus) Then
            If Not String.IsNullOrEmpty(retVal) Then retVal &= "; "
            retVal &= "printerStatus=" & printerStatus
        End If
        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(retVal) Then retVal &= "; "
            retVal &= "code=" & code
        End If
        Return retVal
    End Function
End Class

Friend Class PrinterDateTimeResponse

    Public ReadOnly Property success As Boolean
    Public ReadOnly Property code As String
    ''' <summary>
    ''' The brackets escape the name, so this is an ordinary property called status.
    ''' </summary>
    Public ReadOnly Property [status] As String
    Public ReadOnly Property day As Integer
    Public ReadOnly Property month As Integer
    Public ReadOnly Property year As Integer
    Public ReadOnly Property hour As Integer
    Public ReadOnly Property minute As Integer

    Private Sub New()
        'non definita
    End Sub

    Friend Sub New(xmlResponse As String)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xmlResponse)
        Dim nsmgr As New Xml.XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("p", "http://www.epson-pos.com/schemas/2011/03/epos-print")
        nsmgr.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        Dim xmlResponseNode As Xml.XmlElement = doc.SelectSingleNode("/s:Envelope/s:Body/p:response", nsmgr)
        success = CBool(SafeGetElementAttribute(xmlResponseNode, "success"))
        code = SafeGetElementAttribute(xmlResponseNode, "code")
        [status] = SafeGetElementAttribute(xmlResponseNode, "status")
        ' Each clock field comes from its own child node. A missing node leaves the field at 0.
        day = SafeGetNodeIntegerContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:day", nsmgr))
        month = SafeGetNodeIntegerContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:month", nsmgr))
        year = SafeGetNodeIntegerContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:year", nsmgr))
        hour = SafeGetNodeIntegerContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:hour", nsmgr))
        minute = SafeGetNodeIntegerContent(doc.SelectSingleNode("/s:Envelope/s:Body/p:response/p:minute", nsmgr))
    End Sub

    Private Function SafeGetElementAttribute(xn As Xml.XmlElement, attrName As String) As String
        Dim retVal As String = Nothing
        If xn IsNot Nothing Then
            retVal = xn.GetAttribute(attrName)
        End If
        Return retVal
    End Function

    Private Function SafeGetNodeContent(xn As Xml.XmlElement) As String
        Dim retVal As String = String.Empty
        If xn IsNot Nothing Then
            retVal = xn.InnerText
        End If
        Return retVal
    End Function

    Private Function SafeGetNodeIntegerContent(xn As Xml.XmlElement) As Integer
        Dim retVal As Integer = 0
        If xn IsNot Nothing Then
            ' Val reads only the leading numeric part of the text. For example "08" gives 8, "12x"
            ' gives 12, and empty or non-numeric text gives 0.
            retVal = CInt(Val(xn.InnerText))
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' Unlike the other replies, only the code is reported, since this reply carries no
    ''' printerStatus.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim retVal As String = String.Empty
        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(retVal) Then retVal &= "; "
            retVal &= "code=" & code
        End If
        Return retVal
    End Function

    Public Function ToDateTime() As Date
        ' Seconds are always set to zero. When a node was missing, day or month is 0, which the
        ' Date constructor rejects with an ArgumentOutOfRangeException.
        Return New Date(year, month, day, hour, minute, 0)
    End Function

End Class
