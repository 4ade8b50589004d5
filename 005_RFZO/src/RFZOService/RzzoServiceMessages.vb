Option Strict On
Option Explicit On

'The message wrappers that RzzoService and RzzoServiceClient name, one body member each.
Namespace RFZOService

    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataF", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataFRequest
        ''' <summary>
        ''' Order 0 puts req first in the wrapper. When XmlSerializer formats the message, the
        ''' Unqualified form writes the element with no namespace, and the field name becomes the
        ''' element name on the wire.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public req As RFZO.RFZOService.request
    End Class

    ''' <summary>
    ''' Each response wrapper takes its request wrapper's name with "Response" added.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataFResponse", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataFResponse
        ''' <summary>
        ''' The brackets let the keyword return be used as a field name, so the result element is
        ''' named return.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public [return] As RFZO.RFZOService.response
    End Class

    ''' <summary>
    ''' Unlike GetInsuranceDataF, this request carries one plain string, zk, instead of a request
    ''' object.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataL", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataLRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public zk As String
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataLResponse", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataLResponse
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public [return] As String
    End Class

    ''' <summary>
    ''' With no body members, this request is an empty CheckConnection wrapper element.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="CheckConnection", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class CheckConnectionRequest
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="CheckConnectionResponse", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class CheckConnectionResponse
        ''' <summary>
        ''' The Boolean result is read from the return element, under the same wrapping and form
        ''' rules as the other responses.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public [return] As Boolean
    End Class

    ''' <summary>
    ''' This takes the same request type as GetInsuranceDataF; only the wrapper name and the
    ''' response type differ.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataFObv", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataFObvRequest
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public req As RFZO.RFZOService.request
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="GetInsuranceDataFObvResponse", WrapperNamespace:="http://service.rzzo.rs/", IsWrapped:=True)>
    Public Class GetInsuranceDataFObvResponse
        ''' <summary>
        ''' This returns responseObv instead of the response type used by GetInsuranceDataF.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://service.rzzo.rs/", Order:=0), System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>
        Public [return] As RFZO.RFZOService.responseObv
    End Class

End Namespace
