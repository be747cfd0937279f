Imports System.IO
Imports System.Threading.Tasks
Imports Xunit
Imports evvizo.xml

''' <summary>Arranca dentro del proceso de pruebas el sustituto del servicio de timbrado (stubs/ServCFDI).</summary>
Public Class ServicioDeTimbrado
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds this fixture once for the whole ServiciosTests class, so every test in that
    ''' class talks to the same running stub server and sees the account changes earlier tests made.
    ''' </summary>
    Public Sub New()
        ServCFDI.Servidor.Iniciar(ServCFDI.Servidor.PrefijoPredeterminado)
    End Sub

    ''' <summary>
    ''' Runs after the last test of the class, so the server stays up between tests and its counters
    ''' and cancelled folios carry over from one test to the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ServCFDI.Servidor.Detener()
    End Sub
End Class

''' <summary>
''' Servicios por el proxy tcCFDI1.ServCFDI contra el sustituto. Las cuentas vienen de
''' stubs/ServCFDI/cuentas.txt: 0000000001 activa con 100 timbres, 0000000002 suspendida,
''' 0000000003 activa con contraseña "anterior".
''' </summary>
Public Class ServiciosTests
    Implements IClassFixture(Of ServicioDeTimbrado)

    ''' <summary>
    ''' Most tests stamp, count and assign against this one account, so its counters depend on which
    ''' tests ran before; tests that check consumption compare before and after values instead of
    ''' fixed numbers.
    ''' </summary>
    Private Const Nip As String = "0000000001"
    Private Const Rfc As String = "XAXX010101000"
    ''' <summary>
    ''' xUnit makes a new test class instance per test, so each test gets its own Servicios while
    ''' still sharing the server.
    ''' </summary>
    Private ReadOnly s As New Servicios

    ''' <summary>
    ''' Taking the fixture as a parameter is what links this class to ServicioDeTimbrado; xUnit
    ''' starts the server before the first test and stops it after the last.
    ''' </summary>
    Public Sub New(servicio As ServicioDeTimbrado)
    End Sub

    ''' <summary>
    ''' Every service call in this class runs inside this wrapper, with "P" and the test RFC passed
    ''' to ConLicencia.
    ''' </summary>
    Private Sub ConLicenciaP(accion As Action)
        ConLicencia("P", Rfc, accion)
    End Sub

    ''' <summary>Crea un CFDI sellado, lo timbra en producción y devuelve la ruta del timbrado.</summary>
    Private Function Timbrado(nombre As String) As String
        ' The input file name gets a "-sin.xml" suffix and the stamped output keeps the plain
        ' name, so callers can rely on the returned path existing once this returns.
        ConLicenciaP(Sub() s.TimbreProduccion(Factura(nombre & "-sin.xml", 116), Carpeta & nombre & ".xml", Nip, "secreto"))
        Return Carpeta & nombre & ".xml"
    End Function

    <Fact>
    Public Sub TimbrePruebaSeLeeConResultadosCFDI()
        ' Declared outside the lambda so the input path is still available for the existence check
        ' after ConLicenciaP returns.
        Dim sinTimbrar As String = Nothing
        ConLicenciaP(Sub()
                         sinTimbrar = Factura("prueba-sin.xml", 116)
                         Assert.True(s.TimbrePrueba(sinTimbrar, Carpeta & "prueba.xml"))
                     End Sub)
        ' TimbrePrueba must leave no unstamped input file behind once it succeeds.
        Assert.False(File.Exists(sinTimbrar))
        Dim r = New CFDI().ResultadosCFDI(Carpeta & "prueba.xml")
        Assert.Equal(36, r.UUID.Length)
        ' The expected chain is rebuilt from the result's own fields in a fixed order (version,
        ' UUID, stamp date to the second, issuer RFC, CFD seal, certificate number) between the
        ' "||" markers, so a change in field order or date format fails here.
        Assert.Equal("||1.1|" & r.UUID & "|" & Format(r.FechaTimbrado, "yyyy-MM-ddTHH:mm:ss") & "|SAT970701NN3|" & r.SelloCFD & "|20001000000300022323||", r.CadenaOriginal)
        ' SelloCFD must come straight from the Sello attribute on the stamped document's root
        ' element.
        Assert.Equal(CargarXml(Carpeta & "prueba.xml").DocumentElement.GetAttribute("Sello"), r.SelloCFD)
    End Sub

    <Fact>
    Public Sub TimbreProduccionGastaUnTimbre()
        ' Both counters are read before stamping because other tests on the same NIP also consume
        ' stamps; after one production stamp, consumed must rise by exactly one and remaining fall
        ' by one.
        Dim consumidos, restantes As Integer
        ConLicenciaP(Sub()
                         consumidos = s.CantidadTimbresNipStandard(Nip, Servicios.opCantidadFoliosStandard.Creditos_Consumidos)
                         restantes = s.CantidadTimbresNipStandard(Nip, Servicios.opCantidadFoliosStandard.Creditos_Restantes)
                     End Sub)
        Timbrado("produccion")
        ConLicenciaP(Sub()
                         Assert.Equal(consumidos + 1, s.CantidadTimbresNipStandard(Nip, Servicios.opCantidadFoliosStandard.Creditos_Consumidos))
                         Assert.Equal(restantes - 1, s.CantidadTimbresNipStandard(Nip, Servicios.opCantidadFoliosStandard.Creditos_Restantes))
                     End Sub)
        ' The stamp node is looked up by local name plus namespace, so a prefix change still
        ' passes but a wrong namespace does not.
        Assert.Equal("1.1", CargarXml(Carpeta & "produccion.xml").GetElementsByTagName("TimbreFiscalDigital", "http://www.sat.gob.mx/TimbreFiscalDigital")(0).Attributes("Version").Value)
    End Sub

    <Fact>
    Public Sub TimbreProduccionConContraseñaIncorrectaDevuelveElMensajeDelServicio()
        ConLicenciaP(Sub()
                         ' The service's text reaches the caller unchanged, without the "Error
                         ' (Servicios):" prefix used for checks done before the call (compare the
                         ' ten-character NIP check).
                         Dim ex = Assert.Throws(Of ArgumentException)(Function() s.TimbreProduccion(Factura("malpass-sin.xml", 116), Carpeta & "malpass.xml", Nip, "otra"))
                         Assert.Equal("La contraseña de la cuenta NIP es incorrecta", ex.Message)
                     End Sub)
    End Sub

    <Fact>
    Public Sub CantidadTimbresNipStandardAdquiridos()
        ' Acquired credits stay at 100 however many stamps other tests have consumed.
        ConLicenciaP(Sub() Assert.Equal(100, s.CantidadTimbresNipStandard(Nip, Servicios.opCantidadFoliosStandard.Creditos_Adquiridos)))
    End Sub

    <Fact>
    Public Sub CantidadTimbresNipPremiumDelMes()
        Timbrado("premium")
        ConLicenciaP(Sub()
                         ' Uses ">= 1" because other tests in the class also stamp in the current
                         ' month; the same month a year earlier must report none.
                         Assert.True(s.CantidadTimbresNipPremium(Nip, Now.Month, Now.Year) >= 1)
                         Assert.Equal(0, s.CantidadTimbresNipPremium(Nip, Now.Month, Now.Year - 1))
                     End Sub)
    End Sub

    <Fact>
    Public Sub RecuperarXMLTimbre()
        ' Me. is needed because VB names are case-insensitive and the local variable timbrado
        ' hides the Timbrado function.
        Dim timbrado As String = Me.Timbrado("recuperar")
        Dim uuid As String = New CFDI().ResultadosCFDI(timbrado).UUID
        ConLicenciaP(Sub() Assert.True(s.RecuperarXMLTimbre(Carpeta & "recuperado.xml", uuid, Rfc)))
        ' The recovered file must match the stamped one byte for byte, not just in content.
        Assert.Equal(File.ReadAllBytes(timbrado), File.ReadAllBytes(Carpeta & "recuperado.xml"))
    End Sub

    <Fact>
    Public Sub CancelarCFDIUnaSolaVez()
        Dim timbrado As String = Me.Timbrado("cancelar")
        Dim uuid As String = New CFDI().ResultadosCFDI(timbrado).UUID
        ConLicenciaP(Sub()
                         ' The first cancellation succeeds and writes an acknowledgement with the
                         ' issuer RFC and the UUID; a second attempt on the same document throws,
                         ' with the UUID in the message.
                         Assert.True(s.CancelarCFDI(timbrado, Nip, "secreto", Carpeta & "acuse.xml"))
                         Dim acuse = CargarXml(Carpeta & "acuse.xml").DocumentElement
                         Assert.Equal(Rfc, acuse.GetAttribute("RfcEmisor"))
                         Assert.Equal(uuid, acuse("Folios").GetAttribute("UUID"))
                         Dim ex = Assert.Throws(Of ArgumentException)(Function() s.CancelarCFDI(timbrado, Nip, "secreto", Carpeta & "acuse2.xml"))
                         Assert.Equal("El folio fiscal " & uuid & " no existe o ya fue cancelado", ex.Message)
                     End Sub)
    End Sub

    <Fact>
    Public Sub AsignarTimbres()
        ConLicenciaP(Sub()
                         ' A request the account can cover returns True, while 1000, more than the
                         ' 100 acquired, returns False instead of throwing.
                         Assert.True(s.AsignarTimbres(Nip, 5, "AAA010101AAA"))
                         Assert.False(s.AsignarTimbres(Nip, 1000, "AAA010101AAA"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub CantidadTimbresAsignaciones()
        ConLicenciaP(Sub()
                         ' Uses a different RFC from the AsignarTimbres test, so that test's
                         ' assignments do not change the count of 2 expected here.
                         s.AsignarTimbres(Nip, 2, "BBB010101BBA")
                         Assert.Equal(2L, s.CantidadTimbresAsignaciones(Nip, "BBB010101BBA"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub EstatusNip()
        ConLicenciaP(Sub()
                         Assert.Equal(Servicios.opStatusNIP.Activo, s.EstatusNip(Nip))
                         Assert.Equal(Servicios.opStatusNIP.Suspendido, s.EstatusNip("0000000002"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub NipDeOtraLongitudSeRechazaSinLlamarAlServicio()
        ConLicenciaP(Sub()
                         Dim ex = Assert.Throws(Of ArgumentException)(Function() s.EstatusNip("123"))
                         ' The length check happens in Servicios before any request, so the
                         ' message carries the "Error (Servicios):" prefix.
                         Assert.Equal("Error (Servicios): El nip debe contener diez caracteres", ex.Message)
                     End Sub)
    End Sub

    <Fact>
    Public Sub CambiarPasswordNip()
        ConLicenciaP(Sub()
                         ' The first change replaces "anterior", so the second call with the same
                         ' old password returns False rather than throwing.
                         Assert.True(s.CambiarPasswordNip("0000000003", "anterior", "nueva"))
                         Assert.False(s.CambiarPasswordNip("0000000003", "anterior", "otra"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub AltaCSD()
        ConLicenciaP(Sub()
                         ' Pairing the CSD certificate with the FIEL key returns False instead of
                         ' throwing.
                         Assert.True(s.AltaCSD(Rfc, Carpeta & "csd.cer", Carpeta & "csd.key", Password))
                         Assert.False(s.AltaCSD(Rfc, Carpeta & "csd.cer", Carpeta & "fiel.key", Password))
                     End Sub)
    End Sub

    <Fact>
    Public Sub FirmaAutorizacion()
        ConLicenciaP(Sub()
                         ' The user name is given in mixed case here; the later recovery test
                         ' expects it back in lower case.
                         Assert.True(s.FirmaAutorizacion(Rfc, "Panel@Empresa.mx", Carpeta & "fiel.cer", Carpeta & "fiel.key", Password, "DISTRIBUIDOR"))
                         Assert.False(s.FirmaAutorizacion(Rfc, "panel@empresa.mx", Carpeta & "fiel.cer", Carpeta & "fiel.key", "otra", "DISTRIBUIDOR"))
                     End Sub)
    End Sub

    <Fact>
    Public Sub RecuperarUsuarioPanel()
        ConLicenciaP(Sub()
                         s.FirmaAutorizacion(Rfc, "Panel@Empresa.mx", Carpeta & "fiel.cer", Carpeta & "fiel.key", Password, "DISTRIBUIDOR")
                         Assert.Equal("panel@empresa.mx", s.RecuperarUsuarioPanel(Rfc, Carpeta & "fiel.cer", Carpeta & "fiel.key", Password))
                     End Sub)
    End Sub

    <Fact>
    Public Sub RecuperarPasswordPanel()
        ConLicenciaP(Sub()
                         s.FirmaAutorizacion(Rfc, "panel@empresa.mx", Carpeta & "fiel.cer", Carpeta & "fiel.key", Password, "DISTRIBUIDOR")
                         ' Only the length of the recovered password is fixed (10); an RFC with no
                         ' panel user throws with the service's text.
                         Assert.Equal(10, s.RecuperarPasswordPanel(Rfc, Carpeta & "fiel.cer", Carpeta & "fiel.key", Password).Length)
                         Dim ex = Assert.Throws(Of ArgumentException)(Function() s.RecuperarPasswordPanel("AAA010101AAA", Carpeta & "fiel.cer", Carpeta & "fiel.key", Password))
                         Assert.Equal("La FIEL no corresponde a un usuario registrado en el panel", ex.Message)
                     End Sub)
    End Sub

    <Fact>
    Public Async Function StatusNipAsyncEntregaSuResultadoEnCompleted() As Task
        ' Calls the generated proxy directly, without Servicios, to check its event-based async
        ' pattern.
        Dim proxy As New tcCFDI1.ServCFDI
        Dim resultado As New TaskCompletionSource(Of Integer)
        ' TaskCompletionSource turns the Completed event into an awaitable task.
        AddHandler proxy.StatusNipCompleted, Sub(sender, e) resultado.SetResult(e.Result)
        proxy.StatusNipAsync("0000000002")
        ' Racing against a 30-second delay acts as a timeout: if the event never fires, WhenAny
        ' returns the delay task and Assert.Same fails instead of hanging.
        Assert.Same(resultado.Task, Await Task.WhenAny(resultado.Task, Task.Delay(30000)))
        ' The proxy's raw result for the suspended account is 1, while EstatusNip reports it as
        ' opStatusNIP.Suspendido.
        Assert.Equal(1, resultado.Task.Result)
    End Function
End Class
