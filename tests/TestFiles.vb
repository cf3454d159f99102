' The test client certificate and a fresh folder for each test's files.
Module TestFiles

    Public ReadOnly CertificatePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "client.pfx")
    Public Const CertificatePassword As String = "test1234"
    ' The same certificate read directly, to compare the library's answers with.
    Public ReadOnly Certificate As New X509Certificate2(CertificatePath, CertificatePassword)

    ' Created the way COM clients create it, by its ProgId.
    Public Function NewEmcs(certificateFile As String, password As String) As Object
        Dim emcs As Object = CreateObject("ProgIIEE_EMCS.ProgIIEE_EMCS")
        emcs.CertificateFile = certificateFile
        emcs.CertificatePassword = password
        Return emcs
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "emcs-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function WriteXml(folder As String, text As String) As String
        Dim file As String = Path.Combine(folder, "in.xml")
        System.IO.File.WriteAllText(file, text, New UTF8Encoding(False))
        Return file
    End Function

End Module
