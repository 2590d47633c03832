' Client-side contract types and a proxy for calling a remote service through System.ServiceModel.
' CompositeType is a data contract that keeps unknown elements for the return trip and tells
' listeners when one of its values changes. Each Request/Response pair is a wrapped message
' contract whose public fields become the ordered body elements of one operation. Service1Client
' derives from ClientBase and forwards every IService1 member to its channel; for each
' message-contract operation it adds a flat overload that fills a Request, sends it through the
' interface, copies the Response's sError back into the caller's ByRef argument and returns the
' result field. Every Request except Sblocco_SemaforoRequest has ID_Centro first, and every
' Request and Response has sError last, so error text travels in both directions.
Namespace ServRefBrineTec
    
    ''' <summary>
    ''' Data contract exchanged by GetDataUsingDataContract in both directions. The serializer
    ''' matches the Name and Namespace given in the DataContract attribute, not the class name. The
    ''' class can therefore be renamed locally, but changing those attribute values stops it from
    ''' matching the service's type.
    ''' </summary>
    <System.Serializable(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CompositeType", [Namespace]:="http://schemas.datacontract.org/2004/07/Wcf_BrineTec")>  _
    Public Class CompositeType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds any elements received from the service that this class has no member for, so they
        ''' are written out again when the same object is sent back. NonSerialized keeps it out of
        ''' the binary formatting that the Serializable attribute allows.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept an older stream that lacks this field;
        ''' the field is then left at False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BoolValueField As Boolean
        
        ''' <summary>
        ''' Same rule as BoolValueField; when the value is missing from the stream, the field stays
        ''' Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StringValueField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids. The data contract serializer reads and
        ''' writes it through IExtensibleDataObject, so application code has no need to set it.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' DataMember is placed on the property, not on the backing field, so deserialization
        ''' assigns through this setter.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BoolValue() As Boolean
            Get
                Return Me.BoolValueField
            End Get
            Set
                ' The event fires only on a real change. Setting True when the value is already
                ' True raises nothing.
                If (Me.BoolValueField.Equals(value) <> true) Then
                    Me.BoolValueField = value
                    Me.RaisePropertyChanged("BoolValue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StringValue() As String
            Get
                Return Me.StringValueField
            End Get
            Set
                ' The test compares references, not text. Two Nothing values count as equal and
                ' raise nothing. A different string instance holding the same characters counts as
                ' a change, so it is stored and the event is raised.
                If (Object.ReferenceEquals(Me.StringValueField, value) <> true) Then
                    Me.StringValueField = value
                    Me.RaisePropertyChanged("StringValue")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers receive the property name exactly as spelled in the class, for example
        ''' "BoolValue" or "StringValue".
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so the setters can call this
        ''' without first checking for listeners.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Wrapped message contract for GetImpostazioni. IsWrapped puts the body members inside one
    ''' element named after WrapperName, and Order sets their sequence inside it. The Order values,
    ''' not the position of the fields in the class, must match what the service expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetImpostazioni", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetImpostazioniRequest
        
        ''' <summary>
        ''' Public fields, not properties, are the body members. Each element takes its field's
        ''' name, so renaming a field changes the message the service receives.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ID_Centro As String
        
        ''' <summary>
        ''' Goes out as set by the caller; the flat client overload fills it from its ByRef sError
        ''' argument.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        ''' <summary>
        ''' Lets the client create an empty request and assign the fields one by one, which is what
        ''' the flat overloads in Service1Client do.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Fills both members at once. The parameter names hide the fields, so Me is needed to
        ''' reach them.
        ''' </summary>
        Public Sub New(ByVal ID_Centro As String, ByVal sError As String)
            MyBase.New
            Me.ID_Centro = ID_Centro
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of GetImpostazioni: the String result at Order 0 and the returned error text at Order
    ''' 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="GetImpostazioniResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class GetImpostazioniResponse
        
        ''' <summary>
        ''' Value returned by the flat GetImpostazioni overload.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public GetImpostazioniResult As String
        
        ''' <summary>
        ''' The flat overload copies this into the caller's ByRef sError, replacing whatever the
        ''' caller passed in.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal GetImpostazioniResult As String, ByVal sError As String)
            MyBase.New
            Me.GetImpostazioniResult = GetImpostazioniResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for Stato_Terminali with four body members in this order: ID_Centro (0),
    ''' TipoDispositivo (1), jsonString (2) and sError (3).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Stato_Terminali", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Stato_TerminaliRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ID_Centro As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public TipoDispositivo As Integer
        
        ''' <summary>
        ''' Sent as a plain string element; nothing on the client side parses or checks its content.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public jsonString As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ID_Centro As String, ByVal TipoDispositivo As Integer, ByVal jsonString As String, ByVal sError As String)
            MyBase.New
            Me.ID_Centro = ID_Centro
            Me.TipoDispositivo = TipoDispositivo
            Me.jsonString = jsonString
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of Stato_Terminali. Its result is an Integer, unlike the String result of
    ''' GetImpostazioni.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Stato_TerminaliResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Stato_TerminaliResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Stato_TerminaliResult As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Stato_TerminaliResult As Integer, ByVal sError As String)
            MyBase.New
            Me.Stato_TerminaliResult = Stato_TerminaliResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for Timer_Terminali. Besides ID_Centro and TipoDispositivo, it carries op and the
    ''' String array Lista_Lettori, with sError last at Order 4.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Timer_Terminali", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Timer_TerminaliRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ID_Centro As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public op As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public TipoDispositivo As Integer
        
        ''' <summary>
        ''' The only array member among these messages; each String in it is serialized as its own
        ''' element inside this member.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public Lista_Lettori() As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ID_Centro As String, ByVal op As Integer, ByVal TipoDispositivo As Integer, ByVal Lista_Lettori() As String, ByVal sError As String)
            MyBase.New
            Me.ID_Centro = ID_Centro
            Me.op = op
            Me.TipoDispositivo = TipoDispositivo
            Me.Lista_Lettori = Lista_Lettori
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of Timer_Terminali. Its result is a String, while Stato_Terminali,
    ''' Aggiorna_Stato_Terminali, Elabora_Messaggi and Sblocco_Semaforo all return Integer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Timer_TerminaliResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Timer_TerminaliResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Timer_TerminaliResult As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Timer_TerminaliResult As String, ByVal sError As String)
            MyBase.New
            Me.Timer_TerminaliResult = Timer_TerminaliResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for Aggiorna_Stato_Terminali with six members in order: ID_Centro, op, ID_Riga,
    ''' Codice_Tessera, Indirizzo and sError.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Aggiorna_Stato_Terminali", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Aggiorna_Stato_TerminaliRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ID_Centro As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public op As Integer
        
        ''' <summary>
        ''' ID_Riga is a Long, the only 64-bit member in these messages, so values beyond the
        ''' Integer range, such as 3000000000, still fit.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public ID_Riga As Long
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public Codice_Tessera As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
        Public Indirizzo As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ID_Centro As String, ByVal op As Integer, ByVal ID_Riga As Long, ByVal Codice_Tessera As String, ByVal Indirizzo As Integer, ByVal sError As String)
            MyBase.New
            Me.ID_Centro = ID_Centro
            Me.op = op
            Me.ID_Riga = ID_Riga
            Me.Codice_Tessera = Codice_Tessera
            Me.Indirizzo = Indirizzo
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of Aggiorna_Stato_Terminali: an Integer result and the returned error text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Aggiorna_Stato_TerminaliResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Aggiorna_Stato_TerminaliResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Aggiorna_Stato_TerminaliResult As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Aggiorna_Stato_TerminaliResult As Integer, ByVal sError As String)
            MyBase.New
            Me.Aggiorna_Stato_TerminaliResult = Aggiorna_Stato_TerminaliResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for Elabora_Messaggi with six members in order: ID_Centro, Op, Messaggio, IndTerm,
    ''' TipoDispositivo and sError.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Elabora_Messaggi", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Elabora_MessaggiRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public ID_Centro As String
        
        ''' <summary>
        ''' This field is spelled Op, while the Timer and Aggiorna requests use op. The field name
        ''' becomes the element name, and XML names are case-sensitive, so the spelling must stay
        ''' exactly as it is.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public Op As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public Messaggio As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public IndTerm As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
        Public TipoDispositivo As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal ID_Centro As String, ByVal Op As Integer, ByVal Messaggio As String, ByVal IndTerm As Integer, ByVal TipoDispositivo As Integer, ByVal sError As String)
            MyBase.New
            Me.ID_Centro = ID_Centro
            Me.Op = Op
            Me.Messaggio = Messaggio
            Me.IndTerm = IndTerm
            Me.TipoDispositivo = TipoDispositivo
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of Elabora_Messaggi: an Integer result and the returned error text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Elabora_MessaggiResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Elabora_MessaggiResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Elabora_MessaggiResult As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Elabora_MessaggiResult As Integer, ByVal sError As String)
            MyBase.New
            Me.Elabora_MessaggiResult = Elabora_MessaggiResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Request for Sblocco_Semaforo. It carries only sError, at Order 0, and no ID_Centro.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Sblocco_Semaforo", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Sblocco_SemaforoRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal sError As String)
            MyBase.New
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of Sblocco_Semaforo: an Integer result and the returned error text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Sblocco_SemaforoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class Sblocco_SemaforoResponse
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public Sblocco_SemaforoResult As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sError As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal Sblocco_SemaforoResult As Integer, ByVal sError As String)
            MyBase.New
            Me.Sblocco_SemaforoResult = Sblocco_SemaforoResult
            Me.sError = sError
        End Sub
    End Class
    
    ''' <summary>
    ''' Proxy for IService1 built on ClientBase, which creates and holds the channel. Every member
    ''' forwards to MyBase.Channel, so each call is one request and reply with the service. Any
    ''' failure in transport or on the service side comes back as an exception from that call
    ''' instead of a return value.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class Service1Client
        Inherits System.ServiceModel.ClientBase(Of BrineTec.ServRefBrineTec.IService1)
        Implements BrineTec.ServRefBrineTec.IService1
        
        ''' <summary>
        ''' Takes the endpoint for IService1 from the application configuration. ClientBase throws
        ''' when it cannot choose a single configured endpoint for the contract.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Chooses the endpoint element with this name from the configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Uses the named configuration but replaces its address with the given string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but the address is already an EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Takes both binding and address from code, so no endpoint configuration is read.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Plain operation without a message contract: the Integer goes out as a parameter and the
        ''' String reply is returned unchanged.
        ''' </summary>
        Public Function GetData(ByVal value As Integer) As String Implements BrineTec.ServRefBrineTec.IService1.GetData
            Return MyBase.Channel.GetData(value)
        End Function
        
        ''' <summary>
        ''' Task-based form of GetData. It uses the same channel and completes when the reply
        ''' arrives.
        ''' </summary>
        Public Function GetDataAsync(ByVal value As Integer) As System.Threading.Tasks.Task(Of String) Implements BrineTec.ServRefBrineTec.IService1.GetDataAsync
            Return MyBase.Channel.GetDataAsync(value)
        End Function
        
        ''' <summary>
        ''' Sends and receives a CompositeType, so unknown elements kept in its ExtensionData go
        ''' back to the service with it.
        ''' </summary>
        Public Function GetDataUsingDataContract(ByVal composite As BrineTec.ServRefBrineTec.CompositeType) As BrineTec.ServRefBrineTec.CompositeType Implements BrineTec.ServRefBrineTec.IService1.GetDataUsingDataContract
            Return MyBase.Channel.GetDataUsingDataContract(composite)
        End Function
        
        Public Function GetDataUsingDataContractAsync(ByVal composite As BrineTec.ServRefBrineTec.CompositeType) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.CompositeType) Implements BrineTec.ServRefBrineTec.IService1.GetDataUsingDataContractAsync
            Return MyBase.Channel.GetDataUsingDataContractAsync(composite)
        End Function
        
        ''' <summary>
        ''' Request-object form that implements the interface member. EditorBrowsable(Advanced)
        ''' hides it from code completion in favor of the flat overload below, but it can still be
        ''' called and gives the whole Response.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function GetImpostazioni(ByVal request As BrineTec.ServRefBrineTec.GetImpostazioniRequest) As BrineTec.ServRefBrineTec.GetImpostazioniResponse Implements BrineTec.ServRefBrineTec.IService1.GetImpostazioni
            Return MyBase.Channel.GetImpostazioni(request)
        End Function
        
        ''' <summary>
        ''' Flat form: packs the arguments into a GetImpostazioniRequest and sends it. It then
        ''' writes the reply's sError back into the caller's variable and returns
        ''' GetImpostazioniResult.
        ''' </summary>
        Public Function GetImpostazioni(ByVal ID_Centro As String, ByRef sError As String) As String
            Dim inValue As BrineTec.ServRefBrineTec.GetImpostazioniRequest = New BrineTec.ServRefBrineTec.GetImpostazioniRequest()
            inValue.ID_Centro = ID_Centro
            inValue.sError = sError
            ' Calling through an IService1 reference reaches the request-object member above, not
            ' this overload of the same name.
            Dim retVal As BrineTec.ServRefBrineTec.GetImpostazioniResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).GetImpostazioni(inValue)
            ' If the call throws, this line never runs, so the caller's sError keeps the value it
            ' passed in.
            sError = retVal.sError
            Return retVal.GetImpostazioniResult
        End Function
        
        ''' <summary>
        ''' The Async form exists only with a request object. The caller reads both the result and
        ''' sError from the Response the task yields.
        ''' </summary>
        Public Function GetImpostazioniAsync(ByVal request As BrineTec.ServRefBrineTec.GetImpostazioniRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.GetImpostazioniResponse) Implements BrineTec.ServRefBrineTec.IService1.GetImpostazioniAsync
            Return MyBase.Channel.GetImpostazioniAsync(request)
        End Function
        
        ''' <summary>
        ''' Hidden request-object form for Stato_Terminali; it follows the same pattern as
        ''' GetImpostazioni.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Stato_Terminali(ByVal request As BrineTec.ServRefBrineTec.Stato_TerminaliRequest) As BrineTec.ServRefBrineTec.Stato_TerminaliResponse Implements BrineTec.ServRefBrineTec.IService1.Stato_Terminali
            Return MyBase.Channel.Stato_Terminali(request)
        End Function
        
        ''' <summary>
        ''' Flat form for Stato_Terminali: it fills four request fields and returns the Integer
        ''' result.
        ''' </summary>
        Public Function Stato_Terminali(ByVal ID_Centro As String, ByVal TipoDispositivo As Integer, ByVal jsonString As String, ByRef sError As String) As Integer
            Dim inValue As BrineTec.ServRefBrineTec.Stato_TerminaliRequest = New BrineTec.ServRefBrineTec.Stato_TerminaliRequest()
            inValue.ID_Centro = ID_Centro
            inValue.TipoDispositivo = TipoDispositivo
            inValue.jsonString = jsonString
            inValue.sError = sError
            ' sError goes out in the request and comes back in the response, so the ByRef argument
            ' serves as both input and output.
            Dim retVal As BrineTec.ServRefBrineTec.Stato_TerminaliResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).Stato_Terminali(inValue)
            sError = retVal.sError
            Return retVal.Stato_TerminaliResult
        End Function
        
        ''' <summary>
        ''' Async form of Stato_Terminali; sError must be read from the returned Response.
        ''' </summary>
        Public Function Stato_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Stato_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Stato_TerminaliResponse) Implements BrineTec.ServRefBrineTec.IService1.Stato_TerminaliAsync
            Return MyBase.Channel.Stato_TerminaliAsync(request)
        End Function
        
        ''' <summary>
        ''' Hidden request-object form for Timer_Terminali.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Timer_Terminali(ByVal request As BrineTec.ServRefBrineTec.Timer_TerminaliRequest) As BrineTec.ServRefBrineTec.Timer_TerminaliResponse Implements BrineTec.ServRefBrineTec.IService1.Timer_Terminali
            Return MyBase.Channel.Timer_Terminali(request)
        End Function
        
        ''' <summary>
        ''' Flat form for Timer_Terminali: it fills five request fields and returns the String
        ''' result.
        ''' </summary>
        Public Function Timer_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal TipoDispositivo As Integer, ByVal Lista_Lettori() As String, ByRef sError As String) As String
            Dim inValue As BrineTec.ServRefBrineTec.Timer_TerminaliRequest = New BrineTec.ServRefBrineTec.Timer_TerminaliRequest()
            inValue.ID_Centro = ID_Centro
            inValue.op = op
            inValue.TipoDispositivo = TipoDispositivo
            ' Assigning an array stores a reference, not a copy. The request therefore sends the
            ' caller's elements as they stand when the call is made.
            inValue.Lista_Lettori = Lista_Lettori
            inValue.sError = sError
            Dim retVal As BrineTec.ServRefBrineTec.Timer_TerminaliResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).Timer_Terminali(inValue)
            sError = retVal.sError
            Return retVal.Timer_TerminaliResult
        End Function
        
        ''' <summary>
        ''' Async form of Timer_Terminali; the result and sError come from the returned Response.
        ''' </summary>
        Public Function Timer_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Timer_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Timer_TerminaliResponse) Implements BrineTec.ServRefBrineTec.IService1.Timer_TerminaliAsync
            Return MyBase.Channel.Timer_TerminaliAsync(request)
        End Function
        
        ''' <summary>
        ''' Hidden request-object form for Aggiorna_Stato_Terminali.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Aggiorna_Stato_Terminali(ByVal request As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest) As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliResponse Implements BrineTec.ServRefBrineTec.IService1.Aggiorna_Stato_Terminali
            Return MyBase.Channel.Aggiorna_Stato_Terminali(request)
        End Function
        
        ''' <summary>
        ''' Flat form for Aggiorna_Stato_Terminali: it fills six request fields and returns the
        ''' Integer result.
        ''' </summary>
        Public Function Aggiorna_Stato_Terminali(ByVal ID_Centro As String, ByVal op As Integer, ByVal ID_Riga As Long, ByVal Codice_Tessera As String, ByVal Indirizzo As Integer, ByRef sError As String) As Integer
            Dim inValue As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest = New BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest()
            inValue.ID_Centro = ID_Centro
            inValue.op = op
            ' ID_Riga keeps its Long width all the way into the message.
            inValue.ID_Riga = ID_Riga
            inValue.Codice_Tessera = Codice_Tessera
            inValue.Indirizzo = Indirizzo
            inValue.sError = sError
            Dim retVal As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).Aggiorna_Stato_Terminali(inValue)
            sError = retVal.sError
            Return retVal.Aggiorna_Stato_TerminaliResult
        End Function
        
        ''' <summary>
        ''' Async form of Aggiorna_Stato_Terminali; sError must be read from the returned Response.
        ''' </summary>
        Public Function Aggiorna_Stato_TerminaliAsync(ByVal request As BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Aggiorna_Stato_TerminaliResponse) Implements BrineTec.ServRefBrineTec.IService1.Aggiorna_Stato_TerminaliAsync
            Return MyBase.Channel.Aggiorna_Stato_TerminaliAsync(request)
        End Function
        
        ''' <summary>
        ''' Sends Message and IndTerm as plain parameters without a message contract. There is no
        ''' sError to copy back, so failures arrive only as exceptions.
        ''' </summary>
        Public Function Elabora_Messaggi_Test(ByVal Message As String, ByVal IndTerm As Integer) As String Implements BrineTec.ServRefBrineTec.IService1.Elabora_Messaggi_Test
            Return MyBase.Channel.Elabora_Messaggi_Test(Message, IndTerm)
        End Function
        
        Public Function Elabora_Messaggi_TestAsync(ByVal Message As String, ByVal IndTerm As Integer) As System.Threading.Tasks.Task(Of String) Implements BrineTec.ServRefBrineTec.IService1.Elabora_Messaggi_TestAsync
            Return MyBase.Channel.Elabora_Messaggi_TestAsync(Message, IndTerm)
        End Function
        
        ''' <summary>
        ''' Hidden request-object form for Elabora_Messaggi.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Elabora_Messaggi(ByVal request As BrineTec.ServRefBrineTec.Elabora_MessaggiRequest) As BrineTec.ServRefBrineTec.Elabora_MessaggiResponse Implements BrineTec.ServRefBrineTec.IService1.Elabora_Messaggi
            Return MyBase.Channel.Elabora_Messaggi(request)
        End Function
        
        ''' <summary>
        ''' Flat form for Elabora_Messaggi: it fills six request fields and returns the Integer
        ''' result.
        ''' </summary>
        Public Function Elabora_Messaggi(ByVal ID_Centro As String, ByVal Op As Integer, ByVal Messaggio As String, ByVal IndTerm As Integer, ByVal TipoDispositivo As Integer, ByRef sError As String) As Integer
            Dim inValue As BrineTec.ServRefBrineTec.Elabora_MessaggiRequest = New BrineTec.ServRefBrineTec.Elabora_MessaggiRequest()
            inValue.ID_Centro = ID_Centro
            ' Assigns to the capitalized Op field of Elabora_MessaggiRequest.
            inValue.Op = Op
            inValue.Messaggio = Messaggio
            inValue.IndTerm = IndTerm
            inValue.TipoDispositivo = TipoDispositivo
            inValue.sError = sError
            Dim retVal As BrineTec.ServRefBrineTec.Elabora_MessaggiResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).Elabora_Messaggi(inValue)
            sError = retVal.sError
            Return retVal.Elabora_MessaggiResult
        End Function
        
        ''' <summary>
        ''' Async form of Elabora_Messaggi; sError must be read from the returned Response.
        ''' </summary>
        Public Function Elabora_MessaggiAsync(ByVal request As BrineTec.ServRefBrineTec.Elabora_MessaggiRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Elabora_MessaggiResponse) Implements BrineTec.ServRefBrineTec.IService1.Elabora_MessaggiAsync
            Return MyBase.Channel.Elabora_MessaggiAsync(request)
        End Function
        
        ''' <summary>
        ''' Takes no arguments and returns the service's String reply. A transport failure throws
        ''' here, as in any other call.
        ''' </summary>
        Public Function Check_Connection() As String Implements BrineTec.ServRefBrineTec.IService1.Check_Connection
            Return MyBase.Channel.Check_Connection
        End Function
        
        Public Function Check_ConnectionAsync() As System.Threading.Tasks.Task(Of String) Implements BrineTec.ServRefBrineTec.IService1.Check_ConnectionAsync
            Return MyBase.Channel.Check_ConnectionAsync
        End Function
        
        ''' <summary>
        ''' Implements the interface member Sblocco_Semaforo under a different name, which leaves
        ''' the plain name free for the flat overload below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function ServRefBrineTec_IService1_Sblocco_Semaforo(ByVal request As BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest) As BrineTec.ServRefBrineTec.Sblocco_SemaforoResponse Implements BrineTec.ServRefBrineTec.IService1.Sblocco_Semaforo
            Return MyBase.Channel.Sblocco_Semaforo(request)
        End Function
        
        ''' <summary>
        ''' Flat form whose only argument is sError; it returns the Integer result and writes the
        ''' returned error text back.
        ''' </summary>
        Public Function Sblocco_Semaforo(ByRef sError As String) As Integer
            Dim inValue As BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest = New BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest()
            inValue.sError = sError
            ' The cast to IService1 is how this overload reaches the renamed implementation above.
            Dim retVal As BrineTec.ServRefBrineTec.Sblocco_SemaforoResponse = CType(Me,BrineTec.ServRefBrineTec.IService1).Sblocco_Semaforo(inValue)
            sError = retVal.sError
            Return retVal.Sblocco_SemaforoResult
        End Function
        
        ''' <summary>
        ''' Async form of Sblocco_Semaforo; sError must be read from the returned Response.
        ''' </summary>
        Public Function Sblocco_SemaforoAsync(ByVal request As BrineTec.ServRefBrineTec.Sblocco_SemaforoRequest) As System.Threading.Tasks.Task(Of BrineTec.ServRefBrineTec.Sblocco_SemaforoResponse) Implements BrineTec.ServRefBrineTec.IService1.Sblocco_SemaforoAsync
            Return MyBase.Channel.Sblocco_SemaforoAsync(request)
        End Function
    End Class
End Namespace
