' Models one client connection on a server socket: its name, IP address, display type and a type
' object that matches that display type. The constructor stores the owning vmGALMEREXServer and
' the socket number, then builds five commands that each hold a reference back to this object.
' When a command executes, it reads this object's MyData and current Socket and asks the server to
' ChangeDisplay with a fixed mode string. Setting GALMEREXType is the only code here that replaces
' TypeObject, and each assignment raises two change notifications.
Imports DalleNix.Common

Namespace GALMEREXServer
Public Class GALMEREXConnectionObject
    Inherits DalleNix.Common.mBase

#Region "Fields and Properties"
    ''' <summary>
    ''' Owning server view-model that the commands reach through MyData.MyData; its setter raises no
    ''' change notification, unlike Name, IPAdres, Socket and TypeObject.
    ''' </summary>
    Private _MyData As vmGALMEREXServer
    Public Property MyData As vmGALMEREXServer
        Get
            Return _MyData
        End Get
        Set(ByVal value As vmGALMEREXServer)
            _MyData = value
        End Set
    End Property

    ''' <summary>
    ''' Name and IPAdres hold the text "Unknown" until a caller assigns them, so a display can tell
    ''' an unset value from an empty one.
    ''' </summary>
    Private _Name As String = "Unknown"
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Private _IPAdres As String = "Unknown"
    Public Property IPAdres() As String
        Get
            Return _IPAdres
        End Get
        Set(ByVal value As String)
            _IPAdres = value
            OnPropertyChanged("IPAdres")
        End Set
    End Property

    ''' <summary>
    ''' Starts at TypeOfConnection.Unknown, which matches the mClockTypeUnknown held in _TypeObject,
    ''' so type and object agree before any assignment.
    ''' </summary>
    Private _GALMEREXType As TypeOfConnection = TypeOfConnection.Unknown
    Public Property GALMEREXType() As TypeOfConnection
        Get
            Return _GALMEREXType
        End Get
        Set(ByVal value As TypeOfConnection)
            _GALMEREXType = value
            ' The GALMEREXType change is raised before TypeObject is replaced, so a handler of this
            ' notification still sees the previous TypeObject.
            OnPropertyChanged("GALMEREXType")
            ' Each assignment builds a new TypeObject even when the value is unchanged, so setting
            ' Scoreboard twice discards the first mClockTypeResultDisplay and any state held in
            ' it.
            Select Case _GALMEREXType
                Case TypeOfConnection.SingleLiveClock
                    ' SingleLiveClock is the one case that uses a DalleNix.Common.mClockObject
                    ' rather than an mClockType class.
                    Dim NewCO As New DalleNix.Common.mClockObject
                    Me.TypeObject = NewCO
                Case TypeOfConnection.FullLiveClock
                    Me.TypeObject = New mClockTypeMultiClock
                Case TypeOfConnection.Scoreboard
                    Me.TypeObject = New mClockTypeResultDisplay
                Case TypeOfConnection.LiveStream
                    Me.TypeObject = New mClockTypeLiveDisplay
                Case TypeOfConnection.TimeOfDay
                    Me.TypeObject = New mClockTypeTOD
                ' Unknown and any value not listed above both end here, giving an
                ' mClockTypeUnknown.
                Case Else
                    Me.TypeObject = New mClockTypeUnknown
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The commands read Socket each time they execute, not when they are built, so a later change
    ''' to Socket sends their ChangeDisplay calls to the new socket.
    ''' </summary>
    Private _Socket As Integer
    Public Property Socket() As Integer
        Get
            Return _Socket
        End Get
        Set(ByVal value As Integer)
            _Socket = value
            OnPropertyChanged("Socket")
        End Set
    End Property

    ''' <summary>
    ''' Starts as mClockTypeUnknown so bindings to TypeObject have an object before GALMEREXType is ever
    ''' set.
    ''' </summary>
    Private _TypeObject As DalleNix.Common.mBase = New mClockTypeUnknown
    Public Property TypeObject() As DalleNix.Common.mBase
        Get
            Return _TypeObject
        End Get
        Set(ByVal value As DalleNix.Common.mBase)
            _TypeObject = value
            OnPropertyChanged("TypeObject")
        End Set
    End Property

    ''' <summary>
    ''' The command properties raise no change notification, so a binding that reads them before
    ''' WireUpCommands runs gets Nothing and is not told of the later value.
    ''' </summary>
    Private _DoSetToSingleClock As DoSetToSingleClockCommand
    Public Property DoSetToSingleClock As DoSetToSingleClockCommand
        Get
            Return _DoSetToSingleClock
        End Get
        Set(ByVal value As DoSetToSingleClockCommand)
            _DoSetToSingleClock = value
        End Set
    End Property

    Private _DoSetToMultiClock As DoSetToMultiClockCommand
    Public Property DoSetToMultiClock As DoSetToMultiClockCommand
        Get
            Return _DoSetToMultiClock
        End Get
        Set(ByVal value As DoSetToMultiClockCommand)
            _DoSetToMultiClock = value
        End Set
    End Property

    Private _DoSetToLiveStream As DoSetToLiveStreamCommand
    Public Property DoSetToLiveStream As DoSetToLiveStreamCommand
        Get
            Return _DoSetToLiveStream
        End Get
        Set(ByVal value As DoSetToLiveStreamCommand)
            _DoSetToLiveStream = value
        End Set
    End Property

    Private _DoSetToResult As DoSetToResultCommand
    Public Property DoSetToResult As DoSetToResultCommand
        Get
            Return _DoSetToResult
        End Get
        Set(ByVal value As DoSetToResultCommand)
            _DoSetToResult = value
        End Set
    End Property

    Private _DoSetToTOD As DoSetToTODCommand
    Public Property DoSetToTOD As DoSetToTODCommand
        Get
            Return _DoSetToTOD
        End Get
        Set(ByVal value As DoSetToTODCommand)
            _DoSetToTOD = value
        End Set
    End Property
