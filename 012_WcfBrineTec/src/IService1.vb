Imports System.ServiceModel
Imports System.Runtime.Serialization

' NOTA: è possibile utilizzare il comando Rinomina del menu Rifattorizza per modificare il nome di interfaccia "IService1" nel codice e nel file di configurazione contemporaneamente.
<ServiceContract()>
Public Interface IService1

    ''' <summary>
    ''' Method and parameter names form the wire contract; renaming one breaks clients generated
    ''' against it.
    ''' </summary>
    <OperationContract()>
    Function GetData(ByVal value As Integer) As String

    <OperationContract()>
    Function GetDataUsingDataContract(ByVal composite As CompositeType) As CompositeType

    <OperationContract()>
    Function GetImpostazioni(ByVal ID_Centro As String, ByRef sError As String) As String

    <OperationContract()>
    Function Stato_Terminali(ByVal ID_Centro As String, ByVal TipoDispositivo As Integer, ByVal jsonString As String, ByRef sError As String) As Integer

    <OperationContract()>
    Function Timer_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal TipoDispositivo As Integer, ByVal Lista_Lettori() As String, ByRef sError As String) As String

    <OperationContract()>
    Function Aggiorna_Stato_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal ID_Riga As Long, ByVal Codice_Tessera As String, ByVal Indirizzo As Integer, ByRef sError As String) As Integer

    <OperationContract()>
    Function Elabora_Messaggi_Test(ByVal Message As String, ByVal IndTerm As Integer) As String

    <OperationContract()>
    Function Elabora_Messaggi(ByVal ID_Centro As String, ByVal Op As Integer, ByVal Messaggio As String, ByVal IndTerm As Integer, ByVal TipoDispositivo As Integer, ByRef sError As String) As Integer

    <OperationContract()>
    Function Check_Connection() As String

    ''' <summary>
    ''' ByRef sError travels in both the request and the reply, so error text written by the service
    ''' reaches the caller alongside the return value.
    ''' </summary>
    <OperationContract()>
    Function Sblocco_Semaforo(ByRef sError As String) As Integer


End Interface

' Utilizzare un contratto dati, come illustrato nell'esempio seguente, per aggiungere tipi compositi ai parametri di operazioni del servizio.
<DataContract()>
Public Class CompositeType

    ''' <summary>
    ''' Only members marked DataMember are serialized; a property without the attribute is not sent.
    ''' </summary>
    <DataMember()>
    Public Property BoolValue() As Boolean

    <DataMember()>
    Public Property StringValue() As String

End Class
