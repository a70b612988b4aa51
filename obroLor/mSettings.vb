' Holds the application's global and per-event settings for a WPF view model, saves them to text
' files, and drives a settings window whose panels are picked from a menu. Global settings are
' "Key,Value" lines in Settings.txt under the common application data folder. Message templates
' sit in their own text files there, and per-event values go to EventSettings.txt inside
' EventFolder. The constructor must run in a set order: LoadSettings fills fields, LoadLanguages
' needs the language name read there, and LoadLocalSettings needs the EventFolder read there.
' After that, nearly every setter writes its change straight to disk. The class also calls web
' services to list remote readers and stations, create web events and move a provider logo. While
' the XML interface is on, it keeps a remote cloud reader at index 0 of the main view model's
' reader list.
#Region "Imports"

Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows

#End Region ' Imports

Partial Public Class mSettings
    Inherits mBase

#Region "Constants"

    ''' <summary>
    ''' Pack-style resource paths for the status orb images. SMSSplitTimeServiceIcon and WSStateIcon
    ''' each return one of these, and only WSStateIcon uses the gray orb, shown when the web service
    ''' is switched off.
    ''' </summary>
    Private Const iconServiceUp = "/obroLor;component/Images/OrbGreen.png"
    Private Const iconServiceDown = "/obroLor;component/Images/OrbRed.png"
    Private Const iconServiceOff = "/obroLor;component/Images/OrbGray.png"

#End Region ' Constants

#Region "Events"

    ''' <summary>
    ''' Raised only by the BaseFolder setter, and only when the new folder differs from the stored
    ''' one.
    ''' </summary>
    Public Event evtUpdateRoot()

#End Region ' Events

#Region "Fields"

    ''' <summary>
    ''' Dispatcher passed in by the constructor and handed on to the licence validator when it is
    ''' created.
    ''' </summary>
    Private MyDispatcher As System.Windows.Threading.Dispatcher
    ''' <summary>
    ''' Main window view model. The constructor assigns it before anything else because the
    ''' patch-message key, every resource lookup and several setters reach through it.
    ''' </summary>
    Private _MyData As vmMainWindow
    Private _ApplicationName As String = "obroLor"
    ''' <summary>
    ''' Key under which ShowPatchMessage is stored. The constructor replaces it with
    ''' "ShowPatchMessageFor" followed by the main view model's build number, so each build reads
    ''' its own key. A new build finds no matching saved line, keeps the default True and shows the
    ''' message again.
    ''' </summary>
    Private ShowPatchMessageString As String = "ShowPatchMessageFor217"


    Private _FromDate As Long = 0
    ''' <summary>
    ''' Filled by the constructor with the three formats the user may pick from; TimeFormat holds
    ''' the chosen one.
    ''' </summary>
    Private _AllTimeFormats As New List(Of TimeDisplayFormats)
    ''' <summary>
    ''' Used only to find the saved language by name in LoadLanguages. LoadSettings replaces it when
    ''' a LoadedLanguage line splits into at least three parts.
    ''' </summary>
    Private LoadedLanguage As New mLanguageObject("English", "EN", "uk-us")
    ''' <summary>
    ''' Set by AddRace from the web service after a new web event has been saved; it is neither
    ''' notified nor written to disk.
    ''' </summary>
    Private _RaceDBiD As Integer = -1

    ''' <summary>
    ''' Bib numbers allowed through to the web service, rebuilt by SetWCFFilter from
    ''' WebServiceFilterList. Each key maps to itself and only the keys are looked up.
    ''' </summary>
    Private _WebServiceFilter As New Generic.Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Re-entrancy guard for LoadXMLConfig. That method may assign XMLSelectedEvent, whose setter
    ''' calls LoadXMLConfig again. The flag makes the nested call return at once instead of clearing
    ''' the collections halfway through the outer load.
    ''' </summary>
    Private bXMLisLoading As Boolean = False

    '##############################################################################

    'Local settings 

    Private _TagCooldown As Integer = 15 'Tag cooldown in seconds
    Private _EventFolder As String = "" 'Filler, this is set from local settings.
    Private _DefaultLapTimeType As LapTypes = LapTypes.Laptimes
    Private _CalcCheckpointsFromGunTime As Boolean = True
    Private _NoDigits As Integer = 0
    Private _TimeFormat As TimeDisplayFormats = TimeDisplayFormats.OneDigitHour
    Private _BackgroundImage As String = "/obroLor;component/Images/Background.png"
    Private _Licence As String = ""
    Private _Validator As DalleNix.Validator.vmLicenceValidator
    Private _BaseFolder As String = ""
    Private _EventWebID As String = ""
    Private _ExternalClocks As String = ""

    Private _AutoSaveCont As Boolean = True
    Private _StartTimerMinutes As Integer = 5
    Private _StartTimerSeconds As Integer = 0
    ''' <summary>
    ''' When True, the TagCooldown setter stores any value. When False, values under 5 are raised to
    ''' 5.
    ''' </summary>
    Private _OverWriteTagCooldown As Boolean = False

    Private _Logo As String
    Private _LiveViewFilter As String = ""
    Private _LiveViewFilterOn As Boolean = False

    Private _NoLiveViewItems As Integer = 25
    Private _Languages As New ObservableCollection(Of mLanguageObject)
    Private _SelectedLanguage As mLanguageObject
    Private _TagLocation As Integer = 0 'Selected reader

    Private _ShowTables As Boolean = False

    'Buttons shown or hidden
    Private _DisplayPPLButton As Boolean = False
    Private _DisplayAuxClockButton As Boolean = False
    Private _DisplayUNLButton As Boolean = False

    Private _CheckPointList As New ObservableCollection(Of String)
    Private _ShowLivePane As Boolean = True
    Private _ShowTableButtonsVisibility As Visibility = Visibility.Collapsed
    Private _OptionLapCounter As Boolean = False

    Private _ShowDebug As Boolean = False
    Private _ExpandedQuickExport As Boolean = False
    Private _ForceScrollBars As Boolean = False
    Private _NoThreads As Integer = 3
    Private _RegisterURL As Boolean = False
    Private _WebServicePort As Integer = 9090
    Private _WebServiceIP As String = "-1"
    Private _ShowPatchMessage As Boolean = True

    Private _ShowOverallDataInPlot As Boolean = True

    Private _UpdateRaceProgression As Boolean = True

    '##############################################################################


    'SMS Enabled/disabled
    Private _SMSEnable As Boolean = False

    Private _SMSSendLaps As Boolean = False
    Private _SMSURL As String = "http://127.0.0.1:13013/cgi-bin/sendsms?username=YourUser&password=YourPassword&to=##PHONE&text=##TEXT" 'Filler, this is set from local settings.
    Private _SMSMessage As String = "Congratulations ##FIRSTNAME, your time for the  ##DISTANCE was ##GUNTIME." 'Filler, this is set from local settings.
    Private _SMSLapMessage As String = "##FIRSTNAME, your time for ##LAPNAME was ##GUNTIME." 'Filler, this is set from local settings.

    ''' <summary>
    ''' Chooses between the split-time SMS server and the local SMS URL. Together with SMSEnable it
    ''' decides SMSSplitTimeServerVisibility and SMSLocalVisibility.
    ''' </summary>
    Private _useSplitTimeSMS As Boolean = True

    Private _SMSSplitTimeServerUp As Boolean = False 'Set to true when the server is up.
    Private _SMSSplitTimeSMSRemaining As Integer = 0 'Number of SMS left in account.

    Private _SMSTestNumber As String = ""

    '##############################################################################

    'Digital display
    Private _DDSendLaps As Boolean = True

    '##############################################################################

    Private _DDEnable As Boolean = True

    'Remote pelviRia 
    Private _RemoteiPicoUpdateInterval As Integer = 5

    'XML INTERFACE
    Private _XMLEnable As Boolean = False
    Private _XMLMaxMessages As Integer = 10

    ''' <summary>
    ''' XMLReaders and XMLStations hold everything the web service returns for the key token.
    ''' XMLConfig holds copies of the stations that belong to the selected event, and
    ''' XMLQueryStationList is a query over XMLStations that leaves those stations out.
    ''' </summary>
    Private _XMLReaders As New ObservableCollection(Of mXMLReaderObject)
    Private _XMLStations As New ObservableCollection(Of mXMLStationObject)
    Private _XMLSelectedStation As mXMLStationObject
    Private _XMLSelectedReader As mXMLReaderObject

    Private _XMLConfig As New ObservableCollection(Of mXMLStationObject)

    Private _XMLQueryStationList As IEnumerable(Of mXMLStationObject)

    ''' <summary>
    ''' Key token sent with every remote-services call made in LoadXMLConfig and
    ''' DoAddStationToEvent.
    ''' </summary>
    Private _XMLKeyToken As String = ""
    Private _XMLFromID As Long

    'Racelist
    Private _XMLAllEvents As New ObservableCollection(Of wsDPS.EventObject)
    Private _XMLSelectedEvent As wsDPS.EventObject
    Private _XMLNoWebLics As Integer = 0
    ''' <summary>
    ''' Starts at -2 with nothing selected. The XMLSelectedEvent setter returns it to -2 when the
    ''' event is cleared, while LoadLocalSettings starts from -1 before reading the event file.
    ''' </summary>
    Private _XMLSelectedEventID As Integer = -2
    '##############################################################################


    Private _XMLWarning1Visibility As Visibility = Visibility.Collapsed

    'EMAIL
    Private _EmailEnable As Boolean = False
    Private _EMailHost As String = ""
    Private _EMailPort As Integer = 25
    Private _EmailTimeout As Integer = 5000
    Private _EmailUserName As String = ""
    Private _EmailPassword As String = ""
    Private _EmailLoginRequired As Boolean = True
    Private _EmailUseSSL As Boolean = False
    Private _EmailSendOnFinish As Boolean = False
    Private _EMailMessage As String = ""

    'WEB SERVICE
    Private _WSEnable As Boolean = False
    Private _WSSendLaps As Boolean = False
    Private _WSUseLiveStream As Boolean = False
    Private _WSNoWebLics As Integer = -1 'Number of remaining web licences.
    Private _WebServiceFilterList As String = "" 'CSV list with all bibnumbers to be sent to the webservice. No spaces, no decimals, numbers seperated by ; 

    Private _WSMessage As String = "##FULLNAME has finished in ##GUNTIME." 'Filler, this is set from local settings.
    Private _WSStartMessage As String = "And the ##DISTANCE has started." 'Filler, this is set from local settings.
    Private _WSLapMessage As String = "##FULLNAME laps in ##GUNTIME." 'Filler, this is set from local settings.
    Private _WSEventURL As String = ""

    ''' <summary>
    ''' Connection state of the web service. Its setter also switches the cloud status icon on the
    ''' main view model.
    ''' </summary>
    Private _FLAG_WS_IS_UP As Boolean = False

    '##############################################################################

    Private _EditMessageCurrent As String = ""
    Private _MessageListCombo As New List(Of String)
    Private _SelectedMessage As String

    Private _OverwriteCheckpoint As Boolean = False

    Private _MenuItems As New List(Of String)
    Private _SelectedMenuItem As String

    ''' <summary>
    ''' Panel view model built by SetViewPanel for the selected menu entry; a new instance is made
    ''' on each selection.
    ''' </summary>
    Private _SelectedPanel As mBase

    Private _ContestantLoadStrict As Boolean = False

    Private _PreventDoubleItemInLiveview As Boolean = True
    Private _UseJSONServer As Boolean = True

#End Region ' Fields

#Region "Properties"

    Public Property MyData As vmMainWindow
        Get
            Return _MyData
        End Get
        Set(value As vmMainWindow)
            _MyData = value
        End Set
    End Property

    Public Property ApplicationName As String
        Get
            Return _ApplicationName
        End Get
        Set(value As String)
            _ApplicationName = value
        End Set
    End Property

    Private Property FromDate As Long
        Get
            Return _FromDate
        End Get
        Set(value As Long)
            _FromDate = value
        End Set
    End Property

    ''' <summary>
    ''' Like most setters here, this one notifies the binding and then rewrites all of Settings.txt,
    ''' so each toggle in the window reaches disk at once.
    ''' </summary>
    Public Property ExpandedQuickExport As Boolean
        Get
            Return _ExpandedQuickExport
        End Get
        Set(value As Boolean)
            _ExpandedQuickExport = value
            OnPropertyChanged("ExpandedQuickExport")
            SaveSettings()

        End Set
    End Property


    ''' <summary>
    ''' The selected reader is kept per event, so it goes to EventSettings.txt through
    ''' SaveLocalSettings rather than to Settings.txt.
    ''' </summary>
    Public Property TagLocation As Integer
        Get
            Return _TagLocation
        End Get
        Set(value As Integer)
            _TagLocation = value
            OnPropertyChanged("TagLocation")
            SaveLocalSettings()

        End Set
    End Property

    Public Property TagCooldown As Integer
        Get
            Return _TagCooldown
        End Get
        Set(value As Integer)
            ' Worked case: with the override off, a value of 3 is stored as 5 and 12 stays 12.
            ' With it on, 3 is kept. Turning the override off later does not re-clamp a value
            ' already stored.
            If OverWriteTagCooldown = True Then
                _TagCooldown = value
            Else
                If value < 5 Then value = 5
                _TagCooldown = value
            End If

            OnPropertyChanged("TagCooldown")
            SaveSettings()

        End Set
    End Property

    Public Property OverWriteTagCooldown As Boolean
        Get
            Return _OverWriteTagCooldown
        End Get
        Set(value As Boolean)
            _OverWriteTagCooldown = value
            OnPropertyChanged("OverWriteTagCooldown")
            SaveSettings()
        End Set
    End Property

    ''' <summary>
    ''' EventFolder also decides where SaveLocalSettings and LoadLocalSettings find
    ''' EventSettings.txt, so the next per-event save after a change goes to the new folder.
    ''' </summary>
    Public Property EventFolder As String
        Get
            Return _EventFolder
        End Get
        Set(value As String)
            _EventFolder = value
            OnPropertyChanged("EventFolder")
            SaveSettings()

        End Set
    End Property

    Public Property DefaultLapTimeType As LapTypes
        Get
            Return _DefaultLapTimeType
        End Get
        Set(value As LapTypes)
            _DefaultLapTimeType = value
            OnPropertyChanged("DefaultLapTimeType")
            SaveSettings()

        End Set
    End Property

    Public Property CalcCheckpointsFromGunTime As Boolean
        Get
            Return _CalcCheckpointsFromGunTime
        End Get
        Set(value As Boolean)
            _CalcCheckpointsFromGunTime = value
            OnPropertyChanged("CalcCheckpointsFromGunTime")
            SaveSettings()

        End Set
    End Property


    Public Property NoDigits As Integer
        Get
            Return _NoDigits
        End Get
        Set(value As Integer)
            _NoDigits = value
            OnPropertyChanged("NoDigits")
            SaveSettings()

        End Set
    End Property

    Public Property ExternalClocks As String
        Get
            Return _ExternalClocks
        End Get
        Set(value As String)
            _ExternalClocks = value
            OnPropertyChanged("ExternalClocks")
            SaveSettings()

        End Set
    End Property

    Public Property TimeFormat As TimeDisplayFormats
        Get
            Return _TimeFormat
        End Get
        Set(value As TimeDisplayFormats)
            _TimeFormat = value
            OnPropertyChanged("TimeFormat")
            SaveSettings()

        End Set
    End Property

    ''' <summary>
    ''' Filled once by the constructor and not saved. It only lists the choices for TimeFormat.
    ''' </summary>
    Public Property AllTimeFormats As List(Of TimeDisplayFormats)
        Get
            Return _AllTimeFormats
        End Get
        Set(value As List(Of TimeDisplayFormats))
            _AllTimeFormats = value
        End Set
    End Property

    Public Property Licence As String
        Get
            Return _Licence
        End Get
        Set(value As String)
            _Licence = value
            OnPropertyChanged("Licence")
            SaveSettings()
        End Set
    End Property


    Public Property BaseFolder As String
        Get
            Return _BaseFolder
        End Get
        Set(value As String)
            ' The equality check stops the file rewrite and evtUpdateRoot from firing when the
            ' same folder is set again, for example when the folder browser returns the current
            ' path.
            If value <> _BaseFolder Then
                _BaseFolder = value
                OnPropertyChanged("BaseFolder")
                SaveSettings()
                RaiseEvent evtUpdateRoot()
            End If
        End Set
    End Property

    Public Property Languages As ObservableCollection(Of mLanguageObject)
        Get
            Return _Languages
        End Get
        Set(value As ObservableCollection(Of mLanguageObject))
            _Languages = value
            OnPropertyChanged("Languages")

        End Set
    End Property

    Public Property SelectedLanguage As mLanguageObject
        Get
            Return _SelectedLanguage
        End Get
        Set(value As mLanguageObject)
            _SelectedLanguage = value
            OnPropertyChanged("SelectedLanguage")
            ' A Nothing selection is notified but neither saved nor applied. SaveSettings reads
            ' SelectedLanguage.ToSaveString and LoadLanguageXMLFormDisk reads
            ' SelectedLanguage.XMLFile, so both need a language object.
            If _SelectedLanguage IsNot Nothing Then
                SaveSettings()
                LoadLanguageXMLFormDisk()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, this setter does not call SaveSettings. The new value reaches disk
    ''' only with the next save made by another setter.
    ''' </summary>
    Public Property AutoSaveCont As Boolean
        Get
            Return _AutoSaveCont
        End Get
        Set(value As Boolean)
            _AutoSaveCont = value
            OnPropertyChanged("AutoSaveCont")

        End Set
    End Property

    Public Property ShowTables As Boolean
        Get
            Return _ShowTables
        End Get
        Set(value As Boolean)
            _ShowTables = value
            OnPropertyChanged("ShowTables")
            ' The warning box appears only through this setter. LoadSettings writes the fields
            ' directly, so a saved True shows the table buttons at startup without a warning.
            If _ShowTables = True Then
                ShowTableButtonsVisibility = Visibility.Visible
                MsgBox("Warning! Displaying data tables can affect performance, please do not use unless neccecary!", MsgBoxStyle.Exclamation, "Warning!")
            Else
                ShowTableButtonsVisibility = Visibility.Collapsed
            End If
            SaveSettings()

        End Set
    End Property

    Public Property StartTimerMinutes As Integer
        Get
            Return _StartTimerMinutes
        End Get
        Set(value As Integer)
            _StartTimerMinutes = value
            OnPropertyChanged("StartTimerMinutes")
            SaveSettings()

        End Set
    End Property

    Public Property StartTimerSeconds As Integer
        Get
            Return _StartTimerSeconds
        End Get
        Set(value As Integer)
            _StartTimerSeconds = value
            OnPropertyChanged("StartTimerSeconds")
            SaveSettings()

        End Set
    End Property

    Public Property EventWebID As String
        Get
            Return _EventWebID
        End Get
        Set(value As String)
            _EventWebID = value
            OnPropertyChanged("EventWebID")

            ' WSCanGenerateNewEvent and WSWarning both test for an empty EventWebID, so they are
            ' re-notified whenever it changes.
            OnPropertyChanged("WSCanGenerateNewEvent")
            OnPropertyChanged("WSWarning")

            SaveLocalSettings()
        End Set
    End Property

    ''' <summary>
    ''' Held for the session only: no change notice and no save.
    ''' </summary>
    Public Property RaceDBiD As Integer
        Get
            Return _RaceDBiD
        End Get
        Set(value As Integer)
            _RaceDBiD = value
        End Set
    End Property

    Public Property CheckPointList As ObservableCollection(Of String)
        Get
            Return _CheckPointList
        End Get
        Set(value As ObservableCollection(Of String))
            _CheckPointList = value
            OnPropertyChanged("CheckPointList")

        End Set
    End Property

    Public Property NoLiveViewItems As Integer
        Get
            Return _NoLiveViewItems
        End Get
        Set(value As Integer)
            _NoLiveViewItems = value
            OnPropertyChanged("NoLiveViewItems")
            SaveSettings()

        End Set
    End Property

    Public Property ShowLivePane As Boolean
        Get
            Return _ShowLivePane
        End Get
        Set(value As Boolean)
            _ShowLivePane = value
            OnPropertyChanged("ShowLivePane")
            OnPropertyChanged("ShowLivePaneVisibility")
            SaveSettings()
        End Set
    End Property

    ''' <summary>
    ''' Derived from ShowLivePane, whose setter raises this property's change notice. Any new
    ''' property derived from ShowLivePane must be notified there too.
    ''' </summary>
    Public ReadOnly Property ShowLivePaneVisibility As Visibility
        Get
            If ShowLivePane = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property ShowDebug As Boolean
        Get
            Return _ShowDebug
        End Get
        Set(value As Boolean)
            _ShowDebug = value
            OnPropertyChanged("ShowDebug")
            SaveSettings()

        End Set
    End Property


    Public Property UpdateRaceProgression As Boolean
        Get
            Return _UpdateRaceProgression
        End Get
        Set(value As Boolean)
            _UpdateRaceProgression = value
            OnPropertyChanged("UpdateRaceProgression")
            SaveSettings()

        End Set
    End Property

    Public Property PreventDoubleItemInLiveview As Boolean
        Get
            Return _PreventDoubleItemInLiveview
        End Get
        Set(value As Boolean)
            _PreventDoubleItemInLiveview = value
            OnPropertyChanged("PreventDoubleItemInLiveview")
            SaveSettings()
        End Set
    End Property



    Public Property BackgroundImage As String
        Get
            Return _BackgroundImage
        End Get
        Set(value As String)
            _BackgroundImage = value
            OnPropertyChanged("BackgroundImage")
            SaveSettings()

        End Set
    End Property

    Public Property DisplayPPLButton As Boolean
        Get
            Return _DisplayPPLButton
        End Get
        Set(value As Boolean)
            _DisplayPPLButton = value
            OnPropertyChanged("DisplayPPLButton")
            SaveSettings()
            ' The main window view model is notified as well, so its bindings of the same name
            ' refresh. This needs MyData to be assigned before the setter runs.
            MyData.OnPropertyChanged("DisplayPPLButton")
        End Set
    End Property


    Public Property DisplayAuxClockButton As Boolean
        Get
            Return _DisplayAuxClockButton
        End Get
        Set(value As Boolean)
            _DisplayAuxClockButton = value
            OnPropertyChanged("DisplayAuxClockButton")
            SaveSettings()
            ' Same double notification as DisplayPPLButton, for the main window's auxiliary clock
            ' button.
            MyData.OnPropertyChanged("DisplayAuxClockButton")
        End Set
    End Property

    Public Property DisplayUNLButton As Boolean
        Get
            Return _DisplayUNLButton
        End Get
        Set(value As Boolean)
            _DisplayUNLButton = value
            OnPropertyChanged("DisplayUNLButton")
            SaveSettings()

        End Set
    End Property


    ''' <summary>
    ''' Set by ShowTables and by LoadSettings and never saved itself, because it is always derived
    ''' again from ShowTables.
    ''' </summary>
    Public Property ShowTableButtonsVisibility As Visibility
        Get
            Return _ShowTableButtonsVisibility
        End Get
        Set(value As Visibility)
            _ShowTableButtonsVisibility = value
            OnPropertyChanged("ShowTableButtonsVisibility")
        End Set
    End Property


    Public Property ForceScrollBars As Boolean
        Get
            Return _ForceScrollBars
        End Get
        Set(value As Boolean)
            _ForceScrollBars = value
            OnPropertyChanged("ForceScrollBars")
            OnPropertyChanged("ForceScrollBarsBinder")
            SaveSettings()
        End Set
    End Property

    ''' <summary>
    ''' Maps the ForceScrollBars flag onto WPF scroll bar visibility. True gives Visible, so bars
    ''' always show. False gives Auto, so bars appear only when the content overflows.
    ''' </summary>
    Public ReadOnly Property ForceScrollBarsBinder As Controls.ScrollBarVisibility
        Get
            If ForceScrollBars = True Then
                Return Controls.ScrollBarVisibility.Visible
            Else
                Return Controls.ScrollBarVisibility.Auto
            End If
        End Get
    End Property


    Public Property ShowOverallDataInPlot As Boolean
        Get
            Return _ShowOverallDataInPlot
        End Get
        Set(value As Boolean)
            _ShowOverallDataInPlot = value
            OnPropertyChanged("ShowOverallDataInPlot")
            SaveSettings()
        End Set
    End Property


    ''' <summary>
    ''' Created in the constructor. Its StateChanged event runs Validator_Validated.
    ''' </summary>
    Public Property Validator As DalleNix.Validator.vmLicenceValidator
        Get
            Return _Validator
        End Get
        Set(value As DalleNix.Validator.vmLicenceValidator)
            _Validator = value
            OnPropertyChanged("Validator")
        End Set
    End Property

    ''' <summary>
    ''' Copied from the validator in Validator_Validated and not saved, so the value is known only
    ''' after a validation has reported.
    ''' </summary>
    Public Property OptionLapCounter As Boolean
        Get
            Return _OptionLapCounter
        End Get
        Set(value As Boolean)
            _OptionLapCounter = value
            OnPropertyChanged("OptionLapCounter")
        End Set
    End Property


    Public Property NoThreads As Integer
        Get
            Return _NoThreads
        End Get
        Set(value As Integer)
            _NoThreads = value
            ' Range 2 to 8: 1 becomes 2, 12 becomes 8, 5 stays 5. LoadSettings applies the same
            ' bounds and falls back to 3 on a non-numeric value.
            If _NoThreads < 2 Then _NoThreads = 2
            If _NoThreads > 8 Then _NoThreads = 8
            OnPropertyChanged("NoThreads")
            SaveSettings()
        End Set
    End Property

    Public Property RegisterURL As Boolean
        Get
            Return _RegisterURL
        End Get
        Set(value As Boolean)
            _RegisterURL = value
            OnPropertyChanged("RegisterURL")
            SaveSettings()
        End Set
    End Property


    ''' <summary>
    ''' This setter notifies but does not save. The current port is still written whenever another
    ''' setter calls SaveSettings.
    ''' </summary>
    Public Property WebServicePort As Integer
        Get
            Return _WebServicePort
        End Get
        Set(value As Integer)
            _WebServicePort = value
            OnPropertyChanged("WebServicePort")
        End Set
    End Property

    '##############################################################################

    Public Property WebServiceIP As String
        Get
            Return _WebServiceIP
        End Get
        Set(value As String)
            _WebServiceIP = value
            OnPropertyChanged("WebServiceIP")
            SaveSettings()
        End Set
    End Property

    '##############################################################################

    Public Property WebServiceFilter As Generic.Dictionary(Of Integer, Integer)
        Get
            Return _WebServiceFilter
        End Get
        Set(value As Generic.Dictionary(Of Integer, Integer))
            _WebServiceFilter = value
        End Set
    End Property

    ''' <summary>
    ''' After normalising and saving the list, the setter rebuilds the bib dictionary through
    ''' SetWCFFilter, so isInWCFFilter sees the new list at once.
    ''' </summary>
    Public Property WebServiceFilterList As String
        Get
            Return _WebServiceFilterList
        End Get
        Set(value As String)
            ' Commas become semicolons and double quotes are dropped, because SetWCFFilter splits
            ' the list on semicolons. After this step "12, 15" is stored as "12; 15".
            _WebServiceFilterList = Replace(Replace(Trim(value), ",", ";", 1, -1, CompareMethod.Text), Chr(34), "", 1, -1, CompareMethod.Text)
            OnPropertyChanged("WebServiceFilterList")
            SaveSettings()
            SetWCFFilter()
        End Set
    End Property


    Public Property ShowPatchMessage As Boolean
        Get
            Return _ShowPatchMessage
        End Get
        Set(value As Boolean)
            _ShowPatchMessage = value
            OnPropertyChanged("ShowPatchMessage")
            SaveSettings()
        End Set
    End Property


    Public Property SMSEnable As Boolean
        Get
            Return _SMSEnable
        End Get
        Set(value As Boolean)
            _SMSEnable = value
            OnPropertyChanged("SMSEnable")
            ' Both visibility flags read SMSEnable, so they are re-notified here.
            OnPropertyChanged("SMSSplitTimeServerVisibility")

            OnPropertyChanged("SMSLocalVisibility")

            SaveSettings()

        End Set
    End Property

    Public Property SMSSendLaps As Boolean
        Get
            Return _SMSSendLaps
        End Get
        Set(value As Boolean)
            _SMSSendLaps = value
            OnPropertyChanged("SMSSendLaps")
            SaveSettings()

        End Set
    End Property

    Public Property SMSURL As String
        Get
            Return _SMSURL
        End Get
        Set(value As String)
            _SMSURL = value
            OnPropertyChanged("SMSURL")
            SaveSettings()

        End Set
    End Property

    Public Property SMSMessage As String
        Get
            Return _SMSMessage
        End Get
        Set(value As String)
            _SMSMessage = value
            OnPropertyChanged("SMSMessage")

            ' SaveSMSMessage writes both the finish template and the lap template each time, so
            ' changing either one rewrites both files.
            SaveSMSMessage()
        End Set
    End Property

    Public Property SMSLapMessage As String
        Get
            Return _SMSLapMessage
        End Get
        Set(value As String)
            _SMSLapMessage = value
            OnPropertyChanged("SMSLapMessage")

            SaveSMSMessage()
        End Set
    End Property

    Public Property useSplitTimeSMS As Boolean
        Get
            Return _useSplitTimeSMS
        End Get
        Set(value As Boolean)
            _useSplitTimeSMS = value
            OnPropertyChanged("useSplitTimeSMS")

            OnPropertyChanged("SMSSplitTimeServerVisibility")
            OnPropertyChanged("SMSLocalVisibility")

            SaveSettings()

        End Set
    End Property

    Public Property SMSSplitTimeServerUp As Boolean
        Get
            Return _SMSSplitTimeServerUp
        End Get
        Set(value As Boolean)
            _SMSSplitTimeServerUp = value
            OnPropertyChanged("SMSSplitTimeServerUp")

            ' Changing the server state re-notifies SMSSplitTimeServiceIcon, which picks the green
            ' or red orb from this flag.
            OnPropertyChanged("SMSSplitTimeServiceIcon")
        End Set
    End Property


    Public ReadOnly Property SMSSplitTimeServerVisibility As Boolean
        Get
            ' True only when SMS is enabled and the split-time server is chosen.
            ' SMSLocalVisibility is the opposite under the same enable check, so at most one of
            ' the two is True, and both are False when SMS is off.
            If SMSEnable = False Then Return False
            If useSplitTimeSMS = True Then
                Return True
            Else
                Return False

            End If

        End Get
    End Property

    Public ReadOnly Property SMSLocalVisibility As Boolean
        Get
            If SMSEnable = False Then Return False
            If useSplitTimeSMS = False Then
                Return True
            Else
                Return False

            End If

        End Get
    End Property


    Public Property SMSSplitTimeSMSRemaining As Integer
        Get
            Return _SMSSplitTimeSMSRemaining
        End Get
        Set(value As Integer)
            _SMSSplitTimeSMSRemaining = value
            OnPropertyChanged("SMSSplitTimeSMSRemaining")
        End Set
    End Property

    ''' <summary>
    ''' Green when the split-time server is up, red otherwise; it does not check SMSEnable.
    ''' </summary>
    Public ReadOnly Property SMSSplitTimeServiceIcon As String
        Get
            If SMSSplitTimeServerUp = True Then
                Return iconServiceUp
            Else
                Return iconServiceDown
            End If
        End Get
    End Property

    Public Property SMSTestNumber As String
        Get
            Return _SMSTestNumber
        End Get
        Set(value As String)
            _SMSTestNumber = value
            OnPropertyChanged("SMSTestNumber")
            SaveSettings()
        End Set
    End Property

    Public Property DDEnable As Boolean
        Get
            Return _DDEnable
        End Get
        Set(value As Boolean)
            _DDEnable = value
            OnPropertyChanged("DDEnable")
            SaveSettings()
        End Set
    End Property

    Public Property DDSendLaps As Boolean
        Get
            Return _DDSendLaps
        End Get
        Set(value As Boolean)
            _DDSendLaps = value
            OnPropertyChanged("DDSendLaps")
            SaveSettings()
        End Set
    End Property

    Public Property XMLEnable As Boolean
        Get
            Return _XMLEnable
        End Get
        Set(value As Boolean)
            ' The change check matters here. Without it, setting True twice would insert a second
            ' remote cloud reader at the head of NewiPicos.
            If _XMLEnable <> value Then
                _XMLEnable = value
                OnPropertyChanged("XMLEnable")
                SaveSettings()

                If _XMLEnable = True Then
                    MyData.NewiPicos.Insert(0, New mNewiPicoRemoteCloud(EventFolder, MyData))
                Else
                    Try
                        ' Only index 0 is checked because both this setter and Validator_Validated
                        ' insert the remote cloud reader at index 0. If the list is empty, the
                        ' indexer throws and the exception is ignored.
                        If TypeOf MyData.NewiPicos(0) Is mNewiPicoRemoteCloud Then
                            MyData.NewiPicos.RemoveAt(0)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Set
    End Property


    Public Property XMLMaxMessages As Integer
        Get
            Return _XMLMaxMessages
        End Get
        Set(value As Integer)
            _XMLMaxMessages = value
            OnPropertyChanged("XMLMaxMessages")
            SaveSettings()
        End Set
    End Property


    Public Property XMLReaders As ObservableCollection(Of mXMLReaderObject)
        Get
            Return _XMLReaders
        End Get
        Set(value As ObservableCollection(Of mXMLReaderObject))
            _XMLReaders = value
            OnPropertyChanged("XMLReaders")
        End Set
    End Property

    Public Property XMLStations As ObservableCollection(Of mXMLStationObject)
        Get
            Return _XMLStations
        End Get
        Set(value As ObservableCollection(Of mXMLStationObject))
            _XMLStations = value
            OnPropertyChanged("XMLStations")
        End Set
    End Property
    Public Property XMLSelectedStation As mXMLStationObject
        Get
            Return _XMLSelectedStation
        End Get
        Set(value As mXMLStationObject)
            _XMLSelectedStation = value
            OnPropertyChanged("XMLSelectedStation")
        End Set
    End Property
    Public Property XMLSelectedReader As mXMLReaderObject
        Get
            Return _XMLSelectedReader
        End Get
        Set(value As mXMLReaderObject)
            _XMLSelectedReader = value
            OnPropertyChanged("XMLSelectedReader")
        End Set
    End Property

    Public Property XMLConfig As ObservableCollection(Of mXMLStationObject)
        Get
            Return _XMLConfig
        End Get
        Set(value As ObservableCollection(Of mXMLStationObject))
            _XMLConfig = value
            OnPropertyChanged("XMLConfig")
        End Set
    End Property


    Public Property XMLKeyToken As String
        Get
            Return _XMLKeyToken
        End Get
        Set(value As String)
            _XMLKeyToken = value
            OnPropertyChanged("XMLKeyToken")
            SaveSettings()
        End Set
    End Property

    Public Property XMLQueryStationList As IEnumerable(Of mXMLStationObject)
        Get
            Return _XMLQueryStationList
        End Get
        Set(value As IEnumerable(Of mXMLStationObject))
            _XMLQueryStationList = value
            OnPropertyChanged("XMLQueryStationList")
        End Set
    End Property


    Public Property XMLFromID As Long
        Get
            Return _XMLFromID
        End Get
        Set(value As Long)
            ' Saved only when the value really changes, so a repeated assignment of the same ID
            ' does not rewrite EventSettings.txt.
            If value <> _XMLFromID Then
                _XMLFromID = value
                OnPropertyChanged("XMLFromID")
                SaveLocalSettings()
            End If
        End Set
    End Property
    'Racelist

    Public Property XMLAllEvents As ObservableCollection(Of wsDPS.EventObject)
        Get
            Return _XMLAllEvents
        End Get
        Set(value As ObservableCollection(Of wsDPS.EventObject))
            _XMLAllEvents = value
            OnPropertyChanged("XMLAllEvents")
        End Set
    End Property
    Public Property XMLSelectedEvent As wsDPS.EventObject
        Get
            Return _XMLSelectedEvent
        End Get
        Set(value As wsDPS.EventObject)
            _XMLSelectedEvent = value
            OnPropertyChanged("XMLSelectedEvent")
            ' Selecting an event also sets XMLSelectedEventID, which saves the local settings, and
            ' the setter ends by reloading readers and stations through LoadXMLConfig. During a
            ' running LoadXMLConfig the bXMLisLoading flag turns that reload into a no-op.
            If _XMLSelectedEvent IsNot Nothing Then
                XMLSelectedEventID = _XMLSelectedEvent.EventID

                'Show warning if selected event is outwside two days date.
                Dim edate As New Date(_XMLSelectedEvent.EventDateLong)
                ' EventDateLong holds ticks, as AddRace stores them. The allowed window runs from
                ' one day before now to one day after. With now at noon, an event stored at
                ' midnight of the day after tomorrow lies past MaxD and shows the warning, while
                ' one at midnight tomorrow does not.
                Dim MinD As Date = Now.AddDays(-1)
                Dim MaxD As Date = Now.AddDays(1)
                If edate < MinD Or edate > MaxD Then
                    XMLWarning1Visibility = Visibility.Visible
                Else
                    XMLWarning1Visibility = Visibility.Collapsed
                End If

            Else
                XMLWarning1Visibility = Visibility.Collapsed
                XMLSelectedEventID = -2
            End If
            ' With a cleared selection the reload still runs. It empties the reader, station and
            ' config lists and, finding no event with ID -2, leaves them empty.
            LoadXMLConfig()
        End Set
    End Property


    Public Property XMLSelectedEventID As Integer
        Get
            Return _XMLSelectedEventID
        End Get
        Set(value As Integer)
            _XMLSelectedEventID = value
            OnPropertyChanged("XMLSelectedEventID")
            ' Each assignment rewrites EventSettings.txt, so the chosen event is remembered per
            ' event folder.
            SaveLocalSettings()
        End Set
    End Property

    Public Property XMLNoWebLics As Integer
        Get
            Return _XMLNoWebLics
        End Get
        Set(value As Integer)
            _XMLNoWebLics = value
            OnPropertyChanged("XMLNoWebLics")
        End Set
    End Property

    Public Property XMLWarning1Visibility As Visibility
        Get
            Return _XMLWarning1Visibility
        End Get
        Set(value As Visibility)
            _XMLWarning1Visibility = value
            OnPropertyChanged("XMLWarning1Visibility")
        End Set
    End Property
    '##############################################################################

    Public Property EmailEnable As Boolean
        Get
            Return _EmailEnable
        End Get
        Set(value As Boolean)
            _EmailEnable = value
            OnPropertyChanged("EmailEnable")
            ' EmailLoginRequired's getter reports False while e-mail is disabled, so it must be
            ' re-notified when this flag changes.
            OnPropertyChanged("EmailLoginRequired")
            SaveSettings()
        End Set
    End Property

    Public Property EMailHost As String
        Get
            Return _EMailHost
        End Get
        Set(value As String)
            _EMailHost = value
            OnPropertyChanged("EMailHost")
            SaveSettings()
        End Set
    End Property

    Public Property EMailPort As Integer
        Get
            Return _EMailPort
        End Get
        Set(value As Integer)
            _EMailPort = value
            OnPropertyChanged("EMailPort")
            SaveSettings()

        End Set
    End Property

    Public Property EmailTimeout As Integer
        Get
            Return _EmailTimeout
        End Get
        Set(value As Integer)
            _EmailTimeout = value
            OnPropertyChanged("EmailTimeout")
            SaveSettings()

        End Set
    End Property

    Public Property EmailPassword As String
        Get
            If EmailEnable = False Then
                Return False
            Else
                Return _EmailPassword

            End If

        End Get
        Set(value As String)
            _EmailPassword = value
            OnPropertyChanged("EmailPassword")
            SaveSettings()
        End Set
    End Property

    Public Property EmailUserName As String
        Get
            If EmailEnable = False Then
                Return False
            Else
                Return _EmailUserName
            End If

        End Get
        Set(value As String)
            _EmailUserName = value
            OnPropertyChanged("EmailUserName")
            SaveSettings()
        End Set
    End Property

    Public Property EmailLoginRequired As Boolean
        Get
            ' The stored choice is kept while e-mail is off and shows again as soon as e-mail is
            ' re-enabled.
            If EmailEnable = False Then
                Return False
            Else
                Return _EmailLoginRequired
            End If
        End Get
        Set(value As Boolean)
            _EmailLoginRequired = value
            OnPropertyChanged("EmailLoginRequired")
            SaveSettings()

        End Set
    End Property

    Public Property EmailUseSSL As Boolean
        Get
            Return _EmailUseSSL
        End Get
        Set(value As Boolean)
            _EmailUseSSL = value
            OnPropertyChanged("EmailUseSSL")
            SaveSettings()

        End Set
    End Property

    Public Property EmailSendOnFinish As Boolean
        Get
            Return _EmailSendOnFinish
        End Get
        Set(value As Boolean)
            _EmailSendOnFinish = value
            OnPropertyChanged("EmailSendOnFinish")
            SaveSettings()

        End Set
    End Property

    Public Property EMailMessage As String
        Get
            Return _EMailMessage
        End Get
        Set(value As String)
            _EMailMessage = value
            OnPropertyChanged("EMailMessage")
            ' Saved to its own file, EMail.txt, and not to Settings.txt.
            SaveEMailMessage()

        End Set
    End Property

    '##############################################################################

    Public Property WSEnable As Boolean
        Get
            Return _WSEnable
        End Get
        Set(value As Boolean)
            If _WSEnable <> value Then
                _WSEnable = value
                OnPropertyChanged("WSEnable")
                SaveSettings()

                ' The licence check runs only on a change to True.
                If _WSEnable = True Then CheckWebLicences()
            End If
            ' The icon and warning are re-notified even when the value did not change, so bound
            ' controls refresh on every assignment.
            OnPropertyChanged("WSStateIcon")
            OnPropertyChanged("WSWarning")
        End Set
    End Property

    Public Property WSSendLaps As Boolean
        Get
            Return _WSSendLaps
        End Get
        Set(value As Boolean)
            _WSSendLaps = value
            OnPropertyChanged("WSSendLaps")
            SaveSettings()

        End Set
    End Property

    Public Property WSUseLiveStream As Boolean
        Get
            Return _WSUseLiveStream
        End Get
        Set(value As Boolean)
            _WSUseLiveStream = value
            OnPropertyChanged("WSUseLiveStream")
            SaveSettings()

        End Set
    End Property
    Public ReadOnly Property WSCanGenerateNewEvent As Boolean
        Get

            ' True only while the web service is up and no web event ID exists yet. The
            ' FLAG_WS_IS_UP and EventWebID setters both re-notify it.
            If FLAG_WS_IS_UP = True And EventWebID = "" Then Return True
            Return False
        End Get
    End Property

    Public Property WSNoWebLics As Integer
        Get
            Return _WSNoWebLics
        End Get
        Set(value As Integer)
            _WSNoWebLics = value
            OnPropertyChanged("WSNoWebLics")
        End Set
    End Property

    Public ReadOnly Property WSWarning() As Boolean
        Get
            ' Flags an enabled web service that has no web event ID yet.
            If WSEnable = True And EventWebID = "" Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public Property WSMessage As String
        Get
            Return _WSMessage
        End Get
        Set(value As String)
            _WSMessage = value
            OnPropertyChanged("WSMessage")
            ' SaveWSMessage writes all three web service templates (finish, start and lap) on
            ' every change to any of them.
            SaveWSMessage()

        End Set
    End Property

    Public Property WSLapMessage As String
        Get
            Return _WSLapMessage
        End Get
        Set(value As String)
            _WSLapMessage = value
            OnPropertyChanged("WSLapMessage")
            SaveWSMessage()

        End Set
    End Property

    Public Property WSStartMessage As String
        Get
            Return _WSStartMessage
        End Get
        Set(value As String)
            _WSStartMessage = value
            OnPropertyChanged("WSStartMessage")
            SaveWSMessage()

        End Set
    End Property

    Public Property WSEventURL As String
        Get
            Return _WSEventURL
        End Get
        Set(value As String)
            _WSEventURL = value
            OnPropertyChanged("WSEventURL")
            ' The event URL is per event, so it goes to EventSettings.txt.
            SaveLocalSettings()
        End Set
    End Property


    Public Property FLAG_WS_IS_UP As Boolean
        Get
            Return _FLAG_WS_IS_UP
        End Get
        Set(value As Boolean)
            _FLAG_WS_IS_UP = value

            OnPropertyChanged("FLAG_WS_IS_UP")
            OnPropertyChanged("WSStateIcon")
            OnPropertyChanged("WSCanGenerateNewEvent")
            ' The main view model's cloud icon follows this flag. This needs MyData to be
            ' assigned.
            If _FLAG_WS_IS_UP = True Then
                MyData.CloudStatusIcon = MyData.IconCloudConnected
            Else
                MyData.CloudStatusIcon = MyData.IconCloudDisconnected
            End If
        End Set
    End Property

    Public ReadOnly Property WSStateIcon As String
        Get
            ' A disabled web service always shows the gray orb, whatever the connection flag says.
            If WSEnable = False Then Return iconServiceOff

            If _FLAG_WS_IS_UP = True Then
                Return iconServiceUp
            Else
                Return iconServiceDown
            End If
        End Get
    End Property

    Public Property EditMessageCurrent As String
        Get
            Return _EditMessageCurrent
        End Get
        Set(value As String)
            ' For the SMS finish template only, "&" and "+" are removed from the text; these
            ' characters carry meaning inside a URL query string such as the SMSURL template.
            ' Example: "A&B+C" is stored as "ABC". Other templates keep their text unchanged.
            If SelectedMessage = MyData.GetResource("lblEditSMSMessage", "") Then
                _EditMessageCurrent = Replace(Replace(value, "&", "", 1, -1, CompareMethod.Text), "+", "", 1, -1, CompareMethod.Text)
            Else
                _EditMessageCurrent = value
            End If
            OnPropertyChanged("EditMessageCurrent")
        End Set
    End Property


    Public Property MessageListCombo As List(Of String)
        Get
            Return _MessageListCombo
        End Get
        Set(value As List(Of String))
            _MessageListCombo = value
            OnPropertyChanged("MessageListCombo")
        End Set
    End Property


    Public Property SelectedMessage As String
        Get
            Return _SelectedMessage
        End Get
        Set(value As String)
            _SelectedMessage = value
            OnPropertyChanged("SelectedMessage")
            ' Picking a template copies its text into the editor through SetMessage. Edits are not
            ' written back until SaveEditMessage runs.
            SetMessage()
        End Set
    End Property

    Public Property RemoteiPicoUpdateInterval As Integer
        Get
            Return _RemoteiPicoUpdateInterval
        End Get
        Set(value As Integer)
            _RemoteiPicoUpdateInterval = value
            OnPropertyChanged("RemoteiPicoUpdateInterval")
            SaveSettings()
        End Set
    End Property


    Public Property OverwriteCheckpoint As Boolean
        Get
            Return _OverwriteCheckpoint
        End Get
        Set(value As Boolean)
            _OverwriteCheckpoint = value
            OnPropertyChanged("OverwriteCheckpoint")
            SaveSettings()
        End Set
    End Property

    Public Property MenuItems As List(Of String)
        Get
            Return _MenuItems
        End Get
        Set(value As List(Of String))
            _MenuItems = value
            OnPropertyChanged("MenuItems")
        End Set
    End Property

    Public Property SelectedMenuItem As String
        Get
            Return _SelectedMenuItem
        End Get
        Set(value As String)
            _SelectedMenuItem = value
            OnPropertyChanged("SelectedMenuItem")
            ' Every selection builds a fresh panel through SetViewPanel, so a panel keeps no state
            ' between visits.
            SetViewPanel()
        End Set
    End Property

    Public Property SelectedPanel As mBase
        Get
            Return _SelectedPanel
        End Get
        Set(value As mBase)
            _SelectedPanel = value
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    Public Property ContestantLoadStrict As Boolean
        Get
            Return _ContestantLoadStrict
        End Get
        Set(value As Boolean)
            _ContestantLoadStrict = value
            OnPropertyChanged("ContestantLoadStrict")
            SaveSettings()

        End Set
    End Property


    Public Property Logo As String
        Get
            ' While no logo is set, the getter returns a placeholder image path, so bindings
            ' always get an image source.
            If _Logo Is Nothing Then
                Return "/obroLor;component/Images/EmptyProviderLogo.png"
            Else
                Return _Logo
            End If
        End Get
        Set(value As String)
            _Logo = value
            OnPropertyChanged("Logo")
            OnPropertyChanged("ShowLogo")

            SaveSettings()
        End Set
    End Property

    Public ReadOnly Property ShowLogo As Boolean
        Get
            ' Reads the field, not the getter, so it is False while the getter is returning the
            ' placeholder.
            If _Logo Is Nothing Then
                Return False
            Else
                Return True
            End If

        End Get
    End Property


    Public Property LiveViewFilter As String
        Get
            Return _LiveViewFilter
        End Get
        Set(value As String)
            ' The filter is trimmed, and the on-flag follows whether anything is left. "  12 " is
            ' stored as "12" with the filter on, and "   " becomes "" with the filter off.
            _LiveViewFilter = Trim(value)
            If _LiveViewFilter = "" Then
                _LiveViewFilterOn = False
            Else
                _LiveViewFilterOn = True
            End If
            OnPropertyChanged("LiveViewFilter")
            OnPropertyChanged("LiveViewFilterIcon")
            OnPropertyChanged("LiveViewFilterOn")

            OnPropertyChanged("LiveviewFilterTT")
            SaveLocalSettings()
        End Set
    End Property

    Public ReadOnly Property LiveViewFilterIcon As String
        Get
            If Trim(LiveViewFilter) = "" Then
                Return "/obroLor;component/Images/iconFilterOff.png"
            Else
                Return "/obroLor;component/Images/iconFilterOn.png"
            End If
        End Get
    End Property


    Public ReadOnly Property LiveViewFilterOn As Boolean
        Get
            ' Read-only. It is kept in step by the LiveViewFilter setter and by LoadLocalSettings.
            Return _LiveViewFilterOn

        End Get
    End Property

    Public ReadOnly Property LiveviewFilterTT As String
        Get
            ' Tooltip text, re-notified by the LiveViewFilter setter under this exact property
            ' name.
            If LiveViewFilterOn = True Then
                Return "Show the Livewview filter panel." & vbNewLine & "Filter is set to [" & LiveViewFilter & "]."
            Else
                Return "Show the Livewview filter panel." & vbNewLine & "Filter is currently [OFF]"
            End If


        End Get
    End Property

    Public Property UseJSONServer As Boolean
        Get
            Return _UseJSONServer
        End Get
        Set(value As Boolean)
            _UseJSONServer = value
            OnPropertyChanged("UseJSONServer")
            SaveSettings()
        End Set
    End Property


#End Region ' Properties

#Region "Commands"

    Public Property DoUploadLogo As DoUploadLogoCommand
    Public Property DoSelectBaseFolder As DoSelectBaseFolderCommand
    Public Property DoValidate As DoValidateCommand
    Public Property DoNewWebEvent As DoNewWebEventCommand
    Public Property DoInsertMacro As DoInsertMacroCommand
    Public Property DoSaveMessage As DoSaveMessageCommand
    Public Property DoSendTestSMS As DoSendTestSMSCommand


    Public Property DoXMLLoadEvent As DoXMLLoadEventCommand
    Public Property DoXMLClearEvent As DoXMLClearEventCommand
    Public Property DoXMLSaveEvent As DoXMLSaveEventCommand
    Public Property DoXMLAddNewEvent As DoXMLAddNewEventCommand
    Public Property DoXMLAddCheckpoint As DoXMLAddCheckpointCommand
    Public Property DoXMLCreateReader As DoXMLCreateReaderCommand
    Public Property DoOpenRemoteMan As DoOpenRemoteManCommand

    ''' <summary>
    ''' Each command receives this instance so it can call back into it. The constructor runs this
    ''' before LoadMenu, so the commands exist before the first panel is built.
    ''' </summary>
    Public Sub WireUpCommands()
        DoUploadLogo = New DoUploadLogoCommand(Me)
        DoOpenRemoteMan = New DoOpenRemoteManCommand(Me)
        DoSelectBaseFolder = New DoSelectBaseFolderCommand(Me)
        DoValidate = New DoValidateCommand(Me)
        DoNewWebEvent = New DoNewWebEventCommand(Me)
        DoInsertMacro = New DoInsertMacroCommand(Me)
        DoSaveMessage = New DoSaveMessageCommand(Me)
        DoSendTestSMS = New DoSendTestSMSCommand(Me)

        DoXMLAddNewEvent = New DoXMLAddNewEventCommand(Me)
        DoXMLAddCheckpoint = New DoXMLAddCheckpointCommand(Me)
        DoXMLCreateReader = New DoXMLCreateReaderCommand(Me)
        DoXMLLoadEvent = New DoXMLLoadEventCommand(Me)
        DoXMLClearEvent = New DoXMLClearEventCommand(Me)
        DoXMLSaveEvent = New DoXMLSaveEventCommand(Me)

    End Sub

#End Region ' Commands

#Region "Constructors"

    ''' <summary>
    ''' iBuild goes to the validator only. The patch-message key uses the main view model's own
    ''' build number.
    ''' </summary>
    Public Sub New(DF As System.Windows.Threading.Dispatcher, vmMain As vmMainWindow, iBuild As Integer)
        MyDispatcher = DF
        MyData = vmMain

        ' Needs MyData, so that assignment must come first. It must also come before LoadSettings,
        ' which matches saved lines against this key.
        ShowPatchMessageString = "ShowPatchMessageFor" & MyData.iBuildNo

        'Wire up commands.
        WireUpCommands()

        'Check common applicationdata/ipicowis folder, if not exist, create.
        Try
            ' On first run the settings folder is created and SaveSettings tries to write an
            ' initial file. Any failure in this block is ignored.
            If Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName) = False Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName)
                SaveSettings()

            End If
        Catch ex As Exception
        End Try

        'set timeformats
        AllTimeFormats.Add(TimeDisplayFormats.TwoDigitHour)
        AllTimeFormats.Add(TimeDisplayFormats.OneDigitHour)
        AllTimeFormats.Add(TimeDisplayFormats.NoHour)

        'Load settings from disk.
        LoadSettings()
        ' Must follow LoadSettings, because it selects the language whose name matches the
        ' LoadedLanguage line read there.
        LoadLanguages()
        'Load local event settings.
        LoadLocalSettings()
        ' SetMessage and SaveEditMessage compare SelectedMessage with the same GetResource keys,
        ' so these entries and those case labels must use matching keys. The list is built after
        ' LoadLanguages has merged the language dictionary.
        MessageListCombo.Add(MyData.GetResource("lblEditSMSLapMessage", ""))
        MessageListCombo.Add(MyData.GetResource("lblEditSMSMessage", ""))
        MessageListCombo.Add(MyData.GetResource("lblEditWSStartMessage", ""))
        MessageListCombo.Add(MyData.GetResource("lblEditWSLapMessage", ""))
        MessageListCombo.Add(MyData.GetResource("lblEditWSLiveView", ""))
        MessageListCombo.Add(MyData.GetResource("lblEditEmail", ""))


        'Load message texts.
        LoadSMSMessage()
        ' The message loaders write fields directly and only notify, so reading the files does not
        ' write them back.
        LoadEMailMessage()
        LoadWSMessage()

        ' LoadMenu selects the first entry, which builds the general settings panel.
        LoadMenu()

        Validator = New DalleNix.Validator.vmLicenceValidator(MyDispatcher)
        ' The handler is attached before StartValidation, so the first state change already
        ' reaches Validator_Validated.
        AddHandler Validator.StateChanged, AddressOf Validator_Validated
        Validator.ApplicationKey = "YOUR-APPLICATION-KEY"
        ' Key files are kept in the same common application data folder as Settings.txt.
        Validator.KeyFileFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName

        Validator.BuildNo = iBuild

        Validator.Licence = Licence
        ' The saved licence and the current lap counter option are handed to the validator before
        ' validation starts.
        Validator.OptionLapCounter = OptionLapCounter
        ' An empty licence is validated by CheckBaseSettings once the user has entered one.
        If Licence <> "" Then Validator.StartValidation()

    End Sub

#End Region ' Constructors

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Reads Settings.txt line by line. Lines starting with an apostrophe or a slash are skipped as
    ''' comments, and so are lines whose first character is blank. Each known key writes its backing
    ''' field directly and raises the change notice, so loading neither rewrites the file nor runs
    ''' setter side effects such as the ShowTables warning. Unknown keys are ignored, a failing line
    ''' is skipped by the inner Try, and a missing file ends in the outer Try with all defaults
    ''' kept.
    ''' </summary>
    Public Sub LoadSettings()
        Try

            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "Settings.txt"
            Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
            Dim sLine As String
            Do

                sLine = objReader.ReadLine()
                If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                    Try

                        ' The line is split at its first comma only: Splits(0) is the key and
                        ' Splits(1) the whole rest, so a value may hold commas ("SMSURL,a,b"
                        ' loads as "a,b"). The message texts are kept in their own files.
                        Dim Splits As String() = sLine.Split(New Char() {","c}, 2)
                        Select Case Splits(0)
                            Case "UseJSONServer"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _UseJSONServer = True
                                Else
                                    _UseJSONServer = False
                                End If
                                OnPropertyChanged("UseJSONServer")

                            Case "PreventDoubleItemInLiveview"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _PreventDoubleItemInLiveview = True
                                Else
                                    _PreventDoubleItemInLiveview = False
                                End If
                                OnPropertyChanged("PreventDoubleItemInLiveview")

                            Case "Logo"

                                ' LoadLogoImage is an Async Sub, so LoadSettings does not wait for
                                ' it. The logo field is set and notified later, after the download
                                ' finishes or fails.
                                LoadLogoImage(Trim(Splits(1)))

                            Case "ContestantLoadStrict"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ContestantLoadStrict = True
                                Else
                                    _ContestantLoadStrict = False
                                End If
                                OnPropertyChanged("ContestantLoadStrict")

                            Case "OverWriteTagCooldown"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _OverWriteTagCooldown = True
                                Else
                                    _OverWriteTagCooldown = False
                                End If
                                OnPropertyChanged("OverWriteTagCooldown")

                            Case "UpdateRaceProgression"
                                ' Settings that default to on test for FALSE, so any other text
                                ' keeps them on. Settings that default to off test for TRUE, so
                                ' any other text turns them off. For example,
                                ' "UpdateRaceProgression,yes" keeps the feature on, while
                                ' "ShowDebug,yes" turns debug off.
                                If Splits(1).ToUpper = "FALSE" Then
                                    _UpdateRaceProgression = False
                                Else
                                    _UpdateRaceProgression = True
                                End If

                                OnPropertyChanged("UpdateRaceProgression")

                            Case "StartTimerSeconds"
                                ' A non-numeric value resets the start timer seconds to 0;
                                ' StartTimerMinutes below follows the same rule.
                                If IsNumeric(Splits(1)) = True Then
                                    _StartTimerSeconds = CInt(Splits(1))
                                Else
                                    _StartTimerSeconds = 0
                                End If

                                OnPropertyChanged("StartTimerSeconds")

                            Case "StartTimerMinutes"
                                If IsNumeric(Splits(1)) = True Then
                                    _StartTimerMinutes = CInt(Splits(1))
                                Else
                                    _StartTimerMinutes = 0
                                End If

                                OnPropertyChanged("StartTimerMinutes")

                            Case "DisplayUNLButton"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _DisplayUNLButton = True
                                Else
                                    _DisplayUNLButton = False
                                End If

                                OnPropertyChanged("DisplayUNLButton")

                            Case "OverwriteCheckpoint"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _OverwriteCheckpoint = True
                                Else
                                    _OverwriteCheckpoint = False
                                End If

                                OnPropertyChanged("OverwriteCheckpoint")

                            Case "AutoSaveCont"
                                If Splits(1).ToUpper = "FALSE" Then
                                    _AutoSaveCont = False
                                Else
                                    _AutoSaveCont = True
                                End If

                                OnPropertyChanged("AutoSaveCont")

                            Case "XMLMaxMessages"
                                If IsNumeric(Splits(1)) = True Then
                                    _XMLMaxMessages = CInt(Splits(1))
                                Else
                                    ' A non-numeric value falls back to 10, the same as the
                                    ' field's default.
                                    _XMLMaxMessages = 10
                                End If

                                OnPropertyChanged("XMLMaxMessages")

                            Case "WebServiceFilterList"
                                ' Same normalisation as the WebServiceFilterList setter.
                                ' SetWCFFilter is then called so the bib dictionary exists right
                                ' after loading.
                                _WebServiceFilterList = Replace(Replace(Trim(Splits(1)), ",", ";", 1, -1, CompareMethod.Text), Chr(34), "", 1, -1, CompareMethod.Text)
                                OnPropertyChanged("WebServiceFilterList")
                                SetWCFFilter()

                            Case "ShowOverallDataInPlot"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ShowOverallDataInPlot = True
                                Else
                                    _ShowOverallDataInPlot = False
                                End If

                                OnPropertyChanged("ShowOverallDataInPlot")

                            Case "SMSTestNumber"
                                _SMSTestNumber = Trim(Splits(1))

                                OnPropertyChanged("SMSTestNumber")

                            Case "useSplitTimeSMS"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _useSplitTimeSMS = True
                                Else
                                    _useSplitTimeSMS = False
                                End If

                                OnPropertyChanged("useSplitTimeSMS")

                            Case "WSUseLiveStream"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _WSUseLiveStream = True
                                Else
                                    _WSUseLiveStream = False
                                End If

                                OnPropertyChanged("WSUseLiveStream")

                            Case "WSEnable"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _WSEnable = True
                                Else
                                    _WSEnable = False
                                End If

                                OnPropertyChanged("WSEnable")

                            Case "WSSendLaps"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _WSSendLaps = True
                                Else
                                    _WSSendLaps = False
                                End If

                                OnPropertyChanged("WSSendLaps")

                            Case "EmailSendOnFinish"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _EmailSendOnFinish = True
                                Else
                                    _EmailSendOnFinish = False
                                End If

                                OnPropertyChanged("EmailSendOnFinish")

                            Case "EmailUseSSL"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _EmailUseSSL = True
                                Else
                                    _EmailUseSSL = False
                                End If

                                OnPropertyChanged("EmailUseSSL")

                            Case "EmailLoginRequired"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _EmailLoginRequired = True
                                Else
                                    _EmailLoginRequired = False
                                End If

                                OnPropertyChanged("EmailLoginRequired")

                            Case "EmailUserName"
                                _EmailUserName = Trim(Splits(1))
                                OnPropertyChanged("EmailUserName")

                            Case "EmailPassword"
                                _EmailPassword = Trim(Splits(1))
                                OnPropertyChanged("EmailPassword")

                            Case "EmailTimeout"
                                ' A non-numeric timeout keeps the previous value. EMailPort and
                                ' RemoteiPicoUpdateInterval below behave the same way.
                                If IsNumeric(Splits(1)) = True Then _EmailTimeout = CInt(Splits(1))
                                OnPropertyChanged("EmailTimeout")


                            Case "EMailHost"
                                _EMailHost = Trim(Splits(1))
                                OnPropertyChanged("EMailHost")


                            Case "EMailPort"
                                If IsNumeric(Splits(1)) = True Then _EMailPort = CInt(Splits(1))
                                OnPropertyChanged("EMailPort")

                            Case "EmailEnable"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _EmailEnable = True
                                Else
                                    _EmailEnable = False
                                End If

                                OnPropertyChanged("EmailEnable")

                            Case "XMLEnable"
                                'Change XMLEnable requires activation/deactivation of listening classes in MyData.
                                If Splits(1).ToUpper = "TRUE" Then
                                    ' Only the field is set here, so no reader is inserted during
                                    ' loading. Validator_Validated adds the remote cloud reader
                                    ' when the validator reports a state change while XMLEnable is
                                    ' on.
                                    _XMLEnable = True
                                Else
                                    _XMLEnable = False
                                End If
                                OnPropertyChanged("XMLEnable")

                            Case "RemoteiPicoUpdateInterval"
                                If IsNumeric(Splits(1)) = True Then _RemoteiPicoUpdateInterval = CInt(Splits(1))
                                OnPropertyChanged("RemoteiPicoUpdateInterval")

                            Case "SMSEnable"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _SMSEnable = True
                                Else
                                    _SMSEnable = False
                                End If

                                OnPropertyChanged("SMSEnable")

                            Case "SMSSendLaps"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _SMSSendLaps = True
                                Else
                                    _SMSSendLaps = False
                                End If

                                OnPropertyChanged("SMSSendLaps")

                            Case "SMSURL"
                                _SMSURL = Trim(Splits(1))

                                OnPropertyChanged("SMSURL")

                            Case "SMSMessage"
                                _SMSMessage = Trim(Splits(1))

                                OnPropertyChanged("SMSMessage")

                            Case "DDEnable"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _DDEnable = True
                                Else
                                    _DDEnable = False
                                End If

                                OnPropertyChanged("DDEnable")

                            Case "DDSendLaps"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _DDSendLaps = True
                                Else
                                    _DDSendLaps = False
                                End If

                                OnPropertyChanged("DDSendLaps")

                            ' The case label is the build-specific key, so a line saved under an
                            ' older build's key matches nothing and is ignored.
                            Case ShowPatchMessageString
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ShowPatchMessage = True
                                Else
                                    _ShowPatchMessage = False
                                End If

                                OnPropertyChanged("ShowPatchMessage")

                            Case "NoThreads"
                                If IsNumeric(Splits(1)) = True Then
                                    ' The value is trimmed before conversion and then held to the
                                    ' 2 to 8 range used by the NoThreads setter.
                                    _NoThreads = CInt(Trim(Splits(1)))
                                    If _NoThreads < 2 Then _NoThreads = 2
                                    If _NoThreads > 8 Then _NoThreads = 8
                                Else
                                    _NoThreads = 3
                                End If
                                OnPropertyChanged("NoThreads")

                            Case "WebServiceIP"
                                _WebServiceIP = Trim(Splits(1))
                                OnPropertyChanged("WebServiceIP")

                            Case "ExpandedQuickExport"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ExpandedQuickExport = True
                                Else
                                    _ExpandedQuickExport = False
                                End If
                                OnPropertyChanged("ExpandedQuickExport")

                            Case "ShowDebug"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ShowDebug = True
                                Else
                                    _ShowDebug = False
                                End If
                                OnPropertyChanged("ShowDebug")

                            Case "DisplayAuxClockButton"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _DisplayAuxClockButton = True
                                Else
                                    _DisplayAuxClockButton = False
                                End If
                                OnPropertyChanged("DisplayAuxClockButton")

                            Case "ShowTables"
                                If Splits(1).ToUpper = "TRUE" Then
                                    _ShowTables = True
                                    _ShowTableButtonsVisibility = Visibility.Visible
                                Else
                                    _ShowTables = False
                                    _ShowTableButtonsVisibility = Visibility.Collapsed
                                End If
                                OnPropertyChanged("ShowTables")
                                OnPropertyChanged("ShowTableButtonsVisibility")

                            Case "LoadedLanguage"
                                Try
                                    ' The value has three semicolon-separated parts, as written by
                                    ' ToSaveString. Fewer parts throw on the index, and the
                                    ' default language object is kept. The local variable shadows
                                    ' the field, so Me is needed to assign the field.
                                    Dim delims As String() = Splits(1).Split(";")
                                    Dim LoadedLanguage As New mLanguageObject(delims(0), delims(1), delims(2))
                                    Me.LoadedLanguage = LoadedLanguage
                                Catch ex As Exception

                                End Try

                            Case "ShowLivePane"
                                If Splits(1).ToUpper = "FALSE" Then
                                    _ShowLivePane = False
                                Else
                                    _ShowLivePane = True
                                End If
                                OnPropertyChanged("ShowLivePane")

                            Case "ForceScrollBars"
                                If Splits(1).ToUpper = "FALSE" Then
                                    _ForceScrollBars = False
                                Else
                                    _ForceScrollBars = True
                                End If
                                OnPropertyChanged("ForceScrollBars")
                                OnPropertyChanged("ForceScrollBarsBinder")

                            Case "NoLiveViewItems"
                                If IsNumeric(Splits(1)) = True Then
                                    _NoLiveViewItems = CInt(Splits(1))
                                Else
                                    NoLiveViewItems = 150
                                End If
                                OnPropertyChanged("NoLiveViewItems")

                            ' These older keys can only switch the auxiliary clock button on.
                            ' SaveSettings writes only DisplayAuxClockButton, so these lines
                            ' disappear after the next save.
                            Case "DisplayBTBButton"
                                If Trim(Splits(1)).ToUpper = "TRUE" Then
                                    _DisplayAuxClockButton = True
                                End If

                                OnPropertyChanged("DisplayAuxClockButton")

                            Case "DisplayPPLButton"
                                If Trim(Splits(1)).ToUpper = "TRUE" Then
                                    _DisplayPPLButton = True
                                Else
                                    _DisplayPPLButton = False
                                End If
                                OnPropertyChanged("DisplayPPLButton")

                            Case "DisplayMicroTabButton"
                                If Trim(Splits(1)).ToUpper = "TRUE" Then
                                    _DisplayAuxClockButton = True
                                End If

                                OnPropertyChanged("DisplayAuxClockButton")

                            Case "ExternalClocks"
                                _ExternalClocks = Trim(Splits(1)) 'Settings pelviRia configuration string

                                OnPropertyChanged("ExternalClocks")

                            Case "BaseFolder"
                                _BaseFolder = Trim(Splits(1)) 'Settings base folder

                                OnPropertyChanged("BaseFolder")

                            Case "EventFolder"
                                _EventFolder = Trim(Splits(1)) 'Settings event folder

                                OnPropertyChanged("EventFolder")


                            Case "TagCooldown"
                                _TagCooldown = Splits(1)

                                OnPropertyChanged("TagCooldown")

                            Case "DefaultLapTimeType"
                                ' Accepts a number or an enum name. "0" gives Laptimes and any
                                ' other number gives Cumulative. SaveSettings writes the enum name
                                ' ("Laptimes" or "Cumulative"), and any text other than the names
                                ' listed loads as Cumulative.
                                If IsNumeric(Splits(1)) = True Then
                                    If Splits(1) = "0" Then
                                        _DefaultLapTimeType = LapTypes.Laptimes
                                    Else
                                        _DefaultLapTimeType = LapTypes.Cumulative
                                    End If
                                Else
                                    Select Case Splits(1)
                                        Case "Laptimes"
                                            _DefaultLapTimeType = LapTypes.Laptimes
                                        Case "LapTypes.Laptimes"
                                            DefaultLapTimeType = LapTypes.Laptimes
                                        Case Else
                                            _DefaultLapTimeType = LapTypes.Cumulative
                                    End Select
                                End If
                                OnPropertyChanged("DefaultLapTimeType")


                            Case "CalcCheckpointsFromGunTime"
                                ' "FALSE" in any case, or "0", switches gun-time checkpoint
                                ' calculation off; anything else leaves it on.
                                If Splits(1).ToUpper = "FALSE" Or Splits(1) = "0" Then
                                    _CalcCheckpointsFromGunTime = False
                                Else
                                    _CalcCheckpointsFromGunTime = True
                                End If
                                OnPropertyChanged("CalcCheckpointsFromGunTime")

                            Case "NoDigits"
                                If IsNumeric(Splits(1)) = True Then
                                    ' Only 0, 1 or 2 digits are accepted. "1" loads as 1, while
                                    ' "3", "-1" or "abc" all load as 0.
                                    If CDbl(Splits(1)) < 0 Or CDbl(Splits(1)) > 2 Then
                                        _NoDigits = 0
                                    Else
                                        _NoDigits = CInt(Splits(1))
                                    End If
                                Else
                                    _NoDigits = 0
                                End If
                                OnPropertyChanged("NoDigits")

                            Case "TimeFormat"
                                ' Accepts the enum name in any case or the index 0, 1 or 2.
                                ' SaveSettings writes the name, and anything unknown becomes
                                ' OneDigitHour.
                                Select Case Splits(1).ToLower
                                    Case "twodigithour"
                                        _TimeFormat = TimeDisplayFormats.TwoDigitHour
                                    Case "onedigithour"
                                        _TimeFormat = TimeDisplayFormats.OneDigitHour
                                    Case "nohour"
                                        _TimeFormat = TimeDisplayFormats.NoHour
                                    Case "0"
                                        _TimeFormat = TimeDisplayFormats.TwoDigitHour
                                    Case "1"
                                        _TimeFormat = TimeDisplayFormats.OneDigitHour
                                    Case "2"
                                        _TimeFormat = TimeDisplayFormats.NoHour

                                    Case Else
                                        _TimeFormat = TimeDisplayFormats.OneDigitHour

                                End Select

                                OnPropertyChanged("TimeFormat")

                            Case "Licence"
                                ' The licence is stored exactly as read, without trimming, and
                                ' handed to the validator by the constructor.
                                _Licence = Splits(1)
                                OnPropertyChanged("Licence")

                            Case "RegisterURL"
                                If Trim(Splits(1)).ToLower = "true" Then
                                    _RegisterURL = True
                                Else
                                    _RegisterURL = False
                                End If
                                OnPropertyChanged("RegisterURL")

                            Case "WebServicePort"
                                ' The port changes, and is notified, only when the trimmed value
                                ' is numeric.
                                If IsNumeric(Trim(Splits(1))) = True Then
                                    _WebServicePort = CInt(Trim(Splits(1)))
                                    OnPropertyChanged("WebServicePort")
                                End If


                        End Select
                    Catch ex As Exception

                    End Try
                End If

            Loop Until sLine Is Nothing
            ' Reached once ReadLine has returned Nothing at the end of the file.
            objReader.Close()
        Catch Ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rewrites all of Settings.txt from the current fields on every call, and nearly every setter
    ''' calls it, so a change reaches disk at once. Values are written as "Key,Value" lines;
    ''' LoadSettings splits at the first comma only, so a value may contain commas.
    ''' </summary>
    Public Sub SaveSettings()
        ' The apostrophe header line is treated as a comment by LoadSettings and skipped.
        Dim Reader As String = "'Settings files, make sure you know what you are doing!" & vbNewLine

        Reader &= "BaseFolder," & _BaseFolder & vbNewLine
        Reader &= "EventFolder," & _EventFolder & vbNewLine
        ' ShowDebug is written only when on. A missing line loads as False, which is the field
        ' default.
        If ShowDebug = True Then Reader &= "ShowDebug,TRUE" & vbNewLine
        If OverWriteTagCooldown = True Then
            Reader &= "OverWriteTagCooldown,True" & vbNewLine
        Else
            Reader &= "OverWriteTagCooldown,False" & vbNewLine
        End If
        Reader &= "UseJSONServer," & _UseJSONServer.ToString & vbNewLine
        Reader &= "Licence," & _Licence & vbNewLine
        Reader &= "PreventDoubleItemInLiveview," & _PreventDoubleItemInLiveview.ToString & vbNewLine
        Reader &= "ContestantLoadStrict," & _ContestantLoadStrict.ToString & vbNewLine
        Reader &= "StartTimerSeconds," & _StartTimerSeconds & vbNewLine
        Reader &= "StartTimerMinutes," & _StartTimerMinutes & vbNewLine
        Reader &= "DisplayUNLButton," & _DisplayUNLButton.ToString & vbNewLine
        Reader &= "DisplayUNLButton," & _DisplayUNLButton.ToString & vbNewLine
        Reader &= "OverwriteCheckpoint," & _OverwriteCheckpoint.ToString & vbNewLine
        Reader &= "AutoSaveCont," & _AutoSaveCont.ToString & vbNewLine
        Reader &= "UpdateRaceProgression," & _UpdateRaceProgression.ToString & vbNewLine
        Reader &= "DefaultLapTimeType," & _DefaultLapTimeType.ToString & vbNewLine
        Reader &= "CalcCheckpointsFromGunTime," & _CalcCheckpointsFromGunTime.ToString & vbNewLine
        Reader &= "NoDigits," & _NoDigits & vbNewLine
        Reader &= "TimeFormat," & _TimeFormat.ToString & vbNewLine
        Reader &= "ExternalClocks," & _ExternalClocks & vbNewLine
        Reader &= "DisplayPPLButton," & _DisplayPPLButton.ToString & vbNewLine
        Reader &= "DisplayAuxClockButton," & _DisplayAuxClockButton.ToString & vbNewLine
        Reader &= "ShowOverallDataInPlot," & _ShowOverallDataInPlot.ToString & vbNewLine
        Reader &= "NoLiveViewItems," & _NoLiveViewItems & vbNewLine
        ' Written as the language's save string. LoadSettings reads it back by splitting on
        ' semicolons into three parts.
        Reader &= "LoadedLanguage," & SelectedLanguage.ToSaveString & vbNewLine
        Reader &= "ShowLivePane," & ShowLivePane.ToString & vbNewLine
        Reader &= "ForceScrollBars," & ForceScrollBars.ToString & vbNewLine
        Reader &= "ExpandedQuickExport," & ExpandedQuickExport.ToString & vbNewLine
        Reader &= "RegisterURL," & _RegisterURL.ToString & vbNewLine
        Reader &= "WebServicePort," & _WebServicePort & vbNewLine
        Reader &= "WebServiceIP," & _WebServiceIP & vbNewLine
        Reader &= "SMSEnable," & _SMSEnable.ToString & vbNewLine
        Reader &= "SMSSendLaps," & _SMSSendLaps.ToString & vbNewLine
        Reader &= "SMSURL," & _SMSURL & vbNewLine
        Reader &= "SMSTestNumber," & _SMSTestNumber & vbNewLine
        Reader &= "useSplitTimeSMS," & _useSplitTimeSMS & vbNewLine
        Reader &= "DDEnable," & _DDEnable.ToString & vbNewLine
        Reader &= "DDSendLaps," & _DDSendLaps.ToString & vbNewLine
        Reader &= "EmailEnable," & _EmailEnable.ToString & vbNewLine
        Reader &= "EMailHost," & _EMailHost & vbNewLine
        Reader &= "EMailPort," & _EMailPort & vbNewLine
        Reader &= "EmailPassword," & _EmailPassword & vbNewLine
        Reader &= "EmailUserName," & _EmailUserName & vbNewLine
        Reader &= "EmailTimeout," & _EmailTimeout & vbNewLine
        Reader &= "EmailUseSSL," & _EmailUseSSL.ToString & vbNewLine
        Reader &= "EmailSendOnFinish," & _EmailSendOnFinish.ToString & vbNewLine
        Reader &= "WSUseLiveStream," & _WSUseLiveStream.ToString & vbNewLine
        Reader &= "WSEnable," & _WSEnable.ToString & vbNewLine
        Reader &= "WSSendLaps," & _WSSendLaps.ToString & vbNewLine
        Reader &= "WebServiceFilterList," & _WebServiceFilterList & vbNewLine
        Reader &= "XMLEnable," & _XMLEnable.ToString & vbNewLine
        Reader &= "XMLMaxMessages," & _XMLMaxMessages & vbNewLine
        Reader &= "EmailLoginRequired," & _EmailLoginRequired.ToString & vbNewLine
        Reader &= "RemoteiPicoUpdateInterval," & _RemoteiPicoUpdateInterval & vbNewLine
        ' Stored under the build-specific key, so the choice applies only to the current build.
        Reader &= ShowPatchMessageString & "," & _ShowPatchMessage.ToString & vbNewLine
        Reader &= "NoThreads," & _NoThreads & vbNewLine
        Reader &= "ShowTables," & _ShowTables.ToString & vbNewLine
        If Logo IsNot Nothing Then
            Reader &= "Logo," & _Logo & vbNewLine
        End If
        ' The last line has no trailing newline; ReadLine still returns it in LoadSettings.
        Reader &= "TagCooldown," & _TagCooldown

        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "Settings.txt"

        Try
            If File.Exists(sFile) = True Then
                ' A failed delete is ignored. StreamWriter opened on a path overwrites any
                ' existing file, so the write still replaces the old content.
                Kill(sFile)
            End If
        Catch ex As Exception

        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(Reader)
            writetext.Flush()
            writetext.Close()
        End Using

        ' Runs after every save so the rights on the new file are set again.
        GrantAccess()
    End Sub

    Public Sub RunXMLQuery()
        ' LINQ queries run lazily, so XMLQueryStationList is evaluated again on each enumeration
        ' and reflects later visibility changes in XMLStations. It lists the stations that are not
        ' part of the selected event.
        XMLQueryStationList = From st In XMLStations Where st.StationVisibility = Visibility.Visible Select st
    End Sub

    ''' <summary>
    ''' Rebuilds XMLReaders, XMLStations and XMLConfig from the web service for the selected event,
    ''' then refreshes the query over free stations. If no event is selected, it first looks one up
    ''' by XMLSelectedEventID in XMLAllEvents. Service errors are reported in a message box, and
    ''' whatever loaded before the error is kept.
    ''' </summary>
    Public Sub LoadXMLConfig()
        If bXMLisLoading = False Then
            bXMLisLoading = True

            ' A new service client is made on every call and closed or aborted before the method
            ' returns from the station step.
            Dim Dps As New wsDPS.MyDPSWebserviceClient

            Dim LoadUTC As Date = Now

            XMLReaders.Clear()
            XMLStations.Clear()
            XMLConfig.Clear()

            ' With no event object (for example after LoadLocalSettings found no match), the saved
            ' ID is used to find one in the event list.
            If XMLSelectedEvent Is Nothing Then
                For Each ev In XMLAllEvents
                    If ev.EventID = XMLSelectedEventID Then
                        ' This assignment runs the XMLSelectedEvent setter. Its nested
                        ' LoadXMLConfig call returns at once because bXMLisLoading is already
                        ' True.
                        XMLSelectedEvent = ev
                        Exit For


                    End If

                Next
            End If

            If XMLSelectedEvent IsNot Nothing Then


                Dim Index As Integer
                Try
                    ' Readers are numbered 0, 1, 2… in the order the service returns them; Index
                    ' starts at the Integer default of 0.
                    For Each Rd In Dps.RemoteServices_GetReaders(XMLKeyToken)
                        Dim add As New mXMLReaderObject(Rd, Me)
                        add.Index = Index
                        XMLReaders.Add(add)
                        Index += 1
                    Next

                Catch ex As Exception
                    MsgBox("Unable to read reader data from webservice:" & vbNewLine & ex.Message)

                End Try

                Index = 0
                Try
                    For Each St In Dps.RemoteServices_GetRemoteStations(XMLKeyToken)
                        Dim add As New mXMLStationObject(St)

                        add.Index = Index
                        add.MyParent = Me
                        ' A station belonging to the selected event gets a separate copy in
                        ' XMLConfig, numbered by its position there. The list entry is hidden, so
                        ' the free-station query leaves it out.
                        If add.EventID = XMLSelectedEventID Then
                            Dim CopyAdd As New mXMLStationObject(St)
                            CopyAdd.Index = XMLConfig.Count

                            CopyAdd.MyParent = Me
                            XMLConfig.Add(CopyAdd)

                            add.StationVisibility = Visibility.Collapsed

                        Else
                            add.StationVisibility = Visibility.Visible

                        End If
                        ' Only the XMLStations entry has its checkpoints cleared. The XMLConfig
                        ' copy, made from the same service object, keeps its checkpoints.
                        add.Checkpoints.Clear()

                        XMLStations.Add(add)

                        Index += 1
                    Next

                    ' Asks the remote cloud reader to reload its configuration, but only when at
                    ' least one station came back.
                    If XMLStations.Count > 0 Then CheckXMLStations()
                    If Dps.State = ServiceModel.CommunicationState.Opened Then Dps.Close() Else Dps.Abort()
                Catch ex As Exception
                    Dps.Abort()

                    MsgBox("Unable to read station data from webservice:" & vbNewLine & ex.Message)
                End Try


            End If


            ' Runs even after a service error, so the free-station query always matches the
            ' current lists before the guard is released.
            RunXMLQuery()
            bXMLisLoading = False
        End If
    End Sub

    Private Sub CheckXMLStations()
        ' Acts only when the first reader in NewiPicos is the remote cloud reader, which is where
        ' XMLEnable and Validator_Validated put it.
        Dim nic As mNewiPicoRemoteCloud = TryCast(MyData.NewiPicos(0), mNewiPicoRemoteCloud)
        If nic IsNot Nothing Then nic.UpdateConfig()
    End Sub

    ''' <summary>
    ''' An empty filter lets every bib through; otherwise only listed bibs pass. With the list
    ''' "12;15", bib 12 returns True and bib 13 returns False.
    ''' </summary>
    Public Function isInWCFFilter(bib As Integer) As Boolean

        Dim result As Integer
        Dim r As Boolean = False

        If WebServiceFilter.Count = 0 Then
            r = True
        Else
            r = WebServiceFilter.TryGetValue(bib, result)
        End If
        Return r

    End Function

    ''' <summary>
    ''' Splits the normalised list on semicolons and keeps numeric entries. Empty parts and text are
    ''' skipped, and a repeated bib makes Add throw, which is ignored, so only one entry is kept.
    ''' Example: "12;15;abc;12;" gives the keys 12 and 15.
    ''' </summary>
    Private Sub SetWCFFilter()
        Dim bibs As String() = WebServiceFilterList.Split(";")
        ' The dictionary is locked while it is cleared and refilled, so other code locking the
        ' same object never sees it half built.
        SyncLock WebServiceFilter
            WebServiceFilter.Clear()
            For Each cb As String In bibs
                If cb IsNot Nothing Then
                    If cb <> "" Then
                        If IsNumeric(cb) = True Then
                            Try
                                WebServiceFilter.Add(CInt(cb), CInt(cb))
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub


    Private Sub CheckWebLicences()

        If WSEnable = True And EventWebID = "" Then
        End If

    End Sub

    ''' <summary>
    ''' Reads Lang.txt from the Languages folder next to the running assembly. Each usable line has
    ''' three semicolon-separated parts for one mLanguageObject, and lines with fewer parts are
    ''' skipped. The list is cleared only when the file exists.
    ''' </summary>
    Private Sub LoadLanguages()

        Dim MyFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\Languages"

        Dim sFile As String = MyFolder & "\" & "Lang.txt"

        If File.Exists(sFile) = True Then
            Languages.Clear()
            Try


                Dim objReader As New System.IO.StreamReader(sFile)
                Dim sLine As String
                Do

                    sLine = objReader.ReadLine()
                    If Trim(sLine) <> "" Then
                        ' Comment lines starting with an apostrophe or slash are skipped, as in
                        ' Settings.txt.
                        If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                            Try

                                Dim Splits As String() = sLine.Split(";")

                                Try
                                    Languages.Add(New mLanguageObject(Splits(0), Splits(1), Splits(2)))
                                Catch ex As Exception
                                End Try

                            Catch ex As Exception

                            End Try
                        End If

                    End If

                Loop Until sLine Is Nothing
                objReader.Close()
            Catch ex As Exception

            End Try
        End If

        ' The match is by name against the language read from Settings.txt. The field is set
        ' directly, so this selection does not trigger a save.
        For Each lang In Languages
            If lang.Name = LoadedLanguage.Name Then
                _SelectedLanguage = lang
                OnPropertyChanged("SelectedLanguage")
            End If
        Next

        ' With no readable language file, an English entry is added so there is always something
        ' to select.
        If Languages.Count = 0 Then Languages.Add(New mLanguageObject("English", "EN", "en"))
        ' With no name match, the first language is chosen through the setter, which saves
        ' Settings.txt and merges its dictionary.
        If SelectedLanguage Is Nothing Then SelectedLanguage = Languages(0)
        LoadLanguageXMLFormDisk()

    End Sub


    ''' <summary>
    ''' After the user confirms, asks the web service to add checkpoints to the selected event. Only
    ''' a result of -1 is treated as success, and then the local event's MaxCheckpoints goes up by 2
    ''' so the limit matches the server without a reload. Any other result or an exception shows the
    ''' same error message.
    ''' </summary>
    Public Sub DoAddStationToEvent()
        Dim Answer = MsgBox("This will consume a weblicence and add 2 additional checkpoints." & vbNewLine & "Do you wish to continue?", MsgBoxStyle.YesNo, "Add checkpoints?")
        If Answer = MsgBoxResult.Yes Then
            Dim Dps As wsDPS.MyDPSWebserviceClient = Nothing
            Try
                Dps = New wsDPS.MyDPSWebserviceClient
                Dim Result As Integer = Dps.RemoteServices_AddCheckpointsFromLicnce(XMLKeyToken, XMLSelectedEvent.EventGUID)
                If Result = -1 Then
                    XMLSelectedEvent.MaxCheckpoints += 2
                Else
                    MsgBox("Unable to add additional licences, general server error.")
                End If

                Try
                    ' A failure while closing the client is ignored, because the checkpoints have
                    ' already been added or reported by then.
                    If Dps.State = ServiceModel.CommunicationState.Opened Then Dps.Close() Else Dps.Abort()
                Catch ex As Exception

                End Try

            Catch ex As Exception
                If Dps IsNot Nothing Then Dps.Abort()
                MsgBox("Unable to add additional licences, general server error.")

            End Try

        End If
    End Sub