#End Region

#Region "Building Commands"
    ''' <summary>
    ''' Each call builds five fresh commands bound to Me; calling it again replaces them silently,
    ''' and the old instances still work because they point at this same object.
    ''' </summary>
    Public Sub WireUpCommands()
        DoSetToSingleClock = New DoSetToSingleClockCommand(Me)
        DoSetToMultiClock = New DoSetToMultiClockCommand(Me)
        DoSetToLiveStream = New DoSetToLiveStreamCommand(Me)
        DoSetToResult = New DoSetToResultCommand(Me)
        DoSetToTOD = New DoSetToTODCommand(Me)
    End Sub
#End Region

    ''' <summary>
    ''' MyData is set before WireUpCommands; Socket goes straight to the field, so no "Socket"
    ''' notification is raised during construction.
    ''' </summary>
    Public Sub New(ByVal SocketNo As Integer, Server As vmGALMEREXServer)
        MyData = Server
        _Socket = SocketNo
        WireUpCommands()
    End Sub

#Region "Commands and action"
    ''' <summary>
    ''' The five command classes differ only in the mode string passed to ChangeDisplay. The
    ''' parameter is ignored, CanExecute is always True so a bound control is never disabled, and
    ''' GALMEREXType is not changed here.
    ''' </summary>
    Public Class DoSetToSingleClockCommand
        Inherits DalleNix.Common.mBaseCommand
        ''' <summary>
        ''' Back-reference to the connection; Execute goes through it to reach the connection's
        ''' server and socket.
        ''' </summary>
        Private _MyData As GALMEREXConnectionObject
        Public Property MyData As GALMEREXConnectionObject
            Get
                Return _MyData
            End Get
            Set(ByVal value As GALMEREXConnectionObject)
                _MyData = value
            End Set
        End Property

        Public Sub New(sVM As GALMEREXConnectionObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' If the connection's MyData is Nothing when this runs, the chained MyData.MyData
            ' access throws a NullReferenceException.
            MyData.MyData.ChangeDisplay(MyData.Socket, "singleliveclock")
        End Sub
    End Class

    Public Class DoSetToMultiClockCommand
        Inherits DalleNix.Common.mBaseCommand
        Private _MyData As GALMEREXConnectionObject
        Public Property MyData As GALMEREXConnectionObject
            Get
                Return _MyData
            End Get
            Set(ByVal value As GALMEREXConnectionObject)
                _MyData = value
            End Set
        End Property

        Public Sub New(sVM As GALMEREXConnectionObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' Sends "fullliveclock", the counterpart of TypeOfConnection.FullLiveClock, even
            ' though the class is named for a multi clock.
            MyData.MyData.ChangeDisplay(MyData.Socket, "fullliveclock")
        End Sub
    End Class

    Public Class DoSetToLiveStreamCommand
        Inherits DalleNix.Common.mBaseCommand
        Private _MyData As GALMEREXConnectionObject
        Public Property MyData As GALMEREXConnectionObject
            Get
                Return _MyData
            End Get
            Set(ByVal value As GALMEREXConnectionObject)
                _MyData = value
            End Set
        End Property

        Public Sub New(sVM As GALMEREXConnectionObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' Sends "livestream", the counterpart of TypeOfConnection.LiveStream.
            MyData.MyData.ChangeDisplay(MyData.Socket, "livestream")
        End Sub
    End Class

    Public Class DoSetToResultCommand
        Inherits DalleNix.Common.mBaseCommand
        Private _MyData As GALMEREXConnectionObject
        Public Property MyData As GALMEREXConnectionObject
            Get
                Return _MyData
            End Get
            Set(ByVal value As GALMEREXConnectionObject)
                _MyData = value
            End Set
        End Property

        Public Sub New(sVM As GALMEREXConnectionObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' The Result command sends "scoreboard", matching TypeOfConnection.Scoreboard rather
            ' than its own class name.
            MyData.MyData.ChangeDisplay(MyData.Socket, "scoreboard")
        End Sub
    End Class

    Public Class DoSetToTODCommand
        Inherits DalleNix.Common.mBaseCommand
        Private _MyData As GALMEREXConnectionObject
        Public Property MyData As GALMEREXConnectionObject
            Get
                Return _MyData
            End Get
            Set(ByVal value As GALMEREXConnectionObject)
                _MyData = value
            End Set
        End Property

        Public Sub New(sVM As GALMEREXConnectionObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' The TOD command sends "timeofday", the counterpart of TypeOfConnection.TimeOfDay.
            MyData.MyData.ChangeDisplay(MyData.Socket, "timeofday")
        End Sub
    End Class
#End Region

End Class
End Namespace
