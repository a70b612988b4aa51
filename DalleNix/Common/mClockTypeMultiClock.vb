' Holds an observable list of mClockObject clocks, which starts empty. Replacing the list through
' Clocks raises PropertyChanged, while adding or removing items raises only the collection's own
' change events.
Imports System.Collections.ObjectModel

Namespace Common
Public Class mClockTypeMultiClock
    Inherits Common.mBase

#Region "Properties"
    Private _Clocks As New ObservableCollection(Of mClockObject)
#End Region

#Region "gets/sets"
    Public Property Clocks() As ObservableCollection(Of mClockObject)
        Get
            Return Me._Clocks
        End Get
        Set(ByVal Value As ObservableCollection(Of mClockObject))
            Me._Clocks = Value
            OnPropertyChanged("Clocks")
        End Set
    End Property
#End Region
End Class
End Namespace
