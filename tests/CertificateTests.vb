''' <summary>
''' Checks the certificate calls of the object made by NewEmcs against client.pfx read directly.
''' Option numbers outside 1 to 9 give ERR!02, a failed load gives an ERR!07# prefixed message, and
''' fields 3, 4, 8 and 9 match the issuer, subject, serial number and thumbprint.
''' </summary>
Public Class CertificateTests

    <Fact>
    Public Sub ReadCertificateData_OptionOutsideOneToNine_Err02BeforeAnyLoad()
        Dim emcs As Object = NewEmcs("", "")
        ' ERR!02 comes back even with an empty file and password, so the option range is checked
        ' before any load is tried.
        Assert.Equal("ERR!02", emcs.EMCS_ReadCertificateData(0))
        Assert.Equal("ERR!02", emcs.EMCS_ReadCertificateData(10))
    End Sub

    <Fact>
    Public Sub CargarCertificado_FileModeWithoutFile_Err01()
        Assert.Equal("ERR!01", NewEmcs("", "").EMCS_CargarCertificado())
    End Sub

    <Fact>
    Public Sub CargarCertificado_WrongPasswordFails_ThenTheRightOneLoads()
        Dim emcs As Object = NewEmcs(CertificatePath, "wrong")
        Assert.StartsWith("ERR!07#", emcs.EMCS_CargarCertificado())
        ' ReadCertificateData loads by itself, with no CargarCertificado call first, and with the
        ' wrong password gives the same ERR!07# prefix.
        Assert.StartsWith("ERR!07#", emcs.EMCS_ReadCertificateData(4))
        ' A failed load is not kept: once the password is set, the next load on the same object
        ' succeeds.
        emcs.CertificatePassword = CertificatePassword
        Assert.Equal("OK", emcs.EMCS_CargarCertificado())
    End Sub

    <Fact>
    Public Sub ReadCertificateData_GivesTheFieldsOfTheFile()
        Dim emcs As Object = NewEmcs(CertificatePath, CertificatePassword)
        Assert.Equal(Certificate.Issuer, emcs.EMCS_ReadCertificateData(3))
        Assert.Equal(Certificate.Subject, emcs.EMCS_ReadCertificateData(4))
        Assert.Equal(Certificate.SerialNumber, emcs.EMCS_ReadCertificateData(8))
        Assert.Equal(Certificate.Thumbprint, emcs.EMCS_ReadCertificateData(9))
    End Sub

    <Fact>
    Public Sub ReadCertificateData_MissingFile_GivesTheLoadersErr07()
        Dim emcs As Object = NewEmcs(Path.Combine(NewFolder(), "missing.pfx"), CertificatePassword)
        Assert.StartsWith("ERR!07#", emcs.EMCS_ReadCertificateData(4))
    End Sub

End Class
