' Keeps a bindable collection of running clocks and refreshes them all from one dispatcher timer.
' The timer starts in the constructor. Each tick copies the list's ShowTenths onto every clock,
' has each clock rebuild its display text, then restarts with the current UpdateInterval. Since
' ShowTenths sets that interval, turning tenths on makes ticks faster. AddClock and RemoveClock
' match clocks by ClockName, so names act as keys within the list.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports System.Windows
Imports System.ComponentModel
Imports SplitTimeLib.SplitTime
Imports SplitTimeLib.Common


Namespace RunningTime
''' <summary>
'''  Class for a list of clocks
''' </summary>
''' <remarks></remarks>
Public Class RunningTimeList
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Created on the constructing thread's dispatcher, so ticks run on that thread and can touch
    ''' the bound collection there.
    ''' </summary>
    Dim tmr As New DispatcherTimer

#Region "Variables and Properties"

    Public Property Clocks As ObservableCollection(Of RunningTimeObject)
        Get
            Return _Clocks
        End Get
        Set(ByVal value As ObservableCollection(Of RunningTimeObject))
            _Clocks = value
            OnPropertyChanged("Clocks")
        End Set
    End Property

    Public Sub New()
        ' Field initialisers have already run, so the first interval is the default of 300 ms.
        tmr.Interval = New TimeSpan(0, 0, 0, 0, UpdateInterval)
        AddHandler tmr.Tick, AddressOf tmr_Tick
        tmr.Start()

    End Sub
    Public Property UpdateInterval() As Integer
        Get
            Return _UpdateInterval
        End Get
        Set(ByVal value As Integer)
            _UpdateInterval = value
            OnPropertyChanged("UpdateInterval")
        End Set
    End Property

    Public Property ShowTenths() As Boolean
        Get
            Return _ShowTenths
        End Get
        Set(ByVal value As Boolean)
            _ShowTenths = value
            OnPropertyChanged("ShowTenths")
            ' Tenths change every 100 ms, so the refresh rate follows: 100 ms with tenths, 300 ms
            ' without. The timer picks up the new interval at its next tick.
            If value = True Then
                UpdateInterval = 100
            Else
                UpdateInterval = 300
            End If
        End Set
    End Property
    ' ========================================================================

    ' Public PROPERTIES
#End Region

#Region "methods"

    Private Sub tmr_Tick()
        Dim sClock As RunningTimeObject
        ' Stopping first means the next interval counts from after the update. It also lets a
        ' changed UpdateInterval be applied below before the restart.
        tmr.Stop()
        For Each sClock In Clocks
            sClock.ShowTenths = ShowTenths
            sClock.UpdateTime()
        Next
        tmr.Interval = New TimeSpan(0, 0, 0, 0, UpdateInterval)
        tmr.Start()

    End Sub
    Public Sub RemoveClock(ClockName As String)
        Dim Exists As Boolean = False
        Dim indx As Integer
        Dim sc As RunningTimeObject

        For Each sc In Clocks
            If sc.ClockName = ClockName Then
                Exists = True
                Exit For
            End If
            ' indx counts the clocks passed before the match. For names A, B, C, removing "B"
            ' stops with indx 1. With no match nothing is removed, and only the first clock with
            ' that name goes.
            indx = indx + 1
        Next

        If Exists Then
            Clocks.RemoveAt(indx)

        End If
    End Sub
    Public Sub AddClock(NewClock As RunningTimeObject)
        Dim Exists As Boolean = False
        Dim sc As RunningTimeObject

        For Each sc In Clocks
            ' An existing clock with the same name keeps its place and takes only the start time
            ' from NewClock. NewClock itself is not added.
            If sc.ClockName = NewClock.ClockName Then
                If sc.StartTime <> NewClock.StartTime Then
                    sc.StartTime = NewClock.StartTime
                End If
                Exists = True
                Exit For
            End If
        Next

        If Exists = False Then
            Clocks.Add(NewClock)
        End If
    End Sub

#End Region

#Region "Note Variables"

    Private _ShowTenths As Boolean = False
    Private _Clocks As New ObservableCollection(Of RunningTimeObject)
    Private _UpdateInterval As Integer = 300

#End Region

#Region "INotofy Interface"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))

    End Sub

#End Region

End Class
End Namespace
