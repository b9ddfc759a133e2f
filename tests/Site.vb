' A test copy of the WAML site (Web.config, bin/WAML.dll, waml/waml.xslt from src/) in a folder of its own,
' served by serve.sh on 127.0.0.1 while the test runs.
Public Class Site
    Implements IDisposable

    Public Shared ReadOnly Source As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/"))
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
    Public ReadOnly Client As New WebClient
    Private ReadOnly Host As Process

    Public Sub New()
        Me.New(8091, Nothing)
    End Sub

    ' extensions: the text of bin/wamlext.xml, which then goes with this test assembly into bin/
    Friend Sub New(ByVal Port As Integer, ByVal Extensions As String)
        Directory.CreateDirectory(Root & "bin")
        Directory.CreateDirectory(Root & "waml")
        For Each Name As String In {"Web.config", "bin/WAML.dll", "waml/waml.xslt"}
            File.Copy(Source & Name, Root & Name)
        Next
        If Extensions IsNot Nothing Then
            File.Copy(GetType(Site).Assembly.Location, Root & "bin/WAML.Tests.dll")
            Write("bin/wamlext.xml", Extensions)
        End If
        Write("ready.waml", "<waml/>")
        Client.BaseAddress = "http://127.0.0.1:" & Port & "/"
        Host = Process.Start(New ProcessStartInfo("bash", """" & Source & "../serve.sh"" """ & Root & """ " & Port) With {.UseShellExecute = False})
        For Attempt As Integer = 1 To 120
            Try
                Client.DownloadString("ready.waml")
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public Sub Write(ByVal Name As String, ByVal Text As String)
        File.WriteAllText(Root & Name, Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start(New ProcessStartInfo("kill", Host.Id.ToString) With {.UseShellExecute = False}).WaitForExit()
        Host.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class
