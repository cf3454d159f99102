''' <summary>
''' Signs a fixed UTF-8 document with the test certificate and checks the result with SignedXml. The
''' signature must verify and sit as the root's last child, and the bytes before the closing root
''' tag must be unchanged. Signing over the input file must also work. Changed signed text must fail
''' verification, and empty paths or a DOCTYPE give error codes.
''' </summary>
Public Class SignTests

    Private Const Input As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
        "<Envio xmlns=""urn:emcs-test"">" & vbLf & "  <Linea n=""1"">Vino  tinto</Linea>" & vbLf & "</Envio>" & vbLf

    Private Shared Function Sign(folder As String) As String
        Dim output As String = Path.Combine(folder, "signed.xml")
        Assert.Equal("OK", NewEmcs(CertificatePath, CertificatePassword).EMCS_SignXMLDSIG(WriteXml(folder, Input), output, ""))
        Return output
    End Function

    Private Shared Function Verify(signed As XmlDocument) As Boolean
        Dim check As New SignedXml(signed)
        check.LoadXml(CType(signed.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' True checks only the signature value against the certificate's key, without building a
        ' certificate chain.
        Return check.CheckSignature(Certificate, True)
    End Function

    Private Shared Function Load(file As String) As XmlDocument
        ' PreserveWhitespace keeps the whitespace text nodes that were signed; without it the
        ' canonical form changes and Verify would fail.
        Dim document As New XmlDocument() With {.PreserveWhitespace = True}
        document.Load(file)
        Return document
    End Function

    <Fact>
    Public Sub SignXMLDSIG_WritesAVerifyingEnvelopedSignature_InputBytesKept()
        Dim output As String = Sign(NewFolder())
        Dim document As XmlDocument = Load(output)
        Assert.True(Verify(document))

        ' This is everything before </Envio> as UTF-8 without a BOM, so the output must begin with
        ' the same declaration, line ends and double space, unchanged.
        Dim kept As Byte() = New UTF8Encoding(False).GetBytes(Input.Substring(0, Input.IndexOf("</Envio>")))
        Dim written As Byte() = System.IO.File.ReadAllBytes(output)
        Assert.Equal(kept, written.Take(kept.Length).ToArray())
        Assert.Equal("Signature", document.DocumentElement.LastChild.LocalName)

        Dim issuer As String = document.GetElementsByTagName("X509IssuerName", SignedXml.XmlDsigNamespaceUrl)(0).InnerText
        Assert.Equal(Certificate.IssuerName.Name, issuer)
    End Sub

    <Fact>
    Public Sub SignXMLDSIG_OutputOverTheInputFile_SignsItInPlace()
        Dim file As String = WriteXml(NewFolder(), Input)
        Assert.Equal("OK", NewEmcs(CertificatePath, CertificatePassword).EMCS_SignXMLDSIG(file, file, ""))
        Assert.True(Verify(Load(file)))
    End Sub

    <Fact>
    Public Sub SignXMLDSIG_ChangedElementText_FailsVerification()
        Dim document As XmlDocument = Load(Sign(NewFolder()))
        ' With whitespace kept, FirstChild is the line break and indent text node, so NextSibling
        ' is the Linea element whose text is changed.
        document.DocumentElement.FirstChild.NextSibling.InnerText = "Vino blanco"
        Assert.False(Verify(document))
    End Sub

    <Fact>
    Public Sub SignXMLDSIG_ErrorPaths()
        Dim folder As String = NewFolder()
        Dim emcs As Object = NewEmcs(CertificatePath, CertificatePassword)
        Assert.Equal("ERR!04", emcs.EMCS_SignXMLDSIG("", Path.Combine(folder, "out.xml"), ""))
        Assert.Equal("ERR!05", emcs.EMCS_SignXMLDSIG(WriteXml(folder, Input), "", ""))
        Dim withDoctype As String = WriteXml(folder, "<!DOCTYPE Envio [<!ENTITY e ""x"">]><Envio>&e;</Envio>")
        Assert.StartsWith("ERR!11#", emcs.EMCS_SignXMLDSIG(withDoctype, Path.Combine(folder, "out.xml"), ""))
    End Sub

End Class
