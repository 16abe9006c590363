Imports System
Imports System.Runtime.Serialization

Namespace JalnoVikERPInterfaceWebService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="JalnoVikERPInterfaceWebService.ERPProperty", [Namespace]:="http://schemas.datacontract.org/2004/07/JalnoVikERPInterfaceService"),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class JalnoVikERPInterfaceWebServiceERPProperty
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds data members in received messages that this contract does not declare, so they are
        ''' written back out when the object is sent again. NonSerialized keeps this field out of
        ''' binary serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Backing fields for the three data members. The serialized member names come from the
        ''' property names, not from these fields.
        ''' </summary>
        Private ColumnNameFieldField As String
        
        Private displayNameFieldField As String
        
        Private internalNameFieldField As String
        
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
        ''' IsRequired makes deserialization fail if a message lacks this member.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property ColumnNameField() As String
            Get
                Return Me.ColumnNameFieldField
            End Get
            Set
                ' The check compares references, not contents. An equal but separate string
                ' instance still raises PropertyChanged, while assigning the same instance, or
                ' Nothing over Nothing, raises nothing.
                If (Object.ReferenceEquals(Me.ColumnNameFieldField, value) <> true) Then
                    Me.ColumnNameFieldField = value
                    Me.RaisePropertyChanged("ColumnNameField")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required and change-notified the same way as ColumnNameField.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property displayNameField() As String
            Get
                Return Me.displayNameFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.displayNameFieldField, value) <> true) Then
                    Me.displayNameFieldField = value
                    Me.RaisePropertyChanged("displayNameField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property internalNameField() As String
            Get
                Return Me.internalNameFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.internalNameFieldField, value) <> true) Then
                    Me.internalNameFieldField = value
                    Me.RaisePropertyChanged("internalNameField")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Visual Basic backs this event with the hidden PropertyChangedEvent field that
        ''' RaisePropertyChanged reads.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate first means a handler removed by another thread between the
            ' check and the call cannot leave a Nothing to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class JalnoVikERPInterfaceWebServiceClient
        Inherits System.ServiceModel.ClientBase(Of TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService)
        Implements TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService
        
        ''' <summary>
        ''' Takes the endpoint from the application configuration. The overloads below choose a
        ''' named endpoint, replace its address, or, given a binding and an address, need no
        ''' configuration at all.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' endpointConfigurationName must match the name of a client endpoint in configuration, or
        ''' construction fails.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Every operation forwards to the channel and waits for the reply. Service faults and
        ''' transport failures surface as exceptions from the call, and the channel opens on first
        ''' use if it is not already open.
        ''' </summary>
        Public Function GetProperiesValues(ByVal strModelCodes() As String) As System.Data.DataTable Implements TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService.GetProperiesValues
            Return MyBase.Channel.GetProperiesValues(strModelCodes)
        End Function
        
        ''' <summary>
        ''' Returns the service's verdict for the given password, and nothing is cached on the
        ''' client.
        ''' </summary>
        Public Function isValidUser(ByVal password As String) As Boolean Implements TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService.isValidUser
            Return MyBase.Channel.isValidUser(password)
        End Function
        
        ''' <summary>
        ''' The service returns an array of ERPProperty records, and the client adds no filtering or
        ''' ordering.
        ''' </summary>
        Public Function GetPropertiesList() As TalsaLix.JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceERPProperty() Implements TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService.GetPropertiesList
            Return MyBase.Channel.GetPropertiesList
        End Function
        
        ''' <summary>
        ''' Unlike GetProperiesValues, this operation takes one string rather than an array.
        ''' </summary>
        Public Function GetMatchingModelCodes(ByVal strModelCodes As String) As System.Data.DataTable Implements TalsaLix.JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService.GetMatchingModelCodes
            Return MyBase.Channel.GetMatchingModelCodes(strModelCodes)
        End Function
    End Class
End Namespace
