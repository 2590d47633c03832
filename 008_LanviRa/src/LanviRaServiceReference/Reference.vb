' Client-side access to a remote printing service built on WCF. Two data-contract classes carry
' the data: PrintingInfoType holds one print entry with a command, a numeric ID and a nested
' PrinterInfoType describing the printer. The IService1 interface declares the operations, and
' Service1Client forwards every call through its ClientBase channel to the endpoint. Callers build
' a client, fetch arrays of PrintingInfoType with the Get methods, and report status with the
' SetPrintingStatus methods, each of which returns the service's Boolean reply. Every operation
' has a blocking form and a Task-returning form that share one message action.
Option Strict On
Option Explicit On


Namespace LanviRaServiceReference
    
    ''' <summary>
    ''' One print entry as it arrives from the service. The Name and Namespace in the DataContract
    ''' attribute set the XML element names the serializer matches against, so changing either stops
    ''' incoming messages from filling this class.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PrintingInfoType", [Namespace]:="http://schemas.datacontract.org/2004/07/Wcf_LanviRa"),  _
     System.SerializableAttribute()>  _
    Public Class PrintingInfoType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML elements the contract does not declare, so a read-modify-write round trip
        ''' keeps them. NonSerialized keeps this field out of the binary formatter, which
        ''' SerializableAttribute on the class also enables.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets the binary formatter accept serialized data that lacks this field,
        ''' leaving it at its default instead of failing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterInfoField As PrinterInfoType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrintingCommandField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrintingIDField As Long
        
        ''' <summary>
        ''' The DataContractSerializer fills this on read with unknown elements and writes them back
        ''' on write. Browsable(false) keeps it out of property grids.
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterInfo() As PrinterInfoType
            Get
                Return Me.PrinterInfoField
            End Get
            Set
                ' Strings are compared by reference, not content. Assigning an equal string held
                ' in a different instance still stores it and raises PropertyChanged, while
                ' reassigning the same instance, or Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.PrinterInfoField, value) <> true) Then
                    Me.PrinterInfoField = value
                    Me.RaisePropertyChanged("PrinterInfo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrintingCommand() As String
            Get
                Return Me.PrintingCommandField
            End Get
            Set
                ' Same reference test as PrinterInfo, so an equal but separate command string
                ' still counts as a change.
                If (Object.ReferenceEquals(Me.PrintingCommandField, value) <> true) Then
                    Me.PrintingCommandField = value
                    Me.RaisePropertyChanged("PrintingCommand")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrintingID() As Long
            Get
                Return Me.PrintingIDField
            End Get
            Set
                ' Long is compared by value. For example, setting 42 when 42 is already stored
                ' leaves the field alone and raises no event.
                If (Me.PrintingIDField.Equals(value) <> true) Then
                    Me.PrintingIDField = value
                    Me.RaisePropertyChanged("PrintingID")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Copies the event's backing delegate, PropertyChangedEvent, which VB declares implicitly,
        ''' into a local before the null test. A handler removed on another thread between the test
        ''' and the call then cannot lead to invoking Nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Printer settings carried inside each PrintingInfoType: FTP connection strings, a work path,
    ''' a COM port, and numeric number and type codes. It follows the same contract,
    ''' change-notification and version-tolerance rules as PrintingInfoType.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PrinterInfoType", [Namespace]:="http://schemas.datacontract.org/2004/07/Wcf_LanviRa"),  _
     System.SerializableAttribute()>  _
    Public Class PrinterInfoType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterAddressFtpField As String
        
        ''' <summary>
        ''' When the message omits this element, the Integer stays at 0, as do PrinterNumber and
        ''' PrinterType.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterCOMPortField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterDescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterNumberField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterPwdFtpField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterTypeField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterUserFtpField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrinterWorkPathField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterAddressFtp() As String
            Get
                Return Me.PrinterAddressFtpField
            End Get
            Set
                ' Reference comparison, as in PrintingInfoType: an equal string from a new
                ' instance still replaces the field and notifies.
                If (Object.ReferenceEquals(Me.PrinterAddressFtpField, value) <> true) Then
                    Me.PrinterAddressFtpField = value
                    Me.RaisePropertyChanged("PrinterAddressFtp")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterCOMPort() As Integer
            Get
                Return Me.PrinterCOMPortField
            End Get
            Set
                ' Integer value comparison, so reassigning the current port number raises no
                ' event.
                If (Me.PrinterCOMPortField.Equals(value) <> true) Then
                    Me.PrinterCOMPortField = value
                    Me.RaisePropertyChanged("PrinterCOMPort")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterDescription() As String
            Get
                Return Me.PrinterDescriptionField
            End Get
            Set
                ' Description, and the other string members below, all use the reference test
                ' rather than content equality.
                If (Object.ReferenceEquals(Me.PrinterDescriptionField, value) <> true) Then
                    Me.PrinterDescriptionField = value
                    Me.RaisePropertyChanged("PrinterDescription")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterNumber() As Integer
            Get
                Return Me.PrinterNumberField
            End Get
            Set
                ' Value comparison, so only a different number raises PropertyChanged.
                If (Me.PrinterNumberField.Equals(value) <> true) Then
                    Me.PrinterNumberField = value
                    Me.RaisePropertyChanged("PrinterNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterPwdFtp() As String
            Get
                Return Me.PrinterPwdFtpField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PrinterPwdFtpField, value) <> true) Then
                    Me.PrinterPwdFtpField = value
                    Me.RaisePropertyChanged("PrinterPwdFtp")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterType() As Integer
            Get
                Return Me.PrinterTypeField
            End Get
            Set
                If (Me.PrinterTypeField.Equals(value) <> true) Then
                    Me.PrinterTypeField = value
                    Me.RaisePropertyChanged("PrinterType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterUserFtp() As String
            Get
                Return Me.PrinterUserFtpField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PrinterUserFtpField, value) <> true) Then
                    Me.PrinterUserFtpField = value
                    Me.RaisePropertyChanged("PrinterUserFtp")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PrinterWorkPath() As String
            Get
                Return Me.PrinterWorkPathField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PrinterWorkPathField, value) <> true) Then
                    Me.PrinterWorkPathField = value
                    Me.RaisePropertyChanged("PrinterWorkPath")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same local-copy pattern as in PrintingInfoType; listeners receive this instance as the
        ''' sender and the property name as a plain string.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' ClientBase creates the channel, which opens on first use. Once that channel has faulted it
    ''' cannot carry further calls, so a new client is needed. Every method here passes its
    ''' arguments unchanged to the matching IService1 method on Channel, with no caching or retries.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class Service1Client
        Inherits System.ServiceModel.ClientBase(Of LanviRa.LanviRaServiceReference.IService1)
        Implements LanviRa.LanviRaServiceReference.IService1
        
        ''' <summary>
        ''' Uses the single endpoint configured for the IService1 contract. ClientBase throws
        ''' InvalidOperationException if none or more than one is configured.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks a named endpoint from configuration when several exist for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding of the named endpoint but sends to the given address string instead of
        ''' the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry; binding and address come entirely from the caller.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Blocks until the reply arrives. Service faults and transport errors surface as
        ''' exceptions from Channel, not as an empty result.
        ''' </summary>
        Public Function GetPrintingInfo(ByVal ID_Centro As String, ByVal PcName As String) As LanviRa.LanviRaServiceReference.PrintingInfoType() Implements LanviRa.LanviRaServiceReference.IService1.GetPrintingInfo
            Return MyBase.Channel.GetPrintingInfo(ID_Centro, PcName)
        End Function
        
        ''' <summary>
        ''' Returns at once with a Task. The operation attribute on the interface gives it the same
        ''' action as the blocking form, so the service sees one operation.
        ''' </summary>
        Public Function GetPrintingInfoAsync(ByVal ID_Centro As String, ByVal PcName As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType()) Implements LanviRa.LanviRaServiceReference.IService1.GetPrintingInfoAsync
            Return MyBase.Channel.GetPrintingInfoAsync(ID_Centro, PcName)
        End Function
        
        ''' <summary>
        ''' Identifies the target by a Long key, the same type as PrintingID, together with the new
        ''' integer status and a log message. The Boolean result is whatever the service replies.
        ''' </summary>
        Public Function SetPrintingStatusByID(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal IDKey As Long, ByVal LogMsg As String) As Boolean Implements LanviRa.LanviRaServiceReference.IService1.SetPrintingStatusByID
            Return MyBase.Channel.SetPrintingStatusByID(ID_Centro, PrintingStatus, IDKey, LogMsg)
        End Function
        
        ''' <summary>
        ''' Task-returning counterpart of SetPrintingStatusByID. Awaiting it yields the service's
        ''' Boolean.
        ''' </summary>
        Public Function SetPrintingStatusByIDAsync(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal IDKey As Long, ByVal LogMsg As String) As System.Threading.Tasks.Task(Of Boolean) Implements LanviRa.LanviRaServiceReference.IService1.SetPrintingStatusByIDAsync
            Return MyBase.Channel.SetPrintingStatusByIDAsync(ID_Centro, PrintingStatus, IDKey, LogMsg)
        End Function
        
        ''' <summary>
        ''' Sends both the new status and an old status value instead of a key. What the service
        ''' selects with the old value is decided on its side.
        ''' </summary>
        Public Function SetPrintingStatusByStatus(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal OldPrintingStatus As Integer, ByVal LogMsg As String) As Boolean Implements LanviRa.LanviRaServiceReference.IService1.SetPrintingStatusByStatus
            Return MyBase.Channel.SetPrintingStatusByStatus(ID_Centro, PrintingStatus, OldPrintingStatus, LogMsg)
        End Function
        
        ''' <summary>
        ''' Task-returning counterpart of SetPrintingStatusByStatus with identical arguments.
        ''' </summary>
        Public Function SetPrintingStatusByStatusAsync(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal OldPrintingStatus As Integer, ByVal LogMsg As String) As System.Threading.Tasks.Task(Of Boolean) Implements LanviRa.LanviRaServiceReference.IService1.SetPrintingStatusByStatusAsync
            Return MyBase.Channel.SetPrintingStatusByStatusAsync(ID_Centro, PrintingStatus, OldPrintingStatus, LogMsg)
        End Function
        
        ''' <summary>
        ''' Takes only ID_Centro, unlike GetPrintingInfo and GetLocalPrintingInfo, which also send a
        ''' PC name.
        ''' </summary>
        Public Function GetNetworkPrintingInfo(ByVal ID_Centro As String) As LanviRa.LanviRaServiceReference.PrintingInfoType() Implements LanviRa.LanviRaServiceReference.IService1.GetNetworkPrintingInfo
            Return MyBase.Channel.GetNetworkPrintingInfo(ID_Centro)
        End Function
        
        ''' <summary>
        ''' Task-returning counterpart of GetNetworkPrintingInfo.
        ''' </summary>
        Public Function GetNetworkPrintingInfoAsync(ByVal ID_Centro As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType()) Implements LanviRa.LanviRaServiceReference.IService1.GetNetworkPrintingInfoAsync
            Return MyBase.Channel.GetNetworkPrintingInfoAsync(ID_Centro)
        End Function
        
        ''' <summary>
        ''' Same argument pair as GetPrintingInfo but bound to its own action, so the service runs a
        ''' separate operation for it.
        ''' </summary>
        Public Function GetLocalPrintingInfo(ByVal ID_Centro As String, ByVal PcName As String) As LanviRa.LanviRaServiceReference.PrintingInfoType() Implements LanviRa.LanviRaServiceReference.IService1.GetLocalPrintingInfo
            Return MyBase.Channel.GetLocalPrintingInfo(ID_Centro, PcName)
        End Function
        
        ''' <summary>
        ''' Task-returning counterpart of GetLocalPrintingInfo.
        ''' </summary>
        Public Function GetLocalPrintingInfoAsync(ByVal ID_Centro As String, ByVal PcName As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType()) Implements LanviRa.LanviRaServiceReference.IService1.GetLocalPrintingInfoAsync
            Return MyBase.Channel.GetLocalPrintingInfoAsync(ID_Centro, PcName)
        End Function
    End Class
    
    ''' <summary>
    ''' ConfigurationName must match the contract attribute of the endpoint entries in
    ''' configuration, or the client's constructors find no endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="LanviRaServiceReference.IService1")>  _
    Public Interface IService1
        
        ''' <summary>
        ''' Action and ReplyAction must equal the service's values exactly. The dispatcher routes
        ''' incoming messages by Action, and a mismatch makes the call fail.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetPrintingInfoResponse")>  _
        Function GetPrintingInfo(ByVal ID_Centro As String, ByVal PcName As String) As LanviRa.LanviRaServiceReference.PrintingInfoType()
        
        ''' <summary>
        ''' Sharing the Action with the blocking method lets WCF treat the pair as one operation,
        ''' implemented either way on the client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetPrintingInfoResponse")>  _
        Function GetPrintingInfoAsync(ByVal ID_Centro As String, ByVal PcName As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType())
        
        ''' <summary>
        ''' The parameter names become the XML element names of the request, so renaming one changes
        ''' the message the service receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetPrintingStatusByID", ReplyAction:="http://tempuri.org/IService1/SetPrintingStatusByIDResponse")>  _
        Function SetPrintingStatusByID(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal IDKey As Long, ByVal LogMsg As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetPrintingStatusByID", ReplyAction:="http://tempuri.org/IService1/SetPrintingStatusByIDResponse")>  _
        Function SetPrintingStatusByIDAsync(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal IDKey As Long, ByVal LogMsg As String) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' The old and new status values travel as separate Integer elements in the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetPrintingStatusByStatus", ReplyAction:="http://tempuri.org/IService1/SetPrintingStatusByStatusResponse")>  _
        Function SetPrintingStatusByStatus(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal OldPrintingStatus As Integer, ByVal LogMsg As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetPrintingStatusByStatus", ReplyAction:="http://tempuri.org/IService1/SetPrintingStatusByStatusResponse")>  _
        Function SetPrintingStatusByStatusAsync(ByVal ID_Centro As String, ByVal PrintingStatus As Integer, ByVal OldPrintingStatus As Integer, ByVal LogMsg As String) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' The result array is deserialized into PrintingInfoType objects, including the nested
        ''' PrinterInfoType of each.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetNetworkPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetNetworkPrintingInfoResponse")>  _
        Function GetNetworkPrintingInfo(ByVal ID_Centro As String) As LanviRa.LanviRaServiceReference.PrintingInfoType()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetNetworkPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetNetworkPrintingInfoResponse")>  _
        Function GetNetworkPrintingInfoAsync(ByVal ID_Centro As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType())
        
        ''' <summary>
        ''' Distinct Action from GetPrintingInfo despite the identical signature. The action string,
        ''' not the parameter list, selects the operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetLocalPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetLocalPrintingInfoResponse")>  _
        Function GetLocalPrintingInfo(ByVal ID_Centro As String, ByVal PcName As String) As LanviRa.LanviRaServiceReference.PrintingInfoType()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetLocalPrintingInfo", ReplyAction:="http://tempuri.org/IService1/GetLocalPrintingInfoResponse")>  _
        Function GetLocalPrintingInfoAsync(ByVal ID_Centro As String, ByVal PcName As String) As System.Threading.Tasks.Task(Of LanviRa.LanviRaServiceReference.PrintingInfoType())
        
    End Interface
    
End Namespace
