Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace tcCFDI1
    
    ''' <summary>
    ''' This is the SOAP proxy for the stamping service. Every operation has three parts: a blocking
    ''' method, a pair of Async overloads, and a completed event. DebuggerStepThrough makes the
    ''' debugger step over these members. DesignerCategory("code") makes the file open in the code
    ''' editor.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServCFDISoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServCFDI
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one lazily created callback field per operation. Each one is set on the first
        ''' Async call of its operation.
        ''' </summary>
        Private AltaCertificadosOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Once set, this holds a delegate bound to OnAsignarTimbresOperationCompleted on this
        ''' instance, and InvokeAsync calls it back with the InvokeCompletedEventArgs of each
        ''' finished AsignarTimbres call.
        ''' </summary>
        Private AsignarTimbresOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' ConsultaTimbresAsignaciones and CantidadTimbresRFC take the same two strings, yet each
        ''' has its own field. A completion is therefore raised only through the event of the
        ''' operation that started it.
        ''' </summary>
        Private ConsultaTimbresAsignacionesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ValidarLicenciaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CambiarPasswordOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelacionesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is kept apart from the Cancelaciones field. The two cancellation operations send
        ''' different inputs and report through different events, so their callbacks must not be
        ''' shared.
        ''' </summary>
        Private CancelacionesViejoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CantidadFoliosPremiumOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CantidadFoliosStandardOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CantidadTimbresRFCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FirmaAutorizacionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GenerarLicenciaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarLicenciaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' RecuperarPasswordPanelCFDI and RecuperarUsuarioPanelCFDI have identical argument lists.
        ''' This field and the one for RecuperarUsuarioPanelCFDI keep each completion on its own
        ''' event.
        ''' </summary>
        Private RecuperarPasswordPanelCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarRecepcionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarUsuarioPanelCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private StatusNipOperationCompleted As System.Threading.SendOrPostCallback
        
        Private TimbreProduccionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' TimbreProduccion and TimbrePrueba both return bytes. Separate callback fields keep a
        ''' test result from ever being raised as a production result.
        ''' </summary>
        Private TimbrePruebaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only while default credentials were switched on by the constructor for a
        ''' localhost address and nobody has set them since. While False, the Url setter may turn
        ''' them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The endpoint is not a constructor argument. It is fixed here and can be replaced
        ''' afterwards through the shadowing Url property.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs before any address is set. When the next statement goes
            ' through the shadowing Url setter, the old address it checks is still unset, so the
            ' credential reset there cannot fire while the object is being built.
            MyBase.New
            ' The endpoint is read from application settings. Changing that setting redirects
            ' every call of this client without touching code.
            Me.Url = My.MySettings.Default.evvizo_xml_tcCFDI1_ServCFDI
            ' For a localhost address on port 1024 or above, the current Windows identity is sent
            ' automatically. The flag stays False so that moving to another host later turns that
            ' off. Any other address leaves credentials as the base class has them and marks the
            ' choice as final, so later Url changes never alter them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing UseDefaultCredentials property, and that setter
                ' also sets useDefaultCredentialsSetExplicitly to True as a side effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above. If the two were swapped, the flag would
                ' stay True, and a later move to a remote address would keep sending the current
                ' Windows identity.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A localhost address on port 80 also ends up here, because the port test asks for
                ' 1024 or more. Such an address never gets default credentials from this
                ' constructor.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This uses Shadows, not Overrides. Code that holds this object as SoapHttpClientProtocol
        ''' or WebClientProtocol reaches the base Url and bypasses the credential reset in this
        ''' setter.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Because the value is read from the base, it is the same whether it was stored
                ' through this property or through a base-class reference.
                Return MyBase.Url
            End Get
            Set
                ' This check runs before MyBase.Url is assigned, so it sees the old address.
                ' Default credentials are cleared only when three things hold: the address moves
                ' from a localhost one on port 1024 or above to any other address, and the caller
                ' never set UseDefaultCredentials. This stops the current Windows identity, which
                ' the constructor switched on automatically, from going to a different host. A
                ' value the caller chose is never changed here.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly. Going through the shadowing
                    ' UseDefaultCredentials would mark the value as explicitly set, and later
                    ' address changes would then skip this reset.
                    MyBase.UseDefaultCredentials = false
                End If
                ' AndAlso stops at its first False operand, so the new value is parsed only when
                ' the old address is local and the flag is False. In that case a malformed value
                ' throws before this line and the old address stays. In every other case the value
                ' is stored here without parsing. Example: old address localhost on port 8080,
                ' flag False, new address a remote host: credentials are switched off, then the
                ' new host is stored.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' This also uses Shadows. Setting the value through a base-class reference changes the
        ''' credentials but leaves the explicit flag unset, so a later Url change can still clear
        ''' them.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' This reports the base value, which the Url setter may have switched off without
                ' touching useDefaultCredentialsSetExplicitly.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Assigning the value already in effect still counts as explicit. Setting True
                ' right after the constructor switched it on for localhost means a later move to a
                ' remote host keeps sending the Windows identity.
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter leaves the credentials alone, whatever address is
                ' assigned later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' There is one completed event per operation. Each event is raised only for calls started
        ''' through the matching Async method.
        ''' </summary>
        Public Event AltaCertificadosCompleted As AltaCertificadosCompletedEventHandler
        
        ''' <summary>
        ''' Handlers receive this ServCFDI instance as sender, because the completion method raises
        ''' the event with Me. One handler shared by several proxies can therefore tell which proxy
        ''' finished.
        ''' </summary>
        Public Event AsignarTimbresCompleted As AsignarTimbresCompletedEventHandler
        
        Public Event ConsultaTimbresAsignacionesCompleted As ConsultaTimbresAsignacionesCompletedEventHandler
        
        Public Event ValidarLicenciaCompleted As ValidarLicenciaCompletedEventHandler
        
        Public Event CambiarPasswordCompleted As CambiarPasswordCompletedEventHandler
        
        ''' <summary>
        ''' For this event, e.Result is the raw reply bytes. Reading it while e.Error is set throws
        ''' instead of returning them.
        ''' </summary>
        Public Event CancelacionesCompleted As CancelacionesCompletedEventHandler
        
        Public Event CancelacionesViejoCompleted As CancelacionesViejoCompletedEventHandler
        
        Public Event CantidadFoliosPremiumCompleted As CantidadFoliosPremiumCompletedEventHandler
        
        Public Event CantidadFoliosStandardCompleted As CantidadFoliosStandardCompletedEventHandler
        
        Public Event CantidadTimbresRFCCompleted As CantidadTimbresRFCCompletedEventHandler
        
        ''' <summary>
        ''' The event arguments carry only the server's Boolean, plus error, cancellation and
        ''' UserState. The certificate and key that were sent are not handed back.
        ''' </summary>
        Public Event FirmaAutorizacionCompleted As FirmaAutorizacionCompletedEventHandler
        
        Public Event GenerarLicenciaCompleted As GenerarLicenciaCompletedEventHandler
        
        Public Event RecuperarLicenciaCompleted As RecuperarLicenciaCompletedEventHandler
        
        Public Event RecuperarPasswordPanelCFDICompleted As RecuperarPasswordPanelCFDICompletedEventHandler
        
        Public Event RecuperarRecepcionCompleted As RecuperarRecepcionCompletedEventHandler
        
        Public Event RecuperarUsuarioPanelCFDICompleted As RecuperarUsuarioPanelCFDICompletedEventHandler
        
        Public Event RecuperarXMLCompleted As RecuperarXMLCompletedEventHandler
        
        Public Event StatusNipCompleted As StatusNipCompletedEventHandler
        
        Public Event TimbreProduccionCompleted As TimbreProduccionCompletedEventHandler
        
        Public Event TimbrePruebaCompleted As TimbrePruebaCompletedEventHandler
        
        ''' <summary>
        ''' The action string must match the one the service expects. With wrapped literal style,
        ''' each parameter name becomes an XML element name inside the request, so renaming RFC,
        ''' Cer, Key or Password changes the message the server receives. Byte arrays marked
        ''' base64Binary go out as base64 text, which is four characters per three bytes: a
        ''' 1,200-byte certificate becomes 1,600 characters. The private key and its password are
        ''' both sent in the SOAP body. How they are protected in transit depends on the scheme of
        ''' Url.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AltaCertificados", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AltaCertificados(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As Boolean
            ' Invoke looks up the SOAP metadata by the method name given here, so that string must
            ' match this method's name. The array is matched by position to the declared
            ' parameters, so its order must follow the signature. The call blocks until the
            ' response arrives or Timeout expires. A server fault is thrown as SoapException, and
            ' a transport failure as WebException.
            Dim results() As Object = Me.Invoke("AltaCertificados", New Object() {RFC, Cer, Key, Password})
            ' results(0) is the single wrapped return value. The cast must match the declared
            ' return type.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Every call through this overload carries the same Nothing userState. Calls made through
        ''' it therefore cannot be told apart by UserState, nor singled out with CancelAsync.
        ''' </summary>
        Public Overloads Sub AltaCertificadosAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            ' This passes Nothing as userState, so the completed event reports Nothing in
            ' UserState.
            Me.AltaCertificadosAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Passing a distinct object per call lets a handler match each AltaCertificadosCompleted
        ''' event to its request, and lets CancelAsync target that request alone.
        ''' </summary>
        Public Overloads Sub AltaCertificadosAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            ' The callback delegate is created on the first async call and reused by every later
            ' call of this operation. If two threads both assign it, the result is the same,
            ' because each delegate targets the same method.
            If (Me.AltaCertificadosOperationCompleted Is Nothing) Then
                ' AddressOf binds the delegate to Me, so completions raise the event of this proxy
                ' instance and never that of another ServCFDI.
                Me.AltaCertificadosOperationCompleted = AddressOf Me.OnAltaCertificadosOperationCompleted
            End If
            ' This returns at once. The base class captures the synchronization context that is
            ' current now and posts the completion callback through it. In a Windows Forms or WPF
            ' app, handlers therefore run on the thread that started the call.
            Me.InvokeAsync("AltaCertificados", New Object() {RFC, Cer, Key, Password}, Me.AltaCertificadosOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Every AltaCertificados async completion arrives here, including failed and cancelled
        ''' ones. Each is turned into the typed event argument that carries the Boolean.
        ''' </summary>
        Private Sub OnAltaCertificadosOperationCompleted(ByVal arg As Object)
            ' This reads the hidden backing field that VB creates for the event. If no handler is
            ' attached, the result is dropped without notice, including any error or cancellation.
            If (Not (Me.AltaCertificadosCompletedEvent) Is Nothing) Then
                ' The base class always passes InvokeCompletedEventArgs here, so this cast does
                ' not fail for calls started through InvokeAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A fault or cancellation arrives in Error and Cancelled instead of being thrown.
                ' UserState is the same object that was passed to the Async call.
                RaiseEvent AltaCertificadosCompleted(Me, New AltaCertificadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CantidadTimbres is a 64-bit count and is sent exactly as given; this client does no sign
        ''' or range check. The server's Boolean is returned unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AsignarTimbres", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AsignarTimbres(ByVal CuentaNIP As String, ByVal CantidadTimbres As Long, ByVal RFC As String) As Boolean
            ' The Long is boxed into the Object array. The three values are matched by position to
            ' CuentaNIP, CantidadTimbres and RFC, so reordering the array would mismatch them with
            ' the declared parameters.
            Dim results() As Object = Me.Invoke("AsignarTimbres", New Object() {CuentaNIP, CantidadTimbres, RFC})
            ' If results(0) were Nothing, VB's conversion to Boolean would give False, which
            ' cannot be told apart from the server answering False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' This short form supplies no userState. Concurrent AsignarTimbres calls started through
        ''' it cannot be told apart in their completed events.
        ''' </summary>
        Public Overloads Sub AsignarTimbresAsync(ByVal CuentaNIP As String, ByVal CantidadTimbres As Long, ByVal RFC As String)
            Me.AsignarTimbresAsync(CuentaNIP, CantidadTimbres, RFC, Nothing)
        End Sub
        
        Public Overloads Sub AsignarTimbresAsync(ByVal CuentaNIP As String, ByVal CantidadTimbres As Long, ByVal RFC As String, ByVal userState As Object)
            If (Me.AsignarTimbresOperationCompleted Is Nothing) Then
                Me.AsignarTimbresOperationCompleted = AddressOf Me.OnAsignarTimbresOperationCompleted
            End If
            ' The argument array mirrors the one in AsignarTimbres, so both the blocking path and
            ' the async path send the same request body for the same inputs.
            Me.InvokeAsync("AsignarTimbres", New Object() {CuentaNIP, CantidadTimbres, RFC}, Me.AsignarTimbresOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This turns the untyped completion state into AsignarTimbresCompletedEventArgs. Its
        ''' Result then yields the server's Boolean, or throws if the call failed.
        ''' </summary>
        Private Sub OnAsignarTimbresOperationCompleted(ByVal arg As Object)
            If (Not (Me.AsignarTimbresCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' invokeArgs.Results goes into the event arguments unchanged. Its first element
                ' becomes e.Result only after the error and cancellation checks pass.
                RaiseEvent AsignarTimbresCompleted(Me, New AsignarTimbresCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This returns the server's count as a 64-bit value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ConsultaTimbresAsignaciones", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultaTimbresAsignaciones(ByVal CuentaNIP As String, ByVal RFC As String) As Long
            ' Only two strings go out, CuentaNIP then RFC, each as a child element named after its
            ' parameter.
            Dim results() As Object = Me.Invoke("ConsultaTimbresAsignaciones", New Object() {CuentaNIP, RFC})
            ' The reply is read as a 64-bit value, so counts above 2,147,483,647 fit. If the slot
            ' held Nothing, VB's conversion would give 0.
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub ConsultaTimbresAsignacionesAsync(ByVal CuentaNIP As String, ByVal RFC As String)
            Me.ConsultaTimbresAsignacionesAsync(CuentaNIP, RFC, Nothing)
        End Sub
        
        Public Overloads Sub ConsultaTimbresAsignacionesAsync(ByVal CuentaNIP As String, ByVal RFC As String, ByVal userState As Object)
            ' The Is Nothing test means the delegate is created once per proxy instance. A new
            ' ServCFDI starts again with Nothing in this field.
            If (Me.ConsultaTimbresAsignacionesOperationCompleted Is Nothing) Then
                Me.ConsultaTimbresAsignacionesOperationCompleted = AddressOf Me.OnConsultaTimbresAsignacionesOperationCompleted
            End If
            ' This returns before the reply arrives. The Long result reaches handlers only through
            ' e.Result of ConsultaTimbresAsignacionesCompleted.
            Me.InvokeAsync("ConsultaTimbresAsignaciones", New Object() {CuentaNIP, RFC}, Me.ConsultaTimbresAsignacionesOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultaTimbresAsignacionesOperationCompleted(ByVal arg As Object)
            ' When there is no subscriber, the cast and the event-argument construction below are
            ' skipped as well.
            If (Not (Me.ConsultaTimbresAsignacionesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event argument keeps the Long boxed in its Object slot until a handler reads
                ' e.Result.
                RaiseEvent ConsultaTimbresAsignacionesCompleted(Me, New ConsultaTimbresAsignacionesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The integer comes straight from the server; this client does not interpret it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ValidarLicencia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidarLicencia(ByVal NoSerie As String) As Integer
            ' NoSerie is the only argument, and it is sent as a single child element of the
            ' request.
            Dim results() As Object = Me.Invoke("ValidarLicencia", New Object() {NoSerie})
            ' The Integer is returned as the server sent it. If the slot held Nothing, VB's
            ' conversion would give 0.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub ValidarLicenciaAsync(ByVal NoSerie As String)
            Me.ValidarLicenciaAsync(NoSerie, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is passed on untouched and comes back as e.UserState in
        ''' ValidarLicenciaCompleted.
        ''' </summary>
        Public Overloads Sub ValidarLicenciaAsync(ByVal NoSerie As String, ByVal userState As Object)
            If (Me.ValidarLicenciaOperationCompleted Is Nothing) Then
                ' The delegate targets OnValidarLicenciaOperationCompleted of this instance and is
                ' reused for every later ValidarLicencia async call on it.
                Me.ValidarLicenciaOperationCompleted = AddressOf Me.OnValidarLicenciaOperationCompleted
            End If
            ' Control returns at once. A failure during the request, such as a timeout, shows up
            ' later in e.Error rather than as an exception from this line.
            Me.InvokeAsync("ValidarLicencia", New Object() {NoSerie}, Me.ValidarLicenciaOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidarLicenciaOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidarLicenciaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The four parts of invokeArgs become ValidarLicenciaCompletedEventArgs, and
                ' handlers read the Integer through its Result.
                RaiseEvent ValidarLicenciaCompleted(Me, New ValidarLicenciaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both the current and the new password are sent in the request body. The Boolean reply is
        ''' the server's own answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CambiarPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CambiarPassword(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String) As Boolean
            ' Three strings are sent in this order: account, current password, new password.
            ' Swapping the last two in this array would send each value under the other's element
            ' name.
            Dim results() As Object = Me.Invoke("CambiarPassword", New Object() {CuentaNIP, PasswordActual, PasswordNuevo})
            ' If the slot held Nothing, the conversion would give False, which looks the same to
            ' the caller as a rejected change.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Calls made through this overload share a Nothing userState, so a handler cannot tell
        ''' which of several pending password changes finished.
        ''' </summary>
        Public Overloads Sub CambiarPasswordAsync(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String)
            Me.CambiarPasswordAsync(CuentaNIP, PasswordActual, PasswordNuevo, Nothing)
        End Sub
        
        Public Overloads Sub CambiarPasswordAsync(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String, ByVal userState As Object)
            If (Me.CambiarPasswordOperationCompleted Is Nothing) Then
                Me.CambiarPasswordOperationCompleted = AddressOf Me.OnCambiarPasswordOperationCompleted
            End If
            ' Both passwords go into the same argument layout that the blocking call uses, so the
            ' two messages match field for field.
            Me.InvokeAsync("CambiarPassword", New Object() {CuentaNIP, PasswordActual, PasswordNuevo}, Me.CambiarPasswordOperationCompleted, userState)
        End Sub
        
        Private Sub OnCambiarPasswordOperationCompleted(ByVal arg As Object)
            If (Not (Me.CambiarPasswordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' e.Result yields the Boolean only after RaiseExceptionIfNecessary passes. A
                ' failed change therefore appears as an exception when the handler reads Result.
                RaiseEvent CambiarPasswordCompleted(Me, New CambiarPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The invoice XML goes out as base64 bytes, together with the account and its password.
        ''' The reply is returned as raw bytes, without parsing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Cancelaciones", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Cancelaciones(ByVal CuentaNIP As String, ByVal Password As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' XML travels as base64 text, and every started group of three bytes yields four
            ' characters. A 3,000-byte document becomes 4,000 characters, and a 10-byte one
            ' becomes 16.
            Dim results() As Object = Me.Invoke("Cancelaciones", New Object() {CuentaNIP, Password, XML})
            ' The returned array is passed on without inspection. If the slot held Nothing, the
            ' result stays Nothing rather than becoming an empty array.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub CancelacionesAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte)
            Me.CancelacionesAsync(CuentaNIP, Password, XML, Nothing)
        End Sub
        
        Public Overloads Sub CancelacionesAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal userState As Object)
            If (Me.CancelacionesOperationCompleted Is Nothing) Then
                Me.CancelacionesOperationCompleted = AddressOf Me.OnCancelacionesOperationCompleted
            End If
            ' This starts the request and returns. The raw reply bytes reach handlers only through
            ' CancelacionesCompleted.
            Me.InvokeAsync("Cancelaciones", New Object() {CuentaNIP, Password, XML}, Me.CancelacionesOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelacionesOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelacionesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The reply bytes stay in invokeArgs.Results until a handler reads e.Result, and
                ' no decoding happens on the way.
                RaiseEvent CancelacionesCompleted(Me, New CancelacionesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' UUID is serialized as a list element with one string child per entry, in array order.
        ''' The pfx bytes and their password travel in the same body.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CancelacionesViejo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelacionesViejo(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal pfx() As Byte, ByVal Password As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Six values are matched by position to nip, key, rfc, UUID, pfx and Password, and
            ' those lower-case names appear as element names on the wire. Here key is a String,
            ' unlike the byte-array Key of other operations. A 2,500-byte pfx becomes 3,336 base64
            ' characters.
            Dim results() As Object = Me.Invoke("CancelacionesViejo", New Object() {nip, key, rfc, UUID, pfx, Password})
            ' As with Cancelaciones, the reply is raw bytes. A Nothing slot stays Nothing.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub CancelacionesViejoAsync(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, ByVal pfx() As Byte, ByVal Password As String)
            Me.CancelacionesViejoAsync(nip, key, rfc, UUID, pfx, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' The UUID array goes into the argument array as one element, so it is serialized as one
        ''' list rather than spread over several parameters.
        ''' </summary>
        Public Overloads Sub CancelacionesViejoAsync(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, ByVal pfx() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.CancelacionesViejoOperationCompleted Is Nothing) Then
                Me.CancelacionesViejoOperationCompleted = AddressOf Me.OnCancelacionesViejoOperationCompleted
            End If
            ' This array must keep the same layout as the one in CancelacionesViejo, because both
            ' paths rely on the SOAP metadata found under this method name.
            Me.InvokeAsync("CancelacionesViejo", New Object() {nip, key, rfc, UUID, pfx, Password}, Me.CancelacionesViejoOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelacionesViejoOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelacionesViejoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the raw bytes through e.Result, after the same error and
                ' cancellation checks as every other operation.
                RaiseEvent CancelacionesViejoCompleted(Me, New CancelacionesViejoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Mes and Año are sent unchecked, so a month of 13 reaches the server as 13. Año contains
        ''' a non-ASCII letter that becomes the element name on the wire, so it must keep exactly
        ''' this spelling.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CantidadFoliosPremium", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CantidadFoliosPremium(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer) As Integer
            ' Mes and Año are boxed Integers placed after CuentaNIP. Their positions in this array
            ' decide which value goes under which element.
            Dim results() As Object = Me.Invoke("CantidadFoliosPremium", New Object() {CuentaNIP, Mes, Año})
            ' The server's Integer count is returned directly. If the slot held Nothing, VB's
            ' conversion would give 0.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub CantidadFoliosPremiumAsync(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer)
            Me.CantidadFoliosPremiumAsync(CuentaNIP, Mes, Año, Nothing)
        End Sub
        
        Public Overloads Sub CantidadFoliosPremiumAsync(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer, ByVal userState As Object)
            If (Me.CantidadFoliosPremiumOperationCompleted Is Nothing) Then
                Me.CantidadFoliosPremiumOperationCompleted = AddressOf Me.OnCantidadFoliosPremiumOperationCompleted
            End If
            ' The boxed Mes and Año take the same positions as in the blocking call, so the
            ' request body is identical for the same inputs.
            Me.InvokeAsync("CantidadFoliosPremium", New Object() {CuentaNIP, Mes, Año}, Me.CantidadFoliosPremiumOperationCompleted, userState)
        End Sub
        
        Private Sub OnCantidadFoliosPremiumOperationCompleted(ByVal arg As Object)
            If (Not (Me.CantidadFoliosPremiumCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Integer reaches handlers as e.Result. A month the server rejected shows up
                ' as e.Error, if the server answers with a fault.
                RaiseEvent CantidadFoliosPremiumCompleted(Me, New CantidadFoliosPremiumCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Resultado is an input sent to the server here, not an output parameter. The Integer
        ''' reply is a separate value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CantidadFoliosStandard", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CantidadFoliosStandard(ByVal CuentaNIP As String, ByVal Resultado As Integer) As Integer
            ' Resultado is boxed as the second element and sent like any other input. The server's
            ' count comes back separately in results(0).
            Dim results() As Object = Me.Invoke("CantidadFoliosStandard", New Object() {CuentaNIP, Resultado})
            ' Resultado is passed ByVal, so this call never changes the caller's variable. Only
            ' the first slot of results is read.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub CantidadFoliosStandardAsync(ByVal CuentaNIP As String, ByVal Resultado As Integer)
            Me.CantidadFoliosStandardAsync(CuentaNIP, Resultado, Nothing)
        End Sub
        
        Public Overloads Sub CantidadFoliosStandardAsync(ByVal CuentaNIP As String, ByVal Resultado As Integer, ByVal userState As Object)
            If (Me.CantidadFoliosStandardOperationCompleted Is Nothing) Then
                Me.CantidadFoliosStandardOperationCompleted = AddressOf Me.OnCantidadFoliosStandardOperationCompleted
            End If
            ' This returns immediately. The Integer reply arrives later through
            ' CantidadFoliosStandardCompleted.
            Me.InvokeAsync("CantidadFoliosStandard", New Object() {CuentaNIP, Resultado}, Me.CantidadFoliosStandardOperationCompleted, userState)
        End Sub
        
        Private Sub OnCantidadFoliosStandardOperationCompleted(ByVal arg As Object)
            If (Not (Me.CantidadFoliosStandardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Resultado value that was sent is not part of the event arguments. Only the
                ' reply, error, cancellation and UserState are.
                RaiseEvent CantidadFoliosStandardCompleted(Me, New CantidadFoliosStandardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This returns an Integer count, unlike ConsultaTimbresAsignaciones, which returns a Long.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CantidadTimbresRFC", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CantidadTimbresRFC(ByVal CuentaNIP As String, ByVal RFC As String) As Integer
            ' The inputs and their order are the same as in ConsultaTimbresAsignaciones. Only the
            ' method name and action differ, and they alone pick the server operation.
            Dim results() As Object = Me.Invoke("CantidadTimbresRFC", New Object() {CuentaNIP, RFC})
            ' This converts to a 32-bit Integer. If the slot held Nothing, VB's conversion would
            ' give 0.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub CantidadTimbresRFCAsync(ByVal CuentaNIP As String, ByVal RFC As String)
            Me.CantidadTimbresRFCAsync(CuentaNIP, RFC, Nothing)
        End Sub
        
        Public Overloads Sub CantidadTimbresRFCAsync(ByVal CuentaNIP As String, ByVal RFC As String, ByVal userState As Object)
            If (Me.CantidadTimbresRFCOperationCompleted Is Nothing) Then
                Me.CantidadTimbresRFCOperationCompleted = AddressOf Me.OnCantidadTimbresRFCOperationCompleted
            End If
            ' The argument layout matches CantidadTimbresRFC, so the async request equals the
            ' blocking one for the same CuentaNIP and RFC.
            Me.InvokeAsync("CantidadTimbresRFC", New Object() {CuentaNIP, RFC}, Me.CantidadTimbresRFCOperationCompleted, userState)
        End Sub
        
        Private Sub OnCantidadTimbresRFCOperationCompleted(ByVal arg As Object)
            If (Not (Me.CantidadTimbresRFCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers read an Integer from e.Result here, not the Long that
                ' ConsultaTimbresAsignacionesCompleted delivers.
                RaiseEvent CantidadTimbresRFCCompleted(Me, New CantidadTimbresRFCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends the certificate, the private key, its password, an email address and
        ''' Distribuidor in one request, and returns the server's Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FirmaAutorizacion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FirmaAutorizacion(ByVal RFC As String, ByVal Email As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String) As Boolean
            ' Six values go out in this order: RFC, Email, Cer, Key, Password, Distribuidor. Cer
            ' and Key are base64 encoded, so a 900-byte key grows to 1,200 characters in the body.
            Dim results() As Object = Me.Invoke("FirmaAutorizacion", New Object() {RFC, Email, Cer, Key, Password, Distribuidor})
            ' If the slot held Nothing, the conversion would give False, the same as a refusal
            ' from the server.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub FirmaAutorizacionAsync(ByVal RFC As String, ByVal Email As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String)
            Me.FirmaAutorizacionAsync(RFC, Email, Cer, Key, Password, Distribuidor, Nothing)
        End Sub
        
        Public Overloads Sub FirmaAutorizacionAsync(ByVal RFC As String, ByVal Email As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String, ByVal userState As Object)
            If (Me.FirmaAutorizacionOperationCompleted Is Nothing) Then
                Me.FirmaAutorizacionOperationCompleted = AddressOf Me.OnFirmaAutorizacionOperationCompleted
            End If
            ' The certificate and key arrays are placed into the argument array as they are. The
            ' async request carries the same six values as the blocking one.
            Me.InvokeAsync("FirmaAutorizacion", New Object() {RFC, Email, Cer, Key, Password, Distribuidor}, Me.FirmaAutorizacionOperationCompleted, userState)
        End Sub
        
        Private Sub OnFirmaAutorizacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.FirmaAutorizacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A SOAP fault raised by the server for this request reaches the handler in
                ' e.Error, not as a False result.
                RaiseEvent FirmaAutorizacionCompleted(Me, New FirmaAutorizacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' TipoLicencia and SDK are passed through as integers. The licence comes back as a string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GenerarLicencia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenerarLicencia(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer, ByVal SDK As Integer) As String
            ' TipoLicencia and SDK are boxed Integers sent after Usuario and RFC. Swapping them in
            ' this array would send each value under the other's element name.
            Dim results() As Object = Me.Invoke("GenerarLicencia", New Object() {Usuario, RFC, TipoLicencia, SDK})
            ' CType to String leaves Nothing as Nothing, so a missing licence reaches the caller
            ' as Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GenerarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer, ByVal SDK As Integer)
            Me.GenerarLicenciaAsync(Usuario, RFC, TipoLicencia, SDK, Nothing)
        End Sub
        
        Public Overloads Sub GenerarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer, ByVal SDK As Integer, ByVal userState As Object)
            If (Me.GenerarLicenciaOperationCompleted Is Nothing) Then
                Me.GenerarLicenciaOperationCompleted = AddressOf Me.OnGenerarLicenciaOperationCompleted
            End If
            ' The four values keep the order of the GenerarLicencia signature. The licence string
            ' comes back only through GenerarLicenciaCompleted.
            Me.InvokeAsync("GenerarLicencia", New Object() {Usuario, RFC, TipoLicencia, SDK}, Me.GenerarLicenciaOperationCompleted, userState)
        End Sub
        
        Private Sub OnGenerarLicenciaOperationCompleted(ByVal arg As Object)
            If (Not (Me.GenerarLicenciaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers get the licence string from e.Result once the error and cancellation
                ' checks pass.
                RaiseEvent GenerarLicenciaCompleted(Me, New GenerarLicenciaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same values as GenerarLicencia except SDK, and returns the licence string
        ''' from the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarLicencia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarLicencia(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer) As String
            ' Three values are sent: Usuario, RFC and TipoLicencia. No SDK element appears in this
            ' request.
            Dim results() As Object = Me.Invoke("RecuperarLicencia", New Object() {Usuario, RFC, TipoLicencia})
            ' The server's string is returned as is, with no trimming or validation.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RecuperarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer)
            Me.RecuperarLicenciaAsync(Usuario, RFC, TipoLicencia, Nothing)
        End Sub
        
        Public Overloads Sub RecuperarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal TipoLicencia As Integer, ByVal userState As Object)
            If (Me.RecuperarLicenciaOperationCompleted Is Nothing) Then
                Me.RecuperarLicenciaOperationCompleted = AddressOf Me.OnRecuperarLicenciaOperationCompleted
            End If
            ' The argument array has three entries, one fewer than GenerarLicenciaAsync, which
            ' matches this method's signature.
            Me.InvokeAsync("RecuperarLicencia", New Object() {Usuario, RFC, TipoLicencia}, Me.RecuperarLicenciaOperationCompleted, userState)
        End Sub
        
        Private Sub OnRecuperarLicenciaOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarLicenciaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The recovered licence reaches handlers through e.Result of
                ' RecuperarLicenciaCompleted.
                RaiseEvent RecuperarLicenciaCompleted(Me, New RecuperarLicenciaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This authenticates with the certificate, the key and the key's password instead of an
        ''' account. The reply is a plain string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarPasswordPanelCFDI", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarPasswordPanelCFDI(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As String
            ' Cer and Key become base64 text in the body. Two 1,500-byte files add 4,000
            ' characters, 2,000 each.
            Dim results() As Object = Me.Invoke("RecuperarPasswordPanelCFDI", New Object() {RFC, Cer, Key, Password})
            ' The reply string is passed through unchanged. If the slot held Nothing, the result
            ' is Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RecuperarPasswordPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            Me.RecuperarPasswordPanelCFDIAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        Public Overloads Sub RecuperarPasswordPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.RecuperarPasswordPanelCFDIOperationCompleted Is Nothing) Then
                Me.RecuperarPasswordPanelCFDIOperationCompleted = AddressOf Me.OnRecuperarPasswordPanelCFDIOperationCompleted
            End If
            ' The certificate, key and password go into the same positions as in the blocking
            ' call, so both paths send one message layout.
            Me.InvokeAsync("RecuperarPasswordPanelCFDI", New Object() {RFC, Cer, Key, Password}, Me.RecuperarPasswordPanelCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OnRecuperarPasswordPanelCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarPasswordPanelCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler receives the server's string in e.Result. A fault from the server
                ' appears in e.Error instead.
                RaiseEvent RecuperarPasswordPanelCFDICompleted(Me, New RecuperarPasswordPanelCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This returns a string array with whatever entries the server sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarRecepcion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarRecepcion(ByVal RFC As String, ByVal Usuario As String) As String()
            ' RFC comes first here and Usuario second, the reverse of the Usuario-then-RFC order
            ' of the licence operations.
            Dim results() As Object = Me.Invoke("RecuperarRecepcion", New Object() {RFC, Usuario})
            ' The cast hands back whatever array the serializer built. Callers should allow for
            ' Nothing as well as for an array with zero entries.
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub RecuperarRecepcionAsync(ByVal RFC As String, ByVal Usuario As String)
            Me.RecuperarRecepcionAsync(RFC, Usuario, Nothing)
        End Sub
        
        Public Overloads Sub RecuperarRecepcionAsync(ByVal RFC As String, ByVal Usuario As String, ByVal userState As Object)
            If (Me.RecuperarRecepcionOperationCompleted Is Nothing) Then
                Me.RecuperarRecepcionOperationCompleted = AddressOf Me.OnRecuperarRecepcionOperationCompleted
            End If
            ' The two strings keep the RFC-then-Usuario order of RecuperarRecepcion. Swapping them
            ' would swap the element names they are sent under.
            Me.InvokeAsync("RecuperarRecepcion", New Object() {RFC, Usuario}, Me.RecuperarRecepcionOperationCompleted, userState)
        End Sub
        
        Private Sub OnRecuperarRecepcionOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarRecepcionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' e.Result gives the string array. Its length depends only on what the server
                ' returned.
                RaiseEvent RecuperarRecepcionCompleted(Me, New RecuperarRecepcionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This uses the same inputs as RecuperarPasswordPanelCFDI but a different action, so the
        ''' two cannot be swapped.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarUsuarioPanelCFDI", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarUsuarioPanelCFDI(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As String
            ' The argument array has the same shape as RecuperarPasswordPanelCFDI's. Only the name
            ' passed to Invoke picks the server operation.
            Dim results() As Object = Me.Invoke("RecuperarUsuarioPanelCFDI", New Object() {RFC, Cer, Key, Password})
            ' The user string is returned unchanged. If the slot held Nothing, the result stays
            ' Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RecuperarUsuarioPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            Me.RecuperarUsuarioPanelCFDIAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        Public Overloads Sub RecuperarUsuarioPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.RecuperarUsuarioPanelCFDIOperationCompleted Is Nothing) Then
                Me.RecuperarUsuarioPanelCFDIOperationCompleted = AddressOf Me.OnRecuperarUsuarioPanelCFDIOperationCompleted
            End If
            ' Passing "RecuperarUsuarioPanelCFDI" here, not the password method's name, is what
            ' routes this request to the user lookup.
            Me.InvokeAsync("RecuperarUsuarioPanelCFDI", New Object() {RFC, Cer, Key, Password}, Me.RecuperarUsuarioPanelCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OnRecuperarUsuarioPanelCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarUsuarioPanelCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the string through e.Result of
                ' RecuperarUsuarioPanelCFDICompleted.
                RaiseEvent RecuperarUsuarioPanelCFDICompleted(Me, New RecuperarUsuarioPanelCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This looks up a stamped document by UUID and RFC. The bytes are returned as received,
        ''' with no XML parsing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarXML(ByVal UUID As String, ByVal RFC As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' UUID is a single string here, unlike the UUID array that CancelacionesViejo sends.
            Dim results() As Object = Me.Invoke("RecuperarXML", New Object() {UUID, RFC})
            ' If the slot held Nothing, the result is Nothing rather than an empty array, so
            ' callers must test for it before reading the length.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub RecuperarXMLAsync(ByVal UUID As String, ByVal RFC As String)
            Me.RecuperarXMLAsync(UUID, RFC, Nothing)
        End Sub
        
        Public Overloads Sub RecuperarXMLAsync(ByVal UUID As String, ByVal RFC As String, ByVal userState As Object)
            If (Me.RecuperarXMLOperationCompleted Is Nothing) Then
                Me.RecuperarXMLOperationCompleted = AddressOf Me.OnRecuperarXMLOperationCompleted
            End If
            ' The UUID and RFC keep the order of the blocking signature. The document bytes arrive
            ' later in RecuperarXMLCompleted.
            Me.InvokeAsync("RecuperarXML", New Object() {UUID, RFC}, Me.RecuperarXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnRecuperarXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The bytes are handed to handlers through e.Result exactly as the serializer
                ' produced them.
                RaiseEvent RecuperarXMLCompleted(Me, New RecuperarXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The status is a raw integer from the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/StatusNip", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function StatusNip(ByVal CuentaNIP As String) As Integer
            ' CuentaNIP is the only value sent.
            Dim results() As Object = Me.Invoke("StatusNip", New Object() {CuentaNIP})
            ' The status Integer is returned directly. If the slot held Nothing, VB's conversion
            ' would give 0.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub StatusNipAsync(ByVal CuentaNIP As String)
            Me.StatusNipAsync(CuentaNIP, Nothing)
        End Sub
        
        Public Overloads Sub StatusNipAsync(ByVal CuentaNIP As String, ByVal userState As Object)
            If (Me.StatusNipOperationCompleted Is Nothing) Then
                Me.StatusNipOperationCompleted = AddressOf Me.OnStatusNipOperationCompleted
            End If
            ' The single CuentaNIP value is sent exactly as in the blocking call.
            Me.InvokeAsync("StatusNip", New Object() {CuentaNIP}, Me.StatusNipOperationCompleted, userState)
        End Sub
        
        Private Sub OnStatusNipOperationCompleted(ByVal arg As Object)
            If (Not (Me.StatusNipCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The status reaches handlers as e.Result, read through the same checks as every
                ' other operation.
                RaiseEvent StatusNipCompleted(Me, New StatusNipCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This stamps with account and password credentials. The stamped document comes back as
        ''' bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TimbreProduccion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TimbreProduccion(ByVal CuentaNIP As String, ByVal Password As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The document to stamp goes out base64 encoded. 30,000 bytes become 40,000
            ' characters, so the request body grows by about a third.
            Dim results() As Object = Me.Invoke("TimbreProduccion", New Object() {CuentaNIP, Password, XML})
            ' The stamped bytes are returned without parsing. If the slot held Nothing, the result
            ' stays Nothing.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub TimbreProduccionAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte)
            Me.TimbreProduccionAsync(CuentaNIP, Password, XML, Nothing)
        End Sub
        
        Public Overloads Sub TimbreProduccionAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal userState As Object)
            If (Me.TimbreProduccionOperationCompleted Is Nothing) Then
                Me.TimbreProduccionOperationCompleted = AddressOf Me.OnTimbreProduccionOperationCompleted
            End If
            ' The account, the password and the document keep the blocking call's order. The
            ' stamped bytes arrive through TimbreProduccionCompleted.
            Me.InvokeAsync("TimbreProduccion", New Object() {CuentaNIP, Password, XML}, Me.TimbreProduccionOperationCompleted, userState)
        End Sub
        
        Private Sub OnTimbreProduccionOperationCompleted(ByVal arg As Object)
            If (Not (Me.TimbreProduccionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A stamping failure reported by the server arrives in e.Error, and reading
                ' e.Result then throws.
                RaiseEvent TimbreProduccionCompleted(Me, New TimbreProduccionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike TimbreProduccion, this takes a user name and no password, and the XML comes first
        ''' in the parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TimbrePrueba", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TimbrePrueba(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML() As Byte, ByVal Usuario As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' XML is the first element and Usuario the second. The array must keep that order to
            ' match the signature.
            Dim results() As Object = Me.Invoke("TimbrePrueba", New Object() {XML, Usuario})
            ' The returned bytes are passed through unchanged. If the slot held Nothing, the
            ' result is Nothing.
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub TimbrePruebaAsync(ByVal XML() As Byte, ByVal Usuario As String)
            Me.TimbrePruebaAsync(XML, Usuario, Nothing)
        End Sub
        
        Public Overloads Sub TimbrePruebaAsync(ByVal XML() As Byte, ByVal Usuario As String, ByVal userState As Object)
            If (Me.TimbrePruebaOperationCompleted Is Nothing) Then
                Me.TimbrePruebaOperationCompleted = AddressOf Me.OnTimbrePruebaOperationCompleted
            End If
            ' The XML-then-Usuario order matches TimbrePrueba. Reusing TimbreProduccion's order
            ' here would mismatch the parameters.
            Me.InvokeAsync("TimbrePrueba", New Object() {XML, Usuario}, Me.TimbrePruebaOperationCompleted, userState)
        End Sub
        
        Private Sub OnTimbrePruebaOperationCompleted(ByVal arg As Object)
            If (Not (Me.TimbrePruebaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler gets the test stamp bytes through e.Result of TimbrePruebaCompleted,
                ' never through the production event.
                RaiseEvent TimbrePruebaCompleted(Me, New TimbrePruebaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This makes the base class's protected CancelAsync public. It stops the pending call that
        ''' was started with the same userState object, and that call's completed event then reports
        ''' Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The userState is forwarded unchanged. A call started through a short Async overload
            ' carries Nothing, so only the userState overloads give a caller an object of its own
            ' to cancel by.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Despite the name, this looks only at the URL's host and port; it never touches the file
        ''' system. Nothing returns False, so an unset base Url never counts as local.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Empty strings, like Nothing, return False before any parsing, so New Uri never sees
            ' them.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for a relative or malformed address. A bad setting
            ' therefore fails in the constructor or the Url setter, not at the first call.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host comparison ignores case, so LOCALHOST matches. A numeric loopback address
            ' does not match, because Host then holds the numeric text. The port comes from the
            ' address or from the scheme's default: localhost with port 8080 counts as local,
            ' while localhost over http with no port, which uses 80, does not.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or localhost below port 1024, falls through to here.
            Return false
        End Function
    End Class    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub AltaCertificadosCompletedEventHandler(ByVal sender As Object, ByVal e As AltaCertificadosCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class AltaCertificadosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the whole results array of the finished call. Result reads only its first
        ''' element.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend keeps construction inside this assembly. OnAltaCertificadosOperationCompleted
        ''' builds these from the base class's completion state.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores Error, Cancelled and UserState. RaiseExceptionIfNecessary
            ' reads the first two of them.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' This throws a TargetInvocationException wrapping Error when the call failed, or
                ' an InvalidOperationException when it was cancelled, with Error checked first.
                ' results(0) is therefore read only after a clean completion.
                Me.RaiseExceptionIfNecessary
                ' Each read repeats the conversion on the same stored element, so reading Result
                ' twice gives the same Boolean.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub AsignarTimbresCompletedEventHandler(ByVal sender As Object, ByVal e As AsignarTimbresCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class AsignarTimbresCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The boxed Boolean reply sits in element 0 of this array until Result converts it.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' OnAsignarTimbresOperationCompleted creates these and passes invokeArgs.Results straight
        ''' through.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A server SOAP fault therefore reaches the handler as the InnerException of a
                ' TargetInvocationException, not as the exception itself.
                Me.RaiseExceptionIfNecessary
                ' False here is the server's own answer, because failures have already thrown at
                ' the line above.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ConsultaTimbresAsignacionesCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultaTimbresAsignacionesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ConsultaTimbresAsignacionesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The Long result stays boxed here until Result unboxes it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Long
            Get
                ' On a cancelled call this throws InvalidOperationException, so a handler should
                ' check e.Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' After a clean completion this is the same 64-bit count that the blocking
                ' ConsultaTimbresAsignaciones returns.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub ValidarLicenciaCompletedEventHandler(ByVal sender As Object, ByVal e As ValidarLicenciaCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ValidarLicenciaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' The exception, cancelled flag and userState come from invokeArgs unchanged, so
        ''' e.UserState is the object that was given to ValidarLicenciaAsync.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Checking e.Error before reading Result avoids the TargetInvocationException that
                ' this line throws after a failure.
                Me.RaiseExceptionIfNecessary
                ' The Integer is converted from element 0 without any interpretation.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CambiarPasswordCompletedEventHandler(ByVal sender As Object, ByVal e As CambiarPasswordCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CambiarPasswordCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This keeps the results array as received. No password value is stored in these event
        ''' arguments.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Every read of Result after a failure throws again, so a handler cannot read a
                ' stale Boolean from a failed change.
                Me.RaiseExceptionIfNecessary
                ' False here means the server answered False, not that the call failed, because
                ' failures have already thrown at the line above.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CancelacionesCompletedEventHandler(ByVal sender As Object, ByVal e As CancelacionesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CancelacionesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply bytes are held inside element 0 of this array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Construction happens in OnCancelacionesOperationCompleted, which passes the four parts
        ''' of the base completion state in this order.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' A cancelled Cancelaciones call throws here instead of returning Nothing, so a
                ' Nothing result always comes from a completed call.
                Me.RaiseExceptionIfNecessary
                ' This returns the array object held in results(0) itself. A handler that changes
                ' its bytes changes what later reads of Result see.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CancelacionesViejoCompletedEventHandler(ByVal sender As Object, ByVal e As CancelacionesViejoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CancelacionesViejoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the raw reply of CancelacionesViejo in its first element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The cancelled flag stored here is what makes Result throw for a call stopped with
            ' CancelAsync.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' A fault sent back for any of the UUIDs in the request surfaces here as a
                ' TargetInvocationException, if the server reports it as a fault.
                Me.RaiseExceptionIfNecessary
                ' As with Cancelaciones, the same array object is returned on every read.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CantidadFoliosPremiumCompletedEventHandler(ByVal sender As Object, ByVal e As CantidadFoliosPremiumCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CantidadFoliosPremiumCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The boxed Integer count for the requested month sits in element 0 until Result converts
        ''' it.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState passed to the base here is the object given to CantidadFoliosPremiumAsync,
            ' which lets a handler match the count to its Mes and Año.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' This throws for a failed or cancelled call before element 0 is touched.
                Me.RaiseExceptionIfNecessary
                ' The count is converted to Integer from the boxed reply.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CantidadFoliosStandardCompletedEventHandler(ByVal sender As Object, ByVal e As CantidadFoliosStandardCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CantidadFoliosStandardCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This array carries only the server's reply. The Resultado that was sent is not stored.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error, Cancelled and UserState come straight from invokeArgs.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' A handler that reads Result without checking e.Error first gets an exception
                ' after a failed call.
                Me.RaiseExceptionIfNecessary
                ' The Integer returned here is the server's reply, not the Resultado value that
                ' was sent.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub CantidadTimbresRFCCompletedEventHandler(ByVal sender As Object, ByVal e As CantidadTimbresRFCCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CantidadTimbresRFCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the Integer reply of CantidadTimbresRFC boxed in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception that RaiseExceptionIfNecessary wraps when the
            ' call failed.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' When both an error and cancellation are present, the error is thrown, because it
                ' is checked first.
                Me.RaiseExceptionIfNecessary
                ' This gives a 32-bit Integer, unlike the Long of
                ' ConsultaTimbresAsignacionesCompletedEventArgs.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub FirmaAutorizacionCompletedEventHandler(ByVal sender As Object, ByVal e As FirmaAutorizacionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class FirmaAutorizacionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Only the Boolean reply is kept here. The certificate, key and password that were sent
        ''' are not.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState is the object passed to FirmaAutorizacionAsync, or Nothing for the short
            ' overload.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A fault from the server is wrapped in a TargetInvocationException, with the
                ' fault as its InnerException.
                Me.RaiseExceptionIfNecessary
                ' If element 0 held Nothing, the conversion would give False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub GenerarLicenciaCompletedEventHandler(ByVal sender As Object, ByVal e As GenerarLicenciaCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GenerarLicenciaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The licence string is stored inside element 0 of this array.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The cancelled flag comes from the base completion state, which CancelAsync sets for
            ' the matching userState.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reading Result after a failure throws rather than returning Nothing, so Nothing
                ' here comes only from the server's reply.
                Me.RaiseExceptionIfNecessary
                ' CType to String leaves a Nothing reply as Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RecuperarLicenciaCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarLicenciaCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RecuperarLicenciaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the recovered licence string in its first element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The exception passed here is the one from invokeArgs.Error, and Result rethrows it
            ' wrapped.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A cancelled RecuperarLicencia call throws InvalidOperationException here.
                Me.RaiseExceptionIfNecessary
                ' The string is returned as the serializer produced it.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RecuperarPasswordPanelCFDICompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarPasswordPanelCFDICompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RecuperarPasswordPanelCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the reply string. None of the certificate data that was sent is kept.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState lets a handler match this reply to the RFC it was requested for, if the
            ' caller passed such an object.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This throws before the cast when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' The server's string is returned unchanged.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RecuperarRecepcionCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarRecepcionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RecuperarRecepcionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the string array from RecuperarRecepcion.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error, Cancelled and UserState are stored by the base class for the checks in
            ' Result.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Failures surface here as exceptions, so a Nothing result always comes from a
                ' completed call.
                Me.RaiseExceptionIfNecessary
                ' The same array object is returned on each read, so changes made by one handler
                ' are seen by later readers.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RecuperarUsuarioPanelCFDICompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarUsuarioPanelCFDICompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RecuperarUsuarioPanelCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the user string from RecuperarUsuarioPanelCFDI in its first element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' These base values are the same kind as in every other operation, so one
            ' error-handling routine can serve all the completed events.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' On error this throws a TargetInvocationException whose InnerException is the
                ' original failure.
                Me.RaiseExceptionIfNecessary
                ' A Nothing reply stays Nothing after the cast.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub RecuperarXMLCompletedEventHandler(ByVal sender As Object, ByVal e As RecuperarXMLCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RecuperarXMLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the document bytes returned by RecuperarXML.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The cancelled flag recorded here makes Result throw for a call stopped with
            ' CancelAsync.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' A handler should check e.Error and e.Cancelled first, because this line throws
                ' for either case.
                Me.RaiseExceptionIfNecessary
                ' The bytes are returned without parsing. The same array object comes back on each
                ' read.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub StatusNipCompletedEventHandler(ByVal sender As Object, ByVal e As StatusNipCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class StatusNipCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The boxed status Integer sits in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' UserState is the object passed to StatusNipAsync, or Nothing for the short overload.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' This throws for a failed or cancelled call before the status is read.
                Me.RaiseExceptionIfNecessary
                ' The status is converted to Integer without interpretation.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub TimbreProduccionCompletedEventHandler(ByVal sender As Object, ByVal e As TimbreProduccionCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class TimbreProduccionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the stamped document bytes in element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base stores the exception that a failed stamping call produced, for
            ' RaiseExceptionIfNecessary to wrap.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' A server fault during stamping surfaces here as the InnerException of a
                ' TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                ' The stamped bytes are returned as received, and each read returns the same array
                ' object.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub TimbrePruebaCompletedEventHandler(ByVal sender As Object, ByVal e As TimbrePruebaCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class TimbrePruebaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the bytes returned by TimbrePrueba.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The values come straight from invokeArgs in OnTimbrePruebaOperationCompleted.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Byte()
            Get
                ' Reading Result for a cancelled test stamp throws InvalidOperationException.
                Me.RaiseExceptionIfNecessary
                ' A Nothing reply stays Nothing after the cast, so callers must test for it before
                ' reading the length.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
End Namespace
