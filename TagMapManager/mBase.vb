' Shared base for bindable models: raises PropertyChanged so WPF bindings refresh, and gives
' subclasses an IDisposable shape.
Imports System.ComponentModel

Public MustInherit Class mBase
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Call this with the exact bound property name after a value changes, so WPF re-reads that
    ''' binding.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub




    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated calls do nothing after the first.
        If Not Me.disposedValue Then
            Me.Dispose()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

#End Region

End Class
