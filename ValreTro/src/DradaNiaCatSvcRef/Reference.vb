' Declares the SOAP contract for a web service that answers catalog and program version and
' installer lookups, and a WCF client that calls it. The interface fixes each operation's SOAP
' action and its XmlSerializer format. DradaNiaCatSvcSoapClient inherits ClientBase, which builds
' a channel from a named endpoint in the application config or from a binding and address given by
' the caller. Each client method passes its arguments straight to that channel and returns the
' reply unchanged.
Option Strict On
Option Explicit On


Namespace DradaNiaCatSvcRef
    
    ''' <summary>
    ''' ConfigurationName must match the contract attribute of an endpoint in the config file for
    ''' the name-based constructors to find it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.cyvebex.com/webservices/", ConfigurationName:="DradaNiaCatSvcRef.DradaNiaCatSvcSoap")>  _
    Public Interface DradaNiaCatSvcSoap
        
        ''' <summary>
        ''' ReplyAction "*" accepts a reply with any action. SupportFaults makes a SOAP fault from
        ''' the service surface as a FaultException on the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cyvebex.com/webservices/LatestCatalogVersion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function LatestCatalogVersion(ByVal manufacturerName As String, ByVal iniFileName As String) As String
        
        ''' <summary>
        ''' The installer lookup is the only operation that returns an array of strings rather than
        ''' a single value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cyvebex.com/webservices/LatestCatalogInstaller", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function LatestCatalogInstaller(ByVal manufacturerName As String, ByVal iniFileName As String) As String()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cyvebex.com/webservices/LatestProgramVersion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function LatestProgramVersion(ByVal programName As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cyvebex.com/webservices/LatestProgramUpdater", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function LatestProgramUpdater(ByVal programName As String) As String
        
        ''' <summary>
        ''' Takes no arguments and returns a Boolean, so a call exercises the endpoint without any
        ''' lookup data.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.cyvebex.com/webservices/Test", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function Test() As Boolean
    End Interface
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Partial Class DradaNiaCatSvcSoapClient
        Inherits System.ServiceModel.ClientBase(Of ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap)
        Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap
        
        ''' <summary>
        ''' Uses the only endpoint configured for this contract. ClientBase throws
        ''' InvalidOperationException if there is none or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The string address replaces the address from the named config entry, while that entry's
        ''' binding is kept.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no config entry: the caller supplies both the binding and the address.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function LatestCatalogVersion(ByVal manufacturerName As String, ByVal iniFileName As String) As String Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap.LatestCatalogVersion
            ' The channel is created and opened on first use. Communication errors, timeouts and
            ' faults reach the caller unchanged, since no method here catches or retries.
            Return MyBase.Channel.LatestCatalogVersion(manufacturerName, iniFileName)
        End Function
        
        Public Function LatestCatalogInstaller(ByVal manufacturerName As String, ByVal iniFileName As String) As String() Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap.LatestCatalogInstaller
            Return MyBase.Channel.LatestCatalogInstaller(manufacturerName, iniFileName)
        End Function
        
        Public Function LatestProgramVersion(ByVal programName As String) As String Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap.LatestProgramVersion
            Return MyBase.Channel.LatestProgramVersion(programName)
        End Function
        
        Public Function LatestProgramUpdater(ByVal programName As String) As String Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap.LatestProgramUpdater
            Return MyBase.Channel.LatestProgramUpdater(programName)
        End Function
        
        Public Function Test() As Boolean Implements ValreTro.DradaNiaCatSvcRef.DradaNiaCatSvcSoap.Test
            Return MyBase.Channel.Test
        End Function
    End Class
End Namespace
