' Declares the client-side WCF contract for calling a remote service. Each operation carries SOAP
' action and reply-action strings that must match what the service exposes. Every operation
' appears twice: a blocking form, and a Task-returning form with the same action strings, so both
' send the same message and callers may use either. Some operations pass plain values. Others take
' one request object and return one response object, both defined elsewhere in
' BrineTec.ServRefBrineTec. A client or channel built over this interface turns each call into a
' request-reply exchange, and the interface itself holds no state.
Option Strict On
Option Explicit On


Namespace ServRefBrineTec
    
    ''' <summary>
    ''' WCF uses ConfigurationName to find the client endpoint whose contract setting holds this
    ''' exact string. It must therefore stay in step with the configuration even if the interface is
    ''' renamed or moved to another namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServRefBrineTec.IService1")>  _
    Public Interface IService1
        
        ''' <summary>
        ''' The service dispatches on the Action string and the client expects the ReplyAction on
        ''' the answer. Changing either one here without the same change on the service side makes
        ''' calls fail at run time, not at compile time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetData", ReplyAction:="http://tempuri.org/IService1/GetDataResponse")>  _
        Function GetData(ByVal value As Integer) As String
        
        ''' <summary>
        ''' Because the Action strings are identical, WCF treats this Task(Of String) method as the
        ''' task-based form of GetData, not as a separate operation. Awaiting it gives the same
        ''' string the blocking call returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetData", ReplyAction:="http://tempuri.org/IService1/GetDataResponse")>  _
        Function GetDataAsync(ByVal value As Integer) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The CompositeType argument is serialized into the request, and a new CompositeType
        ''' instance is built from the reply. Changes the service makes to the returned object are
        ''' therefore not applied to the caller's original instance.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/IService1/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContract(ByVal composite As BrineTec.ServRefBrineTec.CompositeType) As BrineTec.ServRefBrineTec.CompositeType
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetDataUsingDataContract", ReplyAction:="http://tempuri.org/IService1/GetDataUsingDataContractResponse")>  _
        Function GetDataUsingDataContractAsync(ByVal composite As BrineTec.ServRefBrineTec.CompositeType) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.CompositeType)
        
        ''' <summary>
        ''' From here on, most operations take a single request object and return a single response
        ''' object. Their parameters and results travel inside those types, so a change to the data
        ''' sent belongs in the request and response classes, not in this signature.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetImpostazioni", ReplyAction:="http://tempuri.org/IService1/GetImpostazioniResponse")>  _
        Function GetImpostazioni(ByVal request As BrineTec.ServRefBrineTec.GetImpostazioniRequest) As BrineTec.ServRefBrineTec.GetImpostazioniResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetImpostazioni", ReplyAction:="http://tempuri.org/IService1/GetImpostazioniResponse")>  _
        Function GetImpostazioniAsync(ByVal request As BrineTec.ServRefBrineTec.GetImpostazioniRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.GetImpostazioniResponse)
        
        ''' <summary>
        ''' Stato_Terminali and Timer_Terminali follow the same request-object pattern. Each has its
        ''' own action strings, so they are distinct operations on the service even though their
        ''' names are similar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Stato_Terminali", ReplyAction:="http://tempuri.org/IService1/Stato_TerminaliResponse")>  _
        Function Stato_Terminali(ByVal request As BrineTec.ServRefBrineTec.Stato_TerminaliRequest) As BrineTec.ServRefBrineTec.Stato_TerminaliResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Stato_Terminali", ReplyAction:="http://tempuri.org/IService1/Stato_TerminaliResponse")>  _
        Function Stato_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Stato_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Stato_TerminaliResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Timer_Terminali", ReplyAction:="http://tempuri.org/IService1/Timer_TerminaliResponse")>  _
        Function Timer_Terminali(ByVal request As BrineTec.ServRefBrineTec.Timer_TerminaliRequest) As BrineTec.ServRefBrineTec.Timer_TerminaliResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Timer_Terminali", ReplyAction:="http://tempuri.org/IService1/Timer_TerminaliResponse")>  _
        Function Timer_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Timer_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Timer_TerminaliResponse)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Aggiorna_Stato_Terminali", ReplyAction:="http://tempuri.org/IService1/Aggiorna_Stato_TerminaliResponse")>  _
        Function Aggiorna_Stato_Terminali(ByVal request As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest) As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Aggiorna_Stato_Terminali", ReplyAction:="http://tempuri.org/IService1/Aggiorna_Stato_TerminaliResponse")>  _
        Function Aggiorna_Stato_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliResponse)
        
        ''' <summary>
        ''' This operation passes Message and IndTerm as plain parameters and returns a string
        ''' directly. Elabora_Messaggi below uses request and response objects instead and has a
        ''' different Action, so the two are not interchangeable on the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Elabora_Messaggi_Test", ReplyAction:="http://tempuri.org/IService1/Elabora_Messaggi_TestResponse")>  _
        Function Elabora_Messaggi_Test(ByVal Message As String, ByVal IndTerm As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Elabora_Messaggi_Test", ReplyAction:="http://tempuri.org/IService1/Elabora_Messaggi_TestResponse")>  _
        Function Elabora_Messaggi_TestAsync(ByVal Message As String, ByVal IndTerm As Integer) As System.Threading.Tasks.Task(Of String)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Elabora_Messaggi", ReplyAction:="http://tempuri.org/IService1/Elabora_MessaggiResponse")>  _
        Function Elabora_Messaggi(ByVal request As BrineTec.ServRefBrineTec.Elabora_MessaggiRequest) As BrineTec.ServRefBrineTec.Elabora_MessaggiResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Elabora_Messaggi", ReplyAction:="http://tempuri.org/IService1/Elabora_MessaggiResponse")>  _
        Function Elabora_MessaggiAsync(ByVal request As BrineTec.ServRefBrineTec.Elabora_MessaggiRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Elabora_MessaggiResponse)
        
        ''' <summary>
        ''' Even with no parameters this is a full request-reply round trip. Check_ConnectionAsync
        ''' lets a caller wait for the reply without blocking its thread.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Check_Connection", ReplyAction:="http://tempuri.org/IService1/Check_ConnectionResponse")>  _
        Function Check_Connection() As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Check_Connection", ReplyAction:="http://tempuri.org/IService1/Check_ConnectionResponse")>  _
        Function Check_ConnectionAsync() As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Sblocco_Semaforo and Sblocco_SemaforoAsync keep the pairing rule: any new operation
        ''' added to this contract needs both forms with identical Action and ReplyAction values.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Sblocco_Semaforo", ReplyAction:="http://tempuri.org/IService1/Sblocco_SemaforoResponse")>  _
        Function Sblocco_Semaforo(ByVal request As BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest) As BrineTec.ServRefBrineTec.Sblocco_SemaforoResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Sblocco_Semaforo", ReplyAction:="http://tempuri.org/IService1/Sblocco_SemaforoResponse")>  _
        Function Sblocco_SemaforoAsync(ByVal request As BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Sblocco_SemaforoResponse)
    End Interface
    
End Namespace
