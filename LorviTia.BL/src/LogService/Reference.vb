' Declares a WCF service contract with a single Log operation and the ServiceType enum that
' operation takes. The attributes bind both to the operation names and data contract namespace the
' remote service expects. A channel built on ILogService sends a password, customer and client
' numbers, a version, a service type and a message, and gets back a Boolean.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace LogService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="LogService.ILogService")>  _
    Public Interface ILogService
        
        ''' <summary>
        ''' Action and ReplyAction must match the service's operation exactly, or the request is not
        ''' dispatched to Log.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ILogService/Log", ReplyAction:="http://tempuri.org/ILogService/LogResponse")>  _
        Function Log(ByVal password As String, ByVal customerNumber As String, ByVal clientNumber As Integer, ByVal versionNumber As String, ByVal serviceType As ServiceType, ByVal message As String) As Boolean
    End Interface
    
    ''' <summary>
    ''' Members carry EnumMember without a Value, so they travel by name; renaming one changes what
    ''' the service receives even if its number stays.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ServiceType", [Namespace]:="http://schemas.datacontract.org/2004/07/Models")>  _
    Public Enum ServiceType
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Undefined = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BIExport = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PortalKlient = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PortalKlientService = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InfoPersonsok = 4
    End Enum
    
End Namespace
