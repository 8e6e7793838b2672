' Wraps the service contract in a ClientBase proxy. Each operation has two methods. An advanced
' method hands the request message straight to the ClientBase channel. A convenience overload
' copies its plain arguments into a new request object, calls the advanced method through the
' interface, and returns only the response's return value. The constructors choose where endpoint
' settings come from: configuration, configuration plus a replacement address, or a binding and
' address given in code. Exceptions from the channel, such as communication errors or service
' faults, are not caught here and reach the caller unchanged.
Imports System.ComponentModel
Imports System.ServiceModel

Namespace com.sf.ws.Timbrado
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class TimbradoPortTypeClient
        Inherits ServiceModel.ClientBase(Of TimbradoPortType)
        Implements TimbradoPortType
        
        ''' <summary>
        ''' With no name given, ClientBase looks in configuration for the single client endpoint
        ''' whose contract is com.sf.ws.Timbrado.TimbradoPortType. It fails if it finds none or more
        ''' than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' endpointConfigurationName picks one of several configured endpoints by its name
        ''' attribute, which is needed when more than one endpoint names this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The configured binding and behaviors are kept, but remoteAddress replaces the configured
        ''' address, so the same settings can be pointed at another server.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration at all. binding and remoteAddress must agree; for example, an
        ''' https address needs a binding with transport security.
        ''' </summary>
        Public Sub New(ByVal binding As ServiceModel.Channels.Binding, ByVal remoteAddress As ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The Advanced setting hides this method from IntelliSense so callers see the simpler
        ''' overload. It adds nothing to the request before sending it.
        ''' </summary>
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function cancelarPorNotaCredito(ByVal request As cancelarPorNotaCreditoRequest) As cancelarPorNotaCreditoResponse Implements TimbradoPortType.cancelarPorNotaCredito
            Return MyBase.Channel.cancelarPorNotaCredito(request)
        End Function
        
        ''' <summary>
        ''' Sends one uuid together with derCertCSD, derKeyCSD and contrasenaCSD. Unlike the other
        ''' cancellation overloads, it returns CFDIResultadoCertificacion rather than
        ''' CFDICancelacion.
        ''' </summary>
        Public Function cancelarPorNotaCredito(ByVal usuario As String, ByVal password As String, ByVal uuid As String, ByVal derCertCSD() As Byte, ByVal derKeyCSD() As Byte, ByVal contrasenaCSD As String) As CFDIResultadoCertificacion
            Dim inValue As cancelarPorNotaCreditoRequest = New cancelarPorNotaCreditoRequest()
            inValue.usuario = usuario
            inValue.password = password
            inValue.uuid = uuid
            inValue.derCertCSD = derCertCSD
            inValue.derKeyCSD = derKeyCSD
            inValue.contrasenaCSD = contrasenaCSD
            ' Casting Me to the interface binds the call to the interface member, which is the
            ' request-taking method above, not this overload. That method then forwards to
            ' MyBase.Channel.
            Dim retVal As cancelarPorNotaCreditoResponse = CType(Me,TimbradoPortType).cancelarPorNotaCredito(inValue)
            ' The brackets let the keyword Return be used as a member name. If the response
            ' carried no return element, this is Nothing and the caller receives Nothing.
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function cancelarViaCSDAlmacenado(ByVal request As cancelarViaCSDAlmacenadoRequest) As cancelarViaCSDAlmacenadoResponse Implements TimbradoPortType.cancelarViaCSDAlmacenado
            Return MyBase.Channel.cancelarViaCSDAlmacenado(request)
        End Function
        
        ''' <summary>
        ''' Unlike cancelar and cancelarBase64, this sends no certificate, key or password for the
        ''' CSD. It sends only rfcEmisor with the uuids array.
        ''' </summary>
        Public Function cancelarViaCSDAlmacenado(ByVal usuario As String, ByVal password As String, ByVal rfcEmisor As String, ByVal uuids() As String) As CFDICancelacion
            Dim inValue As cancelarViaCSDAlmacenadoRequest = New cancelarViaCSDAlmacenadoRequest()
            inValue.usuario = usuario
            inValue.password = password
            inValue.rfcEmisor = rfcEmisor
            inValue.uuids = uuids
            Dim retVal As cancelarViaCSDAlmacenadoResponse = CType(Me,TimbradoPortType).cancelarViaCSDAlmacenado(inValue)
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function cancelar(ByVal request As cancelarRequest) As cancelarResponse Implements TimbradoPortType.cancelar
            Return MyBase.Channel.cancelar(request)
        End Function
        
        ''' <summary>
        ''' Cancels a whole uuids array in one call. No argument is checked here, so an empty or
        ''' Nothing array goes to the service as it is.
        ''' </summary>
        Public Function cancelar(ByVal usuario As String, ByVal password As String, ByVal uuids() As String, ByVal derCertCSD() As Byte, ByVal derKeyCSD() As Byte, ByVal contrasenaCSD As String) As CFDICancelacion
            Dim inValue As cancelarRequest = New cancelarRequest()
            inValue.usuario = usuario
            inValue.password = password
            inValue.uuids = uuids
            inValue.derCertCSD = derCertCSD
            inValue.derKeyCSD = derKeyCSD
            inValue.contrasenaCSD = contrasenaCSD
            Dim retVal As cancelarResponse = CType(Me,TimbradoPortType).cancelar(inValue)
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function enviarSolicitudCancelacion(ByVal request As enviarSolicitudCancelacionRequest) As enviarSolicitudCancelacionResponse Implements TimbradoPortType.enviarSolicitudCancelacion
            Return MyBase.Channel.enviarSolicitudCancelacion(request)
        End Function
        
        ''' <summary>
        ''' solicitudCancelacion is sent as the byte array it was given, with no encoding or
        ''' checking on this side.
        ''' </summary>
        Public Function enviarSolicitudCancelacion(ByVal usuario As String, ByVal password As String, ByVal solicitudCancelacion() As Byte) As CFDICancelacion
            Dim inValue As enviarSolicitudCancelacionRequest = New enviarSolicitudCancelacionRequest()
            inValue.usuario = usuario
            inValue.password = password
            inValue.solicitudCancelacion = solicitudCancelacion
            Dim retVal As enviarSolicitudCancelacionResponse = CType(Me,TimbradoPortType).enviarSolicitudCancelacion(inValue)
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function timbrarBase64(ByVal request As timbrarBase64Request) As timbrarBase64Response Implements TimbradoPortType.timbrarBase64
            Return MyBase.Channel.timbrarBase64(request)
        End Function
        
        ''' <summary>
        ''' Works like timbrar except that the document is passed as the string cfdiBase64 instead
        ''' of a byte array. zip is forwarded unchanged.
        ''' </summary>
        Public Function timbrarBase64(ByVal usuario As String, ByVal password As String, ByVal cfdiBase64 As String, ByVal zip As Boolean) As CFDICertificacion
            Dim inValue As timbrarBase64Request = New timbrarBase64Request()
            inValue.usuario = usuario
            inValue.password = password
            inValue.cfdiBase64 = cfdiBase64
            inValue.zip = zip
            Dim retVal As timbrarBase64Response = CType(Me,TimbradoPortType).timbrarBase64(inValue)
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function timbrar(ByVal request As timbrarRequest) As timbrarResponse Implements TimbradoPortType.timbrar
            Return MyBase.Channel.timbrar(request)
        End Function
        
        Public Function timbrar(ByVal usuario As String, ByVal password As String, ByVal cfdi() As Byte, ByVal zip As Boolean) As CFDICertificacion
            Dim inValue As timbrarRequest = New timbrarRequest()
            inValue.usuario = usuario
            inValue.password = password
            inValue.cfdi = cfdi
            inValue.zip = zip
            Dim retVal As timbrarResponse = CType(Me,TimbradoPortType).timbrar(inValue)
            Return retVal.[return]
        End Function
        
        <EditorBrowsableAttribute(EditorBrowsableState.Advanced)>  _
        Public Function cancelarBase64(ByVal request As cancelarBase64Request) As cancelarBase64Response Implements TimbradoPortType.cancelarBase64
            Return MyBase.Channel.cancelarBase64(request)
        End Function
        
        ''' <summary>
        ''' Mirrors cancelar, with the certificate and key passed as Base64 strings instead of byte
        ''' arrays.
        ''' </summary>
        Public Function cancelarBase64(ByVal usuario As String, ByVal password As String, ByVal uuids() As String, ByVal derCertCSDBase64 As String, ByVal derKeyCSDBase64 As String, ByVal contrasenaCSD As String) As CFDICancelacion
            Dim inValue As cancelarBase64Request = New cancelarBase64Request()
            inValue.usuario = usuario
            inValue.password = password
            inValue.uuids = uuids
            inValue.derCertCSDBase64 = derCertCSDBase64
            inValue.derKeyCSDBase64 = derKeyCSDBase64
            inValue.contrasenaCSD = contrasenaCSD
            Dim retVal As cancelarBase64Response = CType(Me,TimbradoPortType).cancelarBase64(inValue)
            Return retVal.[return]
        End Function
    End Class
End Namespace
