' Holds an observable list of mResultMetaData entries, each a distance name with a contestant
' count. The list starts empty, and replacing it raises PropertyChanged under the name
' mResultMetaData.
Imports System.Collections.ObjectModel

Namespace Common
Public Class mClockTypeResultDisplay
    Inherits Common.mBase

#Region "Properties"
    Private _mResultMetaData As New ObservableCollection(Of mResultMetaData)
#End Region

#Region "gets/sets"
    Public Property mResultMetaData() As ObservableCollection(Of mResultMetaData)
        Get
            Return Me._mResultMetaData
        End Get
        Set(ByVal Value As ObservableCollection(Of mResultMetaData))
            Me._mResultMetaData = Value
            OnPropertyChanged("mResultMetaData")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the fixed class name, not anything from the list.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "mClockTypeResultDisplay"
    End Function
End Class
End Namespace
