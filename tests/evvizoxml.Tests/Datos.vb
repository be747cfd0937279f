Imports System.IO
Imports Xunit

' La licencia y la cultura del hilo son estado global del SDK: las pruebas corren una a una.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Datos de prueba copiados a una carpeta temporal en minúsculas, porque Utils y CFDI comprueban
''' las rutas en minúsculas; y la licencia puesta por la prueba misma, por reflexión.
''' </summary>
Module Datos
    Public Const Password As String = "12345678a"
    Public ReadOnly Carpeta As String = CopiarDatos()

    Private Function CopiarDatos() As String
        Dim destino As String = Path.Combine(Path.GetTempPath().ToLower(), "evvizo-" & Guid.NewGuid().ToString("n")) & "/"
        Directory.CreateDirectory(destino)
        For Each archivo As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            File.Copy(archivo, destino & Path.GetFileName(archivo).ToLower())
        Next
        Return destino
    End Function

    Public Sub ConLicencia(tipo As String, rfc As String, accion As Action)
        Dim modulo As Type = GetType(evvizo.xml.Utils).Assembly.GetType("evvizo.xml.globales")
        Dim tipoLicencia = modulo.GetField("tipolicencia"), rfcLicencia = modulo.GetField("rfclicencia")
        Dim tipoAnterior As Object = tipoLicencia.GetValue(Nothing), rfcAnterior As Object = rfcLicencia.GetValue(Nothing)
        tipoLicencia.SetValue(Nothing, tipo)
        rfcLicencia.SetValue(Nothing, rfc)
        Try
            accion()
        Finally
            tipoLicencia.SetValue(Nothing, tipoAnterior)
            rfcLicencia.SetValue(Nothing, rfcAnterior)
        End Try
    End Sub
End Module
