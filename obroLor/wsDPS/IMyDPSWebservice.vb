' Declares the WCF service contract a client uses to talk to a remote web service: login, event
' and contestant updates, reader and remote-station management, remote tag data, commands and
' keep-alive messages. Each operation appears twice, as a blocking method and as a Task-returning
' method with an Async suffix. Both carry identical Action and ReplyAction strings, so WCF maps
' them to the same request and reply messages. Callers get an implementation from a WCF channel or
' client proxy bound to an endpoint configured under this contract's configuration name. Most
' operations take a web key string as their first argument.
Namespace wsDPS
    
    ''' <summary>
    ''' ConfigurationName is the key WCF looks up when it matches this contract to an endpoint in
    ''' configuration, so the endpoint's contract attribute must read exactly
    ''' wsDPS.IMyDPSWebservice; moving or renaming the interface without keeping that string leaves
    ''' the endpoint unresolved.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="wsDPS.IMyDPSWebservice")>  _
    Public Interface IMyDPSWebservice
        
        ''' <summary>
        ''' Ping and PingAsync share one Action and ReplyAction, which is how WCF recognises the
        ''' Async method as the task-based form of the same operation rather than a second
        ''' operation; changing the strings on only one of the pair breaks that pairing, and the
        ''' same holds for every pair below.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/Ping", ReplyAction:="http://tempuri.org/IMyDPSWebservice/PingResponse")>  _
        Function Ping() As String
        
        ''' <summary>
        ''' Returns a Task that completes when the reply arrives, so the calling thread is not held
        ''' while waiting; service faults reach the caller through the Task.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/Ping", ReplyAction:="http://tempuri.org/IMyDPSWebservice/PingResponse")>  _
        Function PingAsync() As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Takes the two keys as plain strings and returns a string whose content is decided by the
        ''' service; nothing in this contract ties that string to the WebKey parameters of the other
        ''' operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/LoginResponse")>  _
        Function Login(ByVal LicenceKey As String, ByVal AppKey As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/LoginResponse")>  _
        Function LoginAsync(ByVal LicenceKey As String, ByVal AppKey As String) As System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Takes only the licence key, with no app key, and replies with a pelviRiaLoginObject, so
        ''' the reply body is deserialized into that type before the caller sees it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_LoginResponse")>  _
        Function RemoteServices_Login(ByVal LicenceKey As String) As pelviRiaLoginObject
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_LoginResponse")>  _
        Function RemoteServices_LoginAsync(ByVal LicenceKey As String) As System.Threading.Tasks.Task(Of pelviRiaLoginObject)
        
        ''' <summary>
        ''' Integer is a value type, so this reply can never be Nothing; a missing match can only
        ''' reach the caller as some number the service picks or as a fault.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/GetEventIDFromWebKey", ReplyAction:="http://tempuri.org/IMyDPSWebservice/GetEventIDFromWebKeyResponse")>  _
        Function GetEventIDFromWebKey(ByVal WebKey As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/GetEventIDFromWebKey", ReplyAction:="http://tempuri.org/IMyDPSWebservice/GetEventIDFromWebKeyResponse")>  _
        Function GetEventIDFromWebKeyAsync(ByVal WebKey As String) As System.Threading.Tasks.Task(Of Integer)
        
        ''' <summary>
        ''' Parameter names become element names in the request body, so Webkey here and WebKey
        ''' elsewhere are not interchangeable on the wire; each spelling must stay as it is for the
        ''' service to find the argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/GetNoWebevents", ReplyAction:="http://tempuri.org/IMyDPSWebservice/GetNoWebeventsResponse")>  _
        Function GetNoWebevents(ByVal Webkey As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/GetNoWebevents", ReplyAction:="http://tempuri.org/IMyDPSWebservice/GetNoWebeventsResponse")>  _
        Function GetNoWebeventsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of Integer)
        
        ''' <summary>
        ''' Declared as a Sub but without IsOneWay, so it is still a request-reply exchange: the
        ''' call blocks until the empty reply arrives, and a service fault is raised to the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/SendLiveViewMessage", ReplyAction:="http://tempuri.org/IMyDPSWebservice/SendLiveViewMessageResponse")>  _
        Sub SendLiveViewMessage(ByVal WebKey As String, ByVal EventWebGUID As String, ByVal Message As String)
        
        ''' <summary>
        ''' The non-generic Task carries no value and completes once the empty reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/SendLiveViewMessage", ReplyAction:="http://tempuri.org/IMyDPSWebservice/SendLiveViewMessageResponse")>  _
        Function SendLiveViewMessageAsync(ByVal WebKey As String, ByVal EventWebGUID As String, ByVal Message As String) As System.Threading.Tasks.Task
        
        ''' <summary>
        ''' Sends one ContestantObject for the race given by RaceId and gets back a Boolean whose
        ''' meaning is set by the service; UpdateContestants below sends a batch in one message.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateContestant", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateContestantResponse")>  _
        Function UpdateContestant(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestant As ContestantObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateContestant", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateContestantResponse")>  _
        Function UpdateContestantAsync(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestant As ContestantObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' The whole array is serialized into a single request, so a large batch is limited by the
        ''' binding's maximum received message size rather than by any count in this contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateContestants", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateContestantsResponse")>  _
        Function UpdateContestants(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestants() As ContestantObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateContestants", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateContestantsResponse")>  _
        Function UpdateContestantsAsync(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestants() As ContestantObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Takes an EventObject and replies with an Integer, while RemoteServices_SaveEvent takes
        ''' the same type and replies with a Boolean; the two are separate operations with separate
        ''' Action strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateEvent", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateEventResponse")>  _
        Function UpdateEvent(ByVal Webkey As String, ByVal csEvent As EventObject) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateEvent", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateEventResponse")>  _
        Function UpdateEventAsync(ByVal Webkey As String, ByVal csEvent As EventObject) As System.Threading.Tasks.Task(Of Integer)
        
        ''' <summary>
        ''' The service matches the Action string character for character, so the method name and
        ''' the Licnce spelling in both Action strings must stay unchanged for the call to reach its
        ''' handler.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_AddCheckpointsFromLicnce", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_AddCheckpointsFromLicnceResponse")>  _
        Function RemoteServices_AddCheckpointsFromLicnce(ByVal Webkey As String, ByVal EventGUID As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_AddCheckpointsFromLicnce", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_AddCheckpointsFromLicnceResponse")>  _
        Function RemoteServices_AddCheckpointsFromLicnceAsync(ByVal Webkey As String, ByVal EventGUID As String) As System.Threading.Tasks.Task(Of Integer)
        
        ''' <summary>
        ''' The events come back in one reply as an array, so the whole list is deserialized and
        ''' held in memory at once.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetAllEvents", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetAllEventsResponse")>  _
        Function RemoteServices_GetAllEvents(ByVal Webkey As String) As EventObject()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetAllEvents", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetAllEventsResponse")>  _
        Function RemoteServices_GetAllEventsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of EventObject())
        
        ''' <summary>
        ''' Saves a batch of pelviRiaReaderObject values in one call; RemoteServices_SaveReader
        ''' further down sends a single reader and RemoteServices_RemoveReader removes one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReaders", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReadersResponse")>  _
        Function RemoteServices_SaveReaders(ByVal Webkey As String, ByVal pelviRiaReaders() As pelviRiaReaderObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReaders", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReadersResponse")>  _
        Function RemoteServices_SaveReadersAsync(ByVal Webkey As String, ByVal pelviRiaReaders() As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' The lower-case webkey parameter name is what goes on the wire for this operation, so it
        ''' must keep that exact spelling even though its neighbours use Webkey.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetReaders", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetReadersResponse")>  _
        Function RemoteServices_GetReaders(ByVal webkey As String) As pelviRiaReaderObject()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetReaders", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetReadersResponse")>  _
        Function RemoteServices_GetReadersAsync(ByVal webkey As String) As System.Threading.Tasks.Task(Of pelviRiaReaderObject())
        
        ''' <summary>
        ''' Returns RemoteStationObject values, the same type that RemoteServices_SaveRemoteStations
        ''' and RemoteServices_RemoveRemoteStation send.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStations", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationsResponse")>  _
        Function RemoteServices_GetRemoteStations(ByVal Webkey As String) As RemoteStationObject()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStations", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationsResponse")>  _
        Function RemoteServices_GetRemoteStationsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of RemoteStationObject())
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteStations", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteStationsResponse")>  _
        Function RemoteServices_SaveRemoteStations(ByVal Webkey As String, ByVal Stations() As RemoteStationObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteStations", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteStationsResponse")>  _
        Function RemoteServices_SaveRemoteStationsAsync(ByVal Webkey As String, ByVal Stations() As RemoteStationObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' FromID is a Long and EventID an Integer, so an Integer passed as FromID widens without
        ''' loss, while a Long passed as EventID needs a narrowing conversion that throws
        ''' OverflowException above Integer.MaxValue. The reply is a single
        ''' GetRemoteDataResponseObject, not an array.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteData", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteDataResponse")>  _
        Function RemoteServices_GetRemoteData(ByVal Webkey As String, ByVal FromID As Long, ByVal EventID As Integer) As GetRemoteDataResponseObject
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteData", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteDataResponse")>  _
        Function RemoteServices_GetRemoteDataAsync(ByVal Webkey As String, ByVal FromID As Long, ByVal EventID As Integer) As System.Threading.Tasks.Task(Of GetRemoteDataResponseObject)
        
        ''' <summary>
        ''' Sends the Tags array and the station's RemoteStationStateObject together in one request,
        ''' so both reach the service in the same message; RemoteStation_KeepAlive sends the same
        ''' state type on its own.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteData", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteDataResponse")>  _
        Function RemoteServices_SaveRemoteData(ByVal Webkey As String, ByVal Tags() As TagObject, ByVal MyState As RemoteStationStateObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteData", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveRemoteDataResponse")>  _
        Function RemoteServices_SaveRemoteDataAsync(ByVal Webkey As String, ByVal Tags() As TagObject, ByVal MyState As RemoteStationStateObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Identifies the reader by passing a whole pelviRiaReaderObject rather than a key, so the
        ''' full object is serialized and the service decides which of its fields to use.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveReader", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveReaderResponse")>  _
        Function RemoteServices_RemoveReader(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveReader", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveReaderResponse")>  _
        Function RemoteServices_RemoveReaderAsync(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReader", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReaderResponse")>  _
        Function RemoteServices_SaveReader(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReader", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveReaderResponse")>  _
        Function RemoteServices_SaveReaderAsync(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Like RemoteServices_RemoveReader, passes the whole RemoteStationObject to identify the
        ''' station to remove.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveRemoteStation", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveRemoteStationResponse")>  _
        Function RemoteServices_RemoveRemoteStation(ByVal Webkey As String, ByVal TheStation As RemoteStationObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveRemoteStation", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_RemoveRemoteStationResponse")>  _
        Function RemoteServices_RemoveRemoteStationAsync(ByVal Webkey As String, ByVal TheStation As RemoteStationObject) As System.Threading.Tasks.Task(Of Boolean)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveEvent", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveEventResponse")>  _
        Function RemoteServices_SaveEvent(ByVal WebKey As String, ByVal TheEvent As EventObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveEvent", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_SaveEventResponse")>  _
        Function RemoteServices_SaveEventAsync(ByVal WebKey As String, ByVal TheEvent As EventObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Returns an array of RemoteStationStateObject, the same type that RemoteStation_KeepAlive
        ''' and RemoteServices_SaveRemoteData send.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationState", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationStateResponse")>  _
        Function RemoteServices_GetRemoteStationState(ByVal Webkey As String) As RemoteStationStateObject()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationState", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GetRemoteStationStateResponse")>  _
        Function RemoteServices_GetRemoteStationStateAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of RemoteStationStateObject())
        
        ''' <summary>
        ''' All six parameters are strings, so the compiler cannot catch arguments passed in the
        ''' wrong order; callers must keep WebKey, EventGUID, StationGUID, TheCommand, Target,
        ''' Payload in exactly this sequence.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GiveCommand", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GiveCommandResponse")>  _
        Function RemoteServices_GiveCommand(ByVal WebKey As String, ByVal EventGUID As String, ByVal StationGUID As String, ByVal TheCommand As String, ByVal Target As String, ByVal Payload As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GiveCommand", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteServices_GiveCommandResponse")>  _
        Function RemoteServices_GiveCommandAsync(ByVal WebKey As String, ByVal EventGUID As String, ByVal StationGUID As String, ByVal TheCommand As String, ByVal Target As String, ByVal Payload As String) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Takes a web key and a licence string and replies with an Integer, so as with
        ''' GetEventIDFromWebKey there is no Nothing result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/WebWiz_GetLicIDFromLicence", ReplyAction:="http://tempuri.org/IMyDPSWebservice/WebWiz_GetLicIDFromLicenceResponse")>  _
        Function WebWiz_GetLicIDFromLicence(ByVal Webkey As String, ByVal Licence As String) As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/WebWiz_GetLicIDFromLicence", ReplyAction:="http://tempuri.org/IMyDPSWebservice/WebWiz_GetLicIDFromLicenceResponse")>  _
        Function WebWiz_GetLicIDFromLicenceAsync(ByVal Webkey As String, ByVal Licence As String) As System.Threading.Tasks.Task(Of Integer)
        
        ''' <summary>
        ''' The contract has no timer or session of its own, so any repeated sending of the station
        ''' state is up to the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteStation_KeepAlive", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteStation_KeepAliveResponse")>  _
        Function RemoteStation_KeepAlive(ByVal WebKey As String, ByVal StationState As RemoteStationStateObject) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteStation_KeepAlive", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteStation_KeepAliveResponse")>  _
        Function RemoteStation_KeepAliveAsync(ByVal WebKey As String, ByVal StationState As RemoteStationStateObject) As System.Threading.Tasks.Task(Of Boolean)
        
        ''' <summary>
        ''' Takes the licence, a station GUID and a station name instead of a web key, and returns a
        ''' RemoteStationConfigObject; the GUID travels as a string, so its format is not checked on
        ''' the client side.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteStation_Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteStation_LoginResponse")>  _
        Function RemoteStation_Login(ByVal Licence As String, ByVal StationGUID As String, ByVal StationName As String) As RemoteStationConfigObject
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/RemoteStation_Login", ReplyAction:="http://tempuri.org/IMyDPSWebservice/RemoteStation_LoginResponse")>  _
        Function RemoteStation_LoginAsync(ByVal Licence As String, ByVal StationGUID As String, ByVal StationName As String) As System.Threading.Tasks.Task(Of RemoteStationConfigObject)
        
        ''' <summary>
        ''' A Sub without IsOneWay, so like SendLiveViewMessage it waits for an empty reply and
        ''' raises service faults to the caller; it takes both an EventID and a full EventObject.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateRaceProgression", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateRaceProgressionResponse")>  _
        Sub UpdateRaceProgression(ByVal WebKey As String, ByVal EventID As Integer, ByVal TheEvent As EventObject)
        
        ''' <summary>
        ''' Task-returning form; completes with no value once the reply arrives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IMyDPSWebservice/UpdateRaceProgression", ReplyAction:="http://tempuri.org/IMyDPSWebservice/UpdateRaceProgressionResponse")>  _
        Function UpdateRaceProgressionAsync(ByVal WebKey As String, ByVal EventID As Integer, ByVal TheEvent As EventObject) As System.Threading.Tasks.Task
    End Interface
    
End Namespace
