' Provides local helpers for certificates, private keys, RFCs and QR images; each checks file
' extensions and existence before delegating to a globales function. ValidarCertificados ties
' several of these together. It signs a fixed test string with the private key, loads the
' certificate, and verifies the signature with that certificate to decide whether the two files
' belong together and whether they form a CSD or a FIEL. ValidarCertificados and the signing and
' QR methods refuse to run when globales.tipolicencia is "T"; ValidarRFC and the three certificate
' readers do not check it. DirectorioXSD reads and writes the shared globales.dir, so a change
' affects every later user of that value.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports evvizo.xml.globales

Public Class Utils
    ''' <summary>
    ''' The result of ValidarCertificados: FIEL when the certificate subject has no "OU=" part, CSD
    ''' otherwise.
    ''' </summary>
    Public Enum opResCertificados
        CSD = 0
        FIEL = 1
    End Enum

    ''' <summary>
    ''' Checks paths, RFC and password in that order, then runs the key and certificate tests. Any
    ''' failing step throws ArgumentException, and a type is returned only when every step passes.
    ''' </summary>
    Public Function ValidarCertificados(ByVal Certificado As String, ByVal LlavePrivadaKey As String, ByVal PasswordLlavePrivadaKey As String, ByVal RFC As String) As opResCertificados
        If globales.tipolicencia = "T" Then
            Throw New ArgumentException("Las funciones avanzadas del SDK no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If Certificado.Trim.ToLower.EndsWith("cer") = False Then
            Throw New ArgumentException("Error (Utilidades): El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If

        If File.Exists(Certificado.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del certificado digital no existe")
        End If

        If LlavePrivadaKey.Trim.ToLower.EndsWith("key") = False Then
            Throw New ArgumentException("Error (Utilidades): El archivo debe contener una extensión *.key para la lectura de la llave privada")
        End If

        If File.Exists(LlavePrivadaKey.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta de la llave privada no existe")
        End If

        ' The RFC is trimmed and uppercased both for this rule check and for the subject match
        ' below, so "abc" and "ABC" behave the same.
        If globales.catCFDI_String(RFC.Trim.ToUpper, opCATCFDI_String.RFC) = False Then
            Throw New ArgumentException("Error (Utilidades): El RFC no cumple con los requisitos. Verifique su escritura")
        End If

        If PasswordLlavePrivadaKey.Length < 1 Then
            Throw New ArgumentException("Error (Utilidades): La contraseña de la Llave privada no ha sido indicada. Verifique su escritura")
        End If

        ' Signing a fixed test string also serves as the password check. Any exception from
        ' FuncSello is reported as a wrong password, whatever its cause.
        Dim sello As String = ""
        Try
            sello = globales.FuncSello("||PRUEBA|PRUEBA|PRUEBA|PRUEBA||", LlavePrivadaKey.Trim.ToLower, PasswordLlavePrivadaKey)
        Catch ex As Exception
            Throw New ArgumentException("Error (Utilidades): La contraseña de la Llave privada es incorrecta. Verifique su escritura")
        End Try

        ' The certificate is loaded outside the Try, so a file that does not parse fails with the
        ' framework's own exception rather than an ArgumentException.
        Dim objCert509 As X509Certificate = X509Certificate.CreateFromCertFile(Certificado.Trim.ToLower)

        If sello.Length < 1 Then
            Throw New ArgumentException("Error (Utilidades): La contraseña de la Llave privada no ha sido indicada ó ha ocurrido un problema al verificar la información de la llave privada. Contacte a Soporte Técnico")
        End If

        ' InStr returns 0 when the text is absent, so the issuer must contain this full authority
        ' name literally.
        If InStr(objCert509.Issuer, "Servicio de Administración Tributaria") <= 0 Then
            Throw New ArgumentException("Error (Utilidades): El certificado digital no ha sido emitido por una aurtoridad válida (SAT). Indique el archivo correcto")
        End If


        ' This is a plain substring test: it passes wherever the RFC text occurs inside the
        ' subject.
        If InStr(objCert509.Subject, RFC.Trim.ToUpper) <= 0 Then
            Throw New ArgumentException("Error (Utilidades): El certificado digital no corresponde al RFC que hace referencia. Indique el archivo correcto")
        End If

        Try
            ' The same fixed string is checked against the seal, using the certificate's file
            ' bytes in Base64. A True answer from VerificarSello is taken to mean the key and the
            ' certificate are a pair.
            If globales.VerificarSello(Convert.ToBase64String(globales.ArchivoBytes(Certificado.Trim.ToLower)), sello, "||PRUEBA|PRUEBA|PRUEBA|PRUEBA||") = False Then
                Throw New ArgumentException("Error (Utilidades): El certificado digital y la llave privada no son pares (Alguno pertenece a distinto CSD ó FIEL). Indique los archivos correctos")
            End If

            ' CDate parses the expiration text with the current culture, and the result is
            ' compared with the local clock.
            If CDate(objCert509.GetExpirationDateString) < Now Then
                Throw New ArgumentException("Error (Utilidades): La fecha del El certificado digital ha superado el tiempo de vigencia. Solicite la renovacion en el SAT")
            End If

            ' Any "OU=" attribute makes the certificate a CSD: "CN=X, OU=Y" returns CSD, while
            ' "CN=X, O=Y" returns FIEL.
            If InStr(objCert509.Subject, "OU=") = 0 Then
                Return opResCertificados.FIEL
            Else
                Return opResCertificados.CSD
            End If
        Catch ex As Exception
            Throw New ArgumentException("Error (Utilidades): " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Exposes the globales RFC rule without any license check.
    ''' </summary>
    Public Function ValidarRFC(ByVal RFC As String) As Boolean
        Return globales.catCFDI_String(RFC, opCATCFDI_String.RFC)
    End Function

    ''' <summary>
    ''' Returns the serial number text that globales.SerieCert reads from the certificate at the
    ''' trimmed, lowercased path.
    ''' </summary>
    Public Function NoSerieDeCertificado(ByVal certificado As String) As String
        If certificado.Trim.ToLower.EndsWith("cer") = False Then
            Throw New ArgumentException("Error (Utilidades): El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If

        If File.Exists(certificado.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del certificado no existe")
        End If

        Return globales.SerieCert(certificado.Trim.ToLower)
    End Function

    ''' <summary>
    ''' Converts the expiration text from globales.FechExpCert with CDate, so that text must be in a
    ''' format the current culture can parse.
    ''' </summary>
    Public Function ExpiracionDeCertificado(ByVal certificado As String) As Date
        If certificado.Trim.ToLower.EndsWith("cer") = False Then
            Throw New ArgumentException("Error (Utilidades)1: El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If

        If File.Exists(certificado.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del certificado no existe")
        End If

        Return CDate(globales.FechExpCert(certificado.Trim.ToLower))
    End Function

    ''' <summary>
    ''' Returns the certificate content as Base64 text, produced by globales.CertBase64 from the
    ''' trimmed, lowercased path.
    ''' </summary>
    Public Function CertificadoEnBase64(ByVal certificado As String) As String
        If certificado.Trim.ToLower.EndsWith("cer") = False Then
            Throw New ArgumentException("Error (Utilidades): El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If

        If File.Exists(certificado.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del certificado no existe")
        End If

        Return globales.CertBase64(certificado.Trim.ToLower)
    End Function

    ''' <summary>
    ''' Signs Cadena with the private key at the trimmed path. The password is sent as typed, and a
    ''' whitespace-only but non-empty password passes the length check.
    ''' </summary>
    Public Function CrearSello(ByVal Cadena As String, ByVal LlavePrivadaKey As String, ByVal PasswordLlavePrivadaKey As String) As String
        If tipolicencia = "T" Then
            Throw New ArgumentException("Las funciones avanzadas del SDK no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If LlavePrivadaKey.Trim.ToLower.EndsWith("key") = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta destino debe contener una extensión *.key")
        End If

        If File.Exists(LlavePrivadaKey.Trim) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta de la LLave Privada no existe")
        End If

        If PasswordLlavePrivadaKey.Length < 1 Then
            Throw New ArgumentException("Error (Utilidades): La contraseña de la llave privada no puede ser null")
        End If

        Return globales.FuncSello(Cadena, LlavePrivadaKey.Trim, PasswordLlavePrivadaKey)
    End Function

    Public Function LeerQR(ByVal ArchivoQR As String) As String
        If tipolicencia = "T" Then
            Throw New ArgumentException("Las funciones avanzadas del SDK no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        ' Existence is tested before the extension, so a missing file with a wrong extension
        ' reports the missing path first.
        If File.Exists(ArchivoQR.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del archivo QR no existe")
        End If

        ' The And chain rejects the path only when none of the four endings matches; "Codigo.PNG"
        ' passes after lowercasing.
        If ArchivoQR.Trim.ToLower.EndsWith("jpg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("jpeg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("bmp") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("png") = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del archivo debe contener una extensión *.jpg, *.jpeg, *.bmp ó *.png")
        End If

        Return globales.FuncionLeerQR(ArchivoQR.Trim.ToLower)
    End Function

    ''' <summary>
    ''' Writes a QR image of the trimmed text to ArchivoQR. Whitespace-only text is rejected, and
    ''' the target only needs an accepted ending; it does not have to exist.
    ''' </summary>
    Public Function CrearQRString(ByVal Texto As String, ByVal ArchivoQR As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Las funciones avanzadas del SDK no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If Texto.Trim.Length <= 0 Then
            Throw New ArgumentException("Error (Utilidades): No ha declarado ningun texto para crear el QR")
        End If

        If ArchivoQR.Trim.ToLower.EndsWith("jpg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("jpeg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("bmp") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("png") = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta destino debe contener una extensión *.jpg, *.jpeg, *.bmp ó *.png")
        End If

        globales.CrearArchivo(globales.FuncionCrearQR(Texto.Trim), ArchivoQR.Trim)
        Return True
    End Function

    ''' <summary>
    ''' Builds the QR text from the XML with FuncionLecturaXMLQR, renders it with FuncionCrearQR and
    ''' writes the image. Reading happens before writing, so an XML that cannot be read leaves no
    ''' image behind.
    ''' </summary>
    Public Function CrearQR(ByVal RutaXML As String, ByVal ArchivoQR As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Las funciones avanzadas del SDK no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If RutaXML.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Utilidades): El archivo debe contener una extensión *.xml para crear el QR")
        End If

        If File.Exists(RutaXML.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta del xml no existe")
        End If

        If ArchivoQR.Trim.ToLower.EndsWith("jpg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("jpeg") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("bmp") = False And _
            ArchivoQR.Trim.ToLower.EndsWith("png") = False Then
            Throw New ArgumentException("Error (Utilidades): La ruta destino debe contener una extensión *.jpg, *.jpeg, *.bmp ó *.png")
        End If

        globales.CrearArchivo(globales.FuncionCrearQR(globales.FuncionLecturaXMLQR(RutaXML.Trim.ToLower)), ArchivoQR.Trim)
        Return True
    End Function

    Public Property DirectorioXSD() As String
        Get
            Return globales.dir
        End Get
        Set(ByVal value As String)
            ' A directory that does not exist is ignored without error, so the previous
            ' globales.dir stays in effect; accepted values are stored trimmed.
            If Directory.Exists(value.Trim) = True Then
                globales.dir = value.Trim
            End If
        End Set
    End Property
End Class