#End Region ' Public

#Region "Private"

    ''' <summary>
    ''' Appends through the EditMessageCurrent setter, so the SMS character stripping also applies
    ''' to inserted macros.
    ''' </summary>
    Private Sub InsertMacro(TheMacro As String)
        EditMessageCurrent &= TheMacro

    End Sub

    ''' <summary>
    ''' Copies the template named by SelectedMessage into the editor. The labels are the same
    ''' GetResource values placed in MessageListCombo by the constructor, so an unmatched or empty
    ''' selection leaves the editor as it is.
    ''' </summary>
    Private Sub SetMessage()
        If SelectedMessage IsNot Nothing Then
            Select Case SelectedMessage
                Case MyData.GetResource("lblEditSMSMessage", "")
                    EditMessageCurrent = SMSMessage

                Case MyData.GetResource("lblEditWSLiveView", "")
                    EditMessageCurrent = WSMessage

                Case MyData.GetResource("lblEditEmail", "")
                    EditMessageCurrent = EMailMessage

                Case MyData.GetResource("lblEditSMSLapMessage", "")
                    EditMessageCurrent = SMSLapMessage

                Case MyData.GetResource("lblEditWSLapMessage", "")
                    EditMessageCurrent = WSLapMessage

                Case MyData.GetResource("lblEditWSStartMessage", "")
                    EditMessageCurrent = WSStartMessage
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Writes the editor text back through the template's property setter, which also saves that
    ''' template's file. A selection matching no label saves nothing.
    ''' </summary>
    Private Sub SaveEditMessage()
        Select Case SelectedMessage
            Case MyData.GetResource("lblEditSMSMessage", "")
                SMSMessage = EditMessageCurrent

            Case MyData.GetResource("lblEditWSLiveView", "")
                WSMessage = EditMessageCurrent

            Case MyData.GetResource("lblEditEmail", "")
                EMailMessage = EditMessageCurrent

            Case MyData.GetResource("lblEditSMSLapMessage", "")
                SMSLapMessage = EditMessageCurrent

            Case MyData.GetResource("lblEditWSLapMessage", "")
                WSLapMessage = EditMessageCurrent

            Case MyData.GetResource("lblEditWSStartMessage", "")
                WSStartMessage = EditMessageCurrent

        End Select
    End Sub

    ''' <summary>
    ''' Opens a folder browser at the current base folder, or at the C drive root when that folder
    ''' no longer exists. The choice is applied through the BaseFolder setter, which saves it and
    ''' raises evtUpdateRoot, and only when the picked folder exists.
    ''' </summary>
    Public Sub SelectBaseFolderExecute()
        Dim browser1 As New System.Windows.Forms.FolderBrowserDialog

        browser1.RootFolder = Environment.SpecialFolder.MyComputer
        browser1.Description = "Select the base folder."
        If System.IO.Directory.Exists(BaseFolder) = True Then
            browser1.SelectedPath = BaseFolder
        Else
            browser1.SelectedPath = "C:\"
        End If

        If browser1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            If System.IO.Directory.Exists(browser1.SelectedPath) = True Then
                BaseFolder = browser1.SelectedPath
            End If
        End If

    End Sub

    Public Sub CreateNewWebEvent()

        ' The date prompt defaults to today as DD/MM/YYYY. Dashes and dots in the answer become
        ' slashes, so "5-3-Y" and "5.3.Y" both read as "5/3/Y". An empty answer, which includes a
        ' cancelled dialog, ends the method.
        Dim NewEventDateString As String = Trim(Replace(Replace(InputBox(MyData.GetResource("lblNewEventDateDialog", "") & vbNewLine & "DD/MM/YYYY", , Make2(Now.Day) & "/" & Make2(Now.Month) & "/" & Now.Year), "-", "/", 1, -1, CompareMethod.Text), ".", "/", 1, -1, CompareMethod.Text))

        Dim NewEventDate As Date
        Dim CancelEvent As Boolean = False
        If NewEventDateString <> "" Then
            Try
                'Find the event date in strings.
                Dim s As String() = NewEventDateString.Split("/")
                ' The date is built from the default Date in the first year by adding years-1,
                ' months-1 and days-1. An out-of-range day rolls over instead of failing: "31/2"
                ' gives 1 February plus 30 days, which is 3 March in a non-leap year. A missing
                ' part or non-numeric text is caught and shown as an error.
                NewEventDate = NewEventDate.AddYears(CDbl(s(2)) - 1)
                NewEventDate = NewEventDate.AddMonths(CDbl(s(1)) - 1)
                NewEventDate = NewEventDate.AddDays(CDbl(s(0)) - 1)

            Catch ex As Exception
                CancelEvent = True
                MsgBox("Error entering a date:" & vbNewLine & ex.Message)

            End Try

            If Not CancelEvent Then
                Dim NewEventName As String = "New Race"
                Dim di As New DirectoryInfo(EventFolder)
                ' The web event is named after the last folder of EventFolder, so
                ' "...\Races\CityRun" gives "CityRun".
                NewEventName = di.Name

                Dim Answer = MsgBox(MyData.GetResource("prmptCreateWebEvent1", "") & " " & NewEventDate.ToShortDateString & " " & MyData.GetResource("prmptCreateWebEvent2", "") & " [" & NewEventName & "]?" & vbNewLine & MyData.GetResource("prmptCreateWebEvent3", ""), MsgBoxStyle.YesNo, MyData.GetResource("lblCreateNewWebEvent", ""))
                If Answer = MsgBoxResult.Yes Then

                    ' AddRace stores the new event ID, and the URL setter saves the feed link to
                    ' EventSettings.txt with the race name appended.
                    AddRace(NewEventName, NewEventDate)
                    WSEventURL = "http://livefeed.example/LiveFeed/Default.aspx?RaceName=" & NewEventName

                End If
            End If

        End If


    End Sub

