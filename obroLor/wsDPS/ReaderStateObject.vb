' Carries one reader's status as a flat set of serializable values: battery voltage, CPU
' temperature, two Long date-time values, charger and connection flags, several descriptive
' strings, a tags-read count, a TimeSpan difference and two Double values, TxA and TxB. No
' property depends on another. Each setter stores its own field and raises PropertyChanged under
' its own name only when the value changes, comparing value types with Equals and strings by
' reference. Instances reach callers as elements of RemoteStationStateObject.Readers, so a change
' here notifies handlers on this object, not on the containing station state.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace wsDPS
    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/pelviRiaDPS", Name:="ReaderStateObject")>
    <Serializable(), DebuggerStepThrough()>
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Class ReaderStateObject
        Implements IExtensibleDataObject, INotifyPropertyChanged


        ''' <summary>
        ''' Excluded from binary serialization by NonSerialized; the DataContractSerializer instead
        ''' stores here any XML elements this class does not declare, and writes them back when the
        ''' object is serialized again.
        ''' </summary>
        <NonSerialized()>
        Private extensionDataField As ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets binary deserialization accept streams that lack this field, leaving
        ''' it at its default (0.0 here) instead of failing; every data field below carries the same
        ''' attribute for the same reason.
        ''' </summary>
        <OptionalField()>
        Private BattVoltField As Double

        <OptionalField()>
        Private CPUTempField As Double

        <OptionalField()>
        Private LaptopDateTimeField As Long

        <OptionalField()>
        Private OnChargerField As Boolean

        <OptionalField()>
        Private ReaderDateTimeField As Long

        <OptionalField()>
        Private ReaderIPField As String

        <OptionalField()>
        Private ReaderModeField As String

        <OptionalField()>
        Private ReaderNameField As String

        <OptionalField()>
        Private ReaderStateField As String

        <OptionalField()>
        Private ReaderTagsReadField As Integer

        <OptionalField()>
        Private ReaderTypeField As String

        ''' <summary>
        ''' DataContractSerializer writes a TimeSpan as an XML duration value rather than as raw
        ''' ticks, so the other side must read that format.
        ''' </summary>
        <OptionalField()>
        Private ReaderlaptopTimeDiffField As TimeSpan

        <OptionalField()>
        Private TxAField As Double

        <OptionalField()>
        Private TxBField As Double

        <OptionalField()>
        Private isConnectedField As Boolean

        Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(value As ExtensionDataObject)
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' DataMember without Order or Name uses the member name as the element name and places
        ''' members in ordinal alphabetical order, so renaming a property changes both its wire name
        ''' and its position.
        ''' </summary>
        <DataMember()>
        Public Property BattVolt() As Double
            Get
                Return Me.BattVoltField
            End Get
            Set(value As Double)
                ' Double.Equals treats NaN as equal to NaN, so assigning NaN over a stored NaN
                ' raises no event, where the = operator would call them different; likewise 0.0
                ' and -0.0 compare equal and give no notification.
                If (Me.BattVoltField.Equals(value) <> True) Then
                    Me.BattVoltField = value
                    Me.RaisePropertyChanged("BattVolt")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property CPUTemp() As Double
            Get
                Return Me.CPUTempField
            End Get
            Set(value As Double)
                If (Me.CPUTempField.Equals(value) <> True) Then
                    Me.CPUTempField = value
                    Me.RaisePropertyChanged("CPUTemp")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property LaptopDateTime() As Long
            Get
                Return Me.LaptopDateTimeField
            End Get
            Set(value As Long)
                ' The Long is stored and compared as a plain number; nothing in this class
                ' converts it to or from a date, so every reader and writer must agree on its
                ' meaning.
                If (Me.LaptopDateTimeField.Equals(value) <> True) Then
                    Me.LaptopDateTimeField = value
                    Me.RaisePropertyChanged("LaptopDateTime")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property OnCharger() As Boolean
            Get
                Return Me.OnChargerField
            End Get
            Set(value As Boolean)
                If (Me.OnChargerField.Equals(value) <> True) Then
                    Me.OnChargerField = value
                    Me.RaisePropertyChanged("OnCharger")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderDateTime() As Long
            Get
                Return Me.ReaderDateTimeField
            End Get
            Set(value As Long)
                If (Me.ReaderDateTimeField.Equals(value) <> True) Then
                    Me.ReaderDateTimeField = value
                    Me.RaisePropertyChanged("ReaderDateTime")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderIP() As String
            Get
                Return Me.ReaderIPField
            End Get
            Set(value As String)
                ' Strings are compared by reference, not by content: assigning a different string
                ' instance whose text equals the stored one still raises PropertyChanged, while
                ' assigning the very same instance does not.
                If (Object.ReferenceEquals(Me.ReaderIPField, value) <> True) Then
                    Me.ReaderIPField = value
                    Me.RaisePropertyChanged("ReaderIP")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderMode() As String
            Get
                Return Me.ReaderModeField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ReaderModeField, value) <> True) Then
                    Me.ReaderModeField = value
                    Me.RaisePropertyChanged("ReaderMode")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderName() As String
            Get
                Return Me.ReaderNameField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ReaderNameField, value) <> True) Then
                    Me.ReaderNameField = value
                    Me.RaisePropertyChanged("ReaderName")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderState() As String
            Get
                Return Me.ReaderStateField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ReaderStateField, value) <> True) Then
                    Me.ReaderStateField = value
                    Me.RaisePropertyChanged("ReaderState")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderTagsRead() As Integer
            Get
                Return Me.ReaderTagsReadField
            End Get
            Set(value As Integer)
                ' Integer.Equals compares values, so setting 5 over a stored 5 is ignored, and
                ' setting 6 raises PropertyChanged once with the name ReaderTagsRead.
                If (Me.ReaderTagsReadField.Equals(value) <> True) Then
                    Me.ReaderTagsReadField = value
                    Me.RaisePropertyChanged("ReaderTagsRead")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderType() As String
            Get
                Return Me.ReaderTypeField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ReaderTypeField, value) <> True) Then
                    Me.ReaderTypeField = value
                    Me.RaisePropertyChanged("ReaderType")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property ReaderlaptopTimeDiff() As TimeSpan
            Get
                Return Me.ReaderlaptopTimeDiffField
            End Get
            Set(value As TimeSpan)
                ' TimeSpan equality compares tick counts, so two spans built differently but of
                ' equal length, such as 60 seconds and 1 minute, count as unchanged.
                If (Me.ReaderlaptopTimeDiffField.Equals(value) <> True) Then
                    Me.ReaderlaptopTimeDiffField = value
                    Me.RaisePropertyChanged("ReaderlaptopTimeDiff")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TxA() As Double
            Get
                Return Me.TxAField
            End Get
            Set(value As Double)
                If (Me.TxAField.Equals(value) <> True) Then
                    Me.TxAField = value
                    Me.RaisePropertyChanged("TxA")
                End If
            End Set
        End Property

        <DataMember()>
        Public Property TxB() As Double
            Get
                Return Me.TxBField
            End Get
            Set(value As Double)
                If (Me.TxBField.Equals(value) <> True) Then
                    Me.TxBField = value
                    Me.RaisePropertyChanged("TxB")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ordinal ordering puts this lowercase name after TxB because lowercase letters sort after
        ''' capitals; the same rule places ReaderlaptopTimeDiff after ReaderType.
        ''' </summary>
        <DataMember()>
        Public Property isConnected() As Boolean
            Get
                Return Me.isConnectedField
            End Get
            Set(value As Boolean)
                If (Me.isConnectedField.Equals(value) <> True) Then
                    Me.isConnectedField = value
                    Me.RaisePropertyChanged("isConnected")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Handlers receive the instance as sender and the changed property's name; setting
        ''' ExtensionData never raises this event.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The name passed in must match the property exactly, including case such as isConnected,
        ''' or data-bound listeners will not recognise the change.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
