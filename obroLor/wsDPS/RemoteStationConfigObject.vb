Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    ''' <summary>
    ''' The reply of RemoteStation_Login. The program reads none of its members, so everything the
    ''' service sends is kept in ExtensionData.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="RemoteStationConfigObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class RemoteStationConfigObject
        Implements IExtensibleDataObject, INotifyPropertyChanged

        ''' <summary>
        ''' Receives everything the reply carries, because the class declares no DataMember.
        ''' NonSerialized keeps it out of binary serialization.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' Filled by the DataContractSerializer when the reply is read, and written back out if the
        ''' object is sent again.
        ''' </summary>
        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises the event on the caller's thread. VB's RaiseEvent does nothing when no handler is
        ''' attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
