Imports Xunit
Imports Driver = EpsonRT20.EpsonRT

''' <summary>001's jobs through its public EpsonRT, against the stand-in printer.</summary>
Public Class Driver001Tests
    Inherits StandInTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so every test starts with its own
    ''' driver; this address has no trailing slash, and Url_IsTheSameWithOrWithoutATrailingSlash
    ''' checks it against one that has.
    ''' </summary>
    Private ReadOnly driver As New Driver("http://127.0.0.1:" & printer.Port)

    <Fact>
    Public Sub Display_ShowsTheTextCutAt40()
        Dim text As String = "Totale <12.50> & grazie della visita, a domani"
        Assert.True(driver.VisualizzaDisplay(text))
        Assert.Equal(text.Substring(0, 40), printer.Display)
    End Sub

    <Fact>
    Public Sub Receipt_IsRefusedWithoutAKey_SendsNothing_KeepsTheItems()
        driver.AggiungiRiga("Pane", 1, 1D, 1)
        ' Both an empty key and a malformed one must be refused with the same message.
        For Each key As String In {String.Empty, "not-a-key"}
            driver.Licenza = key
            Dim ex As Exception = Assert.Throws(Of Exception)(Function() driver.StampaScontrino(1D))
            Assert.Contains("disabilitato", ex.Message)
        Next
        Assert.Empty(printer.Received)
        Assert.Single(driver.Items)
    End Sub

    <Fact>
    Public Sub Receipt_FromBehindTheCheck_GivesConsecutiveNumbers()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        driver.AggiungiTesto("Grazie")
        Assert.Equal("0001-0001", Receipt001(driver, String.Empty, 3D, 0D))
        driver.AggiungiRiga("Vino", 1, 4.25D, 2)
        Assert.Equal("0001-0002", Receipt001(driver, String.Empty, 5D, 0D))
        ' 7.25 = 3 + 4.25, which holds only if the second receipt did not send Pane again.
        Assert.Equal(7.25D, printer.DayTotal)
        ' The text line added with AggiungiTesto goes out in the first request as a directIO.
        Assert.Contains(",0,10,Grazie,1,1", Values(printer.Received(0).Body, "directIO", "data"))
    End Sub

    <Fact>
    Public Sub ZReport_ClosesTheDay()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        Receipt001(driver, String.Empty, 3D, 0D)
        Assert.True(driver.StampaRapportoChiusuraGiornaliera())
        Assert.Contains(",21,10,", Values(Sent(), "directIO", "data"))
        Assert.Equal(2, printer.ZNumber)
        Assert.Equal(0D, printer.DayTotal)
        driver.AggiungiRiga("Pane", 1, 1.5D, 1)
        Assert.Equal("0002-0001", Receipt001(driver, String.Empty, 3D, 0D))
    End Sub

    <Fact>
    Public Sub XReport_ClosesNothing()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        Receipt001(driver, String.Empty, 3D, 0D)
        ' Command 1100 with 39 answers the report without closing, so the Z number and the 3.00
        ' total stay.
        Assert.True(driver.StampaRapportoFinanziario())
        Assert.Contains(",39,10,", Values(Sent(), "directIO", "data"))
        Assert.Equal(1, printer.ZNumber)
        Assert.Equal(3D, printer.DayTotal)
    End Sub

    <Fact>
    Public Sub XZReport_ClosesTheDay()
        ' The closure with 13 raises the Z number even though the day has no receipts.
        Assert.True(driver.StampaRapportoFinanziarioChiusuraGiornaliera())
        Assert.Contains(",13,10,", Values(Sent(), "directIO", "data"))
        Assert.Equal(2, printer.ZNumber)
    End Sub

    <Fact>
    Public Sub Drawer_Opens()
        driver.AperturaCassetto()
        Assert.Contains(",17,10", Values(Sent(), "directIO", "data"))
    End Sub

    <Fact>
    Public Sub DeviceType_IsTheOneThePrinterAnswers()
        printer.DeviceType = "M"
        Assert.Equal("M", driver.GetTipoDispositivo())
        Assert.Contains(",20,10,device", Values(Sent(), "directIO", "data"))
    End Sub

    <Fact>
    Public Sub Serial_IsReorderedFromTheDeviceData()
        ' Read as 2+6+2+2, the data is AB, 123456, CD and EF. The expected serial is EF + M (the
        ' type passed in) + CD + 123456, and AB is not used.
        printer.DeviceData = "AB123456CDEF"
        Assert.Equal("EFMCD123456", driver.GetNumeroSeriale("M"))
        Assert.Contains(",19,10,", Values(Sent(), "directIO", "data"))
    End Sub

    <Fact>
    Public Sub Reset_ClearsTheEmailOnlyWhenAsked()
        printer.Email = "cassa@example.org"
        driver.ResetStampante()
        Assert.Single(printer.Received)
        Assert.Equal("cassa@example.org", printer.Email)
        driver.ResetStampante(True)
        Assert.Equal(3, printer.Received.Count)
        Assert.Equal(String.Empty, printer.Email)
    End Sub

    <Fact>
    Public Sub Void_OfAnIssuedReceiptSucceeds_OfAnUnknownOneThrowsTheCode()
        driver.AggiungiRiga("Pane", 1, 1.5D, 1)
        Dim key As String = Receipt001(driver, String.Empty, 2D, 0D)
        Assert.True(driver.AnnulloScontrino(key, Date.Now, "99MCD000042"))
        Assert.Contains("<printerSerial>99MCD000042</printerSerial>", Values(Sent(), "directIO", "data")(0))
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() driver.AnnulloScontrino("0007-0007", Date.Now, "99MCD000042"))
        Assert.Contains("code=UNKNOWN_RECEIPT", ex.Message)
        Assert.Contains("printerStatus=open", ex.Message)
    End Sub

    <Fact>
    Public Sub Date_IsThePrinterClock()
        Dim read As Date? = driver.GetData()
        Assert.InRange(read.Value, Date.Now.AddMinutes(-2), Date.Now)
    End Sub

    <Fact>
    Public Sub IpRoute_ConnectsToTheIpAndKeepsTheAddressHost()
        ' The .invalid name never resolves, so any answer shows that the request went to the given
        ' IP while the Host header kept the name.
        Dim routed As New Driver("http://printer.invalid:" & printer.Port & "/", "127.0.0.1:" & printer.Port)
        Assert.Equal("I", routed.GetTipoDispositivo())
        Assert.Equal("printer.invalid", printer.Received.Last().Host)
        ' The target shows the device ID and timeout the driver uses when none are set.
        Assert.Equal("/hasar00000001?timeout=10000", printer.Received.Last().Target)
        ' An IP without a port keeps the address's port.
        Assert.Equal("I", New Driver("http://printer.invalid:" & printer.Port, "127.0.0.1").GetTipoDispositivo())
    End Sub

    ' The rules the jobs rest on.

    <Fact>
    Public Sub ZeroQuantity_ThrowsBeforeAnyRequest()
        ' A zero quantity must be refused before anything is sent.
        driver.AggiungiRiga("Pane", 0, 1.5D, 1)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Receipt001(driver, String.Empty, 1D, 0D))
        Assert.Contains("quantita a zero", ex.Message)
        Assert.Empty(printer.Received)
    End Sub

    <Fact>
    Public Sub RefundLine_IsSentAsARefundAndSubtracted()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        driver.AggiungiRiga("Reso vino", -1, 2D, 1)
        Receipt001(driver, String.Empty, 1D, 0D)
        Assert.Equal({"1"}, Values(Sent(), "printRecRefund", "quantity"))
        Assert.Equal(1D, printer.DayTotal)
    End Sub

    <Fact>
    Public Sub LotteryCode_HasTwoFormsAndOtherLengthsAreSkipped()
        ' An 8-character code goes out with 1189 after a comma, a 16-character code follows 10
        ' with no comma, and the 3-character code sends no lottery line.
        Dim lotteryData = Function(code As String) Values(CType(CallPrivate(driver, "CreateScontrinoXML", code, 1D, 0D), Xml.XmlDocument).OuterXml, "directIO", "data").
            Where(Function(d) d.StartsWith(",1,")).ToArray()
        Assert.Equal({",1,10,1189,ABCD1234"}, lotteryData("ABCD1234"))
        Assert.Equal({",1,10ABCD1234EFGH5678"}, lotteryData("ABCD1234EFGH5678"))
        Assert.Empty(lotteryData("ABC"))
    End Sub

    <Fact>
    Public Sub Abbuono_IsSentOnlyWhenNotZero()
        Dim data = Function(abbuono As Decimal) Values(CType(CallPrivate(driver, "CreateScontrinoXML", String.Empty, 1D, abbuono), Xml.XmlDocument).OuterXml, "directIO", "data")
        ' An abbuono of 0.5 adds a Totale text line, and zero adds none.
        Assert.Contains(",0,10, Totale, 0.5", data(0.5D))
        Assert.DoesNotContain(data(0D), Function(d) d.Contains("Totale"))
    End Sub

    <Fact>
    Public Sub Email_IsSetForAReceiptAndClearedOnReset()
        CallPrivate(driver, "SetEmail", "cassa@example.org")
        Assert.Equal("cassa@example.org", printer.Email)
        driver.ResetStampante(True)
        Assert.Equal(String.Empty, printer.Email)
    End Sub

    <Fact>
    Public Sub StampaQuantitaUno_AddsFiftyToTheOperatorOnSaleLinesOnly()
        ' Both lines were added with 1 as the last argument, yet each one, the refund included, is
        ' expected to carry justification 60.
        driver.StampaQuantitaUno = True
        driver.AggiungiRiga("Pane", 1, 1D, 1)
        driver.AggiungiRiga("Reso", -1, 1D, 1)
        Dim xml As String = CType(CallPrivate(driver, "CreateScontrinoXML", String.Empty, 1D, 0D), Xml.XmlDocument).OuterXml
        Assert.Equal({"60"}, Values(xml, "printRecItem", "justification"))
        Assert.Equal({"60"}, Values(xml, "printRecRefund", "justification"))
        Assert.Equal(",10,0", Values(xml, "directIO", "data")(0))
    End Sub

    <Fact>
    Public Sub ElectronicPayment_IsMarkedOnlyWhenCollected()
        driver.Pagamento = EpsonRT20.EpsonRT.PagamentoTypeEnum.Elettronico
        Dim total = Function() Values(CType(CallPrivate(driver, "CreateScontrinoXML", String.Empty, 1D, 0D), Xml.XmlDocument).OuterXml, "directIO", "data").Single(Function(d) d.StartsWith(",4,"))
        ' Without PagamentoElettronicoRiscosso the payment line has nothing after the 2. Once it
        ' is set, PagatoInContanti is inserted there.
        Assert.Equal(",4,10,Elettronico,1,,2\1,\127", total())
        driver.PagamentoElettronicoRiscosso = True
        Assert.Equal(",4,10,Elettronico,1,,2PagatoInContanti\1,\127", total())
    End Sub

    <Fact>
    Public Sub Text_IsCleanedOnSaleLines()
        ' The expected description turns "Caffè," into "Caff.", escapes the apostrophe, replaces
        ' each double quote with spaced escaped apostrophes, and leaves &, < and > as they are.
        driver.AggiungiRiga("Caffè, L'acqua ""Rosso""~ & <Co>", 1, 1D, 1)
        Dim xml As String = CType(CallPrivate(driver, "CreateScontrinoXML", String.Empty, 1D, 0D), Xml.XmlDocument).OuterXml
        Assert.Equal({"Caff. L\'acqua  \'\'  Rosso \'\'   & <Co>"}, Values(xml, "printRecItem", "description"))
    End Sub

    <Fact>
    Public Sub Url_IsTheSameWithOrWithoutATrailingSlash()
        ' With the trailing slash the target must still come out as a single /hasar path, carrying
        ' this driver's own device ID and timeout.
        Dim slash As New Driver("http://127.0.0.1:" & printer.Port & "/") With {.DeviceID = "00000007", .Timeout = 500}
        slash.AperturaCassetto()
        driver.AperturaCassetto()
        Assert.Equal("/hasar00000007?timeout=500", printer.Received(0).Target)
        Assert.Equal("/hasar00000001?timeout=10000", printer.Received(1).Target)
    End Sub

End Class
