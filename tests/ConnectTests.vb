' Starts the customs web service stand-in on a free localhost port, as the README starts it.
Public Class StandInServer
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 lets the operating system choose a free port, and the probe is stopped so the
        ' child process can bind that port itself.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CustomsStandIn.exe") & """ " & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Server = Process.Start(start)
        ' The server prints its Listening line only after its listener has started, so reading
        ' that line first means the port is bound before any test connects; a null line means the
        ' process ended.
        Dim line As String = Server.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("Listening") Then Throw New InvalidOperationException("The stand-in did not start: " & line)
        Url = "https://localhost:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is needed because the server loops on accept and never exits by itself.
        Server.Kill()
        Server.WaitForExit()
    End Sub

End Class

''' <summary>
''' xUnit creates one StandInServer for all tests in this class and disposes it after the last one.
''' </summary>
Public Class ConnectTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly Server As StandInServer

    Public Sub New(server As StandInServer)
        Me.Server = server
    End Sub

    <Fact>
    Public Sub ConectaAEAT_PostsTheSignedFile_ReplacesTheReply()
        Dim folder As String = NewFolder()
        Dim emcs As Object = NewEmcs(CertificatePath, CertificatePassword)
        Dim signed As String = Path.Combine(folder, "signed.xml")
        Assert.Equal("OK", emcs.EMCS_SignXMLDSIG(WriteXml(folder, "<Envio><Linea>1</Linea></Envio>"), signed, ""))
        Dim reply As String = Path.Combine(folder, "reply.xml")
        ' The old reply is over 5000 bytes, longer than the server's answer, so the file must be
        ' replaced, not overwritten in place; leftover bytes would make XElement.Load fail.
        System.IO.File.WriteAllText(reply, "older reply " & New String("x"c, 5000))

        Assert.Equal("OK", emcs.EMCS_ConectaAEAT(signed, reply, Server.Url))

        Dim answer As XElement = XElement.Load(reply)
        Assert.Equal(Certificate.Subject, answer.Element("Certificado").Value)
        Assert.Equal("Envio", answer.Element("Documento").Value)
        ' The server reports the number of body bytes it received, so this checks that the signed
        ' file is posted byte for byte.
        Assert.Equal(New FileInfo(signed).Length.ToString(), answer.Element("Bytes").Value)
    End Sub

    <Fact>
    Public Sub ConectaAEAT_ErrorPaths()
        Dim folder As String = NewFolder()
        Dim emcs As Object = NewEmcs(CertificatePath, CertificatePassword)
        Dim notXml As String = WriteXml(folder, "not xml")
        Dim reply As String = Path.Combine(folder, "reply.xml")

        Assert.StartsWith("ERR!09#", emcs.EMCS_ConectaAEAT(notXml, reply, Server.Url))
        ' When the server answers HTTP 500, the reply file is not created.
        Assert.False(System.IO.File.Exists(reply))
        ' With an empty URL the result is ERR!06, not a connection error.
        Assert.Equal("ERR!06", emcs.EMCS_ConectaAEAT(notXml, reply, ""))
        Assert.StartsWith("ERR!08#", emcs.EMCS_ConectaAEAT(Path.Combine(folder, "missing.xml"), reply, Server.Url))
    End Sub

End Class
