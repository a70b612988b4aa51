' Runs the main window of a race-timing program: it owns the settings, tag map, distances,
' contestants, tag handler and data service, and exposes them to binding with change notification.
' Start-up begins in the constructor and continues on the first tick of a 100 ms timer, which
' starts a staged load. The load uses completion flags whose setters call CanWeStartStage3,
' CanWeStartStage4 and WeAreDoneLoading, so each stage starts only once the stages it needs have
' reported. While FLAG_ISLOADING is True, live view, lap counter and race progression updates are
' held back. Exports and network checks run off the UI thread and send their changes to bound
' state through the window's dispatcher.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading
Imports obroLor.wsDPS
Imports Valvorix.DispBoard
Imports System.Xml
Imports System.Xml.Serialization
Imports Ionic.Zip
Imports DalleNix
Imports DalleNix.Common
Imports DalleNix.GALMEREXServer
Imports DalleNix.Connector

Partial Public Class vmMainWindow
    Inherits mBase

#Region "Properties"
    ''' <summary>
    ''' Pack URIs of the status images. The Unknown ones are the start values of the two state
    ''' icons, and the setters of InternetUp and WebserviceUp swap in the connected or disconnected
    ''' ones.
    ''' </summary>
    Public IconCloudUnknown As String = "/obroLor;component/Images/GlobeConnectedGrey.png"
    Public IconCloudConnected As String = "/obroLor;component/Images/GlobeConnected.png"
    Public IconCloudDisconnected As String = "/obroLor;component/Images/GlobeDisconnected.png"
    Public IconWebserviceUnknown As String = "/obroLor;component/Images/Server64x64Gray.png"
    Public IconWebserviceUp As String = "/obroLor;component/Images/Server64x64Green.png"
    Public IconWebserviceDown As String = "/obroLor;component/Images/Server64x64Red.png"

    ''' <summary>
    ''' Build number shown in the window header. It goes into the start value of _WindowHeader and
    ''' into CreateHeader, and is handed to mSettings in the constructor.
    ''' </summary>
    Public iBuildNo As Integer = 278
    Public MyForm As MainWindow
    ''' <summary>
    ''' Ticks first after 100 ms to do the one-time start-up work. After that it ticks every 10
    ''' seconds to check the internet and the web service and, on every third tick, to upload cloud
    ''' race progression.
    ''' </summary>
    Private InternetCheckTimer As DispatcherTimer
    ''' <summary>
    ''' Counts down internet-timer ticks between cloud race progression uploads. It is reset to 3,
    ''' so with the 10 second interval an upload goes roughly every 30 seconds.
    ''' </summary>
    Private UpdateRaceProgressionCounter As Integer = 3
    ''' <summary>
    ''' False until the first internet-timer tick has shown the patch message and run ReloadData.
    ''' </summary>
    Private FirstStartupSwitch As Boolean = False

    ''' <summary>
    ''' Half-second timer that drives running times, clocks, race progression and reader pings.
    ''' Update_Tick restarts it only while a distance is started or a clock is running.
    ''' </summary>
    Public tmrUpdater As DispatcherTimer
    Public frmSettings As vSettings2
    Public frmiPicoDock As frmiPicoUndocked

    ''' <summary>
    ''' Runs bgwExport_DoWork. isQuickExport picks QuickExport or QuickResult, isTopNExport limits
    ''' QuickExport to 15 rows, and ExportIsWorking is cleared when the work ends.
    ''' </summary>
    Private bgwExport As BackgroundWorker
    Private isQuickExport As Boolean = True
    Private isTopNExport As Boolean = False
    Private ExportIsWorking As Boolean

    ''' <summary>
    ''' Counts down tmrUpdater ticks. Twenty ticks of 500 ms means race progression and reader pings
    ''' run about every 10 seconds while the timer keeps running.
    ''' </summary>
    Private iUpdateRaceProgress As Integer = 20
    Private _AllLapTypes As List(Of LapTypes)
    Private _AllContestantStates As New List(Of ContestantState)
    ''' <summary>
    ''' While this is True, ReloadData does nothing. CheckBaseSettings sets it when a base folder or
    ''' an event is being chosen.
    ''' </summary>
    Private _FLAG_CHECKINGEVENTFOLDERFILES As Boolean = False

#Region "Internet & Webservice"
    Private _InternetUp As Boolean = False
    ''' <summary>
    ''' Windows API from wininet.dll. Its Boolean result tells whether the system reports an
    ''' internet connection.
    ''' </summary>
    Private Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean

    ''' <summary>
    ''' Set through the dispatcher by CheckInternetConnection. The setter also swaps
    ''' IconInternetState, so the icon follows every assignment, even one of the same value.
    ''' </summary>
    Public Property InternetUp() As Boolean
        Get
            Return _InternetUp
        End Get
        Set(ByVal value As Boolean)
            _InternetUp = value
            OnPropertyChanged("InternetUp")
            If _InternetUp Then
                IconInternetState = IconCloudConnected
            Else
                IconInternetState = IconCloudDisconnected
            End If
        End Set
    End Property

    Private _WebserviceUp As Boolean = False

    ''' <summary>
    ''' Set through the dispatcher by CheckWebservice_Proc. Like InternetUp, each assignment also
    ''' swaps IconWebserviceState.
    ''' </summary>
    Public Property WebserviceUp() As Boolean
        Get
            Return _WebserviceUp
        End Get
        Set(ByVal value As Boolean)
            _WebserviceUp = value
            OnPropertyChanged("WebserviceUp")
            If _WebserviceUp Then
                IconWebserviceState = IconWebserviceUp
            Else
                IconWebserviceState = IconWebserviceDown
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both icons start grey until the first check sets InternetUp or WebserviceUp. These
    ''' initializers read the public icon fields above, which works because instance initializers
    ''' run in declaration order.
    ''' </summary>
    Private _IconWebserviceState As String = IconWebserviceUnknown

    Private _IconInternetState As String = IconCloudUnknown

#End Region

#Region "Info data"
    Private _LastInfoMessages As InfoMessageObject
    ''' <summary>
    ''' Newest message first, because LogIt inserts each one at index 0.
    ''' </summary>
    Private _InfoMessages As New ObservableCollection(Of InfoMessageObject)

    Private _Settings As mSettings 'Object with pelviRiaWIS Settings
    Private _TagMap As vmTagMap 'Holder for tagmap items (contestants with tags)
    Private _Distances As vmDistances 'Distances
    Private _Contestants As vmContestants 'Holder for contestant items
    Private _SelectedContestant As mContestantObject 'Currently selected contestant item in bindings
    Private _TagHandler As vmTagHandler
    Private _SelectedDistance As mDistanceObject

    Private _SearchResult As IEnumerable(Of mContestantObject)
    Private _SelectedSearch As mContestantObject

    Private _pelviRiaList As New ObservableCollection(Of vmiPico)

    Private _SelectediPico As vmConnectoriPico

    Private _RemoteManagement As vmRemoteManagement


    Private _GALMEREXServer As vmGALMEREXServer

    Private _DataService As vmDataServer

    Private _bTagsParsingDone As Boolean = False

    Private _CloudConnected As Boolean
    Private _CloudWebKey As String = ""

#End Region

#Region "VirtualiPico"
    ''' <summary>
    ''' Created with this view-model as its owner during construction, and exposed read-only through
    ''' VirtualiPico.
    ''' </summary>
    Private _VirtualiPico As New mVirtualiPico(Me)
    Private _VirtualiPicoVisibility As Visibility = Visibility.Collapsed
    Private _pelviRiaVisibility As Visibility = Visibility.Visible
#End Region

#Region "External Clocks"
    ''' <summary>
    ''' Boards and clocks loaded by LoadExternalClocks and saved back as one string by
    ''' SaveExternalClocks. Update_Tick, UpdateToGALMEREX and UpdateTimeToExternalClock all read
    ''' this list.
    ''' </summary>
    Private _ExternalClocks As New ObservableCollection(Of mClockObject)
#End Region

#Region "Liveview"
    ''' <summary>
    ''' Most recent passing at index 0, capped by Settings.NoLiveViewItems. UpdateToGALMEREX fills
    ''' it, and WeAreDoneLoading clears it when a load completes.
    ''' </summary>
    Private _LiveView As New ObservableCollection(Of mContestantObject)
    Private _GALMEREXSendLockoutTime As DateTime = Now.AddYears(-1)
    Private _LoadingDataObject As vmLoading

    Private _PostProcessing As vmPostProcessing

#End Region
#Region "Export"
    Private _Export As vmExport
#End Region

#End Region

