Imports Valvorix.DispBoard.Manager
Imports System.ComponentModel
Imports System.Windows.Input

''' <summary>
''' Models and Controls the Interfaces to the Three Main Clocks
''' Handles Reading and Writing to the Hardware Manager
''' </summary>
Partial Public Class mClockMicroTab
	Inherits mClockObject
	''' <summary>
	''' Used to determine if we are setting the clock time...
	''' </summary>
	Private Property SettingsTime As Boolean = False
	''' <summary>
	''' Unique Clock name
	''' </summary>
	''' <remarks></remarks>
	Private _ClockName As String = "MicroTab"
	''' <summary>
	''' Current Clock Start time as a .Net DateTime
	''' </summary>
	''' <remarks></remarks>
	Private _ClockStartTime As DateTime
	''' <summary>
	''' Is the Clock Actually Running
	''' </summary>
	''' <remarks></remarks>
	Private _isRunning As Boolean = False
	''' <summary>
	''' Clock is hooked to an IP Address
	''' </summary>
	''' <remarks></remarks>
	Private _IPAdress As String = ""
	''' <summary>
	''' Clock is hooked with an associated Port
	''' </summary>
	''' <remarks></remarks>
	Private _Port As String = "21967"
	''' <summary>
	''' Updates the Hardware Clock Time
	''' </summary>
	''' <remarks>
	''' This is run in a seperate thread, it uses a Background
	''' worker to set the time...
	''' </remarks>
	Public Overrides Sub UpdateTimeToClock()
		' Each call creates a fresh BackgroundWorker. SettingsTime is set true before the start
		' and is only cleared when the worker completes.
		Dim newTiming As New BackgroundWorker
		AddHandler newTiming.DoWork, AddressOf SetTime_DoWork
		AddHandler newTiming.RunWorkerCompleted, AddressOf SetTime_Completed
		SettingsTime = True
		Try
			newTiming.RunWorkerAsync()
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Don't have a Brightness in the MicroTabClock 
	''' </summary>
	''' <param name="Brightness"></param>
	''' <remarks></remarks>
	Public Overrides Sub SetBrightness(Brightness As Integer)
	End Sub
	''' <summary>
	''' Last Lockout to prevent too many send requests to the clock
	''' </summary>
	''' <remarks></remarks>
	Private _SendLockout As DateTime = Now.AddHours(-1)
	''' <summary>
	''' Stores the Last Distance used as a TOD Clock
	''' </summary>
	''' <remarks></remarks>
	Private _SelectedDistance As mDistanceObject
	Private _ModelType As Model = Model.WS1355
	Public Property ModelType() As Model
		Get
			Return _ModelType
		End Get
		Set(ByVal value As Model)
			_ModelType = value
			MyBase.OnPropertyChanged("ModelType")
		End Set
	End Property
	''' <summary>
	''' Sets the Time to the Clock
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub SetTime_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
		' ''Set the Variables
		Dim m_DisplayMng As Valvorix.DispBoard.Manager.DisplayBoardManager = Nothing
		Try
			' A new manager and connection are made for every send and are closed at the end.
			m_DisplayMng = New DisplayBoardManager(technology:=Technology.Fibers,
																						 model:=Me.ModelType,
																						 communicationProtocol:=CommunicationProtocol.ENC28j60)
			m_DisplayMng.EthIPAddress = Me.IPAdress
			m_DisplayMng.EthPortNumber = Me.Port
			m_DisplayMng.OpenConnection()
			m_DisplayMng.SetDate(Now)
			m_DisplayMng.WeakReset()

			' On a WS1390 the font change is followed by reopening the connection and another weak
			' reset before the clock is set.
			If ModelType = Model.WS1390 Then
				m_DisplayMng.SetEmulationTextFont(GraphFont.kTextFont3)
				m_DisplayMng.CloseConnection()
				m_DisplayMng.OpenConnection()
				m_DisplayMng.WeakReset()
			End If
			If Me.isRunning Then
				Dim duratAct As TimeSpan
				' Elapsed time is measured again on the worker thread at send time. Tenths are
				' whole hundreds of milliseconds, so 850 ms sends 8; whole days are dropped as in
				' DisplayTime.
				duratAct = Now - Me.ClockStartTime
				m_DisplayMng.SetClock1(duratAct.Hours, duratAct.Minutes, duratAct.Seconds, Int(duratAct.Milliseconds / 100))
				' The WS1355 shows clock number 1, while other models show clock number 0 with
				' text font 3.
				If ModelType = Model.WS1355 Then
					m_DisplayMng.ShowClock1(column:=1, format:=TimeFormat.H_MM_SS)
				Else
					m_DisplayMng.SetEmulationTextFont(GraphFont.kTextFont3)
					m_DisplayMng.ShowClock1(column:=0, format:=TimeFormat.H_MM_SS)
				End If
			Else
				'WS1355MicroTab - Set to Zero
				If ModelType = Model.WS1355 Then
					' The WS1355 string carries a leading space; other models do not.
					m_DisplayMng.WriteString(" 00:00:00")
				Else
					m_DisplayMng.WriteString("00:00:00")
				End If
			End If
			m_DisplayMng.CloseConnection()
			m_DisplayMng.Dispose()
		Catch ex As Exception
			' Errors are shown to the operator and not rethrown, so the completed handler still
			' runs.
			If m_DisplayMng IsNot Nothing Then
				Try
					m_DisplayMng.CloseConnection()
				Catch
				End Try
				Try
					m_DisplayMng.Dispose()
				Catch
				End Try
			End If
			MsgBox("Error updating MicroTab:" & vbCrLf & ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Background Worker Complete
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub SetTime_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
		' Re-querying lets bound commands re-evaluate their state now that the send has finished.
		SettingsTime = False
		CommandManager.InvalidateRequerySuggested()
	End Sub
	Public Property DoDelete As DoDeleteCommand
	Public Property DoReset As DoResetCommand
	Public Property DoTOD As DoTODCommand
	Public Property DoSetTime As DoSetTimeCommand
	''' <summary>
	''' Wire up the commands
	''' </summary>
	''' <remarks></remarks>
	Public Overrides Sub WireUpCommands()
		DoDelete = New DoDeleteCommand(Me)
		DoReset = New DoResetCommand(Me)
		DoTOD = New DoTODCommand(Me)
		DoSetTime = New DoSetTimeCommand(Me)
	End Sub
	''' <summary>
	''' Constructor, accepts New Name, IP address, IP Port
	''' </summary>
	''' <param name="Name"></param>
	''' <param name="IPAddr"></param>
	''' <param name="IPPort"></param>
	''' <remarks></remarks>
	Public Sub New(Name As String, IPAddr As String, IPPort As Integer, DF As vmMainWindow)
		' The Integer port is passed on to the base constructor, which stores it as a String.
		MyBase.New(Name, IPAddr, IPPort, DF)
	End Sub
	Public Overrides Function ToString() As String
		Return Me.ClockName
	End Function
End Class