#End Region ' Private

#End Region ' Methods

#Region "Web Race Functions"

    ''' <summary>
    ''' Builds a new web event object and saves it through the web service with the validator's web
    ''' key. The date is sent both as a Date and as ticks, and XMLSelectedEvent reads the ticks
    ''' later. On success one web licence is counted off, EventWebID gets the new GUID (saved per
    ''' event), and RaceDBiD is looked up from it.
    ''' </summary>
    Private Sub AddRace(NewEventName As String, NewEventDate As Date, Optional NewEventInfo As String = "")

        'Create race on the website.
        Dim DPS As New wsDPS.MyDPSWebserviceClient
        Dim NewEvent As New wsDPS.EventObject

        NewEvent.EventDate = NewEventDate

        NewEvent.EventDateLong = NewEventDate.Ticks
        NewEvent.Description = NewEventInfo 'Info text of the event.
        NewEvent.ShowOnWebsite = True ' Set publish state
        NewEvent.EventGUID = Guid.NewGuid.ToString
        NewEvent.MaxCheckpoints = 2 'Set checkpoint 

        ' Split with a string argument splits on that string's first character, a carriage return,
        ' so r(0) is the licence text before the first line break; that text becomes the
        ' organiser.
        Dim r As String() = Validator.LicenceInfo.Split(vbNewLine)
        NewEvent.EventOrganiser = r(0) 'Set organiser
        NewEvent.EventName = NewEventName 'Set event name
        NewEvent.Region = "NL" 'region
        Try

            If DPS.RemoteServices_SaveEvent(Validator.Webkey, NewEvent) = True Then
                WSNoWebLics -= 1
                EventWebID = NewEvent.EventGUID
                RaceDBiD = DPS.GetEventIDFromWebKey(EventWebID)
            End If
        Catch ex As Exception
            MsgBox("AddRace:Error:" & vbNewLine & ex.Message)
        End Try

        Try
            ' The WCF client is closed only while it is Opened, because calling Close on a faulted
            ' client throws; otherwise it is aborted.
            If DPS.State = ServiceModel.CommunicationState.Opened Then DPS.Close() Else DPS.Abort()
        Catch ex As Exception

        End Try

    End Sub

#End Region ' Web Race Functions

#Region "Validator"

    ''' <summary>
    ''' Handles the validator's StateChanged event. It shows or hides the download button, rebuilds
    ''' the main header, copies the lap counter option, and makes sure the remote cloud reader is at
    ''' index 0 of NewiPicos while XMLEnable is on.
    ''' </summary>
    Private Sub Validator_Validated()

        'Show update button if available
        If Validator.DownloadURL <> "" Then
            ' The button is shown only when the validator's build number is higher than the
            ' running one, so 218 against 217 shows it and 217 against 217 hides it. With an empty
            ' DownloadURL the button is left as it is.
            If Validator.BuildNo > MyData.iBuildNo Then
                MyData.DownloadButtonVisibility = Visibility.Visible
            Else
                MyData.DownloadButtonVisibility = Visibility.Collapsed
            End If
        End If

        MyData.CreateHeader()

        OptionLapCounter = Validator.OptionLapCounter

        If _XMLEnable = True Then
            'Add the remote cloud reader in front.
            If MyData.NewiPicos.Count > 0 Then
                Try
                    ' If index 0 already holds the remote cloud reader, nothing is inserted, so
                    ' repeated validations do not stack extra readers.
                    Dim nic As mNewiPicoRemoteCloud = TryCast(MyData.NewiPicos(0), mNewiPicoRemoteCloud)
                    If nic Is Nothing Then
                        MyData.NewiPicos.Insert(0, New mNewiPicoRemoteCloud(EventFolder, MyData))
                    End If
                Catch ex As Exception

                End Try
            Else
                MyData.NewiPicos.Insert(0, New mNewiPicoRemoteCloud(EventFolder, MyData))
            End If
        End If


    End Sub

#End Region ' Validator

#Region "Functions"

    ''' <summary>
    ''' Left-pads a one-character value with a zero: "7" becomes "07" and "12" stays "12".
    ''' CreateNewWebEvent passes day and month numbers, which are turned into strings.
    ''' </summary>
    Private Function Make2(sIn As String) As String
        Dim r As String = sIn
        If Len(r) < 2 Then r = "0" & r
        Return r
    End Function

#End Region ' Functions

#Region "Security"

    ''' <summary>
    ''' Adds an allow rule with full control for the well-known world SID to the settings path, so
    ''' other accounts on the machine can rewrite the shared settings file. Any error is shown in a
    ''' message box, and the function always returns True.
    ''' </summary>
    Private Function GrantAccess() As Boolean
        'Set access rights to everyone for the settings.
        Try
            Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "Settings.txt"
            If File.Exists(sFile) = True Then
                Dim FileInfo As New System.IO.DirectoryInfo(sFile)
                Dim FileSecurity As System.Security.AccessControl.DirectorySecurity = FileInfo.GetAccessControl()
                FileSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing), System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.InheritanceFlags.None, System.Security.AccessControl.PropagationFlags.NoPropagateInherit, System.Security.AccessControl.AccessControlType.Allow))
                FileInfo.SetAccessControl(FileSecurity)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return True
    End Function

