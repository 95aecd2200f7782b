' Parses an XML response string once, in the constructor, into read-only properties. These are the
' success, code and status attributes of the first response element, plus the text of five
' children under response/addInfo. GetAttribute and GetString absorb missing elements, so an
' absent node yields Nothing or an empty string instead of a null-reference error. ToString then
' joins the non-empty status and code into a short newline-separated summary.
Option Explicit On
Option Strict On

Imports System
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.XPath

Friend Class SoapCommandResponse
    Public ReadOnly Property success() As Boolean
    Public ReadOnly Property code() As String
    Public ReadOnly Property status() As String
    Public ReadOnly Property lastCommand() As String
    Public ReadOnly Property cpuRel() As String
    Public ReadOnly Property mfRel() As String
    Public ReadOnly Property mfStatus() As String
    Public ReadOnly Property fpStatus() As String

    Private Sub New()
    End Sub

    Friend Sub New(ByVal sResponse As String)
        Dim xmlDoc As New XmlDocument
        Dim xmlNsManager As XmlNamespaceManager
        Dim xmlElement As XmlElement

        ' Load Stream into DOM
        xmlDoc.XmlResolver = Nothing
        ' With XmlResolver cleared, loading never fetches external resources such as DTDs. LoadXml
        ' throws XmlException if sResponse is not well-formed XML, and that exception leaves the
        ' constructor.
        xmlDoc.LoadXml(sResponse)

        ' Create a namespace manager for the document
        xmlNsManager = New XmlNamespaceManager(xmlDoc.NameTable)

        ' Add the soapenv and bhr namespaces to the document
        xmlNsManager.AddNamespace("soapenv", "http://schemas.xmlsoap.org/soap/envelope/")
        xmlNsManager.AddNamespace("bhr", "urn:schemas-test:testgate:hotel:2012-06")

        ' Read the response values
        xmlElement = CType(xmlDoc.SelectSingleNode("//response"), XmlElement)
        ' CBool accepts text such as "true", "false" or numeric strings like "1". A missing
        ' element gives Nothing and a missing attribute gives an empty string, and CBool turns
        ' either into an InvalidCastException that aborts construction.
        success = CBool(GetAttribute(xmlElement, "success"))
        code = GetAttribute(xmlElement, "code")
        status = GetAttribute(xmlElement, "status")

        ' Each addInfo child is read by absolute path from the first match. A missing child leaves
        ' its property as an empty string, never Nothing.
        lastCommand = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/lastCommand"), XmlElement))
        cpuRel = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/cpuRel"), XmlElement))
        mfRel = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/mfRel"), XmlElement))
        mfStatus = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/mfStatus"), XmlElement))
        fpStatus = GetString(CType(xmlDoc.SelectSingleNode("//response/addInfo/fpStatus"), XmlElement))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the element itself is missing. Otherwise XmlElement.GetAttribute
    ''' returns an empty string for an absent attribute, so callers can see both outcomes.
    ''' </summary>
    Private Function GetAttribute(ByVal oElement As XmlElement, ByVal sAttributeName As String) As String
        Dim sValue As String = Nothing
        If Not oElement Is Nothing Then
            sValue = oElement.GetAttribute(sAttributeName)
        End If
        Return sValue
    End Function

    Private Function GetString(ByVal oElement As XmlElement) As String
        Dim sValue As String = String.Empty
        If Not oElement Is Nothing Then
            sValue = oElement.InnerText
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Example: status "0" and code "" give "printerStatus: 0", while both non-empty give two lines
    ''' joined by vbNewLine. The result is empty when both are null or empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sText As String = String.Empty
        If Not String.IsNullOrEmpty(status) Then
            If Not String.IsNullOrEmpty(sText) Then
                sText &= vbNewLine
            End If
            sText &= "printerStatus: " & status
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
