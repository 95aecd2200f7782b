' Parses XML replies from a point-of-sale printer service into three read-only result objects: a
' general status reply, a real-time status reply and a Z-report reply. Each class takes the raw
' reply text in its Friend constructor and loads it into an XmlDocument. It reads the success,
' code and status attributes from the first response element, and the text of named elements, into
' private fields that the properties only return. The classes share no state and each keeps its
' own copy of the two lookup helpers, so a change to how replies are read must be repeated in all
' three. Nothing changes the values after construction.
Imports System.Xml

''' <summary>
''' Holds one general status reply. Missing elements read as String.Empty, so callers can test each
''' value with IsNullOrEmpty instead of checking for Nothing.
''' </summary>
Class StatusResponse
    Private _success As Boolean
    Private _code As String
    Private _status As String
    Private _lastCommand As String

    ''' <summary>
    ''' These element values are never Nothing: GetInnerText gives String.Empty when the element is
    ''' absent from the reply.
    ''' </summary>
    Private _cpuRel As String
    Private _mfRel As String
    Private _mfStatus As String
    Private _fpStatus As String

    ''' <summary>
    ''' A Private empty constructor leaves callers only the reply-text constructor, so every
    ''' instance is built from parsed XML.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' LoadXml throws XmlException on text that is not well-formed XML, so a bad reply fails here
    ''' and no half-filled object is returned.
    ''' </summary>
    Friend Sub New(ByVal response As String)
        Dim xDoc As XmlDocument = New XmlDocument()
        xDoc.LoadXml(response)

        ' The reply elements live in a namespace. An XPath name with no prefix matches only
        ' elements with no namespace, so every query below needs the "response" prefix to find
        ' anything.
        Dim nameSpaceManager As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
        nameSpaceManager.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        nameSpaceManager.AddNamespace("response", "http://www.epson-pos.com/schemas/2011/03/epos-print")

        ' The "//" path finds the first matching element at any depth, so it does not matter how
        ' deeply the envelope nests it. If no element matches, nRes is Nothing and the three
        ' attribute reads below get Nothing.
        Dim nRes As XmlElement = xDoc.SelectSingleNode("//response:response", nameSpaceManager)

        ' The attribute text is converted implicitly to Boolean, so "true" gives True.
        _success = GetResponseAttribute(nRes, "success")
        _code = GetResponseAttribute(nRes, "code")
        _status = GetResponseAttribute(nRes, "status")
        _lastCommand = GetInnerText(xDoc.SelectSingleNode("//response:lastcommand", nameSpaceManager))

        ' XPath names are case-sensitive, so these lowercase names must match the reply's element
        ' names exactly.
        _cpuRel = GetInnerText(xDoc.SelectSingleNode("//response:cpurel", nameSpaceManager))
        _mfRel = GetInnerText(xDoc.SelectSingleNode("//response:mfrel", nameSpaceManager))
        _mfStatus = GetInnerText(xDoc.SelectSingleNode("//response:mfstatus", nameSpaceManager))
        _fpStatus = GetInnerText(xDoc.SelectSingleNode("//response:fpstatus", nameSpaceManager))

    End Sub

    Public ReadOnly Property success As Boolean
        Get
            Return _success
        End Get
    End Property

    Public ReadOnly Property code As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property status As String
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property lastCommand As String
        Get
            Return _lastCommand
        End Get
    End Property

    Public ReadOnly Property cpuRel As String
        Get
            Return _cpuRel
        End Get
    End Property

    Public ReadOnly Property mfRel As String
        Get
            Return _mfRel
        End Get
    End Property

    Public ReadOnly Property mfStatus As String
        Get
            Return _mfStatus
        End Get
    End Property

    Public ReadOnly Property fpStatus As String
        Get
            Return _fpStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the element itself is missing. When the element is present but lacks
    ''' the attribute, it returns String.Empty, because XmlElement.GetAttribute does that.
    ''' </summary>
    Private Function GetResponseAttribute(ByVal response As XmlElement, ByVal attributeName As String) As String
        Dim attribute As String = Nothing

        If Not (response Is Nothing) Then
            attribute = response.GetAttribute(attributeName)
        End If

        GetResponseAttribute = attribute
    End Function

    ''' <summary>
    ''' InnerText joins the text of every descendant node, so an element with child markup yields
    ''' all of its text run together.
    ''' </summary>
    Private Function GetInnerText(ByVal element As XmlElement) As String
        Dim value As String = String.Empty

        If Not (element Is Nothing) Then
            value = element.InnerText
        End If

        Return value
    End Function

    ''' <summary>
    ''' Builds "cpuRel: A; code: B" from the non-empty values. "; " is added only when s already
    ''' holds text, so cpuRel "" and code "5" give "code: 5", and both empty give "".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        If Not String.IsNullOrEmpty(cpuRel) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "cpuRel: " & cpuRel
        End If

        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "code: " & code
        End If

        Return s
    End Function

End Class

