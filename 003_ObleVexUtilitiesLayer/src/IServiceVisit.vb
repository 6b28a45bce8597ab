' Declares a client-side service contract with a single generic operation: an AppArguments object
' is sent and an AppResult comes back. It is available synchronously and as an AsyncPattern
' Begin/End pair that shares the same Action.
Option Strict On
Option Explicit On



<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IServiceVisit")>  _
Public Interface IServiceVisit
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IServiceVisit/DoWorkAppVIS", ReplyAction:="http://tempuri.org/IServiceVisit/DoWorkAppVISResponse")>  _
    Function DoWorkAppVIS(ByVal oArgs As ObleVex.UtilitiesLayer.AppArguments) As ObleVex.UtilitiesLayer.AppResult
    
    <System.ServiceModel.OperationContractAttribute(AsyncPattern:=true, Action:="http://tempuri.org/IServiceVisit/DoWorkAppVIS", ReplyAction:="http://tempuri.org/IServiceVisit/DoWorkAppVISResponse")>  _
    Function BeginDoWorkAppVIS(ByVal oArgs As AppArguments, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
    
    Function EndDoWorkAppVIS(ByVal result As System.IAsyncResult) As AppResult
End Interface
