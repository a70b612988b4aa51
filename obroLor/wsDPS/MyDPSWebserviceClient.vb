' The client proxy for wsDPS.IMyDPSWebservice, written as the service-reference tool writes it: each operation
' passes straight through to the channel. Its binding and address come from the endpoint named
' for wsDPS.IMyDPSWebservice in App.config.
Namespace wsDPS
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class MyDPSWebserviceClient
        Inherits System.ServiceModel.ClientBase(Of IMyDPSWebservice)
        Implements IMyDPSWebservice
        
        ''' <summary>
        ''' Uses the one endpoint in the config whose contract is IMyDPSWebservice. ClientBase
        ''' throws InvalidOperationException if there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the endpoint element by its name in the config, which is needed when several
        ''' endpoints share this contract; an unknown name throws.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The string replaces the config's address but keeps its binding. It must parse as an
        ''' absolute URI, otherwise building the address throws.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Works like the string form, except that the caller builds the EndpointAddress and can
        ''' set its identity or headers as well.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Skips the config file: the binding and the address both come from the caller and must
        ''' match what the service expects.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Every call below goes through MyBase.Channel. The first call opens the client if it is
        ''' not yet open. A communication failure can leave the client faulted, after which later
        ''' calls throw until a new client is made.
        ''' </summary>
        Public Function Ping() As String Implements IMyDPSWebservice.Ping
            Return MyBase.Channel.Ping()
        End Function
        
        ''' <summary>
        ''' Service and communication errors surface through the returned task when it is awaited,
        ''' not as a return value.
        ''' </summary>
        Public Function PingAsync() As System.Threading.Tasks.Task(Of String) Implements IMyDPSWebservice.PingAsync
            Return MyBase.Channel.PingAsync()
        End Function
        
        ''' <summary>
        ''' Both keys go out unchanged, and the String comes back as the service wrote it. The proxy
        ''' stores neither, so nothing here links this login to later calls.
        ''' </summary>
        Public Function Login(ByVal LicenceKey As String, ByVal AppKey As String) As String Implements IMyDPSWebservice.Login
            Return MyBase.Channel.Login(LicenceKey, AppKey)
        End Function
        
        Public Function LoginAsync(ByVal LicenceKey As String, ByVal AppKey As String) As System.Threading.Tasks.Task(Of String) Implements IMyDPSWebservice.LoginAsync
            ' Takes the same two keys as Login; the String reply becomes the task's result.
            Return MyBase.Channel.LoginAsync(LicenceKey, AppKey)
        End Function
        
        ''' <summary>
        ''' Takes only the licence key, and returns a typed pelviRiaLoginObject instead of the plain
        ''' String that Login returns.
        ''' </summary>
        Public Function RemoteServices_Login(ByVal LicenceKey As String) As pelviRiaLoginObject Implements IMyDPSWebservice.RemoteServices_Login
            Return MyBase.Channel.RemoteServices_Login(LicenceKey)
        End Function
        
        Public Function RemoteServices_LoginAsync(ByVal LicenceKey As String) As System.Threading.Tasks.Task(Of pelviRiaLoginObject) Implements IMyDPSWebservice.RemoteServices_LoginAsync
            Return MyBase.Channel.RemoteServices_LoginAsync(LicenceKey)
        End Function
        
        ''' <summary>
        ''' The Integer comes straight from the reply. The proxy does not check it, so the caller
        ''' must judge every value it may receive.
        ''' </summary>
        Public Function GetEventIDFromWebKey(ByVal WebKey As String) As Integer Implements IMyDPSWebservice.GetEventIDFromWebKey
            Return MyBase.Channel.GetEventIDFromWebKey(WebKey)
        End Function
        
        Public Function GetEventIDFromWebKeyAsync(ByVal WebKey As String) As System.Threading.Tasks.Task(Of Integer) Implements IMyDPSWebservice.GetEventIDFromWebKeyAsync
            Return MyBase.Channel.GetEventIDFromWebKeyAsync(WebKey)
        End Function
        
        ''' <summary>
        ''' Has the same shape as GetEventIDFromWebKey: one key string goes in and an Integer comes
        ''' straight back from the reply.
        ''' </summary>
        Public Function GetNoWebevents(ByVal Webkey As String) As Integer Implements IMyDPSWebservice.GetNoWebevents
            Return MyBase.Channel.GetNoWebevents(Webkey)
        End Function
        
        Public Function GetNoWebeventsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of Integer) Implements IMyDPSWebservice.GetNoWebeventsAsync
            Return MyBase.Channel.GetNoWebeventsAsync(Webkey)
        End Function
        
        ''' <summary>
        ''' Returns no value, so unlike the Boolean operations there is no result for the caller to
        ''' check.
        ''' </summary>
        Public Sub SendLiveViewMessage(ByVal WebKey As String, ByVal EventWebGUID As String, ByVal Message As String) Implements IMyDPSWebservice.SendLiveViewMessage
            MyBase.Channel.SendLiveViewMessage(WebKey, EventWebGUID, Message)
        End Sub
        
        Public Function SendLiveViewMessageAsync(ByVal WebKey As String, ByVal EventWebGUID As String, ByVal Message As String) As System.Threading.Tasks.Task Implements IMyDPSWebservice.SendLiveViewMessageAsync
            Return MyBase.Channel.SendLiveViewMessageAsync(WebKey, EventWebGUID, Message)
        End Function
        
        ''' <summary>
        ''' Sends one ContestantObject for one RaceId and returns the service's Boolean. A False
        ''' reply is not turned into an exception, so callers must test it.
        ''' </summary>
        Public Function UpdateContestant(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestant As ContestantObject) As Boolean Implements IMyDPSWebservice.UpdateContestant
            Return MyBase.Channel.UpdateContestant(WebKey, RaceId, Contestant)
        End Function
        
        Public Function UpdateContestantAsync(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestant As ContestantObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.UpdateContestantAsync
            ' The Boolean arrives as the task's result. A False result is a normal completion, not
            ' a faulted task.
            Return MyBase.Channel.UpdateContestantAsync(WebKey, RaceId, Contestant)
        End Function
        
        ''' <summary>
        ''' Sends the whole array in one request instead of one round trip per contestant. A large
        ''' array is therefore limited by the binding's message-size quotas rather than by latency.
        ''' </summary>
        Public Function UpdateContestants(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestants() As ContestantObject) As Boolean Implements IMyDPSWebservice.UpdateContestants
            Return MyBase.Channel.UpdateContestants(WebKey, RaceId, Contestants)
        End Function
        
        Public Function UpdateContestantsAsync(ByVal WebKey As String, ByVal RaceId As Integer, ByVal Contestants() As ContestantObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.UpdateContestantsAsync
            ' Works like UpdateContestantAsync, but the whole array goes in one request.
            Return MyBase.Channel.UpdateContestantsAsync(WebKey, RaceId, Contestants)
        End Function
        
        ''' <summary>
        ''' Returns an Integer, while RemoteServices_SaveEvent returns a Boolean for the same kind
        ''' of EventObject argument.
        ''' </summary>
        Public Function UpdateEvent(ByVal Webkey As String, ByVal csEvent As EventObject) As Integer Implements IMyDPSWebservice.UpdateEvent
            Return MyBase.Channel.UpdateEvent(Webkey, csEvent)
        End Function
        
        Public Function UpdateEventAsync(ByVal Webkey As String, ByVal csEvent As EventObject) As System.Threading.Tasks.Task(Of Integer) Implements IMyDPSWebservice.UpdateEventAsync
            Return MyBase.Channel.UpdateEventAsync(Webkey, csEvent)
        End Function
        
        ''' <summary>
        ''' Webkey and EventGUID are both strings, so swapping them still compiles and the values
        ''' are sent as given.
        ''' </summary>
        Public Function RemoteServices_AddCheckpointsFromLicnce(ByVal Webkey As String, ByVal EventGUID As String) As Integer Implements IMyDPSWebservice.RemoteServices_AddCheckpointsFromLicnce
            Return MyBase.Channel.RemoteServices_AddCheckpointsFromLicnce(Webkey, EventGUID)
        End Function
        
        Public Function RemoteServices_AddCheckpointsFromLicnceAsync(ByVal Webkey As String, ByVal EventGUID As String) As System.Threading.Tasks.Task(Of Integer) Implements IMyDPSWebservice.RemoteServices_AddCheckpointsFromLicnceAsync
            Return MyBase.Channel.RemoteServices_AddCheckpointsFromLicnceAsync(Webkey, EventGUID)
        End Function
        
        ''' <summary>
        ''' Returns the whole array in one reply. The proxy neither pages nor caches it, so each
        ''' call fetches it again.
        ''' </summary>
        Public Function RemoteServices_GetAllEvents(ByVal Webkey As String) As EventObject() Implements IMyDPSWebservice.RemoteServices_GetAllEvents
            Return MyBase.Channel.RemoteServices_GetAllEvents(Webkey)
        End Function
        
        Public Function RemoteServices_GetAllEventsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of EventObject()) Implements IMyDPSWebservice.RemoteServices_GetAllEventsAsync
            Return MyBase.Channel.RemoteServices_GetAllEventsAsync(Webkey)
        End Function
        
        ''' <summary>
        ''' Saves many readers in one call. RemoteServices_SaveReader sends a single reader, and
        ''' RemoteServices_RemoveReader removes one.
        ''' </summary>
        Public Function RemoteServices_SaveReaders(ByVal Webkey As String, ByVal pelviRiaReaders() As pelviRiaReaderObject) As Boolean Implements IMyDPSWebservice.RemoteServices_SaveReaders
            Return MyBase.Channel.RemoteServices_SaveReaders(Webkey, pelviRiaReaders)
        End Function
        
        Public Function RemoteServices_SaveReadersAsync(ByVal Webkey As String, ByVal pelviRiaReaders() As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_SaveReadersAsync
            Return MyBase.Channel.RemoteServices_SaveReadersAsync(Webkey, pelviRiaReaders)
        End Function
        
        ''' <summary>
        ''' Fetches a fresh array on each call; nothing here keeps readers between calls.
        ''' </summary>
        Public Function RemoteServices_GetReaders(ByVal webkey As String) As pelviRiaReaderObject() Implements IMyDPSWebservice.RemoteServices_GetReaders
            Return MyBase.Channel.RemoteServices_GetReaders(webkey)
        End Function
        
        Public Function RemoteServices_GetReadersAsync(ByVal webkey As String) As System.Threading.Tasks.Task(Of pelviRiaReaderObject()) Implements IMyDPSWebservice.RemoteServices_GetReadersAsync
            Return MyBase.Channel.RemoteServices_GetReadersAsync(webkey)
        End Function
        
        ''' <summary>
        ''' Stations are read here as an array and written back as an array by
        ''' RemoteServices_SaveRemoteStations. A single station is removed by
        ''' RemoteServices_RemoveRemoteStation.
        ''' </summary>
        Public Function RemoteServices_GetRemoteStations(ByVal Webkey As String) As RemoteStationObject() Implements IMyDPSWebservice.RemoteServices_GetRemoteStations
            Return MyBase.Channel.RemoteServices_GetRemoteStations(Webkey)
        End Function
        
        Public Function RemoteServices_GetRemoteStationsAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of RemoteStationObject()) Implements IMyDPSWebservice.RemoteServices_GetRemoteStationsAsync
            Return MyBase.Channel.RemoteServices_GetRemoteStationsAsync(Webkey)
        End Function
        
        Public Function RemoteServices_SaveRemoteStations(ByVal Webkey As String, ByVal Stations() As RemoteStationObject) As Boolean Implements IMyDPSWebservice.RemoteServices_SaveRemoteStations
            Return MyBase.Channel.RemoteServices_SaveRemoteStations(Webkey, Stations)
        End Function
        
        ''' <summary>
        ''' Sends the same stations array as the synchronous form; the task completes when the
        ''' service replies.
        ''' </summary>
        Public Function RemoteServices_SaveRemoteStationsAsync(ByVal Webkey As String, ByVal Stations() As RemoteStationObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_SaveRemoteStationsAsync
            Return MyBase.Channel.RemoteServices_SaveRemoteStationsAsync(Webkey, Stations)
        End Function
        
        ''' <summary>
        ''' FromID is a 64-bit Long and EventID a 32-bit Integer. Both go unchanged into the
        ''' request, and the reply comes back as one GetRemoteDataResponseObject.
        ''' </summary>
        Public Function RemoteServices_GetRemoteData(ByVal Webkey As String, ByVal FromID As Long, ByVal EventID As Integer) As GetRemoteDataResponseObject Implements IMyDPSWebservice.RemoteServices_GetRemoteData
            Return MyBase.Channel.RemoteServices_GetRemoteData(Webkey, FromID, EventID)
        End Function
        
        Public Function RemoteServices_GetRemoteDataAsync(ByVal Webkey As String, ByVal FromID As Long, ByVal EventID As Integer) As System.Threading.Tasks.Task(Of GetRemoteDataResponseObject) Implements IMyDPSWebservice.RemoteServices_GetRemoteDataAsync
            ' The GetRemoteDataResponseObject becomes the task's result once the reply is
            ' deserialized.
            Return MyBase.Channel.RemoteServices_GetRemoteDataAsync(Webkey, FromID, EventID)
        End Function
        
        ''' <summary>
        ''' Sends the tag array and the station's RemoteStationStateObject in the same request.
        ''' RemoteStation_KeepAlive sends the same state type, and
        ''' RemoteServices_GetRemoteStationState returns it.
        ''' </summary>
        Public Function RemoteServices_SaveRemoteData(ByVal Webkey As String, ByVal Tags() As TagObject, ByVal MyState As RemoteStationStateObject) As Boolean Implements IMyDPSWebservice.RemoteServices_SaveRemoteData
            Return MyBase.Channel.RemoteServices_SaveRemoteData(Webkey, Tags, MyState)
        End Function
        
        Public Function RemoteServices_SaveRemoteDataAsync(ByVal Webkey As String, ByVal Tags() As TagObject, ByVal MyState As RemoteStationStateObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_SaveRemoteDataAsync
            ' Awaiting gives the service's Boolean; errors while sending the tags or the state
            ' fault the task instead.
            Return MyBase.Channel.RemoteServices_SaveRemoteDataAsync(Webkey, Tags, MyState)
        End Function
        
        ''' <summary>
        ''' Sends the whole pelviRiaReaderObject rather than just a key, so the service receives
        ''' every member the caller has set.
        ''' </summary>
        Public Function RemoteServices_RemoveReader(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As Boolean Implements IMyDPSWebservice.RemoteServices_RemoveReader
            Return MyBase.Channel.RemoteServices_RemoveReader(Webkey, TheReader)
        End Function
        
        Public Function RemoteServices_RemoveReaderAsync(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_RemoveReaderAsync
            Return MyBase.Channel.RemoteServices_RemoveReaderAsync(Webkey, TheReader)
        End Function
        
        ''' <summary>
        ''' Sends one reader; RemoteServices_SaveReaders is the form for many readers.
        ''' </summary>
        Public Function RemoteServices_SaveReader(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As Boolean Implements IMyDPSWebservice.RemoteServices_SaveReader
            Return MyBase.Channel.RemoteServices_SaveReader(Webkey, TheReader)
        End Function
        
        Public Function RemoteServices_SaveReaderAsync(ByVal Webkey As String, ByVal TheReader As pelviRiaReaderObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_SaveReaderAsync
            Return MyBase.Channel.RemoteServices_SaveReaderAsync(Webkey, TheReader)
        End Function
        
        ''' <summary>
        ''' Takes a whole RemoteStationObject, the type that RemoteServices_GetRemoteStations
        ''' returns, so a fetched item can be passed straight back.
        ''' </summary>
        Public Function RemoteServices_RemoveRemoteStation(ByVal Webkey As String, ByVal TheStation As RemoteStationObject) As Boolean Implements IMyDPSWebservice.RemoteServices_RemoveRemoteStation
            Return MyBase.Channel.RemoteServices_RemoveRemoteStation(Webkey, TheStation)
        End Function
        
        Public Function RemoteServices_RemoveRemoteStationAsync(ByVal Webkey As String, ByVal TheStation As RemoteStationObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_RemoveRemoteStationAsync
            Return MyBase.Channel.RemoteServices_RemoveRemoteStationAsync(Webkey, TheStation)
        End Function
        
        ''' <summary>
        ''' Sends one EventObject and returns a Boolean, unlike UpdateEvent, which returns an
        ''' Integer.
        ''' </summary>
        Public Function RemoteServices_SaveEvent(ByVal WebKey As String, ByVal TheEvent As EventObject) As Boolean Implements IMyDPSWebservice.RemoteServices_SaveEvent
            Return MyBase.Channel.RemoteServices_SaveEvent(WebKey, TheEvent)
        End Function
        
        Public Function RemoteServices_SaveEventAsync(ByVal WebKey As String, ByVal TheEvent As EventObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_SaveEventAsync
            Return MyBase.Channel.RemoteServices_SaveEventAsync(WebKey, TheEvent)
        End Function
        
        ''' <summary>
        ''' Returns an array of the same state type that RemoteStation_KeepAlive sends up.
        ''' </summary>
        Public Function RemoteServices_GetRemoteStationState(ByVal Webkey As String) As RemoteStationStateObject() Implements IMyDPSWebservice.RemoteServices_GetRemoteStationState
            Return MyBase.Channel.RemoteServices_GetRemoteStationState(Webkey)
        End Function
        
        Public Function RemoteServices_GetRemoteStationStateAsync(ByVal Webkey As String) As System.Threading.Tasks.Task(Of RemoteStationStateObject()) Implements IMyDPSWebservice.RemoteServices_GetRemoteStationStateAsync
            Return MyBase.Channel.RemoteServices_GetRemoteStationStateAsync(Webkey)
        End Function
        
        ''' <summary>
        ''' Takes six strings in a fixed order. Because all of them are String, a swapped argument
        ''' still compiles and is sent as it stands. The Boolean is the service's reply.
        ''' </summary>
        Public Function RemoteServices_GiveCommand(ByVal WebKey As String, ByVal EventGUID As String, ByVal StationGUID As String, ByVal TheCommand As String, ByVal Target As String, ByVal Payload As String) As Boolean Implements IMyDPSWebservice.RemoteServices_GiveCommand
            Return MyBase.Channel.RemoteServices_GiveCommand(WebKey, EventGUID, StationGUID, TheCommand, Target, Payload)
        End Function
        
        Public Function RemoteServices_GiveCommandAsync(ByVal WebKey As String, ByVal EventGUID As String, ByVal StationGUID As String, ByVal TheCommand As String, ByVal Target As String, ByVal Payload As String) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteServices_GiveCommandAsync
            Return MyBase.Channel.RemoteServices_GiveCommandAsync(WebKey, EventGUID, StationGUID, TheCommand, Target, Payload)
        End Function
        
        ''' <summary>
        ''' The Licence string goes out as it is; the proxy does not parse or check it.
        ''' </summary>
        Public Function WebWiz_GetLicIDFromLicence(ByVal Webkey As String, ByVal Licence As String) As Integer Implements IMyDPSWebservice.WebWiz_GetLicIDFromLicence
            Return MyBase.Channel.WebWiz_GetLicIDFromLicence(Webkey, Licence)
        End Function
        
        Public Function WebWiz_GetLicIDFromLicenceAsync(ByVal Webkey As String, ByVal Licence As String) As System.Threading.Tasks.Task(Of Integer) Implements IMyDPSWebservice.WebWiz_GetLicIDFromLicenceAsync
            Return MyBase.Channel.WebWiz_GetLicIDFromLicenceAsync(Webkey, Licence)
        End Function
        
        ''' <summary>
        ''' Sends the full state object on every call. The proxy has no timer, so the caller decides
        ''' how often this runs.
        ''' </summary>
        Public Function RemoteStation_KeepAlive(ByVal WebKey As String, ByVal StationState As RemoteStationStateObject) As Boolean Implements IMyDPSWebservice.RemoteStation_KeepAlive
            Return MyBase.Channel.RemoteStation_KeepAlive(WebKey, StationState)
        End Function
        
        Public Function RemoteStation_KeepAliveAsync(ByVal WebKey As String, ByVal StationState As RemoteStationStateObject) As System.Threading.Tasks.Task(Of Boolean) Implements IMyDPSWebservice.RemoteStation_KeepAliveAsync
            ' Lets the caller send the state without blocking its thread, but the Boolean still
            ' has to be read from the task.
            Return MyBase.Channel.RemoteStation_KeepAliveAsync(WebKey, StationState)
        End Function
        
        ''' <summary>
        ''' Takes the licence and the station's GUID and name as strings. Unlike most operations
        ''' here, it takes no webkey.
        ''' </summary>
        Public Function RemoteStation_Login(ByVal Licence As String, ByVal StationGUID As String, ByVal StationName As String) As RemoteStationConfigObject Implements IMyDPSWebservice.RemoteStation_Login
            Return MyBase.Channel.RemoteStation_Login(Licence, StationGUID, StationName)
        End Function
        
        Public Function RemoteStation_LoginAsync(ByVal Licence As String, ByVal StationGUID As String, ByVal StationName As String) As System.Threading.Tasks.Task(Of RemoteStationConfigObject) Implements IMyDPSWebservice.RemoteStation_LoginAsync
            ' The task's result is the RemoteStationConfigObject reply.
            Return MyBase.Channel.RemoteStation_LoginAsync(Licence, StationGUID, StationName)
        End Function
        
        ''' <summary>
        ''' Returns no value, so the caller has no result to check. EventID and TheEvent go in the
        ''' same request.
        ''' </summary>
        Public Sub UpdateRaceProgression(ByVal WebKey As String, ByVal EventID As Integer, ByVal TheEvent As EventObject) Implements IMyDPSWebservice.UpdateRaceProgression
            MyBase.Channel.UpdateRaceProgression(WebKey, EventID, TheEvent)
        End Sub
        
        ''' <summary>
        ''' The task carries no result; awaiting it only brings out an error.
        ''' </summary>
        Public Function UpdateRaceProgressionAsync(ByVal WebKey As String, ByVal EventID As Integer, ByVal TheEvent As EventObject) As System.Threading.Tasks.Task Implements IMyDPSWebservice.UpdateRaceProgressionAsync
            Return MyBase.Channel.UpdateRaceProgressionAsync(WebKey, EventID, TheEvent)
        End Function
        
    End Class
End Namespace
