''' <summary>
''' Client-side model of one remote event, with bindable properties and derived display values for
''' tooltips, icons and the results page address. It converts to and from the web service's
''' wsDPS.EventObject. Setters also raise change notifications for the derived properties that read
''' them; for example, ShowOnWebsite refreshes the web icon and the tooltip. Region is kept as an
''' mLanguageObject mapped from text: text that upper-cases to TR becomes TR, and anything else,
''' null included, becomes NL. Clone builds a separate copy, Merge copies another instance's values
''' into this one, and ToDPSObject produces the service object.
''' </summary>
Public Class mRemoteEventObject
    Inherits mBase

    ''' <summary>
    ''' Image paths inside this assembly, returned by ListboxIcon and IconDisplayOnWeb for binding.
    ''' </summary>
    Public Const iconCurrent As String = "/obroLor;component/Images/IconOn.png"
    Public Const iconWebOn As String = "/obroLor;component/Images/GlobeConnected.png"
    Public Const iconWebOff As String = "/obroLor;component/Images/GlobeConnectedGrey.png"

    Private _Description As String
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
            OnPropertyChanged("Description")
        End Set
    End Property

    Private _EventDate As Date
    Public Property EventDate As Date
        Get
            Return _EventDate
        End Get
        Set(value As Date)
            _EventDate = value
            OnPropertyChanged("EventDate")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Private _EventGUID As String
    Public Property EventGUID As String
        Get
            Return _EventGUID
        End Get
        Set(value As String)
            _EventGUID = value
            OnPropertyChanged("EventGUID")
        End Set
    End Property

    ''' <summary>
    ''' Changing the id also refreshes PageURL, which embeds it.
    ''' </summary>
    Private _EventID As Integer
    Public Property EventID As Integer
        Get
            Return _EventID
        End Get
        Set(value As Integer)
            _EventID = value
            OnPropertyChanged("EventID")
            OnPropertyChanged("PageURL")
        End Set
    End Property

    Private _EventName As String
    Public Property EventName As String
        Get
            Return _EventName
        End Get
        Set(value As String)
            _EventName = value
            OnPropertyChanged("EventName")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Private _EventOrganiser As String
    Public Property EventOrganiser As String
        Get
            Return _EventOrganiser
        End Get
        Set(value As String)
            _EventOrganiser = value
            OnPropertyChanged("EventOrganiser")
        End Set
    End Property

    Private _MaxCheckpoints As Integer
    Public Property MaxCheckpoints As Integer
        Get
            Return _MaxCheckpoints
        End Get
        Set(value As Integer)
            _MaxCheckpoints = value
            OnPropertyChanged("MaxCheckpoints")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    ''' <summary>
    ''' Falls back to Unknown when no region object is set, so it never returns null.
    ''' </summary>
    Public ReadOnly Property Region As String
        Get
            If RegionObject Is Nothing Then
                Return "Unknown"
            Else
                Return RegionObject.Name
            End If
        End Get
    End Property
    Private _RegionObject As mLanguageObject
    Public Property RegionObject As mLanguageObject
        Get
            Return _RegionObject
        End Get
        Set(value As mLanguageObject)
            _RegionObject = value
            OnPropertyChanged("RegionObject")
            OnPropertyChanged("Region")
        End Set
    End Property

    Private _ShowOnWebsite As Boolean
    Public Property ShowOnWebsite As Boolean
        Get
            Return _ShowOnWebsite
        End Get
        Set(value As Boolean)
            _ShowOnWebsite = value
            OnPropertyChanged("ShowOnWebsite")
            OnPropertyChanged("ListboxIcon")
            OnPropertyChanged("ToolTip")
            OnPropertyChanged("IconDisplayOnWeb")
        End Set
    End Property
    Public ReadOnly Property ToolTip As String
        Get
            Return GetToolTip()
        End Get


    End Property

    Private _isCurrentEvent As Boolean
    Public Property isCurrentEvent As Boolean
        Get
            Return _isCurrentEvent
        End Get
        Set(value As Boolean)
            _isCurrentEvent = value
            OnPropertyChanged("isCurrentEvent")
            OnPropertyChanged("ListboxIcon")
        End Set
    End Property
    ''' <summary>
    ''' Gives the current-event icon only while isCurrentEvent is set, and Nothing otherwise.
    ''' </summary>
    Public ReadOnly Property ListboxIcon As String
        Get
            If isCurrentEvent Then
                Return iconCurrent
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property IconDisplayOnWeb As String
        Get
            If ShowOnWebsite Then
                Return iconWebOn
            Else
                Return iconWebOff
            End If
        End Get
    End Property

    ''' <summary>
    ''' Appends EventID as text to the fixed page address; for example, id 42 ends the query with
    ''' EventID=42.
    ''' </summary>
    Public ReadOnly Property PageURL As String
        Get
            Return "http://results.example/resultsv2/ShowEvent.aspx?EventID=" & CType(EventID, String)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new region object from the region name instead of sharing the old one. TR stays TR,
    ''' and anything else, including the Unknown fallback, becomes NL.
    ''' </summary>
    Public Function Clone() As mRemoteEventObject
        Dim resp As New mRemoteEventObject
        resp.Description = Description
        resp.EventDate = EventDate
        resp.EventGUID = EventGUID
        resp.EventID = EventID
        resp.EventName = EventName
        resp.EventOrganiser = EventOrganiser
        resp.MaxCheckpoints = MaxCheckpoints
        If Region Is Nothing Then
            resp.RegionObject = New mLanguageObject("NL", "", "nl")
        Else
            Select Case Region.ToUpper
                Case "TR"
                    resp.RegionObject = New mLanguageObject("TR", "", "tr")
                Case Else
                    resp.RegionObject = New mLanguageObject("NL", "", "nl")
            End Select
        End If
        resp.ShowOnWebsite = ShowOnWebsite
        resp.isCurrentEvent = isCurrentEvent

        Return resp
    End Function


    ''' <summary>
    ''' Unlike Clone, this shares cs's RegionObject by reference. Each value goes through its
    ''' setter, so every property raises its notifications, changed or not.
    ''' </summary>
    Public Sub Merge(cs As mRemoteEventObject)
        Description = cs.Description
        EventDate = cs.EventDate
        EventGUID = cs.EventGUID
        EventID = cs.EventID
        EventName = cs.EventName
        EventOrganiser = cs.EventOrganiser
        MaxCheckpoints = cs.MaxCheckpoints
        RegionObject = cs.RegionObject
        ShowOnWebsite = cs.ShowOnWebsite
        isCurrentEvent = cs.isCurrentEvent
    End Sub
    ''' <summary>
    ''' Region is sent as text, so an event without a RegionObject goes out as Unknown. The date is
    ''' sent both as ticks and as a Date.
    ''' </summary>
    Public Function ToDPSObject() As wsDPS.EventObject
        Dim resp As New wsDPS.EventObject
        resp.Description = Description
        resp.EventDateLong = EventDate.Ticks
        resp.EventDate = EventDate
        resp.EventGUID = EventGUID
        resp.EventID = EventID
        resp.EventName = EventName
        resp.EventOrganiser = EventOrganiser
        resp.MaxCheckpoints = MaxCheckpoints
        resp.Region = Region
        resp.EventLicID = -2
        resp.ShowOnWebsite = ShowOnWebsite
        Return resp

    End Function

    ''' <summary>
    ''' The date uses the current culture's long date pattern, so its text depends on the machine's
    ''' locale.
    ''' </summary>
    Private Function GetToolTip() As String
        Dim resp As String = ""
        resp &= "Event:" & vbTab & vbTab & EventName & vbCrLf
        resp &= "Date:" & vbTab & vbTab & EventDate.ToLongDateString & vbCrLf

        resp &= "Checkpoints:" & vbTab & CType(MaxCheckpoints, String) & vbCrLf
        resp &= "Enabled:" & vbTab & vbTab & CType(ShowOnWebsite, String)


        Return resp
    End Function
    ''' <summary>
    ''' Fills the backing fields directly, so the only notifications come from the RegionObject
    ''' setter. A null WebObject leaves every value at its default and RegionObject null, so Region
    ''' reads Unknown. The date is built from EventDateLong ticks, not from EventDate; for example,
    ''' 0 ticks gives 1 January of year 1.
    ''' </summary>
    Public Sub New(WebObject As wsDPS.EventObject)
        If WebObject Is Nothing Then

        Else
            _Description = WebObject.Description
            _EventDate = New Date(WebObject.EventDateLong)
            _EventGUID = WebObject.EventGUID
            _EventID = WebObject.EventID
            _EventName = WebObject.EventName
            _EventOrganiser = WebObject.EventOrganiser
            _MaxCheckpoints = WebObject.MaxCheckpoints
            If WebObject.Region Is Nothing Then
                RegionObject = New mLanguageObject("NL", "", "nl")
            Else
                Select Case WebObject.Region.ToUpper
                    Case "TR"
                        RegionObject = New mLanguageObject("TR", "", "tr")
                    Case Else
                        RegionObject = New mLanguageObject("NL", "", "nl")
                End Select
            End If

            _ShowOnWebsite = WebObject.ShowOnWebsite
        End If
    End Sub
    ''' <summary>
    ''' Used by Clone; starts with an NL region, so Region reads NL until something else is
    ''' assigned.
    ''' </summary>
    Public Sub New()
        RegionObject = New mLanguageObject("NL", "", "nl")
    End Sub
End Class
