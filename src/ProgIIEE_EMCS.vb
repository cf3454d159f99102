Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net
Imports System.Xml


''' <summary>
''' The three GUIDs below are the COM identity that callers register and bind to. Changing any of
''' them breaks existing clients until the component is registered again.
''' </summary>
<ComClass(ProgIIEE_EMCS.ClassId, ProgIIEE_EMCS.InterfaceId, ProgIIEE_EMCS.EventsId)>
Public Class ProgIIEE_EMCS

    Public Const ClassId As String = "98245b8a-8f63-4000-9c8a-8f9fe6fcb41c"
    Public Const InterfaceId As String = "34fcb358-b54f-4d16-91e6-19984a26cfe6"
    Public Const EventsId As String = "2cfb5ed4-8e91-4eba-90f3-ab8625ddb390"

    ''' <summary>
    ''' These settings are read only on the first successful certificate load. After that the
    ''' certificate is cached, so later changes have no effect on this instance.
    ''' </summary>
    Public Property CertificateFile As String = ""
    Public Property CertificatePassword As String = ""
    ''' <summary>
    ''' A value of 1 reads CertificateFile. Any other value opens a selection dialog over the
    ''' current user's personal store.
    ''' </summary>
    Public Property CertificateMode As Integer = 1


    Private Property Certificado509 As X509Certificate2 = Nothing

    ''' <summary>
    ''' COM creation needs this public constructor with no parameters.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' Returns the requested field as text, "ERR!02" for an option outside 1 to 9, or the loader's
    ''' error code. A failure while reading the field gives "ERR!16#" plus the message.
    ''' </summary>
    Public Function EMCS_ReadCertificateData(nOption As Integer) As String

        '******************************************************************************************************
        '* Metodo: EMCS_ReadCertificateData												                      *
        '* Descripción: Lee dato solicitados del certificado												  *
        '* Uso: EMCS_ReadCertificateData(nOption)															  *
        '   nOption = 1  --> Fecha caducidad
        '   nOption = 2  --> Fecha emisión
        '   nOption = 3  --> Emisor
        '   nOption = 4  --> Sujeto
        '   nOption = 5  --> Versión
        '   nOption = 6  --> Algoritmo de Generación de Claves
        '   nOption = 7  --> Clave Publica
        '   nOption = 8  --> Número de serie
        '   nOption = 9  --> Huella digital
        '******************************************************************************************************

        Dim cRetorno As String = ""

        ' The range is checked before the certificate is loaded. An invalid option therefore never
        ' opens the store dialog.
        If nOption < 1 Or nOption > 9 Then
            Return "ERR!02"
        End If

        cRetorno = EMCS_CargarCertificado()
        If cRetorno <> "OK" Then
            Return cRetorno
        End If

        Try
            Select Case nOption
                Case 1 ' Fecha caducidad
                    ' DateTime.ToString uses the current culture's format, so callers parsing this
                    ' text depend on the machine's regional settings.
                    cRetorno = Me.Certificado509.NotAfter.ToString

                Case 2 ' Fecha emisión
                    cRetorno = Me.Certificado509.NotBefore.ToString

                Case 3 ' Emisor
                    cRetorno = Me.Certificado509.Issuer

                Case 4 ' Sujeto
                    cRetorno = Me.Certificado509.Subject

                Case 5 ' Versión
                    cRetorno = Me.Certificado509.Version.ToString

                Case 6 ' Algoritmo de Generación de Claves
                    cRetorno = Me.Certificado509.PublicKey.Oid.FriendlyName.ToString

                Case 7  ' Clave Publica
                    ' Format(True) produces multi-line hex text, not a single line.
                    cRetorno = Me.Certificado509.PublicKey.EncodedKeyValue.Format(True)

                Case 8  ' Número de serie
                    cRetorno = Me.Certificado509.SerialNumber

                Case 9  ' Huella digital
                    cRetorno = Me.Certificado509.Thumbprint
            End Select


        Catch ex As Exception
            cRetorno = "ERR!16#" & ex.Message
        End Try

        Return cRetorno

    End Function

    ''' <summary>
    ''' Signs the whole document with an enveloped signature and writes it to cXMLOut. Returns "OK"
    ''' or an "ERR!nn" code. Codes 11, 12 and 13 also carry "#" and the exception text.
    ''' </summary>
    Public Function EMCS_SignXMLDSIG(cXMLIn As String, cXMLOut As String, cNodeName As String) As String
        '******************************************************************************************************
        '* Metodo: EMCS_SignXMLDSIG		 																      *
        '* Descripción: Firma de XML mediante certificado digital 										      *
        '* Uso: EMCS_SignXMLDSIG(cXMLIn,cXMLOut, cNodeName)										              *
        '******************************************************************************************************
        Dim cRetorno As String = "OK"
        Dim cTracing As String
        '************************************
        '* Comprobación de parámetros
        '************************************
        cTracing = ""
        If cXMLIn = "" Then
            cRetorno = "ERR!04"
        ElseIf cXMLOut = "" Then
            cRetorno = "ERR!05"
        End If
        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '**********************************************************************
        '* Cargar XML para firmar
        '**********************************************************************
        cRetorno = EMCS_CargarCertificado()
        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        Dim oXMLIn As New XmlDocument()
        Try
            ' Whitespace nodes are part of the digest. They must survive both loading and writing,
            ' or the saved file no longer matches its signature.
            oXMLIn.PreserveWhitespace = True
            ' cXMLIn is a path or URI to read, not XML text.
            ' The reader is closed on leaving, so cXMLOut may name the same file.
            Using oReader As New XmlTextReader(cXMLIn)
                ' A document containing a DOCTYPE is rejected here and reported as ERR!11.
                oReader.DtdProcessing = DtdProcessing.Prohibit
                oXMLIn.Load(oReader)
            End Using
        Catch ex As Exception
            cRetorno = "ERR!11#" & ex.Message
        End Try
        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '************************************
        '* Metodo de firma
        '************************************
        Try
            '***************************************************************************************
            '* Create a new SignedXml object, pass it the XML document class to sign, 
            '* and set the signing key.
            '***************************************************************************************
            cTracing = "Dim oXMLOut As New SignedXml(oXMLIn)"
            Dim oXMLOut As New SignedXml(oXMLIn)
            cTracing = "oXMLOut.SigningKey = Me.Certificado509.PrivateKey"
            ' If the certificate has no usable private key, the failure shows up in this block as
            ' ERR!12.
            oXMLOut.SigningKey = Me.Certificado509.PrivateKey
            '***************************************************************************************
            '* Create a reference to be signed and set its URI to the empty string.
            '* This is a relative reference to the document element, as a relative reference to the 
            '* Id attribute fails if the inline DTD contains the ID attribute and is read first. 
            '* In this example, since there is no DTD, there is no exception, but this works around 
            '* the issue when moving to the XmlSecureResolver.
            '***************************************************************************************
            Dim oReference As New Reference()
            '***************************************************************************************
            '* add Transforms to the reference object that are used to calculate the document's digest. 
            '* C14N is easy to canonicalize XML documents and to eliminate unwanted nodes 
            '* (such as comments) from the node set to be canonicalized
            '***************************************************************************************
            oReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            ' The enveloped transform must come first. It drops the Signature element from the
            ' digest, which lets it be appended to the same document afterwards.
            oReference.AddTransform(New XmlDsigExcC14NTransform())
            oReference.Uri = ""
            '***************************************************************************************
            ' add that reference to the SignedXml object
            '***************************************************************************************
            oXMLOut.AddReference(oReference)
            '***************************************************************************************
            '* create the KeyInfo object that will hold. To do this we add a KeyInfoX509Data which
            '* is derived from the more generic KeyInfoClause, The KeyInfo object holds clauses
            '* that wrap information for a specific certificate.
            '***************************************************************************************
            cTracing = "Dim keyInfo As New KeyInfo()"
            Dim keyInfo As New KeyInfo()
            '***************************************************************************************
            ' Now that the certificate is selected, get the certificate key
            ' and pass that to the key info class so that the XML signature
            ' produced will be able to present the key to be used in 
            ' validation.
            '***************************************************************************************
            cTracing = "Dim kdata As New KeyInfoX509Data(Me.Certificado509)"
            ' This clause carries the certificate itself. The issuer and serial added below travel
            ' in the same X509Data element.
            Dim kdata As New KeyInfoX509Data(Me.Certificado509)

            cTracing = "Dim xserial As X509IssuerSerial"
            ' X509IssuerSerial is a structure, so its fields can be set without New.
            Dim xserial As X509IssuerSerial
            cTracing = "xserial.IssuerName = Me.Certificado509.IssuerName.Name"
            xserial.IssuerName = Me.Certificado509.IssuerName.Name
            cTracing = "xserial.SerialNumber = Me.Certificado509.SerialNumber"
            xserial.SerialNumber = Me.Certificado509.SerialNumber
            cTracing = "kdata.AddIssuerSerial(xserial.IssuerName, xserial.SerialNumber)"
            kdata.AddIssuerSerial(xserial.IssuerName, xserial.SerialNumber)

            '***************************************************************************************
            '* Now that you've added the reference and keyInfo to the SignedXml object, you've to add
            '* the keyInfo to the SignedXml object.
            '***************************************************************************************
            cTracing = "keyInfo.AddClause(kdata)"
            keyInfo.AddClause(kdata)
            cTracing = "oXMLOut.KeyInfo = keyInfo"
            oXMLOut.KeyInfo = keyInfo
            '***************************************************************************************
            '* Now we can compute the signature.
            '***************************************************************************************
            cTracing = "oXMLOut.ComputeSignature()"
            oXMLOut.ComputeSignature()
            '***************************************************************************************
            '* After the signature is computed you will want to apply it to the document. To construct 
            '* the XML representation of the signature you call GetXml on the SignedXml object. This 
            '* returns a XmlElement which you can then save into the document and persist the 
            '* signature along with the signed data.  
            '***************************************************************************************
            cTracing = "Dim xmlDigitalSignature As XmlElement = oXMLOut.GetXml()"
            Dim xmlDigitalSignature As XmlElement = oXMLOut.GetXml()
            '***************************************************************************************
            '* To do this we call AppendChild. The node is imported into the document context first 
            ' with a call to the XmlDocument classes ImportNode method.
            '***************************************************************************************
            cTracing = "oXMLIn.DocumentElement.AppendChild(oXMLIn.ImportNode(xmlDigitalSignature, True))"
            ' GetXml returns an element owned by another document, so it has to be imported before
            ' appending. The signature becomes the last child of the root element.
            oXMLIn.DocumentElement.AppendChild(oXMLIn.ImportNode(xmlDigitalSignature, True))

        Catch ex As Exception
            cRetorno = "ERR!12#" & cTracing & " / " & ex.Message
        End Try

        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '***************************************************************************************
        '* Guardar fichero firmado
        '*	UTF8Encoding(false) --> SIN BOM
        '*  UTF8Encoding(true)  --> CON BOM
        '***************************************************************************************
        Try
            ' UTF8Encoding(False) writes no byte order mark. No formatting is applied, so the
            ' preserved whitespace is written unchanged.
            Dim oXMLOUT As New XmlTextWriter(cXMLOut, New UTF8Encoding(False))
            oXMLIn.WriteTo(oXMLOUT)
            oXMLOUT.Close()
        Catch ex As Exception
            cRetorno = "ERR!13#" & ex.Message
        End Try


        Return cRetorno
    End Function

    ''' <summary>
    ''' Posts cInFile's bytes to cURL with the certificate as the TLS client certificate and saves
    ''' the reply text to cOutFile. Missing arguments give ERR!04 to ERR!06. Read, send and save
    ''' failures give ERR!08, ERR!09 and ERR!10 with the message.
    ''' </summary>
    Public Function EMCS_ConectaAEAT(cInFile As String, cOutFile As String, cURL As String) As String

        '******************************************************************************************************
        '* Metodo: EMCS_ConectaAEAT	 																          *
        '* Descripción: Conecta con Servidor de Aduanas para realizar consultar a webservice Aduanas. Debe 	  *
        '*   disponer de un certificado digital desde el que se puede realizar la consulta                    *
        '*    Si la conexión es a través de un proxy, se utilizarán los credenciales del usuario Windows      *
        '* Uso: EMCS_ConectaAEAT(cInFile, cOutFile, cURL)                                        			      *
        '******************************************************************************************************
        Dim cRetorno As String = "OK"
        Dim oFileStream As FileStream
        Dim oStream As Stream
        Dim nDimFichero As Integer
        Dim datosLlamada As Byte() = Nothing
        Dim datoRetorno As String = ""
        '************************************
        '* Comprobación de parámetros
        '************************************
        If cInFile = "" Then
            cRetorno = "ERR!04"
        ElseIf cOutFile = "" Then
            cRetorno = "ERR!05"
        ElseIf cURL = "" Then
            cRetorno = "ERR!06"
        End If

        If cRetorno <> "OK" Then
            Return cRetorno
        End If

        cRetorno = EMCS_CargarCertificado()

        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '************************************
        '* Cargar fichero a enviar
        '************************************
        Try
            oFileStream = New FileStream(cInFile, FileMode.Open, FileAccess.Read)
            ' Converting the Long length to Integer fails for files of 2 GB or more, and that
            ' lands in ERR!08.
            nDimFichero = oFileStream.Length
            ' ReDim takes an upper bound, so subtracting 1 sizes the array to exactly the file
            ' length. A 100-byte file gives indices 0 to 99, and an empty file gives an empty
            ' array.
            ReDim datosLlamada(nDimFichero - 1)
            nDimFichero = oFileStream.Read(datosLlamada, 0, nDimFichero)
            oFileStream.Close()
            oFileStream = Nothing
            ' ContentLength is taken from the array length, and the whole array is written below.
            ' The declared and sent byte counts must match, or the request stream throws.
            nDimFichero = datosLlamada.Length
        Catch ex As Exception
            cRetorno = "ERR!08#" & ex.Message
        End Try
        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '************************************
        '* Conectar y recuperar fichero
        '************************************
        Try
            Dim conexion As HttpWebRequest
            conexion = HttpWebRequest.Create(cURL)
            With conexion
                ' Se ponen las Propiedades necesarias para hacer la petición
                .ClientCertificates.Add(Me.Certificado509)
                .Method = "POST" : .PreAuthenticate = True
                .ContentLength = nDimFichero
                .ContentType = "text/xml;charset=utf-8"
                '+++
                ' Agregando credenciales por defecto del usuario 
                '+++
                Try
                    ' If the request has no proxy, the failure is ignored on purpose and the
                    ' request goes out without proxy credentials.
                    .Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
                Catch ex As Exception
                End Try
            End With
            oStream = conexion.GetRequestStream()
            oStream.Write(datosLlamada, 0, datosLlamada.Length)
            oStream.Close()

            ' An HTTP error status throws a WebException. It is reported as ERR!09, and no reply
            ' file is written.
            Dim respuesta As HttpWebResponse = conexion.GetResponse()
            Dim streamResponse As Stream = respuesta.GetResponseStream()
            ' The reply is always decoded as UTF-8, whatever charset the server declares.
            Dim streamRead As New StreamReader(streamResponse, System.Text.Encoding.UTF8)
            datoRetorno = streamRead.ReadToEnd()

        Catch ex As Exception
            cRetorno = "ERR!09#" & ex.Message
        End Try
        If cRetorno <> "OK" Then
            Return cRetorno
        End If
        '************************************
        '* Grabar retorno de Servicio Web
        '************************************
        Try
            ' CreateNew fails when the file already exists, so an older reply is deleted first.
            If System.IO.File.Exists(cOutFile) Then
                System.IO.File.Delete(cOutFile)
            End If
            Dim fi As FileStream = New FileStream(cOutFile, FileMode.CreateNew, FileAccess.ReadWrite)
            ' StreamWriter with no encoding argument writes UTF-8 without a byte order mark.
            Dim sw As StreamWriter = New StreamWriter(fi)
            sw.Write(datoRetorno)
            sw.Flush()
            sw.Close()
            fi.Close()

        Catch ex As Exception
            cRetorno = "ERR!10#" & ex.Message
        End Try
        If cRetorno <> "OK" Then
            Return cRetorno
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Returns "OK" once Certificado509 is set. Every public method calls this first, so the file
    ''' is read or the dialog is shown at most once per instance after a successful load.
    ''' </summary>
    Public Function EMCS_CargarCertificado() As String
        '******************************************************************************************************
        '* Metodo: EMCS_CargarCertificado		 												              *
        '* Descripción: Carga el certificado a utilizar para la conexión a la AEAT.  							  *
        '* Uso: EMCS_CargarCertificado()            								                          *
        '******************************************************************************************************
        '***************************************************************************************
        '* Los diferentes errores que produce el proceso son: 
        '*		ERR!07 --> No se puede cargar el certificado
        '*      ERR!14 --> Error desconocido al seleccionar el certificado del almacén local.
        '*      ERR!15 --> Error desconocido al abrir el almacén de certificados del usuario local.
        '***************************************************************************************

        If Me.Certificado509 IsNot Nothing Then
            Return "OK"
        End If

        Dim cRetorno As String

        cRetorno = "OK"

        If CertificateMode = 1 Then
            '***************************************************************************************
            '* Lectura del certificado de disco duro
            '***************************************************************************************
            If CertificateFile = "" Then
                ' ERR!01 is returned without trying the store. File mode never falls back to the
                ' store.
                Return "ERR!01" '' Falta nombre de Certificado Digital
            End If
            Try


                Dim oFileStream As FileStream
                Dim nDimFichero As Integer
                Dim buf() As Byte

                '***************************************************************************************
                '* Cargar Certificado en Buffer
                '***************************************************************************************
                oFileStream = New FileStream(CertificateFile, FileMode.Open, FileAccess.Read)
                nDimFichero = oFileStream.Length
                ReDim buf(nDimFichero - 1)
                nDimFichero = oFileStream.Read(buf, 0, nDimFichero)
                oFileStream.Close()
                oFileStream = Nothing
                '***************************************************************************************
                '* Importar Certificado en Objeto
                '***************************************************************************************
                ' UserKeySet places the private key in the current user's key store rather than
                ' the machine's.
                Me.Certificado509 = New X509Certificate2(buf, CertificatePassword, X509KeyStorageFlags.UserKeySet)

            Catch ex As Exception
                cRetorno = "ERR!07#" & ex.Message
            End Try
        Else
            '***************************************************************************************
            '* Lectura de los certificados del almacén del usuario local.
            '***************************************************************************************
            Try
                Dim oStore As New X509Store("MY", StoreLocation.CurrentUser)

                ' OpenExistingOnly keeps the store from being created if it is missing. In that
                ' case the exception becomes ERR!15.
                oStore.Open(OpenFlags.OpenExistingOnly)
                Dim coleccionCertificadosLocales As X509Certificate2Collection = oStore.Certificates
                ' This shows a modal dialog, so store mode needs an interactive desktop session.
                ' Cancelling returns an empty collection, which gives ERR!14.
                Dim coleccionCertificadosSelec As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(coleccionCertificadosLocales, "Seleccionar Certificado", "Seleccione el Certificado a utilizar de la lista de Certificados disponibles", X509SelectionFlag.SingleSelection)

                If coleccionCertificadosSelec.Count = 1 Then
                    Me.Certificado509 = coleccionCertificadosSelec.Item(0)
                Else
                    cRetorno = "ERR!14"
                End If

                oStore.Close()

            Catch ex As Exception
                cRetorno = "ERR!15#" & ex.Message
            End Try
        End If

        Return cRetorno
    End Function

End Class
