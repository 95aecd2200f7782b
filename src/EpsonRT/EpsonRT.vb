Imports System.Xml
Imports System.IO

''' <summary>
''' Builds a SOAP envelope for each device operation, posts it to the device's CGI endpoint and
''' turns an unsuccessful reply into an exception.
''' </summary>
Public Class EpsonRT
    Public Property IndirizzoHttp As String = "http://192.168.1.69"
    ''' <summary>
    ''' When not empty, every request goes to this address, with the host of IndirizzoHttp used
    ''' as a proxy.
    ''' </summary>
    Public Property IndirizzoIP As String = String.Empty
    Public Property DeviceID As String = "local_printer"
    Public Property Timeout As Integer = 10000
    Public Property Operatore As Integer = 10
    ''' <summary>
    ''' Adds 50 to the operator on sale and refund lines.
    ''' </summary>
    Public Property StampaQuantitaUno As Boolean = False
    Public Property Pagamento As PagamentoTypeEnum = PagamentoTypeEnum.Contante
    ''' <summary>
    ''' Has an effect only when Pagamento is Elettronico.
    ''' </summary>
    Public Property PagamentoElettronicoRiscosso As Boolean = False
    ''' <summary>
    ''' Passed only to SoapPrintResponse when reading a receipt reply. The single-letter parts
    ''' accept one or two digits.
    ''' </summary>
    Public ParseDateTimeString As String = "d/M/yyyy H:m"
    ''' <summary>
    ''' An empty value leaves out the closing message. Otherwise it is centered in 46 columns.
    ''' </summary>
    Public Property TestoFinale As String = "Arrivederci e Grazie"
    Public Property Licenza As String = String.Empty

    Private m_Occupata As Boolean = False
    Private m_Items As New List(Of Item)

    Public Sub New()
    End Sub

    Public Sub New(ByVal sIndirizzoHttp As String)
        Me.IndirizzoHttp = sIndirizzoHttp
    End Sub

    Public Sub New(ByVal sIndirizzoHttp As String, sIndirizzoIP As String)
        Me.IndirizzoHttp = sIndirizzoHttp
        Me.IndirizzoIP = sIndirizzoIP
    End Sub

    ''' <summary>
    ''' Printed as a message line at its position among the sale lines.
    ''' </summary>
    Public Sub AggiungiTesto(ByVal sTesto As String)
        Dim oItem As New Item(sTesto)
        m_Items.Add(oItem)
    End Sub

    ''' <summary>
    ''' The sign of iQuantity decides between a sale and a refund. Zero is accepted here but
    ''' rejected when the receipt is printed.
    ''' </summary>
    Public Sub AggiungiRiga(ByVal sDescription As String, ByVal iQuantity As Integer, ByVal dPrice As Decimal, ByVal iVat As Integer)
        Dim oItem As New Item(sDescription, iQuantity, dPrice, iVat)
        m_Items.Add(oItem)
    End Sub

    Public Function VisualizzaDisplay(ByVal sText As String) As Boolean
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True

            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeDisplayText(sText)
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            ' BeginGetResponse followed by WaitOne blocks the calling thread until the reply
            ' arrives. EndGetResponse raises network failures and HTTP error statuses as
            ' WebException, and the Finally still clears Occupata.
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrintReportResponse(soapResult)

            If answer.success Then
                Return answer.success
            Else
                Throw New Exception("Errore durante la Visualizzazione del Testo nel display RT:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
    End Function

    ''' <summary>
    ''' No lottery code and no abbuono total are sent.
    ''' </summary>
    Public Function StampaScontrino(ByVal vImportoPagato As Decimal) As String
        Return Me.StampaScontrino(String.Empty, vImportoPagato, 0)
    End Function

    Public Function StampaScontrino(ByVal vImportoPagato As Decimal, ByVal vImportoAbbuono As Decimal) As String
        Return Me.StampaScontrino(String.Empty, vImportoPagato, vImportoAbbuono)
    End Function

    Public Function StampaScontrino(ByVal sCodiceFiscaleLotteria As String, ByVal vImportoPagato As Decimal, ByVal vImportoAbbuono As Decimal) As String
        Return Me.StampaScontrino(sCodiceFiscaleLotteria, vImportoPagato, vImportoAbbuono, String.Empty)
    End Function

    ''' <summary>
    ''' CheckLicenza runs before the Try, so any delay it causes happens before Occupata is set.
    ''' The Finally always clears m_Items, even when the device rejects the receipt, so a caller
    ''' retrying a failed print must add the lines again.
    ''' </summary>
    Public Function StampaScontrino(ByVal sCodiceFiscaleLotteria As String, ByVal vImportoPagato As Decimal, ByVal vImportoAbbuono As Decimal, ByVal sEmail As String) As String
        Dim sRisposta As String = String.Empty
        CheckLicenza()
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty

        Try
            Me.Occupata = True

            ' This runs inside the Try, so a failed e-mail activation still clears the items
            ' and resets Occupata. The receipt envelope is built only after activation
            ' succeeded.
            If Not String.IsNullOrEmpty(sEmail) Then InviaEmailAttiva(sEmail)

            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeReceipt(sCodiceFiscaleLotteria, vImportoPagato, vImportoAbbuono)
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)


            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrintResponse(soapResult, Me.ParseDateTimeString)
            If answer.success Then
                sRisposta = answer.GetReceiptNumber
            Else
                Throw New Exception("Errore durante la stampa scontrino:" & vbCrLf & answer.ToString)
            End If
        Finally
            ' Deactivation runs whenever an address was given, including after a failed
            ' receipt or a failed activation. If it throws here, that exception replaces the
            ' one already in flight from the Try.
            If Not String.IsNullOrEmpty(sEmail) Then InviaEmailDisattiva()
            m_Items.Clear()
            Me.Occupata = False
        End Try
        Return sRisposta
    End Function

    ''' <summary>
    ''' Returns True on success. A device failure throws, so False is never returned.
    ''' </summary>
    Public Function StampaRapportoChiusuraGiornaliera() As Boolean
        Dim esito As Boolean = False
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True

            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopePrintZReport()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrintReportResponse(soapResult)

            If answer.success Then
                esito = answer.success
            Else
                Throw New Exception("Errore durante la Stampa Chiusura Giornaliera:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return esito
    End Function

    Public Sub AperturaCassetto()
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True
            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeOpenDrawer()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapCommandResponse(soapResult)
            If answer.success = False Then
                Throw New Exception("Errore durante l'apertura Cassetto:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
    End Sub

    Public Function StampaRapportoFinanziario() As Boolean
        Dim esito As Boolean = False
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True
            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopePrintXReport()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrintReportResponse(soapResult)

            If answer.success Then
                esito = answer.success
            Else
                Throw New Exception("Errore durante la stampa Report Finanziario:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return esito
    End Function

    Public Function StampaRapportoFinanziarioChiusuraGiornaliera() As Boolean
        Dim esito As Boolean = False
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True

            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopePrintXZReport()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrintReportResponse(soapResult)

            If answer.success Then
                esito = answer.success
            Else
                Throw New Exception("Errore durante la stampa Report Finanziario e Chiusura Giornaliera:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return esito
    End Function

    Public Function GetTipoDispositivo() As String
        Dim sRisposta As String = String.Empty
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True
            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopGetPrinterStatus()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapPrinterStatusResponse(soapResult)

            If answer.success Then
                sRisposta = answer.rtType
            Else
                Throw New Exception("Errore durante la lettura Numero Seriale stampante:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return sRisposta
    End Function

    Private Sub InviaEmailAttiva(sEmail As String)
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        If String.IsNullOrEmpty(sEmail) Then Exit Sub

        Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeSendMail(Not String.IsNullOrEmpty(sEmail), sEmail)
        Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
        SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

        ' begin async call to web request.
        Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

        ' Now, we poll the ‘done’ status of the call.
        asyncResult.AsyncWaitHandle.WaitOne()

        ' get the response
        Dim soapResult As String = String.Empty
        Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
            Using rd As New StreamReader(response.GetResponseStream)
                soapResult = rd.ReadToEnd
            End Using
        End Using
        ' Only the success flag of this reply is used.
        Dim answer As New SoapSerialResponse(soapResult)
        If Not answer.success Then
            Throw New Exception("Errore durante l'attivazione invio email." & vbCrLf & answer.ToString)
        End If
    End Sub

    Private Sub InviaEmailDisattiva()
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty

        Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeSendMail(False, String.Empty)
        Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
        SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

        ' begin async call to web request.
        Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

        ' Now, we poll the ‘done’ status of the call.
        asyncResult.AsyncWaitHandle.WaitOne()

        ' get the response
        Dim soapResult As String = String.Empty
        Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
            Using rd As New StreamReader(response.GetResponseStream)
                soapResult = rd.ReadToEnd
            End Using
        End Using
        Dim answer As New SoapSerialResponse(soapResult)
        If Not answer.success Then
            Throw New Exception("Errore durante l'attivazione invio email." & vbCrLf & answer.ToString)
        End If
    End Sub

    ''' <summary>
    ''' sTipoDispositivo is passed through to GetSerial to pick the value from the reply.
    ''' </summary>
    Public Function GetNumeroSeriale(sTipoDispositivo As String) As String
        Dim sRisposta As String = String.Empty
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True
            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeGetSerial()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapSerialResponse(soapResult)

            If answer.success Then
                sRisposta = answer.GetSerial(sTipoDispositivo)
            Else
                Throw New Exception("Errore durante la lettura Numero Seriale stampante:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return sRisposta
    End Function

    Public Sub ResetStampante()
        Me.ResetStampante(False)
    End Sub

    ''' <summary>
    ''' E-mail deactivation runs only after the reset succeeded. A failed reset throws before
    ''' reaching it.
    ''' </summary>
    Public Sub ResetStampante(ByVal bResetEmail As Boolean)
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True
            Dim soapEnvelopeXml As XmlDocument = Me.CreateSoapEnvelopeReset()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapCommandResponse(soapResult)
            If answer.success = False Then
                Throw New Exception("Errore durante il reset stampante:" & vbCrLf & answer.ToString)
            End If
            ' Runs while Occupata is still True, because the e-mail helpers never touch the
            ' flag themselves.
            If bResetEmail Then InviaEmailDisattiva()
        Finally
            Me.Occupata = False
        End Try
    End Sub

    ''' <summary>
    ''' The void is sent as a single printRecMessage built from the number, date and serial,
    ''' with no license check. The result is True or an exception, never False.
    ''' </summary>
    Public Function AnnulloScontrino(ByVal sNumero As String, ByVal oData As DateTime, ByVal sSeriale As String) As Boolean
        Dim esito As Boolean = False
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True

            Dim soapEnvelopeXml As XmlDocument = Me.CreateSoapEnvelopeRefund(sNumero, oData, sSeriale)
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapRefundResponse(soapResult)

            If answer.success Then
                esito = answer.success
            Else
                Throw New Exception("Errore durante l'annullo scontrino:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return esito
    End Function

    ''' <summary>
    ''' A device failure throws, so this returns whatever GetDate produced from a successful
    ''' reply.
    ''' </summary>
    Public Function GetData() As DateTime?
        Dim result As New DateTime?()
        Dim url As String = Me.GetUrl
        Dim action As String = String.Empty
        Try
            Me.Occupata = True

            Dim soapEnvelopeXml As XmlDocument = CreateSoapEnvelopeGetDate()
            Dim webRequest As Net.HttpWebRequest = CreateWebRequest(url, action, Me.IndirizzoIP)
            SetSoapEnvelopeWebRequest(soapEnvelopeXml, webRequest)

            ' begin async call to web request.
            Dim asyncResult As IAsyncResult = webRequest.BeginGetResponse(Nothing, Nothing)

            ' Now, we poll the ‘done’ status of the call.
            asyncResult.AsyncWaitHandle.WaitOne()

            ' get the response
            Dim soapResult As String = String.Empty
            Using response As Net.WebResponse = webRequest.EndGetResponse(asyncResult)
                Using rd As New StreamReader(response.GetResponseStream)
                    soapResult = rd.ReadToEnd
                End Using
            End Using
            Dim answer As New SoapGetDateResponse(soapResult)

            If answer.success Then
                result = answer.GetDate
            Else
                Throw New Exception("Errore durante la richiesta GetDate:" & vbCrLf & answer.ToString)
            End If
        Finally
            Me.Occupata = False
        End Try
        Return result
    End Function

    Private Function GetUrl() As String
        Dim url As String = Me.IndirizzoHttp
        If Not url.EndsWith("/") Then url &= "/"
        url &= "cgi-bin/fpmate.cgi?devid=" & Me.DeviceID & "&timeout=" & Me.Timeout.ToString
        Return url
    End Function

    ''' <summary>
    ''' When an IP is given, the request is addressed to that IP and routed through the host (and
    ''' port) of IndirizzoHttp as a proxy. Otherwise the URL is used as it is. Every caller here passes
    ''' an empty action, so no SOAPAction header is added.
    ''' </summary>
    Private Function CreateWebRequest(url As String, action As String, ip As String) As Net.HttpWebRequest
        Dim myWebRequest As Net.HttpWebRequest = Nothing

        If Not String.IsNullOrEmpty(ip) Then
            Dim uri As Uri = New UriBuilder(url).Uri
            myWebRequest = Net.WebRequest.Create(uri.Scheme & "://" & ip & uri.PathAndQuery)
            myWebRequest.Proxy = New Net.WebProxy(uri.Authority, False)
        Else
            myWebRequest = Net.WebRequest.Create(url)
        End If

        If Not String.IsNullOrEmpty(action) Then myWebRequest.Headers.Add("SOAPAction", action)
        myWebRequest.ContentType = "text/xml;charset=""utf-8"""
        myWebRequest.Accept = "text/xml"
        myWebRequest.Method = "POST"
        Return myWebRequest
    End Function

    ''' <summary>
    ''' Zero-padded to two digits, so 5 gives "05". Values above 99 keep all their digits.
    ''' </summary>
    Private Function GetOperatore() As String
        Return Me.Operatore.ToString("00")
    End Function

    ''' <summary>
    ''' For sale and refund lines with StampaQuantitaUno set, 50 is added to the operator and
    ''' the result is not zero-padded. Operatore 10 gives "60". Every other element gets the
    ''' plain operator.
    ''' </summary>
    Private Function GetOperatore(ByVal bVendita As Boolean) As String
        If bVendita AndAlso Me.StampaQuantitaUno Then Return (Me.Operatore + 50).ToString
        Return Me.Operatore.ToString("00")
    End Function

    ''' <summary>
    ''' Element order inside printerFiscalReceipt is: begin, the items in the order they were
    ''' added, the directIO line, the optional lottery code, the optional abbuono total, the
    ''' payment total, the optional closing message, then end. A zero-quantity item throws here,
    ''' before any request is made.
    ''' </summary>
    Private Function CreateSoapEnvelopeReceipt(ByVal sCodiceFiscaleLotteria As String, ByVal ImportoPagato As Decimal, ByVal ImportoAbbuono As Decimal) As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerFiscalReceipt>" & vbCrLf
        soapEnvelopeString &= "      <beginFiscalReceipt operator=""" & Me.GetOperatore & """/>" & vbCrLf

        ' Items
        For Each item As Item In m_Items
            ' Items that are neither Item nor Text are skipped without error.
            If item.ItemType = Item.ItemTypeEnum.Item Then
                If item.Quantity > 0 Then
                    ' Decimal.ToString follows the current culture, which can give "2,50". The
                    ' comma is swapped so the device always gets "2.50". The Vat value is sent
                    ' as the department number.
                    soapEnvelopeString &= "      <printRecItem operator=""" & Me.GetOperatore(True) & """ description=""" & ClearString(item.Description) & """ quantity=""" & item.Quantity.ToString & """ unitPrice=""" & item.Price.ToString.Replace(",", ".") & """ department=""" & item.Vat.ToString & """ justification =""1""/>" & vbCrLf
                ElseIf item.Quantity < 0 Then
                    ' A negative quantity becomes a refund line sent with a positive quantity,
                    ' so -2 is sent as "2" at the same unit price.
                    soapEnvelopeString &= "      <printRecRefund operator=""" & Me.GetOperatore(True) & """ description=""" & ClearString(item.Description) & """ quantity=""" & (item.Quantity * -1).ToString & """ unitPrice=""" & item.Price.ToString.Replace(",", ".") & """ department=""" & item.Vat.ToString & """ justification =""1""/>" & vbCrLf
                Else
                    Throw New Exception("Errore durante la Stampa Scontrino: quantità zero")
                End If
            ElseIf item.ItemType = Item.ItemTypeEnum.Text Then
                soapEnvelopeString &= "      <printRecMessage operator=""" & Me.GetOperatore & """ messageType=""4"" message =""" & Security.SecurityElement.Escape(item.Description) & """/>" & vbCrLf
            End If
        Next

        ' Sconto Omaggio
        soapEnvelopeString &= "      <directIO command=""1078"" data=""1070000""/>" & vbCrLf

        ' Id Lotteria scontrini
        If Not String.IsNullOrEmpty(sCodiceFiscaleLotteria) AndAlso sCodiceFiscaleLotteria.Length = 8 Then
            soapEnvelopeString &= "       <printRecLotteryID operator=""" & Me.GetOperatore() & """ code=""" & sCodiceFiscaleLotteria & """/>" & vbCrLf
        ElseIf Not String.IsNullOrEmpty(sCodiceFiscaleLotteria) AndAlso sCodiceFiscaleLotteria.Length = 16 Then
            soapEnvelopeString &= "       <directIO command=""1061"" data=""" & Me.GetOperatore() & sCodiceFiscaleLotteria & """/>" & vbCrLf
        End If

        ' Payment
        If ImportoAbbuono <> 0 Then
            ' The abbuono is sent as its own total with paymentType 6 before the main payment,
            ' and only when it is not zero.
            soapEnvelopeString &= "       <printRecTotal operator=""" & Me.GetOperatore & """ description =""Sconto a pagare"" payment =""" & ImportoAbbuono.ToString.Replace(",", ".") & """ paymentType =""6"" justification=""1""/>" & vbCrLf
        End If
        ' index 1 is used only for an electronic payment that is flagged as already collected.
        ' Every other case sends index 0.
        Dim sPaymentString1 As String = If((Me.Pagamento = PagamentoTypeEnum.Elettronico AndAlso Me.PagamentoElettronicoRiscosso), " index=""1""", " index =""0""")
        ' The enum's name is printed as the description and its number is sent as paymentType.
        ' Elettronico, for example, sends description "Elettronico" and paymentType "2".
        soapEnvelopeString &= "      <printRecTotal operator=""" & Me.GetOperatore & """ description =""" & Me.Pagamento.ToString & """ payment =""" & ImportoPagato.ToString.Replace(",", ".") & """ paymentType =""" & CInt(Me.Pagamento).ToString & """" & sPaymentString1 & " justification=""1""/>" & vbCrLf

        ' Testo Finale
        If Not String.IsNullOrEmpty(Me.TestoFinale) Then soapEnvelopeString &= "      <printRecMessage operator=""" & Me.GetOperatore & """ messageType=""3"" index=""1"" font=""4"" message=""" & GetTestoFinale() & """/>" & vbCrLf

        soapEnvelopeString &= "      <endFiscalReceipt operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerFiscalReceipt>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        ' LoadXml needs well-formed text. Any unescaped value inserted above makes it throw
        ' XmlException before the request is created.
        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeRefund(ByVal sNumero As String, ByVal oData As DateTime, ByVal sSeriale As String) As XmlDocument
        ' Dashes in the number become spaces and the date is written as ddMMyyyy. "0012-0034"
        ' becomes "VOID 0012 0034 " followed by the date and the serial.
        Dim sMessaggio As String = "VOID " & sNumero.Replace("-", " ") & " " & oData.ToString("ddMMyyyy") & " " & sSeriale
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerFiscalReceipt>" & vbCrLf
        soapEnvelopeString &= "      <printRecMessage operator=""" & Me.GetOperatore & """ message=""" & sMessaggio & """ messageType=""4""/>" & vbCrLf
        soapEnvelopeString &= "    </printerFiscalReceipt>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopePrintZReport() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "      <printZReport operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeDisplayText(sTesto As String) As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>"
        soapEnvelopeString &= "   <printerCommand>"
        ' The text is cut to 40 characters and escaped, not passed through ClearString, so quotes,
        ' "<" and "&" are shown as they are.
        soapEnvelopeString &= "       <displayText operator=""" & Me.GetOperatore & """ data=""" & Security.SecurityElement.Escape(Left(sTesto, 40)) & """/>" & vbCrLf
        soapEnvelopeString &= "   </printerCommand>"
        soapEnvelopeString &= "  </s:Body>"
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeOpenDrawer() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>" & vbCrLf
        soapEnvelopeString &= "      <openDrawer operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopePrintXReport() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "      <printXReport operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopePrintXZReport() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "      <printXZReport operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerFiscalReport>" & vbCrLf
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeReset() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>"
        soapEnvelopeString &= "      <resetPrinter operator=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>"
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopGetPrinterStatus() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>"
        soapEnvelopeString &= "      <queryPrinterStatus operator=""" & Me.GetOperatore & """ statusType=""1""/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>"
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeGetSerial() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>"
        soapEnvelopeString &= "      <directIO command=""3217"" data=""" & Me.GetOperatore & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>"
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    ''' <summary>
    ''' The data field has a fixed layout: operator, "00", an activate flag of 1 or 0, "00", the
    ''' address padded to 64, then 64 more spaces. With Operatore 10 and activation that is
    ''' 2+2+1+2+64+64 = 133 characters. PadRight never shortens the address, so an address over
    ''' 64 characters pushes the fields after it out of place. An Operatore above 99 does the
    ''' same.
    ''' </summary>
    Private Function CreateSoapEnvelopeSendMail(bActivate As Boolean, sEmail As String) As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>"
        ' sEmail goes into the attribute without ClearString. A quote, "<" or "&" in it makes
        ' LoadXml throw before anything is sent. Deactivation passes an empty address, which
        ' sends 128 spaces.
        soapEnvelopeString &= "      <directIO command=""1146"" data=""" & Me.GetOperatore & "00" & (If(bActivate, "1", "0")) & "00" & sEmail.PadRight(64) & New String(" "c, 64) & """/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>"
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    Private Function CreateSoapEnvelopeGetDate() As XmlDocument
        ' Creating soap evnelope.
        Dim soapEnvelop As New XmlDocument

        ' Splitting the soap envelope for code readability.
        Dim soapEnvelopeString As String = "<?xml version=""1.0""?>" & vbCrLf
        soapEnvelopeString &= "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"">" & vbCrLf
        soapEnvelopeString &= "  <s:Body>" & vbCrLf
        soapEnvelopeString &= "    <printerCommand>"
        soapEnvelopeString &= "      <getDate/>" & vbCrLf
        soapEnvelopeString &= "    </printerCommand>"
        soapEnvelopeString &= "  </s:Body>" & vbCrLf
        soapEnvelopeString &= "</s:Envelope>" & vbCrLf

        soapEnvelop.LoadXml(soapEnvelopeString)
        Return soapEnvelop
    End Function

    ''' <summary>
    ''' Centers TestoFinale in 46 columns, with the odd extra space going on the right.
    ''' "Arrivederci e Grazie" (20 characters) gets 13 spaces on each side. Longer text is sent
    ''' unpadded and uncut. Characters ClearString removes afterwards make the line shorter than
    ''' 46.
    ''' </summary>
    Private Function GetTestoFinale() As String
        If Me.TestoFinale.Length < 46 Then
            Dim iSpazi As Integer = 46 - Me.TestoFinale.Length
            Dim iSpaziSinistra As Integer = iSpazi \ 2
            Dim iSpaziDestra As Integer = iSpazi - iSpaziSinistra
            Return Me.ClearString(New String(" "c, iSpaziSinistra) & Me.TestoFinale & New String(" "c, iSpaziDestra))
        End If
        Return Me.ClearString(Me.TestoFinale)
    End Function

    ''' <summary>
    ''' Disposing the stream completes the request body. This must happen before
    ''' BeginGetResponse. The declaration carries no encoding, so Save writes UTF-8, which
    ''' matches the Content-Type.
    ''' </summary>
    Private Sub SetSoapEnvelopeWebRequest(soapEnvelopeXml As XmlDocument, webRequest As Net.HttpWebRequest)
        Using stream As Stream = webRequest.GetRequestStream()
            soapEnvelopeXml.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Set True at the start of each public device call and False in its Finally. Nothing in
    ''' this class waits on it, so two overlapping calls both go through. Only code in the same
    ''' assembly can set it.
    ''' </summary>
    Public Property Occupata As Boolean
        Get
            Return m_Occupata
        End Get
        Friend Set(ByVal value As Boolean)
            m_Occupata = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy. Edits made through it change the next receipt, and
    ''' StampaScontrino empties it.
    ''' </summary>
    Public ReadOnly Property Items As List(Of Item)
        Get
            Return m_Items
        End Get
    End Property

    ''' <summary>
    ''' The numeric values are sent to the device as paymentType and the names are printed on
    ''' the receipt. Renumbering or renaming a member changes what the device receives.
    ''' </summary>
    Public Enum PagamentoTypeEnum As Integer
        Contante = 0
        Assegno = 1
        Elettronico = 2
        Ticket = 3
        Credito = 4
        AltroPagamento = 5
    End Enum

    ''' <summary>
    ''' The key is checked against a fixed list. When it is missing, the About form is shown
    ''' modally and blocks until it is closed. Printing then carries on, because nothing here
    ''' throws or returns early.
    ''' </summary>
    Private Sub CheckLicenza()
        Dim aLicenze As New List(Of String)
        Dim bLicenza As Boolean
        aLicenze.Add("<LICENSE_KEY_1>")
        aLicenze.Add("<LICENSE_KEY_2>")
        aLicenze.Add("<LICENSE_KEY_3>")
        bLicenza = aLicenze.Contains(Licenza)

        If bLicenza = False Then
            Using form As New frmAbout
                form.ShowDialog()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds text that is safe to put inside an XML attribute. It walks the string one
    ''' character at a time (Mid is 1-based), turns commas into dots and double quotes into
    ''' single quotes, and keeps only codes 32 to 125. That drops control characters, "~" and
    ''' every non-ASCII letter, so "Caffè" becomes "Caff". An empty string returns empty, and
    ''' Nothing throws on s.Length.
    ''' </summary>
    Private Function ClearString(ByVal s As String) As String
        Dim sRisposta As String = String.Empty
        Dim iLen As Integer = s.Length
        For i As Integer = 1 To iLen
            Dim c As String = Mid(s, i, 1)
            If c = "," Then
                c = "."
            ElseIf c = """" Then
                c = "'"
            End If
            Dim iCode As Integer = AscW(c)
            If iCode >= 32 AndAlso iCode <= 125 Then sRisposta &= c
        Next
        ' These replacements run after the filter, so "<", ">" and "&" never reach LoadXml.
        ' For example 'Vino "Rosso" & Co, 0,75' becomes "Vino 'Rosso' e Co. 0.75".
        Return sRisposta.Replace("<", "(").Replace(">", ")").Replace("&", "e")
    End Function

End Class
