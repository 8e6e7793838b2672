' Declares the client-side WCF service contract for a remote SOAP service with seven operations
' for stamping (timbrar) and cancelling documents. Each operation takes one request message object
' and returns one response message object whose result travels in an element named "return". Calls
' are matched to the service by their SOAP Action and ReplyAction URIs. Messages are written and
' read with XmlSerializer. The client class implements this interface and sends every call through
' a channel built for it.
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.CodeDom.Compiler

Namespace com.sf.ws.Timbrado
    
    ''' <summary>
    ''' ConfigurationName is the contract name that a client endpoint in the application
    ''' configuration must give for ClientBase to find it. Namespace sets the XML namespace of the
    ''' messages, so both values must stay as they are for calls to keep matching the service.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ServiceModel.ServiceContractAttribute(Namespace:="http://timbrado.ws.cfdi.solucionfactible.com", ConfigurationName:="com.sf.ws.Timbrado.TimbradoPortType")>  _
    Public Interface TimbradoPortType
        
        ''' <summary>
        ''' The Action string is sent as the SOAP action and must equal what the service expects.
        ''' SupportFaults makes XmlSerializer also handle the fault details declared for the
        ''' operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:cancelarPorNotaCredito", ReplyAction:="urn:cancelarPorNotaCreditoResponse")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cancelarPorNotaCredito(ByVal request As cancelarPorNotaCreditoRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> cancelarPorNotaCreditoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:cancelarViaCSDAlmacenado", ReplyAction:="urn:cancelarViaCSDAlmacenadoResponse")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cancelarViaCSDAlmacenado(ByVal request As cancelarViaCSDAlmacenadoRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> cancelarViaCSDAlmacenadoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:cancelar", ReplyAction:="urn:cancelarResponse")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cancelar(ByVal request As cancelarRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> cancelarResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:enviarSolicitudCancelacion", ReplyAction:="urn:enviarSolicitudCancelacionResponse")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function enviarSolicitudCancelacion(ByVal request As enviarSolicitudCancelacionRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> enviarSolicitudCancelacionResponse
        
        ''' <summary>
        ''' timbrarBase64 and cancelarBase64 pair with timbrar and cancelar, and their request types
        ''' carry the data as Base64 strings, as the client overloads show.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:timbrarBase64", ReplyAction:="urn:timbrarBase64Response")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function timbrarBase64(ByVal request As timbrarBase64Request) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> timbrarBase64Response
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:timbrar", ReplyAction:="urn:timbrarResponse")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function timbrar(ByVal request As timbrarRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> timbrarResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="urn:cancelarBase64", ReplyAction:="urn:cancelarBase64Response")>  _
        <System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function cancelarBase64(ByVal request As cancelarBase64Request) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> cancelarBase64Response
    End Interface
    
End Namespace
