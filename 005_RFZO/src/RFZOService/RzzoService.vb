Option Strict On
Option Explicit On


Namespace RFZOService
    
    ''' <summary>
    ''' The namespace must match the service's XML namespace, and ConfigurationName must match the
    ''' contract attribute in the endpoint configuration. Changing either breaks message matching or
    ''' endpoint lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://service.rzzo.rs/", ConfigurationName:="RFZOService.RzzoService")>  _
    Public Interface RzzoService
        
        ''' <summary>
        ''' The Action and ReplyAction URIs are the SOAP action values WCF uses to dispatch this
        ''' call and match its reply, so each must equal what the service expects.
        ''' XmlSerializerFormat makes the request and response types serialize with XmlSerializer
        ''' rather than the data contract serializer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://service.rzzo.rs/RzzoService/GetInsuranceDataFRequest", ReplyAction:="http://service.rzzo.rs/RzzoService/GetInsuranceDataFResponse"),  _
         System.ServiceModel.XmlSerializerFormatAttribute()>  _
        Function GetInsuranceDataF(ByVal request As RFZO.RFZOService.GetInsuranceDataFRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RFZO.RFZOService.GetInsuranceDataFResponse
        
        ''' <summary>
        ''' Follows the same pattern as GetInsuranceDataF with its own action pair and message
        ''' types. The MessageParameter name "return" sets the element name expected for the result
        ''' in the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://service.rzzo.rs/RzzoService/GetInsuranceDataLRequest", ReplyAction:="http://service.rzzo.rs/RzzoService/GetInsuranceDataLResponse"),  _
         System.ServiceModel.XmlSerializerFormatAttribute()>  _
        Function GetInsuranceDataL(ByVal request As RFZO.RFZOService.GetInsuranceDataLRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RFZO.RFZOService.GetInsuranceDataLResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://service.rzzo.rs/RzzoService/CheckConnectionRequest", ReplyAction:="http://service.rzzo.rs/RzzoService/CheckConnectionResponse"),  _
         System.ServiceModel.XmlSerializerFormatAttribute()>  _
        Function CheckConnection(ByVal request As RFZO.RFZOService.CheckConnectionRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RFZO.RFZOService.CheckConnectionResponse
        
        ''' <summary>
        ''' These action strings differ from GetInsuranceDataF's only by the Obv suffix, so a
        ''' mismatch here could send the call to the wrong operation or make dispatch fail.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://service.rzzo.rs/RzzoService/GetInsuranceDataFObvRequest", ReplyAction:="http://service.rzzo.rs/RzzoService/GetInsuranceDataFObvResponse"),  _
         System.ServiceModel.XmlSerializerFormatAttribute()>  _
        Function GetInsuranceDataFObv(ByVal request As RFZO.RFZOService.GetInsuranceDataFObvRequest) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RFZO.RFZOService.GetInsuranceDataFObvResponse
    End Interface
End Namespace
