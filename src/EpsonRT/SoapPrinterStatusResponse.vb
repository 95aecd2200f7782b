' Parses a status response string once, in the constructor, into read-only properties. These are
' the success, code and status attributes of the first response element and the text of thirteen
' children under response/addInfo. The reading steps match the command response parser, with its
' own private copies of the GetAttribute and GetString helpers, so the two classes share no state.
' ToString summarises rtType and code rather than status.
Option Explicit On
Option Strict On

Imports System
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.XPath

Friend Class SoapPrinterStatusResponse

    Public ReadOnly Property success() As Boolean
    Public ReadOnly Property code() As String
    Public ReadOnly Property status() As String
    Public ReadOnly Property lastCommand() As String
    Public ReadOnly Property rtType() As String
    Public ReadOnly Property rtMainStatus() As String
    Public ReadOnly Property rtSubStatus() As String
    Public ReadOnly Property rtDailyOpen() As String
    Public ReadOnly Property rtNoWorkingPeriod() As String
    Public ReadOnly Property rtFileToSend() As String
    Public ReadOnly Property rtOldFileToSend() As String
    Public ReadOnly Property rtFileRejected() As String
    Public ReadOnly Property rtExpiryCD() As String
    Public ReadOnly Property rtExpiryCA() As String
    Public ReadOnly Property rtTrainingMode() As String
    Public ReadOnly Property rtUpgradeResult() As String

    Private Sub New()
    End Sub

    Friend Sub New(ByVal sResponse As String)
        Dim xmlDoc As New XmlDocument
        Dim xmlNsManager As XmlNamespaceManager
        Dim xmlElement As XmlElement

        ' Load Stream into DOM
        xmlDoc.XmlResolver = Nothing
        ' LoadXml throws XmlException on malformed input. With XmlResolver set to Nothing, no
        ' external DTD or entity is fetched during the load.
        xmlDoc.LoadXml(sResponse)

        ' Create a namespace manager for the document
        xmlNsManager = New XmlNamespaceManager(xmlDoc.NameTable)

        ' Add the soapenv and bhr namespaces to the document
        xmlNsManager.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        xmlNsManager.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Read the response values
        xmlElement = CType(xmlDoc.SelectSingleNode("//response"), XmlElement)
        ' CBool needs text it can convert, such as "true", "false" or "0". If the response element
        ' or its success attribute is absent, the empty or Nothing value makes CBool throw, and no
        ' object is created.
        success = CBool(GetAttribute(xmlElement, "success"))
        code = GetAttribute(xmlElement, "code")
        status = GetAttribute(xmlElement, "status")

        ' Every addInfo value is stored as raw text with no parsing. An element that is absent
        ' becomes an empty string, so callers cannot tell a missing field from an empty one.
        lastCommand = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/lastCommand"), XmlElement))
        rtType = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtType"), XmlElement))
        rtMainStatus = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtMainStatus"), XmlElement))
        rtSubStatus = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtSubStatus"), XmlElement))
        rtDailyOpen = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtDailyOpen"), XmlElement))
        rtNoWorkingPeriod = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtNoWorkingPeriod"), XmlElement))
        rtFileToSend = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtFileToSend"), XmlElement))
        rtOldFileToSend = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtOldFileToSend"), XmlElement))
        rtFileRejected = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtFileRejected"), XmlElement))
        rtExpiryCD = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtExpiryCD"), XmlElement))
        rtExpiryCA = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtExpiryCA"), XmlElement))
        rtTrainingMode = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtTrainingMode"), XmlElement))
        rtUpgradeResult = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/rtUpgradeResult"), XmlElement))
    End Sub

    ''' <summary>
    ''' Returns Nothing only when the element is missing. A present element without the attribute
    ''' gives an empty string.
    ''' </summary>
    Private Function GetAttribute(ByVal oElement As XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If Not oElement Is Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' InnerText concatenates all descendant text, so a child with nested markup still yields one
    ''' flat string.
    ''' </summary>
    Private Function GetString(ByVal oElement As XmlElement) As String
        Dim sValue As String = String.Empty
        If Not oElement Is Nothing Then
            sValue = oElement.InnerText
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' The label "printerStatus" is paired with rtType, not the status attribute. Example: rtType
    ''' "A" and code "B" give "printerStatus: A", a newline, then "code: B". When only code is set,
    ''' the result is "code: B" with no leading newline.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sText As String = String.Empty
        If Not String.IsNullOrEmpty(rtType) Then
            If Not String.IsNullOrEmpty(sText) Then
                sText &= vbNewLine
            End If
            sText &= "printerStatus: " & rtType
        End If
        If Not String.IsNullOrEmpty(code) Then
            If Not String.IsNullOrEmpty(sText) Then
                sText &= vbNewLine
            End If
            sText &= "code: " & code
        End If
        Return sText
    End Function

End Class
