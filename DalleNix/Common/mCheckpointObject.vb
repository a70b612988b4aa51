' Holds one checkpoint's name, its result text and the same result as a TimeSpan. Each property
' setter raises PropertyChanged with its own name. ToString shows only the name and the result
' text.
Imports DalleNix.Common
Namespace Common
Public Class mCheckpointObject
    Inherits mBase

#Region "Properties"
    Private _CheckpointName As String
    Private _CheckpointResult As String
    Private _CheckpointResultTimespan As TimeSpan

#End Region

#Region "gets/sets"
    Public Property CheckpointName() As String
        Get
            Return _CheckpointName
        End Get
        Set(value As String)
            Me._CheckpointName = value
            OnPropertyChanged("CheckpointName")

        End Set
    End Property
    Public Property CheckpointResult() As String
        Get
            Return _CheckpointResult
        End Get
        Set(value As String)
            Me._CheckpointResult = value
            OnPropertyChanged("CheckpointResult")

        End Set
    End Property
    Public Property CheckpointResultTimespan() As TimeSpan
        Get
            Return _CheckpointResultTimespan
        End Get
        Set(value As TimeSpan)
            Me._CheckpointResultTimespan = value
            OnPropertyChanged("CheckpointResultTimespan")

        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Fills the fields directly, so no PropertyChanged is raised while building. The TimeSpan is
    ''' stored as given and is not compared with Result.
    ''' </summary>
    Public Sub New(ByVal Name As String, Result As String, ResTimeSpan As TimeSpan)
        Me._CheckpointName = Name
        Me._CheckpointResult = Result
        Me._CheckpointResultTimespan = ResTimeSpan
    End Sub
#End Region

    ''' <summary>
    ''' Example: name "CP1" and result "0:45:03" give "CP1 - 0:45:03". A Nothing part is joined as
    ''' empty text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return (CheckpointName + " - " + CheckpointResult)
    End Function
End Class
End Namespace
