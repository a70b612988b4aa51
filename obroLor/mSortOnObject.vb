' Describes one sort or filter choice. DisplayText is what is shown, SearchText is the text kept
' for the search, and IsWarning and IsMissedChed are flags set per choice. Every property notifies
' through mBase, and because the constructor assigns through the properties, construction raises
' those notifications as well.
Imports System.Windows

Public Class mSortOnObject
    Inherits mBase
    Private _DisplayText As String

    Public Property DisplayText() As String
        Get
            Return _DisplayText
        End Get
        Set(ByVal value As String)
            _DisplayText = value
            OnPropertyChanged("DisplayText")
        End Set
    End Property


    Private _SearchText As String

    Public Property SearchText() As String
        Get
            Return _SearchText
        End Get
        Set(ByVal value As String)
            _SearchText = value
            OnPropertyChanged("SearchText")
        End Set
    End Property


    Private _IsWarning As Boolean = False

    Public Property IsWarning() As Boolean
        Get
            Return _IsWarning
        End Get
        Set(ByVal value As Boolean)
            _IsWarning = value
            OnPropertyChanged("IsWarning")
        End Set
    End Property


    Private _IsMissedChed As Boolean = False
    Public Property IsMissedChed() As Boolean
        Get
            Return _IsMissedChed
        End Get
        Set(ByVal value As Boolean)
            _IsMissedChed = value
            OnPropertyChanged("IsMissedChed")
        End Set
    End Property

    ''' <summary>
    ''' The second argument becomes SearchText, and the two Boolean arguments map in order to
    ''' IsWarning and IsMissedChed. The fields default to False but are always overwritten here.
    ''' </summary>
    Public Sub New(ByVal sDisp As String, ByVal sLinqtext As String, ByVal bWarning As Boolean, ByVal bMissed As Boolean)
        DisplayText = sDisp
        SearchText = sLinqtext
        IsWarning = bWarning
        IsMissedChed = bMissed
    End Sub
End Class
