Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers

    ''' <summary>Calls a private method of a driver, rethrowing what the method threw.</summary>
    Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Dim method As MethodInfo = target.GetType().GetMethods(BindingFlags.NonPublic Or BindingFlags.Instance).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>The values of one attribute on every element of that name in a document.</summary>
    Function Values(xml As String, element As String, attribute As String) As String()
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Return doc.GetElementsByTagName(element).Cast(Of XmlElement)().Select(Function(e) e.GetAttribute(attribute)).ToArray()
    End Function

    ''' <summary>001's receipt from behind its licence check: the document of its own private builder,
    ''' posted the way its calls post, read with the reader StampaScontrino uses.</summary>
    Function Receipt001(driver As EpsonRT20.EpsonRT, lottery As String, paid As Decimal, abbuono As Decimal) As String
        Dim doc As XmlDocument = CType(CallPrivate(driver, "CreateScontrinoXML", lottery, paid, abbuono), XmlDocument)
        Dim request As HttpWebRequest = CType(CallPrivate(driver, "GetHttpWebRequest", CallPrivate(driver, "GetIndirizzoRT"), String.Empty, driver.IndirizzoIP), HttpWebRequest)
        CallPrivate(driver, "SetRequestStreamFromXmlDocument", doc, request)
        driver.Items.Clear()
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Dim reply As New App.Printing.FiscalReceiptResponse(reader.ReadToEnd(), driver.ParseDateTimeString)
            If Not reply.success Then Throw New Exception(reply.ToString())
            Return reply.GetFiscalReceiptKey()
        End Using
    End Function

    ''' <summary>Runs a call of 002 that opens the trial box on a thread of its own, as a program's
    ''' UI thread, and clicks the named control of the box as a user would. Fails when the box does
    ''' not open or the click does not close it.</summary>
    Function WithTrialBox(Of T)(call002 As Func(Of T), Optional control As String = "ButOK") As T
        Dim result As T
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    ' As in the example: the box's context would hold the driver's request, which waits on this thread.
                    WindowsFormsSynchronizationContext.AutoInstall = False
                    result = call002()
                Catch ex As Exception
                    failure = ExceptionDispatchInfo.Capture(ex)
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim box As Form = Nothing
        Do While box Is Nothing AndAlso ui.IsAlive
            Thread.Sleep(100)
            box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmAbout" AndAlso f.Visible)
        Loop
        Assert.NotNull(box)
        box.Invoke(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box.Controls(control), {EventArgs.Empty}))
        Dim deadline As Date = Date.Now.AddSeconds(5)
        Do While Not box.IsDisposed AndAlso Date.Now < deadline
            Thread.Sleep(50)
        Loop
        Dim closedByClick As Boolean = box.IsDisposed
        ' A box that the click left open is closed here, so the test fails instead of hanging.
        If Not closedByClick Then box.Invoke(Sub() box.Close())
        ui.Join()
        Assert.True(closedByClick, "the click did not close the trial box")
        failure?.Throw()
        Return result
    End Function

End Module

''' <summary>Each test starts the stand-in printer on a free port and stops it.</summary>
Public MustInherit Class StandInTests
    Implements IDisposable

    Protected ReadOnly printer As New StandInPrinter.Printer(0)

    Public Sub Dispose() Implements IDisposable.Dispose
        printer.Dispose()
    End Sub

    ''' <summary>The body of the last request the stand-in received.</summary>
    Protected Function Sent() As String
        Return printer.Received.Last().Body
    End Function

End Class
