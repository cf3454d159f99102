' Does what a COM client of the library does: creates it by its ProgId, loads the certificate,
' prints a few of its fields, signs an XML file and, when a URL is given, sends the signed file.
' Usage: Example.exe CERT.pfx PASSWORD IN.xml SIGNED.xml [URL REPLY.xml]
Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 4 And args.Length <> 6 Then
            Console.WriteLine("Usage: Example.exe CERT.pfx PASSWORD IN.xml SIGNED.xml [URL REPLY.xml]")
            Return 2
        End If
        Dim emcs As Object = CreateObject("ProgIIEE_EMCS.ProgIIEE_EMCS")
        emcs.CertificateFile = args(0)
        emcs.CertificatePassword = args(1)
        Console.WriteLine("Subject: " & emcs.EMCS_ReadCertificateData(4))
        Console.WriteLine("Issuer: " & emcs.EMCS_ReadCertificateData(3))
        Console.WriteLine("Valid until: " & emcs.EMCS_ReadCertificateData(1))
        Dim signed As String = emcs.EMCS_SignXMLDSIG(args(2), args(3), "")
        Console.WriteLine("EMCS_SignXMLDSIG: " & signed)
        If args.Length = 6 Then
            Console.WriteLine("EMCS_ConectaAEAT: " & emcs.EMCS_ConectaAEAT(args(3), args(5), args(4)))
        End If
        Return 0
    End Function

End Module
