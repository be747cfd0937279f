Imports Xunit
Imports evvizo.xml

''' <summary>
''' Payment and payroll documents are built with Pagos and Nomina, signed with the shared test
''' certificate, and checked through the chain and the seal.
''' </summary>
Public Class PagosNominaTests
    Private Const UUIDPagado As String = "6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B"

    ''' <summary>
    ''' Builds a payment of 400 against one PPD document with a prior balance of 1000. An
    ''' impSaldoInsoluto of -1 leaves the remaining balance out, and the PPD rule rejects that.
    ''' </summary>
    Private Function Pago(nombre As String, Optional impSaldoInsoluto As Double = 0, Optional impPagado As Double = 400) As String
        Dim documentos As New Pagos.Complemento.DoctoRelacionado
        documentos.AgregarDoctoRelacionado(UUIDPagado, "MXN", "PPD", NumParcialidad:=1, ImpSaldoAnt:=1000, ImpPagado:=impPagado, ImpSaldoInsoluto:=impSaldoInsoluto)
        Dim complemento As New Pagos.Complemento(Fecha, "03", "MXN", 400)
        complemento.EstablecerDoctoRelacionado(documentos)
        Dim archivo As String = Carpeta & nombre
        Call New Pagos().CrearPago(archivo, Carpeta & "csd.cer", Carpeta & "csd.key", Password, New Pagos.Comprobante("P", "1", Fecha, "06600"),
                                   New Pagos.Emisor("XAXX010101000", "601"), New Pagos.Receptor("XAXX010101000"), complemento)
        Return archivo
    End Function

    <Fact>
    Public Sub CrearPago()
        ' 1000 - 400 leaves 600. The chain also holds a concept 84111506, ACT, Pago, 0, 0 and
        ' receiver use P01, which the library fills in because the test passes neither.
        Dim archivo As String = Pago("pago.xml", 600)
        Assert.EndsWith("|P|06600|XAXX010101000|601|XAXX010101000|P01|84111506|1|ACT|Pago|0|0|1.0|2026-12-15T10:00:00|03|MXN|400.00|" &
                        UUIDPagado & "|MXN|PPD|1|1000.00|400.00|600.00||", Cadena(archivo))
        Assert.True(SelloValido(archivo))
        ' Sin ImpPagado, un documento único se paga con todo el Monto: 1000 - 400 deja 600.
        Assert.EndsWith("|1000.00|600.00||", Cadena(Pago("sinimppagado.xml", 600, impPagado:=0)))
    End Sub

    <Fact>
    Public Sub PagoPPDSinImpSaldoInsolutoSeRechaza()
        ' The message names all three fields even though only the remaining balance is missing.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Pago("ppd.xml", -1))
        Assert.Equal("Error (Validación): Cuando el campo MetodoDePagoDR es 'PPD', deben existir los campos 'ImpSaldoAnt', 'ImpSaldoInsoluto' y 'NumParcialidad'", ex.Message)
    End Sub

    ''' <summary>Recibo de sueldo 1000; con incapacidad agrega su percepción 014, y con subsidio un OtroPago 002 del mismo importe.</summary>
    Private Function Recibo(nombre As String, curpEmisor As String, Optional incapacidad As Double = 0, Optional subsidio As Double = -1) As String
        Dim receptor As New Nomina.Complemento.NominaReceptor("PEGJ800101HDFRNN09", "09", "09", False, "001", "04", "CMX")
        ' The perception totals include the incapacity, so with 300 they come to 1300, matching
        ' TotalPercepciones.
        Dim percepciones As New Nomina.Complemento.NominaPercepciones(1000 + incapacidad, 0, TotalSueldos:=1000 + incapacidad)
        percepciones.AgregarPercepcion(New Nomina.Complemento.NominaPercepciones.NominaPercepcionesPercepcion("001", "001", "Sueldo", 1000, 0))
        ' The period from Fecha minus 14 days to Fecha spans 15 days counting both ends, matching
        ' the 15 passed, and the chain shows it as 15.000. TotalOtrosPagos stays -1 unless a
        ' subsidy is given, the same case in which no OtroPago node is added.
        Dim complemento As New Nomina.Complemento(Nomina.Complemento.opTipoNomina.O, Fecha, Fecha.AddDays(-14), Fecha, 15, receptor, TotalPercepciones:=1000 + incapacidad, TotalOtrosPagos:=subsidio)
        If incapacidad > 0 Then
            percepciones.AgregarPercepcion(New Nomina.Complemento.NominaPercepciones.NominaPercepcionesPercepcion("014", "014", "Incapacidad", incapacidad, 0))
            Dim incapacidades As New Nomina.Complemento.NominaIncapacidades
            ' Two days of type 01, for the same amount as the 014 perception, so both sides match
            ' to the cent.
            incapacidades.AgregarIncapacidad(New Nomina.Complemento.NominaIncapacidades.NominaIncapacidadesIncapacidad(2, "01", incapacidad))
            complemento.AgregarNominaIncapacidades(incapacidades)
        End If
        If subsidio > 0 Then
            Dim otroPago As New Nomina.Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago("002", "002", "Subsidio", subsidio)
            ' The subsidy caused equals the OtroPago amount, and with 100.4 both carry cents.
            otroPago.AgregarSubsidioAlEmpleo(New Nomina.Complemento.NominaOtrosPagos.NominaOtrosPagosOtroPago.NominaOtroPagoSubsidioAlEmpleo(subsidio))
            Dim otrosPagos As New Nomina.Complemento.NominaOtrosPagos
            otrosPagos.AgregarOtroPago(otroPago)
            complemento.AgregarNominaOtrosPagos(otrosPagos)
        End If
        complemento.AgregarNominaPercepciones(percepciones)
        complemento.AgregarNominaEmisor(New Nomina.Complemento.NominaEmisor(curpEmisor))
        Dim archivo As String = Carpeta & nombre
        Call New Nomina().CrearNomina(archivo, Carpeta & "csd.cer", Carpeta & "csd.key", Password, New Nomina.Comprobante("1", "N", Fecha, "06600"),
                                      New Nomina.Emisor("XAXX010101000", "EMPRESA PRUEBA", "612"), New Nomina.Receptor("XAXX010101000", "EMPLEADO PRUEBA"), complemento)
        Return archivo
    End Function

    <Fact>
    Public Sub CrearNomina()
        Dim archivo As String = Recibo("nomina.xml", "PEGJ800101HDFRNN09")
        ' The chain shows unit value, amount and discount as 1000.00, 1000.00 and 0.00, payroll
        ' version 1.2, dates without time, and the 15 days with three decimals.
        Assert.Contains("|XAXX010101000|EMPLEADO PRUEBA|P01|84111505|1|ACT|Pago de nómina|1000.00|1000.00|0.00|1.2|O|2026-12-15|2026-12-01|2026-12-15|15.000|1000.00|PEGJ800101HDFRNN09|", Cadena(archivo))
        Assert.True(SelloValido(archivo))
    End Sub

    <Fact>
    Public Sub NominaConIncapacidadYSubsidioConCentavos()
        ' La percepción 014 se compara con las incapacidades, no con todas las percepciones, y el
        ' subsidio con el importe del OtroPago, ambos a centavos.
        Assert.True(SelloValido(Recibo("incapacidad.xml", "PEGJ800101HDFRNN09", incapacidad:=300, subsidio:=100.4)))
    End Sub

    <Fact>
    Public Sub NominaDePersonaFisicaSinCurpSeRechaza()
        ' Recibo passes the CURP straight to NominaEmisor; an empty one is refused under the
        ' natural-person rule the message names.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() Recibo("sincurp.xml", ""))
        Assert.Equal("Error (Nomina - Verificación): El campo Curp del nodo Nomina.Emisor debe estar declarado en caso de persona física", ex.Message)
    End Sub
End Class
