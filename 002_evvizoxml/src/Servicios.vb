' Exposes the production stamping-service operations as instance methods that check their inputs
' locally and then call either a tcCFDI1.ServCFDI object or a globales helper. Every method first
' reads the shared globales.tipolicencia value and refuses to run when it is "T", so that value
' must be set before any call. File paths are read into bytes with globales.ArchivoBytes on the
' way out, and returned bytes are written with globales.CrearArchivo. No state is kept between
' calls: each method builds its own ServCFDI. A failure in the remote step reaches the caller as
' an ArgumentException that carries only the original message.
Imports System.IO
Imports evvizo.xml.globales

Public Class Servicios
    ''' <summary>
    ''' Status codes for a NIP account. EstatusNip casts the service's numeric answer onto these
    ''' values, so 0 is Activo, 1 is Suspendido and 2 is Expirado.
    ''' </summary>
    Public Enum opStatusNIP
        Activo = 0
        Suspendido = 1
        Expirado = 2
    End Enum

    ''' <summary>
    ''' Selects which credit figure CantidadTimbresNipStandard requests; the value is passed
    ''' unchanged to CantidadFoliosStandard.
    ''' </summary>
    Public Enum opCantidadFoliosStandard
        Creditos_Consumidos = 0
        Creditos_Restantes = 1
        Creditos_Adquiridos = 2
    End Enum

    ''' <summary>
    ''' Registers a seal certificate and its private key for an RFC. Both files are checked for
    ''' existence, read fully into bytes and sent with the password. The RFC format is not validated
    ''' here, only trimmed and uppercased, so " abc " is sent as "ABC".
    ''' </summary>
    Public Function AltaCSD(ByVal RFC As String, ByVal CertificadoCSD As String, ByVal LlavePrivadaCSD As String, ByVal PasswordCSD As String) As Boolean
        ' The license gate runs before any argument check, so a trial license gets this message
        ' even when the paths are also bad.
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If File.Exists(CertificadoCSD.Trim) = False Then
            Throw New ArgumentException("La ruta del certificado CSD no existe.")
        End If

        If File.Exists(LlavePrivadaCSD.Trim) = False Then
            Throw New ArgumentException("La ruta de la llave privada CSD no existe.")
        End If

        ' The password length is taken without trimming, so a single space passes. A Nothing value
        ' makes .Length throw NullReferenceException instead of ArgumentException.
        If PasswordCSD.Length <= 0 Then
            Throw New ArgumentException("El password del CSD no esta establecido.")
        End If

        Try
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.AltaCertificados(RFC.Trim.ToUpper, globales.ArchivoBytes(CertificadoCSD.Trim), globales.ArchivoBytes(LlavePrivadaCSD.Trim), PasswordCSD)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends an authorization signed with the FIEL files for the RFC, together with a lowercased
    ''' email and the distributor user name. Unlike AltaCSD, the RFC must pass the
    ''' globales.catCFDI_String RFC rule before anything is read from disk.
    ''' </summary>
    Public Function FirmaAutorizacion(ByVal RFC As String, ByVal Email As String, ByVal CertificadoFIEL As String, ByVal LlavePrivadaFIEL As String, ByVal PasswordFIEL As String, ByVal UsuarioDistribuidor As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
            Throw New ArgumentException("El RFC de la empresa no esta establecido.")
        End If

        ' The email is trimmed before it is measured, so whitespace-only input is rejected as
        ' empty.
        If Email.Trim.ToLower.Length <= 0 Then
            Throw New ArgumentException("El Email de la empresa no esta establecido.")
        End If

        If File.Exists(CertificadoFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta del certificado FIEL no existe.")
        End If

        If File.Exists(LlavePrivadaFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta de la llave privada FIEL no existe.")
        End If

        If PasswordFIEL.Length <= 0 Then
            Throw New ArgumentException("El password de la FIEL no esta establecido.")
        End If

        ' UsuarioDistribuidor is trimmed only for this emptiness test; the call below sends the
        ' argument as it was given.
        If UsuarioDistribuidor.Trim.ToUpper.Length <= 0 Then
            Throw New ArgumentException("El Usuario Distribuidor no esta establecido.")
        End If

        Try
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.FirmaAutorizacion(RFC.Trim.ToUpper, Email.Trim.ToLower, globales.ArchivoBytes(CertificadoFIEL.Trim), globales.ArchivoBytes(LlavePrivadaFIEL.Trim), PasswordFIEL, UsuarioDistribuidor)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Asks the service for the panel password of an RFC, proving ownership with the FIEL
    ''' certificate, key and password. The returned string is passed back unchanged.
    ''' </summary>
    Public Function RecuperarPasswordPanel(ByVal RFC As String, ByVal CertificadoFIEL As String, ByVal LlavePrivadaFIEL As String, ByVal PasswordFIEL As String) As String
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
            Throw New ArgumentException("El RFC de la empresa no esta establecido.")
        End If

        If File.Exists(CertificadoFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta del certificado CSD no existe.")
        End If

        If File.Exists(LlavePrivadaFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta de la llave privada CSD no existe.")
        End If

        If PasswordFIEL.Length <= 0 Then
            Throw New ArgumentException("El password del CSD no esta establecido.")
        End If

        Try
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.RecuperarPasswordPanelCFDI(RFC.Trim.ToUpper, globales.ArchivoBytes(CertificadoFIEL.Trim), globales.ArchivoBytes(LlavePrivadaFIEL.Trim), PasswordFIEL)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same checks and flow as RecuperarPasswordPanel, but the service call returns the
    ''' panel user name instead of the password.
    ''' </summary>
    Public Function RecuperarUsuarioPanel(ByVal RFC As String, ByVal CertificadoFIEL As String, ByVal LlavePrivadaFIEL As String, ByVal PasswordFIEL As String) As String
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
            Throw New ArgumentException("El RFC de la empresa no esta establecido.")
        End If

        If File.Exists(CertificadoFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta del certificado CSD no existe.")
        End If

        If File.Exists(LlavePrivadaFIEL.Trim) = False Then
            Throw New ArgumentException("La ruta de la llave privada CSD no existe.")
        End If

        If PasswordFIEL.Length <= 0 Then
            Throw New ArgumentException("El password del CSD no esta establecido.")
        End If

        Try
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.RecuperarUsuarioPanelCFDI(RFC.Trim.ToUpper, globales.ArchivoBytes(CertificadoFIEL.Trim), globales.ArchivoBytes(LlavePrivadaFIEL.Trim), PasswordFIEL)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Changes the password of a NIP account. Here the license and length checks sit inside the
    ''' Try, so their own ArgumentException is caught and rethrown with the same text. A Nothing
    ''' CuentaNIP also ends up as an ArgumentException.
    ''' </summary>
    Public Function CambiarPasswordNip(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String) As Boolean
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            ' The length is taken without trimming, and exactly 10 characters are required, so
            ' "0123456789 " (11 characters) is rejected.
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): La cuenta nip debe contener diez caracteres")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.CambiarPassword(CuentaNIP, PasswordActual, PasswordNuevo)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the stamped XML for a folio fiscal and RFC through globales.FuncionRecupXML and
    ''' writes the bytes to ArchivoXML. The target path only needs to end in xml; it does not have
    ''' to exist yet.
    ''' </summary>
    Public Function RecuperarXMLTimbre(ByVal ArchivoXML As String, ByVal UUID As String, ByVal RFC As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        ' Only the last three letters are compared, after trimming and lowercasing, so
        ' "C:\out\A.XML " passes.
        If ArchivoXML.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo sin timbrar debe contener una extensión *.xml")
        End If

        ' 36 is the length of a UUID in the 8-4-4-4-12 hexadecimal form: 32 digits plus four
        ' hyphens.
        If UUID.Trim.Length <> 36 Then
            Throw New ArgumentException("Error (Servicios): El folio fiscal debe contener 36 digitos")
        End If

        If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
            Throw New ArgumentException("Error (Servicios): El RFC no esta bien formado")
        End If

        Dim xmlcore As Byte()
        Try
            xmlcore = globales.FuncionRecupXML(UUID, RFC)
            globales.CrearArchivo(xmlcore, ArchivoXML)
            Return True
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stamps an XML through globales.FuncionPruebaCFDI, writes the result to ArchivoXMLTimbrado
    ''' and then deletes the input file.
    ''' </summary>
    Public Function TimbrePrueba(ByVal ArchivoXMLSinTimbrar As String, ByVal ArchivoXMLTimbrado As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        If ArchivoXMLSinTimbrar.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo sin timbrar debe contener una extensión *.xml")
        End If

        If File.Exists(ArchivoXMLSinTimbrar.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo sin timbrar no existe")
        End If

        If ArchivoXMLTimbrado.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo timbrado debe contener una extensión *.xml")
        End If

        Dim xmlcore As Byte()
        Try
            xmlcore = globales.FuncionPruebaCFDI(globales.ArchivoBytes(ArchivoXMLSinTimbrar), "SKIME")
            globales.CrearArchivo(xmlcore, ArchivoXMLTimbrado)
            ' The unstamped file is removed only after the stamped file has been written. If
            ' stamping or writing throws, control reaches the catch first and the input stays on
            ' disk.
            File.Delete(ArchivoXMLSinTimbrar)
            Return True
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Production stamping follows the same file flow as TimbrePrueba, but authenticates through
    ''' globales.FuncionTimbreCFDI with a 10-character NIP account and its password.
    ''' </summary>
    Public Function TimbreProduccion(ByVal ArchivoXMLSinTimbrar As String, ByVal ArchivoXMLTimbrado As String, ByVal CuentaNIP As String, ByVal Password As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If
        If ArchivoXMLSinTimbrar.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo sin timbrar debe contener una extensión *.xml")
        End If

        If File.Exists(ArchivoXMLSinTimbrar.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo sin timbrar no existe")
        End If

        If ArchivoXMLTimbrado.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo timbrado debe contener una extensión *.xml")
        End If

        If CuentaNIP.Length <> 10 Then
            Throw New ArgumentException("Error (Servicios): La cuenta nip debe contener diez caracteres")
        End If

        If Password.Length < 0 Then
            Throw New ArgumentException("Error (Servicios): La key debe contener como mínimo un caracter")
        End If

        Dim xmlcore As Byte()
        Try
            xmlcore = globales.FuncionTimbreCFDI(CuentaNIP, Password, globales.ArchivoBytes(ArchivoXMLSinTimbrar))
            globales.CrearArchivo(xmlcore, ArchivoXMLTimbrado)
            ' As in TimbrePrueba, deletion happens only once the stamped copy exists, so a failed
            ' call leaves the input file available for a retry.
            File.Delete(ArchivoXMLSinTimbrar)
            Return True
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one credit count for a standard NIP account, chosen by TipoResultado; for example,
    ''' Creditos_Restantes (1) asks for the remaining credits.
    ''' </summary>
    Public Function CantidadTimbresNipStandard(ByVal CuentaNIP As String, ByVal TipoResultado As opCantidadFoliosStandard) As Integer
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): El nip debe contener diez caracteres")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.CantidadFoliosStandard(CuentaNIP, TipoResultado)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stamp count of a premium NIP account for a given month and year; Mes and Año are
    ''' forwarded without range checks.
    ''' </summary>
    Public Function CantidadTimbresNipPremium(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer) As Integer
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): El nip debe contener diez caracteres")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.CantidadFoliosPremium(CuentaNIP, Mes, Año)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Assigns CantidadTimbres stamps from the NIP account to an RFC and returns the service's
    ''' Boolean answer. The amount is forwarded without local checks, including zero or negative
    ''' values.
    ''' </summary>
    Public Function AsignarTimbres(ByVal CuentaNIP As String, ByVal CantidadTimbres As Long, ByVal RFC As String) As Boolean
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): El nip debe contener diez caracteres")
            End If
            If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
                Throw New ArgumentException("Error (Servicios): El RFC no cumple con los requisitos necesarios. Verifique su escritura")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.AsignarTimbres(CuentaNIP, CantidadTimbres, RFC)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Queries how many stamps the NIP account has assigned to the RFC, after the same NIP length
    ''' and RFC checks as AsignarTimbres.
    ''' </summary>
    Public Function CantidadTimbresAsignaciones(ByVal CuentaNIP As String, ByVal RFC As String) As Long
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): El nip debe contener diez caracteres")
            End If
            If globales.catCFDI_String(RFC, opCATCFDI_String.RFC) = False Then
                Throw New ArgumentException("Error (Servicios): El RFC no cumple con los requisitos necesarios. Verifique su escritura")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return objServCFDI.ConsultaTimbresAsignaciones(CuentaNIP, RFC)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cancels a stamped CFDI by sending its file bytes with the NIP credentials, then writes the
    ''' returned acknowledgment bytes to AcuseReciboXML. CuentaNIP and PasswordNIP get no local
    ''' checks here.
    ''' </summary>
    Public Function CancelarCFDI(ByVal ArchivoXMLTimbrado As String, ByVal CuentaNIP As String, ByVal PasswordNIP As String, ByVal AcuseReciboXML As String) As Boolean
        If tipolicencia = "T" Then
            Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
        End If

        If ArchivoXMLTimbrado.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): El archivo de lectura debe contener una extensión *.xml")
        End If

        If File.Exists(ArchivoXMLTimbrado.Trim.ToLower) = False Then
            Throw New ArgumentException("Error (Servicios): La ruta del archivo de lectura no existe")
        End If

        If AcuseReciboXML.Trim.ToLower.EndsWith("xml") = False Then
            Throw New ArgumentException("Error (Servicios): El acuse de recibo debe ser una extensión *.xml")
        End If

        Try
            ' Only this call sets Timeout, to -1; the other methods keep the object's default.
            Dim objServCFDI As New tcCFDI1.ServCFDI() With {.Timeout = -1}
            Dim XMLBase64 As Byte() = objServCFDI.Cancelaciones(CuentaNIP, PasswordNIP, globales.ArchivoBytes(ArchivoXMLTimbrado))
            globales.CrearArchivo(XMLBase64, AcuseReciboXML)
            Return True
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the NIP account status by converting the service's result with CType. CType does not
    ''' check that the number is one of the three named members.
    ''' </summary>
    Public Function EstatusNip(ByVal CuentaNIP As String) As opStatusNIP
        Try
            If tipolicencia = "T" Then
                Throw New ArgumentException("Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)")
            End If
            If CuentaNIP.Length <> 10 Then
                Throw New ArgumentException("Error (Servicios): El nip debe contener diez caracteres")
            End If
            Dim objServCFDI As New tcCFDI1.ServCFDI()
            Return CType(objServCFDI.StatusNip(CuentaNIP), opStatusNIP)
        Catch ex As Exception
            Throw New ArgumentException(ex.Message)
        End Try
    End Function
End Class
