' Shared base for the model objects. OnPropertyChanged gives every subclass change notification
' for data binding by raising PropertyChanged with the name it is passed. The IDisposable support
' uses the disposedValue flag to guard Dispose(Boolean), so its call to Dispose() runs once per
' instance.
Imports System.ComponentModel

Namespace Common
Public MustInherit Class mBase
    Implements INotifyPropertyChanged, IDisposable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' This is public, so code outside the subclasses can raise the event too. The name passed must
    ''' be the bound property's name; for example, mBaseTag passes "TagIDString" from its TagID
    ''' setter.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Calls Dispose() only while disposedValue is still False, then sets the flag, so repeat calls
    ''' skip it. The disposing argument is not read.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Me.Dispose()
        End If

        Me.disposedValue = True
    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "IDisposable Support "
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

#End Region

End Class
End Namespace
