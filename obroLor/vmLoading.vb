' Holds the counters and visibility flags that a loading screen binds to while event data is read.
' Each setter raises a change notification, so bound controls follow every update. ResetValues
' prepares a fresh load by zeroing every counter, hiding the completed indicator and setting
' MainFormVisible to True. Setting MainFormVisible to False later is what reveals the completed
' indicator.
Imports DalleNix
Imports System.Windows
Public Class vmLoading
    Inherits mBase

#Region "Data"

    Private MyData As vmMainWindow

    Private _NoDistances As Integer
    Public Property NoDistances As Integer
        Get
            Return _NoDistances
        End Get
        Set(value As Integer)
            _NoDistances = value
            OnPropertyChanged("NoDistances")
        End Set
    End Property

    Private _NoContestants As Integer
    Public Property NoContestants As Integer
        Get
            Return _NoContestants
        End Get
        Set(value As Integer)
            _NoContestants = value
            OnPropertyChanged("NoContestants")
        End Set
    End Property

    Private _NoTagMap As Integer
    Public Property NoTagMap As Integer
        Get
            Return _NoTagMap
        End Get
        Set(value As Integer)
            _NoTagMap = value
            OnPropertyChanged("NoTagMap")
        End Set
    End Property

    Private _NoRecalcs As Integer
    Public Property NoRecalcs As Integer
        Get
            Return _NoRecalcs
        End Get
        Set(value As Integer)
            _NoRecalcs = value
            OnPropertyChanged("NoRecalcs")
        End Set
    End Property

    ''' <summary>
    ''' CurrRecalc with NoRecalcs, and CurrIndexer with NoIndexer, pair a current position with a
    ''' total. Nothing here keeps the current value within the total.
    ''' </summary>
    Private _CurrRecalc As Integer
    Public Property CurrRecalc As Integer
        Get
            Return _CurrRecalc
        End Get
        Set(value As Integer)
            _CurrRecalc = value
            OnPropertyChanged("CurrRecalc")
        End Set
    End Property

    Private _CurrIndexer As Integer
    Public Property CurrIndexer As Integer
        Get
            Return _CurrIndexer
        End Get
        Set(value As Integer)
            _CurrIndexer = value
            OnPropertyChanged("CurrIndexer")
        End Set
    End Property

    Private _NoIndexer As Integer
    Public Property NoIndexer As Integer
        Get
            Return _NoIndexer
        End Get
        Set(value As Integer)
            _NoIndexer = value
            OnPropertyChanged("NoIndexer")
        End Set
    End Property

    ''' <summary>
    ''' Declared as Long, so the tag total is not limited to the Integer range of the other
    ''' counters.
    ''' </summary>
    Private _NoTags As Long
    Public Property NoTags As Long
        Get
            Return _NoTags
        End Get
        Set(value As Long)
            _NoTags = value
            OnPropertyChanged("NoTags")
        End Set
    End Property

    Private _CurrTagParser As Integer
    Public Property CurrTagParser As Integer
        Get
            Return _CurrTagParser
        End Get
        Set(value As Integer)
            _CurrTagParser = value
            OnPropertyChanged("CurrTagParser")
        End Set
    End Property

    ''' <summary>
    ''' CompletedVisibility is hidden explicitly because setting MainFormVisible to True does not
    ''' hide it. Each counter setter fires its own notification, so bound views see every value go
    ''' back to zero.
    ''' </summary>
    Public Sub ResetValues()
        CompletedVisibility = Visibility.Hidden
        NoDistances = 0
        NoContestants = 0
        NoTagMap = 0
        NoRecalcs = 0
        CurrRecalc = 0
        CurrIndexer = 0
        NoIndexer = 0
        NoTags = 0
        CurrTagParser = 0
        MainFormVisible = True
    End Sub

    Private _MainFormVisible As Boolean = False
    ''' <summary>
    ''' Only a change to False has a side effect: it makes the completed indicator visible. Going
    ''' back to True leaves that indicator as it was, which is why ResetValues hides it separately.
    ''' </summary>
    Public Property MainFormVisible As Boolean
        Get
            Return _MainFormVisible
        End Get
        Set(value As Boolean)
            _MainFormVisible = value
            OnPropertyChanged("MainFormVisible")
            If _MainFormVisible = False Then
                CompletedVisibility = Visibility.Visible
            End If
        End Set
    End Property

    Private _CompletedVisibility As Visibility
    Public Property CompletedVisibility As Visibility
        Get
            Return _CompletedVisibility
        End Get
        Set(value As Visibility)
            _CompletedVisibility = value
            OnPropertyChanged("CompletedVisibility")
        End Set
    End Property
#End Region

#Region " Constructors and Destructors "
    ''' <summary>
    ''' No values are set here. CompletedVisibility therefore starts as Visible, the default
    ''' Visibility value, until ResetValues hides it.
    ''' </summary>
    Public Sub New(ByVal DF As vmMainWindow)
        MyData = DF
    End Sub

#End Region

End Class
