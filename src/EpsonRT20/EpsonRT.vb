Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Security

''' <summary>
''' Classe di controllo stampante fiscale
''' </summary>
Public Class EpsonRT
    ''' <summary>
    ''' Classe principale rt
    ''' </summary>
    ''' <param name="sIndirizzoHttp">Indirizzo server stampanti fiscali</param>
    Public Sub New(sIndirizzoHttp As String)
        ' Without an IP, requests go straight to the host in sIndirizzoHttp.
        Me.IndirizzoHttp = sIndirizzoHttp
    End Sub
    ''' <summary>
    ''' Classe principale rt
    ''' </summary>
    ''' <param name="sIndirizzoHttp">Indirizzo server stampanti fiscali</param>
    ''' <param name="sIndirizzoIP">Indirizzo IP se ritirato via proxy</param>
    Public Sub New(sIndirizzoHttp As String, sIndirizzoIP As String)
        ' With an IP set, every request connects to that IP and keeps the host name from
        ' sIndirizzoHttp.
        Me.IndirizzoHttp = sIndirizzoHttp
        Me.IndirizzoIP = sIndirizzoIP
    End Sub
    ''' <summary>
    ''' Nome dominio di ricezione
    ''' </summary>
    Public Property IndirizzoHttp As String

    ''' <summary>
    ''' Nome dominio reale def.string.empty
    ''' </summary>
    Public Property IndirizzoIP As String = String.Empty

    ''' <summary>
    ''' ID del Dispositivo
    ''' </summary>
    Public Property DeviceID As String = "00000001"

    ''' <summary>
    ''' Timeout richiesta (Default 10 sec.)
    ''' </summary>
    Public Property Timeout As Integer = 10000

    ''' <summary>
    ''' Identificazione operatore
    ''' </summary>
    Public Property Operatore As Integer = 10

    ''' <summary>
    ''' Rappresenta la quantità
    ''' </summary>
    Public Property StampaQuantitaUno As Boolean = False

    ''' <summary>
    ''' Tipo di pagamento
    ''' </summary>
    Public Property Pagamento As PagamentoTypeEnum = PagamentoTypeEnum.Contante

    ''' <summary>
    ''' Impostare a true se il pagamento elettronico è Curtificato
    ''' </summary>
    Public Property PagamentoElettronicoRiscosso As Boolean = False

    ''' <summary>
    ''' Stringa di parse
    ''' </summary>
    Public ParseDateTimeString As String = "yyyy-MM-dd'T'HH:mm:ss"

    ''' <summary>
    ''' Testo finale scontrino
    ''' </summary>
    Public Property TestoFinale As String = "Grazie e alla prossima"
    ''' <summary>
    ''' Licenza utente
    ''' </summary>
    Public Property Licenza As String = String.Empty

    ''' <summary>
    ''' Propietà privata Occupata
    ''' </summary>
    Private _Occupata As Boolean = False

    ''' <summary>
    ''' Propietà privata 
    ''' </summary>
    Public Property Occupata As Boolean
        Get
            Return _Occupata
        End Get
        Friend Set(value As Boolean)
            ' The setter is Friend, so code outside the assembly can read the busy flag but not
            ' change it.
            _Occupata = value
        End Set
    End Property
    ''' <summary>
    ''' Lista dei prodotti da stampare
    ''' </summary>
    Private _Items As New List(Of Item)

    ''' <summary>
    ''' Lista di prodotti da stampare
    ''' </summary>
    Public ReadOnly Property Items As List(Of Item)
        Get
            ' The property hands out the internal list itself, so caller changes go into the next
            ' receipt.
            Return _Items
        End Get
    End Property
    ''' <summary>
    ''' Aggiunta linea di testo all'oggetto 
    ''' </summary>
    ''' <param name="sTesto"></param>
    Public Sub AggiungiTesto(sTesto As String)
        Dim oItem As New Item(sTesto)
        _Items.Add(oItem)
    End Sub

    ''' <summary>
    ''' Aggiunge una riga in _items
    ''' </summary>
    Public Sub AggiungiRiga(sDescription As String, iQuantity As Integer, dPrice As Decimal, iVat As Integer)
        ' Quantity is not checked here; a zero is only rejected when the receipt is built.
        Dim oItem As New Item(sDescription, iQuantity, dPrice, iVat)
        _Items.Add(oItem)
    End Sub

    ''' <summary>
    ''' Visualizza display 2x16
    ''' </summary>
    ''' <param name="sText"></param>
    Public Function VisualizzaDisplay(sText As String) As Boolean

        ' The URL is built outside the Try, so a null IndirizzoHttp throws before Occupata is set.
        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty


        Dim bRit As Boolean = False
        Try
            ' Occupata stays True for the whole request and is reset in Finally, even when the
            ' call throws.
            Occupata = True
            Dim _XmlDocument As XmlDocument = GetXMLDisplay(sText)
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            ' WaitOne has no limit, so the calling thread blocks until the proxy answers or the
            ' connection fails; the begin/wait/end sequence behaves like a synchronous call.
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            ' EndGetResponse throws WebException for non-success HTTP statuses; that exception
            ' propagates after the Finally runs.
            Using lWebResponse As WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New StreamReader(lWebResponse.GetResponseStream())
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As ZReportResponse = New ZReportResponse(result)
            ' Returns True or throws, so a caller can treat any normal return as success.
            If lEpsonReponse.success Then
                Return lEpsonReponse.success
            Else
                Throw New Exception("Errore Chiamata Stampa " & lEpsonReponse.ToString())
            End If
        Finally
            Occupata = False
        End Try

        Return bRit
    End Function
    ''' <summary>
    ''' Stampa scontrino
    ''' </summary>
    ''' <param name="vImportoPagato"></param>
    Public Function StampaScontrino(vImportoPagato As Decimal) As String
        'definisce lo scontrino da stampare
        Return StampaScontrino(String.Empty, vImportoPagato, 0)
    End Function
    ''' <summary>
    ''' Rappresenta l'abbuono
    ''' </summary>
    ''' <param name="vImportoPagato"></param>
    ''' <param name="vImportoAbbuono"></param>
    Public Function StampaScontrino(vImportoPagato As Decimal, vImportoAbbuono As Decimal) As String
        'definisce lo scontrino da stampare
        Return StampaScontrino(String.Empty, vImportoPagato, vImportoAbbuono)
    End Function

    ''' <summary>
    ''' rappresenta l'abbuono
    ''' </summary>
    ''' <param name="sCodiceFiscaleLotteria"></param>
    ''' <param name="vImportoPagato"></param>
    ''' <param name="vImportoAbbuono">rappresenta l'abbuono</param>
    Public Function StampaScontrino(sCodiceFiscaleLotteria As String, vImportoPagato As Decimal, vImportoAbbuono As Decimal) As String
        Return StampaScontrino(sCodiceFiscaleLotteria, vImportoPagato, vImportoAbbuono, String.Empty)
    End Function

    ''' <summary>
    ''' Stampa scontrino
    ''' </summary>
    ''' <param name="vImportoPagato">Cifra in Euro senza cifre decimali</param>
    ''' <param name="vImportoAbbuono">Cifra in Euro senza cifre decimali</param>
    ''' <param name="sCodiceFiscaleLotteria">Carattere ASCII stampabile max. 40 caratteri</param>
    ''' <param name="sEmail">Fissa SubPdf con utilizzo della email</param>
    ''' <returns>Numero Scontrino/Ricevuta/Fattura</returns>
    Public Function StampaScontrino(sCodiceFiscaleLotteria As String, vImportoPagato As Decimal, vImportoAbbuono As Decimal, sEmail As String) As String
        ' The item list is emptied in Finally on every exit, success or failure, so after a failed
        ' receipt the caller must add the items again before retrying.
        Dim sReturnNumber As String = String.Empty

        ' The licence is checked before Occupata is set and before any request, so a rejected
        ' licence sends nothing and leaves the item list untouched.
        If Not (LicenzaUtente()) Then
            Throw New Exception("Cliente disabilitato al seguito, contattare il proprio interlocutore commerciale")
        End If

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True
            ' The address is set inside the Try, so a failure here still runs the Finally, which
            ' clears the items and resets the address.
            If Not String.IsNullOrEmpty(sEmail) Then
                SetEmail(sEmail)
            End If
            'definisce lo scontrino da stampare
            Dim _XmlDocument As XmlDocument = CreateScontrinoXML(sCodiceFiscaleLotteria, vImportoPagato, vImportoAbbuono)
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            ' The receipt number is parsed from the proxy reply using ParseDateTimeString.
            Dim lEpsonReponse = New FiscalReceiptResponse(result, ParseDateTimeString)
            'controllo errori
            If lEpsonReponse.success Then
                ' The number is returned only on success; every failure path throws, so an empty
                ' return is never a failure signal.
                sReturnNumber = lEpsonReponse.GetFiscalReceiptKey()
            Else
                Throw New Exception("Errore Chiamata Stampa " & lEpsonReponse.ToString())
            End If
        Finally
            ' The address is cleared only when one was given, so the e-mail setting applies only
            ' to this receipt.
            If Not String.IsNullOrEmpty(sEmail) Then
                UnSetEmail()
            End If
            'mi accerto di cancellare sempre la lista dopo un tot. di stampe
            'permettendo un doppio utilizzo del componente
            _Items.Clear()
            Occupata = False
        End Try
        Return sReturnNumber
    End Function
    ''' <summary>
    ''' Chiusura Giornata, aiuta a stampare e richiudere la giornata
    ''' </summary>
    Public Function StampaRapportoChiusuraGiornaliera() As Boolean

        Dim bRit As Boolean = False

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = GeneraRapportoEnd()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonResponse As ZReportResponse = New ZReportResponse(result)
            ' As in the other report calls, the result is True or an exception.
            If lEpsonResponse.success Then
                Return lEpsonResponse.success
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonResponse.ToString())
            End If
        Finally
            Occupata = False
        End Try

        'finale
        Return bRit

    End Function
    ''' <summary>
    ''' AperturaCassetto, apre cassetto stampante
    ''' </summary>
    Public Sub AperturaCassetto()

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = CreateCassettoOPenRequest()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            ' Only the success flag of this reply is used.
            Dim lEpsonReponse As StatusResponse = New StatusResponse(result)
            'controllo errori
            If Not lEpsonReponse.success Then
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

    End Sub

    ''' <summary>
    ''' Stampa Rapporto Finanziario
    ''' </summary>
    Public Function StampaRapportoFinanziario() As Boolean

        Dim bRit As Boolean = False

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = GeneraRapportoPeriodico()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)

            callback.AsyncWaitHandle.WaitOne()

            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As ZReportResponse = New ZReportResponse(result)
            'controllo errori
            If lEpsonReponse.success Then
                Return lEpsonReponse.success
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

        'finale
        Return bRit

    End Function
    ''' <summary>
    ''' Stampa rapporto finale-periodico di chiusura con azzeramento
    ''' </summary>
    Public Function StampaRapportoFinanziarioChiusuraGiornaliera() As Boolean
        Dim bRit As Boolean = False

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = GeneraRapportoEndPeriodicoAzzeramento()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As ZReportResponse = New ZReportResponse(result)
            'controllo errori
            If lEpsonReponse.success Then
                Return lEpsonReponse.success
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

        'finale
        Return bRit

    End Function
    ''' <summary>
    ''' ricupera il tipo di dispositivo
    ''' </summary>
    Public Function GetTipoDispositivo() As String
        Dim tipoDispositivo As String = String.Empty

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = RichiediTipoDevice()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As RealTimeStatusResponse = New RealTimeStatusResponse(result)
            'controllo errori
            If lEpsonReponse.success Then
                ' Returns the device type on success and throws otherwise.
                Return lEpsonReponse.rtType
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

        Return tipoDispositivo
    End Function

    ''' <summary>
    ''' Setta Email
    ''' </summary>
    ''' <param name="CaseEmail"></param>
    Private Sub SetEmail(CaseEmail As String)
        Dim sUrl As String = GetIndirizzoRT()
        Dim data As String = String.Empty

        ' This repeats the caller's check, so an empty address sends no request at all.
        If Not String.IsNullOrEmpty(CaseEmail) Then
            ' The PDF flag is always true on this path because the address is known to be
            ' non-empty.
            Dim _XmlDocument As XmlDocument = CostruisciEmail(Not String.IsNullOrEmpty(CaseEmail), CaseEmail)
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            ' These calls do not touch Occupata; they rely on running inside a caller's Try.
            Dim lEpsonReponse As PrinterResponse = New PrinterResponse(result)

            If Not lEpsonReponse.success Then
                Throw New Exception("Errore in setEmail  " & lEpsonReponse.ToString())
            End If

        End If
    End Sub
    ''' <summary>
    ''' Annulla Email
    ''' </summary>
    Private Sub UnSetEmail()
        Dim sUrl As String = GetIndirizzoRT()
        Dim data As String = String.Empty
        ' An empty address with the flag off writes 128 spaces into the e-mail field.
        Dim _XmlDocument As XmlDocument = CostruisciEmail(False, String.Empty)
        Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
        SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
        Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
        callback.AsyncWaitHandle.WaitOne()
        Dim result As String = String.Empty
        Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
            Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                result = txtReader.ReadToEnd()
            End Using
        End Using
        Dim lEpsonReponse As PrinterResponse = New PrinterResponse(result)

        If Not lEpsonReponse.success Then
            Throw New Exception("Errore in setEmail  " & lEpsonReponse.ToString())
        End If

    End Sub
    ''' <summary>
    ''' Ricupera il numero seriale del dispositivo
    ''' </summary>
    ''' <param name="sTipoDispositivo"></param>
    Public Function GetNumeroSeriale(sTipoDispositivo As String) As String
        Dim rit As String = String.Empty
        Dim sUrl As String = GetIndirizzoRT()
        Dim data As String = String.Empty

        Try
            Occupata = True
            Dim _XmlDocument As XmlDocument = RichiediNumeroSeriale()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As PrinterResponse = New PrinterResponse(result)
            If lEpsonReponse.success Then
                ' The serial is extracted from the reply according to sTipoDispositivo.
                Return lEpsonReponse.ReorderResponseData(sTipoDispositivo)
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If
        Finally
            Occupata = False
        End Try

        Return rit
    End Function
    ''' <summary>
    ''' resetta la stampante fiscale
    ''' </summary>
    Public Sub ResetStampante()
        ' This overload leaves any configured e-mail address in place.
        ResetStampante(False)
    End Sub
    ''' <summary>
    ''' resetta la stampante fiscale
    ''' </summary>
    ''' <param name="bResetEmail"></param>
    Public Sub ResetStampante(bResetEmail As Boolean)
        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = CostruisciReset()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As StatusResponse = New StatusResponse(result)
            If Not lEpsonReponse.success Then
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If
            ' The address is cleared only after a successful reset. If the reset throws, any
            ' e-mail setting stays on the printer.
            If bResetEmail Then
                UnSetEmail()
            End If
        Finally
            Occupata = False
        End Try
    End Sub
    ''' <summary>
    ''' annulla lo scontrino
    ''' </summary>
    ''' <param name="sNumero">dati ricevuti in seguito una stampa</param>
    ''' <param name="oData">dati ricevuti in seguito una stampa</param>
    ''' <param name="sSeriale">dati ricevuti in seguito una stampa</param>
    Public Function AnnulloScontrino(sNumero As String, oData As Date, sSeriale As String) As Boolean
        Dim bRit As Boolean = False

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            ' Number, date and serial are placed into the void command unchanged apart from the
            ' "#" removal and escaping.
            Dim _XmlDocument As XmlDocument = CreaDocumentoAnnullo(sNumero, oData, sSeriale)
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using

            ' True on success, otherwise an exception; this method never returns False after a
            ' completed request.
            Dim lEpsonReponse As PrinterStatusResponse = New PrinterStatusResponse(result)

            If lEpsonReponse.success Then
                Return lEpsonReponse.success
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

        'finale
        Return bRit

    End Function
    ''' <summary>
    ''' Ricupera la data, per la stampante
    ''' </summary>
    Public Function GetData() As Date?
        Dim rit As Date? = Nothing

        Dim sUrl As String = GetIndirizzoRT()

        Dim data As String = String.Empty

        Try
            Occupata = True

            Dim _XmlDocument As XmlDocument = CreateRichiestaDatiStampante()
            Dim _httpRequest As HttpWebRequest = GetHttpWebRequest(sUrl, data, IndirizzoIP)
            SetRequestStreamFromXmlDocument(_XmlDocument, _httpRequest)
            Dim callback As IAsyncResult = _httpRequest.BeginGetResponse(Nothing, Nothing)
            callback.AsyncWaitHandle.WaitOne()
            Dim result As String = String.Empty
            Using lWebResponse As System.Net.WebResponse = _httpRequest.EndGetResponse(callback)
                Using txtReader As New System.IO.StreamReader(lWebResponse.GetResponseStream())
                    'in questa stringa sono inviate da epson/proxy tutti i parametri della risposta
                    result = txtReader.ReadToEnd()
                End Using
            End Using
            Dim lEpsonReponse As PrinterDateTimeResponse = New PrinterDateTimeResponse(result)
            If lEpsonReponse.success Then
                ' The date is returned on success; failures throw, so the caller never gets
                ' Nothing back from a completed request.
                Return lEpsonReponse.ToDateTime()
            Else
                Throw New Exception("Errore Chiamata Stampa" & lEpsonReponse.ToString())
            End If

        Finally
            Occupata = False
        End Try

        Return rit
    End Function

    ''' <summary>
    ''' Ricupera indirizzo base intero con device id
    ''' </summary>
    Private Function GetIndirizzoRT() As String
        Dim sUrl As String = IndirizzoHttp


        ' A slash is added only when missing, so bases with and without a trailing slash give the
        ' same URL. IndirizzoHttp must not be Nothing.
        If Not sUrl.EndsWith("/") Then
            sUrl = sUrl & "/"
        End If

        ' Example: a base without a trailing slash and the defaults give
        ' "<base>/hasar00000001?timeout=10000". Timeout travels only in this query string; it is
        ' never set on the HttpWebRequest itself.
        sUrl = sUrl & "hasar" & DeviceID & "?timeout=" & Timeout.ToString()
        Return sUrl
    End Function
    ''' <summary>
    ''' Genera comunicazione Proxy/Stampante
    ''' </summary>
    ''' <param name="sUrl"></param>
    ''' <param name="sDeviceId"></param>
    ''' <param name="sIpAddr"></param>
    Private Function GetHttpWebRequest(sUrl As String, sDeviceId As String, sIpAddr As String) As HttpWebRequest


        Dim res As HttpWebRequest = Nothing

        ' A blank or whitespace IndirizzoIP means a direct request to the built URL.
        If (Not String.IsNullOrWhiteSpace(sIpAddr)) Then

            Dim uriRequest As Uri = New UriBuilder(sUrl).Uri
            ' The connection goes to the IP in IndirizzoIP while scheme, path and query come from
            ' the built URL, so routing by host name is bypassed. The URL's port is kept unless
            ' IndirizzoIP gives its own (a colon after any IPv6 bracket).
            Dim Uridest As String = uriRequest.Scheme & "://" & sIpAddr & If(sIpAddr.LastIndexOf(":"c) > sIpAddr.LastIndexOf("]"c), String.Empty, ":" & uriRequest.Port) & uriRequest.PathAndQuery

            res = WebRequest.Create(Uridest)
            ' Host is put back to the name from IndirizzoHttp, so the receiving server still sees
            ' the original host even though the socket connects to the IP.
            res.Host = uriRequest.Host
        Else
            res = WebRequest.CreateHttp(sUrl)
        End If

        ' The header is added only for a non-blank value.
        If Not String.IsNullOrWhiteSpace(sDeviceId) Then
            res.Headers.Add("ServerID", sDeviceId)
        End If

        res.ContentType = "text/html; charset=""utf-8"""
        res.Accept = "text/*"
        ' Every command, including read-only queries, goes out as a POST with the XML as its body.
        res.Method = "POST"

        Return res
    End Function
    ''' <summary>
    ''' OperatoreToStringLow, da integer a string
    ''' </summary>
    Private Function OperatoreToStringLow() As String
        ' Two-digit padding: operator 5 gives "05", while 123 stays "123".
        Return Me.Operatore.ToString("00")
    End Function
    ''' <summary>
    ''' OperatoreToStringLow, da integer a string
    ''' </summary>
    Private Function OperatoreToStringLow(IncrementoPerQuantita As Boolean) As String
        ' With StampaQuantitaUno set, item lines carry the operator plus 50 without zero padding,
        ' e.g. operator 10 becomes "60". Otherwise the padded form is used.
        If (IncrementoPerQuantita AndAlso StampaQuantitaUno) Then
            Return (Me.Operatore + 50).ToString
        Else
            Return Me.Operatore.ToString("00")
        End If
    End Function
    ''' <summary>
    ''' Crea il documento XML da inviare al Server (Intestazione/footer)
    ''' </summary>
    ''' <returns>Documento XML</returns>
    Private Function CreateScontrinoXML(sCodiceFiscaleLotteria As String, vImportoPagato As Decimal, vImportoAbbuono As Decimal) As XmlDocument
        Dim oReturn As XmlDocument = New XmlDocument()

        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa += "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        ' The receipt is opened with the operator before any item line is written.
        sstringa += "<directIO command=""1100"" data=""," & OperatoreToStringLow() & ",0"" />"
        'Body dello scontrino
        For Each oItem As Item In Me._Items
            Select Case oItem.ItemType
                Case Item.ItemTypeEnum.Item
                    ' A positive quantity is a sale line; a negative one is a refund line sent
                    ' with the absolute value.
                    If (oItem.Quantity > 0) Then
                        ' Price uses the current culture and then swaps a comma for a dot, so
                        ' 12,50 becomes "12.50" under Italian settings. Decimal.ToString() adds no
                        ' thousands separators.
                        sstringa &= "<printRecItem justification = """ & OperatoreToStringLow(True) & """ description=""" & CleanText(oItem.Description) & """ quantity=""" & oItem.Quantity.ToString & """ unitPrice=""" & oItem.Price.ToString.Replace(",", ".") & """ department=""" & oItem.Vat.ToString & """/>"
                    ElseIf (oItem.Quantity < 0) Then
                        sstringa &= "<printRecRefund justification = """ & OperatoreToStringLow(True) & """ description=""" & CleanText(oItem.Description) & """ quantity=""" & (oItem.Quantity * -1).ToString & """ unitPrice=""" & oItem.Price.ToString.Replace(",", ".") & """ department=""" & oItem.Vat.ToString & """/>"
                    Else
                        ' A zero quantity aborts the whole receipt before anything is sent,
                        ' because the document is built before the request is made.
                        Throw New Exception("Uuuupssss, un valore di quantita a zero, nn posso onorare la stampa")
                    End If
                Case Item.ItemTypeEnum.Text
                    ' Plain text lines are escaped with SecurityElement.Escape, not CleanText, so
                    ' commas and non-ASCII characters are kept.
                    sstringa &= "<directIO command=""1800"" data="",0," & OperatoreToStringLow() & "," & SecurityElement.Escape(oItem.Description) & ",1,1"" />"

            End Select
        Next
        'cf
        If Not String.IsNullOrEmpty(sCodiceFiscaleLotteria) Then
            ' Only codes of exactly 8 or 16 characters produce a command. Any other non-empty
            ' length is skipped without error.
            If sCodiceFiscaleLotteria.Length = 8 Then
                sstringa &= "<directIO command=""1100"" data="",1," & OperatoreToStringLow() & ",1189," & SecurityElement.Escape(sCodiceFiscaleLotteria) & """ />"
            ElseIf sCodiceFiscaleLotteria.Length = 16 Then
                sstringa &= "<directIO command=""1100"" data="",1," & OperatoreToStringLow() & SecurityElement.Escape(sCodiceFiscaleLotteria) & """ />"
            End If
        End If
        'abbuono
        If vImportoAbbuono <> 0 Then
            ' Any non-zero amount is sent, negative amounts included; zero adds no command.
            sstringa &= "<directIO command=""1789"" data="",0," & OperatoreToStringLow() & ", Totale, " & vImportoAbbuono.ToString.Replace(",", ".") & """ />"
        End If
        Dim letExtraField As String
        ' The numeric value of Pagamento is sent below through ToString("D"), so reordering or
        ' inserting PagamentoTypeEnum members changes the code the printer receives. The name is
        ' sent as well, through ToString.
        If Me.Pagamento = PagamentoTypeEnum.Elettronico AndAlso PagamentoElettronicoRiscosso Then
            letExtraField = "PagatoInContanti"
        Else
            letExtraField = String.Empty
        End If

        'Total
        sstringa &= "<directIO command=""1790"" data="",4," & OperatoreToStringLow() & "," & Me.Pagamento.ToString & "," & vImportoPagato.ToString.Replace(",", ".") & ",," & Me.Pagamento.ToString("D") & "" & letExtraField & "\1,\127"" />"
        'print just a message
        If Not String.IsNullOrEmpty(TestoFinale) Then
            ' Reached only for non-empty TestoFinale, so CentraTestoFinale never sees Nothing.
            sstringa &= "<directIO command=""1800"" data="",0," & OperatoreToStringLow() & "," & CentraTestoFinale() & ",1,1"" />"
        End If
        'chiusura scontrino
        sstringa &= "<directIO command=""1100"" data="",3,1," & OperatoreToStringLow() & """ />"
        sstringa &= "<directIO command=""770"" data="""" />"
        sstringa &= "<directIO command=""1020"" data="""" />"

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        ' LoadXml parses the assembled text, so any markup the inserted values leave unescaped
        ' throws XmlException here, before any request is made.
        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function

    ''' <summary>
    ''' Crea documento XML Annullo Scontrino
    ''' </summary>
    ''' <param name="sNumero"></param>
    ''' <param name="oData"></param>
    ''' <param name="sSeriale"></param>
    Private Function CreaDocumentoAnnullo(sNumero As String, oData As Date, sSeriale As String) As XmlDocument
        'splitto il numero epson
        Dim sNumeroDocumento As String = SecurityElement.Escape(sNumero.Replace("#", ""))

        ' The date format is fixed here. The unquoted T is a literal because it is not a format
        ' specifier, and changing ParseDateTimeString has no effect on this document. A "#" in the
        ' receipt number is removed before escaping.
        Dim sReceiptData As String = "<receiptData>" & sNumeroDocumento & "</receiptData><printerDateTime>" & oData.ToString("yyyy-MM-ddTHH:mm:ss") & "</printerDateTime><printerSerial>" & SecurityElement.Escape(sSeriale) & "</printerSerial>"

        Dim oReturn As XmlDocument = New XmlDocument()
        Dim sString As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sString &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sString &= "<directIO command=""1790"" data="",4," & OperatoreToStringLow() & ",7,1.00,,,187,1,," & vbTab & SecurityElement.Escape(sReceiptData) & """/>"
        sString &= "<directIO command=""1020"" data=""""/>"
        sString &= "<directIO command=""770"" data=""""/>"
        sString &= "</printerCommand>"
        sString &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sString)
        Return oReturn

    End Function
    ''' <summary>
    ''' Richiesta orario stampante fiscale
    ''' </summary>
    Private Function CreateRichiestaDatiStampante() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",18,""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.
        sstringa &= "<directIO command=""1020"" data=""""/>" ' invia la stampa.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function

#Region "EmailConfig"
    ''' <summary>
    ''' Setta EMail destinatario scontrino
    ''' </summary>
    ''' <param name="bInvioPdf"></param>
    ''' <param name="sCaseEmail"></param>
    Private Function CostruisciEmail(bInvioPdf As Boolean, sCaseEmail As String) As XmlDocument
        Dim oReturn As XmlDocument = New XmlDocument()
        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        ' The address is padded to 64 characters and followed by 64 more spaces. A 10-character
        ' address therefore gives 10 + 54 + 64 = 128 characters. PadRight never truncates, so an
        ' address longer than 64 lengthens the field. The flag is "3" when a PDF should be sent
        ' and "0" otherwise.
        sstringa &= "<directIO command=""1100"" data="",5" & OperatoreToStringLow() & "00" & If(bInvioPdf, "3", "0") & "00" & SecurityElement.Escape(sCaseEmail.PadRight(64)) & New String(" "c, 64) & """/>"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>"
        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
#End Region
    ''' <summary>
    ''' rapporto periodico
    ''' </summary>
    Private Function GeneraRapportoPeriodico() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",39," & OperatoreToStringLow() & "," & "" & """/>"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function

    ''' <summary>
    ''' Rapporto finale+Chiusura giornaliera
    ''' </summary>
    Private Function GeneraRapportoEnd() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",21," & OperatoreToStringLow() & "," & "" & """/>"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.
        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function

    ''' <summary>
    ''' Stampa rapportoFinanziario Finale+Azzera
    ''' </summary>
    Private Function GeneraRapportoEndPeriodicoAzzeramento() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",13," & OperatoreToStringLow() & "," & "" & """/>"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' richiede numero seriale
    ''' </summary>
    Private Function RichiediNumeroSeriale() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",19," & OperatoreToStringLow() & "," & "" & """/> "
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' richiede il tipo di device
    ''' </summary>
    Private Function RichiediTipoDevice() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",20," & OperatoreToStringLow() & "," & "device" & """ />"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' Azzera stampante
    ''' </summary>
    Private Function CostruisciReset() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",10," & OperatoreToStringLow() & "," & "" & """/>"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>"
        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' Costruisce Xml che cmque servirà, epson standard
    ''' </summary>
    ''' <param name="sTesto"></param>
    Private Function GetXMLDisplay(sTesto As String) As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()

        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        ' The text is cut to 40 characters before escaping, so entities added by escaping do not
        ' count toward the limit.
        sstringa &= "<directIO command=""1000"" data=""," & OperatoreToStringLow() & "," & SecurityElement.Escape(Left(sTesto, 40)) & """ />"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.
        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' Apre cassetto stampante fiscale
    ''' </summary>
    Private Function CreateCassettoOPenRequest() As XmlDocument


        Dim oReturn As XmlDocument = New XmlDocument()


        Dim sstringa As String = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Header/><s:Body xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema\"">"
        sstringa &= "<printerCommand xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"">"
        sstringa &= "<directIO command=""1100"" data="",17," & OperatoreToStringLow() & """ />"
        sstringa &= "<directIO command=""1020"" data=""""/>"
        sstringa &= "<directIO command=""770"" data=""""/>" ' dichiara chi.

        'footer
        sstringa &= "</printerCommand>"
        sstringa &= "</s:Body></s:Envelope>"

        oReturn.LoadXml(sstringa)

        Return oReturn

    End Function
    ''' <summary>
    ''' Centra il testo finale su 46 caratteri e lo pulisce per la stampa
    ''' </summary>
    Private Function CentraTestoFinale() As String
        ' Centres on 46 columns, with the odd extra space on the right. Example: the default text
        ' of 22 characters gives 24 spaces, split as 12 and 12; a 21-character text gets 12 on the
        ' left and 13 on the right. Text of 46 or more characters is neither padded nor cut.
        If TestoFinale.Length < 46 Then
            Dim difr As Integer = 46 - TestoFinale.Length

            Dim halfdif1 As Integer = difr \ 2

            Dim halfdif2 As Integer = difr - halfdif1
            Return CleanText(New String(" "c, halfdif1) & TestoFinale & New String(" "c, halfdif2))
        Else
            Return CleanText(TestoFinale)

        End If
    End Function
    ''' <summary>
    ''' Scrive il documento XML nello stream della richiesta
    ''' </summary>
    ''' <param name="_XmlDocument"></param>
    ''' <param name="_httpRequest"></param>
    Private Sub SetRequestStreamFromXmlDocument(_XmlDocument As XmlDocument, _httpRequest As HttpWebRequest)
        'set request stream
        Using lRequestStream As IO.Stream = _httpRequest.GetRequestStream()
            ' The Using closes the request stream, which completes the body before
            ' BeginGetResponse is called.
            _XmlDocument.Save(lRequestStream)
        End Using
    End Sub
    ''' <summary>
    ''' verifica che esista un licenza client
    ''' </summary>
    Private Function LicenzaUtente() As Boolean
        ' An exact, case-sensitive match against either resource string is required. Licenza must
        ' not be Nothing, or Equals throws. Only StampaScontrino checks the licence; the other
        ' operations here run without it.
        Return Me.Licenza.Equals(My.Resources.Licenza1) OrElse Me.Licenza.Equals(My.Resources.Licenza2)
    End Function
    ''' <summary>
    ''' Rimuove caratteri vietati in stampa
    ''' </summary>
    ''' <param name="st1"></param>
    Private Function CleanText(ByVal st1 As String) As String
        Dim intP As Integer
        Dim st2 As String = String.Empty
        Dim k As String
        Dim actascii As Integer

        ' Mid is 1-based, so the loop runs from 1 to Length inclusive. st1 must not be Nothing,
        ' because Length would throw.
        For intP = 1 To st1.Length
            ' cerca il carattere intp-mo
            k = Mid(st1, intP, 1)


            ' The data attributes are comma-separated field lists, so a comma in free text would
            ' shift the fields; it is printed as a dot instead.
            If k = "," Then
                k = "."
            ElseIf k = """" Then
                ' A double quote becomes two apostrophes padded with spaces, so it cannot end the
                ' XML attribute. The apostrophes are then backslash-escaped below.
                k = " ''  "
            End If

            actascii = AscW(k)

            ' Only codes 32 to 125 survive, which drops control characters, "~", and every
            ' non-ASCII letter. For example "Caffè" prints as "Caff".
            If actascii >= 32 AndAlso actascii <= 125 Then
                st2 = st2 & k
            End If
        Next

        ' Backslash, quote and apostrophe get a backslash prefix. Backslash is replaced first so
        ' the prefixes added afterwards are not doubled. Example: "L'acqua" becomes "L\'acqua".
        ' The result is then escaped for the XML attribute it goes into, so "&" and "<" are kept.
        Return SecurityElement.Escape(st2.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'"))
    End Function

    ''' <summary>
    ''' Valori pagamento prendibili
    ''' </summary>
    Public Enum PagamentoTypeEnum
        ''' <summary>
        ''' valore contante
        ''' </summary>
        Contante
        ''' <summary>
        ''' assegno
        ''' </summary>
        Assegno
        ''' <summary>
        ''' carta di credito/debito
        ''' </summary>
        Elettronico
        ''' <summary>
        ''' buono pasto
        ''' </summary>
        Ticket
        ''' <summary>
        ''' Credito da scontrino
        ''' </summary>
        Credito
        ''' <summary>
        ''' Altro Pagamento
        ''' </summary>
        AltroPagamento
    End Enum

End Class
