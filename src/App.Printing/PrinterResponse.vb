''' <summary>
''' Parses a printer's SOAP reply into read-only values. The constructor finds the Response element
''' under Envelope/Body in the printer's namespace, reads three of its attributes and the text of
''' four child elements into private fields, and the properties return those fields unchanged.
''' ToString and ReorderResponseData then build display text or a rearranged data string from the
''' stored values. A missing Response element leaves its attribute values as Nothing, and each
''' missing child leaves an empty string.
''' </summary>
Friend Class PrinterResponse
	''' <summary>
	''' Being Private, this constructor cannot be called from outside the class, so instances are
	''' only made from XML.
	''' </summary>
	Private Sub New()
	End Sub
	''' <summary>
	''' LoadXml throws XmlException on malformed input, so no instance exists for a reply that is
	''' not well-formed XML.
	''' </summary>
	Friend Sub New(ByVal xml As String)
		Dim doc = New System.Xml.XmlDocument()
		doc.LoadXml(xml)
		' XPath only matches namespaced elements through prefixes, so both namespaces are
		' registered before any SelectSingleNode call.
		Dim nsManager = New System.Xml.XmlNamespaceManager(doc.NameTable)
		nsManager.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
		nsManager.AddNamespace("spg", "http://www.brarevia.org/Schemas/2001/")

		Dim responseNode = CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body/spg:Response", nsManager), System.Xml.XmlElement)
		' CBool accepts text such as True, False or a number, and throws on anything else,
		' including the empty string GetAttribute returns for a missing attribute.
		m_success = CBool(GetAttr(responseNode, "success"))
		m_code = GetAttr(responseNode, "code")
		m_status = GetAttr(responseNode, "status")
		' Each child is looked up by its full path, so elements nested deeper or placed elsewhere
		' are not read.
		m_lastCommand = GetText(CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body/spg:Response/spg:LastCommand", nsManager), System.Xml.XmlElement))
		m_printerStatus = GetText(CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body/spg:Response/spg:PrinterStatus", nsManager), System.Xml.XmlElement))
		m_responseCommand = GetText(CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body/spg:Response/spg:ResponseCommand", nsManager), System.Xml.XmlElement))
		m_responseData = GetText(CType(doc.SelectSingleNode("/soapenv:Envelope/soapenv:Body/spg:Response/spg:ResponseData", nsManager), System.Xml.XmlElement))
	End Sub

	Public ReadOnly Property success() As Boolean
		Get
			Return m_success
		End Get
	End Property
	Private m_success As Boolean

	Public ReadOnly Property code() As String
		Get
			Return m_code
		End Get
	End Property
	Private m_code As String

	Public ReadOnly Property status() As String
		Get
			Return m_status
		End Get
	End Property
	Private m_status As String

	Public ReadOnly Property lastCommand() As String
		Get
			Return m_lastCommand
		End Get
	End Property
	Private m_lastCommand As String

	Public ReadOnly Property printerStatus() As String
		Get
			Return m_printerStatus
		End Get
	End Property
	Private m_printerStatus As String

	Public ReadOnly Property responseCommand() As String
		Get
			Return m_responseCommand
		End Get
	End Property
	Private m_responseCommand As String

	Public ReadOnly Property responseData() As String
		Get
			Return m_responseData
		End Get
	End Property
	Private m_responseData As String

	''' <summary>
	''' Returns Nothing when the element itself is missing, but an empty string when only the
	''' attribute is absent, because that is what GetAttribute returns.
	''' </summary>
	Private Function GetAttr(ByVal element As System.Xml.XmlElement, ByVal attributeName As String) As String
		Dim result As String = Nothing
		If element IsNot Nothing Then
			result = element.GetAttribute(attributeName)
		End If
		Return result
	End Function

	''' <summary>
	''' InnerText joins the text of every descendant, and a missing element gives an empty string,
	''' never Nothing.
	''' </summary>
	Private Function GetText(ByVal element As System.Xml.XmlElement) As String
		Dim result As String = String.Empty
		If element IsNot Nothing Then
			result = element.InnerText
		End If
		Return result
	End Function

	''' <summary>
	''' Only non-empty fields are included, joined with a comma. For example, printerStatus "Ready"
	''' and code "0" give "printerStatus: Ready, code: 0", and two empty fields give an empty
	''' string.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim result As String = String.Empty
		If Not String.IsNullOrEmpty(printerStatus) Then
			If Not String.IsNullOrEmpty(result) Then
				result &= ", "
			End If
			result &= "printerStatus: " & printerStatus
		End If
		If Not String.IsNullOrEmpty(code) Then
			If Not String.IsNullOrEmpty(result) Then
				result &= ", "
			End If
			result &= "code: " & code
		End If
		Return result
	End Function

	''' <summary>
	''' Only a 12-character responseData is handled; anything else returns an empty string. Mid is
	''' 1-based. For example, "ABCDEFGHIJKL" with device type "M" gives "KLMIJCDEFGH".
	''' </summary>
	Public Function ReorderResponseData(ByVal deviceType As String) As String
		If Not String.IsNullOrEmpty(responseData) Then
			' The four Mid calls below cut the 12 characters into fixed slices of 2, 6, 2 and 2.
			If responseData.Length = 12 Then
				Dim fwMinor = Mid(responseData, 1, 2)
				Dim progNumber = Mid(responseData, 3, 6)
				Dim fwMajor = Mid(responseData, 9, 2)
				Dim memory = Mid(responseData, 11, 2)
				' The first two-character slice is not part of the result.
				Return memory & deviceType & fwMajor & progNumber
			End If
		End If
		Return String.Empty
	End Function
End Class