#End Region ' Security

#Region "Save message"

    ''' <summary>
    ''' Writes the SMS finish template to SMS.txt and the lap template to SMSLap.txt. Each file is
    ''' deleted first, failures of the delete are ignored, and the writer then replaces its content.
    ''' </summary>
    Private Sub SaveSMSMessage()
        'delete old SMS file if exist.
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "SMS.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(SMSMessage)
            writetext.Flush()
            writetext.Close()
        End Using

        'delete old SMS file if exist.
        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "SMSLap.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(SMSLapMessage)
            writetext.Flush()
            writetext.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Reads both SMS templates as whole files and trims them. A missing or unreadable file gives
    ''' an empty template, not the field's built-in default, and both properties are notified either
    ''' way.
    ''' </summary>
    Private Sub LoadSMSMessage()
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "SMS.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _SMSMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _SMSMessage = ""
            End Try
        Else
            _SMSMessage = ""
        End If
        OnPropertyChanged("SMSMessage")

        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "SMSLap.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _SMSLapMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _SMSLapMessage = ""
            End Try
        Else
            _SMSLapMessage = ""
        End If
        OnPropertyChanged("SMSLapMessage")
    End Sub

#End Region ' Save message

#Region "Email Message"

    ''' <summary>
    ''' Rewrites EMail.txt with the e-mail template, deleting the old file first and ignoring a
    ''' failed delete.
    ''' </summary>
    Private Sub SaveEMailMessage()
        'delete old Email file if exist.
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "EMail.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(EMailMessage)
            writetext.Flush()
            writetext.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Loads and trims the e-mail template. A missing or unreadable file gives an empty template.
    ''' </summary>
    Private Sub LoadEMailMessage()
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "EMail.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _EMailMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _EMailMessage = ""
            End Try
        Else
            _EMailMessage = ""
        End If
        OnPropertyChanged("EMailMessage")

    End Sub

