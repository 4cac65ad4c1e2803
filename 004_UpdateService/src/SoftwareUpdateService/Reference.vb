Option Strict On
Option Explicit On


Namespace SoftwareUpdateService
    
    ''' <summary>
    ''' Service contract for the update web service. ConfigurationName is the contract name that
    ''' endpoint entries in the application config must name. Every operation takes the same first
    ''' three arguments: the token, the numeric software type and the machine identifier. Replies
    ''' are plain data objects with a Success flag and a Message, which callers check instead of
    ''' relying on faults for business errors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="SoftwareUpdateService.ISoftwareUpdateService")>  _
    Public Interface ISoftwareUpdateService
        
        ''' <summary>
        ''' Action and ReplyAction must match the server's operation exactly, or calls fail. Version
        ''' is the caller's current four-part version, and the reply's File carries the archive.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISoftwareUpdateService/CheckForUpdate", ReplyAction:="http://tempuri.org/ISoftwareUpdateService/CheckForUpdateResponse")>  _
        Function CheckForUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As UpdateService.SoftwareUpdateService.wsUpdateResponse
        
        ''' <summary>
        ''' The reply's Operation is the last completed step, which Service1 reads as an
        ''' UpdateStatus value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISoftwareUpdateService/GetCurrentOperation", ReplyAction:="http://tempuri.org/ISoftwareUpdateService/GetCurrentOperationResponse")>  _
        Function GetCurrentOperation(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String) As UpdateService.SoftwareUpdateService.wsUpdateGetOperationResponse
        
        ''' <summary>
        ''' Operation is the step just finished; Service1 sends UpdateDownloaded, PreUpdateScript,
        ''' PostUpdateScript or UpdateFailed.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISoftwareUpdateService/OperationComplete", ReplyAction:="http://tempuri.org/ISoftwareUpdateService/OperationCompleteResponse")>  _
        Function OperationComplete(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Operation As Integer) As UpdateService.SoftwareUpdateService.wsUpdateOperationCompleteReponse
        
        ''' <summary>
        ''' Reports the version now installed; Service1 does not read the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISoftwareUpdateService/VerifyUpdate", ReplyAction:="http://tempuri.org/ISoftwareUpdateService/VerifyUpdateResponse")>  _
        Function VerifyUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As UpdateService.SoftwareUpdateService.wsUpdateVerificationReponse
    End Interface
    
    ''' <summary>
    ''' Reply of OperationComplete. The data contract Name and Namespace must match the server's
    ''' type exactly, spelling included, or the reply does not deserialize into this type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="wsUpdateOperationCompleteReponse", [Namespace]:="http://schemas.datacontract.org/2004/07/Services")>  _
    Public Class wsUpdateOperationCompleteReponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members the server sends that this type does not declare, so they survive a round
        ''' trip. NonSerialized keeps it out of binary serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept data without this member, leaving it
        ''' Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        ''' <summary>
        ''' Left False when absent, which Service1 treats as a failed call.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SuccessField As Boolean
        
        ''' <summary>
        ''' Hidden from property grids; the data contract serializer fills it during
        ''' deserialization.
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
        ''' Change is detected by reference, so a different string with the same text still raises
        ''' PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Compared by value, so assigning the current value raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Success() As Boolean
            Get
                Return Me.SuccessField
            End Get
            Set
                If (Me.SuccessField.Equals(value) <> true) Then
                    Me.SuccessField = value
                    Me.RaisePropertyChanged("Success")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised by the setters with the property name; with no handler attached, RaiseEvent does
        ''' nothing.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so derived types can raise the event. The names passed are literal strings
        ''' that must match the property names for listeners to react.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of VerifyUpdate, with the same Message and Success members and the same contract
    ''' naming rules as the OperationComplete reply.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="wsUpdateVerificationReponse", [Namespace]:="http://schemas.datacontract.org/2004/07/Services")>  _
    Public Class wsUpdateVerificationReponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Keeps undeclared members from the server for a round trip and is excluded from binary
        ''' serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' If the reply omits it, the field stays Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        ''' <summary>
        ''' If the reply omits it, the field stays False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SuccessField As Boolean
        
        ''' <summary>
        ''' Filled by the serializer and not shown in designers.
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
        ''' Reference comparison, so equal text in a new string still counts as a change.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Value comparison, so only a real change raises the event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Success() As Boolean
            Get
                Return Me.SuccessField
            End Get
            Set
                If (Me.SuccessField.Equals(value) <> true) Then
                    Me.SuccessField = value
                    Me.RaisePropertyChanged("Success")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With no subscriber, raising it has no effect.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Names passed in must match the property names for bound listeners.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of CheckForUpdate. File holds the update archive; Service1 treats an empty array as
    ''' already up to date and otherwise unpacks it into its temp folder.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="wsUpdateResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/Services")>  _
    Public Class wsUpdateResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' The whole archive arrives in memory as one array.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FileField As Byte()
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SuccessField As Boolean
        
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
        ''' Compared by reference, so a new array with identical bytes raises PropertyChanged.
        ''' Changing bytes inside the current array raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property File() As Byte()
            Get
                Return Me.FileField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FileField, value) <> true) Then
                    Me.FileField = value
                    Me.RaisePropertyChanged("File")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Service1 puts this text into its exception when Success is False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Decides whether Service1 looks at File or throws.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Success() As Boolean
            Get
                Return Me.SuccessField
            End Get
            Set
                If (Me.SuccessField.Equals(value) <> true) Then
                    Me.SuccessField = value
                    Me.RaisePropertyChanged("Success")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply of GetCurrentOperation; its Operation integers match the values of
    ''' Service1.UpdateStatus.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="wsUpdateGetOperationResponse", [Namespace]:="http://schemas.datacontract.org/2004/07/Services")>  _
    Public Class wsUpdateGetOperationResponse
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Service1 logs a non-empty message when no step is pending and keeps polling every 30
        ''' seconds.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        ''' <summary>
        ''' Left 0 when absent, which Service1 reads as Idle.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OperationField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SuccessField As Boolean
        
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
        Public Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Value comparison, so repeating the same operation number raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Operation() As Integer
            Get
                Return Me.OperationField
            End Get
            Set
                If (Me.OperationField.Equals(value) <> true) Then
                    Me.OperationField = value
                    Me.RaisePropertyChanged("Operation")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' False makes Service1 throw with the Message text.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Success() As Boolean
            Get
                Return Me.SuccessField
            End Get
            Set
                If (Me.SuccessField.Equals(value) <> true) Then
                    Me.SuccessField = value
                    Me.RaisePropertyChanged("Success")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Client proxy for the contract. ClientBase builds the channel from the chosen endpoint, and
    ''' each method forwards its arguments to it unchanged. Calls block until the reply arrives, and
    ''' transport failures or timeouts throw instead of returning Success False.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class SoftwareUpdateServiceClient
        Inherits System.ServiceModel.ClientBase(Of UpdateService.SoftwareUpdateService.ISoftwareUpdateService)
        Implements UpdateService.SoftwareUpdateService.ISoftwareUpdateService
        
        ''' <summary>
        ''' Uses the one endpoint in the config for this contract; ClientBase throws if there is
        ''' none or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the endpoint by name; Service1 passes "WSHttpBinding_ISoftwareUpdateService".
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes the binding from the named endpoint and the address from the string.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as above, with the address given as an EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Binding and address come entirely from code, so no config entry is needed.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Blocks the timer tick that made the call until the reply arrives or the call times out.
        ''' </summary>
        Public Function CheckForUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As UpdateService.SoftwareUpdateService.wsUpdateResponse Implements UpdateService.SoftwareUpdateService.ISoftwareUpdateService.CheckForUpdate
            Return MyBase.Channel.CheckForUpdate(Token, Type, Identifier, Version)
        End Function
        
        ''' <summary>
        ''' A transport failure throws here rather than returning a reply with Success False.
        ''' </summary>
        Public Function GetCurrentOperation(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String) As UpdateService.SoftwareUpdateService.wsUpdateGetOperationResponse Implements UpdateService.SoftwareUpdateService.ISoftwareUpdateService.GetCurrentOperation
            Return MyBase.Channel.GetCurrentOperation(Token, Type, Identifier)
        End Function
        
        ''' <summary>
        ''' The operation number is sent as is; nothing on this side checks it against UpdateStatus.
        ''' </summary>
        Public Function OperationComplete(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Operation As Integer) As UpdateService.SoftwareUpdateService.wsUpdateOperationCompleteReponse Implements UpdateService.SoftwareUpdateService.ISoftwareUpdateService.OperationComplete
            Return MyBase.Channel.OperationComplete(Token, Type, Identifier, Operation)
        End Function
        
        ''' <summary>
        ''' Forwarded unchanged; Service1 discards the reply.
        ''' </summary>
        Public Function VerifyUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As UpdateService.SoftwareUpdateService.wsUpdateVerificationReponse Implements UpdateService.SoftwareUpdateService.ISoftwareUpdateService.VerifyUpdate
            Return MyBase.Channel.VerifyUpdate(Token, Type, Identifier, Version)
        End Function
    End Class
End Namespace