''' <summary>
''' Holds one real-time status reply. It uses the same constructor pattern as StatusResponse but
''' reads the rt-prefixed elements instead.
''' </summary>
Class RealTimeStatusResponse
    Private _success As Boolean
    Private _code As String
    Private _status As String
    Private _lastCommand As String

    Private _rtType As String
    Private _rtMainStatus As String
    Private _rtSubStatus As String
    Private _rtDailyOpen As String
    Private _rtNoWorkingPeriod As String
    Private _rtFileToSend As String
    Private _rtOldFileToSend As String
    Private _rtFileRejected As String
    Private _rtExpiryCD As String
    Private _rtExpiryCA As String
    Private _rtTrainingMode As String
    Private _rtUpgradeResult As String

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Parsing runs in the same order as in StatusResponse: load, register the prefixes, read the
    ''' attributes, then read the element text. A malformed reply throws from LoadXml.
    ''' </summary>
    Friend Sub New(ByVal response As String)
        Dim xDoc As XmlDocument = New XmlDocument()
        xDoc.LoadXml(response)

        Dim nameSpaceManager As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
        nameSpaceManager.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        nameSpaceManager.AddNamespace("response", "http://www.epson-pos.com/schemas/2011/03/epos-print")

        Dim nRes As XmlElement = xDoc.SelectSingleNode("//response:response", nameSpaceManager)

        _success = GetResponseAttribute(nRes, "success")
        _code = GetResponseAttribute(nRes, "code")
        _status = GetResponseAttribute(nRes, "status")
        _lastCommand = GetInnerText(xDoc.SelectSingleNode("//response:lastcommand", nameSpaceManager))

        ' Each element is looked up on its own with "//", so the order of the elements in the
        ' reply does not matter. Any element that is absent leaves its field as String.Empty.
        _rtType = GetInnerText(xDoc.SelectSingleNode("//response:rttype", nameSpaceManager))
        _rtMainStatus = GetInnerText(xDoc.SelectSingleNode("//response:rtmainstatus", nameSpaceManager))
        _rtSubStatus = GetInnerText(xDoc.SelectSingleNode("//response:rtsubstatus", nameSpaceManager))
        _rtDailyOpen = GetInnerText(xDoc.SelectSingleNode("//response:rtdailyopen", nameSpaceManager))
        _rtNoWorkingPeriod = GetInnerText(xDoc.SelectSingleNode("//response:rtnoworkingperiod", nameSpaceManager))
        _rtFileToSend = GetInnerText(xDoc.SelectSingleNode("//response:rtfiletosend", nameSpaceManager))
        _rtOldFileToSend = GetInnerText(xDoc.SelectSingleNode("//response:rtoldfiletosend", nameSpaceManager))
        _rtFileRejected = GetInnerText(xDoc.SelectSingleNode("//response:rtfilerejected", nameSpaceManager))
        _rtExpiryCD = GetInnerText(xDoc.SelectSingleNode("//response:rtexpirycd", nameSpaceManager))
        _rtTrainingMode = GetInnerText(xDoc.SelectSingleNode("//response:rttrainingmode", nameSpaceManager))
        _rtUpgradeResult = GetInnerText(xDoc.SelectSingleNode("//response:rtupgraderesult", nameSpaceManager))

    End Sub

    Public ReadOnly Property success As Boolean
        Get
            Return _success
        End Get
    End Property

    Public ReadOnly Property code As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property status As String
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property lastCommand As String
        Get
            Return _lastCommand
        End Get
    End Property

    Public ReadOnly Property rtType As String
        Get
            Return _rtType
        End Get
    End Property

    Public ReadOnly Property rtMainStatus As String
        Get
            Return _rtMainStatus
        End Get
    End Property

    Public ReadOnly Property rtSubStatus As String
        Get
            Return _rtSubStatus
        End Get
    End Property

    Public ReadOnly Property rtDailyOpen As String
        Get
            Return _rtDailyOpen
        End Get
    End Property

    Public ReadOnly Property rtNoWorkingPeriod As String
        Get
            Return _rtNoWorkingPeriod
        End Get
    End Property

    Public ReadOnly Property rtFileToSend As String
        Get
            Return _rtFileToSend
        End Get
    End Property

    Public ReadOnly Property rtOldFileToSend As String
        Get
            Return _rtOldFileToSend
        End Get
    End Property

    Public ReadOnly Property rtFileRejected As String
        Get
            Return _rtFileRejected
        End Get
    End Property

    Public ReadOnly Property rtExpiryCD As String
        Get
            Return _rtExpiryCD
        End Get
    End Property

    Public ReadOnly Property rtExpiryCA As String
        Get
            Return _rtExpiryCA
        End Get
    End Property

    Public ReadOnly Property rtTrainingMode As String
        Get
            Return _rtTrainingMode
        End Get
    End Property

    Public ReadOnly Property rtUpgradeResult As String
        Get
            Return _rtUpgradeResult
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing if the response element was not found, or String.Empty if it was found but
    ''' lacks the attribute.
    ''' </summary>
    Private Function GetResponseAttribute(ByVal response As XmlElement, ByVal attributeName As String) As String
        Dim attribute As String = Nothing

        If Not (response Is Nothing) Then
            attribute = response.GetAttribute(attributeName)
        End If

        GetResponseAttribute = attribute
    End Function

    ''' <summary>
    ''' Gives String.Empty for a missing element, so the rt properties are empty rather than
    ''' Nothing.
    ''' </summary>
    Private Function GetInnerText(ByVal element As XmlElement) As String
        Dim value As String = String.Empty

        If Not (element Is Nothing) Then
            value = element.InnerText
        End If

        Return value
    End Function

    ''' <summary>
    ''' Puts rtType first, then code, each only when non-empty. For example, rtType "1" and code ""
    ''' give "cpuRel: 1".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        If Not String.IsNullOrEmpty(rtType) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "cpuRel: " & rtType
        End If

        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "code: " & code
        End If

        Return s
    End Function

End Class
''' <summary>
''' Holds one Z-report reply. Besides the common attributes it keeps the printer status, the report
''' number and the daily amount as text, and GetDailyAmountValue turns the amount into a number.
''' </summary>
Class ZReportResponse
    Private _success As Boolean
    Private _code As String
    Private _status As String
    Private _lastCommand As String

    Private _printerStatus As String
    Private _zRepNumber As String
    Private _dailyAmount As String

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Parsing follows the same steps as the other two classes. Invalid XML throws XmlException
    ''' before any field is set.
    ''' </summary>
    Friend Sub New(ByVal response As String)
        Dim xDoc As XmlDocument = New XmlDocument()
        xDoc.LoadXml(response)

        Dim nameSpaceManager As XmlNamespaceManager = New XmlNamespaceManager(xDoc.NameTable)
        nameSpaceManager.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
        nameSpaceManager.AddNamespace("response", "http://www.epson-pos.com/schemas/2011/03/epos-print")

        Dim nRes As XmlElement = xDoc.SelectSingleNode("//response:response", nameSpaceManager)

        _success = GetResponseAttribute(nRes, "success")
        _code = GetResponseAttribute(nRes, "code")
        _status = GetResponseAttribute(nRes, "status")
        _lastCommand = GetInnerText(xDoc.SelectSingleNode("//response:lastcommand", nameSpaceManager))

        ' Unlike the lowercase names used in the other classes, these names are mixed case, and
        ' XPath matches them exactly. "printerstatus" would not find "PrinterStatus".
        _printerStatus = GetInnerText(xDoc.SelectSingleNode("//response:PrinterStatus", nameSpaceManager))
        _zRepNumber = GetInnerText(xDoc.SelectSingleNode("//response:ZRepNumber", nameSpaceManager))
        _dailyAmount = GetInnerText(xDoc.SelectSingleNode("//response:DailyAmount", nameSpaceManager))

    End Sub

    Public ReadOnly Property success As Boolean
        Get
            Return _success
        End Get
    End Property

    Public ReadOnly Property code As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property status As String
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property lastCommand As String
        Get
            Return _lastCommand
        End Get
    End Property

    Public ReadOnly Property printerStatus As String
        Get
            Return _printerStatus
        End Get
    End Property

    Public ReadOnly Property zRepNumber As String
        Get
            Return _zRepNumber
        End Get
    End Property

    Public ReadOnly Property dailyAmount As String
        Get
            Return _dailyAmount
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the response element is absent, and String.Empty when the element is
    ''' present without the attribute.
    ''' </summary>
    Private Function GetResponseAttribute(ByVal response As XmlElement, ByVal attributeName As String) As String
        Dim attribute As String = Nothing

        If Not (response Is Nothing) Then
            attribute = response.GetAttribute(attributeName)
        End If

        GetResponseAttribute = attribute
    End Function

    ''' <summary>
    ''' Gives String.Empty for a missing element, which GetDailyAmountValue then treats as zero.
    ''' </summary>
    Private Function GetInnerText(ByVal element As XmlElement) As String
        Dim value As String = String.Empty

        If Not (element Is Nothing) Then
            value = element.InnerText
        End If

        Return value
    End Function

    ''' <summary>
    ''' Turns the DailyAmount text into a Decimal. For example, "0" and a missing element both give
    ''' 0, so a caller cannot tell them apart from this value alone.
    ''' </summary>
    Public Function GetDailyAmountValue() As Decimal
        Dim value As Decimal

        If Not String.IsNullOrEmpty(dailyAmount) Then
            ' Parsed in the invariant culture, so "12.50" gives 12.50 whatever the thread's culture.
            ' Text it cannot parse throws FormatException.
            value = Decimal.Parse(dailyAmount, Globalization.CultureInfo.InvariantCulture)
        Else
            ' Reached when the element was missing or empty, because GetInnerText never returns
            ' Nothing.
            value = 0
        End If

        Return value
    End Function

    ''' <summary>
    ''' Puts printerStatus first, then code, joined by "; " only when both are non-empty. For
    ''' example, printerStatus "00" and code "OK" give "cpuRel: 00; code: OK".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        If Not String.IsNullOrEmpty(printerStatus) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "cpuRel: " & printerStatus
        End If

        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(s) Then s &= "; "
            s &= "code: " & code
        End If

        Return s
    End Function
End Class