#End Region ' Email Message

#Region "Web Service Message"

    ''' <summary>
    ''' Rewrites the three web service templates to WS.txt, WSStart.txt and WSLap.txt, each deleted
    ''' first with delete failures ignored.
    ''' </summary>
    Private Sub SaveWSMessage()
        'delete old ws file if exist.
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WS.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(WSMessage)
            writetext.Flush()
            writetext.Close()
        End Using

        'delete old ws file if exist.
        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WSStart.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(WSStartMessage)
            writetext.Flush()
            writetext.Close()
        End Using

        'delete old ws file if exist.
        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WSLap.txt"
        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception
        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(WSLapMessage)
            writetext.Flush()
            writetext.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Loads the three web service templates, trimming each. A missing or unreadable file gives an
    ''' empty template rather than the built-in default text.
    ''' </summary>
    Private Sub LoadWSMessage()
        Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WS.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _WSMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _WSMessage = ""
            End Try
        Else
            _WSMessage = ""
        End If
        OnPropertyChanged("WSMessage")

        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WSStart.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _WSStartMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _WSStartMessage = ""
            End Try
        Else
            _WSStartMessage = ""
        End If
        OnPropertyChanged("WSStartMessage")

        sFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & "WSlap.txt"
        If File.Exists(sFile) = True Then
            Try
                Dim objReader As New System.IO.StreamReader(sFile, System.Text.Encoding.UTF8)
                _WSLapMessage = Trim(objReader.ReadToEnd)
                objReader.Close()
                objReader.Dispose()
            Catch ex As Exception
                _WSLapMessage = ""
            End Try
        Else
            _WSLapMessage = ""
        End If
        OnPropertyChanged("WSLapMessage")

    End Sub

