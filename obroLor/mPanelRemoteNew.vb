' Backs a panel for creating a new remote event on the web service or picking one of the account's
' existing events, and either path ends by switching the parent to an mPanelRemoteEdit panel. The
' constructor fills in two regions, the licence count, a default name and a date-ordered view of
' web-visible events, all taken from the parent vmRemoteManagement. Adding builds a
' wsDPS.EventObject from the bound New* properties and sends it through the web service client.
' Only when the service returns a positive id is the event copied into the parent's event lists,
' the login object and the settings, after which the config is reloaded. Selecting an existing
' event updates the same parent and settings state without calling the service.
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.IO
Partial Public Class mPanelRemoteNew
    Inherits mBase
    ''' <summary>
    ''' Owning view model; every state change in this panel goes through it and its own MyParent
    ''' settings, so the constructor sets it before anything else.
    ''' </summary>
    Private _MyParent As vmRemoteManagement
    Public Property MyParent As vmRemoteManagement
        Get
            Return _MyParent
        End Get
        Set(value As vmRemoteManagement)
            _MyParent = value
        End Set
    End Property

    Private _NewEventName As String
    Public Property NewEventName As String
        Get
            Return _NewEventName
        End Get
        Set(value As String)
            _NewEventName = value
            OnPropertyChanged("NewEventName")
        End Set
    End Property

    ''' <summary>
    ''' Starts one day after the moment the panel is created, time of day included.
    ''' </summary>
    Private _NewEventDate As Date = Now.AddDays(1)
    Public Property NewEventDate As Date
        Get
            Return _NewEventDate
        End Get
        Set(value As Date)
            _NewEventDate = value
            OnPropertyChanged("NewEventDate")
        End Set
    End Property
    Private _NewEventDescr As String
    Public Property NewEventDescr As String
        Get
            Return _NewEventDescr
        End Get
        Set(value As String)
            _NewEventDescr = value
            OnPropertyChanged("NewEventDescr")
        End Set
    End Property
    Private _NewEventRegion As mLanguageObject
    Public Property NewEventRegion As mLanguageObject
        Get
            Return _NewEventRegion
        End Get
        Set(value As mLanguageObject)
            _NewEventRegion = value
            OnPropertyChanged("NewEventRegion")
        End Set
    End Property

    ''' <summary>
    ''' Filled by the constructor with exactly two entries, NL then TR; this setter raises no change
    ''' notification.
    ''' </summary>
    Private _EventRegions As List(Of mLanguageObject)
    Public Property EventRegions As List(Of mLanguageObject)
        Get
            Return _EventRegions
        End Get
        Set(value As List(Of mLanguageObject))
            _EventRegions = value
        End Set
    End Property

    Private _SelectedRegion As mLanguageObject
    Public Property SelectedRegion As mLanguageObject
        Get
            Return _SelectedRegion
        End Get
        Set(value As mLanguageObject)
            _SelectedRegion = value
            OnPropertyChanged("SelectedRegion")
        End Set
    End Property

    ''' <summary>
    ''' Web event licences left. AddNewEvents refuses to run at zero or below and subtracts one
    ''' after each successful add.
    ''' </summary>
    Private _NoWebLics As Integer = 0
    Public Property NoWebLics As Integer
        Get
            Return _NoWebLics
        End Get
        Set(value As Integer)
            _NoWebLics = value
            OnPropertyChanged("NoWebLics")
        End Set
    End Property

    Private _SelectedExistingEvent As mRemoteEventObject
    Public Property SelectedExistingEvent As mRemoteEventObject
        Get
            Return _SelectedExistingEvent
        End Get
        Set(value As mRemoteEventObject)
            _SelectedExistingEvent = value
            OnPropertyChanged("SelectedExistingEvent")
        End Set
    End Property
    ''' <summary>
    ''' Holds the LINQ query built in the constructor. Because the query is deferred, each
    ''' enumeration reads the parent's AllEvents as it is at that moment.
    ''' </summary>
    Private _ActiveEvents As IEnumerable(Of mRemoteEventObject)
    Public Property ActiveEvents As IEnumerable(Of mRemoteEventObject)
        Get
            Return _ActiveEvents
        End Get
        Set(value As IEnumerable(Of mRemoteEventObject))
            _ActiveEvents = value
            OnPropertyChanged("ActiveEvents")
        End Set
    End Property
    ''' <summary>
    ''' Marks the chosen event current, then searches by GUID twice. It looks in the settings'
    ''' XMLAllEvents for the parent's SelectedEvent and the settings' XMLSelectedEvent, and in
    ''' AllEvents for ActiveEvent. If no GUID matches, those targets keep their earlier values,
    ''' while XMLSelectedEventID is still overwritten. SelectedExistingEvent must be non-null.
    ''' </summary>
    Private Sub SelectExistingEvent()
        SelectedExistingEvent.isCurrentEvent = True
        For Each ievent As wsDPS.EventObject In MyParent.MyParent.Settings.XMLAllEvents
            If ievent.EventGUID = SelectedExistingEvent.EventGUID Then
                MyParent.SelectedEvent = ievent
                Exit For
            End If
        Next
        MyParent.MyParent.Settings.XMLSelectedEventID = SelectedExistingEvent.EventID

        For Each ievent As wsDPS.EventObject In MyParent.MyParent.Settings.XMLAllEvents
            If ievent.EventGUID = SelectedExistingEvent.EventGUID Then
                MyParent.MyParent.Settings.XMLSelectedEvent = ievent
                Exit For
            End If
        Next
        ' This loop has no Exit For, so when several entries share a GUID the last match in
        ' AllEvents becomes ActiveEvent.
        For Each isaved As mRemoteEventObject In MyParent.AllEvents
            If isaved.EventGUID = SelectedExistingEvent.EventGUID Then MyParent.ActiveEvent = isaved
        Next
        ' Runs last, so the edit panel is built after the parent's selection has been updated.
        MyParent.SelectedPanel = New mPanelRemoteEdit(MyParent)
    End Sub
    ''' <summary>
    ''' Creates one event on the server. Nothing is sent when NoWebLics is zero or less. If
    ''' UpdateEvent throws, the client is aborted, serverep stays at -1 and no local state changes.
    ''' </summary>
    Private Sub AddNewEvents()
        Dim MyWebClient As New obroLor.wsDPS.MyDPSWebserviceClient
        Dim serverep As Integer = -1

        Dim serverev As New obroLor.wsDPS.EventObject

        Dim lastorganiser As String = ""
        If NoWebLics <= 0 Then 'Indicates problem when loading
            MyParent.SetMessage("Unable to add event, not enough web licences available.", MessageIcons.icError)
        Else
            Try
                ' Uses the first piece of the licence text as organiser; any exception here, such
                ' as LicenceInfo being Nothing, leaves it empty.
                lastorganiser = MyParent.MyParent.Settings.Validator.LicenceInfo.Split(vbCrLf)(0)
            Catch ex As Exception

            End Try

            serverev.Description = NewEventDescr
            ' Ticks are sent alongside the Date, and mRemoteEventObject's web constructor rebuilds
            ' its date from EventDateLong alone.
            serverev.EventDateLong = NewEventDate.Ticks
            serverev.EventDate = NewEventDate
            serverev.EventName = NewEventName
            serverev.EventOrganiser = lastorganiser
            serverev.EventGUID = System.Guid.NewGuid.ToString()
            serverev.MaxCheckpoints = 2
            serverev.Region = NewEventRegion.Name
            serverev.ShowOnWebsite = True
            ' Sent as -1, then replaced below by whatever id the service returns.
            serverev.EventID = -1
            serverev.EventLicID = MyWebClient.WebWiz_GetLicIDFromLicence(MyParent.MyParent.Settings.XMLKeyToken, MyParent.MyParent.Settings.Licence)
            Try
                serverep = MyWebClient.UpdateEvent(MyParent.LoginObject.YourKey.Webkey, serverev)
                MyWebClient.Close()
            Catch ex As Exception
                MyWebClient.Abort()

            End Try

            serverev.EventID = serverep
            ' Only a positive id counts as success. For example, 0, or the -1 left after an
            ' exception, skips every local update.
            If serverep > 0 Then
                NoWebLics -= 1
                MyParent.LoginObject.NoWebEvents -= 1
                Dim ntmp As New mRemoteEventObject(serverev)

                ntmp.isCurrentEvent = True
                ' A clone is stored and then read back as the last element, so ActiveEvent is the
                ' list's copy, not ntmp.
                MyParent.AllEvents.Add(ntmp.Clone)
                MyParent.ActiveEvent = MyParent.AllEvents(MyParent.AllEvents.Count - 1)

                Dim temp As List(Of wsDPS.EventObject)
                ' CurrentEvents is an array, so it is copied to a list, extended and replaced as a
                ' whole.
                temp = MyParent.LoginObject.CurrentEvents.ToList
                temp.Add(serverev)
                MyParent.LoginObject.CurrentEvents = temp.ToArray

                MyParent.SelectedEvent = serverev
                MyParent.MyParent.Settings.XMLSelectedEventID = serverev.EventID
                MyParent.MyParent.Settings.XMLAllEvents.Add(serverev)
                ' serverev was just appended, so this loop finds it unless an earlier entry shares
                ' its GUID. The Try skips any entry whose comparison throws.
                For Each iev As wsDPS.EventObject In MyParent.MyParent.Settings.XMLAllEvents
                    Try
                        If iev.EventGUID = serverev.EventGUID Then
                            MyParent.MyParent.Settings.XMLSelectedEvent = iev
                            Exit For
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' Runs after every settings field above has been set, and just before the switch
                ' to the edit panel.
                MyParent.MyParent.Settings.LoadXMLConfig()
                MyParent.SelectedPanel = New mPanelRemoteEdit(MyParent)
            End If
        End If
    End Sub


    Public Property DoAddEvent As DoAddEventCommand
    Public Property DoSelectExisting As DoSelectExistingCommand
    ''' <summary>
    ''' Creates the command objects bound to this panel; the constructor calls it right after
    ''' setting MyParent.
    ''' </summary>
    Private Sub WireupCommands()
        DoAddEvent = New DoAddEventCommand(Me)
        DoSelectExisting = New DoSelectExistingCommand(Me)
    End Sub
    Public Sub New(DF As vmRemoteManagement)
        MyParent = DF
        WireupCommands()
        EventRegions = New List(Of mLanguageObject)
        EventRegions.Add(New mLanguageObject("NL", "", "nl"))
        EventRegions.Add(New mLanguageObject("TR", "", "tr"))
        NewEventRegion = EventRegions(0)
        ' Set through the fields, so neither value raises a change notification. NewEventName
        ' starts as the last folder name of the settings' EventFolder path; for example, a path
        ' ending in Spring gives Spring.
        _NoWebLics = MyParent.LoginObject.NoWebEvents
        _NewEventName = New IO.DirectoryInfo(MyParent.MyParent.Settings.EventFolder).Name
        ' Keeps only events with ShowOnWebsite set, in ascending EventDate order.
        ActiveEvents = From x In MyParent.AllEvents
                       Where x.ShowOnWebsite
                       Order By x.EventDate
                       Select x
    End Sub

End Class
