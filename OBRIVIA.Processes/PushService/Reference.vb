' Client-side contract and proxy for a remote push-message service reached over WCF.
' IAhoraPushServiceFCM describes one operation, SendMessageFCM, in blocking and Task-based forms.
' AhoraPushServiceFCMClient implements both by forwarding the arguments unchanged to the channel
' that ClientBase opens, either from configuration or from a supplied binding and address. Each
' call returns a returnClass, a data contract whose setters raise PropertyChanged only when the
' stored value changes.
Option Strict On
Option Explicit On


Namespace OBRIVIA.PushService
    
    ''' <summary>
    ''' The Name and Namespace in DataContractAttribute must match the service's contract for a
    ''' reply to deserialize into this type. IExtensibleDataObject keeps any members the service
    ''' sends that this type does not declare, so they survive if the object is sent back.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="returnClass", [Namespace]:="http://schemas.datacontract.org/2004/07/AhoraPushService")>  _
    Public Class returnClass
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from binary serialization under SerializableAttribute; data contract
        ''' serialization reaches it through the ExtensionData property instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalFieldAttribute lets binary deserialization succeed when a stream lacks this
        ''' field, leaving it at the default False. The next three fields are marked the same way.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CanSendField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorMsgField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IsSentField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResponseField() As Integer
        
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
        Public Property CanSend() As Boolean
            Get
                Return Me.CanSendField
            End Get
            Set
                ' Boolean setters compare by value, so assigning the current value raises no
                ' event.
                If (Me.CanSendField.Equals(value) <> true) Then
                    Me.CanSendField = value
                    Me.RaisePropertyChanged("CanSend")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorMsg() As String
            Get
                Return Me.ErrorMsgField
            End Get
            Set
                ' Strings are compared by reference here. Assigning an equal string held in a
                ' different instance still raises PropertyChanged, while assigning the same
                ' instance does not.
                If (Object.ReferenceEquals(Me.ErrorMsgField, value) <> true) Then
                    Me.ErrorMsgField = value
                    Me.RaisePropertyChanged("ErrorMsg")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IsSent() As Boolean
            Get
                Return Me.IsSentField
            End Get
            Set
                If (Me.IsSentField.Equals(value) <> true) Then
                    Me.IsSentField = value
                    Me.RaisePropertyChanged("IsSent")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Response() As Integer()
            Get
                Return Me.ResponseField
            End Get
            Set
                ' Also compared by reference: replacing the array raises the event even when the
                ' contents match, but changing elements of the current array in place raises
                ' nothing.
                If (Object.ReferenceEquals(Me.ResponseField, value) <> true) Then
                    Me.ResponseField = value
                    Me.RaisePropertyChanged("Response")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' PropertyChangedEvent is the hidden backing field of the PropertyChanged event.
            ' Copying it to a local first means that a handler removed on another thread between
            ' the test and the call cannot leave a Nothing delegate being invoked.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' ConfigurationName is the contract name that endpoint entries in the configuration file must
    ''' use for the parameterless and name-based client constructors to find them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="PushService.IAhoraPushServiceFCM")>  _
    Public Interface IAhoraPushServiceFCM
        
        ''' <summary>
        ''' Action and ReplyAction set the SOAP action values the service matches on. Renaming the
        ''' method does not change the wire operation as long as these stay the same.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IAhoraPushServiceFCM/SendMessageFCM", ReplyAction:="http://tempuri.org/IAhoraPushServiceFCM/SendMessageFCMResponse")>  _
        Function SendMessageFCM( _
                    ByVal sToken() As String,  _
                    ByVal sPlatform As String,  _
                    ByVal sNotId As String,  _
                    ByVal sTitle As String,  _
                    ByVal sMessage As String,  _
                    ByVal sJavaFunction As String,  _
                    ByVal sCausesSync As Boolean,  _
                    ByVal sPushToken As String,  _
                    ByVal sExpiryTime As Long,  _
                    ByVal sAllUsers As Boolean) As returnClass
        
        ''' <summary>
        ''' Shares the synchronous method's Action, so both methods map to the same service
        ''' operation; the Task form completes when the reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IAhoraPushServiceFCM/SendMessageFCM", ReplyAction:="http://tempuri.org/IAhoraPushServiceFCM/SendMessageFCMResponse")>  _
        Function SendMessageFCMAsync( _
                    ByVal sToken() As String,  _
                    ByVal sPlatform As String,  _
                    ByVal sNotId As String,  _
                    ByVal sTitle As String,  _
                    ByVal sMessage As String,  _
                    ByVal sJavaFunction As String,  _
                    ByVal sCausesSync As Boolean,  _
                    ByVal sPushToken As String,  _
                    ByVal sExpiryTime As Long,  _
                    ByVal sAllUsers As Boolean) As System.Threading.Tasks.Task(Of returnClass)
    End Interface
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class AhoraPushServiceFCMClient
        Inherits System.ServiceModel.ClientBase(Of OBRIVIA.PushService.IAhoraPushServiceFCM)
        Implements OBRIVIA.PushService.IAhoraPushServiceFCM
        
        ''' <summary>
        ''' With no arguments, ClientBase takes the endpoint for this contract from configuration,
        ''' which needs exactly one such endpoint to be defined.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The string address overrides the address of the named configuration endpoint while
        ''' keeping its binding.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Uses no configuration at all; the binding and address come entirely from the caller.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function SendMessageFCM( _
                    ByVal sToken() As String,  _
                    ByVal sPlatform As String,  _
                    ByVal sNotId As String,  _
                    ByVal sTitle As String,  _
                    ByVal sMessage As String,  _
                    ByVal sJavaFunction As String,  _
                    ByVal sCausesSync As Boolean,  _
                    ByVal sPushToken As String,  _
                    ByVal sExpiryTime As Long,  _
                    ByVal sAllUsers As Boolean) As returnClass Implements OBRIVIA.PushService.IAhoraPushServiceFCM.SendMessageFCM
            ' Forwards every argument unchanged to the channel. No checks or conversions happen in
            ' the proxy, so faults and timeouts surface from this call.
            Return MyBase.Channel.SendMessageFCM(sToken, sPlatform, sNotId, sTitle, sMessage, sJavaFunction, sCausesSync, sPushToken, sExpiryTime, _
                        sAllUsers)
        End Function
        
        Public Function SendMessageFCMAsync( _
                    ByVal sToken() As String,  _
                    ByVal sPlatform As String,  _
                    ByVal sNotId As String,  _
                    ByVal sTitle As String,  _
                    ByVal sMessage As String,  _
                    ByVal sJavaFunction As String,  _
                    ByVal sCausesSync As Boolean,  _
                    ByVal sPushToken As String,  _
                    ByVal sExpiryTime As Long,  _
                    ByVal sAllUsers As Boolean) As System.Threading.Tasks.Task(Of returnClass) Implements OBRIVIA.PushService.IAhoraPushServiceFCM.SendMessageFCMAsync
            ' Returns the channel's task directly without awaiting it, so failures of the
            ' operation appear when the caller awaits the task.
            Return MyBase.Channel.SendMessageFCMAsync(sToken, sPlatform, sNotId, sTitle, sMessage, sJavaFunction, sCausesSync, sPushToken, sExpiryTime, _
                        sAllUsers)
        End Function
    End Class
End Namespace