#End Region ' Web Service Message

#Region "Language"

    ''' <summary>
    ''' Turns the selected language's XMLFile into a relative-or-absolute URI, loads it as a
    ''' ResourceDictionary and adds it to the application's merged dictionaries. Each call appends
    ''' another dictionary, and WPF resolves a key from the last-added merged dictionary first, so
    ''' the newest language wins.
    ''' </summary>
    Private Sub LoadLanguageXMLFormDisk()
        Dim sXMLFile As String = SelectedLanguage.XMLFile
        Dim uriSource As New System.Uri(sXMLFile, System.UriKind.RelativeOrAbsolute)
        Dim NewDict As New ResourceDictionary()
        NewDict.Source = uriSource
        System.Windows.Application.Current.Resources.MergedDictionaries.Add(NewDict)

    End Sub
#End Region ' Language

#Region "Local settings"

    ''' <summary>
    ''' Reads EventSettings.txt from the current EventFolder. TagLocation and the selected event ID
    ''' are reset first, so an event file without those keys does not inherit the previous event's
    ''' values. Fields are written directly, which keeps this read from writing the file back
    ''' through the setters.
    ''' </summary>
    Public Sub LoadLocalSettings()
        'Read settings from disk.
        'Settings varialbles are always local to the event.

        _TagLocation = 0 'Selected reader
        _XMLSelectedEventID = -1

        'Load settings per event from textfile here. Which is in the event folder, defined during startup of the main window.
        Try
            Dim sFile As String = EventFolder & "\" & "EventSettings.txt"
            If File.Exists(sFile) = True Then
                Dim objReader As New System.IO.StreamReader(sFile)
                Dim sLine As String
                Do

                    sLine = objReader.ReadLine()
                    ' Comment and blank-first-character lines are skipped, as in LoadSettings.
                    If Mid(sLine, 1, 1) <> "'" And Mid(sLine, 1, 1) <> "/" And Trim(Mid(sLine, 1, 1)) <> "" Then
                        Try

                            ' Unlike LoadSettings, lines here are split at every comma, so
                            ' Splits(1) is the text up to the second comma.
                            Dim Splits As String() = sLine.Split(",")
                            Select Case Splits(0)


                                Case "LiveViewFilter"
                                    _LiveViewFilter = Trim(Splits(1))
                                    If _LiveViewFilter = "" Then
                                        _LiveViewFilterOn = False
                                    Else
                                        _LiveViewFilterOn = True
                                    End If
                                    OnPropertyChanged("LiveViewFilterOn")
                                    OnPropertyChanged("LiveViewFilter")
                                    OnPropertyChanged("LiveViewFilterIcon")

                                Case "XMLSelectedEventID"
                                    If IsNumeric(Splits(1)) = True Then
                                        _XMLSelectedEventID = CInt(Splits(1))

                                        Try
                                            Dim EventLoaded As Boolean = False
                                            ' The event object is resolved only if the event list
                                            ' is already filled. Otherwise it stays Nothing, and
                                            ' LoadXMLConfig later resolves it from the saved ID.
                                            For Each e In XMLAllEvents
                                                If e.EventID = _XMLSelectedEventID Then
                                                    _XMLSelectedEvent = e
                                                    EventLoaded = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not EventLoaded Then
                                                _XMLSelectedEvent = Nothing
                                            End If

                                        Catch ex As Exception
                                        End Try
                                    Else
                                        _XMLSelectedEventID = -1
                                        XMLSelectedEvent = Nothing
                                    End If

                                    OnPropertyChanged("XMLSelectedEvent")
                                    OnPropertyChanged("XMLSelectedEventID")

                                Case "XMLFromID"
                                    If IsNumeric(Splits(1)) = True Then
                                        _XMLFromID = CLng(Splits(1))
                                    Else
                                        _XMLFromID = 0
                                    End If

                                    OnPropertyChanged("XMLFromID")

                                Case "WSEventURL"
                                    _WSEventURL = Trim(Splits(1))
                                    OnPropertyChanged("WSEventURL")

                                Case "TagLocation"
                                    If IsNumeric(Splits(1)) = True Then
                                        _TagLocation = CInt(Splits(1))
                                    Else
                                        _TagLocation = 0
                                    End If

                                Case "EventWebID"
                                    _EventWebID = Trim(Splits(1))
                                    OnPropertyChanged("EventWebID")

                                    ' The two derived web service flags depend on EventWebID and
                                    ' are refreshed with it.
                                    OnPropertyChanged("WSCanGenerateNewEvent")
                                    OnPropertyChanged("WSWarning")
                            End Select
                        Catch ex As Exception

                        End Try
                    End If

                Loop Until sLine Is Nothing
                objReader.Close()
            End If
        Catch Ex As Exception

        End Try
        ' TagLocation is notified once after the loop, whether it came from the file or from the
        ' reset.
        OnPropertyChanged("TagLocation")

    End Sub

    ''' <summary>
    ''' Rewrites EventSettings.txt in the current EventFolder with the per-event values, in the
    ''' comma format LoadLocalSettings reads. The old file is deleted first, a failed delete is
    ''' ignored, and the writer replaces the content. The last line has no trailing newline.
    ''' </summary>
    Public Sub SaveLocalSettings()


        Dim Reader As String = "'Settings files, make sure you know what you are doing!" & vbNewLine

        Reader &= "EventWebID," & _EventWebID & vbNewLine
        Reader &= "WSEventURL," & _WSEventURL & vbNewLine
        Reader &= "XMLFromID," & _XMLFromID & vbNewLine
        Reader &= "XMLSelectedEventID," & _XMLSelectedEventID & vbNewLine
        Reader &= "LiveViewFilter," & _LiveViewFilter & vbNewLine

        Reader &= "TagLocation," & _TagLocation


        Dim sFile As String = EventFolder & "\EventSettings.txt"

        Try
            If File.Exists(sFile) = True Then
                Kill(sFile)
            End If
        Catch ex As Exception

        End Try

        Using writetext = New StreamWriter(sFile)
            writetext.Write(Reader)
            writetext.Flush()
            writetext.Close()
        End Using

    End Sub
#End Region ' Local settings

#Region "Save Menu"

    ''' <summary>
    ''' Fills the menu in display order and selects the first entry. The SelectedMenuItem setter
    ''' then builds the matching panel. Calling it twice would append the entries again.
    ''' </summary>
    Public Sub LoadMenu()
        'Build up menuitems
        MenuItems.Add("General Settings")
        MenuItems.Add("Time Format")
        MenuItems.Add("Display Settings")
        MenuItems.Add("Licence")
        MenuItems.Add("Digital Display")
        MenuItems.Add("SMS Gateway")
        MenuItems.Add("Cloud Server")
        MenuItems.Add("Email Settings")
        MenuItems.Add("Messages Format")


        'Activate first menu:
        SelectedMenuItem = MenuItems(0)

    End Sub

    ''' <summary>
    ''' Maps the menu text to a new panel view model that receives this instance. The case labels
    ''' must match the strings added in LoadMenu, and any other text falls back to the general
    ''' panel.
    ''' </summary>
    Public Sub SetViewPanel()
        Select Case SelectedMenuItem
            Case "General Settings"
                SelectedPanel = New mPanelGeneral(Me)

            Case "Time Format"
                SelectedPanel = New mPanelTimeFormat(Me)

            Case "Licence"
                SelectedPanel = New mPanelLicence(Me)

            Case "Digital Display"
                SelectedPanel = New mPanelDigitalDisplay(Me)

            Case "SMS Gateway"
                SelectedPanel = New mPanelSMSGateway(Me)

            Case "Cloud Server"
                SelectedPanel = New mPanelCloudServer(Me)

            Case "Email Settings"
                SelectedPanel = New mPanelEmail(Me)


            Case "Messages Format"
                SelectedPanel = New mPanelMessageFormat(Me)

            Case "Display Settings"
                SelectedPanel = New mPanelDisplaySettings(Me)


            Case Else
                SelectedPanel = New mPanelGeneral(Me)

        End Select
    End Sub

    ''' <summary>
    ''' Renumbers XMLConfig from 0 in list order, matching how LoadXMLConfig numbers copies by their
    ''' position. It is needed after entries are removed or reordered so indexes stay consecutive.
    ''' </summary>
    Public Sub ReIndex()
        Dim Index As Integer = 0
        For Each c In XMLConfig
            c.Index = Index
            Index += 1
        Next
    End Sub

