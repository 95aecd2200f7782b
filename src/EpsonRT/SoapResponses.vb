' Turns a device's XML reply text into read-only result objects, one class per command reply. Each
' constructor loads the whole reply into an XmlDocument and reads success, code and status as
' attributes of the first response element. It then reads the children of response/addInfo as
' text, and every value is fixed once construction ends. Each class carries its own copies of
' small readers that tolerate missing elements, so an absent element gives an empty string or zero
' rather than an error. Helper methods then derive display text, amounts, dates, receipt numbers
' or a serial from the stored fields.
Imports System.Xml

''' <summary>
''' Risposta di soap:Body con "RT_PrintReport"
''' </summary>
''' <remarks>
''' MODALITA ESCLUSIVA SLAVE con JOURNAL
''' </remarks>
Friend Class SoapPrintReportResponse
    ''' <summary>
    ''' Values are assigned only inside the Friend constructor, through the underscore backing
    ''' fields of these ReadOnly auto-properties, so an instance never changes after it is built.
    ''' </summary>
    Public ReadOnly Property success As Boolean 'Indica se il comando è andato a buon fine
    Public ReadOnly Property code As String 'Riporta l'ultimo errore sull'ultimo comando o eventualmente sui precedenti
    Public ReadOnly Property status As String 'Indica un breve resoconto sullo stato della stampante
    Public ReadOnly Property lastCommand As String 'Ultimo comando inviato alla stampante
    Public ReadOnly Property printerStatus As String 'Stato della stampante
    Public ReadOnly Property zRepNumber As String 'Numero di chiusura fiscale giornaliera
    Public ReadOnly Property dailyAmount As String 'Ovvero l’importo totale del report giornaliero emesso precedentemente

    ''' <summary>
    ''' Blocks creating an instance without reply text, so the Friend constructor that takes the
    ''' reply is the only way to build one.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Parses sResponse in one pass. LoadXml throws on text that is not well-formed XML, and
    ''' nothing here catches it, so the caller receives that exception.
    ''' </summary>
    Friend Sub New(ByVal sResponse As String)
        Dim oXMLDoc As New Xml.XmlDocument
        ' With XmlResolver set to Nothing, the document does not fetch external DTDs or entities
        ' while loading.
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(sResponse)

        ' *** create namespace manager/table
        Dim oNsMan As XmlNamespaceManager = New XmlNamespaceManager(oXMLDoc.NameTable)
        oNsMan.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        oNsMan.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Response
        Dim oResponse As Xml.XmlElement = DirectCast(oXMLDoc.SelectSingleNode("//response"), Xml.XmlElement)
        ' "//response" picks the first element named response at any depth. If that element is
        ' absent, GetAttribute returns Nothing for all three attributes; if it is present but
        ' lacks an attribute, XmlElement.GetAttribute gives an empty string. success is converted
        ' with VB's CBool, which accepts text such as "true" or "false".
        _success = CBool(Me.GetAttribute(oResponse, "success"))
        _code = GetAttribute(oResponse, "code")
        _status = GetAttribute(oResponse, "status")

        ' addInfo
        _lastCommand = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/lastCommand"), Xml.XmlElement))
        ' These addInfo children, like lastCommand above, become an empty string when missing,
        ' unlike the attributes above, which can be Nothing.
        _printerStatus = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/printerStatus"), Xml.XmlElement))
        _zRepNumber = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/zRepNumber"), Xml.XmlElement))
        _dailyAmount = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/dailyAmount"), Xml.XmlElement))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the element itself is missing and String.Empty when only the attribute
    ''' is missing, so callers can tell the two cases apart.
    ''' </summary>
    Private Function GetAttribute(ByVal oElement As Xml.XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If oElement IsNot Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        Else
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Returns the joined text of the element and all its descendants; a missing element gives
    ''' String.Empty, never Nothing.
    ''' </summary>
    Private Function GetString(ByVal oElement As Xml.XmlElement) As String
        Dim Str As String = String.Empty
        If oElement IsNot Nothing Then
            Str = oElement.InnerText
        Else
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Converts the stored dailyAmount text on each call rather than at construction, so a reply
    ''' with unreadable amount text still builds and fails only when this is called.
    ''' </summary>
    Public Function GetDailyAmount() As Decimal
        If Not String.IsNullOrEmpty(Me.dailyAmount) Then
            ' Read in the invariant culture, as the device writes a point. Empty gives 0, but text
            ' that is not a number throws.
            Return Decimal.Parse(Me.dailyAmount, Globalization.CultureInfo.InvariantCulture)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Joins the non-empty printerStatus and code as "name: value" lines, adding a newline only
    ''' when something is already written. Example: printerStatus "A" and code "B" give two lines;
    ''' an empty printerStatus with code "B" gives just "code: B"; both empty give an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sResut As String = String.Empty
        If Not String.IsNullOrEmpty(Me.printerStatus) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "printerStatus: " & Me.printerStatus
        End If
        If Not String.IsNullOrEmpty(Me.code) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "code: " & Me.code
        End If
        Return sResut
    End Function

End Class

''' <summary>
''' Risposta di soap:Body con "RT_Print"
''' </summary>
''' <remarks>
''' MODALITA chiusura fiscale o Fiscal
''' </remarks>
Friend Class SoapPrintResponse
    ''' <summary>
    ''' Unlike the report reply, fiscalReceiptAmount and fiscalReceiptDateTime are converted inside
    ''' the constructor, so unreadable amount or date text makes construction itself throw.
    ''' </summary>
    Public ReadOnly Property success As Boolean 'Indica se il comando è andato a buon fine
    Public ReadOnly Property code As String 'Riporta l'ultimo errore sull'ultimo comando o eventualmente sui precedenti
    Public ReadOnly Property status As String 'Indica un breve resoconto sullo stato della stampante
    Public ReadOnly Property lastCommand As String 'Ultimo comando inviato alla stampante
    Public ReadOnly Property printerStatus As String 'Stato della stampante
    Public ReadOnly Property fiscalReceiptNumber As String 'Numero documento fiscale
    Public ReadOnly Property fiscalReceiptAmount As Decimal 'Importo del documento fiscale
    Public ReadOnly Property fiscalReceiptDateTime As Date? 'Data e Ora del documento
    Public ReadOnly Property zRepNumber As String 'Numero di chiusura fiscale giornaliera

    Private Sub New()
    End Sub

    ''' <summary>
    ''' sParseDateTimeString is the exact format used for the joined date and time text; the caller
    ''' must supply it, since no default exists here.
    ''' </summary>
    Friend Sub New(ByVal sResponse As String, ByVal sParseDateTimeString As String)
        Dim oXMLDoc As New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(sResponse)

        ' *** create namespace manager/table
        Dim oNsMan As XmlNamespaceManager = New XmlNamespaceManager(oXMLDoc.NameTable)
        oNsMan.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        oNsMan.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Response
        Dim oResponse As Xml.XmlElement = DirectCast(oXMLDoc.SelectSingleNode("//response"), Xml.XmlElement)
        _success = CBool(Me.GetAttribute(oResponse, "success"))
        _code = GetAttribute(oResponse, "code")
        _status = GetAttribute(oResponse, "status")

        ' addInfo
        _lastCommand = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/lastCommand"), Xml.XmlElement))
        _printerStatus = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/printerStatus"), Xml.XmlElement))
        _fiscalReceiptNumber = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/fiscalReceiptNumber"), Xml.XmlElement))
        ' Converted immediately by GetDecimal, so the property already holds a number and a
        ' missing element leaves 0.
        _fiscalReceiptAmount = Me.GetDecimal(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/fiscalReceiptAmount"), Xml.XmlElement))
        ' Date and time come from two separate elements and are read as text first, so missing
        ' ones reach GetDateTime as empty strings. The Date it returns is widened into the
        ' nullable property, so that property is never Nothing after construction.
        _fiscalReceiptDateTime = Me.GetDateTime(
            Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/fiscalReceiptDate"), Xml.XmlElement)),
            Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/fiscalReceiptTime"), Xml.XmlElement)),
            sParseDateTimeString)
        _zRepNumber = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/zRepNumber"), Xml.XmlElement))
    End Sub

    Private Function GetAttribute(ByVal oElement As Xml.XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If oElement IsNot Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        Else
        End If
        Return sValue
    End Function

    Private Function GetString(ByVal oElement As Xml.XmlElement) As String
        Dim Str As String = String.Empty
        If oElement IsNot Nothing Then
            Str = oElement.InnerText
        Else
        End If
        Return Str
    End Function

    ''' <summary>
    ''' A missing element or empty text gives 0. Parsing uses the invariant culture with the default
    ''' number style, which treats "." as the decimal point and "," as a group separator: "12.50"
    ''' gives 12.5, while "12,50" gives 1250. Other text throws.
    ''' </summary>
    Private Function GetDecimal(ByVal oElement As Xml.XmlElement) As Decimal
        Dim nValue As Decimal = 0
        If oElement IsNot Nothing Then
            If Not String.IsNullOrEmpty(oElement.InnerText) Then
                nValue = Decimal.Parse(oElement.InnerText, Globalization.CultureInfo.InvariantCulture)
            Else
            End If
        Else
        End If
        Return nValue
    End Function
    ''' <summary>
    ''' Picks one of three paths. With a date, date and time are joined by one space and parsed
    ''' strictly with the given format, so a format such as "dd/MM/yyyy HH:mm" needs both parts in
    ''' that shape. With only a time, dots become colons, so "10.30" is read as "10:30" by CDate in
    ''' the current culture. With neither, the current local time is used.
    ''' </summary>
    Private Function GetDateTime(ByVal sDate As String, _
                                 ByVal sTime As String, _
                                 ByVal sParseDateTimeString As String) As Date
        Try
            If (Not String.IsNullOrEmpty(sDate)) Then
                Return Date.ParseExact(sDate & " " & sTime, sParseDateTimeString, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
            ElseIf (Not String.IsNullOrEmpty(sTime)) Then
                Return CDate(sTime.Replace(".", ":"))
            Else
                Return Now
            End If
        Catch ex As Exception
            ' Any parse failure is rethrown as a plain Exception whose message shows the text, the
            ' format, the hint about the ParseDateTime property and the original error message.
            Throw New Exception(String.Concat("Errore durante il parsing della Data/Ora '" & sDate & " " & sTime & "' con il formato: '", sParseDateTimeString & "'.", vbNewLine, "Utilizzare la proprietà ParseDateTime per correggere il problema.", vbNewLine, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Gives "zRep-receipt" only when the reply succeeded and both numbers are present; otherwise
    ''' it returns an empty string. Each part is left-padded with zeros to four characters but never
    ''' cut: zRepNumber "12" and fiscalReceiptNumber "7" give "0012-0007", while "12345" stays five
    ''' characters long.
    ''' </summary>
    Public Function GetReceiptNumber() As String
        If (Me.success) Then
            If ((Not String.IsNullOrEmpty(Me.zRepNumber)) AndAlso (Not String.IsNullOrEmpty(Me.fiscalReceiptNumber))) Then
                Return Me.zRepNumber.PadLeft(4, "0"c) & "-" & Me.fiscalReceiptNumber.PadLeft(4, "0"c)
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same output rules as the report reply: non-empty printerStatus and code, one per line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sResut As String = String.Empty
        If Not String.IsNullOrEmpty(Me.printerStatus) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "printerStatus: " & Me.printerStatus
        End If
        If Not String.IsNullOrEmpty(Me.code) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "code: " & Me.code
        End If
        Return sResut
    End Function

End Class

''' <summary>
''' Risposta di soap:Body con "RT_GetDate"
''' </summary>
Friend Class SoapGetDateResponse
    ''' <summary>
    ''' The date parts below are integers read through GetInteger, so a missing element becomes 0
    ''' instead of failing at construction.
    ''' </summary>
    Public ReadOnly Property success As Boolean
    Public ReadOnly Property code As String
    Public ReadOnly Property status As String
    Public ReadOnly Property day As Integer
    Public ReadOnly Property month As Integer
    Public ReadOnly Property year As Integer
    Public ReadOnly Property hour As Integer
    Public ReadOnly Property minute As Integer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Follows the same loading steps as the other replies, but reads only the date and time parts
    ''' from addInfo.
    ''' </summary>
    Friend Sub New(ByVal sResponse As String)
        Dim oXMLDoc As New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(sResponse)

        ' *** create namespace manager/table
        Dim oNsMan As XmlNamespaceManager = New XmlNamespaceManager(oXMLDoc.NameTable)
        oNsMan.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        oNsMan.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Response
        Dim oResponse As Xml.XmlElement = DirectCast(oXMLDoc.SelectSingleNode("//response"), Xml.XmlElement)
        _success = CBool(Me.GetAttribute(oResponse, "success"))
        _code = GetAttribute(oResponse, "code")
        _status = GetAttribute(oResponse, "status")

        ' addInfo
        _day = GetInteger(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/day"), Xml.XmlElement))
        _month = GetInteger(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/month"), Xml.XmlElement))
        _year = GetInteger(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/year"), Xml.XmlElement))
        _hour = GetInteger(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/hour"), Xml.XmlElement))
        _minute = GetInteger(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/minute"), Xml.XmlElement))
    End Sub

    Private Function GetAttribute(ByVal oElement As Xml.XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If oElement IsNot Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        Else
        End If
        Return sValue
    End Function

    Private Function GetString(ByVal oElement As Xml.XmlElement) As String
        Dim Str As String = String.Empty
        If oElement IsNot Nothing Then
            Str = oElement.InnerText
        Else
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Val reads the leading number, using "." as the decimal point regardless of culture, and
    ''' stops at the first other character. CInt then rounds to the nearest integer, with ties going
    ''' to even. Examples: "08" gives 8, "12abc" gives 12, "" gives 0, "7.6" gives 8 and "6.5" gives
    ''' 6. A missing element also gives 0.
    ''' </summary>
    Private Function GetInteger(ByVal oElement As Xml.XmlElement) As Integer
        Dim nResut As Integer = 0
        If oElement IsNot Nothing Then
            nResut = CInt(Val(oElement.InnerText))
        Else
        End If
        Return nResut
    End Function

    ''' <summary>
    ''' Shows only code, as "code: value", or an empty string when code is empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sResut As String = String.Empty
        If Not String.IsNullOrEmpty(Me.code) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "code: " & Me.code
        End If
        Return sResut
    End Function

    ''' <summary>
    ''' Builds the device time with seconds set to 0. The Date constructor throws
    ''' ArgumentOutOfRangeException when any part is out of range, which includes a reply missing
    ''' day or month, since those read as 0.
    ''' </summary>
    Public Function GetDate() As Date
        Return New Date(Me.year, Me.month, Me.day, Me.hour, Me.minute, 0)
    End Function
End Class

''' <summary>
''' Risposta di soap:Body con "RT_Refund"
''' </summary>
Friend Class SoapRefundResponse
    ''' <summary>
    ''' Holds only the common outcome fields, because the constructor reads no other addInfo
    ''' children.
    ''' </summary>
    Public ReadOnly Property success As Boolean 'Indica se il comando è andato a buon fine
    Public ReadOnly Property code As String 'Riporta l'ultimo errore sull'ultimo comando o eventualmente sui precedenti
    Public ReadOnly Property status As String 'Indica un breve resoconto sullo stato della stampante
    Public ReadOnly Property lastCommand As String 'Ultimo comando inviato alla stampante
    Public ReadOnly Property printerStatus As String 'Stato della stampante

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Follows the same loading steps as the other replies, reading lastCommand and printerStatus
    ''' from addInfo.
    ''' </summary>
    Friend Sub New(ByVal sResponse As String)
        Dim oXMLDoc As New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(sResponse)

        ' *** create namespace manager/table
        Dim oNsMan As XmlNamespaceManager = New XmlNamespaceManager(oXMLDoc.NameTable)
        oNsMan.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        oNsMan.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Response
        Dim oResponse As Xml.XmlElement = DirectCast(oXMLDoc.SelectSingleNode("//response"), Xml.XmlElement)
        _success = CBool(Me.GetAttribute(oResponse, "success"))
        _code = GetAttribute(oResponse, "code")
        _status = GetAttribute(oResponse, "status")

        ' addInfo
        _lastCommand = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/lastCommand"), Xml.XmlElement))
        _printerStatus = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/printerStatus"), Xml.XmlElement))
    End Sub

    Private Function GetAttribute(ByVal oElement As Xml.XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If oElement IsNot Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        Else
        End If
        Return sValue
    End Function

    Private Function GetString(ByVal oElement As Xml.XmlElement) As String
        Dim Str As String = String.Empty
        If oElement IsNot Nothing Then
            Str = oElement.InnerText
        Else
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Same output rules as the other replies: non-empty printerStatus and code, one per line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sResut As String = String.Empty
        If Not String.IsNullOrEmpty(Me.printerStatus) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "printerStatus: " & Me.printerStatus
        End If
        If Not String.IsNullOrEmpty(Me.code) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "code: " & Me.code
        End If
        Return sResut
    End Function

End Class

''' <summary>
''' Risposta di soap:Body con "RT_GetSerialNumber"
''' </summary>
Friend Class SoapSerialResponse
    Public ReadOnly Property success As Boolean 'Indica se il comando è andato a buon fine
    Public ReadOnly Property code As String 'Riporta l'ultimo errore sull'ultimo comando o eventualmente sui precedenti
    Public ReadOnly Property status As String 'Indica un breve resoconto sullo stato della stampante
    Public ReadOnly Property lastCommand As String 'Ultimo comando inviato alla stampante
    Public ReadOnly Property printerStatus As String 'Stato della stampante
    ''' <summary>
    ''' responseCommand and responseData are kept as raw text; GetSerial is the only member here
    ''' that reads responseData.
    ''' </summary>
    Public ReadOnly Property responseCommand As String
    Public ReadOnly Property responseData As String

    Private Sub New()
    End Sub

    Friend Sub New(ByVal sResponse As String)
        Dim oXMLDoc As New Xml.XmlDocument
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.LoadXml(sResponse)

        ' *** create namespace manager/table
        Dim oNsMan As XmlNamespaceManager = New XmlNamespaceManager(oXMLDoc.NameTable)
        oNsMan.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        oNsMan.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Response
        Dim oResponse As Xml.XmlElement = DirectCast(oXMLDoc.SelectSingleNode("//response"), Xml.XmlElement)
        _success = CBool(Me.GetAttribute(oResponse, "success"))
        _code = GetAttribute(oResponse, "code")
        _status = GetAttribute(oResponse, "status")

        ' addInfo
        _lastCommand = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/lastCommand"), Xml.XmlElement))
        _printerStatus = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/printerStatus"), Xml.XmlElement))
        _responseCommand = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/responseCommand"), Xml.XmlElement))
        _responseData = Me.GetString(DirectCast(oXMLDoc.SelectSingleNode("//response/addInfo/responseData"), Xml.XmlElement))
    End Sub

    Private Function GetAttribute(ByVal oElement As Xml.XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If oElement IsNot Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        Else
        End If
        Return sValue
    End Function

    Private Function GetString(ByVal oElement As Xml.XmlElement) As String
        Dim Str As String = String.Empty
        If oElement IsNot Nothing Then
            Str = oElement.InnerText
        Else
        End If
        Return Str
    End Function

    Public Overrides Function ToString() As String
        Dim sResut As String = String.Empty
        If Not String.IsNullOrEmpty(Me.printerStatus) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "printerStatus: " & Me.printerStatus
        End If
        If Not String.IsNullOrEmpty(Me.code) Then
            If Not String.IsNullOrEmpty(sResut) Then
                sResut = sResut & vbNewLine
            End If
            sResut = sResut & "code: " & Me.code
        End If
        Return sResut
    End Function

    ''' <summary>
    ''' Works only on responseData of exactly 12 characters; anything else returns String.Empty. Mid
    ''' is 1-based and slices positions 1-2, 3-8, 9-10 and 11-12. The result puts them in the order
    ''' 11-12, sRTType, 9-10, 3-8 and leaves out 1-2. Example: "AABBBBBBCCDD" with sRTType "X" gives
    ''' "DDXCCBBBBBB".
    ''' </summary>
    Public Function GetSerial(ByVal sRTType As String) As String
        If (Not String.IsNullOrEmpty(Me.responseData)) AndAlso (Me.responseData.Length = 12) Then
            Dim mod_fw_minor As String = Mid(Me.responseData, 1, 2)
            Dim prog_number As String = Mid(Me.responseData, 3, 6)
            Dim mod_fw_major As String = Mid(Me.responseData, 9, 2)
            Dim mod_memory As String = Mid(Me.responseData, 11, 2)
            Return mod_memory & sRTType & mod_fw_major & prog_number
        End If
        Return String.Empty
    End Function
End Class
