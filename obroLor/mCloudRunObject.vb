Imports System.Windows.Media

''' <summary>
''' A Web Based Event
''' </summary>
''' <remarks></remarks>
Partial Public Class mCloudRunObject
	Inherits mBase
	Private Const iconSelected As String = "/obroLor;component/Images/IconOnSmall.png"
	''' <summary>
	''' Deselecting sets Icon to Nothing, not the empty string a new object starts with.
	''' </summary>
	Private Const iconNotSelected As String = Nothing
	''' <summary>
	''' Name of the Run
	''' </summary>
	''' <remarks></remarks>
	Private _RunName As String = ""
	Public Property RunName As String
		Get
			Return _RunName
		End Get
		Set(value As String)
			_RunName = value
			MyBase.OnPropertyChanged("RunName")
		End Set
	End Property
	''' <summary>
	''' Web ID which uniquely defines the Run on the Web Site
	''' </summary>
	''' <remarks></remarks>
	Private _WebId As String = ""
	Public Property WebId As String
		Get
			Return _WebId
		End Get
		Set(value As String)
			_WebId = value
			MyBase.OnPropertyChanged("WebId")
		End Set
	End Property
	''' <summary>
	''' Text Description of the Check Points
	''' </summary>
	''' <remarks></remarks>
	Private _CheckPoints As String = ""
	Public Property CheckPoints As String
		Get
			Return _CheckPoints
		End Get
		Set(value As String)
			_CheckPoints = value
			MyBase.OnPropertyChanged("CheckPoints")
		End Set
	End Property
	''' <summary>
	''' Date the Event is held
	''' </summary>
	''' <remarks></remarks>
	Private _EventDate As DateTime
	Public Property EventDate As DateTime
		Get
			Return _EventDate
		End Get
		Set(value As DateTime)
			_EventDate = value
			MyBase.OnPropertyChanged("EventDate")
		End Set
	End Property
	''' <summary>
	''' The Event Information
	''' </summary>
	''' <remarks></remarks>
	Private _EventInfo As String
	Public Property EventInfo As String
		Get
			Return _EventInfo
		End Get
		Set(value As String)
			_EventInfo = value
			MyBase.OnPropertyChanged("EventInfo")
		End Set
	End Property
	''' <summary>
	''' Does this Event Appear on the Web Site?
	''' </summary>
	''' <remarks></remarks>
	Private _isPublished As Boolean = False
	Public Property isPublished As Boolean
		Get
			Return _isPublished
		End Get
		Set(value As Boolean)
			_isPublished = value
			MyBase.OnPropertyChanged("isPublished")
		End Set
	End Property
	''' <summary>
	''' Is this Selected?
	''' </summary>
	''' <remarks></remarks>
	Private _isSelected As Boolean = False
	Public Property isSelected As Boolean
		Get
			Return _isSelected
		End Get
		Set(value As Boolean)
			_isSelected = value
			MyBase.OnPropertyChanged("isSelected")
			' Icon is reassigned and its change raised on every set, even when isSelected did not
			' change.
			If _isSelected Then
				Icon = iconSelected
			Else
				Icon = iconNotSelected
			End If
		End Set
	End Property
	''' <summary>
	''' Icon Used
	''' </summary>
	''' <remarks></remarks>
	Private _Icon As String = ""
	Public Property Icon As String
		Get
			Return _Icon
		End Get
		Set(value As String)
			_Icon = value
			MyBase.OnPropertyChanged("Icon")
		End Set
	End Property

	''' <summary>
	''' There is no default brush, so this is Nothing until set.
	''' </summary>
	Private _brushBackground As Brush
	Public Property brushBackground As Brush
		Get
			Return _brushBackground
		End Get
		Set(value As Brush)
			_brushBackground = value
			MyBase.OnPropertyChanged("brushBackground")
		End Set
	End Property

	''' <summary>
	''' Number Of Contestants
	''' </summary>
	''' <remarks></remarks>
	Private _NoContestants As Integer
	Public Property NoContestants As Integer
		Get
			Return _NoContestants
		End Get
		Set(value As Integer)
			_NoContestants = value
			MyBase.OnPropertyChanged("NoContestants")
		End Set
	End Property
	''' <summary>
	''' Number of Tag Mapping Details
	''' </summary>
	''' <remarks></remarks>
	Private _NoTagMap As Integer
	Public Property NoTagMap As Integer
		Get
			Return _NoTagMap
		End Get
		Set(value As Integer)
			_NoTagMap = value
			MyBase.OnPropertyChanged("NoTagMap")
		End Set
	End Property
	''' <summary>
	''' Number of Results Available
	''' </summary>
	''' <remarks></remarks>
	Private _NoResults As Integer
	Public Property NoResults As Integer
		Get
			Return _NoResults
		End Get
		Set(value As Integer)
			_NoResults = value
			MyBase.OnPropertyChanged("NoResults")
		End Set
	End Property
	''' <summary>
	''' Number of Distances Available
	''' </summary>
	''' <remarks></remarks>
	Private _NoDistances As Integer = 0
	Public Property NoDistances As Integer
		Get
			Return _NoDistances
		End Get
		Set(value As Integer)
			_NoDistances = value
			MyBase.OnPropertyChanged("NoDistances")
		End Set
	End Property
	''' <summary>
	''' Max No Check Points tha run is configured for
	''' </summary>
	''' <remarks></remarks>
	Private _MaxNoCheckPoints As Integer = 2
	''' <summary>
	''' The value stays 2 when the parameterless constructor is used.
	''' </summary>
	Public Property MaxNoCheckPoints As Integer
		Get
			Return _MaxNoCheckPoints
		End Get
		Set(value As Integer)
			_MaxNoCheckPoints = value
			MyBase.OnPropertyChanged("MaxNoCheckPoints")
		End Set
	End Property
	''' <summary>
	''' This is the event we raise if we are wanting to select something on the MainWindow
	''' </summary>
	''' <remarks></remarks>
	Event SelectWebEvent(WebID As String)
	''' <summary>
	''' Raise our Web Selection Event
	''' </summary>
	''' <remarks></remarks>
	Sub SelectMe()
		' The event carries WebId so a handler can find the matching run by its web identifier.
		RaiseEvent SelectWebEvent(WebId)
	End Sub

	Public Property DoSelect As DoSelectCommand
	''' <summary>
	''' Wire up the commands for Viewing the Web Run
	''' </summary>
	''' <remarks></remarks>
	Private Sub WireUpCommands()
		DoSelect = New DoSelectCommand(Me)
	End Sub
	''' <summary>
	''' Default Constructor
	''' </summary>
	''' <remarks></remarks>
	Sub New()
	End Sub
	''' <summary>
	''' New Web Run from CloudSnaptshot
	''' </summary>
	''' <param name="cs"></param>
	''' <remarks></remarks>
	Sub New(cs As wsDPS.EventObject)
		' Only the two filled-in constructors wire commands, so an object made with New() has
		' DoSelect set to Nothing.
		WireUpCommands()
		' Backing fields are set directly, so no PropertyChanged is raised while the object is
		' built.
		_RunName = cs.EventName
		_WebId = cs.EventGUID
		' EventDateLong is read as DateTime ticks, counted in 100 ns units from 1 January 0001, so
		' 0 gives midnight on that day. A value outside the DateTime range throws
		' ArgumentOutOfRangeException.
		_EventDate = New DateTime(cs.EventDateLong)
		_EventInfo = cs.Description
		_isPublished = cs.ShowOnWebsite
		_MaxNoCheckPoints = cs.MaxCheckpoints
		' This constructor leaves the contestant, tag map, result and distance counts at 0 and
		' clears the check points text.
		_CheckPoints = ""
	End Sub
	''' <summary>
	''' A New Web Run
	''' </summary>
	''' <param name="Name"></param>
	''' <param name="ID"></param>
	''' <param name="Checks"></param>
	''' <param name="eDate"></param>
	''' <param name="eInfo"></param>
	''' <param name="bPublished"></param>
	''' <param name="iMaxNoCheckPoints"></param>
	''' <remarks></remarks>
	Sub New(Name As String,
					ID As String,
					Checks As String,
					eDate As Long,
					eInfo As String,
					bPublished As Boolean,
																	NoCont As Integer,
																	NoTagMap As Integer,
																	NoResults As Integer,
																	NoDistances As Integer,
					iMaxNoCheckPoints As Integer)
		WireUpCommands()
		_RunName = Name
		_WebId = ID
		_CheckPoints = Checks
		' The date is read as ticks, the same as in the snapshot constructor.
		_EventDate = New DateTime(eDate)
		_EventInfo = eInfo
		_isPublished = bPublished
		' NoTagMap comes before NoResults in the signature, so callers must follow that argument
		' order.
		_NoContestants = NoCont
		_NoResults = NoResults
		_NoTagMap = NoTagMap
		_NoDistances = NoDistances
		_MaxNoCheckPoints = iMaxNoCheckPoints
	End Sub
	Public Overrides Function ToString() As String
		Return RunName
	End Function
End Class