#End Region ' Save Menu


#Region "Logo"

    ''' <summary>
    ''' Downloads the provider logo from the image service using the licence. The file is saved
    ''' under the service's file name, copied to "Logo" plus the same extension in the settings
    ''' folder, and the downloaded file is deleted. If any step before the download is marked done
    ''' fails, the local path from Settings.txt is used when that file exists. The logo properties
    ''' are notified at the end in both cases.
    ''' </summary>
    Private Async Sub LoadLogoImage(sFile As String)
        'Try to download the logo first, fall back to the local file.
        Dim sn As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Logo" & Now.Year & Now.Month & Now.Day & Now.Hour & Now.Minute & Now.Second & Path.GetExtension(sFile)

        Dim Dns As New wsWebsiteImageService.MyImageFileServiceClient
        Dim Downloaded As Boolean = False

        Try
            Dim d As New wsWebsiteImageService.DownloadLogoRequest(sn, "YOUR-IMAGE-SERVICE-KEY", _Licence)
            Dim fi As wsWebsiteImageService.RemoteFileInfo = Await Dns.DownloadLogoAsync(d)
            sn = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\" & Path.GetFileName(fi.FileName)
            Dim ts As System.IO.FileStream = File.Create(sn)

            Using (ts)
                Try
                    fi.FileByteStream.CopyTo(ts)
                Catch ex As Exception

                End Try
            End Using

            If (File.Exists(sn)) Then
                Try
                    ' The old copy is deleted first so FileCopy can write the new one. Each of the
                    ' three file steps ignores its own failure so the next one still runs.
                    Kill(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Logo" & Path.GetExtension(fi.FileName))
                Catch ex As Exception

                End Try
                Try
                    FileCopy(sn, Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Logo" & Path.GetExtension(fi.FileName))
                Catch ex As Exception

                End Try
                Try
                    Kill(sn)
                Catch ex As Exception

                End Try
            End If
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Logo" & Path.GetExtension(fi.FileName)) Then _Logo = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Logo" & Path.GetExtension(fi.FileName)
            Downloaded = True

        Catch ex As Exception 'No internet connection, try local file (unit may be offline).

        End Try
        Try
            ' Close can throw on a faulted client, and Abort then releases it.
            Dns.Close()
        Catch ex As Exception
            Dns.Abort()

        End Try

        If Downloaded = False Then
            If File.Exists(sFile) Then _Logo = sFile
        End If


        OnPropertyChanged("Logo")
        OnPropertyChanged("ShowLogo")

    End Sub

#End Region ' Logo

#Region "Upload logo"

    ''' <summary>
    ''' Lets the user pick a JPG or PNG and checks it: at most 1024000 bytes, and at most 350 pixels
    ''' wide and 100 high. A valid file is copied into the settings folder as the logo and then
    ''' uploaded to the image service with the licence. A file of another type, or one that cannot
    ''' be read, leaves the size at 0, so nothing happens and no message is shown.
    ''' </summary>
    Private Async Sub UploadLogo()

        Dim OFD As New Microsoft.Win32.OpenFileDialog
        Dim Succes As Boolean = False
        Dim AddZ As Boolean = False
        Dim FileSize As Long
        Dim ImageHeight As Integer
        Dim ImageWidth As Integer
        OFD.Filter = "Image files|*.jpg;*.png|All Files|*.*"
        OFD.ShowDialog()

        If File.Exists(OFD.FileName) Then

            Select Case Path.GetExtension(OFD.FileName).ToLower
                Case ".jpg", ".png"
                    Try
                        Dim FI As New FileInfo(OFD.FileName)
                        FileSize = FI.Length
                        FI = Nothing
                    Catch ex As Exception
                    End Try

                    'Check if image is within max size
                    If FileSize > 0 Then
                        Try
                            Dim ss As System.Drawing.Image = System.Drawing.Image.FromFile(OFD.FileName)
                            ImageWidth = ss.Width
                            ImageHeight = ss.Height
                            ss.Dispose()
                            ss = Nothing
                        Catch ex As Exception
                        End Try

                    End If
            End Select

            If FileSize > 0 Then
                If FileSize > 1024000 Then
                    MsgBox("File must be smaller then 1Mb", MsgBoxStyle.Exclamation, "Image too large.")
                Else
                    ' Zero height or width means the image could not be opened, so the copy step
                    ' is skipped without a message.
                    If ImageHeight > 0 And ImageWidth > 0 Then
                        If ImageHeight > 100 Or ImageWidth > 350 Then
                            MsgBox("The image must be within the 350x100 px size.", MsgBoxStyle.Exclamation, "Height or width too high.")
                        Else
                            'Copy file to the application data folder for this unit.
                            Logo = Nothing

                            'Delete file with same path.
                            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\logo" & Path.GetExtension(OFD.FileName)) Then
                                Try
                                    Kill(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\logo" & Path.GetExtension(OFD.FileName))
                                Catch ex As Exception
                                    AddZ = True
                                End Try
                            End If
                            ' These paths use the literal folder "obroLor" instead of
                            ' ApplicationName. They match the ApplicationName folder only while
                            ' ApplicationName keeps its default value.
                            Dim Fileloc As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\obroLor\logo" & Path.GetExtension(OFD.FileName)

                            ' If the old logo file cannot be deleted, the copy goes to a name with
                            ' "x" appended, for example "logo.pngx", so FileCopy does not hit the
                            ' old file.
                            If AddZ = True Then Fileloc &= "x"
                            'Copy file to pelviria folder.
                            Try
                                FileCopy(OFD.FileName, Fileloc)
                                ' The Logo setter saves the new path to Settings.txt and notifies
                                ' ShowLogo.
                                Logo = Fileloc
                                Succes = True
                            Catch ex As Exception
                                MsgBox("Unable to load image file:" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Error on filecopy.")
                            End Try


                        End If
                    End If
                End If
            End If
        End If

        If Succes = True Then
            'Copy the file to the webserver.
            Dim Dns As New wsWebsiteImageService.MyImageFileServiceClient
            ' The upload reads the copied file, not the original, and sends its length along with
            ' the stream.
            Dim File As System.IO.Stream = System.IO.File.OpenRead(Logo)
            FileSize = File.Length
            Dim Response As wsWebsiteImageService.UploadLogoResponse = Await Dns.UploadLogoAsync(Logo, "YOUR-IMAGE-SERVICE-KEY", Licence, FileSize, File)


            File.Dispose()
            Dns.Close()
            Dns = Nothing
        End If

    End Sub


#End Region ' Upload logo

End Class
