' A view model for a wizard with three steps that adds an external display, either a race clock or
' a lap counter, to the parent form's clock list. Bound Boolean options feed a cascade. A
' display-type option sets DisplayType, which toggles the BTB manufacturer's visibility. A
' manufacturer option sets SelectedManufacturer, which resets the port, line count, name and field
' visibilities through SetOptions. WizardState drives which step panel and which of Next or Finish
' is visible, and SetState moves it by a relative step. AddClock turns the gathered values into a
' clock object, appends and saves it on the parent, then closes the form.
Imports System.ComponentModel
Imports System.Windows

Partial Public Class vmAddAuxClock : Inherits mBase

#Region "Declarations"
    Private MyForm As frmAddAuxClock
    ''' <summary>
    ''' Set once in the constructor and read only there, to decide whether the display-type step is
    ''' skipped.
    ''' </summary>
    Private Property ShowLapCounter As Boolean = False
    ''' <summary>
    ''' Step index. Values 0, 1 and 2 have their own layouts in SetWizardState, and any other value
    ''' falls back to the step 0 layout.
    ''' </summary>
    Private _WizardState As Integer = 0

    ''' <summary>
    ''' These starting values match the step 0 layout, and the constructor may overwrite the two
    ''' step fields directly.
    ''' </summary>
    Private _State0Visibility As Visibility = Visibility.Visible
    Private _State1Visibility As Visibility = Visibility.Collapsed
    Private _State2Visibility As Visibility = Visibility.Collapsed
    Private _FinishButtonVisbility As Visibility = Visibility.Collapsed
    Private _NextButtonVisbility As Visibility = Visibility.Visible

    ''' <summary>
    ''' Starts visible while DisplayType is NoneSelected. Once DisplayType is set, SetManufacturers
    ''' shows it only for RaceClock.
    ''' </summary>
    Private _BTBVisibility As Visibility = Visibility.Visible
    Private _PortVisibility As Visibility = Visibility.Collapsed
    Private _LinesVisibility As Visibility = Visibility.Collapsed

    Private _DisplayType As enumDisplayType = enumDisplayType.NoneSelected
    Private _SelectedManufacturer As enumManufacturer = enumManufacturer.NoneSelected

    Private _RaceClockSelected As Boolean = False
    Private _LapCounterSelected As Boolean = False

    Private _BTBSelected As Boolean = False
    Private _MicroTabSelected As Boolean = False
    Private _MicroGraphSelected As Boolean = False

    ''' <summary>
    ''' Placeholder values shown until a manufacturer is picked. SetOptions then overwrites the port
    ''' and, for known manufacturers, the name.
    ''' </summary>
    Private _DisplayName As String = "New Display"
    Private _IPaddress As String = "127.0.0.1"
    Private _Port As Integer = 10001

    ''' <summary>
    ''' Only lap counters receive this value in AddClock, and race clocks never read it.
    ''' </summary>
    Private _NoLines As Integer = 3
#End Region

#Region "Properties"
    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value

            OnPropertyChanged("DisplayName")

        End Set
    End Property
    Public Property IPaddress() As String
        Get
            Return _IPaddress
        End Get
        Set(ByVal value As String)
            _IPaddress = value

            OnPropertyChanged("IPaddress")

        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value

            OnPropertyChanged("Port")

        End Set
    End Property

    Public Property NoLines() As Integer
        Get
            Return _NoLines
        End Get
        Set(ByVal value As Integer)
            _NoLines = value

            OnPropertyChanged("NoLines")

        End Set
    End Property

    ''' <summary>
    ''' The setter notifies first, then calls SetManufacturers to recompute the BTB visibility. It
    ''' does not touch SelectedManufacturer, so an earlier manufacturer choice survives a type
    ''' change.
    ''' </summary>
    Public Property DisplayType() As enumDisplayType
        Get
            Return _DisplayType
        End Get
        Set(ByVal value As enumDisplayType)
            _DisplayType = value
            OnPropertyChanged("DisplayType")
            SetManufacturers()

        End Set
    End Property

    ''' <summary>
    ''' Every assignment runs SetOptions, so picking or re-picking a manufacturer discards any port
    ''' or name the user typed before.
    ''' </summary>
    Public Property SelectedManufacturer() As enumManufacturer
        Get
            Return _SelectedManufacturer
        End Get
        Set(ByVal value As enumManufacturer)
            _SelectedManufacturer = value
            OnPropertyChanged("SelectedManufacturer")
            SetOptions()

        End Set
    End Property
    ''' <summary>
    ''' Only a true value changes DisplayType, and clearing the option leaves DisplayType as it was.
    ''' </summary>
    Public Property RaceClockSelected() As Boolean
        Get
            Return _RaceClockSelected
        End Get
        Set(ByVal value As Boolean)
            _RaceClockSelected = value
            OnPropertyChanged("RaceClockSelected")
            If _RaceClockSelected Then DisplayType = enumDisplayType.RaceClock

        End Set
    End Property
    Public Property LapCounterSelected() As Boolean
        Get
            Return _LapCounterSelected
        End Get
        Set(ByVal value As Boolean)
            _LapCounterSelected = value
            OnPropertyChanged("LapCounterSelected")
            ' Order matters here. DisplayType is set to Lapcounter before MicroTab is chosen, so
            ' SetOptions sees the lap-counter type and yields port 21967, 1 line and name
            ' "NewDisplay". BTB is cleared because SetManufacturers hides it for lap counters.
            If _LapCounterSelected Then
                DisplayType = enumDisplayType.Lapcounter
                BTBSelected = False
                MicroGraphSelected = False
                MicroTabSelected = True

            End If

        End Set
    End Property

    Public Property BTBSelected() As Boolean
        Get
            Return _BTBSelected
        End Get
        Set(ByVal value As Boolean)
            _BTBSelected = value
            OnPropertyChanged("BTBSelected")
            ' Clearing the option does not reset SelectedManufacturer.
            If _BTBSelected Then SelectedManufacturer = enumManufacturer.BTB

        End Set
    End Property

    Public Property MicroTabSelected() As Boolean
        Get
            Return _MicroTabSelected
        End Get
        Set(ByVal value As Boolean)
            _MicroTabSelected = value
            OnPropertyChanged("MicroTabSelected")
            If _MicroTabSelected Then SelectedManufacturer = enumManufacturer.MicroTab

        End Set

    End Property
    Public Property MicroGraphSelected() As Boolean
        Get
            Return _MicroGraphSelected
        End Get
        Set(ByVal value As Boolean)
            _MicroGraphSelected = value
            OnPropertyChanged("MicroGraphSelected")
            If _MicroGraphSelected Then SelectedManufacturer = enumManufacturer.Micrograph

        End Set
    End Property

    ''' <summary>
    ''' Each assignment, even to the same value, re-applies every panel and button visibility
    ''' through SetWizardState.
    ''' </summary>
    Public Property WizardState() As Integer
        Get
            Return _WizardState
        End Get
        Set(ByVal value As Integer)
            _WizardState = value
            OnPropertyChanged("WizardState")
            SetWizardState()

        End Set
    End Property

    Public Property State0Visibility() As Visibility
        Get
            Return _State0Visibility
        End Get
        Set(ByVal value As Visibility)
            _State0Visibility = value
            OnPropertyChanged("State0Visibility")

        End Set
    End Property
    Public Property State1Visibility() As Visibility
        Get
            Return _State1Visibility
        End Get
        Set(ByVal value As Visibility)
            _State1Visibility = value
            OnPropertyChanged("State1Visibility")

        End Set
    End Property
    Public Property State2Visibility() As Visibility
        Get
            Return _State2Visibility
        End Get
        Set(ByVal value As Visibility)
            _State2Visibility = value
            OnPropertyChanged("State2Visibility")

        End Set
    End Property

    ''' <summary>
    ''' The string passed to OnPropertyChanged must match this property name exactly as spelled, or
    ''' bindings to it will not refresh.
    ''' </summary>
    Public Property FinishButtonVisbility() As Visibility
        Get
            Return _FinishButtonVisbility
        End Get
        Set(ByVal value As Visibility)
            _FinishButtonVisbility = value
            OnPropertyChanged("FinishButtonVisbility")

        End Set
    End Property
    Public Property NextButtonVisbility() As Visibility
        Get
            Return _NextButtonVisbility
        End Get
        Set(ByVal value As Visibility)
            _NextButtonVisbility = value
            OnPropertyChanged("NextButtonVisbility")

        End Set
    End Property
    Public Property BTBVisibility() As Visibility
        Get
            Return _BTBVisibility
        End Get
        Set(ByVal value As Visibility)
            _BTBVisibility = value
            OnPropertyChanged("BTBVisibility")

        End Set
    End Property
    Public Property PortVisibility() As Visibility
        Get
            Return _PortVisibility
        End Get
        Set(ByVal value As Visibility)
            _PortVisibility = value
            OnPropertyChanged("PortVisibility")

        End Set
    End Property
    Public Property LinesVisibility() As Visibility
        Get
            Return _LinesVisibility
        End Get
        Set(ByVal value As Visibility)
            _LinesVisibility = value
            OnPropertyChanged("LinesVisibility")

        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only RaceClock with BTB, Micrograph or MicroTab, and Lapcounter with MicroTab or Micrograph,
    ''' create a clock. Any other pairing, such as a BTB lap counter, adds nothing, but the form
    ''' still closes. Port is passed even when its field was hidden, so it carries the 21967 that
    ''' SetOptions set.
    ''' </summary>
    Public Sub AddClock()
        If Me.DisplayType = enumDisplayType.RaceClock Then
            Select Case Me.SelectedManufacturer
                Case enumManufacturer.BTB
                    ' The BTB clock is built without setting a ModelType, unlike the two other
                    ' race-clock branches.
                    Dim clock As New mClockBTB(Me.DisplayName, Me.IPaddress, Me.Port, Me.MyForm.MyParent)
                    Me.MyForm.MyParent.ExternalClocks.Add(clock)
                    ' Saving after Add means the persisted list includes the new clock. Making the
                    ' list visible covers the case where it was empty before.
                    Me.MyForm.MyParent.SaveExternalClocks()
                    Me.MyForm.MyParent.ExternalClocksVisibility = Visibility.Visible
                Case enumManufacturer.Micrograph
                    Dim clock As New mClockMicroTab(Me.DisplayName, Me.IPaddress, Me.Port, Me.MyForm.MyParent)
                    ' The Micrograph manufacturer maps to the MicrotempRacetimer model on the
                    ' MicroTab clock class.
                    clock.ModelType = Valvorix.DispBoard.Manager.Model.MicrotempRacetimer
                    Me.MyForm.MyParent.ExternalClocks.Add(clock)
                    Me.MyForm.MyParent.SaveExternalClocks()
                    Me.MyForm.MyParent.ExternalClocksVisibility = Visibility.Visible
                Case enumManufacturer.MicroTab
                    Dim clock As New mClockMicroTab(Me.DisplayName, Me.IPaddress, Me.Port, Me.MyForm.MyParent)
                    clock.ModelType = Valvorix.DispBoard.Manager.Model.Microtab
                    Me.MyForm.MyParent.ExternalClocks.Add(clock)
                    Me.MyForm.MyParent.SaveExternalClocks()
                    Me.MyForm.MyParent.ExternalClocksVisibility = Visibility.Visible
                Case Else
                    'nop
            End Select
        ElseIf Me.DisplayType = enumDisplayType.Lapcounter Then
            Select Case Me.SelectedManufacturer
                Case enumManufacturer.MicroTab
                    Dim Lapcounter As New mClockLapCounter(Me.DisplayName, Me.IPaddress, Me.Port, Me.MyForm.MyParent)
                    Lapcounter.ModelType = Valvorix.DispBoard.Manager.Model.Microtab
                    ' Only lap counters get the line count, which is 3 for Micrograph and 1 for
                    ' MicroTab unless changed after SetOptions ran.
                    Lapcounter.NoLines = Me.NoLines
                    Me.MyForm.MyParent.ExternalClocks.Add(Lapcounter)
                    Me.MyForm.MyParent.SaveExternalClocks()
                    Me.MyForm.MyParent.ExternalClocksVisibility = Visibility.Visible
                Case enumManufacturer.Micrograph
                    Dim Lapcounter As New mClockLapCounter(Me.DisplayName, Me.IPaddress, Me.Port, Me.MyForm.MyParent)
                    Lapcounter.ModelType = Valvorix.DispBoard.Manager.Model.MicrotempRacetimer
                    Lapcounter.NoLines = Me.NoLines
                    Me.MyForm.MyParent.ExternalClocks.Add(Lapcounter)
                    Me.MyForm.MyParent.SaveExternalClocks()
                    Me.MyForm.MyParent.ExternalClocksVisibility = Visibility.Visible

                Case Else
                    'nop
            End Select
        End If
        ' Runs on every path, including the branches that add nothing.
        Me.MyForm.Close()
    End Sub

    ''' <summary>
    ''' Resets defaults per manufacturer through the public setters, so each change also raises a
    ''' notification. BTB gets port 10001 with the port field shown. Micrograph gets 21967 with the
    ''' port hidden and a lines field showing 3. MicroTab gets 21967 with 1 line and both fields
    ''' hidden.
    ''' </summary>
    Public Sub SetOptions()
        Select Case Me.SelectedManufacturer
            Case enumManufacturer.BTB
                'show port
                Me.Port = 10001
                Me.DisplayName = "New Clock"
                Me.PortVisibility = Visibility.Visible
                Me.LinesVisibility = Visibility.Collapsed
            Case enumManufacturer.Micrograph
                Me.Port = 21967
                Me.NoLines = 3
                Me.PortVisibility = Visibility.Collapsed
                Me.LinesVisibility = Visibility.Visible
                ' The name depends on DisplayType at the moment of the call, so changing the
                ' display type afterwards does not rename the display.
                If Me.DisplayType = enumDisplayType.RaceClock Then
                    Me.DisplayName = "NewClock"
                Else
                    Me.DisplayName = "NewDisplay"
                End If

            Case enumManufacturer.MicroTab
                Me.Port = 21967
                Me.NoLines = 1
                Me.PortVisibility = Visibility.Collapsed
                Me.LinesVisibility = Visibility.Collapsed
                If Me.DisplayType = enumDisplayType.RaceClock Then
                    Me.DisplayName = "NewClock"
                Else
                    Me.DisplayName = "NewDisplay"
                End If
            ' Port becomes 0, while DisplayName and NoLines keep whatever they held.
            Case Else
                Me.Port = 0
                Me.PortVisibility = Visibility.Collapsed
                Me.LinesVisibility = Visibility.Collapsed

        End Select
    End Sub

    ''' <summary>
    ''' Changes only visibility. A previous BTB selection and SelectedManufacturer stay as they
    ''' were.
    ''' </summary>
    Private Sub SetManufacturers()
        Select Case Me.DisplayType
            Case enumDisplayType.RaceClock
                Me.BTBVisibility = Visibility.Visible
            Case enumDisplayType.Lapcounter
                Me.BTBVisibility = Visibility.Collapsed
            Case Else
                Me.BTBVisibility = Visibility.Collapsed

        End Select
    End Sub

    ''' <summary>
    ''' The argument is a delta, not a target. For example, +1 from step 1 gives 2, which shows
    ''' Finish, and −1 from step 0 gives −1. Step −1 displays the step 0 layout, yet WizardState
    ''' keeps −1, so a later +1 lands on 0.
    ''' </summary>
    Public Sub SetState(ChangeState As Integer)
        Me.WizardState += ChangeState
    End Sub

    ''' <summary>
    ''' Exactly one step panel is visible at a time. Finish appears only on step 2, and Next appears
    ''' on every other layout.
    ''' </summary>
    Private Sub SetWizardState()
        Select Case Me.WizardState
            Case 0
                Me.State0Visibility = Visibility.Visible
                Me.State1Visibility = Visibility.Collapsed
                Me.State2Visibility = Visibility.Collapsed
                Me.FinishButtonVisbility = Visibility.Collapsed
                Me.NextButtonVisbility = Visibility.Visible
            Case 1
                Me.State0Visibility = Visibility.Collapsed
                Me.State1Visibility = Visibility.Visible
                Me.State2Visibility = Visibility.Collapsed
                Me.FinishButtonVisbility = Visibility.Collapsed
                Me.NextButtonVisbility = Visibility.Visible


            Case 2
                Me.State0Visibility = Visibility.Collapsed
                Me.State1Visibility = Visibility.Collapsed
                Me.State2Visibility = Visibility.Visible
                Me.FinishButtonVisbility = Visibility.Visible
                Me.NextButtonVisbility = Visibility.Collapsed


            ' Out-of-range values get the step 0 layout, but WizardState itself is not reset.
            Case Else
                'something went wrong so..
                Me.State0Visibility = Visibility.Visible
                Me.State1Visibility = Visibility.Collapsed
                Me.State2Visibility = Visibility.Collapsed
                Me.FinishButtonVisbility = Visibility.Collapsed
                Me.NextButtonVisbility = Visibility.Visible


        End Select
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Created in WireupCommands, each command holding a reference to this view model.
    ''' </summary>
    Public Property DoNext As DoNextCommand

    Public Property DoPrevious As DoPreviousCommand

    Public Property DoFinish As DoFinishCommand

    Private Sub WireupCommands()

        ' Called from the constructor, so all three command properties are set once construction
        ' finishes.
        DoNext = New DoNextCommand(Me)
        DoPrevious = New DoPreviousCommand(Me)
        DoFinish = New DoFinishCommand(Me)
    End Sub

#End Region

#Region "Constructors"
    ''' <summary>
    ''' DF must be non-Nothing, since AddClock reaches the parent list and calls Close through it.
    ''' </summary>
    Public Sub New(DF As frmAddAuxClock, bShowLapCounter As Boolean)
        Me.MyForm = DF
        Me.ShowLapCounter = bShowLapCounter

        'force wirhing up of the commands
        Me.WireupCommands()
        If Not ShowLapCounter Then
            'no laps so preset the racetimer option
            Me._RaceClockSelected = True
            Me._DisplayType = enumDisplayType.RaceClock
            Me._State0Visibility = Visibility.Collapsed
            Me._State1Visibility = Visibility.Visible
            Me._WizardState = 1
        End If


    End Sub

#End Region

End Class 'vm
