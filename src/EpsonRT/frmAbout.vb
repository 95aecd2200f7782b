' Drives an about dialog. On load it shows the executing assembly's file version. Clicking the web
' or mail label hands a link to the shell and then closes the form, and OK simply closes it.
Option Explicit On
Option Strict On

Imports System.Reflection

Friend Class frmAbout

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click
        Me.Close()
    End Sub

    Private Sub frmTrial_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LabVersion.Text = "Version " & GetAssemblyVersion()
    End Sub

    Private Sub LabWeb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabWeb.Click
        ' The form closes whether or not the launch worked, because ProcessExecute swallows every
        ' exception.
        ProcessExecute("https://www.vendor.example")
        Me.Close()
    End Sub

    Private Sub LabMail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabMail.Click
        ProcessExecute("mailto:support@vendor.example")
        Me.Close()
    End Sub

    ''' <summary>
    ''' UseShellExecute lets the shell choose the default handler for a URL or mailto target.
    ''' Disposing the Process in Finally frees only this object, while the launched program keeps
    ''' running.
    ''' </summary>
    Private Sub ProcessExecute(ByVal FileName As String)
        Dim oProcess As Process = Nothing
        Try
            oProcess = New System.Diagnostics.Process()
            oProcess.StartInfo.FileName = FileName
            oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            oProcess.StartInfo.UseShellExecute = True
            oProcess.Start()
        Catch
        Finally
            If Not oProcess Is Nothing Then
                oProcess.Dispose()
                oProcess = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Scans the assembly's own custom attributes, not inherited ones, for the first
    ''' AssemblyFileVersionAttribute and returns its Version text. If none exists, or the scan
    ''' throws, it returns the placeholder string set before the loop.
    ''' </summary>
    Private Function GetAssemblyVersion() As String
        Dim oAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim oAttribute As Attribute = Nothing
        Try
            GetAssemblyVersion = "unknow"
            For Each oAttribute In oAssembly.GetCustomAttributes(False)
                If TypeOf oAttribute Is AssemblyFileVersionAttribute Then
                    GetAssemblyVersion = CType(oAttribute, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next
        Catch
            GetAssemblyVersion = "unknow"
        Finally
            If Not oAttribute Is Nothing Then
                oAttribute = Nothing
            End If
        End Try
    End Function

End Class
