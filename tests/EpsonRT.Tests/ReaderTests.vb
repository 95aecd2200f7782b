Imports App.Printing
Imports Xunit
Imports Soap002 = EpsonRT

''' <summary>The rules of the reply readers: 004's, which 001 uses, and 002's own.</summary>
Public Class ReaderTests

    ''' <summary>A reply in the form 004's readers read.</summary>
    Private Shared Function Rt(attributes As String, children As String) As String
        Return "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><response xmlns=""http://www.epson-pos.com/schemas/2011/03/epos-print"" " &
            attributes & ">" & children & "</response></s:Body></s:Envelope>"
    End Function

    ''' <summary>A reply in the form 002's readers read.</summary>
    Private Shared Function Fpmate(attributes As String, children As String) As String
        Return "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><response " &
            attributes & "><addInfo>" & children & "</addInfo></response></soapenv:Body></soapenv:Envelope>"
    End Function

    <Fact>
    Public Sub SuccessText_IsTrueFalseOrANumber_OtherTextThrows()
        Assert.True(New FiscalReceiptResponse(Rt("success=""True""", ""), "").success)
        Assert.True(New StatusResponse(Rt("success=""1""", "")).success)
        Assert.False(New ZReportResponse(Rt("success=""false""", "")).success)
        Assert.Throws(Of InvalidCastException)(Function() New PrinterStatusResponse(Rt("success=""yes""", "")))
        Assert.True(New Soap002.SoapCommandResponse(Fpmate("success=""TRUE""", "")).success)
        Assert.Throws(Of InvalidCastException)(Function() New Soap002.SoapPrintReportResponse(Fpmate("success=""yes""", "")))
    End Sub

    <Fact>
    Public Sub MissingElements_GiveEmptyValuesAndNoKey_AMissingResponseOrDateThrows()
        Dim receipt As New FiscalReceiptResponse(Rt("success=""true""", "<fiscalReceiptNumber>7</fiscalReceiptNumber>"), "")
        Assert.Equal(String.Empty, receipt.GetFiscalReceiptKey())
        Assert.Equal(0D, receipt.fiscalReceiptAmount)
        Assert.Throws(Of InvalidCastException)(Function() New StatusResponse("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body/></s:Envelope>"))
        Assert.Equal(String.Empty, New RealTimeStatusResponse(Rt("success=""true""", "")).rtType)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New PrinterDateTimeResponse(Rt("success=""true""", "<month>12</month><year>2026</year>")).ToDateTime())
        Dim print002 As New Soap002.SoapPrintResponse(Fpmate("success=""true""", "<zRepNumber>3</zRepNumber>"), "d/M/yyyy H:m")
        Assert.Equal(String.Empty, print002.GetReceiptNumber())
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Soap002.SoapGetDateResponse(Fpmate("success=""true""", "<day>15</day><month>12</month>")).GetDate())
    End Sub

    <Fact>
    Public Sub ReceiptDate_IsParsedWithTheFormat_OrThrowsWithInputAndFormat()
        Dim dated As String = "<fiscalReceiptDate>15/12/2026</fiscalReceiptDate><fiscalReceiptTime>9:05</fiscalReceiptTime>"
        Assert.Equal(New Date(2026, 12, 15, 9, 5, 0), New FiscalReceiptResponse(Rt("success=""true""", dated), "d/M/yyyy H:m").fiscalReceiptDateTime.Value)
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New FiscalReceiptResponse(Rt("success=""true""", dated), "yyyy-MM-dd'T'HH:mm:ss"))
        Assert.StartsWith("Response error: invalid response (date, time, format): 15/12/2026 9:05 yyyy-MM-dd'T'HH:mm:ss - ", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New Soap002.SoapPrintResponse(Fpmate("success=""true""", dated), "yyyy-MM-dd"))
        Assert.StartsWith("Errore durante il parsing della Data/Ora '15/12/2026 9:05' con il formato: 'yyyy-MM-dd'.", ex.Message)
    End Sub

    <Fact>
    Public Sub Amounts_AreReadWithAPoint_WhateverTheThreadCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            Assert.Equal(12.5D, New FiscalReceiptResponse(Rt("success=""true""", "<fiscalReceiptAmount>12.50</fiscalReceiptAmount>"), "").fiscalReceiptAmount)
            Assert.Equal(12.5D, New ZReportResponse(Rt("success=""true""", "<DailyAmount>12.50</DailyAmount>")).GetDailyAmountValue())
            Assert.Equal(12.5D, New Soap002.SoapPrintResponse(Fpmate("success=""true""", "<fiscalReceiptAmount>12.50</fiscalReceiptAmount>"), "").fiscalReceiptAmount)
            Assert.Equal(12.5D, New Soap002.SoapPrintReportResponse(Fpmate("success=""true""", "<dailyAmount>12.50</dailyAmount>")).GetDailyAmount())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub Serial_NeedsExactly12Characters()
        Dim spg As String = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Body><spg:Response xmlns:spg=""http://www.brarevia.org/Schemas/2001/"" success=""true""><spg:ResponseData>{0}</spg:ResponseData></spg:Response></soapenv:Body></soapenv:Envelope>"
        Assert.Equal("EFMCD123456", New PrinterResponse(String.Format(spg, "AB123456CDEF")).ReorderResponseData("M"))
        Assert.Equal(String.Empty, New PrinterResponse(String.Format(spg, "AB123456CDE")).ReorderResponseData("M"))
        Assert.Equal(String.Empty, New Soap002.SoapSerialResponse(Fpmate("success=""true""", "<responseData>AB123456CDEFG</responseData>")).GetSerial("M"))
    End Sub

End Class
