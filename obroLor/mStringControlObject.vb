''' <summary>
''' Pairs a text item with an owner object of any type, and notifies through mBase when either is
''' set. ToString returns the item text, which a WPF list displays when no item template is given.
''' The two-argument constructor sets both values through the notifying setters.
''' </summary>
Public Class mStringControlObject
    Inherits mBase
    Private _Item As String
    Public Property Item As String
        Get
            Return _Item
        End Get
        Set(ByVal value As String)
            _Item = value
            OnPropertyChanged("Item")
        End Set
    End Property
    Private _MyParent As Object
    Public Property MyParent As Object
        Get
            Return _MyParent
        End Get
        Set(ByVal value As Object)
            _MyParent = value
            OnPropertyChanged("MyParent")
        End Set
    End Property
    Public Sub New()

    End Sub
    Public Sub New(ByVal sItem As String, ByVal DF As Object)
        Item = sItem
        MyParent = DF
    End Sub

    Public Overrides Function ToString() As String
        Return Item
    End Function
End Class
