Imports System.IO
Imports lorleRix

''' <summary>
''' Ejemplo: escribe un complemento INE 1.1 y uno de recepción de pagos 1.0 e imprime sus rutas.
''' </summary>
Module Program
    Sub Main()
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "lorlerix-ejemplo")
        Directory.CreateDirectory(carpeta)

        Dim ine As New ComplINE11
        ine.INE_AgregaEntidad("CMX", "Local", "101")
        Console.WriteLine(ine.INE_CreaXML("Ordinario", "Ejecutivo Nacional", "", Path.Combine(carpeta, "ine.xml")))

        Dim pagos As New ComplPagos
        pagos.Pagos_AgregaDR("6F1A2B3C-4D5E-4F60-8A9B-0C1D2E3F4A5B", "A", "1", "MXN", "", "PPD", "1", "1000.00", "400.00", "600.00")
        Console.WriteLine(pagos.Pagos_CreaXML(Now.ToString(), "03", "MXN", "", "400.00", "", "", "", "", "", "", "", "", "", "", Path.Combine(carpeta, "pagos.xml")))
    End Sub
End Module
