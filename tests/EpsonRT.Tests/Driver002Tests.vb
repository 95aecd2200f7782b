Imports Xunit
Imports Driver = EpsonRT.EpsonRT

''' <summary>002's jobs through its public EpsonRT, against the stand-in printer. Its receipt opens
''' the trial box, since no key is set, and the box is closed as a user would.</summary>
Public Class Driver002Tests
    Inherits StandInTests

    Private ReadOnly driver As New Driver("http://127.0.0.1:" & printer.Port)

    Private Function Builder(lottery As String, abbuono As Decimal) As String
        Return CType(CallPrivate(driver, "CreateSoapEnvelopeReceipt", lottery, 1D, abbuono), Xml.XmlDocument).OuterXml
    End Function

    <Fact>
    Public Sub Display_ShowsTheTextCutAt40()
        Dim text As String = "Totale <12.50> & ""grazie"" della visita, a domani"
        Assert.True(driver.VisualizzaDisplay(text))
        Assert.Equal(text.Substring(0, 40), printer.Display)
    End Sub

    <Fact>
    Public Sub Receipt_PrintsOnceTheTrialBoxIsClosed()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        driver.AggiungiTesto("Grazie & <arrivederci>")
        Assert.Equal("0001-0001", WithTrialBox(Function() driver.StampaScontrino(3D)))
        driver.AggiungiRiga("Vino", 1, 4.25D, 2)
        Assert.Equal("0001-0002", WithTrialBox(Function() driver.StampaScontrino(5D)))
        Assert.Equal(7.25D, printer.DayTotal)
        Assert.Contains("Grazie & <arrivederci>", Values(printer.Received(0).Body, "printRecMessage", "message"))
        Assert.Empty(driver.Items)
    End Sub

    <Fact>
    Public Sub TrialBox_WebAndMailLabelsCloseIt()
        For Each label As String In {"LabWeb", "LabMail"}
            driver.AggiungiRiga("Pane", 1, 1D, 1)
            Assert.NotEmpty(WithTrialBox(Function() driver.StampaScontrino(1D), label))
        Next
    End Sub

    <Fact>
    Public Sub ZReport_ClosesTheDay()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        WithTrialBox(Function() driver.StampaScontrino(3D))
        Assert.True(driver.StampaRapportoChiusuraGiornaliera())
        Assert.Single(Values(Sent(), "printZReport", "operator"))
        Assert.Equal(2, printer.ZNumber)
        Assert.Equal(0D, printer.DayTotal)
    End Sub

    <Fact>
    Public Sub XReport_ClosesNothing()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        WithTrialBox(Function() driver.StampaScontrino(3D))
        Assert.True(driver.StampaRapportoFinanziario())
        Assert.Single(Values(Sent(), "printXReport", "operator"))
        Assert.Equal(1, printer.ZNumber)
        Assert.Equal(3D, printer.DayTotal)
    End Sub

    <Fact>
    Public Sub XZReport_ClosesTheDay()
        Assert.True(driver.StampaRapportoFinanziarioChiusuraGiornaliera())
        Assert.Single(Values(Sent(), "printXZReport", "operator"))
        Assert.Equal(2, printer.ZNumber)
    End Sub

    <Fact>
    Public Sub Drawer_Opens()
        driver.AperturaCassetto()
        Assert.Equal({"10"}, Values(Sent(), "openDrawer", "operator"))
    End Sub

    <Fact>
    Public Sub DeviceType_IsTheOneThePrinterAnswers()
        printer.DeviceType = "M"
        Assert.Equal("M", driver.GetTipoDispositivo())
        Assert.Equal({"1"}, Values(Sent(), "queryPrinterStatus", "statusType"))
    End Sub

    <Fact>
    Public Sub Serial_IsReorderedFromTheDeviceData()
        printer.DeviceData = "AB123456CDEF"
        Assert.Equal("EFMCD123456", driver.GetNumeroSeriale("M"))
        Assert.Equal({"3217"}, Values(Sent(), "directIO", "command"))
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
        Dim key As String = WithTrialBox(Function() driver.StampaScontrino(2D))
        Assert.True(driver.AnnulloScontrino(key, New Date(2026, 12, 15), "99MCD000042"))
        Assert.Equal({"VOID 0001 0001 15122026 99MCD000042"}, Values(Sent(), "printRecMessage", "message"))
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() driver.AnnulloScontrino("0007-0007", Date.Now, "99MCD000042"))
        Assert.Contains("code: UNKNOWN_RECEIPT", ex.Message)
        Assert.Contains("printerStatus: open", ex.Message)
    End Sub

    <Fact>
    Public Sub Date_IsThePrinterClock()
        Dim read As Date? = driver.GetData()
        Assert.InRange(read.Value, Date.Now.AddMinutes(-2), Date.Now)
    End Sub

    <Fact>
    Public Sub IpRoute_GoesToTheIpThroughTheAddressHost()
        Dim routed As New Driver("http://127.0.0.1:" & printer.Port, "printer.invalid")
        Assert.Equal("I", routed.GetTipoDispositivo())
        Assert.Equal("http://printer.invalid/cgi-bin/fpmate.cgi?devid=local_printer&timeout=10000", printer.Received.Last().Target)
    End Sub

    ' The rules the jobs rest on.

    <Fact>
    Public Sub ZeroQuantity_ThrowsBeforeAnyRequest()
        driver.AggiungiRiga("Pane", 0, 1.5D, 1)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() WithTrialBox(Function() driver.StampaScontrino(1D)))
        Assert.Contains("quantità zero", ex.Message)
        Assert.Empty(printer.Received)
        Assert.Empty(driver.Items)
    End Sub

    <Fact>
    Public Sub EmptyReceipt_IsRefusedWithTheCode()
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() WithTrialBox(Function() driver.StampaScontrino(1D)))
        Assert.Contains("code: EMPTY_RECEIPT", ex.Message)
    End Sub

    <Fact>
    Public Sub RefundLine_IsSentAsARefundAndSubtracted()
        driver.AggiungiRiga("Pane", 2, 1.5D, 1)
        driver.AggiungiRiga("Reso vino", -1, 2D, 1)
        WithTrialBox(Function() driver.StampaScontrino(1D))
        Assert.Equal({"1"}, Values(Sent(), "printRecRefund", "quantity"))
        Assert.Equal(1D, printer.DayTotal)
    End Sub

    <Fact>
    Public Sub LotteryCode_HasTwoFormsAndOtherLengthsAreSkipped()
        Assert.Equal({"ABCD1234"}, Values(Builder("ABCD1234", 0D), "printRecLotteryID", "code"))
        Assert.Contains("10ABCD1234EFGH5678", Values(Builder("ABCD1234EFGH5678", 0D), "directIO", "data"))
        Assert.Empty(Values(Builder("ABC", 0D), "printRecLotteryID", "code"))
        Assert.Equal(1, Values(Builder("ABC", 0D), "directIO", "data").Length)
    End Sub

    <Fact>
    Public Sub Abbuono_IsATotalOfType6OnlyWhenNotZero()
        Assert.Equal({"6", "0"}, Values(Builder(String.Empty, 0.5D), "printRecTotal", "paymentType"))
        Assert.Equal({"0.5", "1"}, Values(Builder(String.Empty, 0.5D), "printRecTotal", "payment"))
        Assert.Equal({"0"}, Values(Builder(String.Empty, 0D), "printRecTotal", "paymentType"))
    End Sub

    <Fact>
    Public Sub Email_IsSetAroundAReceiptAndCleared()
        driver.AggiungiRiga("Pane", 1, 1D, 1)
        WithTrialBox(Function() driver.StampaScontrino(String.Empty, 1D, 0D, "cassa@example.org"))
        Dim data As String() = printer.Received.Select(Function(r) Values(r.Body, "directIO", "data").FirstOrDefault()).ToArray()
        Assert.StartsWith("10001" & "00cassa@example.org ", data(0))
        Assert.Equal("10000" & "00" & New String(" "c, 128), data(2))
        Assert.Single(Values(printer.Received(1).Body, "printRecItem", "quantity"))
        Assert.Equal(String.Empty, printer.Email)
    End Sub

    <Fact>
    Public Sub StampaQuantitaUno_AddsFiftyToTheOperatorOnSaleLinesOnly()
        driver.StampaQuantitaUno = True
        driver.AggiungiRiga("Pane", 1, 1D, 1)
        driver.AggiungiRiga("Reso", -1, 1D, 1)
        Dim xml As String = Builder(String.Empty, 0D)
        Assert.Equal({"60"}, Values(xml, "printRecItem", "operator"))
        Assert.Equal({"60"}, Values(xml, "printRecRefund", "operator"))
        Assert.Equal({"10"}, Values(xml, "beginFiscalReceipt", "operator"))
    End Sub

    <Fact>
    Public Sub ElectronicPayment_IsIndex1OnlyWhenCollected()
        driver.Pagamento = Global.EpsonRT.EpsonRT.PagamentoTypeEnum.Elettronico
        Assert.Equal({"0"}, Values(Builder(String.Empty, 0D), "printRecTotal", "index"))
        driver.PagamentoElettronicoRiscosso = True
        Assert.Equal({"1"}, Values(Builder(String.Empty, 0D), "printRecTotal", "index"))
        Assert.Equal({"2"}, Values(Builder(String.Empty, 0D), "printRecTotal", "paymentType"))
    End Sub

    <Fact>
    Public Sub Text_IsCleanedOnSaleLines()
        driver.AggiungiRiga("Vino ""Rosso"" & Co, 0,75 <Caffè>~", 1, 1D, 1)
        Assert.Equal({"Vino 'Rosso' e Co. 0.75 (Caff)"}, Values(Builder(String.Empty, 0D), "printRecItem", "description"))
    End Sub

    <Fact>
    Public Sub Url_IsTheSameWithOrWithoutATrailingSlash()
        Dim slash As New Driver("http://127.0.0.1:" & printer.Port & "/") With {.DeviceID = "printer2", .Timeout = 500}
        slash.AperturaCassetto()
        driver.AperturaCassetto()
        Assert.Equal("/cgi-bin/fpmate.cgi?devid=printer2&timeout=500", printer.Received(0).Target)
        Assert.Equal("/cgi-bin/fpmate.cgi?devid=local_printer&timeout=10000", printer.Received(1).Target)
    End Sub

End Class