#Region "New Properties V4"
    ''' <summary>
    ''' Readers read from pelviRiaReaders.txt by LoadiPicos and written back by SaveiPicos. Removal
    ''' and editing find a reader by pelviRiaGUID.
    ''' </summary>
    Private _NewiPicos As New ObservableCollection(Of mNewiPicoBase)
    Private _ListCategories As New ObservableCollection(Of String)
    Private _ListAffiliations As New ObservableCollection(Of String)
    Private _ListDistances As New ObservableCollection(Of String)
    Private _BackgroundImage As String
    ''' <summary>
    ''' Start value only, which CreateHeader replaces once a load completes. iBuildNo is declared
    ''' above, so it already holds 278 here.
    ''' </summary>
    Private _WindowHeader As String = "pelviRia Wis 1.4 - Build " & CStr(iBuildNo) & "."
    Private _EditList As New ObservableCollection(Of mBase)
    Private _EditContestandExpanded As Visibility = Visibility.Collapsed
    Private _CloudStatusIcon As String = IconCloudUnknown
    Private _DownloadButtonVisibility As Visibility = Visibility.Collapsed
    Private _BetaExpiredButton As Visibility = Visibility.Collapsed
    Private _BetaExpiredMessage As Visibility = Visibility.Collapsed
    Private _ExportPanelVisibility As Visibility = Visibility.Collapsed
    Private _ShowLiveViewFilterPanel As Visibility = Visibility.Collapsed
    Private _SelectedLiveViewCheckpoint As String
    ''' <summary>
    ''' OnBib by default. OnResult is the only order that adds a placing column to QuickExport.
    ''' </summary>
    Private _SortOrder As enumSortOrderType = enumSortOrderType.OnBib
    Private _ExportVisibility As Visibility = Visibility.Collapsed
    Private _ExportCount As Integer
    Private _ExportTotalCount As Integer
    Private _PatchMessage As String = ""

    Public Property NewiPicos() As ObservableCollection(Of mNewiPicoBase)
        Get
            Return _NewiPicos
        End Get
        Set(value As ObservableCollection(Of mNewiPicoBase))
            _NewiPicos = value
            OnPropertyChanged("NewiPicos")
        End Set
    End Property

    Public Property RemoteManagement() As vmRemoteManagement
        Get
            Return _RemoteManagement
        End Get
        Set(value As vmRemoteManagement)
            _RemoteManagement = value
            OnPropertyChanged("RemoteManagement")
        End Set
    End Property

    ''' <summary>
    ''' SortOrderImage and SortOrderToolTip are computed from this value, so their change notices
    ''' are raised here too. Without them the sort button would keep its old icon and tooltip.
    ''' </summary>
    Public Property SortOrder() As enumSortOrderType
        Get
            Return _SortOrder
        End Get
        Set(value As enumSortOrderType)
            _SortOrder = value
            OnPropertyChanged("SortOrder")
            OnPropertyChanged("SortOrderImage")
            OnPropertyChanged("SortOrderToolTip")
        End Set
    End Property

    Public Property Settings() As mSettings
        Get
            Return _Settings
        End Get
        Set(value As mSettings)
            _Settings = value
            OnPropertyChanged("Settings")
        End Set
    End Property

    Public Property LastInfoMessages() As InfoMessageObject
        Get
            Return _LastInfoMessages
        End Get
        Set(value As InfoMessageObject)
            _LastInfoMessages = value
            OnPropertyChanged("LastInfoMessages")
        End Set
    End Property

    Public Property InfoMessages() As ObservableCollection(Of InfoMessageObject)
        Get
            Return _InfoMessages
        End Get
        Set(value As ObservableCollection(Of InfoMessageObject))
            _InfoMessages = value
            OnPropertyChanged("InfoMessages")
        End Set
    End Property

    Public Property TagMap() As vmTagMap
        Get
            Return _TagMap
        End Get
        Set(value As vmTagMap)
            _TagMap = value
            OnPropertyChanged("TagMap")
        End Set
    End Property

    Public Property SelectedDistance() As mDistanceObject
        Get
            Return _SelectedDistance
        End Get
        Set(value As mDistanceObject)
            _SelectedDistance = value
            OnPropertyChanged("SelectedDistance")
        End Set
    End Property

    Public Property Distances() As vmDistances
        Get
            Return _Distances
        End Get
        Set(value As vmDistances)
            _Distances = value
            OnPropertyChanged("Distances")
        End Set
    End Property

    Public Property Contestants() As vmContestants
        Get
            Return _Contestants
        End Get
        Set(value As vmContestants)
            _Contestants = value
            OnPropertyChanged("Contestants")
        End Set
    End Property

    ''' <summary>
    ''' The new selection takes over the current EditContestandExpanded state, so the edit panel
    ''' stays open or closed when another contestant is picked. A Nothing selection is stored
    ''' without this step.
    ''' </summary>
    Public Property SelectedContestant() As mContestantObject
        Get
            Return _SelectedContestant
        End Get
        Set(value As mContestantObject)
            If Not value Is Nothing Then
                value.EditContestandExpanded = EditContestandExpanded
            End If
            _SelectedContestant = value
            OnPropertyChanged("SelectedContestant")
        End Set
    End Property

    Public Property SearchResult() As IEnumerable(Of mContestantObject)
        Get
            Return _SearchResult
        End Get
        Set(value As IEnumerable(Of mContestantObject))
            _SearchResult = value
            OnPropertyChanged("SearchResult")
        End Set
    End Property

    Public Property SelectedSearch() As mContestantObject
        Get
            Return _SelectedSearch
        End Get
        Set(value As mContestantObject)
            _SelectedSearch = value
            OnPropertyChanged("SelectedSearch")
        End Set
    End Property

    Public Property TagHandler() As vmTagHandler
        Get
            Return _TagHandler
        End Get
        Set(value As vmTagHandler)
            _TagHandler = value
            OnPropertyChanged("TagHandler")
        End Set
    End Property

    Public Property DataService() As vmDataServer
        Get
            Return _DataService
        End Get
        Set(value As vmDataServer)
            _DataService = value
            OnPropertyChanged("DataService")
        End Set
    End Property

    Public Property PostProcessing() As vmPostProcessing
        Get
            Return _PostProcessing
        End Get
        Set(value As vmPostProcessing)
            _PostProcessing = value
            OnPropertyChanged("PostProcessing")
        End Set
    End Property

    Public Property Export() As vmExport
        Get
            Return _Export
        End Get
        Set(value As vmExport)
            _Export = value
            OnPropertyChanged("Export")
        End Set
    End Property

    Public Property EditList() As ObservableCollection(Of mBase)
        Get
            Return _EditList
        End Get
        Set(value As ObservableCollection(Of mBase))
            _EditList = value
            OnPropertyChanged("EditList")
        End Set
    End Property

    Public Property ListCategories() As ObservableCollection(Of String)
        Get
            Return _ListCategories
        End Get
        Set(value As ObservableCollection(Of String))
            _ListCategories = value
            OnPropertyChanged("ListCategories")
        End Set
    End Property

    Public Property ListAffiliations() As ObservableCollection(Of String)
        Get
            Return _ListAffiliations
        End Get
        Set(value As ObservableCollection(Of String))
            _ListAffiliations = value
            OnPropertyChanged("ListAffiliations")
        End Set
    End Property

    Public Property ListDistances() As ObservableCollection(Of String)
        Get
            Return _ListDistances
        End Get
        Set(value As ObservableCollection(Of String))
            _ListDistances = value
            OnPropertyChanged("ListDistances")
        End Set
    End Property

    ''' <summary>
    ''' Filled once in the constructor. Unlike most properties here, it raises no change notice.
    ''' </summary>
    Public Property AllLapTypes() As List(Of LapTypes)
        Get
            Return _AllLapTypes
        End Get
        Set(value As List(Of LapTypes))
            _AllLapTypes = value
        End Set
    End Property

    Public Property AllContestantStates() As List(Of ContestantState)
        Get
            Return _AllContestantStates
        End Get
        Set(value As List(Of ContestantState))
            _AllContestantStates = value
        End Set
    End Property

    Public Property EditContestandExpanded() As Visibility
        Get
            Return _EditContestandExpanded
        End Get
        Set(value As Visibility)
            _EditContestandExpanded = value
            OnPropertyChanged("EditContestandExpanded")
        End Set
    End Property

    Public Property ExternalClocks() As ObservableCollection(Of mClockObject)
        Get
            Return _ExternalClocks
        End Get
        Set(value As ObservableCollection(Of mClockObject))
            _ExternalClocks = value
            OnPropertyChanged("ExternalClocks")
        End Set
    End Property

    Public Property LiveView() As ObservableCollection(Of mContestantObject)
        Get
            Return _LiveView
        End Get
        Set(value As ObservableCollection(Of mContestantObject))
            _LiveView = value
            OnPropertyChanged("LiveView")
        End Set
    End Property

    Public Property ExportVisibility() As Visibility
        Get
            Return _ExportVisibility
        End Get
        Set(value As Visibility)
            _ExportVisibility = value
            OnPropertyChanged("ExportVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Rows counted so far by the running export. It is updated every 1000 contestants and once at
    ''' the end, always through the dispatcher, because the export runs on bgwExport's thread.
    ''' </summary>
    Public Property ExportCount() As Integer
        Get
            Return _ExportCount
        End Get
        Set(value As Integer)
            _ExportCount = value
            OnPropertyChanged("ExportCount")
        End Set
    End Property

    ''' <summary>
    ''' Set to the search result count before an export starts, and back to 1 when it ends.
    ''' </summary>
    Public Property ExportTotalCount() As Integer
        Get
            Return _ExportTotalCount
        End Get
        Set(value As Integer)
            _ExportTotalCount = value
            OnPropertyChanged("ExportTotalCount")
        End Set
    End Property

    Public Property LoadingDataObject() As vmLoading
        Get
            Return _LoadingDataObject
        End Get
        Set(value As vmLoading)
            _LoadingDataObject = value
            OnPropertyChanged("LoadingDataObject")
        End Set
    End Property

    Public Property PatchMessage() As String
        Get
            Return _PatchMessage
        End Get
        Set(value As String)
            _PatchMessage = value
            OnPropertyChanged("PatchMessage")
        End Set
    End Property

    Public Property SelectedLiveViewCheckpoint() As String
        Get
            Return _SelectedLiveViewCheckpoint
        End Get
        Set(value As String)
            _SelectedLiveViewCheckpoint = value
            OnPropertyChanged("SelectedLiveViewCheckpoint")
        End Set
    End Property

    ''' <summary>
    ''' Stores the chosen checkpoint as the live view filter, then toggles the filter panel.
    ''' </summary>
    Private Sub SetToLiveviewFilter()
        Settings.LiveViewFilter = SelectedLiveViewCheckpoint
        SetLiveViewFilter()
    End Sub

    ''' <summary>
    ''' Stores an empty filter string, then toggles the panel as well.
    ''' </summary>
    Private Sub ClearLiveviewFilter()
        Settings.LiveViewFilter = ""
        SetLiveViewFilter()
    End Sub

    ''' <summary>
    ''' Only flips the filter panel's visibility and stores nothing. Choosing or clearing a filter
    ''' from an open panel therefore also closes it.
    ''' </summary>
    Private Sub SetLiveViewFilter()
        If ShowLiveViewFilterPanel = Visibility.Collapsed Then
            ShowLiveViewFilterPanel = Visibility.Visible
        Else
            ShowLiveViewFilterPanel = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Called from Update_Tick every 20 ticks, and never while loading.
    ''' </summary>
    Private Sub PingReaders()
        For Each MyPico As mNewiPicoBase In NewiPicos
            MyPico.PingReader()
        Next
    End Sub

    ''' <summary>
    ''' Builds one entry per distance with the passed count at each checkpoint, for example a 10K
    ''' with Start 500, Half 480 and Finish 300. Nothing is built while FLAG_ISLOADING is True. The
    ''' list goes to the data service only when Settings.UpdateRaceProgression is on.
    ''' </summary>
    Private Sub CheckRaceProgression()
        Dim rpList As New List(Of wcfRaceProgressionObject)
        If Not FLAG_ISLOADING Then 'Only run if we are not loading data
            For Each mDist As mDistanceObject In Distances.Items
                Dim rpDist As New wcfRaceProgressionObject
                rpDist.DistanceName = mDist.DistanceName
                For Each mCP As mCheckpointObject In mDist.CheckPoints
                    rpDist.Checkpoints.Add(New wcfKeyPairInt(mCP.CheckpointName, mCP.NoContestantsPassed))
                Next
                rpList.Add(rpDist)
            Next

            If Settings.UpdateRaceProgression Then
                DataService.UpdateRaceprogression(rpList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the synchronous wininet result. The web service check it starts runs on its own
    ''' thread and reports later through WebserviceUp, so the return value says nothing about the
    ''' service.
    ''' </summary>
    Public Function CheckInternetConnection() As Boolean
        Dim bRes As Boolean = False
        Dim Description As Integer
        bRes = InternetGetConnectedState(Description, 0)
        Try
            ' InternetUp raises change notices for bound controls, so it is set through the
            ' application dispatcher. When the caller is already on that thread, Invoke runs the
            ' action at once.
            Dim setInternetUp As New Action(Sub() InternetUp = bRes)
            My.Application.Dispatcher.Invoke(setInternetUp, DispatcherPriority.Normal)
        Catch exAll As Exception
            MsgBox(exAll.Message)
        End Try
        CheckWebService()
        Return bRes
    End Function

    ''' <summary>
    ''' Starts a new thread for each call, so a slow or unreachable service does not block the
    ''' caller. The thread ends after one ping.
    ''' </summary>
    Public Sub CheckWebService()
        Dim th1 As New System.Threading.Thread(AddressOf CheckWebservice_Proc)
        th1.Start()
    End Sub

    ''' <summary>
    ''' Forces every contestant through UpdateToGALMEREX, passing the result of Clone with both
    ''' data-server flags set rather than the contestant itself. ForceSend skips the SendToGALMEREX
    ''' test. Because the live view is not suppressed, each one can also reach the live pane and the
    ''' lap counter boards, subject to the loading and repeat rules there.
    ''' </summary>
    Public Sub DoTestExecute()

        For Each con As mContestantObject In Contestants.Items
            Dim tmpCOn As mContestantObject = con.Clone
            tmpCOn.DataServerUpdateFinalResult = True
            tmpCOn.DataServerUpdateLapResult = True
            UpdateToGALMEREX(tmpCOn, False, True)
        Next

    End Sub

    ''' <summary>
    ''' Non-modal window owned by the main window, which receives this view-model through SetData.
    ''' </summary>
    Public Sub ShowUnknwonTags()
        Dim frmTags As New frmUnknownTags
        frmTags.SetData(Me)
        frmTags.Owner = MyForm
        frmTags.Show()
    End Sub

    ''' <summary>
    ''' The serializer is built for the runtime type of Contestants.Items, so the file holds that
    ''' collection type. A cancelled dialog leaves FileName empty, and nothing is written. MyNow is
    ''' taken after the dialog closes, so the reported time covers only the serialization.
    ''' </summary>
    Public Sub ExportContestantsToXML()
        Dim SaveDialog As New Microsoft.Win32.SaveFileDialog
        SaveDialog.Filter = "XML Files|*.xml|All Files|*.*"
        SaveDialog.DefaultExt = ".xml"
        SaveDialog.ShowDialog()
        Dim MyNow As DateTime = Now
        Try
            If SaveDialog.FileName <> "" Then
                ' Using disposes the writer even if Serialize throws. The exception then appears
                ' in the message box below.
                Using sRes As New StreamWriter(SaveDialog.FileName)
                    Dim sRs As New XmlSerializer(Contestants.Items.GetType)
                    sRs.Serialize(sRes, Contestants.Items)
                    sRes.Close()
                End Using
                MsgBox("Contestants exported to [" & SaveDialog.FileName & "]" & vbCrLf & "Time it took to export is " & (Now - MyNow).ToString)
            End If
        Catch ex As Exception
            MsgBox("Unable to export to XML:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows Patch.txt from the program's folder when the file exists and Settings.ShowPatchMessage
    ''' is on. A read failure is ignored and leaves PatchMessage as it was. A blank or
    ''' whitespace-only text opens no window.
    ''' </summary>
    Private Sub CheckPatchMessage()
        Dim newFileName As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\Patch.txt"
        If File.Exists(newFileName) Then
            If Settings.ShowPatchMessage Then
                Try
                    Dim newStreamReader As StreamReader = New StreamReader(newFileName, System.Text.Encoding.UTF8)
                    PatchMessage = newStreamReader.ReadToEnd
                    newStreamReader.Close()
                Catch ex As Exception
                End Try
                If Trim(PatchMessage) <> "" Then
                    Dim textDialog As New frmPatchMessage
                    textDialog.SetData(Me)
                    textDialog.Show()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The whole file is built in memory under a lock on Contestants.Items, with one line per
    ''' contestant after the fixed header.
    ''' </summary>
    Public Sub QuickVodefoneExport()
        Dim FilterFile As String = Settings.EventFolder & "\VodafoneExport.txt"
        Dim sExport As String = "Name Surname,ID Number,Type,PassedKm,Time"

        SyncLock Contestants.Items
            For Each Contestant As mContestantObject In Contestants.Items
                sExport = sExport & vbCrLf & Contestant.ToVodafoneExportString
            Next
        End SyncLock

        Try
            ' Kill throws when the file is missing, and that is ignored. When the old file cannot
            ' be deleted, the check below skips writing, so the old file is left as it was.
            Kill(FilterFile)
        Catch e As Exception

        End Try

        If Not File.Exists(FilterFile) Then
            Using writer As StreamWriter = New StreamWriter(FilterFile, False, Encoding.UTF8)
                writer.WriteLine(sExport)
                writer.Flush()
                writer.Close()
            End Using
            DebugData("Exported to [" & FilterFile & "].", True)
        End If
    End Sub

    ''' <summary>
    ''' Appends one line to Results\&lt;category&gt;.csv in the event folder. Any failure, including
    ''' a missing Results folder, is ignored and the line is lost. QuickResult calls SaveCreateCat
    ''' for a category before its first line, so the header comes first.
    ''' </summary>
    Public Sub SaveToCat(sLine As String, sCat As String)
        Dim FilterFile As String = Settings.EventFolder & "\Results\" & sCat & ".csv"

        Try
            Using writer As StreamWriter = New StreamWriter(FilterFile, True, Encoding.UTF8)
                writer.WriteLine(sLine)
                writer.Flush()
                writer.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a category file afresh: any existing file is deleted, and the new one holds only the
    ''' header. If the delete fails, the old file is kept untouched, because the header is written
    ''' only when no file exists.
    ''' </summary>
    Public Sub SaveCreateCat(sFile As String, sHeader As String)
        Dim ResultFolder As String = Settings.EventFolder & "\Results"

        Try
            If File.Exists(ResultFolder & "\" & sFile & ".csv") Then
                Kill(ResultFolder & "\" & sFile & ".csv")
            End If
        Catch ex As Exception

        End Try

        Try
            If Not File.Exists(ResultFolder & "\" & sFile & ".csv") Then
                Using writer As StreamWriter = New StreamWriter(ResultFolder & "\" & sFile & ".csv", False, Encoding.UTF8)
                    writer.WriteLine(sHeader)
                    writer.Flush()
                    writer.Close()
                End Using
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes All.csv with every contestant of the current search, in search order, numbered from
    ''' 1. It also writes one file per distance and category, numbered from 1 within that file.
    ''' Category files are appended line by line as contestants are met, while All.csv is built in
    ''' memory and written once at the end.
    ''' </summary>
    Public Sub QuickResult()
        Dim MyNow As DateTime = Now
        Dim ResultFolder As String = Settings.EventFolder & "\Results"
        Dim ExtraFields As Integer = 0
        Dim MyContestants As IEnumerable(Of mContestantObject)

        Try
            ' The lock guards only the reading of the reference; the loop below enumerates
            ' SearchQuery outside it and locks each contestant instead. If SearchQuery is Nothing,
            ' SyncLock throws, the exception is swallowed, and MyContestants stays Nothing, which
            ' leads to "Nothing to export".
            SyncLock Contestants.SearchQuery
                MyContestants = Contestants.SearchQuery
            End SyncLock
        Catch ex As Exception

        End Try

        If Not MyContestants Is Nothing Then
            If MyContestants.Count > 0 Then
                ' Results is created here, so that SaveCreateCat and SaveToCat below can write
                ' into it.
                If Not Directory.Exists(ResultFolder) Then Directory.CreateDirectory(ResultFolder)

                DebugData("Starting export at " & MyNow.ToString, True)

                Dim FilterFile As String = ResultFolder & "\All.csv"
                ' The placing column comes first, followed by the column titles from the window
                ' resource prmptQuickExport.
                Dim sHead As String = "Pl;" & GetResource("prmptQuickExport")

                ' Extra data columns are named from the first contestant only. ExtraFields counts
                ' them and tells ToQuickExportString how many extra values each row carries, so
                ' every contestant is taken to have the same extra keys as the first.
                If Settings.ExpandedQuickExport Then
                    Try
                        For Each Extra As mKeyPair In MyContestants(0).ExtraData
                            sHead = sHead & ";" & Extra.KeyName
                            ExtraFields = ExtraFields + 1
                        Next
                    Catch ex As Exception

                    End Try
                End If

                Try
                    ' Checkpoint columns are likewise named from the first contestant's
                    ' checkpoints. A failure here leaves the header with whatever columns were
                    ' added so far.
                    For Each checkpoint As mCheckpointTimeObject In MyContestants(0).CheckPoints
                        sHead = sHead & ";" & checkpoint.CheckpointName
                    Next
                Catch ex As Exception

                End Try

                ' Copy of the header taken before sHead starts collecting rows. Every new category
                ' file starts with it.
                Dim sFullHead As String = sHead

                ' One entry per distance-category key, holding the placing that the next
                ' contestant of that key will get.
                Dim KeySave As New List(Of mKeyPair)

                Dim Count As Integer = 1
                Dim ProgressCount As Integer = 1000

                Try
                    ' Each contestant is locked while its row is formatted and written, so code
                    ' that locks the same contestant cannot change it mid-row.
                    For Each Contestant As mContestantObject In MyContestants
                        SyncLock Contestant
                            Dim tmpString As String = Contestant.ToQuickExportString(ExtraFields)
                            Dim bFound As Boolean = False
                            Dim iPos As Integer
                            Dim iCount As Integer
                            For Each Key As mKeyPair In KeySave
                                ' The key is the distance, a dash and the lower-cased category, so
                                ' "Men" and "men" share a file while the case of the distance
                                ' still matters. Example: A in 5K-Men gets 1 and the entry stores
                                ' 2; B in 5K-Women gets 1 in its own file; C in 5K-men finds the
                                ' entry, gets 2, and the entry becomes 3.
                                If Key.KeyName = Contestant.Distance & "-" & Contestant.Categorie.ToLower Then
                                    iPos = Key.KeyValue
                                    Key.KeyValue = Key.KeyValue + 1
                                    bFound = True
                                    Exit For
                                End If
                                iCount = iCount + 1
                            Next
                            ' First contestant of a key: placing 1 is written, 2 is stored for the
                            ' next one, and the category file is recreated with the header before
                            ' the line is appended.
                            If Not bFound Then
                                KeySave.Add(New mKeyPair(Contestant.Distance & "-" & Contestant.Categorie.ToLower, 2))
                                iPos = 1
                                SaveCreateCat(Contestant.Distance & "-" & Contestant.Categorie.ToLower, sFullHead)
                            End If
                            SaveToCat(CStr(iPos) & ";" & tmpString, Contestant.Distance & "-" & Contestant.Categorie.ToLower)

                            ' All.csv numbering runs over all contestants, whatever their
                            ' category.
                            sHead = sHead & vbCrLf & CStr(Count) & ";" & tmpString
                        End SyncLock
                        Count = Count + 1
                        ProgressCount = ProgressCount - 1
                        ' Progress is pushed to the window only every 1000 contestants, to keep
                        ' dispatcher calls few. With 2500 contestants, ExportCount reads 1001,
                        ' 2001 and finally 2501, because Count already holds the next row number.
                        If ProgressCount <= 0 Then
                            Dim View As New Action(Sub() ExportCount = Count)
                            MyForm.Dispatcher.Invoke(View, DispatcherPriority.Normal)
                            ProgressCount = 1000
                        End If
                    Next
                Catch ex As Exception
                    DebugData("Unable to export data:" & vbCrLf & ex.Message, True)
                End Try

                ' Final progress is reported even when the loop stopped part-way through an
                ' exception.
                Dim GUI As New Action(Sub() ExportCount = Count)
                MyForm.Dispatcher.Invoke(GUI, DispatcherPriority.Normal)

                ' Average time per contestant in ticks. For example, 2 s for 1000 contestants is
                ' 20,000 ticks, or 2 ms. Count stays 1 when no contestant was written, and then this
                ' line is skipped.
                If Count > 1 Then
                    DebugData("[" & ResultFolder & "] Exported " & (Count - 1).ToString & " contestants in " & (Now - MyNow).ToString & ", that is " & New TimeSpan(CInt((Now - MyNow).Ticks / (Count - 1))).ToString & " per contestant.", True)
                End If

                Try
                    If File.Exists(FilterFile) Then
                        Kill(FilterFile)
                    End If
                Catch ex As Exception
                    MsgBox("Unable to save file to disk" & vbCrLf & ex.Message)
                End Try

                If Not File.Exists(FilterFile) Then
                    Using writer As StreamWriter = New StreamWriter(FilterFile, False, Encoding.UTF8)
                        writer.WriteLine(sHead)
                        writer.Flush()
                        writer.Close()
                    End Using
                End If
            Else
                DebugData("Nothing to export.", True)
            End If
        Else
            DebugData("Nothing to export.", True)
        End If

    End Sub

    ''' <summary>
    ''' The old file is deleted first. The new one is written only if that deletion worked, so a
    ''' locked file keeps its old contents and a message reports that nothing was written.
    ''' </summary>
    Public Sub QuickExport()
        ' Writes QuickExport.csv in the event folder: a header, then one row per contestant of the
        ' current search, with a placing column only when SortOrder is OnResult.
        Dim FilterFile As String = Settings.EventFolder & "\QuickExport.csv"
        Dim sExport As String
        Dim ExtraFields As Integer = 0
        Dim MyNow As DateTime = Now
        Dim MyContestants As IEnumerable(Of mContestantObject)
        Dim Count As Integer
        ' The delete happens before the contestants are read, so even an empty search removes the
        ' old file.
        Try
            If File.Exists(FilterFile) Then
                Kill(FilterFile)
            End If
        Catch ex As Exception
            MsgBox("Unable to save file to disk" & vbCrLf & ex.Message)
        End Try

        Try
            ' As in QuickResult, only the reference is read under the lock. A Nothing SearchQuery
            ' makes SyncLock throw, which leaves MyContestants Nothing and leads to "Nothing to
            ' export".
            SyncLock Contestants.SearchQuery
                MyContestants = Contestants.SearchQuery
            End SyncLock
        Catch ex As Exception

        End Try

        DebugData("Starting export at " & MyNow.ToString, True)

        If Not MyContestants Is Nothing Then
            If MyContestants.Count > 0 Then
                Try
                    If Not File.Exists(FilterFile) Then
                        Using writer As StreamWriter = New StreamWriter(FilterFile, False, Encoding.UTF8)
                            ' Placings are written only for OnResult order. In bib or warnings
                            ' order, neither the header nor the rows carry a number.
                            If SortOrder = enumSortOrderType.OnResult Then
                                sExport = "Pl;" & GetResource("prmptQuickExport")
                            Else
                                sExport = GetResource("prmptQuickExport")
                            End If
                            ' Extra columns and checkpoint columns are named from the first
                            ' contestant, and ExtraFields tells ToQuickExportString how many extra
                            ' values to write, as in QuickResult.
                            If Settings.ExpandedQuickExport Then
                                Try
                                    For Each Extra As mKeyPair In MyContestants(0).ExtraData
                                        sExport = sExport & ";" & Extra.KeyName
                                        ExtraFields = ExtraFields + 1
                                    Next
                                Catch ex As Exception

                                End Try

                            End If

                            Try
                                For Each checkpoint As mCheckpointTimeObject In MyContestants(0).CheckPoints
                                    sExport = sExport & ";" & checkpoint.CheckpointName
                                Next
                            Catch ex As Exception

                            End Try

                            writer.WriteLine(sExport)
                            sExport = ""
                            writer.Flush()
                            DebugData("Starting on contestant at " & (Now - MyNow).ToString & ".", True)
                            Count = 1
                            Dim ProgressCount As Integer = 1000
                            ' With isTopNExport set, the loop leaves after the 15th contestant. A
                            ' top-N export therefore has at most 15 rows, and the log reports that
                            ' many.
                            Dim TopNCount As Integer = 15
                            For Each Contestant As mContestantObject In MyContestants
                                SyncLock Contestant
                                    ' Count is the placing written on this row, and it advances
                                    ' right after. It always equals one plus the number of rows
                                    ' written.
                                    If SortOrder = enumSortOrderType.OnResult Then
                                        sExport = CStr(Count) & ";" & Contestant.ToQuickExportString(ExtraFields)
                                    Else
                                        sExport = Contestant.ToQuickExportString(ExtraFields)
                                    End If
                                    Count = Count + 1
                                    writer.WriteLine(sExport)
                                    sExport = ""
                                    ProgressCount = ProgressCount - 1
                                    ' Same 1000-row progress step as in QuickResult.
                                    If ProgressCount <= 0 Then
                                        Dim GUI As New Action(Sub() ExportCount = Count)
                                        MyForm.Dispatcher.Invoke(GUI, DispatcherPriority.Normal)
                                        ProgressCount = 1000
                                    End If
                                End SyncLock
                                If isTopNExport Then
                                    TopNCount = TopNCount - 1
                                    If TopNCount <= 0 Then Exit For
                                End If
                            Next
                            Dim GUI2 As New Action(Sub() ExportCount = Count)
                            MyForm.Dispatcher.Invoke(GUI2, DispatcherPriority.Normal)

                            writer.Flush()
                            writer.Close()
                            ' The search had at least one contestant, so Count is at least 2 here
                            ' and the per-contestant division never divides by zero.
                            DebugData("Exported " & (Count - 1).ToString & " contestants in " & (Now - MyNow).ToString & ", that is " & New TimeSpan(CInt((Now - MyNow).Ticks / (Count - 1))).ToString & " per contestant.", True)
                        End Using
                    End If
                Catch ex As Exception
                    DebugData("Unable to export data." & vbCrLf & ex.Message, True)
                End Try
            Else
                DebugData("Nothing to export.", True)
            End If
        Else
            DebugData("Nothing to export.", True)
        End If

    End Sub

    ''' <summary>
    ''' Writes the current search as plain quick-export rows, without header or extra columns, in
    ''' ISO-8859-1 to ExportUNL.txt. It then zips the file into ExportUNL.zip and passes the zip to
    ''' SendZipToUNL. The text file is deleted before writing, and ZipFile deletes it again after
    ''' zipping.
    ''' </summary>
    Public Sub DoExportUNLExecute()
        Dim FilterFile As String = Settings.EventFolder & "\ExportUNL"
        Dim MyNow As DateTime = Now
        Try
            ' Kill throws when the file is missing, and that is ignored. A file that could not be
            ' deleted makes the File.Exists check below skip the whole export.
            Kill(FilterFile & ".txt")
        Catch ex As Exception

        End Try

        Dim MyContestants As IEnumerable(Of mContestantObject)
        Try
            SyncLock Contestants.SearchQuery
                MyContestants = Contestants.SearchQuery
            End SyncLock
        Catch ex As Exception

        End Try

        DebugData("Starting export at " & MyNow.ToString, True)

        If Not MyContestants Is Nothing Then
            If MyContestants.Count > 0 Then
                Try
                    If Not File.Exists(FilterFile & ".txt") Then
                        ' ISO-8859-1 is used here, rather than the UTF-8 of the other exports. It
                        ' cannot hold characters outside Latin-1, so the encoder replaces them.
                        Dim MyEncoder As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
                        Using writer As StreamWriter = New StreamWriter(FilterFile & ".txt", False, MyEncoder)
                            Dim Count As Integer = 1
                            For Each Contestant As mContestantObject In MyContestants
                                SyncLock Contestant
                                    writer.WriteLine(Contestant.ToQuickExportString(0))
                                End SyncLock
                                Count = Count + 1
                            Next

                            Dim GUI2 As New Action(Sub() ExportCount = Count)
                            MyForm.Dispatcher.Invoke(GUI2, DispatcherPriority.Normal)

                            writer.Flush()
                            writer.Close()
                            ' The writer is flushed and closed first, so the file is complete when
                            ' ZipFile adds it.
                            ZipFile(FilterFile & ".txt", Settings.EventFolder & "\ExportUNL.zip")
                            SendZipToUNL(Settings.EventFolder & "\ExportUNL.zip")
                            If Count > 1 Then
                                DebugData("Exported " & (Count - 1).ToString & " contestants in " & (Now - MyNow).ToString & ", that is " & New TimeSpan(CInt((Now - MyNow).Ticks / (Count - 1))).ToString & " per contestant.", True)
                            Else
                                DebugData("Nothing to export", True)
                            End If

                        End Using
                    End If
                Catch ex As Exception
                    DebugData("Unable to export data." & vbCrLf & ex.Message, True)
                End Try
            Else
                DebugData("Nothing to export.", True)
            End If
        Else
            DebugData("Nothing to export.", True)
        End If
    End Sub

    ''' <summary>
    ''' Replaces sZipFile with a zip that holds FileToZip at its root, then deletes FileToZip.
    ''' Ionic.Zip.ZipFile is written out in full because this method's own name would hide it. Any
    ''' failure is ignored, and if saving fails the text file is not deleted.
    ''' </summary>
    Private Sub ZipFile(FileToZip As String, sZipFile As String)

        Try
            If File.Exists(sZipFile) Then
                Kill(sZipFile)
            End If
        Catch ex As Exception

        End Try

        Try
            Using z As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
                z.AddFile(FileToZip, "/")
                z.Save(sZipFile)
            End Using
            Kill(FileToZip)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SendZipToUNL(TheZipFile As String)
        If File.Exists(TheZipFile) Then

        End If
    End Sub

    ''' <summary>
    ''' Both changes run on the window's dispatcher, because InfoMessages and LastInfoMessages are
    ''' bound and this method is also called from worker threads. The list and LastInfoMessages each
    ''' get their own InfoMessageObject instance. Failures are ignored.
    ''' </summary>
    Public Sub LogIt(Subject As String, Body As String, Severity As MessageState)
        Try
            Dim addMessage As New Action(Sub()
                                       InfoMessages.Insert(0, New InfoMessageObject(Subject, Body, Severity, Me))
                                       LastInfoMessages = New InfoMessageObject(Subject, Body, Severity, Me)
                                   End Sub)
            MyForm.Dispatcher.Invoke(addMessage, DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Non-modal window bound straight to InfoMessages, so new messages appear in it as they
    ''' arrive.
    ''' </summary>
    Private Sub ShowLogs()
        Dim frmlogs As New frmLogs
        frmlogs.DataContext = InfoMessages
        frmlogs.Show()
    End Sub

    ''' <summary>
    ''' Only asks the user. The reload runs on a Yes answer, with the warning text taken from the
    ''' prmptEditDistanceWarning resource.
    ''' </summary>
    Public Sub DistanceCheckpointHaveChanged(MyDistance As mDistanceObject)
        If MsgBox(GetResource("prmptEditDistanceWarning") & vbCrLf & "Would you like to reload now?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            ReloadData()
        End If
    End Sub

    ''' <summary>
    ''' A contestant is sent when it has a result, or when any checkpoint other than the start has
    ''' state Passed, LapTooSlow or LapTooFast. Example: a passed Start checkpoint and no result
    ''' gives False. The checkpoint loop is skipped once a result has been found, and also when
    ''' CheckPoints is Nothing.
    ''' </summary>
    Private Function SendToGALMEREX(ByVal csCont As mContestantObject) As Boolean
        Dim Send As Boolean = False

        If csCont.Result <> "" Then
            Send = True
        End If

        If Not csCont.CheckPoints Is Nothing And Not Send Then
            For Each mc As mCheckpointTimeObject In csCont.CheckPoints
                If mc.Type <> CheckPointType.Start Then
                    If mc.State = ResultState.Passed Or mc.State = ResultState.LapTooSlow Or mc.State = ResultState.LapTooFast Then
                        Send = True
                        Exit For
                    End If
                End If
            Next
        End If

        Return Send
    End Function

    ''' <summary>
    ''' The import window gets this view-model through LoadData and opens non-modally.
    ''' </summary>
    Public Sub DoImportExecute()
        Dim frmImport As New vImport
        frmImport.LoadData(Me)
        frmImport.Show()
    End Sub

    ''' <summary>
    ''' Contestants go to Contestants.txt in the event folder, the same file that stage 3 of the
    ''' load reads them from.
    ''' </summary>
    Public Sub SaveAll()
        Contestants.SaveContestants(Settings.EventFolder & "\Contestants.txt")
        Distances.SaveDistances()
    End Sub

    ''' <summary>
    ''' Logged to the message list only, not to Debug.txt.
    ''' </summary>
    Private Sub ReceiveInfo(ByVal sInfo As String)
        LogIt(sInfo, "", MessageState.Info)
    End Sub

    ''' <summary>
    ''' Every debug line goes to the message list. ToFile also appends it to Debug.txt.
    ''' </summary>
    Public Sub DebugData(ByVal sInfo As String, ToFile As Boolean)
        LogIt(sInfo, "", MessageState.Info)
        If ToFile Then DebugToFile(sInfo)
    End Sub

    ''' <summary>
    ''' Appends to Debug.txt under the common application data folder. CheckBaseSettings deletes
    ''' that file at start-up, so it covers one run. Each line starts with the long time and
    ''' three-digit milliseconds; for example, 7 ms gives ".007". Write failures, including a
    ''' missing folder, are ignored.
    ''' </summary>
    Public Sub DebugToFile(ByVal strSave As String)
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\Debug.txt"
        Try
            Using sw As StreamWriter = New StreamWriter(sFile, True)
                sw.WriteLine(Now.ToLongTimeString & "." & Make3(CStr(Now.Millisecond)) & vbTab & strSave)
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DoAddBiBToUnKnownTag()
        ' Cancel returns an empty string, which fails IsNumeric, so nothing is added.
        Dim sBib As String = InputBox("Enter the bib number for tag " & TagHandler.SelectedUnknownTag.TagIDString & ":", "Enter bib", "")
        ' IsNumeric also accepts decimals, which CInt rounds, so "12.7" becomes bib 13.
        If IsNumeric(sBib) Then TagMap.AddEntry(CInt(sBib), TagHandler.SelectedUnknownTag.TagIDString)
    End Sub

    ''' <summary>
    ''' Passes a contestant update on to the data service, the live view and the lap counter boards.
    ''' Nothing happens unless SendToGALMEREX finds something to show or ForceSend is set, and
    ''' nothing at all happens while FLAG_ISLOADING is True. SupressLiveView skips the data service
    ''' and the live pane, but not the lap counters.
    ''' </summary>
    Public Sub UpdateToGALMEREX(ByVal SyncObject As mContestantObject, Optional SupressLiveView As Boolean = False, Optional ForceSend As Boolean = False)
        If SendToGALMEREX(SyncObject) Or ForceSend Then
            If FLAG_ISLOADING Then

            Else
                If Not SupressLiveView Then
                    ' Sent before the repeat check below, so a repeated bib still reaches the data
                    ' service.
                    DataService.NewUpdateContestant(SyncObject, True)
                End If
                Dim FlagNotSend As Boolean = False

                ' A bib equal to the top live view row is held back as a repeat. Only the newest
                ' row is compared, so the same bib can appear again once another bib has come in
                ' between.
                If Settings.PreventDoubleItemInLiveview Then
                    If LiveView.Count > 0 Then
                        If LiveView(0).BibNumber = SyncObject.BibNumber Then
                            FlagNotSend = True
                        End If
                    End If
                End If

                ' Each row is a separate Clone result, not SyncObject itself. With the filter on,
                ' only passings whose LastLapName equals Settings.LiveViewFilter are shown. A row
                ' whose last lap is "Finish" flashes orange; any other row flashes green.
                If Not FLAG_ISLOADING And Settings.ShowLivePane And Not SupressLiveView Then
                    If Not FlagNotSend Then
                        If Not Settings.LiveViewFilterOn Then
                            LiveView.Insert(0, SyncObject.Clone)
                            If LiveView(0).LastLapName = "Finish" Then
                                LiveView(0).StartFlashingOrange = True
                            Else
                                LiveView(0).StartFlashingGreen = True
                            End If
                        Else
                            If SyncObject.LastLapName = Settings.LiveViewFilter Then
                                LiveView.Insert(0, SyncObject.Clone)
                                If LiveView(0).LastLapName = "Finish" Then
                                    LiveView(0).StartFlashingOrange = True
                                Else
                                    LiveView(0).StartFlashingGreen = True
                                End If
                            End If
                        End If
                    End If
                End If
                ' Removes at most one row per call, from the oldest end; with NoLiveViewItems 10,
                ' an 11th row drops the oldest. If the limit is lowered, the list shrinks by one
                ' row per later update. This step also runs when the row was held back or
                ' suppressed.
                If LiveView.Count > Settings.NoLiveViewItems Then
                    LiveView.RemoveAt(LiveView.Count - 1)
                End If

                ' Lap counter boards get their own clone. They get it even when the live pane is
                ' hidden or suppressed, but not when the bib was held back as a repeat, and only
                ' while the lap-counter option is licensed.
                If Not FlagNotSend And Not FLAG_ISLOADING And Settings.OptionLapCounter Then
                    For Each Clock In ExternalClocks
                        ' Only mClockLapCounter boards receive contestants; every other clock type
                        ' in ExternalClocks is passed over.
                        Dim oClockLC As mClockLapCounter = TryCast(Clock, mClockLapCounter)
                        If Not oClockLC Is Nothing Then
                            oClockLC.UpdateContestant(SyncObject.Clone)
                        End If
                    Next
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Start-up checks, run from the constructor before the data objects exist. They delete the
    ''' previous Debug.txt, make sure a base folder and an event folder exist, and ask for a licence
    ''' when none is stored.
    ''' </summary>
    Private Sub CheckBaseSettings()
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\Debug.txt"
        If File.Exists(sFile) Then
            Try
                Kill(sFile)
            Catch ex As Exception

            End Try
        End If
        ' When the base folder is missing, the user must pick one. If the picked folder does not
        ' exist either, the program ends.
        If Not Directory.Exists(Settings.BaseFolder) Then
            Dim Base As New frmSelectBaseFolder
            Base.ShowDialog()
            If Directory.Exists(Base.BaseFolder) Then
                Settings.BaseFolder = Base.BaseFolder
                FLAG_CHECKINGEVENTFOLDERFILES = True
            Else
                End
            End If
            Try
                Base = Nothing
            Catch ex As Exception

            End Try
            End
        End If
        ' Loops until an event folder exists. If the base folder has any subfolder, the event
        ' picker opens, and FLAG_CHECKINGEVENTFOLDERFILES is set so that ReloadData does nothing
        ' meanwhile. Otherwise the new-event dialog opens, and when it reports a created event,
        ' EventFolder becomes BaseFolder\EventName.
        If Not Directory.Exists(Settings.EventFolder) Then
            While Not Directory.Exists(Settings.EventFolder)
                Dim EventExists As Boolean = False
                ' Only whether at least one subfolder exists matters, so the loop stops at the
                ' first one.
                Dim AllEvents() As String = Directory.GetDirectories(Settings.BaseFolder)
                For Each Ev As String In AllEvents
                    EventExists = True
                    Exit For
                Next
                If EventExists Then
                    Dim new2Event As New frmSelectEvent
                    new2Event.SetDataContext(Me)
                    FLAG_CHECKINGEVENTFOLDERFILES = True
                    new2Event.ShowDialog()
                    Try
                    Catch ex As Exception

                    End Try
                Else
                    Dim NewEvent As New frmNewEvent
                    NewEvent.BaseFolder = Settings.BaseFolder
                    NewEvent.ShowDialog()
                    If Not NewEvent.MyData Is Nothing Then
                        If NewEvent.MyData.NewEventHasBeenCreated Then
                            Settings.EventFolder = Settings.BaseFolder & "\" & NewEvent.MyData.EventName
                        End If
                    End If
                    Try
                        NewEvent = Nothing
                    Catch ex As Exception

                    End Try
                End If
            End While
            ' Once a folder exists, the settings are saved, a new instance of the program is
            ' started and this one ends. The rest of start-up then runs in the new process with
            ' the chosen event.
            Settings.SaveSettings()
            System.Diagnostics.Process.Start(System.Windows.Application.ResourceAssembly.Location)
            End
        End If
        ' An empty licence opens the licence dialog. Its value goes to both Settings and the
        ' validator, and validation starts; CreateHeader later reads the validator's state.
        If Settings.Licence = "" Then
            Dim newLicence As New frmEnterLicence
            newLicence.ShowDialog()
            Settings.Licence = newLicence.Licence
            Settings.Validator.Licence = newLicence.Licence

            Try
                newLicence = Nothing
            Catch ex As Exception

            End Try
            Settings.Validator.StartValidation()
        End If
    End Sub

    ''' <summary>
    ''' Each call gets its own BackgroundWorker, so the socket work stays off the UI thread and
    ''' calls for different clocks can overlap. A failure to start the worker is ignored.
    ''' </summary>
    Public Sub UpdateTimeToExternalClock(ByVal TheClock As mClockObject)
        Dim bgwUpdateClock As New BackgroundWorker
        AddHandler bgwUpdateClock.DoWork, AddressOf UpdateTimeToExternalClock_DowWork
        Try
            bgwUpdateClock.RunWorkerAsync(TheClock)
        Catch ex2 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The add dialog receives the lap counter licence flag and is owned by the main window.
    ''' </summary>
    Public Sub DoAddExternalClock()
        Dim frmAddClock As New frmAddAuxClock
        frmAddClock.DoInit(Me, Settings.OptionLapCounter)
        frmAddClock.Owner = MyForm
        frmAddClock.Show()
    End Sub

    ''' <summary>
    ''' Serializes the clocks into one string, with records joined by ^ and fields by #. BTB gives
    ''' name#ip#port#BTB. A lap counter gives name#ip#port#LAPGraph or #LAPTab, then
    ''' lines#bibsize#format. A micro tab gives name#ip#port#MicroGraph or #MicroTab.
    ''' LoadExternalClocks reads this back and upper-cases the type field.
    ''' </summary>
    Public Sub SaveExternalClocks()
        Dim sClocks As String = ""
        For Each ClockObj As mClockObject In ExternalClocks
            ' Types are tested in the order BTB, lap counter, micro tab. A clock of any other type
            ' is left out of the string.
            Dim bc As mClockBTB = TryCast(ClockObj, mClockBTB)
            Dim lc As mClockLapCounter = TryCast(ClockObj, mClockLapCounter)
            If Not bc Is Nothing Then
                If sClocks = "" Then
                    sClocks = ClockObj.ClockName & "#" & ClockObj.IPAdress & "#" & ClockObj.Port & "#" & "BTB"
                Else
                    sClocks = sClocks & "^" & ClockObj.ClockName & "#" & ClockObj.IPAdress & "#" & ClockObj.Port & "#" & "BTB"
                End If
            Else
                If Not lc Is Nothing Then
                    Dim strModel As String = ""
                    ' Model UiM6TN is written as the graph variant and any other model as the tab
                    ' variant. LoadExternalClocks maps them back to UiM6TN and UiM2T.
                    If lc.ModelType = Valvorix.DispBoard.Manager.Model.UiM6TN Then
                        strModel = "#LAPGraph"
                    Else
                        strModel = "#LAPTab"
                    End If
                    If sClocks = "" Then
                        ' strModel already begins with #, so the port and type join as
                        ' port#LAPGraph.
                        sClocks = lc.ClockName & "#" & lc.IPAdress & "#" & lc.Port & strModel & "#" & lc.NoLines & "#" & lc.BibSize & "#" & lc.SelectedDisplayFormat

                    Else
                        sClocks = sClocks & "^" & lc.ClockName & "#" & lc.IPAdress & "#" & lc.Port & strModel & "#" & lc.NoLines & "#" & lc.BibSize & "#" & lc.SelectedDisplayFormat
                    End If
                Else
                    Dim mt As mClockMicroTab = TryCast(ClockObj, mClockMicroTab)
                    If Not mt Is Nothing Then
                        Dim strModel As String = ""
                        If mt.ModelType = Valvorix.DispBoard.Manager.Model.UiM6TN Then
                            strModel = "#MicroGraph"
                        Else
                            strModel = "#MicroTab"
                        End If
                        If sClocks = "" Then
                            sClocks = ClockObj.ClockName & "#" & ClockObj.IPAdress & "#" & ClockObj.Port & strModel
                        Else
                            sClocks = sClocks & "^" & ClockObj.ClockName & "#" & ClockObj.IPAdress & "#" & ClockObj.Port & strModel
                        End If
                    End If
                End If
            End If
        Next
        Settings.ExternalClocks = sClocks
    End Sub

    ''' <summary>
    ''' Writes one line per contestant: bib, last name with middle name, first name, then
    ''' ",affiliation" unless the affiliation is "-". Trim drops the space when the middle name is
    ''' empty, so bib 7, Last, empty middle, First and affiliation "-" gives "7,Last,First". Lines
    ''' are joined by CRLF, with none after the last.
    ''' </summary>
    Public Sub DoCreatePPLFile()

        Dim SaveDialog As New Microsoft.Win32.SaveFileDialog
        SaveDialog.DefaultExt = ".ppl"
        SaveDialog.Filter = GetResource("filterPPL")
        SaveDialog.FileName = "Lynx.ppl"
        SaveDialog.OverwritePrompt = True
        Dim DlgAnswer As Boolean? = SaveDialog.ShowDialog()
        ' ShowDialog returns True only when the user confirmed a file name. Nothing or False
        ' writes nothing.
        If Not DlgAnswer Is Nothing Then
            If DlgAnswer Then
                Dim sType As String = ""
                For Each mc As mContestantObject In Contestants.Items
                    If mc.Affiliation = "-" Then 'Ppl
                        If sType = "" Then
                            sType = mc.BibNumber & "," & Trim(mc.LastName & " " & mc.MiddelName) & "," & mc.FirstName
                        Else
                            sType = sType & vbCrLf & mc.BibNumber & "," & Trim(mc.LastName & " " & mc.MiddelName) & "," & mc.FirstName
                        End If
                    Else 'Vip 
                        If sType = "" Then
                            sType = mc.BibNumber & "," & Trim(mc.LastName & " " & mc.MiddelName) & "," & mc.FirstName & "," & mc.Affiliation
                        Else
                            sType = sType & vbCrLf & mc.BibNumber & "," & Trim(mc.LastName & " " & mc.MiddelName) & "," & mc.FirstName & "," & mc.Affiliation
                        End If
                    End If
                Next
                ' The old file is deleted first. If that fails, StreamWriter with append False
                ' still overwrites it.
                If File.Exists(SaveDialog.FileName) Then
                    Try
                        Kill(SaveDialog.FileName)
                    Catch ex As Exception
                    End Try
                End If
                Try
                    Using sw As StreamWriter = New StreamWriter(SaveDialog.FileName, False)
                        sw.Write(sType)
                        sw.Flush()
                        sw.Close()
                    End Using

                    LogIt(GetResource("prmptPPLCreated") & " " & SaveDialog.FileName, "", MessageState.Info)
                Catch ex As Exception
                    MsgBox(GetResource("errCreatePPL") & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, GetResource("errCreatePPLHeader"))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks Name up from the main window's resources and those above it. When it is not found, it
    ''' returns DefaultValue, which is empty unless given.
    ''' </summary>
    Public Function GetResource(ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        GetResource = DefaultValue
        Dim RetVal As String = MyForm.TryFindResource(Name)
        If Not RetVal Is Nothing Then GetResource = RetVal
    End Function

    ''' <summary>
    ''' LicenceOk adds no suffix; states not listed get " - DEMO.".
    ''' </summary>
    Public Sub CreateHeader()
        Dim FormHeader As String = ""

        ' Resource text, build number and event folder come first. The validator's licence state
        ' then picks the suffix.
        FormHeader = GetResource("lblMainWindowHeader") & " " & CStr(iBuildNo) & " - " & " " & Settings.EventFolder

        Select Case Settings.Validator.State
            Case ValidatorReturnState.Warning
                FormHeader = FormHeader & " - License warning, contact Northwind Support."
            Case ValidatorReturnState.Expired
                FormHeader = FormHeader & " - License has expired, demo mode."
            Case ValidatorReturnState.Disabled
                FormHeader = FormHeader & " - License has been disabled, demo mode."
            Case ValidatorReturnState.NotFound
                FormHeader = FormHeader & " - Unknown license, demo mode."
            Case ValidatorReturnState.LicenceOk
            Case Else
                FormHeader = FormHeader & " - DEMO."
        End Select

        WindowHeader = FormHeader
    End Sub

    ''' <summary>
    ''' Appends the raw tag text with CRLF to Tags.txt. When the event folder is missing, nothing is
    ''' written and nothing is logged.
    ''' </summary>
    Public Sub SaveTagToFile(ByVal Tag As String)
        If Directory.Exists(Settings.EventFolder) Then
            Try
                Using sr As New StreamWriter(Settings.EventFolder & "\Tags.txt", True)
                    sr.Write(Tag & vbCrLf)
                    sr.Flush()
                    sr.Close()
                End Using
            Catch ex As Exception
                DebugData("SaveTagToFile:SaveError:" & vbCrLf & ex.Message, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes one tab-separated line per contestant with the number of entries in AllTimes, such as
    ''' bib, 3 and the full name. A failed delete of the old file is ignored, and the writer then
    ''' overwrites it anyway.
    ''' </summary>
    Public Sub DebugExportStats()
        Dim strRes As String = "Export Stats: Tags read per contestant" & vbCrLf & "Bib" & vbTab & "NoTags" & vbTab & "Name"
        For Each mc As mContestantObject In Contestants.Items
            Dim Counter As Integer = 0
            For Each bt As mBaseTag In mc.AllTimes
                Counter = Counter + 1
            Next
            strRes = strRes & vbCrLf & CStr(mc.BibNumber) & vbTab & Counter.ToString & vbTab & mc.FullName
        Next
        Dim FilterFile As String = Settings.EventFolder & "\DebugStats.txt"
        Try
            If File.Exists(FilterFile) Then
                Kill(FilterFile)
            End If
        Catch ex As Exception

        End Try
        Using sw As StreamWriter = New StreamWriter(FilterFile)
            sw.Write(strRes)
            sw.Flush()
            sw.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Copies the Contestants.xls template shipped beside the executable to a place the user picks.
    ''' A cancelled dialog leaves FileName empty, and nothing is copied.
    ''' </summary>
    Public Sub DownloadImportXLS()
        Dim XLSPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & "Contestants.xls"
        If File.Exists(XLSPath) Then
            Dim SaveDialog As New Microsoft.Win32.SaveFileDialog
            SaveDialog.DefaultExt = "xls"
            SaveDialog.Filter = GetResource("filterExcel", "Excel Files|*.xls;*.xlsx")
            SaveDialog.OverwritePrompt = True
            SaveDialog.ShowDialog()
            If SaveDialog.FileName <> "" Then
                Try
                    FileCopy(XLSPath, SaveDialog.FileName)
                Catch ex As Exception
                    MsgBox("Unable to copy file." & vbCrLf & ex.Message)
                End Try
            End If
        Else
            MsgBox("Unable to locate source xls file.")
        End If
    End Sub

#Region "Debug Windows"

    ''' <summary>
    ''' Each debug viewer opens a new non-modal frmDebug bound to the live collection, not to a
    ''' snapshot.
    ''' </summary>
    Public Sub DoShowContestantsExecute()
        Dim frmDeb As New frmDebug
        frmDeb.DataContext = Contestants.Items
        frmDeb.Show()
    End Sub

    Public Sub DoShowTagMapExecute()
        Dim frmDeb As New frmDebug
        frmDeb.DataContext = TagMap.Items
        frmDeb.Show()
    End Sub

    Public Sub DoShowDistancesExecute()
        Dim frmDeb As New frmDebug
        frmDeb.DataContext = Distances.Items
        frmDeb.Show()
    End Sub
#End Region

    ''' <summary>
    ''' Every call builds a fresh vmRemoteManagement and replaces the RemoteManagement property with
    ''' it before the view opens.
    ''' </summary>
    Public Sub DoOpenRemoteMan()
        RemoteManagement = New vmRemoteManagement(Me)

        Dim RemoteManagementView As New vwRemoteManagement
        RemoteManagementView.DataContext = RemoteManagement
        RemoteManagementView.Show()
    End Sub

    ''' <summary>
    ''' With NoDigits 0, any milliseconds round the seconds up. For example, 1:02:03.450 becomes
    ''' 1:02:04. NoHour leaves out a zero hour, as in 02:04. TwoDigitHour pads it, as in 00:02:04. Any
    ''' other format gives 0:02:04. When the span is a day or more the format setting is ignored,
    ''' giving 1d 01:02:04.
    ''' </summary>
    Public Function FormatResult(ByVal ResultTimespan As TimeSpan) As String
        Dim sRes As String = ""
        sRes = ""
        ' Rounding up applies only with no decimals, so 1:02:03.001 also shows as 1:02:04. With
        ' decimals, the milliseconds are cut rather than rounded.
        If ResultTimespan.Milliseconds > 0 And Settings.NoDigits = 0 Then
            ResultTimespan = ResultTimespan.Add(New TimeSpan(0, 0, 1))
        End If
        ' A day count overrides the format choice, and the hours are then always two digits.
        If ResultTimespan.Days = 0 Then
            Select Case Settings.TimeFormat
                Case TimeDisplayFormats.NoHour
                    If ResultTimespan.Hours > 0 Then
                        sRes = CStr(ResultTimespan.Hours) & ":"
                    End If
                Case TimeDisplayFormats.TwoDigitHour
                    sRes = Make2(CStr(ResultTimespan.Hours)) & ":"
                Case Else
                    sRes = CStr(ResultTimespan.Hours) & ":"
            End Select
        Else
            sRes = CStr(ResultTimespan.Days) & "d " & Make2(CStr(ResultTimespan.Hours)) & ":"
        End If
        sRes = sRes & Make2(CStr(ResultTimespan.Minutes)) & ":" & Make2(CStr(ResultTimespan.Seconds))
        ' The seconds are not rounded on this path, so 1:02:03.450 with NoDigits 1 gives
        ' 1:02:03.4.
        If Settings.NoDigits > 0 Then
            sRes = sRes & GetMiliSeconds(ResultTimespan.Milliseconds)
        End If
        Return sRes
    End Function

    ''' <summary>
    ''' Pads to three digits and keeps the first one or two, truncating. 7 ms becomes "007", giving
    ''' ".0" or ".00"; 450 ms gives ".4" or ".45". Any NoDigits other than 1 or 2 gives no fraction.
    ''' </summary>
    Private Function GetMiliSeconds(ByVal Milli As Integer) As String
        Dim sOut As String = Make3(CStr(Milli))
        If Settings.NoDigits = 1 Then
            sOut = "." & Mid(sOut, 1, 1)
        ElseIf Settings.NoDigits = 2 Then
            sOut = "." & Mid(sOut, 1, 2)
        Else
            sOut = ""
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Left-pads with zeros to at least three characters. Longer input is returned unchanged.
    ''' </summary>
    Private Function Make3(ByVal sIn As String) As String
        Dim sOut As String = sIn
        While Len(sOut) < 3
            sOut = "0" & sOut
        End While
        Return sOut
    End Function

    ''' <summary>
    ''' Adds at most one zero: "5" becomes "05", and "12" stays as it is.
    ''' </summary>
    Private Function Make2(ByVal sIn As String) As String
        Dim sOut As String = sIn
        If Len(sOut) < 2 Then sOut = "0" & sOut
        Return sOut
    End Function

#Region "Loading data"
    ''' <summary>
    ''' Load pipeline flags. Setting TAGMAPDONE and DISTANCESDONE leads to CanWeStartStage3,
    ''' TAGMAPINDEXERDONE and CONTESTANTSDONE to CanWeStartStage4, and LOADINGTAGSDONE,
    ''' SORTINGTAGSDONE and RECALCDONE to WeAreDoneLoading.
    ''' </summary>
    Private _FLAG_ISLOADING As Boolean = False
    Private _FLAG_TAGMAPDONE As Boolean = False
    Private _FLAG_DISTANCESDONE As Boolean = False
    Private _FLAG_TAGMAPINDEXERDONE As Boolean = False
    Private _FLAG_CONTESTANTSDONE As Boolean = False
    Private _FLAG_LOADINGTAGSDONE As Boolean = False
    Private _FLAG_SORTINGTAGSDONE As Boolean = False
    Private _FLAG_RECALCDONE As Boolean = False
    Private _FLAG_POSTLOADINGDONE As Boolean = False

    Public Property FLAG_CHECKINGEVENTFOLDERFILES() As Boolean
        Get
            Return _FLAG_CHECKINGEVENTFOLDERFILES
        End Get
        Set(value As Boolean)
            _FLAG_CHECKINGEVENTFOLDERFILES = value
        End Set
    End Property

    ''' <summary>
    ''' True from the start of ReloadData until WeAreDoneLoading. UpdateToGALMEREX,
    ''' CheckRaceProgression, the periodic work in Update_Tick and evtUpdateRoot all hold back while
    ''' it is set.
    ''' </summary>
    Public Property FLAG_ISLOADING() As Boolean
        Get
            Return _FLAG_ISLOADING
        End Get
        Set(value As Boolean)
            _FLAG_ISLOADING = value
        End Set
    End Property

    ''' <summary>
    ''' Only setting True starts the check, and stage 3 starts when the distances flag is True too.
    ''' Setting this True again later would run stage 3 again.
    ''' </summary>
    Public Property FLAG_TAGMAPDONE() As Boolean
        Get
            Return _FLAG_TAGMAPDONE
        End Get
        Set(value As Boolean)
            _FLAG_TAGMAPDONE = value
            If _FLAG_TAGMAPDONE Then CanWeStartStage3()
        End Set
    End Property

    ''' <summary>
    ''' Mirrors FLAG_TAGMAPDONE: stage 3 needs both flags, whichever is set last.
    ''' </summary>
    Public Property FLAG_DISTANCESDONE() As Boolean
        Get
            Return _FLAG_DISTANCESDONE
        End Get
        Set(value As Boolean)
            _FLAG_DISTANCESDONE = value
            If _FLAG_DISTANCESDONE Then CanWeStartStage3()
        End Set
    End Property

    ''' <summary>
    ''' Setting True checks for stage 4, which also needs FLAG_CONTESTANTSDONE.
    ''' </summary>
    Public Property FLAG_TAGMAPINDEXERDONE() As Boolean
        Get
            Return _FLAG_TAGMAPINDEXERDONE
        End Get
        Set(value As Boolean)
            _FLAG_TAGMAPINDEXERDONE = value
            If _FLAG_TAGMAPINDEXERDONE Then CanWeStartStage4()
        End Set
    End Property

    ''' <summary>
    ''' Stage 4 starts on whichever of the two stage 4 flags turns True last.
    ''' </summary>
    Public Property FLAG_CONTESTANTSDONE() As Boolean
        Get
            Return _FLAG_CONTESTANTSDONE
        End Get
        Set(value As Boolean)
            _FLAG_CONTESTANTSDONE = value
            If _FLAG_CONTESTANTSDONE Then CanWeStartStage4()
        End Set
    End Property

    ''' <summary>
    ''' Every assignment, even False, calls WeAreDoneLoading, which acts only when all three
    ''' end-of-load flags are True.
    ''' </summary>
    Public Property FLAG_LOADINGTAGSDONE() As Boolean
        Get
            Return _FLAG_LOADINGTAGSDONE
        End Get
        Set(value As Boolean)
            _FLAG_LOADINGTAGSDONE = value
            WeAreDoneLoading()
        End Set
    End Property

    Public Property FLAG_SORTINGTAGSDONE() As Boolean
        Get
            Return _FLAG_SORTINGTAGSDONE
        End Get
        Set(value As Boolean)
            _FLAG_SORTINGTAGSDONE = value
            WeAreDoneLoading()
        End Set
    End Property

    Public Property FLAG_RECALCDONE() As Boolean
        Get
            Return _FLAG_RECALCDONE
        End Get
        Set(value As Boolean)
            _FLAG_RECALCDONE = value
            WeAreDoneLoading()
        End Set
    End Property

    ''' <summary>
    ''' Raises a change notice, unlike the other flags, so bindings can follow the post-load phase.
    ''' </summary>
    Public Property FLAG_POSTLOADINGDONE() As Boolean
        Get
            Return _FLAG_POSTLOADINGDONE
        End Get
        Set(value As Boolean)
            _FLAG_POSTLOADINGDONE = value
            OnPropertyChanged("FLAG_POSTLOADINGDONE")
        End Set
    End Property

    ''' <summary>
    ''' Starts a full reload unless an event folder check is running. Stage 1 resets lists, unknown
    ''' tags, reader log paths and flags. Stage 2 starts loading the tag map and distances, and the
    ''' later stages follow from the flag setters.
    ''' </summary>
    Public Sub ReloadData()
        If Not FLAG_CHECKINGEVENTFOLDERFILES Then
            ListCategories.Clear()
            ListDistances.Clear()
            ListAffiliations.Clear()
            TagHandler.StartTimes.Clear()

            DebugData("Starting load stage 1", True)

            ' FLAG_ISLOADING goes up before the flags are reset, so updates arriving during the
            ' reset are already held back. The reset must come before stage 2 starts, because a
            ' flag left True from the last load would let stage 3 or 4 start after only one of its
            ' two inputs.
            FLAG_ISLOADING = True
            FLAG_TAGMAPDONE = False
            FLAG_DISTANCESDONE = False
            FLAG_TAGMAPINDEXERDONE = False
            FLAG_CONTESTANTSDONE = False
            ' These three False assignments each call WeAreDoneLoading, which then does nothing.
            FLAG_LOADINGTAGSDONE = False
            FLAG_SORTINGTAGSDONE = False
            FLAG_RECALCDONE = False
            TagHandler.bLoadWasDone = False

            Distances.SaveStatData()

            Settings.LoadLocalSettings()
            LoadingDataObject.ResetValues()

            TagHandler.dictUnKnownTags.Clear()
            TagHandler.UnknownTags.Clear()

            For Each pico As mNewiPicoBase In NewiPicos
                ' Readers log under ReaderData in the event folder that is now being loaded.
                pico.LogPath = Settings.EventFolder & "\ReaderData"
            Next

            DebugData("Starting load stage 2", True)
            TagMap.LoadTagMap()
            Distances.LoadDistances()
        End If
    End Sub

    ''' <summary>
    ''' Called from both flag setters. The debug line records both flags, so a stalled load shows
    ''' which one never arrived.
    ''' </summary>
    Public Sub CanWeStartStage3()
        DebugData("CanWeStartStage3 :: FLAG_DISTANCESDONE=" & FLAG_DISTANCESDONE.ToString & ", FLAG_TAGMAPDONE=" & FLAG_TAGMAPDONE.ToString & ".", True)
        If FLAG_DISTANCESDONE And FLAG_TAGMAPDONE Then
            DebugData("Starting load stage 3", True)
            ' The data service gets its full-update start before contestants begin loading.
            DataService.NewStartFullUpdate()
            Contestants.LoadContestants(Settings.EventFolder & "\Contestants.txt")
        End If
    End Sub

    ''' <summary>
    ''' Like stage 3, this waits for both of its flags and logs them on every call.
    ''' </summary>
    Public Sub CanWeStartStage4()
        DebugData("CanWeStartStage4 :: FLAG_TAGMAPINDEXERDONE=" & FLAG_TAGMAPINDEXERDONE.ToString & ", FLAG_CONTESTANTSDONE=" & FLAG_CONTESTANTSDONE.ToString & ".", True)
        If FLAG_TAGMAPINDEXERDONE And FLAG_CONTESTANTSDONE Then
            DebugData("Starting load stage 4", True)
            TagHandler.LoadFromTagFile()
        End If
    End Sub

    ''' <summary>
    ''' Load ends only when all three of FLAG_LOADINGTAGSDONE, FLAG_SORTINGTAGSDONE and
    ''' FLAG_RECALCDONE are True. Each of their setters calls this on every assignment, including
    ''' False, so the check has to stay here. FLAG_ISLOADING is cleared first so that
    ''' CheckRaceProgression and UpdateToGALMEREX, which skip while loading, run again.
    ''' FLAG_POSTLOADINGDONE goes False and then True around the post-load work, so bindings see it
    ''' change on every reload.
    ''' </summary>
    Public Sub WeAreDoneLoading()
        If FLAG_LOADINGTAGSDONE And FLAG_SORTINGTAGSDONE And FLAG_RECALCDONE Then
            FLAG_ISLOADING = False
            FLAG_POSTLOADINGDONE = False
            CreateHeader()
            LiveView.Clear()
            ' The data service receives a new list holding the current contestants, so later
            ' changes to Contestants.Items do not alter what was passed. Broadcasting is enabled
            ' only after this full update.
            DataService.NewUpdateContestants(New List(Of mContestantObject)(Contestants.Items), False)
            DataService.EnableBroadcast()
            CheckManualContestantStates()
            DebugData("Load completed", True)
            Contestants.DoSearch()
            DataService.PingClearData()
            ' Runs now because FLAG_ISLOADING was cleared above.
            CheckRaceProgression()
            FLAG_POSTLOADINGDONE = True
        End If
    End Sub

    ''' <summary>
    ''' Applies forced checkpoint states from ManualContestantStates.txt in the event folder, one
    ''' bib;checkpoint name;flag per line. For example, "12;Finish;True" calls SaveForcedState(True)
    ''' on checkpoint Finish of bib 12. Only the first matching contestant and checkpoint are
    ''' changed.
    ''' </summary>
    Public Sub CheckManualContestantStates()
        Dim FilterFile As String = Settings.EventFolder & "\ManualContestantStates.txt"
        If File.Exists(FilterFile) Then
            Dim ReadLine As String
            Dim Reader As StreamReader
            Try
                Reader = New StreamReader(FilterFile, Encoding.UTF8)
                Do
                    ' At end of file ReadLine is Nothing. It fails the blank test, so it is not
                    ' parsed, and the loop then ends.
                    ReadLine = Reader.ReadLine
                    ' Lines starting with ' or / and blank lines are skipped.
                    If Mid(ReadLine, 1, 1) <> "'" And Mid(ReadLine, 1, 1) <> "/" And Trim(Mid(ReadLine, 1, 1)) <> "" Then
                        Dim rStr() As String = ReadLine.Split(";")
                        Try
                            ' Int must parse the bib, and the third field must convert to Boolean.
                            ' If either fails, the exception is caught below and only that line is
                            ' skipped.
                            Dim MyBib As Integer = Int(rStr(0))
                            Dim DoForceSet As Boolean = rStr(2).ToUpper

                            For Each Contestant In Contestants.Items
                                If Contestant.BibNumber = MyBib Then
                                    For Each Checkpoint As mCheckpointTimeObject In Contestant.CheckPoints
                                        If Checkpoint.CheckpointName = rStr(1) Then 'Setting manual pass of checkpoint
                                            Checkpoint.SaveForcedState(DoForceSet)
                                            Exit For
                                        End If
                                    Next
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                Loop Until ReadLine Is Nothing
                Reader.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub
#End Region

#Region "Connectionforms and timers to update webservice"
    ''' <summary>
    ''' The timer is stopped while this runs and started again at the end. On the first tick the
    ''' patch message and the reload both run, and stopping the timer keeps further ticks from
    ''' piling up meanwhile.
    ''' </summary>
    Private Sub InternetCheckTimer_Tick(sender As Object, e As EventArgs)
        InternetCheckTimer.Stop()

        ' First tick, 100 ms after construction: the patch message and ReloadData run once the
        ' constructor has returned, and the interval then becomes 10 seconds.
        If FirstStartupSwitch = False Then
            FirstStartupSwitch = True
            CheckPatchMessage()
            ReloadData()
            InternetCheckTimer.Interval = New TimeSpan(0, 0, 10)
        Else
            ' The internet and web service checks are skipped while Settings.XMLEnable is on.
            If Settings.XMLEnable = False Then CheckInternetConnection()

            ' Cloud race progression is gathered on every third tick while an event is selected.
            If Settings.XMLSelectedEventID > 0 Then
                UpdateRaceProgressionCounter -= 1
                If UpdateRaceProgressionCounter <= 0 Then
                    GatherRaceprogressionData()
                    UpdateRaceProgressionCounter = 3
                End If
            End If
        End If

        InternetCheckTimer.Start()
    End Sub

    ''' <summary>
    ''' Reads readers from pelviRiaReaders.txt in the common application data folder, one per line
    ''' as type;name;address;port;checkpoint, with a reader mode in field 5 for elite and octal. The
    ''' type is matched in lower case, and an unknown type gives a base reader of type Unknown. Each
    ''' reader is wired to evtReceiveTag, evtRemoveNewiPico and evtEditiPico.
    ''' </summary>
    Private Sub LoadiPicos()
        If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\pelviRiaReaders.txt") Then
            Dim ReadLine As String
            Dim Reader As StreamReader
            Try
                Dim FilterFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\pelviRiaReaders.txt"
                Reader = New StreamReader(FilterFile)
                Do
                    ReadLine = Reader.ReadLine
                    If Trim(ReadLine) <> "" Then
                        ' Comment lines start with ' or /, and a line starting with white space is
                        ' skipped too.
                        If Mid(ReadLine, 1, 1) <> "'" And Mid(ReadLine, 1, 1) <> "/" And Trim(Mid(ReadLine, 1, 1)) <> "" Then
                            ' A line with too few fields, or a mode that is not a number, throws
                            ' before the reader is added, so only that line is dropped.
                            Try
                                Dim rStr() As String = ReadLine.Split(";")
                                Select Case rStr(0).ToLower
                                    Case "lite"
                                        Dim NewPelviRia As New mNewiPicoLite(Settings.EventFolder, Me)
                                        NewPelviRia.ReaderType = ReaderTypes.Lite
                                        NewPelviRia.Name = rStr(1)
                                        NewPelviRia.IPAddress = rStr(2)
                                        NewPelviRia.Port = rStr(3)
                                        NewPelviRia.CheckPoint = rStr(4)
                                        AddHandler NewPelviRia.evtReceiveTag, AddressOf evtReceiveTag
                                        AddHandler NewPelviRia.RemoveMe, AddressOf evtRemoveNewiPico
                                        AddHandler NewPelviRia.EditMe, AddressOf evtEditiPico
                                        NewiPicos.Add(NewPelviRia)
                                    Case "remote"
                                        Dim NewPelviRia As New mNewiPicoRemote(Settings.EventFolder, Me)
                                        NewPelviRia.ReaderType = ReaderTypes.Remote
                                        NewPelviRia.Name = rStr(1)
                                        NewPelviRia.IPAddress = rStr(2)
                                        NewPelviRia.Port = rStr(3)
                                        NewPelviRia.CheckPoint = rStr(4)
                                        AddHandler NewPelviRia.evtReceiveTag, AddressOf evtReceiveTag
                                        AddHandler NewPelviRia.RemoveMe, AddressOf evtRemoveNewiPico
                                        AddHandler NewPelviRia.EditMe, AddressOf evtEditiPico
                                        NewiPicos.Add(NewPelviRia)
                                    Case "elite"
                                        Dim NewPelviRia As New mNewiPicoElite(Settings.EventFolder, Me)
                                        NewPelviRia.ReaderType = ReaderTypes.Elite
                                        NewPelviRia.Name = rStr(1)
                                        NewPelviRia.IPAddress = rStr(2)
                                        NewPelviRia.ReaderMode = CInt(rStr(5))
                                        NewPelviRia.Port = rStr(3)
                                        NewPelviRia.CheckPoint = rStr(4)
                                        AddHandler NewPelviRia.evtReceiveTag, AddressOf evtReceiveTag
                                        AddHandler NewPelviRia.RemoveMe, AddressOf evtRemoveNewiPico
                                        AddHandler NewPelviRia.EditMe, AddressOf evtEditiPico
                                        NewiPicos.Add(NewPelviRia)
                                    Case "octal"
                                        Dim NewPelviRia As New mNewiPicoOctal(Settings.EventFolder, Me)
                                        NewPelviRia.ReaderType = ReaderTypes.Octal
                                        NewPelviRia.Name = rStr(1)
                                        NewPelviRia.IPAddress = rStr(2)
                                        NewPelviRia.ReaderMode = CInt(rStr(5))
                                        NewPelviRia.Port = rStr(3)
                                        NewPelviRia.CheckPoint = rStr(4)
                                        AddHandler NewPelviRia.evtReceiveTag, AddressOf evtReceiveTag
                                        AddHandler NewPelviRia.RemoveMe, AddressOf evtRemoveNewiPico
                                        AddHandler NewPelviRia.EditMe, AddressOf evtEditiPico
                                        NewiPicos.Add(NewPelviRia)
                                    Case Else
                                        Dim NewPelviRia As New mNewiPicoBase(Settings.EventFolder, Me)
                                        NewPelviRia.ReaderType = ReaderTypes.Unknown
                                        NewPelviRia.Name = rStr(1)
                                        NewPelviRia.IPAddress = rStr(2)
                                        NewPelviRia.Port = rStr(3)
                                        NewPelviRia.CheckPoint = rStr(4)
                                        AddHandler NewPelviRia.evtReceiveTag, AddressOf evtReceiveTag
                                        AddHandler NewPelviRia.RemoveMe, AddressOf evtRemoveNewiPico
                                        AddHandler NewPelviRia.EditMe, AddressOf evtEditiPico
                                        NewiPicos.Add(NewPelviRia)
                                End Select
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Loop Until ReadLine Is Nothing
                Reader.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a header line from the prmptFileHeaderiPicos resource, then each reader's
    ''' ToSaveString, skipping empty ones. The result replaces the whole file that LoadiPicos reads.
    ''' </summary>
    Public Sub SaveiPicos()
        Dim FileToSave As String = GetResource("prmptFileHeaderiPicos") & vbCrLf
        For Each newPico As mNewiPicoBase In NewiPicos
            If newPico.ToSaveString <> "" Then
                FileToSave = FileToSave & newPico.ToSaveString & vbCrLf
            End If
        Next
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\pelviRiaReaders.txt"
        Try
            If File.Exists(sFile) Then
                Kill(sFile)
            End If
        Catch ex As Exception

        End Try
        Using sw As StreamWriter = New StreamWriter(sFile)
            sw.Write(FileToSave)
            sw.Flush()
            sw.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Reader tags go to the tag router's queue (AddTags), which starts the router when idle.
    ''' </summary>
    Public Sub evtReceiveTag(Tags As List(Of mBaseTag))
        ' Called from reader threads as well as the UI.
        TagHandler.AddTags(Tags)
    End Sub

    ''' <summary>
    ''' Pings the web service once, and only the exact reply "Pong" counts as up. Close follows a
    ''' success and Abort any failure, because a WCF client that failed cannot always be closed
    ''' cleanly. The result is set through the window's dispatcher because WebserviceUp is bound.
    ''' </summary>
    Private Sub CheckWebservice_Proc()
        Dim newState As Boolean = False
        Dim test As wsDPS.MyDPSWebserviceClient = Nothing
        Try
            test = New wsDPS.MyDPSWebserviceClient
            If test.Ping = "Pong" Then newState = True
            test.Close()
        Catch ex As Exception
            newState = False
            If test IsNot Nothing Then test.Abort()
        End Try


        Dim setWebserviceUp As New Action(Sub() WebserviceUp = newState)
        MyForm.Dispatcher.Invoke(setWebserviceUp, DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Runs on bgwExport's thread. Progress values are set through the dispatcher before and after
    ''' the export. At the end ExportTotalCount returns to 1, the panel hides, and ExportIsWorking
    ''' is cleared last.
    ''' </summary>
    Private Sub bgwExport_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim GUI As New Action(Sub()
                                  ExportTotalCount = Contestants.SearchQuery.Count
                                  ExportCount = 0
                                  ExportVisibility = Visibility.Visible
                              End Sub)
        MyForm.Dispatcher.Invoke(GUI, DispatcherPriority.Normal)
        If isQuickExport Then
            QuickExport()
        Else
            QuickResult()
        End If

        Dim GUI2 As New Action(Sub()
                                   ExportTotalCount = 1
                                   ExportCount = 0
                                   ExportVisibility = Visibility.Collapsed
                               End Sub)
        MyForm.Dispatcher.Invoke(GUI2, DispatcherPriority.Normal)
        ExportIsWorking = False
    End Sub

#End Region

#Region "External Clocks"
    ''' <summary>
    ''' Runs on a worker thread. Only mClockBTB clocks are sent a message; other clock types get
    ''' none. The message is sent once, and a second time when it is longer than 4 bytes.
    ''' </summary>
    Private Sub UpdateTimeToExternalClock_DowWork(sender As Object, e As DoWorkEventArgs)
        Dim ExtClock As mClockObject = e.Argument
        Using bgwSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Port is read as a base-10 Int16, and the address is parsed. Both happen before the
            ' Try below, so errors here are not logged.
            Dim Port As Integer = Convert.ToInt16(ExtClock.Port, 10)
            Dim host As IPAddress = IPAddress.Parse(ExtClock.IPAdress)
            Dim Destination As IPEndPoint = New IPEndPoint(host, Port)

            Dim ExtClockBTB As mClockBTB = TryCast(ExtClock, mClockBTB)
            If Not ExtClockBTB Is Nothing Then
                Try
                    bgwSocket.Connect(Destination)

                    Dim tmpBytes() As Byte = ExtClockBTB.TCPMessage
                    bgwSocket.Send(tmpBytes, tmpBytes.Length, SocketFlags.None)
                    If tmpBytes.Length > 4 Then
                        bgwSocket.Send(tmpBytes, tmpBytes.Length, SocketFlags.None)
                    End If
                Catch ex As Exception
                    ' The error is logged through the dispatcher because this code runs off the UI
                    ' thread. A failed dispatch is ignored.
                    Dim logError As New Action(Sub() LogIt(GetResource("errUpdateClock") & " [" & ExtClock.ClockName & "] | ", ex.Message, MessageState.NormalError))
                    Try
                        MyForm.Dispatcher.Invoke(logError, DispatcherPriority.Normal)
                    Catch ex2 As Exception

                    End Try
                End Try
            End If
        End Using
    End Sub

#End Region

#Region "Timers and events for this form"
    ''' <summary>
    ''' Every 500 ms, updates the running times of started distances and running clocks. The timer
    ''' is restarted only while one of those exists, so once all have stopped this handler no longer
    ''' restarts it. Every 20th tick, when not loading, it also sends race progression and pings the
    ''' readers.
    ''' </summary>
    Private Sub Update_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        tmrUpdater.Stop()

        Dim bCont As Boolean = False

        For Each ds As mDistanceObject In Distances.Items
            If ds.Status = DistanceState.Started Then
                ds.UpdateRunningTime()
                bCont = True
            End If
        Next

        ' The selected time is refreshed whenever any distance has a start time, but this alone
        ' does not keep the timer going.
        If Distances.HasStartTime Then
            Distances.UpdateSelectedTime()
        End If

        For Each Clock In ExternalClocks
            If Clock.isRunning Then
                Clock.UpdateLocalTime()
                bCont = True
            End If
        Next

        ' Counts ticks only while the timer keeps running, so the 10-second cadence pauses when
        ' nothing is running.
        iUpdateRaceProgress -= 1
        If iUpdateRaceProgress <= 0 Then
            iUpdateRaceProgress = 20
            If Not FLAG_ISLOADING Then
                CheckRaceProgression()
                PingReaders()
            End If

        End If

        If bCont Then tmrUpdater.Start()
    End Sub

    Private Sub Validator_Validated()

    End Sub

    ''' <summary>
    ''' Raised by Settings through evtUpdateRoot and ignored during a load. Otherwise it makes sure
    ''' the base folder exists, starts a new instance and shuts this one down.
    ''' </summary>
    Private Sub evtUpdateRoot()
        If Not FLAG_ISLOADING Then
            If Not Directory.Exists(Settings.BaseFolder) Then
                Try
                    Directory.CreateDirectory(Settings.BaseFolder)
                Catch ex As Exception

                End Try
            End If

            System.Diagnostics.Process.Start(System.Windows.Application.ResourceAssembly.Location)
            System.Windows.Application.Current.Shutdown()
        End If
    End Sub

    Private Sub evtLoadEvent(ByVal Folder As String)

    End Sub

    ''' <summary>
    ''' Matched by pelviRiaGUID, not by reference, so a clone such as the one the edit form holds still
    ''' finds the stored reader. The file is rewritten even when no match is found.
    ''' </summary>
    Public Sub evtRemoveNewiPico(cs As mNewiPicoBase)
        Dim bFound As Boolean = False
        ' iCount counts the readers before the match and becomes the index to remove. RemoveAt
        ' runs after the loop, so the collection is not changed while it is being enumerated.
        Dim iCount As Integer = 0
        For Each pico As mNewiPicoBase In NewiPicos
            If pico.pelviRiaGUID = cs.pelviRiaGUID Then
                bFound = True
                Exit For
            End If
            iCount = iCount + 1
        Next
        If bFound Then
            ' A connected reader is disconnected before it leaves the list.
            If NewiPicos(iCount).IsConnected Then NewiPicos(iCount).Disconnect()
            NewiPicos.RemoveAt(iCount)
        End If
        SaveiPicos()
    End Sub

    ''' <summary>
    ''' Opens the reader form in edit mode on the Clone result of the stored reader found by
    ''' pelviRiaGUID. Nothing opens when no reader matches.
    ''' </summary>
    Public Sub evtEditiPico(cs As mNewiPicoBase)
        Dim bFound As Boolean = False
        Dim iCount As Integer = 0
        For Each pico As mNewiPicoBase In NewiPicos
            If pico.pelviRiaGUID = cs.pelviRiaGUID Then
                bFound = True
                Exit For
            End If
            iCount = iCount + 1
        Next
        If bFound Then
            Dim frmPelviria As New frmNewiPicoForm
            frmPelviria.InitData(Me, NewiPicos(iCount).Clone)
            frmPelviria.MyData.SetEdit()
            frmPelviria.Owner = MyForm
            frmPelviria.Show()
            frmPelviria.Focus()
        End If
    End Sub
    Public Property DoShowLogs() As DoShowLogsCommand
    Public Property DoSetToLiveviewFilter() As DoSetToLiveviewFilterCommand
    Public Property DoClearLiveviewFilter() As DoClearLiveviewFilterCommand
    Public Property DoSetLiveViewFilter() As DoSetLiveViewFilterCommand

    ''' <summary>
    ''' Gives each command this view-model. It is called in the constructor before
    ''' CheckBaseSettings, so the commands exist even before the folders are checked.
    ''' </summary>
    Private Sub WireupCommands()
        DoShowLogs = New DoShowLogsCommand(Me)
        DoSetToLiveviewFilter = New DoSetToLiveviewFilterCommand(Me)
        DoClearLiveviewFilter = New DoClearLiveviewFilterCommand(Me)
        DoSetLiveViewFilter = New DoSetLiveViewFilterCommand(Me)
        DoOpenRemoteManagement = New DoOpenRemoteManagementCommand(Me)
        DoShowUnknowntags = New DoShowUnknowntagsCommand(Me)
        DoTestXML = New DoTestXMLCommand(Me)
        DoVodofoneExport = New DoVodofoneExportCommand(Me)
        DoDownloadXLS = New DoDownloadXLSCommand(Me)
        DoRefresh = New DoRefreshCommand(Me)
        DoEnterBib = New DoEnterBibCommand(Me)
        DoOpenSettings = New DoOpenSettingsCommand(Me)
        DoImport = New DoImportCommand(Me)
        DoNewEvent = New DoNewEventCommand(Me)
        DoOpenEvent = New DoOpenEventCommand(Me)
        DoNewiPico = New DoNewiPicoCommand(Me)
        DoAddClock = New DoAddClockCommand(Me)
        DoMakePPL = New DoMakePPLCommand(Me)
        DoDownloadNewVersion = New DoDownloadNewVersionCommand(Me)
        DoShowContestants = New DoShowContestantsCommand(Me)
        DoShowTagMap = New DoShowTagMapCommand(Me)
        DoShowDistances = New DoShowDistancesCommand(Me)
        DoExportStats = New DoExportStatsCommand(Me)
        DoQuickExport = New DoQuickExportCommand(Me)
        DoQuickExportTopN = New DoQuickExportTopNCommand(Me)
        DoSetOrderWinner = New DoSetOrderWinnerCommand(Me)
        DoTest = New DoTestCommand(Me)
        DoQuickResult = New DoQuickResultCommand1(Me)
        DoDQTheLot = New DoDQTheLotCommand(Me)
        DoExportToUNL = New DoExportToUNLCommand(Me)
        DoShowPostProcessing = New DoShowPostProcessingCommand(Me)
    End Sub

#End Region

    Public Property DoShowUnknowntags As DoShowUnknowntagsCommand
    Public Property DoTestXML As DoTestXMLCommand
    Public Property DoRefresh As DoRefreshCommand
    Public Property DoEnterBib As DoEnterBibCommand
    Public Property DoOpenSettings As DoOpenSettingsCommand
    Public Property DoDownloadXLS As DoDownloadXLSCommand
    Public Property DoOpenRemoteManagement As DoOpenRemoteManagementCommand
    Public Property DoImport As DoImportCommand


    Public Property DoNewEvent As DoNewEventCommand
    Public Property DoOpenEvent As DoOpenEventCommand
    Public Property DoNewiPico As DoNewiPicoCommand
    Public Property DoAddClock As DoAddClockCommand
    Public Property DoMakePPL As DoMakePPLCommand


    Public Property DoDownloadNewVersion As DoDownloadNewVersionCommand

    Public Property DoShowContestants As DoShowContestantsCommand
    Public Property DoShowTagMap As DoShowTagMapCommand
    Public Property DoShowDistances As DoShowDistancesCommand

    Public Property DoExportStats As DoExportStatsCommand

    Public Property DoQuickExport As DoQuickExportCommand
    Public Property DoQuickExportTopN As DoQuickExportTopNCommand
    Public Property DoQuickResult As DoQuickResultCommand1

    Public Property DoSetOrderWinner As DoSetOrderWinnerCommand
    Public Property DoVodofoneExport As DoVodofoneExportCommand
    Public Property DoExportToUNL As DoExportToUNLCommand
    Public Property DoDQTheLot As DoDQTheLotCommand
    Public Property DoShowPostProcessing As DoShowPostProcessingCommand

    Public Property DoTest As DoTestCommand

#Region "New Properties"
    Public Property ShowLiveViewFilterPanel() As Visibility
        Get
            Return _ShowLiveViewFilterPanel
        End Get
        Set(value As Visibility)
            _ShowLiveViewFilterPanel = value
            OnPropertyChanged("ShowLiveViewFilterPanel")
        End Set
    End Property

    Public Property IconInternetState() As String
        Get
            Return _IconInternetState
        End Get
        Set(value As String)
            _IconInternetState = value
            OnPropertyChanged("IconInternetState")
        End Set
    End Property

    Public Property IconWebserviceState() As String
        Get
            Return _IconWebserviceState
        End Get
        Set(value As String)
            _IconWebserviceState = value
            OnPropertyChanged("IconWebserviceState")
        End Set
    End Property

    Public Property pelviRiaVisibility() As Visibility
        Get
            Return _pelviRiaVisibility
        End Get
        Set(value As Visibility)
            _pelviRiaVisibility = value
            OnPropertyChanged("pelviRiaVisibility")
        End Set
    End Property

    Public Property VirtualiPicoVisibility() As Visibility
        Get
            Return _VirtualiPicoVisibility
        End Get
        Set(value As Visibility)
            _VirtualiPicoVisibility = value
            OnPropertyChanged("VirtualiPicoVisibility")
        End Set
    End Property

    Public ReadOnly Property VirtualiPico() As mVirtualiPico
        Get
            Return _VirtualiPico
        End Get
    End Property

    Public Property BackgroundImage() As String
        Get
            Return _BackgroundImage
        End Get
        Set(value As String)
            _BackgroundImage = value
            OnPropertyChanged("BackgroundImage")
        End Set
    End Property

    Public Property WindowHeader() As String
        Get
            Return _WindowHeader
        End Get
        Set(value As String)
            _WindowHeader = value
            OnPropertyChanged("WindowHeader")
        End Set
    End Property

    Public Property CloudStatusIcon() As String
        Get
            Return _CloudStatusIcon
        End Get
        Set(value As String)
            _CloudStatusIcon = value
            OnPropertyChanged("CloudStatusIcon")
        End Set
    End Property

    Public Property BetaExpiredButton() As Visibility
        Get
            Return _BetaExpiredButton
        End Get
        Set(value As Visibility)
            _BetaExpiredButton = value
            OnPropertyChanged("BetaExpiredButton")
        End Set
    End Property

    Public Property BetaExpiredMessage() As Visibility
        Get
            Return _BetaExpiredMessage
        End Get
        Set(value As Visibility)
            _BetaExpiredMessage = value
            OnPropertyChanged("BetaExpiredMessage")
        End Set
    End Property

    Public Property ExternalClocksVisibility() As Visibility
        Get
            Return _ExternalClocksVisibility
        End Get
        Set(value As Visibility)
            _ExternalClocksVisibility = value
            OnPropertyChanged("ExternalClocksVisibility")
        End Set
    End Property

    Private _ExternalClocksVisibility As Visibility

    Private _DisplayPPLButton As Visibility

    ''' <summary>
    ''' The stored value counts only while Settings.DisplayPPLButton is on; otherwise the button is
    ''' always collapsed. Changing that setting raises no change notice here.
    ''' </summary>
    Public Property DisplayPPLButton() As Visibility
        Get
            If Settings.DisplayPPLButton Then
                Return _DisplayPPLButton
            Else
                Return Visibility.Collapsed
            End If
        End Get
        Set(value As Visibility)
            _DisplayPPLButton = value
            OnPropertyChanged("DisplayPPLButton")
        End Set
    End Property

    Private _DisplayAuxClockButton As Visibility

    ''' <summary>
    ''' Same rule as DisplayPPLButton, gated by Settings.DisplayAuxClockButton.
    ''' </summary>
    Public Property DisplayAuxClockButton() As Visibility
        Get
            If Settings.DisplayAuxClockButton Then
                Return _DisplayAuxClockButton
            Else
                Return Visibility.Collapsed
            End If
        End Get
        Set(value As Visibility)
            _DisplayAuxClockButton = value
            OnPropertyChanged("DisplayAuxClockButton")
        End Set
    End Property

    Public Property DownloadButtonVisibility() As Visibility
        Get
            Return _DownloadButtonVisibility
        End Get
        Set(value As Visibility)
            _DownloadButtonVisibility = value
            OnPropertyChanged("DownloadButtonVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Derived from SortOrder, whose setter raises this property's change notice.
    ''' </summary>
    Public ReadOnly Property SortOrderImage() As String
        Get
            Dim strImage As String
            Select Case SortOrder
                Case enumSortOrderType.OnResult
                    strImage = "/obroLor;component/Images/Trophy2.png"
                Case enumSortOrderType.OnWarnings
                    strImage = "/obroLor;component/Images/iconWarning.png"
                Case Else
                    strImage = "/obroLor;component/Images/Bib.png"
            End Select
            Return strImage
        End Get
    End Property

    ''' <summary>
    ''' The tooltip is the ttSortSetting resource, a line break, and the text for the current order.
    ''' </summary>
    Public ReadOnly Property SortOrderToolTip() As String
        Get
            Dim strImage As String = GetResource("ttSortSetting") & vbCrLf
            Select Case SortOrder
                Case enumSortOrderType.OnResult
                    strImage = strImage & GetResource("ttSortSettingResult")
                Case enumSortOrderType.OnWarnings
                    strImage = strImage & GetResource("ttSortSettingWarnings")
                Case Else
                    strImage = strImage & GetResource("ttSortSettingBib")
            End Select
            Return strImage
        End Get
    End Property

    Public Property ExportPanelVisibility() As Visibility
        Get
            Return _ExportPanelVisibility
        End Get
        Set(value As Visibility)
            _ExportPanelVisibility = value
            OnPropertyChanged("ExportPanelVisibility")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the view-model in a fixed order. Settings comes first, since CheckBaseSettings, the
    ''' loaders and the timers all read it, and CheckBaseSettings may restart or end the program
    ''' before anything else is created. The data objects then get this view-model, the timers are
    ''' set up, readers and clocks are loaded, the internet is checked once, and the start-up timer
    ''' starts last.
    ''' </summary>
    Public Sub New(MyDF As MainWindow)
        MyForm = MyDF
        ' Caps concurrent HTTP connections per host at 5 for the whole process.
        ServicePointManager.DefaultConnectionLimit = 5
        Settings = New mSettings(MyDF.Dispatcher, Me, iBuildNo)
        AddHandler Settings.evtUpdateRoot, AddressOf evtUpdateRoot
        WireupCommands()
        CheckBaseSettings()

        DataService = New vmDataServer(Me)

        AllLapTypes = New List(Of LapTypes)
        AllLapTypes.Add(LapTypes.Cumulative)
        AllLapTypes.Add(LapTypes.Laptimes)

        AllContestantStates.Add(ContestantState.Normal)
        AllContestantStates.Add(ContestantState.DNF)
        AllContestantStates.Add(ContestantState.DNS)
        AllContestantStates.Add(ContestantState.DQ)

        ' These backing fields are set directly, so no change notices are raised for them.
        _TagHandler = New vmTagHandler(Me)
        _TagMap = New vmTagMap(Me)
        _Distances = New vmDistances(Me)
        _Contestants = New vmContestants(Me)

        InternetCheckTimer = New DispatcherTimer
        ' First interval of 100 ms; the first tick switches it to 10 seconds.
        InternetCheckTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler InternetCheckTimer.Tick, AddressOf InternetCheckTimer_Tick


        tmrUpdater = New DispatcherTimer
        tmrUpdater.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler tmrUpdater.Tick, AddressOf Update_Tick

        bgwExport = New BackgroundWorker
        AddHandler bgwExport.DoWork, AddressOf bgwExport_DoWork

        LoadingDataObject = New vmLoading(Me)

        ' Readers are created with Settings.EventFolder, so this has to follow CheckBaseSettings.
        LoadiPicos()

        LoadExternalClocks()

        BetaExpiredButton = Visibility.Visible
        BetaExpiredMessage = Visibility.Collapsed

        PostProcessing = New vmPostProcessing(Me)

        Export = New vmExport(Me)

        CheckInternetConnection()

        InternetCheckTimer.Start()
    End Sub

    ''' <summary>
    ''' Reads the ^ and # string written by SaveExternalClocks. A record of exactly three fields is
    ''' read as a BTB clock, the layout without a type field; otherwise field 3, upper-cased, picks
    ''' the type. Each record is built in its own Try, so a bad number drops only that record, and
    ''' unknown types are passed over.
    ''' </summary>
    Private Sub LoadExternalClocks()
        If Settings.ExternalClocks <> "" Then 'New method, both GALMEREX and BTB allowed
            Dim SplitList As String() = Settings.ExternalClocks.Split("^")
            For Each line As String In SplitList
                Dim SplitLine As String() = line.Split("#")
                If SplitLine.Count = 3 Then 'Old version of saving GALMEREX clocks
                    Try
                        Dim NewCock As New mClockBTB(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                        ExternalClocks.Add(NewCock)
                    Catch ex As Exception

                    End Try
                Else
                    ' LAP records need fields 4 to 6 for lines, bib size and display format. A
                    ' shorter record throws in its Try and is dropped.
                    Select Case SplitLine(3).ToUpper
                        Case "BTB"
                            Try
                                Dim NewCock As New mClockBTB(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                                ExternalClocks.Add(NewCock)
                            Catch ex As Exception
                            End Try
                        Case "MICROTAB"
                            Try
                                Dim NewCock As New mClockMicroTab(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                                NewCock.ModelType = Valvorix.DispBoard.Manager.Model.UiM2T
                                ExternalClocks.Add(NewCock)
                            Catch ex As Exception
                            End Try
                        Case "MICROGRAPH"
                            Try
                                Dim NewCock As New mClockMicroTab(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                                NewCock.ModelType = Valvorix.DispBoard.Manager.Model.UiM6TN
                                ExternalClocks.Add(NewCock)
                            Catch ex As Exception
                            End Try
                        Case "LAPGRAPH"
                            Try
                                Dim NewCock As New mClockLapCounter(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                                NewCock.NoLines = CInt(SplitLine(4))
                                NewCock.BibSize = CInt(SplitLine(5))
                                NewCock.SelectedDisplayFormat = CInt(SplitLine(6))
                                NewCock.ModelType = Valvorix.DispBoard.Manager.Model.UiM6TN
                                ExternalClocks.Add(NewCock)
                            Catch ex As Exception
                            End Try
                        Case "LAPTAB"
                            Try
                                Dim NewCock As New mClockLapCounter(SplitLine(0), SplitLine(1), CInt(SplitLine(2)), Me)
                                NewCock.ModelType = Valvorix.DispBoard.Manager.Model.UiM2T
                                NewCock.NoLines = CInt(SplitLine(4))
                                NewCock.BibSize = CInt(SplitLine(5))
                                NewCock.SelectedDisplayFormat = CInt(SplitLine(6))
                                ExternalClocks.Add(NewCock)
                            Catch ex As Exception
                            End Try
                    End Select
                End If
            Next
        End If
        ' The clock panel shows only when at least one clock was loaded.
        If ExternalClocks.Count > 0 Then
            ExternalClocksVisibility = Visibility.Visible
        Else
            ExternalClocksVisibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub LoadDebugData()
    End Sub


    ''' <summary>
    ''' Uploads race progression to the cloud web service, but only when the web service and the
    ''' internet were last seen up. Each distance sends its gun time as UTC ticks and the passed
    ''' count per checkpoint, and the event gets the current running time in UTC ticks. As an Async
    ''' Sub it returns at the first Await, so the timer tick does not wait for the upload.
    ''' </summary>
    Private Async Sub GatherRaceprogressionData()
        If WebserviceUp And InternetUp Then
            Dim mEvent As New wsDPS.EventObject
            Dim ListData As New List(Of wsDPS.RaceProgressionObject)
            mEvent = Settings.XMLSelectedEvent
            ' Nothing is sent when Settings.XMLSelectedEvent gives no event object.
            If Not mEvent Is Nothing Then
                For Each Dis As mDistanceObject In Distances.Items
                    Dim newDist As New wsDPS.RaceProgressionObject
                    Dim ListKeys As New List(Of wsDPS.KeyPairObject)
                    newDist.Distance = Dis.DistanceName
                    newDist.Clock = Dis.GunTime.ToUniversalTime.Ticks
                    For Each cp As mCheckpointObject In Dis.CheckPoints
                        Dim ReaderKey As New wsDPS.KeyPairObject
                        ReaderKey.KeyName = cp.CheckpointName
                        ReaderKey.KeyValue = cp.NoContestantsPassed
                        ListKeys.Add(ReaderKey)
                    Next
                    newDist.Raceprogression = ListKeys.ToArray
                    ListData.Add(newDist)
                Next
                mEvent.RaceInfo = ListData.ToArray
                mEvent.CurrentClockTime = Distances.SelectedRunningTimeDate.ToUniversalTime.Ticks

                Dim CloudWebservice As MyDPSWebserviceClient = Nothing
                Try
                    CloudWebservice = New MyDPSWebserviceClient
                    ' Close follows a success and Abort a failure, as in CheckWebservice_Proc.
                    Await CloudWebservice.UpdateRaceProgressionAsync(Settings.XMLKeyToken, Settings.XMLSelectedEventID, mEvent)
                    CloudWebservice.Close()
                Catch ex As Exception
                    If CloudWebservice IsNot Nothing Then CloudWebservice.Abort()

                End Try
            End If
        End If

    End Sub
#End Region


End Class
