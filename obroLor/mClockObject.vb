Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' A Clock Interface Object which is used to control one of
''' the clocks attached to the Event.
''' </summary>
Public MustInherit Class mClockObject
	Inherits mBase
	''' <summary>
	''' Pointer to the MainWindow
	''' </summary>
	Private _MyData As vmMainWindow
	Public Property MyData As vmMainWindow
		Get
			Return _MyData
		End Get
		Set(value As vmMainWindow)
			_MyData = value
		End Set
	End Property
	''' <summary>
	''' Allows for the setting of Brightness...
	''' </summary>
	''' <remarks>
	''' This is required to be set true by View Code
	''' when clock has updated the brightness and the 
	''' main window can deal with changing brightness.
	'''
	''' Note.  When view code needs to change brightness
	''' it resets this to FALSE
	''' </remarks>
	Public bSetBrightness As Boolean = False
	''' <summary>
	''' This is a commont byte array that is re-used for 
	''' sending a brightness command
	''' </summary>
	Public BrightnessMessage As Byte()
	''' <summary>
	''' Unique Clock name
	''' </summary>
	''' <remarks></remarks>
	Private _ClockName As String = "New Clock"
	Public Property ClockName As String
		Get
			Return _ClockName
		End Get
		Set(value As String)
			_ClockName = value
			MyBase.OnPropertyChanged("ClockName")
		End Set
	End Property
	''' <summary>
	''' Current Clock Start time as a .Net DateTime
	''' </summary>
	''' <remarks></remarks>
	Private _ClockStartTime As DateTime
	Public Property ClockStartTime As DateTime
		Get
			Return _ClockStartTime
		End Get
		Set(value As DateTime)
			_ClockStartTime = value
			MyBase.OnPropertyChanged("ClockStartTime")
		End Set
	End Property
	''' <summary>
	''' Is the Clock Actually Running
	''' </summary>
	''' <remarks></remarks>
	Private _isRunning As Boolean = False
	Public Property isRunning As Boolean
		Get
			Return _isRunning
		End Get
		Set(value As Boolean)
			_isRunning = value
			MyBase.OnPropertyChanged("isRunning")
			' Setting true starts the main window's shared updater timer if it is stopped. Setting
			' false never stops it. MyData must already be set, which the constructor ensures.
			If _isRunning Then
				If Not MyData.tmrUpdater.IsEnabled Then
					MyData.tmrUpdater.Start()
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' Clock is hooked to an IP Address
	''' </summary>
	''' <remarks></remarks>
	Private _IPAdress As String = ""
	Public Property IPAdress As String
		Get
			Return _IPAdress
		End Get
		Set(value As String)
			_IPAdress = value
			MyBase.OnPropertyChanged("IPAdress")
		End Set
	End Property
	''' <summary>
	''' Clock is hooked with an associated Port
	''' </summary>
	''' <remarks></remarks>
	Private _Port As String = ""
	Public Property Port As String
		Get
			Return _Port
		End Get
		Set(value As String)
			_Port = value
			MyBase.OnPropertyChanged("Port")
		End Set
	End Property
	''' <summary>
	''' The formated Time that we display to the clock...
	''' </summary>
	''' <remarks></remarks>
	Public ReadOnly Property DisplayTime As String
		Get
			' A stopped clock always reads zero, whatever ClockStartTime holds.
			If Not isRunning Then
				Return ("00:00:00")
			End If
			Dim dDuration As System.TimeSpan
			' Only the Hours, Minutes and Seconds components are shown, so whole days drop out. A
			' start of 09:00:00 read at 10:02:05 gives "01:02:05", and 25 h 3 min 7 s elapsed
			' shows "01:03:07".
			dDuration = Now - ClockStartTime
			Return (Me.Make2(dDuration.Hours) &
								":" &
								Me.Make2(dDuration.Minutes) &
								":" &
								Me.Make2(dDuration.Seconds))
		End Get
	End Property
	''' <summary>
	''' Number of seconds before Clock automatically updates Again
	''' </summary>
	''' <remarks></remarks>
	Private _SendLockout As DateTime = Now.AddHours(-1)
	''' <summary>
	''' The lockout starts one hour before construction, so it already lies in the past when the
	''' clock is created.
	''' </summary>
	Public Property SendLockout As DateTime
		Get
			Return _SendLockout
		End Get
		Set(value As DateTime)
			_SendLockout = value
			MyBase.OnPropertyChanged("SendLockout")
		End Set
	End Property
	''' <summary>
	''' Stores the Last Distance used as a TOD Clock
	''' </summary>
	''' <remarks></remarks>
	Private _SelectedDistance As mDistanceObject
	Public Property SelectedDistance As mDistanceObject
		Get
			Return _SelectedDistance
		End Get
		Set(value As mDistanceObject)
			_SelectedDistance = value
			MyBase.OnPropertyChanged("SelectedDistance")
		End Set
	End Property
	Private _ReadyToStart As Boolean = False
	''' <summary>
	''' Used to ensure that clocks are synchronized before a start
	''' </summary>
	''' <remarks>
	''' This is the Pre-Countdown.  used to check the clocks 
	''' can count down.
	''' </remarks>
	Public Property ReadyToStart As Boolean
		Get
			Return _ReadyToStart
		End Get
		Set(value As Boolean)
			_ReadyToStart = value
			MyBase.OnPropertyChanged("ReadyToStart")
		End Set
	End Property
	''' <summary>
	''' Updates the local time on a clock, this doesn't send any 
	''' thing to the clock, but the progress bar width does change
	''' </summary>
	''' <remarks>
	''' Note this is not done everytime as the int16 is greater than the 
	''' double value of the width...
	''' </remarks>
	Public Sub UpdateLocalTime()
		' DisplayTime is computed from Now on every read, so raising the change is enough to
		' refresh it.
		MyBase.OnPropertyChanged("DisplayTime")
	End Sub
	''' <summary>
	''' Resets the Clock Time to zero, and sends to the Hardware Clock.
	''' </summary>
	''' <remarks></remarks>
	Public Sub ResetClock()
		' Start time and isRunning are set before the hardware update because the implementation
		' reads them when it sends.
		ClockStartTime = Now
		isRunning = False
		UpdateTimeToClock()
		MyBase.OnPropertyChanged("DisplayTime")
	End Sub
	''' <summary>
	''' Used to Start the clock to the latest recorded TOD Time
	''' </summary>
	''' <remarks></remarks>
	Public Sub SetToTOD()
		Dim dNewTime As DateTime
		dNewTime = Now()
		' Subtracting the current hour, minute and second moves the start back to midnight today,
		' keeping the sub-second part. The elapsed time then equals the time of day, so at
		' 14:25:37 the display reads "14:25:37".
		dNewTime = dNewTime.AddHours(-Now.Hour)
		dNewTime = dNewTime.AddMinutes(-Now.Minute)
		Me.ClockStartTime = dNewTime.AddSeconds(-Now.Second)
		Me.isRunning = True
		UpdateTimeToClock()
		MyBase.OnPropertyChanged("DisplayTime")
	End Sub
	''' <summary>
	''' TO set a clock time against a previous distance timing
	''' </summary>
	''' <remarks></remarks>
	Public Sub SetToTime()
		If SelectedDistance IsNot Nothing Then
			Dim bFound As Boolean = False
			Dim dGunTime As DateTime
			' The gun time is taken from the current Distances list entry with the same
			' DistanceName, not from SelectedDistance itself. Null entries are skipped and the
			' first match wins. With no match the clock is left unchanged.
			For Each d As mDistanceObject In MyData.Distances.Items
				If d Is Nothing Then Continue For
				If d.DistanceName = SelectedDistance.DistanceName Then 'Found here...
					bFound = True
					dGunTime = d.GunTime
					Exit For
				End If
			Next
			If bFound Then
				Me.ClockStartTime = dGunTime
				Me.isRunning = True
				UpdateTimeToClock()
				MyBase.OnPropertyChanged("DisplayTime")
			End If
		End If
		'Setting to time compared to a distance!
		CommandManager.InvalidateRequerySuggested()
	End Sub
	''' <summary>
	''' To set a clock submitting a new time
	''' </summary>
	''' <param name="NewTime"></param>
	''' <remarks></remarks>
	Public Sub SetToTime(NewTime As DateTime)
		Me.ClockStartTime = NewTime
		Me.isRunning = True
		UpdateTimeToClock()
		MyBase.OnPropertyChanged("DisplayTime")
	End Sub
	''' <summary>
	''' All Strings to be in the format 01,02,03...
	''' </summary>
	''' <param name="strInput"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Make2(strInput As String)
		Dim sOut As String = strInput
		' Only a single character is padded, so "7" becomes "07" and "12" stays as it is. Callers
		' pass Integer components, which convert to String here.
		If Len(sOut) < 2 Then
			sOut = "0" & strInput
		End If
		Return sOut
	End Function
	''' <summary>
	''' Abstract method, when overwritten defines how to update time
	''' to a clock.
	''' </summary>
	''' <remarks></remarks>
	Public MustOverride Sub UpdateTimeToClock()
	''' <summary>
	''' Should the Clock be showing the Brightness Controls
	''' </summary>
	''' <remarks></remarks>
	Private _BrightnessVisibility As Visibility = Visibility.Collapsed
	''' <summary>
	''' The two visibility values are stored separately and default to opposite states: this one
	''' Visible, BrightnessVisibility Collapsed. Setting one does not change the other.
	''' </summary>
	Public Property BrightnessNotVisibility As Visibility
		Get
			Return _BrightnessNotVisibility
		End Get
		Set(value As Visibility)
			_BrightnessNotVisibility = value
			MyBase.OnPropertyChanged("BrightnessNotVisibility")
		End Set
	End Property
	Private _BrightnessNotVisibility As Visibility = Visibility.Visible
	Public Property BrightnessVisibility As Visibility
		Get
			Return _BrightnessVisibility
		End Get
		Set(value As Visibility)
			_BrightnessVisibility = value
			MyBase.OnPropertyChanged("BrightnessVisibility")
		End Set
	End Property
	''' <summary>
	''' Abstract Method used to configure the Brightness of the Hardware Clock 
	''' </summary>
	''' <param name="Brightness">Value Between 0 and 100 </param>
	''' <remarks></remarks>
	Public MustOverride Sub SetBrightness(Brightness As Integer)
	''' <summary>
	''' Wire up the commands an abstract function for multiple clock implementations
	''' </summary>
	''' <remarks></remarks>
	Public MustOverride Sub WireUpCommands()
	''' <summary>
	''' Constructor, accepts New Name, IP address, IP Port
	''' </summary>
	''' <param name="Name"></param>
	''' <param name="IPAddr"></param>
	''' <param name="IPPort"></param>
	''' <remarks></remarks>
	Public Sub New(Name As String, IPAddr As String, IPPort As Integer, DF As vmMainWindow)
		' WireUpCommands is overridable and is called from this base constructor, so the override
		' runs before the derived class's own field initializers. MyData is assigned first so an
		' override can already use it.
		MyData = DF
		WireUpCommands()
		' Backing fields are set directly, so no PropertyChanged is raised during construction.
		' The Integer port is stored in its String form.
		_ClockName = Name
		_IPAdress = IPAddr
		_Port = IPPort
	End Sub
	Public Overrides Function ToString() As String
		Return ClockName
	End Function
End Class
