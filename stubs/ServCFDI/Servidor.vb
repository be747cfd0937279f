' Sustituto del servicio de timbrado que llama el proxy SOAP tcCFDI1.ServCFDI (SOAP 1.1, document/
' literal wrapped, espacio de nombres http://tempuri.org/). El servicio real no se puede tener aquí:
' este programa escucha con HttpListener en localhost, en la dirección del ajuste
' evvizo_xml_tcCFDI1_ServCFDI, y atiende solo las operaciones que llama la biblioteca, con su propio
' estado en memoria (Servicio.vb). Uso: mono ServCFDI.exe [prefijo, p. ej. http://localhost:18733/]
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Module Servidor
    Public Const PrefijoPredeterminado As String = "http://localhost:18733/"
    Private Const EspacioSoap As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private oyente As HttpListener
    Private servicio As Servicio

    Sub Main(args As String())
        Iniciar(If(args.Length > 0, args(0), PrefijoPredeterminado))
        Console.WriteLine("Servicio de timbrado de prueba escuchando en " & oyente.Prefixes.First())
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Carga las cuentas y certificados de la carpeta ServCFDI junto al programa y empieza a escuchar.</summary>
    Public Sub Iniciar(prefijo As String)
        servicio = New Servicio(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServCFDI"))
        oyente = New HttpListener
        oyente.Prefixes.Add(prefijo)
        oyente.Start()
        Dim hilo As New Thread(AddressOf Escuchar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        oyente.Close()
    End Sub

    Private Sub Escuchar()
        While oyente.IsListening
            Dim contexto As HttpListenerContext
            Try
                contexto = oyente.GetContext()
            Catch ex As Exception
                Return
            End Try
            Atender(contexto)
        End While
    End Sub

    Private Sub Atender(contexto As HttpListenerContext)
        Dim cuerpo As String
        Try
            Dim peticion As New XmlDocument
            peticion.Load(contexto.Request.InputStream)
            Dim operacion As XmlElement = peticion.GetElementsByTagName("Body", EspacioSoap)(0).ChildNodes.OfType(Of XmlElement)().First()
            Dim parametros As New Dictionary(Of String, String)
            For Each parametro As XmlElement In operacion.ChildNodes.OfType(Of XmlElement)()
                parametros(parametro.LocalName) = parametro.InnerText
            Next
            Dim resultado As Object
            SyncLock servicio
                resultado = servicio.Ejecutar(operacion.LocalName, parametros)
            End SyncLock
            cuerpo = String.Format("<{0}Response xmlns=""http://tempuri.org/""><{0}Result>{1}</{0}Result></{0}Response>", operacion.LocalName, Valor(resultado))
            contexto.Response.StatusCode = 200
        Catch ex As Exception
            cuerpo = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            contexto.Response.StatusCode = 500
        End Try

        Dim bytes As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & EspacioSoap & """><soap:Body>" & cuerpo & "</soap:Body></soap:Envelope>")
        contexto.Response.ContentType = "text/xml; charset=utf-8"
        contexto.Response.ContentLength64 = bytes.Length
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
        contexto.Response.Close()
    End Sub

    Private Function Valor(resultado As Object) As String
        If TypeOf resultado Is Byte() Then Return Convert.ToBase64String(CType(resultado, Byte()))
        If TypeOf resultado Is Boolean Then Return If(CBool(resultado), "true", "false")
        Return SecurityElement.Escape(Convert.ToString(resultado, Globalization.CultureInfo.InvariantCulture))
    End Function
End Module
