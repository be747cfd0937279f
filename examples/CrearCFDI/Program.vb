Imports System.IO
Imports evvizo.xml

''' <summary>
''' Ejemplo: con la licencia de prueba crea un CFDI de ingreso con el par CSD de prueba y lo
''' imprime.
''' </summary>
Module Program
    Sub Main()
        ' El SDK comprueba las rutas del certificado y de la llave en minúsculas, por eso el par de
        ' prueba se copia a una carpeta temporal con nombre en minúsculas.
        Dim carpeta As String = Path.Combine(Path.GetTempPath().ToLower(), "evvizo-ejemplo") & "/"
        Directory.CreateDirectory(carpeta)
        For Each nombre As String In {"csd.cer", "csd.key"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", nombre), carpeta & nombre, True)
        Next

        Dim utilerias As New Utils
        utilerias.DirectorioXSD = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xsd") & "/"

        Dim impuestos As New CFDI.Conceptos.Impuestos
        impuestos.AgregarTraslado(CFDI.Conceptos.Impuestos.opImpuestosTraslado.IVA, 100, CFDI.Conceptos.Impuestos.opImpuestosTipoFactor.Tasa, 0.16, 16)
        Dim conceptos As New CFDI.Conceptos
        conceptos.AgregarConcepto("84111506", 1, "E48", "Servicio de facturación", 100, 100, Nodo_Impuestos:=impuestos)

        Dim comprobante As New CFDI.Comprobante(Now, 100, 116, "MXN", "01", CFDI.Comprobante.opTipoDeComprobante.Ingreso, "06600", MetodoPago:=CFDI.Comprobante.opMetodoDePago.PUE)
        Dim emisor As New CFDI.Emisor("XAXX010101000", "601", "EMPRESA PRUEBA")
        Dim receptor As New CFDI.Receptor("XAXX010101000", "G03", "PUBLICO EN GENERAL")

        Dim archivo As String = carpeta & "cfdi.xml"
        Call New CFDI().CrearXML(archivo, carpeta & "csd.cer", carpeta & "csd.key", "12345678a", comprobante, emisor, receptor, conceptos)

        Console.WriteLine(archivo)
        Console.WriteLine(File.ReadAllText(archivo))
    End Sub
End Module
