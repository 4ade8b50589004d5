' Client proxy for a remote insurance-data service, built on WCF's ClientBase. Each operation
' comes in two forms: a method implementing the service interface, which sends a wrapped request
' message over the channel, and a simpler overload that builds that wrapper from plain arguments
' and unwraps the single result. The constructors only choose the endpoint, binding and address.
' ClientBase creates and opens the channel itself when the first call is made.
Option Strict On
Option Explicit On


Namespace RFZOService
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these pass-through calls rather than into
    ''' them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class RzzoServiceClient
        Inherits System.ServiceModel.ClientBase(Of RFZO.RFZOService.RzzoService)
        Implements RFZO.RFZOService.RzzoService
        
        ''' <summary>
        ''' Takes the endpoint for this contract from the application configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding of the named configured endpoint but sends to the given address
        ''' instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because the caller supplies both the binding and the
        ''' address.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RFZOService_RzzoService_GetInsuranceDataF(ByVal request As RFZO.RFZOService.GetInsuranceDataFRequest) As RFZO.RFZOService.GetInsuranceDataFResponse Implements RFZO.RFZOService.RzzoService.GetInsuranceDataF
            ' EditorBrowsable Advanced hides this message-level form from IntelliSense. It passes
            ' the request straight to the channel and returns the service's reply as is.
            Return MyBase.Channel.GetInsuranceDataF(request)
        End Function
        
        Public Function GetInsuranceDataF(ByVal req As RFZO.RFZOService.request) As RFZO.RFZOService.response
            Dim inValue As RFZO.RFZOService.GetInsuranceDataFRequest = New RFZO.RFZOService.GetInsuranceDataFRequest()
            inValue.req = req
            ' Casting Me to the interface sends the call to the message-level implementation
            ' above. Calling GetInsuranceDataF directly would pick this overload again.
            Dim retVal As RFZO.RFZOService.GetInsuranceDataFResponse = CType(Me,RFZO.RFZOService.RzzoService).GetInsuranceDataF(inValue)
            ' The brackets are needed because return is a VB keyword. The caller gets only the
            ' payload, not the response wrapper.
            Return retVal.[return]
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RFZOService_RzzoService_GetInsuranceDataL(ByVal request As RFZO.RFZOService.GetInsuranceDataLRequest) As RFZO.RFZOService.GetInsuranceDataLResponse Implements RFZO.RFZOService.RzzoService.GetInsuranceDataL
            Return MyBase.Channel.GetInsuranceDataL(request)
        End Function
        
        ''' <summary>
        ''' Same pattern as GetInsuranceDataF, but it takes a plain string zk and returns a plain
        ''' string.
        ''' </summary>
        Public Function GetInsuranceDataL(ByVal zk As String) As String
            Dim inValue As RFZO.RFZOService.GetInsuranceDataLRequest = New RFZO.RFZOService.GetInsuranceDataLRequest()
            inValue.zk = zk
            Dim retVal As RFZO.RFZOService.GetInsuranceDataLResponse = CType(Me,RFZO.RFZOService.RzzoService).GetInsuranceDataL(inValue)
            Return retVal.[return]
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function CheckConnection(ByVal request As RFZO.RFZOService.CheckConnectionRequest) As RFZO.RFZOService.CheckConnectionResponse Implements RFZO.RFZOService.RzzoService.CheckConnection
            Return MyBase.Channel.CheckConnection(request)
        End Function
        
        ''' <summary>
        ''' The request message has no fields to set, so this overload needs no parameters.
        ''' </summary>
        Public Function CheckConnection() As Boolean
            Dim inValue As RFZO.RFZOService.CheckConnectionRequest = New RFZO.RFZOService.CheckConnectionRequest()
            Dim retVal As RFZO.RFZOService.CheckConnectionResponse = CType(Me,RFZO.RFZOService.RzzoService).CheckConnection(inValue)
            Return retVal.[return]
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RFZOService_RzzoService_GetInsuranceDataFObv(ByVal request As RFZO.RFZOService.GetInsuranceDataFObvRequest) As RFZO.RFZOService.GetInsuranceDataFObvResponse Implements RFZO.RFZOService.RzzoService.GetInsuranceDataFObv
            Return MyBase.Channel.GetInsuranceDataFObv(request)
        End Function
        
        ''' <summary>
        ''' Takes the same request type as GetInsuranceDataF but returns a responseObv instead of a
        ''' response.
        ''' </summary>
        Public Function GetInsuranceDataFObv(ByVal req As RFZO.RFZOService.request) As RFZO.RFZOService.responseObv
            Dim inValue As RFZO.RFZOService.GetInsuranceDataFObvRequest = New RFZO.RFZOService.GetInsuranceDataFObvRequest()
            inValue.req = req
            Dim retVal As RFZO.RFZOService.GetInsuranceDataFObvResponse = CType(Me,RFZO.RFZOService.RzzoService).GetInsuranceDataFObv(inValue)
            Return retVal.[return]
        End Function
    End Class
End Namespace
