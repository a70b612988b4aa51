' Defines the pelviRiaLoginObject data contract, which carries an EventObject array, an Integer
' and a WebkeyCacheObject. Each data member is backed by a private field marked optional, so a
' message that lacks the member still deserializes, leaving the field at its default.
' ExtensionData keeps any members this class does not declare, so they survive a round trip. Each
' setter raises PropertyChanged only when the stored value actually changes.
Option Strict On
Option Explicit On

Imports System
Imports System.ServiceModel

Namespace wsDPS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="pelviRiaLoginObject", [Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS"),  _
     System.SerializableAttribute()>  _
    Public Class pelviRiaLoginObject
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the store of unknown members out of binary serialization, since the
        ''' class is also marked Serializable.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CurrentEventsField() As EventObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoWebEventsField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private YourKeyField As WebkeyCacheObject
        
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CurrentEvents() As EventObject()
            Get
                Return Me.CurrentEventsField
            End Get
            Set
                ' Arrays and objects compare by reference. Assigning a new array with the same
                ' contents still raises the event, while assigning the same instance again does
                ' not.
                If (Object.ReferenceEquals(Me.CurrentEventsField, value) <> true) Then
                    Me.CurrentEventsField = value
                    Me.RaisePropertyChanged("CurrentEvents")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoWebEvents() As Integer
            Get
                Return Me.NoWebEventsField
            End Get
            Set
                ' The Integer compares by value, so setting the same number raises nothing.
                If (Me.NoWebEventsField.Equals(value) <> true) Then
                    Me.NoWebEventsField = value
                    Me.RaisePropertyChanged("NoWebEvents")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property YourKey() As WebkeyCacheObject
            Get
                Return Me.YourKeyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.YourKeyField, value) <> true) Then
                    Me.YourKeyField = value
                    Me.RaisePropertyChanged("YourKey")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The handler is copied to a local before the null check, so a subscriber removed on
            ' another thread between the check and the call cannot cause a null invocation.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
