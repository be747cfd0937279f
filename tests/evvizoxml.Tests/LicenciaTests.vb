Imports Xunit
Imports evvizo.xml

Public Class LicenciaTests
    Private Const MensajePrueba As String = "Los servicios de producción para CFDI no estan disponibles con las licencias de prueba (Licencia SDK BuildCFDI 3.1)"

    <Fact>
    Public Sub SerieIlegibleSeRechaza()
        ' An unreadable serial throws instead of falling back to the trial license.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() Call New LicenciasBuildCFDI().Licencia("no-es-una-licencia"))
        Assert.Equal("La licencia introducida no corresponde a la version de este SDK (Licencia SDK BuildCFDI 3.1)", ex.Message)
    End Sub

    <Fact>
    Public Sub SerieVaciaDejaLaLicenciaDePrueba()
        ' An empty serial is accepted and keeps the trial license, under which EstatusNip is
        ' refused with the trial message.
        Call New LicenciasBuildCFDI().Licencia("")
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New Servicios().EstatusNip("0123456789"))
        Assert.Equal(MensajePrueba, ex.Message)
    End Sub
End Class
