' Pairs a distance name with a contestant count; mClockTypeResultDisplay keeps these as list
' items. Each property setter raises PropertyChanged with the property's own name.
Imports DalleNix.Common

Namespace Common
Public Class mResultMetaData
    Inherits mBase

#Region "Properties"
    ''' <summary>
    ''' The only constructor overwrites both defaults, so they are never visible once construction
    ''' finishes.
    ''' </summary>
    Private _DistanceName As String = "New Distance"
    Private _NoContestants As Integer = 0
#End Region

#Region "Gets/Sets"
    Public Property DistanceName() As String
        Get
            Return Me._DistanceName
        End Get
        Set(ByVal Value As String)
            Me._DistanceName = Value
            OnPropertyChanged("DistanceName")
        End Set
    End Property
    Public Property NoContestants() As Integer
        Get
            Return Me._NoContestants
        End Get
        Set(ByVal Value As Integer)
            Me._NoContestants = Value
            OnPropertyChanged("NoContestants")
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets the fields directly, so no PropertyChanged is raised during construction. A Nothing
    ''' Distance replaces the default name.
    ''' </summary>
    Public Sub New(ByVal Distance As String, noEntries As Integer)
        MyBase.New()
        Me._DistanceName = Distance
        Me._NoContestants = noEntries
    End Sub
#End Region
End Class
End Namespace
